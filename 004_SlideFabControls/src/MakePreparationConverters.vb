Imports System.Globalization

''' <summary>
''' The converters of MakePreparation.xaml. The previews of Statistics.Images become image sources;
''' the bindings without a path hand over the whole window, and the converters read its run state
''' from it.
''' </summary>
Public Class MakePreparationSelectedImageToBrushConverter
    Inherits RenleDex.ImageToImageSourceConverter
End Class

''' <summary>
''' True while no run is in progress.
''' </summary>
Public Class MakePreparationRunningToBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return TypeOf value Is MakePreparation AndAlso DirectCast(value, MakePreparation).CanBeStarted
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Shows the options and the log button only while no run is in progress.
''' </summary>
Public Class MakePreparationRunningToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is MakePreparation AndAlso DirectCast(value, MakePreparation).CanBeStarted, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' The "run current item only" check box: usable while no run is in progress and the window
''' allows the choice (both automation addresses set).
''' </summary>
Public Class MakePreparationRunningToBooleanEnabledCBConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim window = TryCast(value, MakePreparation)
        Return Not IsNothing(window) AndAlso window.CanBeStarted AndAlso window.RunCurrentItemOnlyEnabled
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' The start/abort button: usable unless a run is already stopping.
''' </summary>
Public Class MakePreparationRunningToBooleanEnabledABCBConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return TypeOf value Is MakePreparation AndAlso Not DirectCast(value, MakePreparation).IsStopping
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Visible while a run goes on in safe mode.
''' </summary>
Public Class MakePreparationSafeModeAndRunningToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is MakePreparation AndAlso DirectCast(value, MakePreparation).SafeModeAndRunning, Visibility.Visible, Visibility.Collapsed)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

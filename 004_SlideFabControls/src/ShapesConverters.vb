Imports System.Globalization

''' <summary>
''' Turns True into False and back (Shapes.xaml: BooleanInvert, BoolInvert).
''' </summary>
Public Class BooleanInvertConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Not (TypeOf value Is Boolean AndAlso CBool(value))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not (TypeOf value Is Boolean AndAlso CBool(value))
    End Function
End Class

''' <summary>
''' Shows a setting held in one enum (SM_Shape's, or Excel's sort order) as the member of the same
''' number of the enum that the combo box items carry as Tag (ConverterParameter, from
''' SlideFabLogic.Core).
''' </summary>
Public Class EnumNumberConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If IsNothing(value) OrElse Not TypeOf parameter Is Type Then Return Nothing
        Return [Enum].ToObject(DirectCast(parameter, Type), System.Convert.ToInt32(value))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If IsNothing(value) Then Return Binding.DoNothing
        Return [Enum].ToObject(targetType, System.Convert.ToInt32(value))
    End Function
End Class

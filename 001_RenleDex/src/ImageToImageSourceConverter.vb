Imports System.Globalization
Imports GarveVio

''' <summary>
''' Converts a System.Drawing image into a WPF BitmapImage.
''' </summary>
Public Class ImageToImageSourceConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null image gives a null source, so the bound target shows nothing.
        If value Is Nothing Then Return Nothing
        ' The image is copied into a new Bitmap before conversion. A value that is not a
        ' System.Drawing.Image throws InvalidCastException here.
        Return ImageFunctionality.ConvertBitmapToBitmapImage(New System.Drawing.Bitmap(DirectCast(value, System.Drawing.Image)))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' The converter works one way only.
        Throw New NotSupportedException()
    End Function
End Class

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Converts either a list of resource keys or a single key into localized text. The parameter
''' must be a FrameworkElement, whose resources are searched.
''' </summary>
Public Class ErrorStringLocalizationStringConverter
    Inherits DependencyObject
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim err = TryCast(value, List(Of String))
        Dim ret As Object = Nothing
        Dim host = TryCast(parameter, FrameworkElement)
        If Not IsNothing(err) AndAlso Not IsNothing(host) Then
            ' Each key becomes one "- " line, joined by CRLF, so keys A and B give "- A" and
            ' "- B" on two lines. A key with no resource makes FindResource throw.
            ret = String.Join(vbCrLf, err.Select(Function(es) "- " & CStr(host.FindResource(es))))
        Else
            Dim s = TryCast(value, String)
            If Not String.IsNullOrEmpty(s) AndAlso Not IsNothing(host) Then
                ret = CStr(host.FindResource(s))
            Else
                ' A null or empty value, or a parameter that is not an element, yields
                ' Nothing.
                ret = Nothing
            End If
        End If
        Return ret
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

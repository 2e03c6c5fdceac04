Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>
''' Converts either a list of resource keys or a single key into localized text. The parameter,
''' or else Host, must be a FrameworkElement, whose resources are searched.
''' </summary>
Public Class ErrorStringLocalizationStringConverter
    Inherits DependencyObject
    Implements System.Windows.Data.IValueConverter

    Public Property Host As FrameworkElement

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim err = TryCast(value, List(Of String))
        Dim ret As Object = Nothing
        Dim host = If(TryCast(parameter, FrameworkElement), Me.Host)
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

''' <summary>
''' Shows a preflight tree row only when the pane's TreeViewItemVisible filter (second value)
''' lets the row's item (first value) through.
''' </summary>
Public Class PreflightTreeViewItemVisibleConverter
    Implements System.Windows.Data.IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim visible = TryCast(values(1), Func(Of Object, Boolean))
        Dim item = values(0)
        If IsNothing(visible) OrElse Not (TypeOf item Is SlideFabLogic.A_Slide OrElse TypeOf item Is SlideFabLogic.A_Shape OrElse TypeOf item Is SlideFabLogic.PF_Shape) OrElse visible(item) Then Return Visibility.Visible
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

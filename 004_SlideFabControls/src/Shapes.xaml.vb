' Raises change notifications for the export-mode-dependent visibility properties when the export
' mode choices are clicked. It uses the PropertyChanged event declared in the other part of
' SlidesShapes.
Option Strict On
Imports System.ComponentModel
Imports System.Windows.Input

Partial Public Class SlidesShapes : Inherits RenleDex.UserControlLocalizable

    ''' <summary>
    ''' Each name is a read-only property computed from the export mode. Without these events, the
    ''' bound elements would keep their previous visibility.
    ''' </summary>
    Private Sub ExportModes_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IncludeFormatsVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanApplyResizeModeVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartColumnHandlingVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartRowHandlingVisibility"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilityPrimary"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ChartHandlingVisibilitySecondary"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CanApplyScaleModeVisibility"))
    End Sub

End Class

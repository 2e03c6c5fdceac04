' Stand-in for Microsoft.WindowsAPICodePack.Dialogs (the package is not served here): the common
' open dialog hands on to the framework's own folder and file dialogs.
Namespace Microsoft.WindowsAPICodePack.Dialogs

    Public Enum CommonFileDialogResult
        None = 0
        Ok = 1
        Cancel = 2
    End Enum

    Public Class CommonOpenFileDialog
        Implements IDisposable

        Public Property IsFolderPicker As Boolean
        Public Property InitialDirectory As String
        Public Property Title As String
        ''' <summary>The folder or file picked.</summary>
        Public Property FileName As String

        ''' <summary>A folder browser when IsFolderPicker is set, else a file open dialog.</summary>
        Public Function ShowDialog() As CommonFileDialogResult
            If IsFolderPicker Then
                Using d As New System.Windows.Forms.FolderBrowserDialog With {.SelectedPath = If(InitialDirectory, ""), .Description = If(Title, "")}
                    If d.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileName = d.SelectedPath
                End Using
            Else
                Using d As New System.Windows.Forms.OpenFileDialog With {.InitialDirectory = If(InitialDirectory, ""), .Title = If(Title, "")}
                    If d.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return CommonFileDialogResult.Cancel
                    FileName = d.FileName
                End Using
            End If
            Return CommonFileDialogResult.Ok
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

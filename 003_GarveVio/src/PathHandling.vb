''' <summary>
''' Holds one Path that may be absolute or relative to ReferencePath.
''' </summary>
Public Class PathHandling

    ''' <summary>
    ''' stores whether the user is selecting a file or a folder with the button next to the textbox
    ''' </summary>
    Public Enum PurposeItem
        None
        FileOpen
        FileSave
        FolderSelect
        FileOpenImplicit
        FileSaveImplicit
        FolderImplicit
        OpenExcel
        Backgroundimage
    End Enum

    ''' <summary>
    ''' saves the path as selected by user or as specified from elsewhere
    ''' </summary>
    Public Property Path As String

    ''' <summary>
    ''' saves the path that should be used to relatively store paths instead of absolutes
    ''' </summary>
    Private _referencePath As String = "C:\"

    ''' <summary>
    ''' relative reference path needs to end with correct \\
    ''' </summary>
    Public Property ReferencePath As String
        Get
            Return _referencePath
        End Get
        Set(value As String)
            ' Nothing clears the reference without converting Path.
            If value Is Nothing Then
                _referencePath = Nothing
            Else
                Dim changed As Boolean = False
                ' A relative Path is made absolute against the old reference and relative again
                ' against the new one, so it keeps pointing at the same item. This must happen
                ' before _referencePath is replaced.
                If FileFunctions.IsPathRelative(Path) Then
                    changed = True
                    MakePathAbsolute()
                End If
                ' Example: "C:\Data" is stored as "C:\Data\".
                If Not value.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                    _referencePath = value & System.IO.Path.DirectorySeparatorChar
                Else
                    _referencePath = value
                End If
                If changed Then
                    MakePathRelative()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' stores the function that determines what to do after a successful pick
    ''' </summary>
    Public Property DoThisAfterSuccessfulFileOrFolderPick As doThisAfterSuccessfulFileOrFolderPickFunction

    ''' <summary>
    ''' sets the values that are necessary to maintain properties
    ''' </summary>
    Public Sub New(refpath As String)
        ReferencePath = refpath
    End Sub

    ''' <summary>
    ''' will get the path on call by object or will get the current path and make it relative
    ''' </summary>
    Public Sub MakePathRelative(Optional t As String = Nothing)
        ' On a conversion error the message is shown and Path is left unchanged.
        Try
            ' When t is given, it is converted instead of the current Path, and the result always
            ' replaces Path.
            Me.Path = FileFunctions.ConvertToRelativePath(If(t, Me.Path), Me.ReferencePath)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' will get the path on call by object or will get the current path and make it absolute
    ''' </summary>
    Public Sub MakePathAbsolute(Optional t As String = Nothing)
        Try
            Me.Path = FileFunctions.ConvertToAbsolutePath(If(t, Me.Path), Me.ReferencePath)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' will deliver a file path from a file select window according to specifications and set relative path
    ''' </summary>
    Public Function OpenFileSelectionWindow(ByVal purpose As PurposeItem, purposeCaption As String, fileFilter As String) As Boolean
        Dim output As String = Nothing
        Dim success As Boolean = False
        Select Case purpose
            Case PurposeItem.FileOpen, PurposeItem.FileOpenImplicit, PurposeItem.OpenExcel
                Dim ofd As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog
                ofd.Filter = fileFilter
                ' The current Path, possibly relative, seeds the dialog.
                ofd.FileName = Me.Path
                ofd.Title = purposeCaption
                ' ShowDialog returns a nullable Boolean. Cancel or no result leaves success False.
                If ofd.ShowDialog Then
                    output = ofd.FileName
                    success = True
                End If
            Case PurposeItem.FileSave, PurposeItem.FileSaveImplicit
                Dim sfd As Microsoft.Win32.SaveFileDialog = New Microsoft.Win32.SaveFileDialog
                sfd.Filter = fileFilter
                sfd.FileName = Me.Path
                sfd.Title = purposeCaption
                If sfd.ShowDialog Then
                    output = sfd.FileName
                    success = True
                End If
            Case PurposeItem.FolderSelect, PurposeItem.FolderImplicit, PurposeItem.Backgroundimage
                ' The folder picker is disposable, hence Using.
                Using CFD As Microsoft.WindowsAPICodePack.Dialogs.CommonOpenFileDialog = New Microsoft.WindowsAPICodePack.Dialogs.CommonOpenFileDialog
                    CFD.InitialDirectory = Me.Path
                    CFD.IsFolderPicker = True
                    If CFD.ShowDialog = Microsoft.WindowsAPICodePack.Dialogs.CommonFileDialogResult.Ok Then
                        success = True
                        output = CFD.FileName
                    Else
                        success = False
                    End If
                End Using
        End Select
        ' PurposeItem.None never sets success, so it returns False and leaves Path untouched.
        If success Then
            If Not output Is Nothing Then
                If Not output.Equals(Nothing) Then
                    If Not FileFunctions.IsPathRelative(output) Then
                        ' The result is stored relative only when its first character, the drive
                        ' letter, matches the reference. Example: "D:\x.xlsx" against "C:\Data\"
                        ' stays absolute.
                        If Char.ToUpperInvariant(output(0)).Equals(Char.ToUpperInvariant(Me.ReferencePath(0))) Then
                            MakePathRelative(output)
                        Else
                            Me.Path = output
                        End If
                    Else
                        Me.Path = output
                    End If
                Else
                    Me.Path = output
                End If
            Else
                Me.Path = output
            End If
            If (Not Me.Path Is Nothing) Then
                If (Not Me.Path.Equals(Nothing)) Then
                    If Not DoThisAfterSuccessfulFileOrFolderPick Is Nothing Then
                        ' A False from the callback clears Path, but the function still returns
                        ' True. Callers should check Path for Nothing.
                        If Not DoThisAfterSuccessfulFileOrFolderPick(Me.Path) Then Me.Path = Nothing
                    End If
                End If
            End If
        End If
        Return success
    End Function

    ''' <summary>
    ''' delegate needed for DoThisAfterSuccessfulFileOrFolderPick property, on which a function may be set by the calling module. Make sure function returns True if success, False if failure.
    ''' </summary>
    Public Delegate Function doThisAfterSuccessfulFileOrFolderPickFunction(strPath As String) As Boolean

    ''' <summary>
    ''' translates path to a relative path
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property RelativePath As String
        Get
            ' Reading this never changes Path.
            If Not FileFunctions.IsPathRelative(Path) Then
                Return FileFunctions.ConvertToRelativePath(Path, ReferencePath)
            Else
                Return Path
            End If
        End Get
    End Property

    ''' <summary>
    ''' translates path to an absolate path
    ''' </summary>
    ''' <returns>String</returns>
    Public ReadOnly Property AbsolutePath As String
        Get
            If FileFunctions.IsPathRelative(Path) Then
                Return FileFunctions.ConvertToAbsolutePath(Path, ReferencePath)
            Else
                Return Path
            End If
        End Get
    End Property


    ReadOnly Property GetAbsolutePathOrElseFallbackPath As String
        Get
            Dim ps As String
            Dim fallback As String
            Dim output As String
            If FileFunctions.IsPathRelative(Path) Then
                ps = FileFunctions.ConvertToAbsolutePath(Path, ReferencePath)
            Else
                ps = Path
            End If
            If System.IO.File.Exists(ps) Then
                output = ps
            Else
                ' If the resolved file is missing, the same file name is tried directly in the
                ' reference folder. Example: "sub\a.xlsx" with "C:\Data\" tries
                ' "C:\Data\sub\a.xlsx" and then "C:\Data\a.xlsx". Folders never match File.Exists.
                fallback = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_referencePath), System.IO.Path.GetFileName(Path))
                If System.IO.File.Exists(fallback) Then
                    output = fallback
                Else
                    output = Nothing
                End If
            End If
            Return output
        End Get
    End Property

    ''' <summary>
    ''' gets Filename of current path
    ''' </summary>
    ''' <returns></returns>
    ReadOnly Property Filename As String
        Get
            ' VB compares Nothing as "", so an empty Path also returns Nothing.
            Return If(Path <> Nothing, System.IO.Path.GetFileName(Path), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' when path is changed and a shield is used to display whether the path is existent or not, this event is fired
    ''' </summary>
    Event PathSelectModeChanged As EventHandler

End Class

' A window that lists the files in a chosen folder whose names end in one of a set of suffixes,
' and gives the result as one text in FileListString. The constructor sets up the path selector at
' the start path, defaults the filter to four image suffixes and makes the window its own binding
' source. Refresh reads the folder again through RefreshList, which normalizes the filter, can
' recurse and strip the base path, then filters and joins the names.
Imports System.ComponentModel
Imports GarveVio
Imports System.Windows.Controls
Imports System.Windows

Public Class FileList
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Backed by a dependency property so XAML can bind to it; the wrapper also raises
    ''' PropertyChanged, but bindings that write the property go straight to SetValue and skip that
    ''' wrapper.
    ''' </summary>
    Public Shared ReadOnly _FileListString As DependencyProperty = DependencyProperty.Register("FileListString", GetType(String), GetType(FileList))

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property FileListString As String
        Get
            Return GetValue(_FileListString)
        End Get
        Set(value As String)
            SetValue(_FileListString, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileListString"))
        End Set
    End Property

    Public Shared ReadOnly _FileFilter As DependencyProperty = DependencyProperty.Register("FileFilter", GetType(String), GetType(FileList))

    Public Property FileFilter As String
        Get
            Return GetValue(_FileFilter)
        End Get
        Set(value As String)
            SetValue(_FileFilter, value)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FileFilter"))
        End Set
    End Property

    Public Sub New(ByVal locale As String, startPath As String)
        MyBase.New(locale)
        Me.InitializeComponent()
        PathSelectFiles.PathHandling = New PathHandling(startPath)
        PathSelectFiles.PathAbsoluteRelativeButtonVisible = False
        PathSelectFiles.Purpose = PathHandling.PurposeItem.Backgroundimage
        FileFilter = ".BMP;.JPG;.GIF;.PNG"
        ' Set after the filter default, so the XAML bindings resolve against this window's own
        ' properties.
        DataContext = Me
    End Sub

    Private Sub Cancel_Click(sender As Object, e As Windows.RoutedEventArgs)
        Close()
    End Sub

    Private Sub PathSelect_TextChange(sender As Object, e As TextChangedEventArgs)
    End Sub

    Private Sub PathSelect_PathSelectModeChange(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub Refresh_Click(sender As Object, e As Windows.RoutedEventArgs)
        ' In Visual Basic a string compares equal to Nothing when it is empty, so both an unset
        ' and an empty path skip the refresh.
        If PathSelectFiles.AbsolutePath <> Nothing Then
            ' A folder that is missing or cannot be read is reported, and the list stays as it was.
            Try
                RefreshList()
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Private Sub RefreshList()
        Dim files() As String
        ' IsChecked is a nullable Boolean, and an unset box counts as unchecked; when checked,
        ' every subfolder is searched as well.
        If WithSubFolders.IsChecked Then
            files = System.IO.Directory.GetFiles(PathSelectFiles.AbsolutePath, "*.*", IO.SearchOption.AllDirectories)
        Else
            files = System.IO.Directory.GetFiles(PathSelectFiles.AbsolutePath)
        End If
        ' Commas, spaces and pipes all become semicolons, and the normalized text is written back
        ' to the filter box. For example, ".BMP|.PNG" becomes ".BMP;.PNG". Empty entries (as from
        ' ", " or a trailing ";") are dropped, since an empty suffix would match every file.
        FileFilter = FileFilter.Replace(",", ";").Replace(" ", ";").Replace("|", ";")
        Dim suffixList As New List(Of String)
        suffixList.AddRange(FileFilter.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries))
        Dim fileList As New List(Of String)
        fileList.AddRange(files)
        ' When relative paths are wanted, each path loses every occurrence of the base folder, so
        ' C:\Pics\a\b.png with base C:\Pics becomes \a\b.png. A path is then kept when,
        ' upper-cased, it ends with some suffix that is upper-cased and stripped of asterisks:
        ' *.png becomes .PNG and keeps b.png.
        fileList = fileList.Select(Function(s)
                                       If AsRelativePaths.IsChecked Then
                                           Return s.Replace(PathSelectFiles.AbsolutePath, "")
                                       Else
                                           Return s
                                       End If
                                   End Function).ToList.FindAll(Function(s) Not IsNothing(suffixList.Find(Function(t) s.ToUpper.EndsWith(t.ToUpper.Replace("*", "")))))
        ' One path per line; going through the property raises PropertyChanged so the bound text
        ' box shows the new list.
        FileListString = String.Join(vbCrLf, fileList)
    End Sub
End Class

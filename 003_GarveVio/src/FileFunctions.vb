Imports Microsoft.Win32
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

Public Module FileFunctions

    Public Function CleanFilename(filename As String, Optional cleanPathSeparator As Boolean = False) As String
        For k As Integer = 1 To Microsoft.VisualBasic.Len("\/:*?<>|")
            ' The directory and volume separators are left in place unless cleanPathSeparator
            ' is True, so a full path keeps its structure.
            If (cleanPathSeparator Or ("\/:*?<>|"(k - 1) <> Path.DirectorySeparatorChar And "\/:*?<>|"(k - 1) <> Path.VolumeSeparatorChar)) Then
                filename = filename.Replace(CStr("\/:*?<>|"(k - 1)), "")
            End If
        Next
        Return filename
    End Function

    ''' <summary>
    ''' Check whether a filepath leads to a file that can exist without actually writing to it, as writing can throw exceptions.
    ''' https://stackoverflow.com/questions/53731627/is-there-a-way-to-validate-a-file-path-without-having-the-file-created-and-witho
    ''' </summary>
    ''' <param name="path">path to check for validity</param>
    ''' <returns>whether or not a valid file could be created at the filepath given by 'path'.</returns>
    ''' <remarks></remarks>
    Public Function IsValidFilePath(path As String) As Boolean
        ' Returning early also keeps the Finally block from deleting a file that already
        ' existed.
        If System.IO.File.Exists(path) Then
            Return True
        End If

        Try
            ' Actually creating the file is the test. The Finally block removes it again even
            ' after Return True.
            System.IO.File.CreateText(path).Close()
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' don't forget to clean up!
            If System.IO.File.Exists(path) Then
                ' A failed delete is ignored, so the test file can remain on disk.
                Try
                    System.IO.File.Delete(path)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Function

    Public Function WriteAccess(ByVal fileName As String) As Boolean
        ' This just checks to see if there is a readonly flag on the file itself.
        ' It does not indicate that the file can't be changed by permission or by being open.
        Dim fi As FileInfo = New FileInfo(fileName)
        ' The read-only attribute alone is enough to return False.
        If fi.IsReadOnly Then Return False

        ' Next we'll try to find out if a DENY has been placed on the system for this file or directory.
        ' For this function to work, we must include a reference to System.Security.AccessControl in the References for this project
        Dim Rules As AuthorizationRuleCollection = File.GetAccessControl(fileName).GetAccessRules(True, True, GetType(SecurityIdentifier))
        ' WindowsIdentity.GetCurrent() gets current user
        ' .Groups lists the groups that user is in
        ' .User finds the specific user
        Dim UserGroups = WindowsIdentity.GetCurrent().Groups
        ' The rules were requested as SecurityIdentifier, so the group list and the user's SID
        ' string are compared like for like. Both explicit and inherited rules are included.
        Dim User = WindowsIdentity.GetCurrent().User.Value

        ' Rights are tested by flag, so any rule whose rights include WriteData
        ' counts here. If no matching Allow rule is found, the function returns False.
        If Rules.OfType(Of FileSystemAccessRule).Any(Function(r As FileSystemAccessRule) (UserGroups.Contains(r.IdentityReference) Or r.IdentityReference.Value = User) And r.AccessControlType = AccessControlType.Deny And (r.FileSystemRights And FileSystemRights.WriteData) = FileSystemRights.WriteData) Then Return False

        ' Now it checks for the more elusive WRITE permission
        ' If the file is coming from a network, it could be that a USER on a different domain has been given permission, or the entire domain has been granted WRITE permission.
        Return Rules.OfType(Of FileSystemAccessRule).Any(Function(r As FileSystemAccessRule) (UserGroups.Contains(r.IdentityReference) Or r.IdentityReference.Value = User) And r.AccessControlType = AccessControlType.Allow And (r.FileSystemRights And FileSystemRights.WriteData) = FileSystemRights.WriteData)

    End Function

    ''' <summary>
    ''' A path without a drive colon counts as relative, including UNC paths. A null path counts
    ''' as not relative.
    ''' </summary>
    Public Function IsPathRelative(t As String) As Boolean
        If IsNothing(t) Then Return False
        Return Not (t.Contains(Path.VolumeSeparatorChar))
    End Function

    ''' <summary>
    ''' Converts a relative path like "..\models\12345\drawings\orthos\100.00.77.0040-GK05-TX-ORT-003.dwg" to a rooted path like X:\1234\models\12345\drawings\orthos\100.00.77.0040-GK05-TX-ORT-003.dwg
    ''' by comparing the relative path with the rooted path
    ''' </summary>
    ''' <param name="Path"></param>
    ''' <param name="ReferencePath"></param>
    ''' <returns>absolute path</returns>
    ''' <remarks></remarks>
    Public Function ConvertToAbsolutePath(path As String, referencePath As String) As String
        ' Null, empty, drive-rooted and UNC paths are returned unchanged.
        If Not IsNothing(path) AndAlso Nothing <> path AndAlso Not path.Contains(IO.Path.VolumeSeparatorChar) AndAlso Left(path, 2) <> "\\" Then
            Try

                ' Each "..\" is 3 characters long. For example, "..\..\a.dwg" shrinks from 11
                ' to 5 characters, giving 2 levels up.
                Dim levelsUp As Integer = CInt((path.Length - path.Replace(".." & IO.Path.DirectorySeparatorChar, Nothing).Length) / 3)
                Dim referenceTail As String
                If levelsUp > 0 Then
                    referenceTail = referencePath
                    ' This strips leading folders until referenceTail holds the last levelsUp + 1
                    ' segments. For example, with reference "X:\a\b\c.dwg" and path "..\d.dwg",
                    ' referenceTail becomes "b\c.dwg" and the prefix becomes "X:\a\".
                    For k As Long = 1 To referencePath.Length - referencePath.Replace(CStr(IO.Path.DirectorySeparatorChar), "").Length - levelsUp
                        referenceTail = referenceTail.Substring(referenceTail.IndexOf(IO.Path.DirectorySeparatorChar) + 1)
                    Next
                Else
                    ' Without "..", the whole referencePath is kept as the prefix.
                    referenceTail = ""
                End If
                ' Every "..\" and ".\" is removed wherever it occurs in path, not only at the
                ' start.
                Return referencePath.Substring(0, referencePath.Length - referenceTail.Length) & path.Replace(".." & IO.Path.DirectorySeparatorChar, Nothing).Replace("." & IO.Path.DirectorySeparatorChar, Nothing)
            Catch ex As Exception
                ' Any failure gives Nothing rather than the input path.
                Return Nothing
            End Try
        Else
            Return path
        End If
    End Function

    Public Function ConvertToRelativePath(absolutePath As String, referencePath As String) As String
        ' A path with no drive colon is treated as already relative.
        If IsNothing(absolutePath) Then
            Return Nothing
        ElseIf Not absolutePath.Contains(Path.VolumeSeparatorChar) Then
            Return absolutePath
        End If
        Try
            ' The drive letters are compared case-insensitively by first character. A different
            ' drive throws, and the catch below returns just the file name.
            If Char.ToUpperInvariant(referencePath.First) = Char.ToUpperInvariant(absolutePath.First) Then
                Dim offset As Integer = 0
                Dim lastbackslash As Integer = 0
                ' Walks the common prefix, remembering the last separator both paths share.
                While offset < Math.Min(absolutePath.Length, referencePath.Length)
                    If Char.ToUpperInvariant(referencePath.ElementAt(offset)) = Char.ToUpperInvariant(absolutePath.ElementAt(offset)) Then
                        If referencePath.ElementAt(offset) = Path.DirectorySeparatorChar Then lastbackslash = offset
                    Else
                        Exit While
                    End If
                    offset = offset + 1
                End While
                If lastbackslash > 0 Then
                    ' For example, with reference "X:\a\b\c.dwg" and absolute "X:\a\d\e.dwg",
                    ' the shared prefix ends at 4 and one separator remains in "b\c.dwg",
                    ' giving ".\..\d\e.dwg". ConvertToAbsolutePath turns that back into the
                    ' absolute path.
                    Return "." & String.Concat(Enumerable.Repeat(Path.DirectorySeparatorChar & "..", referencePath.Substring(lastbackslash + 1).ToCharArray.Count(Function(s) s = Path.DirectorySeparatorChar))) & absolutePath.Substring(lastbackslash)
                End If
            Else
                Throw New Exception("There is no relative path from drive " & Char.ToUpper(referencePath.First) & ": to drive " & Char.ToUpper(absolutePath.First) & ":")
            End If
        Catch ex As Exception
            Try
                Return Path.GetFileName(absolutePath)
            Catch
            End Try
        End Try
        ' This is reached when no shared separator was found past position 0.
        Return absolutePath
    End Function

    Public Function GetRootedFilePath(absolute As String, relative As String) As String
        ' A rooted second argument is returned unchanged.
        If Not Path.IsPathRooted(relative) Then
            ' Replace starts at the second character, so a leading doubled separator of a
            ' network path is kept while later doubled separators are collapsed.
            relative = Path.Combine(absolute, relative)
            relative = Left(relative, 1) & Replace(relative, Path.DirectorySeparatorChar & Path.DirectorySeparatorChar, Path.DirectorySeparatorChar, 2)
        End If
        Return relative
    End Function

    ''' <summary>
    ''' Given the URL of a OneDrive file or folder, identifies the equivalent path of its local copy
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetLocalPath(Path As String) As String
        Dim NSubKey As String, UNS As String, MP As String, ShortPath As String

        ' First set up the OneDrive library in the Registry tree
        NSubKey = "Software\SyncEngines\Providers\OneDrive\"
        ' Any failure, including a missing OneDrive key, leaves Path unchanged.
        Try
            ' Open the main provider registry key
            Using ProviderKey As RegistryKey = Registry.CurrentUser.OpenSubKey(NSubKey)
            With ProviderKey

                For Each Element As String In .GetSubKeyNames
                    Using ElementKey As RegistryKey = .OpenSubKey(Element)
                    ' The first provider entry whose UrlNamespace starts the URL is used and
                    ' ends the search.
                    If ElementKey.GetValueNames.Contains("UrlNamespace") AndAlso Path.StartsWith(CStr(ElementKey.GetValue("UrlNamespace")), StringComparison.OrdinalIgnoreCase) Then

                        UNS = ElementKey.GetValue("UrlNamespace")
                        MP = ElementKey.GetValue("MountPoint")
                        ' Mid is 1-based, so the last character of the namespace is kept. A
                        ' trailing "/" therefore becomes the leading backslash of ShortPath.
                        ShortPath = Replace(Mid(Path, Len(UNS)), "/", "\")
                        Path = MP & ShortPath
                        ' Leading folders are dropped until MountPoint plus ShortPath exists
                        ' as a file or folder, or only one segment is left. For example,
                        ' "\x\y\a.xlsx" is tried as "\y\a.xlsx" and then "\a.xlsx".
                        While Not (Dir(Path, vbDirectory) <> "" Or InStr(2, ShortPath, "\") = 0)
                            ShortPath = Mid(ShortPath, InStr(2, ShortPath, "\"))
                            Path = MP & ShortPath
                        End While
                        Exit For
                    End If
                    End Using
                Next
            End With
            End Using
        Catch ex As Exception
        End Try
        ' Once a provider entry is used, the mapped path is returned even if it does not
        ' exist.
        Return Path
    End Function
End Module

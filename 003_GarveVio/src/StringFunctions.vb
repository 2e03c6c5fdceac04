''' <summary>
''' Collects the text between each needleStart and the next needleEnd that follows it, with
''' needleStart removed. For example, "[a][b]" with "[" and "]" gives "a" and "b". Collection stops
''' at the first start that has no matching end.
''' </summary>
Public Module StringFunctions
    Public Function extractSubStrings(ByVal haystack As String, ByVal needleStart As String, ByVal needleEnd As String) As List(Of String)
        Dim output As New List(Of String)
        Dim startIndex As Integer = 0

        While startIndex > -1
            startIndex = haystack.IndexOf(needleStart, startIndex)
            If startIndex > -1 Then
                Dim stringStartIndex As Integer = haystack.IndexOf(needleEnd, startIndex)
                If stringStartIndex < 0 Then Exit While
                Dim tmpString As String = haystack.Substring(startIndex, stringStartIndex - startIndex)
                tmpString = tmpString.Replace(needleStart, "")
                output.Add(tmpString)
                startIndex = haystack.IndexOf(needleStart, startIndex + 1)
            End If
        End While

        Return output
    End Function
End Module

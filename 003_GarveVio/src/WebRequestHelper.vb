' Fetches a URL with a GET request and returns the whole response body as a string, or Nothing
' when the request raises a WebException.
Imports System.IO
Imports System.Net

Public Module WebRequestHelper

    Public Function RestGet(ByVal url As String, Optional ByVal timeout As Integer = -1) As String

        Dim request As HttpWebRequest = Nothing
        Dim response As HttpWebResponse = Nothing
        Dim dataStream As StreamReader = Nothing
        Dim responseFromServer As String = Nothing

        Try
            request = WebRequest.Create(url)

            ' -1 keeps the request's default timeout; any other value, such as 5000, is taken as
            ' milliseconds.
            If timeout <> -1 Then request.Timeout = timeout

            response = request.GetResponse
            dataStream = New StreamReader(response.GetResponseStream)

            responseFromServer = dataStream.ReadToEnd
        Catch ex As WebException

        Finally

            If Not IsNothing(request) Then request.Abort()
            If Not IsNothing(dataStream) Then dataStream.Close()
            If response IsNot Nothing Then response.Close()

        End Try

        Return responseFromServer

    End Function

End Module

Imports Newtonsoft.Json

''' <summary>
''' A log entry that can be serialized as JSON
''' </summary>
Public Class JSONLogEntryBase

#Region "Properties"
    Public Property Message As String
    Public Property DateTime As DateTime
    Public Property Parameters As Dictionary(Of String, Object)
#End Region

#Region "CTOR"
    ''' <summary>
    ''' Creates a new LogEntry
    ''' </summary>
    ''' <param name="m">The Message to display</param>
    ''' <param name="args">Any amount of key/value pairs</param>
    Public Sub New(m As String, ParamArray args As Object())

        DateTime = Now
        Message = m

        Parameters = New Dictionary(Of String, Object)
        ' Arguments are read as alternating key/value pairs: ("id", 5, "name", "x") gives two
        ' entries. An odd count fails on args(i + 1), a repeated key fails in Add, and no
        ' arguments add nothing.
        For i As Integer = LBound(args) To UBound(args) Step 2
            Parameters.Add(args(i), args(i + 1))
        Next

    End Sub
#End Region

#Region "Functions"
    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me)
    End Function
#End Region

End Class

Public Class JSONLogEntryException
    Inherits JSONLogEntryBase

    Public StackTrace As String
    Public ErrorMessage As String
    Public HResult As Integer
    Public Source As String

    Public Sub New(m As String, ex As Exception, ParamArray args() As Object)
        ' The array is forwarded whole, so the same key/value pairing applies.
        MyBase.New(m, args)
        StackTrace = ex.StackTrace
        ErrorMessage = ex.Message
        HResult = ex.HResult
        Source = ex.Source
    End Sub
End Class

Imports System.IO

''' <summary>
''' Holds a stream for the length of a Using block and lets go of it on Dispose, disposing it too,
''' so nothing that kept this wrapper keeps the stream's buffer alive.
''' </summary>
Public Class WrappingStream
    Implements IDisposable

    Public WrappedStream As Stream

    Public Sub New(stream As Stream)
        WrappedStream = stream
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If WrappedStream IsNot Nothing Then WrappedStream.Dispose()
        WrappedStream = Nothing
    End Sub
End Class

' Keeps a table's name, worksheet name and address as plain strings, either read once from a live
' ListObject or supplied directly, together with a list of its columns.
Imports Microsoft.Office.Interop.Excel
Imports System.Collections.Generic

Public Class ListObjectPlus

    ReadOnly Property Name As String
    ReadOnly Property WorksheetName As String
    ReadOnly Property Address As String
    Property ListColumns As List(Of ListColumnPlus)

    Sub New(lo As ListObject)
        ListColumns = New List(Of ListColumnPlus)
        Dim ws As Worksheet = CType(lo.Parent, Worksheet)
        Dim r As Range = lo.Range
        _Name = lo.Name
        _WorksheetName = ws.Name
        _Address = r.Address
        ' The Range and Worksheet COM references taken for reading are passed to
        ' MarshalHelper.Release once their values have been copied into the fields.
        MarshalHelper.Release(r)
        MarshalHelper.Release(ws)
    End Sub

    Sub New(n As String, w As String, a As String)
        ListColumns = New List(Of ListColumnPlus)
        _Name = n
        _WorksheetName = w
        _Address = a
    End Sub

    Overrides Function Equals(obj As Object) As Boolean
        Return If(Not IsNothing(obj) AndAlso obj.GetType Is Me.GetType AndAlso Not IsNothing(obj) AndAlso CType(obj, ListObjectPlus).Name = Me.Name, True, False)
    End Function

End Class

' Describes a pivot table by name and worksheet; PivotFields stays Nothing until assigned, since
' the constructor does not create the list.
Imports System.Collections.Generic

Public Class PivotTablePlus

    Public Property Name As String
    Public Property WorksheetName As String
    Public Property PivotFields As List(Of PivotFieldPlus)

    Public Sub New(n As String, s As String)
        Me.Name = n
        Me.WorksheetName = s
    End Sub

    ''' <summary>
    ''' Name and worksheet must both match, so equal names on two sheets count as two tables.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Return If(Not IsNothing(obj) AndAlso obj.GetType Is Me.GetType AndAlso CType(obj, PivotTablePlus).Name = Me.Name AndAlso CType(obj, PivotTablePlus).WorksheetName = Me.WorksheetName, True, False)
    End Function

End Class

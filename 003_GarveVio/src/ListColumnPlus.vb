' Holds a table column's name and position with its owning table, and builds a structured
' reference such as Sales[Amount] from both names.
Imports Microsoft.Office.Interop.Excel

Public Class ListColumnPlus
    ReadOnly Property Name As String
    ReadOnly Property Index As Integer
    ReadOnly Property ListObjectplus As ListObjectPlus

    ReadOnly Property AddressName As String
        Get
            Return If(IsNothing(_listobjectplus), Nothing, _listobjectplus.Name & "[" & Name & "]")
        End Get
    End Property

    Sub New(lop As ListObjectPlus, n As String, i As Integer)
        _listobjectplus = lop
        _Name = n
        _Index = i
    End Sub

    ''' <summary>
    ''' Equality looks only at the column name, so same-named columns from different tables or
    ''' positions compare equal.
    ''' </summary>
    Overrides Function Equals(obj As Object) As Boolean
        Return If(Not IsNothing(obj) AndAlso obj.GetType Is Me.GetType AndAlso CType(obj, ListColumnPlus).Name = Me.Name, True, False)
    End Function

End Class

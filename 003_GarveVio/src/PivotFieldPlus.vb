''' <summary>
''' Holds a pivot field's name together with its row, column or unset role, and treats two instances
''' as equal by name, whatever their roles.
''' </summary>
Public Class PivotFieldPlus
    Public Enum FieldTypeEnum
        RowField
        ColumnField
        NotSet
    End Enum
    Public Property Name As String
    Public Property FieldType As FieldTypeEnum

    ''' <summary>
    ''' Stores both arguments as given, without any checks.
    ''' </summary>
    Public Sub New(n As String, f As FieldTypeEnum)
        Me.Name = n
        Me.FieldType = f
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Equal by Name and exact type only. FieldType is ignored.
        Return If(Not IsNothing(obj) AndAlso obj.GetType Is Me.GetType AndAlso CType(obj, PivotFieldPlus).Name = Me.Name, True, False)
    End Function

End Class

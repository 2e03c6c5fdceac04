''' <summary>
''' One variant's preflight result: the variant value and its cell, the macro errors, and the
''' checked slide loops of the template.
''' </summary>
Public Class PF_Presentation

    Public Property Workbook As Microsoft.Office.Interop.Excel.Workbook
    Public Property PFSlideLoops As New List(Of PF_SlideLoop)

    ''' <summary>
    ''' The variant value as the variant list holds it; Nothing in a single pass.
    ''' </summary>
    Public Property Var As Object
    Public Property VarAddress As String
    Public Property VarAddressA1 As String
    Public Property VBABeforeException As String
    Public Property VBAAfterException As String

    Public Sub New(wb As Microsoft.Office.Interop.Excel.Workbook)
        Workbook = wb
    End Sub

End Class

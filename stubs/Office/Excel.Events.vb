' Stand-in for the Excel object model (Microsoft.Office.Interop.Excel): the events the add-in
' handles on a source workbook and its Excel. They belong to a user working in Excel's window,
' which this stand-in has not, so nothing raises them.
Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Application
        Public Event WorkbookBeforeClose(Wb As Workbook, ByRef Cancel As Boolean)
    End Class

    Partial Public Class Workbook
        Public Event AfterSave(Success As Boolean)
    End Class

End Namespace

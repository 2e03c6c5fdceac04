' Declares parameterless delegate types that return an Excel workbook or an Excel application.
Imports Microsoft.Office.Interop

Public Class ExcelCallBackHelper
    Public Delegate Function GetWorkbookDelegate() As Microsoft.Office.Interop.Excel.Workbook
    Public Delegate Function GetXLSDelegate() As Excel.Application

End Class

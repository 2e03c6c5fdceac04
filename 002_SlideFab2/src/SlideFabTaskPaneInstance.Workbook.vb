Partial Public Class SlideFabTaskPaneInstance

    ''' <summary>
    ''' Makes the workbook this window's source: stores it, shows it on the ribbon, records its
    ''' path in the presentation, starts the range check and hands all of it to the panes.
    ''' </summary>
    Private Sub InitSlideFabTPI(workbook As Excel.Workbook)
        StopRangeValidityCheck()
        If Not IsNothing(_WB) Then RemoveHandler _WB.AfterSave, AddressOf Workbook_AfterSave
        WB = workbook
        WorkbookName = workbook.Name
        m_xls_hwnd = workbook.Application.Hwnd
        SetExcelRibbonState()
        GarveVio.PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_EXCELFILENAMEABSOLUTE", ExcelSourcePathHandling.AbsolutePath)
        GarveVio.PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_EXCELFILENAMERELATIVE", ExcelSourcePathHandling.RelativePath)
        GarveVio.PowerpointFunctions.WriteTag(Pres, "SLIDEFAB_EXCELFILEPATHSELECTMODERELATIVE", GarveVio.FileFunctions.IsPathRelative(ExcelSourcePathHandling.Path).ToString())
        AddHandler workbook.AfterSave, AddressOf Workbook_AfterSave

        m_RangeValidityCheck = New GarveVio.RangeValidityCheck(IsAtLeastOffice365or2019) With {.WBCallBack = Function() WB}
        AddHandler m_RangeValidityCheck.Workbook_Closed, AddressOf RangeValidityCheckReportedWorkbookClose
        m_RangeValidityCheck.StartCheck()

        Dim wbCallBack As GarveVio.ExcelCallBackHelper.GetWorkbookDelegate = Function() WB
        SS.WBCallBack = wbCallBack
        AM.WBCallBack = wbCallBack
        Advanced.WBCallBack = wbCallBack
        Preflight.WBCallBack = wbCallBack
        ' The reference fields suggest the workbook's tables, their columns and its names.
        AutoCompleteSuggestionSet = RenleDex.ReferenceEdit.GetAutoCompleteSuggestionSet(workbook)
        Dim suggestions As RenleDex.ReferenceEdit.GetAutoCompleteSuggestionSetDelegate = Function() AutoCompleteSuggestionSet
        SS.AutoCompleteSuggestionSetCallback = suggestions
        AM.AutoCompleteSuggestionSetCallback = suggestions
        Advanced.AutoCompleteSuggestionSetCallback = suggestions
        SS.SetRangeValidityCheck(m_RangeValidityCheck)
        AM.SetRangeValidityCheck(m_RangeValidityCheck)
        Advanced.SetRangeValidityCheck(m_RangeValidityCheck)
        SS.PPT = Globals.ThisAddIn.Application
        AM.PPT = Globals.ThisAddIn.Application
        Advanced.PPT = Globals.ThisAddIn.Application
        Preflight.PPT = Globals.ThisAddIn.Application
        Preflight.IsAtLeastPowerPoint365or2019 = IsAtLeastOffice365or2019
        AM.ActivePresentation = Pres
    End Sub

    ''' <summary>
    ''' Shows this window's workbook state on the ribbon even if it has not changed, as another
    ''' window may have shown its own meanwhile.
    ''' </summary>
    Friend Sub ShowExcelRibbonState()
        m_Last_State = ExcelRibbonStates.NotSet
        SetExcelRibbonState()
    End Sub

End Class

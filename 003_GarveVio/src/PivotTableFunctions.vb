' Reads pivot-table structure out of an Excel workbook through COM interop, copying pivot table,
' worksheet and field names into PivotTablePlus and PivotFieldPlus objects. It can also resolve a
' single pivot table or field from a text reference shaped like sheet!pivot<field>.
' GetPivotTablePluses and GetPivotFieldPluses both collect fields through
' GetPivotRowAndColumnFieldPluses, and GetPivotFieldInWorkbook finds its table through the
' string-parsing GetPivotTableInWorkbook overload. Intermediate COM objects are passed to
' Marshalhelper.Release once read. Functions that return a PivotTable or PivotField hand that COM
' reference to the caller, who must release it.
Imports System.Runtime.InteropServices

Public Module PivotTableFunctions
    ''' <summary>
    ''' Produces one entry per pivot table, in worksheet order and then table order within each
    ''' sheet. A Nothing workbook, or a workbook with no pivot tables, yields an empty list.
    ''' </summary>
    Public Function GetPivotTablePluses(wb As Microsoft.Office.Interop.Excel.Workbook) As List(Of PivotTablePlus)
        Dim PivotTablePluses As New List(Of PivotTablePlus)

        'get pivotSheet object                    
        If Not IsNothing(wb) Then
            'get all_data worksheet
            Dim sheets As Microsoft.Office.Interop.Excel.Sheets = wb.Worksheets

            'get all pivot tables
            For i As Integer = 1 To sheets.Count
                ' Excel collections are 1-based, so every loop here runs from 1 to Count.
                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = sheets(i)
                Dim worksheetPivotTables As Microsoft.Office.Interop.Excel.PivotTables = ws.PivotTables

                'find the pivot table with matching name
                If Not IsNothing(worksheetPivotTables) Then
                    For k As Integer = 1 To worksheetPivotTables.Count
                        Dim pivTable As Microsoft.Office.Interop.Excel.PivotTable = worksheetPivotTables.Item(k)

                        Dim pivotTablePlus As PivotTablePlus = New PivotTablePlus(pivTable.Name, ws.Name)
                        pivotTablePlus.PivotFields = GetPivotRowAndColumnFieldPluses(pivTable)
                        PivotTablePluses.Add(pivotTablePlus)

                        ' Only the Name strings were copied into PivotTablePlus, so the COM table
                        ' can be released here without affecting the stored entry.
                        Marshalhelper.Release(pivTable)
                    Next
                End If
                Marshalhelper.Release(worksheetPivotTables)
                Marshalhelper.Release(ws)
            Next
            Marshalhelper.Release(sheets)
        End If

        Return PivotTablePluses
    End Function

    ''' <summary>
    ''' Returns an empty list rather than Nothing when the workbook, sheet or table is missing, so
    ''' callers can iterate the result directly.
    ''' </summary>
    Public Function GetPivotFieldPluses(wb As Microsoft.Office.Interop.Excel.Workbook, strWorksheetName As String, strPivotTableName As String) As List(Of PivotFieldPlus)
        If Not IsNothing(wb) Then
            Dim pivTable As Microsoft.Office.Interop.Excel.PivotTable = GetPivotTableInWorkbook(wb, strWorksheetName, strPivotTableName)
            If Not IsNothing(pivTable) Then
                Dim pivotFieldPluses As List(Of PivotFieldPlus) = GetPivotRowAndColumnFieldPluses(pivTable)
                ' GetPivotTableInWorkbook hands its result to the caller, so this function must
                ' release it after reading the fields.
                Marshalhelper.Release(pivTable)
                Return pivotFieldPluses
            End If
        End If
        Return New List(Of PivotFieldPlus)
    End Function

    ''' <summary>
    ''' Lists row fields first and then column fields, tagging each with its kind. Data and page
    ''' fields are not read. A Nothing table gives an empty list.
    ''' </summary>
    Public Function GetPivotRowAndColumnFieldPluses(pt As Microsoft.Office.Interop.Excel.PivotTable) As List(Of PivotFieldPlus)
        Dim pivotFieldPluses As New List(Of PivotFieldPlus)
        If Not IsNothing(pt) Then

            Dim pivotRowFields As Microsoft.Office.Interop.Excel.PivotFields = pt.RowFields()
            If Not IsNothing(pivotRowFields) Then
                For i As Integer = 1 To pivotRowFields.Count
                    Dim pivField As Microsoft.Office.Interop.Excel.PivotField = pivotRowFields.Item(i)
                    pivotFieldPluses.Add(New PivotFieldPlus(pivField.Name, PivotFieldPlus.FieldTypeEnum.RowField))
                    Marshalhelper.Release(pivField)
                Next
            End If
            ' Called even when the collection is Nothing, because Release does nothing for
            ' Nothing.
            Marshalhelper.Release(pivotRowFields)

            Dim pivotColumnFields As Microsoft.Office.Interop.Excel.PivotFields = pt.ColumnFields()
            If Not IsNothing(pivotColumnFields) Then
                For j As Integer = 1 To pivotColumnFields.Count
                    Dim pivField As Microsoft.Office.Interop.Excel.PivotField = pivotColumnFields.Item(j)
                    pivotFieldPluses.Add(New PivotFieldPlus(pivField.Name, PivotFieldPlus.FieldTypeEnum.ColumnField))
                    Marshalhelper.Release(pivField)
                Next
            End If
            Marshalhelper.Release(pivotColumnFields)
        End If
        Return pivotFieldPluses
    End Function

    ''' <summary>
    ''' Stops scanning at the first worksheet whose PivotTables collection holds a pivot table.
    ''' </summary>
    Public Function WbHasPivotTables(wb As Microsoft.Office.Interop.Excel.Workbook) As Boolean
        Dim bRetVal As Boolean = False
        'get pivotSheet object                    
        'get all_data worksheet
        Dim sheets As Microsoft.Office.Interop.Excel.Sheets = wb.Worksheets
        If Not IsNothing(sheets) Then

            'get all pivot tables
            For i As Integer = 1 To sheets.Count
                Dim ws As Microsoft.Office.Interop.Excel.Worksheet = sheets(i)

                ' Declared as Object, so Count is resolved late-bound at run time.
                Dim worksheetPivotTables As Object = ws.PivotTables
                If Not IsNothing(worksheetPivotTables) AndAlso worksheetPivotTables.Count > 0 Then
                    bRetVal = True
                End If
                Marshalhelper.Release(worksheetPivotTables)
                Marshalhelper.Release(ws)
                ' Both COM objects are already released before the loop exits on the first sheet
                ' that has a pivot table.
                If bRetVal Then
                    Exit For
                End If
            Next
        End If
        Marshalhelper.Release(sheets)
        Return bRetVal
    End Function

    ''' <summary>
    ''' Returns Nothing when the workbook or sheet name is Nothing, when the sheet is absent, or
    ''' when Excel raises a COMException for an unknown pivot name. A returned table must be
    ''' released by the caller.
    ''' </summary>
    Public Function GetPivotTableInWorkbook(wb As Microsoft.Office.Interop.Excel.Workbook, worksheetName As String, pivotName As String) As Microsoft.Office.Interop.Excel.PivotTable
        If Not IsNothing(wb) AndAlso Not IsNothing(worksheetName) AndAlso WorkbookFunctions.WorksheetExists(wb, worksheetName) Then
            Try
                Return CType(CType(wb.Worksheets(worksheetName), Microsoft.Office.Interop.Excel.Worksheet).PivotTables(pivotName), Microsoft.Office.Interop.Excel.PivotTable)
            Catch ex As COMException
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses a reference such as 'Sales'!Pivot1&lt;Region&gt;. The sheet is the text before the
    ''' first "!" with apostrophes stripped (Sales), and the pivot name is the text after it up to
    ''' the first "&lt;" (Pivot1). The reference must be longer than the combined delimiter lengths,
    ''' which is more than 3 characters with the defaults.
    ''' </summary>
    Public Function GetPivotTableInWorkbook(wb As Microsoft.Office.Interop.Excel.Workbook, worksheetPivotTableName As String, Optional sheetDelim As String = "!", Optional pivotDelimLeft As String = "<", Optional pivotDelimRight As String = ">") As Microsoft.Office.Interop.Excel.PivotTable
        Dim tgtPivotTable As Microsoft.Office.Interop.Excel.PivotTable = Nothing
        If Not IsNothing(wb) AndAlso worksheetPivotTableName.Length > sheetDelim.Length + pivotDelimLeft.Length + pivotDelimRight.Length Then
            Dim strWorksheetName As String = Nothing
            If worksheetPivotTableName.Contains(sheetDelim) Then
                strWorksheetName = worksheetPivotTableName.Substring(0, worksheetPivotTableName.IndexOf(sheetDelim)).Replace("'", "")
            End If
            If Not IsNothing(strWorksheetName) AndAlso WorkbookFunctions.WorksheetExists(wb, strWorksheetName) Then
                Dim pivName As String = worksheetPivotTableName.Substring(worksheetPivotTableName.IndexOf(sheetDelim) + sheetDelim.Length)
                ' If no "<" follows the sheet part, no lookup happens and Nothing is returned,
                ' even though the sheet exists.
                If pivName.Contains(pivotDelimLeft) Then
                    pivName = pivName.Substring(0, pivName.IndexOf(pivotDelimLeft))
                    Dim wsh As Microsoft.Office.Interop.Excel.Worksheet = wb.Worksheets(strWorksheetName)
                    Try
                        tgtPivotTable = CType(wsh.PivotTables(pivName), Microsoft.Office.Interop.Excel.PivotTable)
                    Catch ex As COMException
                    End Try
                    Marshalhelper.Release(wsh)
                End If
            Else 'try to find the pivot table in all sheets
                ' Reached when there is no "!" or the named sheet is absent. Here the whole
                ' reference string is compared exactly with each pivot table name, so only a bare
                ' name like Pivot1 can match.
                Dim sheets As Microsoft.Office.Interop.Excel.Sheets = wb.Worksheets
                If Not IsNothing(sheets) Then
                    For i As Integer = 1 To sheets.Count
                        Dim ws As Microsoft.Office.Interop.Excel.Worksheet = sheets(i)
                        Dim allDataWorksheetPivotTables As Microsoft.Office.Interop.Excel.PivotTables = ws.PivotTables
                        If Not IsNothing(allDataWorksheetPivotTables) Then
                            For j As Integer = 1 To allDataWorksheetPivotTables.Count
                                Dim pt As Microsoft.Office.Interop.Excel.PivotTable = allDataWorksheetPivotTables.Item(j)
                                If pt.Name = worksheetPivotTableName Then
                                    ' The matching table is kept as the result, and Exit For skips
                                    ' its release below; ownership passes to the caller.
                                    tgtPivotTable = pt
                                    Exit For
                                End If
                                Marshalhelper.Release(pt)
                            Next
                        End If
                        Marshalhelper.Release(allDataWorksheetPivotTables)
                        Marshalhelper.Release(ws)
                        ' Stops scanning further sheets once a match is found; the current sheet's
                        ' objects were released just above.
                        If Not IsNothing(tgtPivotTable) Then
                            Exit For
                        End If
                    Next
                End If
                Marshalhelper.Release(sheets)
            End If
        End If
        Return tgtPivotTable
    End Function

    ''' <summary>
    ''' Example: Data!PT&lt;Region&gt; resolves table PT on sheet Data, then takes the text between
    ''' the first "&lt;" and the next "&gt;" as the field name, Region. The returned field must be
    ''' released by the caller.
    ''' </summary>
    Public Function GetPivotFieldInWorkbook(wb As Microsoft.Office.Interop.Excel.Workbook, worksheetPivotTableFieldName As String, Optional sheetDelim As String = "!", Optional pivotDelimLeft As String = "<", Optional pivotDelimRight As String = ">") As Microsoft.Office.Interop.Excel.PivotField
        Dim retValPivotField As Microsoft.Office.Interop.Excel.PivotField = Nothing
        If Not IsNothing(wb) AndAlso worksheetPivotTableFieldName.Length > sheetDelim.Length + pivotDelimLeft.Length + pivotDelimRight.Length Then
            Dim pivotTableInWorkbook As Microsoft.Office.Interop.Excel.PivotTable = GetPivotTableInWorkbook(wb, worksheetPivotTableFieldName, sheetDelim, pivotDelimLeft, pivotDelimRight)
            If Not IsNothing(pivotTableInWorkbook) Then
                Dim pivotFieldName As String = worksheetPivotTableFieldName.Substring(worksheetPivotTableFieldName.IndexOf(pivotDelimLeft) + pivotDelimLeft.Length)
                pivotFieldName = pivotFieldName.Substring(0, pivotFieldName.IndexOf(pivotDelimRight))
                ' No exception handling surrounds this lookup, so any error from PivotFields
                ' reaches the caller, and the table is then not released.
                retValPivotField = CType(pivotTableInWorkbook.PivotFields(pivotFieldName), Microsoft.Office.Interop.Excel.PivotField)
                ' The table is no longer needed once the field has been obtained from it, so it is
                ' released here.
                Marshalhelper.Release(pivotTableInWorkbook)
            End If
        End If
        Return retValPivotField
    End Function

End Module

' Walks an Excel workbook's worksheets and their tables (list objects) through Office interop. It
' either returns the live COM objects or copies table names, sheet names, range addresses and
' column names into ListObjectPlus and ListColumnPlus records. Intermediate COM objects such as
' sheet collections, sheets, table collections and unmatched items are passed to
' MarshalHelper.Release once used, while objects returned to the caller are not.
' ClearListobjectFormatting and ReapplyListobjectFormatting work as a pair: the first strips table
' styles within a range and returns name-to-style pairs, and the second sets them back by name.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Public Module ListObjectFunctions
#Region "GetListObject[Plus]"
    ''' <summary>
    ''' Returns the first table, in sheet order, whose name matches exactly. It returns Nothing when
    ''' wb is Nothing, when no table matches, or when any exception occurs. The matched object is
    ''' not released, so the caller owns it.
    ''' </summary>
    Public Function GetListObjectInWorkbook(ByRef wb As Excel.Workbook,
                                            ByVal strListObjectName As String) As Excel.ListObject
        Dim lo As Excel.ListObject = Nothing
        Try
            If Not IsNothing(wb) Then
                Dim sheets As Excel.Sheets = wb.Worksheets
                Dim sheetsCount As Integer = sheets.Count
                For sI As Integer = 1 To sheetsCount
                    ' After a match, the outer loop still runs but fetches nothing, because Exit
                    ' For below leaves only the inner loop.
                    If IsNothing(lo) Then
                        Dim sheet As Excel.Worksheet = sheets(sI)
                        Dim loOnSheets As Excel.ListObjects = sheet.ListObjects
                        Dim loOnSheetsCount As Integer = loOnSheets.Count
                        For cI As Integer = 1 To loOnSheetsCount
                            Dim lO2 As Excel.ListObject = loOnSheets(cI)
                            If lO2.Name = strListObjectName Then
                                lo = lO2
                                Exit For
                            Else
                                ' A table that does not match is released at once because it is
                                ' not returned.
                                MarshalHelper.Release(lO2)
                                lO2 = Nothing
                            End If
                        Next
                        MarshalHelper.Release(loOnSheets)
                        MarshalHelper.Release(sheet)
                        loOnSheets = Nothing
                        sheet = Nothing
                    End If
                Next
                MarshalHelper.Release(sheets)
            End If
        Catch ex As Exception

        End Try
        Return lo
    End Function

    ''' <summary>
    ''' Collects every table of every worksheet, ordered by sheet and then by table. The returned
    ''' COM objects are not released and stay the caller's to release. If an exception occurs, the
    ''' tables gathered so far are returned.
    ''' </summary>
    Public Function GetListObjectList(wb As Excel.Workbook) As List(Of Excel.ListObject)
        Dim ReturnList As New List(Of Excel.ListObject)
        Try
            If Not IsNothing(wb) Then
                Dim sheets As Excel.Sheets = wb.Worksheets
                Dim sheetsCount As Integer = sheets.Count
                For sI As Integer = 1 To sheetsCount
                    Dim sheet As Excel.Worksheet = sheets(sI)
                    Dim loOnSheets As Excel.ListObjects = sheet.ListObjects
                    Dim loOnSheetsCount As Integer = loOnSheets.Count
                    For cI As Integer = 1 To loOnSheetsCount
                        Dim lO2 As Excel.ListObject = loOnSheets(cI)
                        ReturnList.Add(lO2)
                    Next
                    MarshalHelper.Release(loOnSheets)
                    MarshalHelper.Release(sheet)
                    loOnSheets = Nothing
                    sheet = Nothing
                Next
                MarshalHelper.Release(sheets)
            End If
        Catch ex As Exception

        End Try
        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns all the listobjects in the workbook as a list of listobject plus
    ''' </summary>
    ''' <param name="wb"></param>
    ''' <param name="WithListColumns"></param>
    ''' <returns></returns>
    Public Function GetListObjectPluses(wb As Excel.Workbook,
                                        Optional WithListColumns As Boolean = False) As List(Of ListObjectPlus)
        ' Each sheet is handed to the worksheet overload below, which catches its own errors. An
        ' exception while fetching sheets here ends the loop and returns what was collected so
        ' far.
        Dim ReturnList As New List(Of ListObjectPlus)
        Try
            If Not IsNothing(wb) Then
                Dim sheets As Excel.Sheets = wb.Worksheets
                Dim sheetsCount As Integer = sheets.Count
                For sI As Integer = 1 To sheetsCount
                    Dim sheet As Excel.Worksheet = sheets(sI)
                    ReturnList.AddRange(GetListObjectPluses(sheet, WithListColumns))
                    MarshalHelper.Release(sheet)
                    sheet = Nothing
                Next
                MarshalHelper.Release(sheets)
            End If
        Catch ex As Exception

        End Try
        Return ReturnList
    End Function

    ''' <summary>
    ''' Builds one ListObjectPlus per table from the table name, the worksheet name and the range
    ''' address. Column descriptions are added only when WithListColumns is True. Each live table is
    ''' released once its values are copied.
    ''' </summary>
    Public Function GetListObjectPluses(ws As Excel.Worksheet,
                                        Optional WithListColumns As Boolean = False) As List(Of ListObjectPlus)
        Dim ReturnList As New List(Of ListObjectPlus)
        Try
            If Not IsNothing(ws) Then
                Dim loOnSheets As Excel.ListObjects = ws.ListObjects
                Dim loOnSheetsCount As Integer = loOnSheets.Count
                For cI As Integer = 1 To loOnSheetsCount
                    Dim lo As Excel.ListObject = loOnSheets.Item(cI)
                    Dim lOP As New ListObjectPlus(lo.Name, ws.Name, lo.Range.Address)
                    If WithListColumns Then
                        lOP.ListColumns = ListObjectFunctions.GetListColmnPluses(lo)
                    End If
                    ReturnList.Add(lOP)
                    MarshalHelper.Release(lo)
                    lo = Nothing
                Next
                MarshalHelper.Release(loOnSheets)
                loOnSheets = Nothing
            End If
        Catch ex As Exception

        End Try
        Return ReturnList
    End Function

    ''' <summary>
    ''' Wraps whatever GetListObjectInWorkbook returns. An unmatched name therefore passes Nothing
    ''' to the ListObjectPlus constructor, and this method returns Nothing only when wb itself is
    ''' Nothing.
    ''' </summary>
    Public Function GetListObjectPlus(wb As Excel.Workbook, ByVal strListObjectName As String) As ListObjectPlus
        If Not IsNothing(wb) Then
            Dim lo As Excel.ListObject = GetListObjectInWorkbook(wb, strListObjectName)
            Return New ListObjectPlus(lo)
        Else
            Return Nothing
        End If
    End Function

#End Region
#Region "GetListColumn[Plus]"
    ''' <summary>
    ''' Finds the named table by searching all sheets, returns its column descriptions and then
    ''' releases the table. A missing workbook or table gives an empty list rather than Nothing.
    ''' </summary>
    Public Function GetListColumnPluses(wb As Excel.Workbook, ByVal strListObjectName As String) As List(Of ListColumnPlus)
        If Not IsNothing(wb) Then
            Dim lo As Excel.ListObject = GetListObjectInWorkbook(wb, strListObjectName)
            If Not IsNothing(lo) Then
                Dim result As List(Of ListColumnPlus) = GetListColmnPluses(lo)
                MarshalHelper.Release(lo)
                Return result
            End If
        End If
        Return New List(Of ListColumnPlus)
    End Function


    ''' <summary>
    ''' Looks the table up directly by sheet name and table name instead of searching every sheet.
    ''' These lookups are not inside a Try, so an unknown sheet or table name raises Excel's COM
    ''' error to the caller.
    ''' </summary>
    Public Function GetListColumnPluses(wb As Excel.Workbook,
                                        sheetName As String,
                                        strListObjectName As String) As List(Of ListColumnPlus)
        If Not IsNothing(wb) Then
            Dim ws As Excel.Worksheet = wb.Worksheets(sheetName)
            Dim los As Excel.ListObjects = ws.ListObjects
            Dim lo As Excel.ListObject = los.Item(strListObjectName)
            Dim result As New List(Of ListColumnPlus)
            If Not IsNothing(lo) Then
                result = GetListColmnPluses(lo)
                MarshalHelper.Release(lo)
            End If

            MarshalHelper.Release(los)
            MarshalHelper.Release(ws)
            Return result
        End If
        Return New List(Of ListColumnPlus)
    End Function

    ''' <summary>
    ''' Returns one ListColumnPlus per column, each tied to a ListObjectPlus built from the table
    ''' and carrying the column name and its 1-based Index. Any exception is caught and the columns
    ''' read so far are returned. The ListColumns collection is released in Finally even on failure,
    ''' while lo itself is left to the caller.
    ''' </summary>
    Public Function GetListColmnPluses(lo As Excel.ListObject) As List(Of ListColumnPlus)
        Dim ReturnList As New List(Of ListColumnPlus)
        Try
            Dim SNamePlus As New ListObjectPlus(lo)
            If Not IsNothing(lo) Then
                Dim lcs As Excel.ListColumns = Nothing
                Try
                    lcs = lo.ListColumns
                    Dim LCCount As Integer = lcs.Count
                    For cI As Integer = 1 To LCCount
                        Dim lc As Excel.ListColumn = lcs(cI)
                        ReturnList.Add(New ListColumnPlus(SNamePlus, lc.Name, lc.Index))
                        MarshalHelper.Release(lc)
                    Next
                Catch e1 As System.Runtime.InteropServices.COMException
                Catch ex As Exception
                Finally
                    MarshalHelper.Release(lcs)
                End Try
            End If
        Catch e1 As System.Runtime.InteropServices.COMException
        Catch ex As Exception
        End Try
        Return ReturnList
    End Function
#End Region

    ''' <summary>
    ''' Pairs each table's name with its column descriptions, for every table on every sheet. No Try
    ''' surrounds these loops, so COM errors propagate to the caller.
    ''' </summary>
    Public Function GetListObjectColumnDescription(wb As Excel.Workbook) As List(Of Tuple(Of String, List(Of ListColumnPlus)))
        Dim ReturnList As New List(Of Tuple(Of String, List(Of ListColumnPlus)))
        If Not IsNothing(wb) Then
            Dim sheets As Excel.Sheets = wb.Worksheets
            Dim sheetsCount As Integer = sheets.Count
            For sI As Integer = 1 To sheetsCount
                Dim sheet As Excel.Worksheet = sheets(sI)
                Dim lOsOnSheets As Excel.ListObjects = sheet.ListObjects
                Dim loOnSheetsCount As Integer = lOsOnSheets.Count
                For cI As Integer = 1 To loOnSheetsCount
                    Dim loPpL As Excel.ListObject = lOsOnSheets(cI)
                    ReturnList.Add(New Tuple(Of String, List(Of ListColumnPlus))(loPpL.Name, GetListColmnPluses(loPpL)))

                    MarshalHelper.Release(loPpL)
                    loPpL = Nothing
                Next
                MarshalHelper.Release(lOsOnSheets)
                MarshalHelper.Release(sheet)
                lOsOnSheets = Nothing
                sheet = Nothing
            Next
            MarshalHelper.Release(sheets)
        End If
        Return ReturnList
    End Function

    ''' <summary>
    ''' Returns the first column whose name equals n exactly. It returns Nothing when lo is Nothing,
    ''' when n is Nothing or empty (both compare equal to Nothing), or when no column matches. The
    ''' returned column is not released and belongs to the caller.
    ''' </summary>
    Public Function GetListColumnByName(ByRef lo As Excel.ListObject, n As String) As Excel.ListColumn
        Dim R As Excel.ListColumn = Nothing
        If Not IsNothing(lo) Then
            If Not n = Nothing Then
                Dim lcs As Excel.ListColumns = lo.ListColumns
                Dim lcCount As Integer = lcs.Count
                For cI As Integer = 1 To lcCount
                    Dim lc As Excel.ListColumn = lcs(cI)
                    If lc.Name = n Then
                        R = lc
                        Exit For
                    Else
                        MarshalHelper.Release(lc) : lc = Nothing
                    End If
                Next
                MarshalHelper.Release(lcs) : lcs = Nothing
            End If
        End If

        Return R
    End Function

    ''' <summary>
    ''' Releases the worksheet at once and returns only its table collection, which the caller must
    ''' release.
    ''' </summary>
    Public Function GetListObjectsOnWorksheet(rng As Excel.Range) As Excel.ListObjects
        Dim sheet As Excel.Worksheet = rng.Worksheet
        Dim loOnSheets As Excel.ListObjects = sheet.ListObjects
        MarshalHelper.Release(sheet)
        sheet = Nothing
        Return loOnSheets
    End Function

    ''' <summary>
    ''' Clears the tablestyle from all listobjects on the range's worksheet that intersect the given range
    ''' and returns a dictionary with the listObject's name and its style
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="log">The Logger</param>
    ''' <returns></returns>
    Public Function ClearListobjectFormatting(ByRef rng As Excel.Range, ByRef log As AltaVel.HSLogger) As Dictionary(Of String, String)
        ' The table collection comes from GetListObjectsOnWorksheet; both it and the Application
        ' object are released after the loop.
        Dim ListObjectsOnSheet As Excel.ListObjects = GetListObjectsOnWorksheet(rng)
        Dim app As Excel.Application = rng.Application
        Dim ReturnDict As New Dictionary(Of String, String)
        Dim listObjectCount As Integer = ListObjectsOnSheet.Count
        For cI As Integer = 1 To listObjectCount
            Dim lo As Excel.ListObject = ListObjectsOnSheet.Item(cI)
            ' Application.Intersect returns Nothing when the table's range does not overlap rng,
            ' so only tables that overlap the range are read and cleared.
            If Not IsNothing(app.Intersect(rng, lo.Range)) Then
                Try
                    ' A name is recorded only when the style converts to Excel.TableStyle. A
                    ' String or Nothing value makes the CType or the Name read throw, and the
                    ' empty Catch discards that, as it does a duplicate dictionary key.
                    If IsNothing(TryCast(lo.TableStyle, String)) OrElse CStr(lo.TableStyle) <> vbNullChar Then
                        ReturnDict.Add(lo.Name, CType(lo.TableStyle, Excel.TableStyle).Name)
                    End If
                Catch ex As Exception
                Finally
                    ' Finally clears the style even when reading it failed, so every overlapping
                    ' table ends up without a style whether or not its style was recorded.
                    lo.TableStyle = Nothing
                End Try
            End If

            MarshalHelper.Release(lo)
        Next
        MarshalHelper.Release(ListObjectsOnSheet)
        MarshalHelper.Release(app)
        Return ReturnDict
    End Function
    ''' <summary>
    ''' Reapplies the style settings to the listobjects based in the
    ''' given dictionary.
    ''' </summary>
    ''' <param name="rng"></param>
    ''' <param name="loStyle">A listobject/style dictionary</param>
    ''' <param name="log">The logger</param>
    Public Sub ReapplyListobjectFormatting(ByRef rng As Excel.Range, loStyle As Dictionary(Of String, String), ByRef log As AltaVel.HSLogger)
        ' Resolves the range's worksheet, hands it to the worksheet overload, and then releases
        ' the sheet.
        Dim sheet As Excel.Worksheet = rng.Worksheet
        ReapplyListobjectFormatting(sheet, loStyle, log)
        MarshalHelper.Release(sheet)
    End Sub

    ''' <summary>
    ''' Looks up each recorded table by name on this sheet and sets TableStyle back to the stored
    ''' style name. A name that is no longer on the sheet makes the Item lookup throw with no Catch
    ''' here, so the remaining entries are not applied.
    ''' </summary>
    Public Sub ReapplyListobjectFormatting(ByRef ws As Excel.Worksheet, loStyle As Dictionary(Of String, String), ByRef log As AltaVel.HSLogger)
        Dim listObjectsOnSheet As Excel.ListObjects = ws.ListObjects
        For Each kvp As KeyValuePair(Of String, String) In loStyle
            Dim lo As Excel.ListObject = listObjectsOnSheet.Item(kvp.Key)
            lo.TableStyle = kvp.Value
            MarshalHelper.Release(lo) : lo = Nothing
        Next
        MarshalHelper.Release(listObjectsOnSheet)
    End Sub
End Module

Imports EXCELINTEROP = Microsoft.Office.Interop.Excel
Public Module WorksheetFunctions
    ''' <summary>
    ''' Returns a list of all sheetnames in the workbook.
    ''' </summary>
    ''' <param name="wb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSheetNameList(wb As EXCELINTEROP.Workbook) As List(Of String)
        Dim sheets As EXCELINTEROP.Sheets
        Dim resultList As New List(Of String)

        ' Errors are swallowed, so a partial or empty list is returned instead of an
        ' exception.
        Try
            ' Worksheets holds only worksheets, so the cast below holds for every item.
            sheets = wb.Worksheets
            ' Office collections are 1-based, so an empty collection skips the loop.
            For idx As Integer = 1 To sheets.Count
                Dim ws As EXCELINTEROP.Worksheet = DirectCast(sheets.Item(idx), EXCELINTEROP.Worksheet)
                resultList.Add(ws.Name)
                ' Each COM wrapper is released as soon as its name is read.
                MarshalHelper.Release(ws)
            Next
        Catch ex As Exception

        Finally
            MarshalHelper.Release(sheets)
        End Try
        Return resultList
    End Function

    ''' <summary>
    ''' Returns a list of all chart names in the workbook.
    ''' </summary>
    ''' <param name="wb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetChartNameList(wb As EXCELINTEROP.Workbook) As List(Of String)
        Dim sheets As EXCELINTEROP.Sheets
        Dim resultList As New List(Of String)

        Try
            ' Charts holds only chart sheets, not charts embedded in worksheets.
            sheets = wb.Charts
            For idx As Integer = 1 To sheets.Count
                Dim ws As EXCELINTEROP.Chart = DirectCast(sheets.Item(idx), EXCELINTEROP.Chart)
                resultList.Add(ws.Name)
                MarshalHelper.Release(ws)
            Next
        Catch ex As Exception

        Finally
            MarshalHelper.Release(sheets)
        End Try
        Return resultList
    End Function

#Region "Shape Functions"
    ''' <summary>
    ''' Returns a list of shapes matching name from worksheet.
    ''' </summary>
    ''' <param name="ws"></param>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetShapesByName(ws As EXCELINTEROP.Worksheet, name As String) As List(Of EXCELINTEROP.Shape)
        ' Matching shapes are returned unreleased; the caller owns them and must release each
        ' one.
        Dim result As New List(Of EXCELINTEROP.Shape)
        Dim xlsShapes As EXCELINTEROP.Shapes = ws.Shapes
        For idx As Integer = 1 To xlsShapes.Count
            Dim xlsShape As EXCELINTEROP.Shape = xlsShapes.Item(idx)
            If xlsShape.Name = name Then
                result.Add(xlsShape)
            Else
                MarshalHelper.Release(xlsShape)
            End If
        Next
        MarshalHelper.Release(xlsShapes)
        Return result
    End Function

    ''' <summary>
    ''' Removes any shape from worksheet that matches name.
    ''' </summary>
    ''' <param name="ws"></param>
    ''' <param name="name"></param>
    ''' <remarks></remarks>
    Public Sub RemoveShapesByName(ws As EXCELINTEROP.Worksheet, name As String)
        Dim xlsShapes As EXCELINTEROP.Shapes = ws.Shapes
        ' The loop runs backwards so deleting a shape does not shift the indexes still to be
        ' visited.
        For idx As Integer = xlsShapes.Count To 1 Step -1
            Dim xlsShape As EXCELINTEROP.Shape = xlsShapes.Item(idx)
            If xlsShape.Name = name Then
                xlsShape.Delete()
            End If
            ' Released after Delete as well, since the wrapper still holds its own reference.
            MarshalHelper.Release(xlsShape)
        Next
        MarshalHelper.Release(xlsShapes)
    End Sub

    ''' <summary>
    ''' Returns the number of shapes in the worksheet that match name.
    ''' </summary>
    ''' <param name="ws"></param>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ShapeCountByName(ws As EXCELINTEROP.Worksheet, name As String) As Integer
        Dim result As Integer = 0
        Dim xlsShapes As EXCELINTEROP.Shapes = ws.Shapes
        ' Direction makes no difference here because nothing is removed.
        For idx As Integer = xlsShapes.Count To 1 Step -1
            Dim xlsShape As EXCELINTEROP.Shape = xlsShapes.Item(idx)
            If xlsShape.Name = name Then
                result += 1
            End If
            MarshalHelper.Release(xlsShape)
        Next
        MarshalHelper.Release(xlsShapes)
        Return result
    End Function
#End Region

    ''' <summary>
    ''' Clears the usedrange (Clear Contents, Comments, Notes and Outline).
    ''' </summary>
    ''' <param name="ws"></param>
    ''' <remarks></remarks>
    Public Sub ClearUsedrange(ByRef ws As EXCELINTEROP.Worksheet)
        ' Starts as Nothing so Finally has a value to pass even if UsedRange fails.
        Dim usedRange As EXCELINTEROP.Range = Nothing
        ' Errors are swallowed, so a failed clear leaves the sheet partly cleared without
        ' notice.
        Try
            usedRange = ws.UsedRange
            ' Cell formatting stays; only contents, comments, notes and outline grouping are
            ' removed.
            usedRange.ClearContents()
            usedRange.ClearComments()
            usedRange.ClearNotes()
            usedRange.ClearOutline()
        Catch ex As Exception
        Finally
            MarshalHelper.Release(usedRange)
            usedRange = Nothing
        End Try
    End Sub
End Module

' Draws and removes a red, unfilled rectangle named RangeHighlightName over a workbook range to
' mark it. AddRangeHighlight remembers the last marker for each workbook name in a shared
' dictionary, so the previous marker is deleted before a new one is drawn. RemoveRangeHighlight
' sweeps every worksheet for shapes with that name.
Imports Microsoft.Office.Interop.Excel

Public Class RangeHighlight

    Public Const RangeHighlightName As String = "SlideFabRangeHighlightMarker"

    Private Shared lastSelectedShapes As New Dictionary(Of String, Microsoft.Office.Interop.Excel.Shape)

    Public Shared Sub AddRangeHighlight(ByVal WB As Workbook, Address As String)
        ' Events and screen updating are off while shapes change; the empty Catch lets control
        ' reach the restore calls after any exception.
        Dim EPM As ApplicationFunctions.ExcelProcessingMode = New ApplicationFunctions.ExcelProcessingMode(WB.Application)
        EPM.DisableEvents()
        EPM.DisableScreenUpdating()
        Try
            Dim rng As Range = GetRangeFromString(WB, Address)
            If Not IsNothing(rng) Then
                Dim ws As Worksheet = CType(rng.Parent, Worksheet)
                ws.Activate()
                Dim icws As Shapes = ws.Shapes
                If Not IsNothing(lastSelectedShapes) AndAlso lastSelectedShapes.ContainsKey(WB.Name) AndAlso Not IsNothing(lastSelectedShapes(WB.Name)) Then
                    Try
                        ' A failed delete, such as when the shape is already gone, drops the stale
                        ' dictionary entry instead of stopping.
                        lastSelectedShapes(WB.Name).Delete()
                    Catch ex As Exception
                        lastSelectedShapes.Remove(WB.Name)
                    End Try
                End If
                WorksheetFunctions.RemoveShapesByName(ws, RangeHighlightName)
                ' The rectangle takes the range's Left, Top, Width and Height, so it covers the
                ' cells' area.
                Dim np As Shape = icws.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, CSng(rng.Left), CSng(rng.Top), CSng(rng.Width), CSng(rng.Height))
                np.OnAction = ""
                np.Name = RangeHighlightName
                np.Fill.Transparency = 1  'no filling ever
                np.Line.ForeColor.RGB = RGB(255, 0, 0)
                If lastSelectedShapes.ContainsKey(WB.Name) Then
                    lastSelectedShapes(WB.Name) = np
                Else
                    lastSelectedShapes.Add(WB.Name, np)
                End If
            End If
        Catch ex As Exception

        End Try
        EPM.RestoreScreenUpdating()
        EPM.RestoreEvents()
    End Sub

    Public Shared Sub RemoveRangeHighlight(WB As Workbook)
        If IsNothing(WB) Then Throw New NullReferenceException("WB")
        Dim EPM As ApplicationFunctions.ExcelProcessingMode = New ApplicationFunctions.ExcelProcessingMode(WB.Application)
        EPM.DisableEvents()
        Try
        Dim wss As Sheets = WB.Worksheets
        For i As Integer = 1 To wss.Count
            Dim ws As Worksheet = CType(wss(i), Worksheet)
            Dim shps As Shapes = ws.Shapes
            ' Shapes are walked from the last index down, so a deletion does not shift items still
            ' to be visited.
            For j As Integer = shps.Count To 1 Step -1
                Dim shp As Shape = shps.Item(j)
                If shp.Name = RangeHighlightName Then shp.Delete()
                MarshalHelper.Release(shp)
            Next
            MarshalHelper.Release(shps)
            MarshalHelper.Release(ws)
        Next
        MarshalHelper.Release(wss)
        Finally
            EPM.RestoreEvents()
        End Try
    End Sub

End Class

Namespace Core

    ''' <summary>
    ''' The names the shape settings pane (Shapes.xaml) gives SM_Shape's enums. Each member takes
    ''' its number from SM_Shape, the number the shape tags hold. Text is always written with its
    ''' formatting, a referenced shape is the indirect one, and a waterfall chart is made in Chart
    ''' mode.
    ''' </summary>
    Public Enum SMExportmode
        Picture = SM_Shape.SM_ExportMode.Picture
        Table = SM_Shape.SM_ExportMode.Table
        PlainText = SM_Shape.SM_ExportMode.Text
        PlainTextWithFormatting = SM_Shape.SM_ExportMode.Text
        IndirectShape = SM_Shape.SM_ExportMode.Shape
        Thinkcell = SM_Shape.SM_ExportMode.ThinkCell
        PowerpointWaterfall = SM_Shape.SM_ExportMode.Chart
        Filename = SM_Shape.SM_ExportMode.Filename
        LinkedElement = SM_Shape.SM_ExportMode.LinkedElement
        ExcelChart = SM_Shape.SM_ExportMode.ExcelChart
    End Enum

    Public Enum SMResizemode
        None = SM_Shape.SM_ResizeMode.NoResize
        KeepWidth = SM_Shape.SM_ResizeMode.ResizeHeight
        KeepHeight = SM_Shape.SM_ResizeMode.ResizeWidth
        StretchToFit = SM_Shape.SM_ResizeMode.ScaleToFit
    End Enum

    Public Enum SMHorizontalAlignment
        Left = SM_Shape.SM_HorizontalAlignment.Left
        Center = SM_Shape.SM_HorizontalAlignment.Center
        Right = SM_Shape.SM_HorizontalAlignment.Right
    End Enum

    Public Enum SMVerticalAlignment
        Top = SM_Shape.SM_VerticalAlignment.Top
        Middle = SM_Shape.SM_VerticalAlignment.Middle
        Bottom = SM_Shape.SM_VerticalAlignment.Bottom
    End Enum

    ''' <summary>
    ''' The sort directions of chart series, as Excel numbers them.
    ''' </summary>
    Public Enum SortOrder
        xlAscending = Microsoft.Office.Interop.Excel.XlSortOrder.xlAscending
        xlDescending = Microsoft.Office.Interop.Excel.XlSortOrder.xlDescending
    End Enum

    ''' <summary>
    ''' Without an anchor (None) a scaled shape keeps its middle.
    ''' </summary>
    Public Enum SMScalingXAnchor
        Middle = SM_Shape.SM_ScaleXAnchor.None
        Left = SM_Shape.SM_ScaleXAnchor.Left
        Right = SM_Shape.SM_ScaleXAnchor.Right
    End Enum

    Public Enum SMScalingYAnchor
        Middle = SM_Shape.SM_ScaleYAnchor.None
        Up = SM_Shape.SM_ScaleYAnchor.Top
        Down = SM_Shape.SM_ScaleYAnchor.Bottom
    End Enum

End Namespace

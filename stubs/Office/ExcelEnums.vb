' Stand-in for the Excel object model (Microsoft.Office.Interop.Excel): its enumerations, with the
' documented Office values. No Excel runs here.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
        xlSeriesAxis = 3
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    Public Enum XlRowCol
        xlRows = 1
        xlColumns = 2
    End Enum

    Public Enum XlReferenceStyle
        xlA1 = 1
        xlR1C1 = -4150
    End Enum

    Public Enum XlCellType
        xlCellTypeFormulas = -4123
        xlCellTypeConstants = 2
        xlCellTypeBlanks = 4
        xlCellTypeVisible = 12
    End Enum

    Public Enum XlSortOrder
        xlAscending = 1
        xlDescending = 2
    End Enum

    Public Enum XlCalculation
        xlCalculationManual = -4135
        xlCalculationAutomatic = -4105
    End Enum

    Public Enum XlWindowState
        xlMinimized = -4140
        xlNormal = -4143
    End Enum

    Public Enum XlBorderWeight
        xlHairline = 1
        xlThin = 2
        xlThick = 4
        xlMedium = -4138
    End Enum

    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
        xlDashDot = 4
        xlDashDotDot = 5
        xlSlantDashDot = 13
        xlDash = -4115
        xlDot = -4118
        xlDouble = -4119
        xlLineStyleNone = -4142
    End Enum

    Public Enum XlHAlign
        xlHAlignCenter = -4108
        xlHAlignDistributed = -4117
        xlHAlignJustify = -4130
        xlHAlignLeft = -4131
        xlHAlignRight = -4152
    End Enum

    Public Enum XlVAlign
        xlVAlignBottom = -4107
        xlVAlignCenter = -4108
        xlVAlignTop = -4160
    End Enum

    Public Enum XlPattern
        xlPatternSolid = 1
        xlPatternNone = -4142
        xlPatternLinearGradient = 4000
        xlPatternRectangularGradient = 4001
    End Enum

    Public Enum XlUnderlineStyle
        xlUnderlineStyleSingle = 2
        xlUnderlineStyleDouble = -4119
        xlUnderlineStyleNone = -4142
    End Enum

    Public Enum XlDeleteShiftDirection
        xlShiftToLeft = -4159
        xlShiftUp = -4162
    End Enum

    Public Enum XlSortOrientation
        xlSortColumns = 1
        xlSortRows = 2
    End Enum

    ''' <summary>
    ''' Only xlWhole exists in this stub; Excel's XlLookAt also has xlPart (2) for partial-cell
    ''' matches.
    ''' </summary>
    Public Enum XlLookAt
        xlWhole = 1
    End Enum

    ''' <summary>
    ''' This stub holds just two chart types, whereas Excel's XlChartType lists many more.
    ''' </summary>
    Public Enum XlChartType
        xlColumnClustered = 51
        xlWaterfall = 119
    End Enum

    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum

End Namespace

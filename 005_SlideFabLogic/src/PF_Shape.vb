''' <summary>
''' Holds the preflight check results for one shape on one slide. Other code fills the plain flag
''' and range properties. The read-only properties turn them into individual error tests, which
''' HasError folds into one yes/no and GetErrorString turns into an ordered list of
''' "PreflightDetails..." message keys. A shape whose ConditionRangeFulfilled is False never reports
''' HasError, though GetErrorString still lists its keys. The hardcoded-source test walks
''' Slide.SlideLoop.Presentation, so the shape must be built with its owning slide, and that slide
''' must have its loop and presentation set.
''' </summary>
Public Class PF_Shape
    Implements ComponentModel.INotifyPropertyChanged

#Region "Fields"

    Public Property Slide As PF_Slide
    Public Property InScope() As Boolean
    Public Property ShapeID As Integer
    Public Property SourceRangeValue As String
    Public Property SourceRangeValue2 As String
    Public Property SourceRangeValues2 As Object(,)
    Public Property SourceRangeAddress As String
    Public Property SourceRangeError As Boolean
    Public Property SourceRangeHasFormula As Boolean
    Public Property SourceRangeIsEmpty As Boolean

    Public Property ConditionRangeValue As String
    ''' <summary>
    ''' Defaults to True, so a shape whose condition is never evaluated is still checked by
    ''' HasError.
    ''' </summary>
    Public Property ConditionRangeFulfilled As Boolean = True
    Public Property ConditionRangeError As Boolean
    Public Property ConditionRangeAddress As String
    Public Property ConditionRangeHasFormula As Boolean
    Public Property ConditionRangeIsEmpty As Boolean

    Public Property ScaleXRangeAddress As String
    Public Property ScaleYRangeAddress As String
    Public Property ScaleXRangeIsEmpty As Boolean
    Public Property ScaleYRangeIsEmpty As Boolean
    Public Property ScaleXRangeIsNotNumeric As Boolean
    Public Property ScaleYRangeIsNotNumeric As Boolean

    ''' <summary>
    ''' Compared against HasChart, HasTable and HasTextFrame in ErrorExportModeNotFitting.
    ''' </summary>
    Public Property ExportMode As SM_Shape.SM_ExportMode
    Public Property HasTextFrame As Boolean
    Public Property HasChart As Boolean
    Public Property HasTable As Boolean

    Public Property ErrorFileNotFound As Boolean
    Public Property ErrorShapeNotFound As Boolean
    Public Property ErrorChartNotFound As Boolean
    Public Property ErrorIncorrectExportMode As Boolean
    Public Property ErrorSourceRangeCorrupted As Boolean
    Public Property ErrorTextFrameExpected As Boolean

    Public Property AShape As A_Shape
    Public Property SourceRangeAddressA1 As String

#End Region

#Region "Calculated Filters"

    '# FILTER VALUES
    Public ReadOnly Property ErrorSourceRangeEmpty As Boolean
        Get
            ' In VB a String compared with Nothing is compared as an empty string, so an empty
            ' address counts as no range, the same as Nothing; every address-gated check below
            ' relies on this.
            Return SourceRangeAddress <> Nothing AndAlso
                    SourceRangeIsEmpty
        End Get
    End Property
    ''' <summary>
    ''' Flags a source cell that holds a plain value instead of a formula, except when it is the
    ''' presentation's variable cell or the loop value cell, which are expected to hold plain
    ''' values; for example an A1 address equal to LoopValueAddressA1 is never reported.
    ''' </summary>
    Public ReadOnly Property ErrorSourceRangeHardcoded As Boolean
        Get
            Return SourceRangeAddress <> Nothing AndAlso
                Not SourceRangeHasFormula AndAlso
                SourceRangeAddressA1 <> Slide.SlideLoop.Presentation.VarAddressA1 AndAlso
                SourceRangeAddressA1 <> Slide.SlideLoop.LoopValueAddressA1
        End Get
    End Property
    Public ReadOnly Property ErrorSourceRangeError As Boolean
        Get
            Return SourceRangeAddress <> Nothing AndAlso
                SourceRangeError
        End Get
    End Property

    Public ReadOnly Property ErrorConditionRangeEmpty As Boolean
        Get
            Return ConditionRangeAddress <> Nothing AndAlso
                    ConditionRangeIsEmpty
        End Get
    End Property
    Public ReadOnly Property ErrorConditionRangeHardcoded As Boolean
        Get
            Return ConditionRangeAddress <> Nothing AndAlso
                Not ConditionRangeHasFormula
        End Get
    End Property
    Public ReadOnly Property ErrorConditionRangeError As Boolean
        Get
            Return ConditionRangeAddress <> Nothing AndAlso
                ConditionRangeError
        End Get
    End Property

    Public ReadOnly Property ErrorScaleXRangeEmpty As Boolean
        Get
            Return ScaleXRangeAddress <> Nothing AndAlso
                 ScaleXRangeIsEmpty
        End Get
    End Property
    Public ReadOnly Property ErrorScaleYRangeEmpty As Boolean
        Get
            Return ScaleYRangeAddress <> Nothing AndAlso
                 ScaleYRangeIsEmpty
        End Get
    End Property
    ''' <summary>
    ''' Unlike the empty-range checks, the two not-numeric checks are not gated on an address being
    ''' set; they pass the flag straight through.
    ''' </summary>
    Public ReadOnly Property ErrorScaleXRangeNotNumeric As Boolean
        Get
            Return ScaleXRangeIsNotNumeric
        End Get
    End Property
    Public ReadOnly Property ErrorScaleYRangeNotNumeric As Boolean
        Get
            Return ScaleYRangeIsNotNumeric
        End Get
    End Property

    ''' <summary>
    ''' True when the chosen export mode does not match what the shape contains; for example Text
    ''' with HasTextFrame False gives True, and Picture with HasChart True gives True.
    ''' </summary>
    Public ReadOnly Property ErrorExportModeNotFitting As Boolean
        Get
            Select Case ExportMode
                ' With no export mode chosen there is nothing to compare, so no mismatch is
                ' reported.
                Case SM_Shape.SM_ExportMode.NotSet
                    Return False
                Case SM_Shape.SM_ExportMode.Picture
                    ' Picture, Shape, Filename and ExcelChart all report a mismatch when the shape
                    ' carries a chart or a table.
                    Return (HasChart OrElse HasTable)
                Case SM_Shape.SM_ExportMode.Table
                    Return Not HasTable
                Case SM_Shape.SM_ExportMode.Text
                    Return Not HasTextFrame
                Case SM_Shape.SM_ExportMode.Shape
                    Return (HasChart OrElse HasTable)
                Case SM_Shape.SM_ExportMode.Chart
                    Return Not HasChart
                Case SM_Shape.SM_ExportMode.Filename
                    Return (HasChart OrElse HasTable)
                Case SM_Shape.SM_ExportMode.ExcelChart
                    Return (HasChart OrElse HasTable)
                ' Any mode not listed above is treated as fitting.
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Display value for the shape: the source value when present, otherwise a label from the
    ''' export mode; an empty value with mode Chart gives "Chart", and with mode Text gives "".
    ''' </summary>
    Public ReadOnly Property SourceRangeValueAlternative As String
        Get
            If Not String.IsNullOrEmpty(SourceRangeValue) Then
                Return SourceRangeValue
            Else
                Select Case ExportMode
                    Case SM_Shape.SM_ExportMode.Table
                        Return "Table"
                    Case SM_Shape.SM_ExportMode.Chart
                        Return "Chart"
                    Case SM_Shape.SM_ExportMode.ExcelChart
                        Return "ExcelChart"
                    Case Else
                        Return ""
                End Select
            End If
        End Get
    End Property

    ''' <summary>
    ''' Gated first on ConditionRangeFulfilled, so a shape whose condition evaluated to False is
    ''' never counted as an error.
    ''' </summary>
    Public ReadOnly Property HasError As Boolean
        Get
            '# IF ANYTHING HAS AN ERROR
            If ConditionRangeFulfilled = True Then
                If ErrorFileNotFound OrElse
                        ErrorShapeNotFound OrElse
                        ErrorChartNotFound OrElse
                        ErrorChartNotFound OrElse
                        ErrorIncorrectExportMode OrElse
                        ErrorSourceRangeCorrupted OrElse
                        ErrorTextFrameExpected OrElse
                        ErrorSourceRangeEmpty OrElse
                        ErrorSourceRangeHardcoded OrElse
                        ErrorSourceRangeError OrElse
                        ErrorConditionRangeEmpty OrElse
                        ErrorConditionRangeHardcoded OrElse
                        ErrorConditionRangeError OrElse
                        ErrorExportModeNotFitting OrElse
                        ErrorScaleXRangeEmpty OrElse
                        ErrorScaleYRangeEmpty OrElse
                        ErrorScaleXRangeNotNumeric OrElse
                        ErrorScaleYRangeNotNumeric Then
                    Return True
                End If
            End If

            '# IF NOTHING HAS AN ERROR
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds message keys in a fixed order: stored flags first, then source, condition,
    ''' export-mode and scale checks. Unlike HasError, it does not consult ConditionRangeFulfilled.
    ''' </summary>
    Public ReadOnly Property GetErrorString As List(Of String)
        Get
            Dim Temp As New List(Of String)

            '# Add all issue descriptions
            If ErrorFileNotFound = True Then _
                Temp.Add("PreflightDetailsErrorFileNotFound")
            If ErrorShapeNotFound = True Then _
                Temp.Add("PreflightDetailsErrorShapeNotFound")
            If ErrorChartNotFound = True Then _
                Temp.Add("PreflightDetailsErrorChartNotFound")
            If ErrorIncorrectExportMode = True Then _
                Temp.Add("PreflightDetailsErrorIncorrectExportMode")
            If ErrorSourceRangeCorrupted = True Then _
                Temp.Add("PreflightDetailsErrorSourceRangeCorrupted")
            If ErrorTextFrameExpected = True Then _
                Temp.Add("PreflightDetailsErrorTextFrameExpected")

            If ErrorSourceRangeEmpty = True Then _
                Temp.Add("PreflightDetailsErrorSourceRangeEmpty")
            If ErrorSourceRangeHardcoded = True Then _
                Temp.Add("PreflightDetailsErrorSourceRangeHardcoded")
            If ErrorSourceRangeError = True Then _
                Temp.Add("PreflightDetailsErrorSourceRangeError")
            If ErrorConditionRangeEmpty = True Then _
                Temp.Add("PreflightDetailsErrorConditionRangeEmpty")
            If ErrorConditionRangeHardcoded = True Then _
                Temp.Add("PreflightDetailsErrorConditionRangeHardcoded")
            If ErrorConditionRangeError = True Then _
                Temp.Add("PreflightDetailsErrorConditionRangeError")
            If ErrorExportModeNotFitting = True Then _
                Temp.Add("PreflightDetailsErrorExportModeNotFitting")

            If ErrorScaleXRangeEmpty = True Then _
                Temp.Add("PreflightDetailsErrorScaleXRangeEmpty")
            If ErrorScaleYRangeEmpty = True Then _
                Temp.Add("PreflightDetailsErrorScaleYRangeEmpty")
            If ErrorScaleXRangeNotNumeric = True Then _
                Temp.Add("PreflightDetailsErrorScaleXRangeNotNumeric")
            If ErrorScaleYRangeNotNumeric = True Then _
                Temp.Add("PreflightDetailsErrorScaleYRangeNotNumeric")

            ' A shape with no issues returns an empty list, never Nothing, so callers such as
            ' PF_Slide can SelectMany over it directly.
            Return Temp
        End Get
    End Property

#End Region

    Enum IssueType
        FileNotFound
    End Enum

#Region "Constructor"

    ''' <summary>
    ''' Only the owning slide and shape ID are set here; every flag starts False except
    ''' ConditionRangeFulfilled.
    ''' </summary>
    Public Sub New(slide As PF_Slide, ShapeID As Integer)
        Me.Slide = slide
        Me.ShapeID = ShapeID
    End Sub

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class

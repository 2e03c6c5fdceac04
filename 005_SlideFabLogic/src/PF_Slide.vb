''' <summary>
''' Holds the preflight check results for one generated slide: its loop value, its own condition and
''' notes range results, and the PF_Shape records of its shapes. HasError and GetErrorString combine
''' the slide's condition checks with those of every shape in PFShapes. VarAndSlideLoopIterator
''' reads the owning loop and its presentation to build a display label.
''' </summary>
Public Class PF_Slide
    Implements ComponentModel.INotifyPropertyChanged

    Public Property SlideLoop As PF_SlideLoop
    ''' <summary>
    ''' Created empty by the constructor, so the aggregating properties can enumerate it without a
    ''' null check.
    ''' </summary>
    Public Property PFShapes As List(Of PF_Shape)


    Public Property LoopValue As Integer
    Public Property ConditionRangeValue As String
    Public Property ConditionRangeError As Boolean
    Public Property ConditionRangeAddress As String
    Public Property ConditionRangeHasFormula As Boolean
    Public Property ConditionRangeIsEmpty As Boolean

    Public Property NotesRangeValue As String
    Public Property NotesRangeError As Boolean




    '# FILTER VIEW
    '# PF_Slide - Issue 1: SlideConditionRangeEmpty
    Public ReadOnly Property ErrorConditionRangeEmpty As Boolean
        Get
            ' An empty address counts as Nothing in VB string comparison, so all three condition
            ' checks are off when no address is set.
            Return ConditionRangeAddress <> Nothing AndAlso
                ConditionRangeIsEmpty
        End Get
    End Property

    '# PF_Slide - Issue 2: SlideConditionRangeHardcoded
    Public ReadOnly Property ErrorConditionRangeHardcoded As Boolean
        Get
            Return ConditionRangeAddress <> Nothing AndAlso
                Not ConditionRangeHasFormula
        End Get
    End Property

    '# PF_Slide - Issue 3: SlideConditionRangeError
    Public ReadOnly Property ErrorConditionRangeError As Boolean
        Get
            Return ConditionRangeAddress <> Nothing AndAlso
                ConditionRangeError
        End Get
    End Property

    ''' <summary>
    ''' A shape counts only when its own HasError is True, so shapes whose condition is not
    ''' fulfilled never make the slide an error.
    ''' </summary>
    Public ReadOnly Property HasError As Boolean
        Get
            '# IF ANYTHING HAS AN ERROR
            If Not IsNothing(PFShapes.FirstOrDefault(Function(sh) sh.HasError)) OrElse
                    ErrorConditionRangeEmpty OrElse
                    ErrorConditionRangeHardcoded OrElse
                    ErrorConditionRangeError Then
                Return True
            End If

            '# IF NOTHING HAS AN ERROR
            Return False
        End Get
    End Property

    Public ReadOnly Property GetErrorString As List(Of String)
        Get
            Dim Temp As New List(Of String)

            '# Add all issue descriptions
            If ErrorConditionRangeEmpty = True Then _
                Temp.Add("PreflightDetailsErrorConditionRangeEmpty")
            If ErrorConditionRangeHardcoded = True Then _
                Temp.Add("PreflightDetailsErrorConditionRangeHardcoded")
            If ErrorConditionRangeError = True Then _
                Temp.Add("PreflightDetailsErrorConditionRangeError")

            ' Distinct removes duplicate keys across shapes only; a slide-level key such as
            ' PreflightDetailsErrorConditionRangeEmpty can still appear twice when a shape reports
            ' the same key.
            Temp.AddRange(PFShapes.SelectMany(Function(sh) sh.GetErrorString).Distinct)

            Return Temp
        End Get
    End Property

    Public ReadOnly Property VarAndSlideLoopIterator As String
        Get
            Dim Temp As String

            ' A missing presentation variable is shown as "---".
            If String.IsNullOrEmpty(SlideLoop.Presentation.Var) Then
                Temp = "---"
            Else
                Temp = SlideLoop.Presentation.Var
            End If

            ' LoopValue is an Integer, so CStr always yields text and the suffix is always added;
            ' for example Var "Region", LoopValue 2 and LoopCount 5 give "Region (2/5)".
            If Not String.IsNullOrEmpty(CStr(LoopValue)) Then
                Temp &= " (" & CStr(LoopValue) & "/" & SlideLoop.LoopCount & ")"
            End If

            Return Temp
        End Get
    End Property


    Public Sub New(slideLoop As PF_SlideLoop)
        Me.SlideLoop = slideLoop
        PFShapes = New List(Of PF_Shape)
    End Sub

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

' Represents a numbered slide holding its A_Shape list and an optional PF_SlideLoop collection.
' Its error state comes only from the slide loops, not from Shapes: HasError and
' ErrorLoopCountNotNumeric are true when any loop reports that condition, and GetErrorString
' combines the loops' messages without duplicates.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class A_Slide
    Implements INotifyPropertyChanged
    Public Property Shapes As New ObservableCollection(Of A_Shape)
    ''' <summary>
    ''' Unlike Shapes, this starts as Nothing until assigned, and each member below then reports no
    ''' error and an empty message list.
    ''' </summary>
    Public Property PFSlideLoops As ObservableCollection(Of PF_SlideLoop)
    Public Property Name As String
    Public Property ID As Integer
    Public Property No As Integer
#Region "Proprties"
    Public ReadOnly Property HasError As Boolean
        Get
            If Not IsNothing(PFSlideLoops) Then
                Return Not IsNothing(PFSlideLoops.FirstOrDefault(Function(sls) sls.HasError))
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property GetErrorString As List(Of String)
        Get
            Dim errors As New List(Of String)
            If Not IsNothing(PFSlideLoops) Then
                errors.AddRange(PFSlideLoops.SelectMany(Function(sl) sl.GetErrorString).Distinct)
            End If
            Return errors
        End Get
    End Property
    Public Function ErrorLoopCountNotNumeric() As Boolean
        If Not IsNothing(PFSlideLoops) Then
            Return Not IsNothing(PFSlideLoops.FirstOrDefault(Function(sls) sls.ErrorLoopCountNotNumeric))
        Else
            Return False
        End If
    End Function
#End Region
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

' Represents one shape belonging to an A_Slide and takes its error state from its PF_Shape
' collection: HasError is true once any child reports an error, and GetErrorString gathers every
' child's messages with duplicates removed.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class A_Shape
    Implements INotifyPropertyChanged
    Public Property ASlide As A_Slide
    Public Property PFShapes As New ObservableCollection(Of PF_Shape)
    Public Property Name As String
    Public Property ID As Integer
#Region "Proprties"
    Public ReadOnly Property HasError As Boolean
        Get
            ' An empty PFShapes yields Nothing here, so HasError is False.
            Return Not IsNothing(PFShapes.FirstOrDefault(Function(sh) sh.HasError))
        End Get
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
#Region "Methods"
    Public ReadOnly Property GetErrorString As List(Of String)
        Get
            Dim errors As New List(Of String)
            errors.AddRange(PFShapes.SelectMany(Function(sh) sh.GetErrorString).Distinct)
            Return errors
        End Get
    End Property
#End Region
    Public Sub New(ByVal ASlide As A_Slide)
        Me.ASlide = ASlide
    End Sub
End Class

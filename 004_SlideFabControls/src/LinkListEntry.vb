' Holds one entry of a link list: a slide number and id, a shape id, a linked path, whether that
' path names an existing file, and an automatic-update flag. Each setter stores its value and
' raises PropertyChanged so bound views refresh, and the constructor fills every value through
' those setters.
Imports System.ComponentModel

Public Class LinkListEntry
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _slideNo As Integer
    Public Property SlideNo As Integer
        Get
            Return _slideNo
        End Get
        Set(value As Integer)
            _slideNo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideNo"))
        End Set
    End Property

    Private _slideId As Integer
    Public Property SlideId As Integer
        Get
            Return _slideId
        End Get
        Set(value As Integer)
            _slideId = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SlideId"))
        End Set
    End Property

    Private _shapeId As Integer
    Public Property ShapeId As Integer
        Get
            Return _shapeId
        End Get
        Set(value As Integer)
            _shapeId = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ShapeId"))
        End Set
    End Property

    Private _linkPath As String
    Public Property LinkPath As String
        Get
            Return _linkPath
        End Get
        Set(value As String)
            _linkPath = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("LinkPath"))
        End Set
    End Property

    Private _exists As Boolean
    Public Property Exists As Boolean
        Get
            Return _exists
        End Get
        Set(value As Boolean)
            _exists = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Exists"))
        End Set
    End Property

    Private _autoUpdating As Boolean
    Public Property AutoUpdating As Boolean
        Get
            Return _autoUpdating
        End Get
        Set(value As Boolean)
            _autoUpdating = value
            ' The change is announced under the name Updating, so a binding must use that name to
            ' hear it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Updating"))
        End Set
    End Property

    ''' <summary>
    ''' Values pass through the property setters, so each raises PropertyChanged, though no handler
    ''' can be attached yet while the constructor runs.
    ''' </summary>
    Public Sub New(ByVal slideNo As Integer, ByVal slideID As Integer, shapeId As Integer, ByVal linkPath As String, ByVal updating As Boolean)
        Me.SlideNo = slideNo
        Me.SlideId = slideID
        Me.ShapeId = shapeId
        Me.LinkPath = linkPath
        ' Computed only here, by File.Exists, which gives False for a missing file, a folder, or
        ' an empty or null path; setting LinkPath later leaves this flag as it was.
        Exists = System.IO.File.Exists(linkPath)
        AutoUpdating = updating
    End Sub

End Class

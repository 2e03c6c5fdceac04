Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  Strongly typed access to the bitmaps in Resources.resx.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("RenleDex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = Value
            End Set
        End Property

        Friend ReadOnly Property th() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("th", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property columns() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("columns", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property list_alt() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("list_alt", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property caret_up() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("caret_up", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property caret_down() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("caret_down", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property check() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("check", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property exclamation_triangle() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("exclamation_triangle", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bolt() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("bolt", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace

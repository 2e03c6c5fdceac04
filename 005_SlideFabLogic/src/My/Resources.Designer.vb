Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Placeholder for the vendor's certificate that signs the list of licence types. It is not in
    ''' the repository and none is made: the certificate is empty, no list can be verified, and
    ''' every run here is unlicensed.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Friend ReadOnly Property certificate() As Byte()
            Get
                Return New Byte() {}
            End Get
        End Property

    End Module
End Namespace

Namespace Entidades.Seguridad
    ''' <summary>
    ''' The caller's token. Username is the caller's IdUsuario.
    ''' </summary>
    Public Class Token
        Public Property Username As String
    End Class
End Namespace

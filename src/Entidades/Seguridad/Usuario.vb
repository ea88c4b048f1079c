Namespace Entidades.Seguridad
    ''' <summary>
    ''' A user and the areas it answers for.
    ''' </summary>
    Public Class Usuario

        Public Enum Columnas
            IdUsuario
            UsuarioEsCalidad
            UsuarioEsProduccion
        End Enum

        Public Property IdUsuario As String
        Public Property UsuarioEsCalidad As Boolean
        Public Property UsuarioEsProduccion As Boolean

    End Class
End Namespace

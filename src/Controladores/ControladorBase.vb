Imports Microsoft.AspNetCore.Mvc
Imports RalraVan.Calidad.Entidades.Seguridad
Imports RalraVan.Calidad.Respuestas

Namespace Controladores
    Public MustInherit Class ControladorBase
        Inherits ControllerBase

        ''' <summary>
        ''' Sign-in is not part of this back end. As a plain stand-in for the sign-in service's
        ''' token, the Authorization header carries the user name; without it the request is
        ''' refused.
        ''' </summary>
        Protected Function ObtenerToken() As Token
            Dim usuario As String = Request.Headers.Authorization
            If String.IsNullOrEmpty(usuario) Then
                Throw New TokenValidationException(ErrorResponseList.TokenNoInformado)
            End If
            Return New Token With {.Username = usuario}
        End Function

    End Class
End Namespace

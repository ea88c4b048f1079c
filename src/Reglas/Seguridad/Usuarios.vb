Imports Eniac.Datos
Imports RalraVan.Calidad.Entidades.Seguridad

Namespace Reglas.Seguridad
    ''' <summary>
    ''' Builds its own DataAccess rather than taking one, so a lookup never joins another rules
    ''' object's transaction.
    ''' </summary>
    Public Class Usuarios
        Inherits Base

        Public Sub New()
            MyBase.New(New DataAccess())
        End Sub

        ''' <summary>
        ''' The user with its area flags. An unknown user throws.
        ''' </summary>
        Public Function GetUno(idUsuario As String) As Usuario
            ' The message lambda runs only when no row is found. The resulting Exception reaches
            ' FiltroErrores as a 500 whose message names the user.
            Return CargaEntidad(Of Usuario)(New RalraVan.Calidad.SqlServer.Seguridad.Usuarios(Da).Usuarios_G1(idUsuario), AddressOf CargarUno, Function() New Usuario(), AccionesSiNoExisteRegistro.Excepcion, Function() String.Format("No se pudo encontrar el usuario {0}", idUsuario))
        End Function

        ''' <summary>
        ''' Both flags come from CONVERT(BIT, CASE ...) expressions that always yield 0 or 1, so
        ''' Field(Of Boolean) never meets a NULL here.
        ''' </summary>
        Private Sub CargarUno(o As Usuario, dr As DataRow)
            o.IdUsuario = dr.Field(Of String)(Usuario.Columnas.IdUsuario.ToString)
            o.UsuarioEsCalidad = dr.Field(Of Boolean)(Usuario.Columnas.UsuarioEsCalidad.ToString)
            o.UsuarioEsProduccion = dr.Field(Of Boolean)(Usuario.Columnas.UsuarioEsProduccion.ToString)
        End Sub

    End Class
End Namespace

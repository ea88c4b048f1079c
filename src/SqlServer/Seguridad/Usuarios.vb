Imports System.Text
Imports Eniac.Datos
Imports RalraVan.Calidad.Entidades.Seguridad

Namespace SqlServer.Seguridad
    Public Class Usuarios
        Inherits Comunes

        Public Sub New(da As DataAccess)
            MyBase.New(da)
        End Sub

        ''' <summary>
        ''' The SQL expression, a BIT, that tells whether the user has the production role. The
        ''' caller writes it into its own SELECT, so the user id is written in as quoted text.
        ''' </summary>
        Public Shared Function SqlUsuarioEsProduccion(idUsuario As String) As String
            Return SqlUsuarioTieneFuncion("ListasControlProductos-P", Texto(idUsuario))
        End Function

        Public Shared Function SqlUsuarioEsCalidad(idUsuario As String) As String
            Return SqlUsuarioTieneFuncion("ListasControlProductos-C", Texto(idUsuario))
        End Function

        Public Function Usuarios_G1(idUsuario As String) As DataTable
            Dim stb As New StringBuilder
            With stb
                .AppendFormatLine("SELECT U.IdUsuario")
                .AppendFormatLine("     , {0} {1}", SqlUsuarioTieneFuncion("ListasControlProductos-P", "U.IdUsuario"), Usuario.Columnas.UsuarioEsProduccion.ToString)
                .AppendFormatLine("     , {0} {1}", SqlUsuarioTieneFuncion("ListasControlProductos-C", "U.IdUsuario"), Usuario.Columnas.UsuarioEsCalidad.ToString)
                .AppendFormatLine("  FROM Usuarios U")
                .AppendFormatLine(" WHERE U.IdUsuario = @IdUsuario")
            End With
            Return GetDataTable(stb, New Dictionary(Of String, Object) From {{"@IdUsuario", idUsuario}})
        End Function

        ''' <summary>
        ''' usuario is the SQL that gives the user id: a column or a quoted text.
        ''' </summary>
        Private Shared Function SqlUsuarioTieneFuncion(idFuncion As String, usuario As String) As String
            Return String.Format("CONVERT(BIT, CASE WHEN EXISTS(SELECT * FROM RolesFunciones RF INNER JOIN UsuariosRoles UR ON UR.IdRol = RF.IdRol WHERE RF.IdFuncion = '{0}' AND UR.IdUsuario = {1}) THEN 1 ELSE 0 END)", idFuncion, usuario)
        End Function

        Private Shared Function Texto(valor As String) As String
            Return "'" & Replace(valor, "'", "''") & "'"
        End Function

    End Class
End Namespace

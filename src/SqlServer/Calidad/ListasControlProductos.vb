Imports RalraVan.Calidad.Entidades.Extensiones
Imports RalraVan.Calidad.Entidades.Calidad.ListaControlProducto
Imports RalraVan.Calidad.SqlServer.Seguridad

Namespace SqlServer.Calidad
    ''' <summary>
    ''' Builds SQL text for the CalidadListasControlProductos table and runs it through the
    ''' inherited Execute and GetDataTable helpers. Every value is spliced into the statement as
    ''' text, so string inputs go through EscaparTexto first.
    ''' </summary>
    Public Class ListasControlProductos
        Inherits RalraVan.Calidad.SqlServer.Comunes

        Public Sub New(da As Eniac.Datos.DataAccess)
            MyBase.New(da)
        End Sub

        ''' <summary>
        ''' Doubles every single quote so the value can sit inside a quoted SQL literal, e.g. O'Neil
        ''' becomes O''Neil. Nothing is returned as Nothing rather than as an empty string.
        ''' </summary>
        Private Shared Function EscaparTexto(valor As String) As String
            If valor Is Nothing Then Return Nothing
            Return valor.Replace("'", "''")
        End Function
#Region "Actualizar"
        Public Function ListasControlProductos_U(idProducto As String,
                                                 idListaControl As Integer,
                                                 idEstadoCalidad As Integer,
                                                 cincoS As String,
                                                 cincoSComment As String,
                                                 cincoSUsr As String,
                                                 cincoSFecha As DateTime,
                                                 soyProduccion As Boolean,
                                                 soyCalidad As Boolean) As Integer

            ' Only a caller flagged as production or quality writes anything. With both flags
            ' false, no statement is built or run and 0 is returned.
            If soyProduccion Or soyCalidad Then

                Dim stb As New System.Text.StringBuilder
                With stb
                    .AppendFormatLine("UPDATE CalidadListasControlProductos")
                    ' The quality state is written for both roles. The Integer is still placed
                    ' between quotes in the statement.
                    .AppendFormatLine("   SET {0} = '{1}'", Columnas.IdEstadoCalidad.ToString, idEstadoCalidad)
                    ' Production takes precedence: if both flags are true, only the production
                    ' columns are set and the quality "C" columns stay untouched. The same four
                    ' inputs feed whichever column set is chosen.
                    If soyProduccion Then
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoS.ToString, EscaparTexto(cincoS))
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoSComment.ToString, EscaparTexto(cincoSComment))
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoSUsr.ToString, EscaparTexto(cincoSUsr))
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoSFecha.ToString, ObtenerFecha(cincoSFecha, True, False))
                    ElseIf soyCalidad Then
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoSC.ToString, EscaparTexto(cincoS))
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoSCommentC.ToString, EscaparTexto(cincoSComment))
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoSUsrC.ToString, EscaparTexto(cincoSUsr))
                        .AppendFormatLine("      ,{0} = '{1}'", Columnas.CincoSFechaC.ToString, ObtenerFecha(cincoSFecha, True, False))
                    End If
                    ' The update only touches rows matching both the product id and the control
                    ' list id. The list id is an Integer, so it goes in unquoted.
                    .AppendFormatLine(" WHERE {0} = '{1}'", Columnas.IdProducto.ToString, EscaparTexto(idProducto))
                    .AppendFormatLine("   AND {0} =  {1} ", Columnas.IdListaControl.ToString, idListaControl)
                End With

                ' The value from Execute is returned to the caller unchanged.
                Return Me.Execute(stb.ToString)
            End If
            Return 0
        End Function
#End Region
#Region "Select"
        ''' <summary>
        ''' Writes the shared SELECT and FROM/JOIN part with no WHERE, so each caller appends its
        ''' own filters right after it. Because of the inner joins, a product appears once per
        ''' assigned control list, and only where the list and its state row both exist.
        ''' </summary>
        Private Sub SelectTexto(stb As System.Text.StringBuilder, idUsuario As String)
            With stb
                .AppendFormatLine("SELECT P.IdProducto")
                .AppendFormatLine("     , CLCP.IdListaControl")
                .AppendFormatLine("     , CLC.NombreListaControl")
                .AppendFormatLine("     , CLC.Orden")
                .AppendFormatLine("     , CLCP.IdEstadoCalidad")
                .AppendFormatLine("     , CELC.NombreEstadoCalidad")
                .AppendFormatLine("     , CELC.Finalizado")
                .AppendFormatLine("     , CELC.Color")
                ' TienePermisos is 1 when the user holds a role linked to that row's control list,
                ' in a branch marked EstoyAca. The check runs per row, so it can differ between
                ' lists of the same product.
                .AppendFormatLine("     , CONVERT(BIT, CASE WHEN EXISTS(SELECT 1")
                .AppendFormatLine("                                       FROM CalidadListasControlRoles CLCR")
                .AppendFormatLine("                                      INNER JOIN UsuariosRoles UR ON UR.IdRol = CLCR.IdRol")
                .AppendFormatLine("                                      INNER JOIN Sucursales S ON S.IdSucursal = UR.IdSucursal")
                .AppendFormatLine("                                      WHERE UR.IdUsuario = '{0}'", EscaparTexto(idUsuario))
                .AppendFormatLine("                                        AND S.EstoyAca = 'True'")
                .AppendFormatLine("                                        AND CLCR.IdListaControl = CLCP.IdListaControl")
                .AppendFormatLine("                                        AND CLCR.IdRol = UR.IdRol) THEN 1 ELSE 0 END) TienePermisos")
                ' The production and quality flags arrive as SQL fragments built by Usuarios from
                ' the user id. They are inlined as computed columns of the select list.
                .AppendFormatLine("     , {0} SoyProduccion", Usuarios.SqlUsuarioEsProduccion(idUsuario))
                .AppendFormatLine("     , {0} SoyCalidad", Usuarios.SqlUsuarioEsCalidad(idUsuario))
                .AppendFormatLine("     , CLC.ControlaProduccion TienePermisosProduccion")
                .AppendFormatLine("     , CLC.ControlaCalidad TienePermisosCalidad")
                .AppendFormatLine("     , CLCP.CincoS CincoSProduccion")
                .AppendFormatLine("     , CLCP.CincoSComment CincoSComentariosProduccion")
                .AppendFormatLine("     , CLCP.CincoSC CincoSCalidad")
                .AppendFormatLine("     , CLCP.CincoSCommentC CincoSComentariosCalidad")
                .AppendFormatLine("     , CLCP.CincoSUsr CincoSUsuarioProduccion")
                .AppendFormatLine("     , CLCP.CincoSFecha CincoSFechaModProduccion")
                .AppendFormatLine("     , CLCP.CincoSUsrC CincoSUsuarioCalidad")
                .AppendFormatLine("     , CLCP.CincoSFechaC CincoSFechaModCalidad")
                .AppendFormatLine("  FROM Productos P")
                .AppendFormatLine(" INNER JOIN CalidadListasControlProductos CLCP ON CLCP.IdProducto = P.IdProducto")
                .AppendFormatLine(" INNER JOIN CalidadListasControl          CLC  ON CLC.IdListaControl = CLCP.IdListaControl")
                .AppendFormatLine(" INNER JOIN CalidadEstadosListasControl   CELC ON CELC.IdEstadoCalidad = CLCP.IdEstadoCalidad")
            End With
        End Sub
        ''' <summary>
        ''' Lists active sales products that still have at least one unfinished control list,
        ''' optionally narrowed to one product, and returns one page of the rows.
        ''' </summary>
        Public Function ListasControlProductos_GA(idProducto As String,
                                                  idUsuario As String,
                                                  page As Integer,
                                                  pageSize As Integer) As DataTable

            Dim stb As New System.Text.StringBuilder

            With stb
                SelectTexto(stb, idUsuario)
                .AppendFormatLine(" WHERE P.Activo = 'True'")
                .AppendFormatLine("   AND P.EsDeVentas = 'True'")
                ' A blank or whitespace idProducto means no product filter is applied.
                If Not String.IsNullOrWhiteSpace(idProducto) Then
                    .AppendFormatLine("   AND P.IdProducto = '{0}'", EscaparTexto(idProducto))
                End If
                ' This EXISTS filters products, not rows: once a product has any unfinished list,
                ' all its lists are returned, finished ones included. The subquery reuses the CLCP
                ' and CELC aliases, which shadow the outer ones, so it is correlated only through
                ' P.IdProducto.
                .AppendFormatLine("   AND EXISTS(SELECT 1 FROM CalidadListasControlProductos CLCP")
                .AppendFormatLine("               INNER JOIN CalidadEstadosListasControl CELC ON CELC.IdEstadoCalidad = CLCP.IdEstadoCalidad")
                .AppendFormatLine("               WHERE CELC.Finalizado = 'False'")
                .AppendFormatLine("                 AND CLCP.IdProducto = P.IdProducto)")
                ' Rows are ordered by product, then list order, then list id. Paging is appended
                ' after this ORDER BY, and the full ordering keeps row positions fixed from one
                ' page to the next.
                .AppendFormatLine(" ORDER BY P.IdProducto, CLC.Orden, CLCP.IdListaControl")


                Me.AgregarPaginado(stb, page, pageSize)
            End With

            Return Me.GetDataTable(stb)
        End Function
        ''' <summary>
        ''' Reads one product and list pair, with none of the active, sales or unfinished filters.
        ''' Finished entries and inactive products still come back, and the table is empty when the
        ''' pair does not exist.
        ''' </summary>
        Public Function ListasControlProductos_G1(idProducto As String,
                                                  idListaControl As Integer,
                                                  idUsuario As String) As DataTable

            Dim stb As New System.Text.StringBuilder

            With stb
                SelectTexto(stb, idUsuario)
                .AppendFormatLine(" WHERE CLCP.IdProducto = '{0}'", EscaparTexto(idProducto))
                ' idListaControl is an Integer, so it is placed unquoted.
                .AppendFormatLine("   AND CLCP.IdListaControl = {0}", idListaControl)
            End With

            Return Me.GetDataTable(stb)
        End Function
#End Region
    End Class
End Namespace

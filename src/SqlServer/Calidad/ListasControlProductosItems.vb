Imports System.Text
Imports Eniac.Datos
Imports RalraVan.Calidad.Entidades
Imports RalraVan.Calidad.Entidades.Calidad
Imports RalraVan.Calidad.Entidades.Extensiones

Namespace SqlServer.Calidad

''' <summary>
''' Builds SQL text for the control-list items of each product and runs it through the inherited
''' Execute and GetDataTable helpers, which receive a ready string or StringBuilder.
''' </summary>
Public Class ListasControlProductosItems

    Inherits Comunes

    ''' <summary>
    ''' Hands the data-access object to Comunes, whose helpers (Execute, GetDataTable, ObtenerFecha,
    ''' AgregarPaginado) all members below rely on.
    ''' </summary>
    Public Sub New(ByVal da As DataAccess)
        MyBase.New(da)
    End Sub

    ''' <summary>
    ''' Every caller-supplied string placed inside a quoted SQL literal in this class goes through
    ''' here: each single quote is doubled, so "it's" becomes "it''s" and the value stays inside its
    ''' literal. Nothing passes through as Nothing.
    ''' </summary>
    Private Shared Function Escapar(valor As String) As String
        If valor Is Nothing Then
            Return Nothing
        End If
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Writes the SELECT and FROM part shared by both read queries, leaving the WHERE and ORDER BY
    ''' to the caller, so anything appended afterwards must begin with WHERE.
    ''' </summary>
    Private Sub SelectTexto(stb As StringBuilder, idUsuario As String)
        With stb
            .AppendFormatLine("SELECT CLCPI.IdProducto")
            .AppendFormatLine("     , CLCPI.IdListaControl")
            .AppendFormatLine("     , CLCPI.Item")
            .AppendFormatLine("     , CLCPI.IdListaControlItem")
            .AppendFormatLine("     , CLCI.NombreListaControlItem")
            .AppendFormatLine("     , CLCPI.Ok")
            .AppendFormatLine("     , CLCPI.NoOk")
            .AppendFormatLine("     , CLCPI.Obs")
            .AppendFormatLine("     , CLCPI.Mat")
            .AppendFormatLine("     , CLCPI.NA")
            .AppendFormatLine("     , CLCPI.Observ")
            .AppendFormatLine("     , CLCPI.Orden")
            .AppendFormatLine("     , CLCPI.Usuario")
            .AppendFormatLine("     , CLCPI.FechaMod")
            .AppendFormatLine("     , CLCPI.OkCalidad")
            .AppendFormatLine("     , CLCPI.NoOkCalidad")
            .AppendFormatLine("     , CLCPI.ObsCalidad")
            .AppendFormatLine("     , CLCPI.MatCalidad")
            .AppendFormatLine("     , CLCPI.NACalidad")
            .AppendFormatLine("     , CLCPI.ObservCalidad")
            .AppendFormatLine("     , CLCPI.UsuarioCalidad")
            .AppendFormatLine("     , CLCPI.FechaModCalidad")
            ' Two correlated EXISTS checks turn the given user's roles into BIT columns on every
            ' row: UsuarioEsProduccion when any of the user's roles holds function
            ' 'ListasControlProductos-P', UsuarioEsCalidad for 'ListasControlProductos-C'. Both
            ' repeat the same escaped user id.
            .AppendFormatLine("     , CONVERT(BIT, CASE WHEN EXISTS(SELECT * FROM RolesFunciones RF ")
            .AppendFormatLine("                                      INNER JOIN UsuariosRoles UR ON UR.IdRol = RF.IdRol ")
            .AppendFormatLine("                                      WHERE RF.IdFuncion = 'ListasControlProductos-P' AND UR.IdUsuario = '{0}') THEN 1 ELSE 0 END) UsuarioEsProduccion", Escapar(idUsuario))
            .AppendFormatLine("     , CONVERT(BIT, CASE WHEN EXISTS(SELECT * FROM RolesFunciones RF ")
            .AppendFormatLine("                                      INNER JOIN UsuariosRoles UR ON UR.IdRol = RF.IdRol ")
            .AppendFormatLine("                                      WHERE RF.IdFuncion = 'ListasControlProductos-C' AND UR.IdUsuario = '{0}') THEN 1 ELSE 0 END) UsuarioEsCalidad", Escapar(idUsuario))
            ' Inner joins keep only items whose product exists in Productos and whose
            ' IdListaControlItem exists in CalidadListasControlItems, which supplies the item
            ' name.
            .AppendFormatLine("  FROM Productos P")
            .AppendFormatLine(" INNER JOIN CalidadListasControlProductosItems CLCPI ON CLCPI.IdProducto = P.IdProducto")
            .AppendFormatLine(" INNER JOIN CalidadListasControlItems CLCI ON CLCI.IdListaControlItem = CLCPI.IdListaControlItem")
        End With
    End Sub

    ''' <summary>
    ''' Writes one side of an item's check marks: the production columns or their Calidad
    ''' counterparts, chosen by the role flags. Returns the Integer from Execute, or 0 when neither
    ''' flag is set.
    ''' </summary>
    Public Function ListasControlProductosItems_U(idProducto As String,
                                                  idListaControl As Integer,
                                                  item As Integer,
                                                  ok As Boolean,
                                                  noOk As Boolean,
                                                  obs As Boolean,
                                                  mat As Boolean,
                                                  nA As Boolean,
                                                  observ As String,
                                                  usuario As String,
                                                  fechaMod As DateTime,
                                                  soyProduccion As Boolean,
                                                  soyCalidad As Boolean) As Integer

        ' With neither role no SQL is built and the database is not touched.
        If soyProduccion Or soyCalidad Then
            Dim stb As New StringBuilder

            With stb
                .AppendFormatLine("UPDATE CalidadListasControlProductosItems")
                ' Production takes priority: when both flags are True only the production columns
                ' are written, and the Calidad columns keep their stored values.
                If soyProduccion Then
                    ' Booleans are formatted through their ToString, so the SET reads Ok = 'True'
                    ' or 'False' as quoted text, the same form the read queries use in P.Activo =
                    ' 'True'.
                    .AppendFormatLine("   SET {0} = '{1}'", ListaControlProductoItem.Columnas.Ok.ToString, ok)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.NoOk.ToString, noOk)

                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.Obs.ToString, obs)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.Mat.ToString, mat)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.NA.ToString, nA)

                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.Observ.ToString, Escapar(observ))


                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.Usuario.ToString, Escapar(usuario))
                    ' The date goes through ObtenerFecha, the same helper the Calidad branch uses
                    ' at its own FechaMod column.
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.FechaMod.ToString, ObtenerFecha(fechaMod, True, False))
                ElseIf soyCalidad Then
                    .AppendFormatLine("   SET {0} = '{1}'", ListaControlProductoItem.Columnas.OkCalidad.ToString, ok)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.NoOkCalidad.ToString, noOk)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.ObsCalidad.ToString, obs)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.MatCalidad.ToString, mat)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.NACalidad.ToString, nA)
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.ObservCalidad.ToString, Escapar(observ))
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.UsuarioCalidad.ToString, Escapar(usuario))
                    .AppendFormatLine("      ,{0} = '{1}'", ListaControlProductoItem.Columnas.FechaModCalidad.ToString, ObtenerFecha(fechaMod, True, False))
                End If
                ' The WHERE names a single item by product, list and item number. The two integers
                ' are written unquoted since they need no escaping.
                .AppendFormatLine(" WHERE {0} = '{1}'", ListaControlProductoItem.Columnas.IdProducto.ToString, Escapar(idProducto))
                .AppendFormatLine("   AND {0} =  {1} ", ListaControlProductoItem.Columnas.IdListaControl.ToString, idListaControl)
                .AppendFormatLine("   AND {0} =  {1} ", ListaControlProductoItem.Columnas.Item.ToString, item)
            End With

            Return Execute(stb.ToString)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Lists items of active sales products that still have at least one unfinished control list,
    ''' one page at a time. A blank or null idProducto means all products.
    ''' </summary>
    Public Function ListasControlProductosItems_GA(idProducto As String,
                                                   idUsuario As String,
                                                   page As Integer,
                                                   pageSize As Integer) As DataTable
        Dim stb As New StringBuilder

        With stb
            SelectTexto(stb, idUsuario)

            .AppendFormatLine(" WHERE P.Activo = 'True'")
            .AppendFormatLine("   AND P.EsDeVentas = 'True'")

            ' IsNullOrWhiteSpace treats "", "  " and Nothing alike, so none of them filters by
            ' product.
            If Not String.IsNullOrWhiteSpace(idProducto) Then
                .AppendFormatLine("   AND P.IdProducto = '{0}'", Escapar(idProducto))
            End If

            ' EXISTS keeps a product when any of its lists is in a state with Finalizado =
            ' 'False'. The item rows of that product's finished lists are not filtered out by this
            ' check.
            .AppendFormatLine("   AND EXISTS(SELECT 1 FROM CalidadListasControlProductos CLCP")
            .AppendFormatLine("               INNER JOIN CalidadEstadosListasControl CELC ON CELC.IdEstadoCalidad = CLCP.IdEstadoCalidad")
            .AppendFormatLine("               WHERE CELC.Finalizado = 'False'")
            .AppendFormatLine("                 AND CLCP.IdProducto = P.IdProducto)")

            ' A fixed, complete ordering keeps page boundaries stable between calls.
            ' AgregarPaginado is appended after it, so the paging clause comes last in the text.
            .AppendFormatLine(" ORDER BY CLCPI.IdProducto, CLCPI.IdListaControl, CLCPI.Item, CLCPI.IdListaControlItem")

            AgregarPaginado(stb, page, pageSize)
        End With

        Return GetDataTable(stb)
    End Function

    ''' <summary>
    ''' Fetches a single item by its three key parts, with the same role flags for idUsuario. An
    ''' unmatched key gives a table with no rows.
    ''' </summary>
    Public Function ListasControlProductosItems_G1(idProducto As String, idListaControl As Integer, item As Integer, idUsuario As String) As DataTable
        Dim stb As New StringBuilder
        With stb
            SelectTexto(stb, idUsuario)
            ' Unlike the list query, there is no filter on product status or list state here, so
            ' items of inactive products or finished lists are still returned.
            .AppendFormatLine(" WHERE CLCPI.IdProducto = '{0}'", Escapar(idProducto))
            .AppendFormatLine("   AND CLCPI.IdListaControl = {0}", idListaControl)
            .AppendFormatLine("   AND CLCPI.Item = {0}", item)
        End With

        Return GetDataTable(stb)
    End Function

End Class

End Namespace

' Stores and tracks rows of the CalidadListasControlProductosItemsProceso table. It inserts one
' row per checklist item to be processed, then either flags that row as processed or writes an
' error message onto it, and reads rows back with an optional filter on their processed state.
' Each method builds a T-SQL statement in a StringBuilder, taking column names from the Columnas
' enum of the entity and splicing values in as literals. It then passes the text to Execute or
' GetDataTable, inherited from Comunes. The two update methods find a row by IdProducto,
' IdListaControl, Item and OrdenItem. Because OrdenItem is assigned inside the insert, callers
' must read it back, for example through ListasControlProductosItemsProceso_GA, before they can
' update that row.
Imports System.Text
Imports RalraVan.Calidad.Entidades
Imports RalraVan.Calidad.Entidades.Extensiones
Imports RalraVan.Calidad.Entidades.Extensions
Imports EntidadesCalidad = RalraVan.Calidad.Entidades.Calidad

Namespace SqlServer.Calidad

    Public Class ListasControlProductosItemsProceso
        Inherits Comunes

        ''' <summary>
        ''' The data access object goes to Comunes, whose Execute and GetDataTable run every
        ''' statement this class builds.
        ''' </summary>
        Public Sub New(ByVal da As Eniac.Datos.DataAccess)
            MyBase.New(da)
        End Sub

        ''' <summary>
        ''' Builds one INSERT whose column list and VALUES list are matched by position, so adding,
        ''' removing or reordering a column means changing both lists in step. The caller never
        ''' supplies OrdenItem. The columns RespuestaOtraArea, ObservOtraArea, UsuarioOtraArea and
        ''' FechaModOtraArea, which the select reads, are not written here.
        ''' </summary>
        Public Function ListasControlProductosItemsProceso_I(
            ByVal idProducto As String,
            ByVal idListaControl As Integer,
            ByVal item As Integer,
            ByVal idListaControlItem As Integer,
            ByVal ok As Boolean,
            ByVal noOk As Boolean,
            ByVal obs As Boolean,
            ByVal mat As Boolean,
            ByVal na As Boolean,
            ByVal observ As String,
            ByVal orden As Integer,
            ByVal usuario As String,
            ByVal fechaMod As String,
            ByVal soyCalidad As Boolean,
            ByVal soyProduccion As Boolean,
            ByVal procesado As Boolean,
            ByVal mensajeProcesado As String
            ) As Integer

            Dim sql As New StringBuilder

            With sql
                .AppendFormatLine("INSERT INTO CalidadListasControlProductosItemsProceso")
                .AppendFormatLine("           ({0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.IdProducto.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.IdListaControl.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Item.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.OrdenItem.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.IdListaControlItem.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Ok.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.NoOk.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Obs.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Mat.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.NA.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Observ.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Orden.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Usuario.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.FechaMod.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.SoyCalidad.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.SoyProduccion.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Procesado.ToString)
                .AppendFormatLine("           ,{0}", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.MensajeProcesado.ToString)
                .AppendFormatLine("          ) VALUES (")
                ' Text values are wrapped in single quotes, and any apostrophe inside them is
                ' doubled so it stays part of the literal. For example, O'Neil becomes 'O''Neil'.
                .AppendFormatLine("            '{0}'", Replace(idProducto, "'", "''"))
                ' Integers are spliced in unquoted, in their default ToString form.
                .AppendFormatLine("           , {0} ", idListaControl)
                .AppendFormatLine("           , {0} ", item)
                ' OrdenItem is computed by the database during the insert as the highest OrdenItem
                ' in the whole table plus one, not per product or list. If the current maximum is
                ' 41, the new row gets 42; on an empty table, ISNULL turns the missing maximum
                ' into 0, so the first row gets 1.
                .AppendFormatLine("           , (SELECT ISNULL(MAX({0}), 0) + 1 FROM CalidadListasControlProductosItemsProceso)", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.OrdenItem.ToString)
                .AppendFormatLine("           , {0} ", idListaControlItem)
                ' Boolean flags pass through GetStringFromBoolean and are spliced in without
                ' quotes.
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(ok))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(noOk))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(obs))
                .AppendFormatLine("           ,'{0}'", GetStringFromBoolean(mat))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(na))
                ' The free-text observation and, further down, the user name and processing
                ' message are quoted and have their apostrophes doubled, the same way as
                ' idProducto.
                .AppendFormatLine("           ,'{0}'", Replace(observ, "'", "''"))
                .AppendFormatLine("           , {0} ", orden)
                .AppendFormatLine("           ,'{0}'", Replace(usuario, "'", "''"))
                ' The date text goes through ToDateTimeFormatoPropio. ObtenerFecha gives a Date
                ' back unquoted, so the quotes come from the format string.
                .AppendFormatLine("           ,'{0}'", ObtenerFecha(fechaMod.ToDateTimeFormatoPropio(), True, False))
                ' The two area flags record whether the row came from the quality side, the
                ' production side, or both. They are stored exactly as received.
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(soyCalidad))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(soyProduccion))
                ' The caller sets the initial Procesado value, so a row can be inserted already
                ' marked as processed.
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(procesado))
                .AppendFormatLine("           ,'{0}'", Replace(mensajeProcesado, "'", "''"))
                .AppendLine(")")
            End With

            ' Returns whatever Execute gives back for the statement.
            Return Execute(sql.ToString)
        End Function

        ''' <summary>
        ''' Marks a single row as processed. The four key values must match the row exactly,
        ''' including the OrdenItem the database assigned on insert. MensajeProcesado is not
        ''' touched, so any earlier error text stays on the row.
        ''' </summary>
        Public Function ListasControlProductosItemsProceso_U_Procesado(
            ByVal idProducto As String,
            ByVal idListaControl As Integer,
            ByVal item As Integer,
            ByVal ordenItem As Integer
            ) As Integer

            Dim sql As New StringBuilder

            With sql
                .AppendFormatLine("UPDATE CalidadListasControlProductosItemsProceso")
                ' Procesado is always set to the value GetStringFromBoolean gives for True. There
                ' is no parameter to set it back to false.
                .AppendFormatLine("   SET {0} =  {1} ", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Procesado.ToString, GetStringFromBoolean(True))
                ' The key text is quoted and escaped in the same way as in the insert.
                .AppendFormatLine(" WHERE {0} = '{1}'", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.IdProducto.ToString, Replace(idProducto, "'", "''"))
                .AppendFormatLine("   AND {0} =  {1} ", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.IdListaControl.ToString, idListaControl)
                .AppendFormatLine("   AND {0} =  {1} ", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Item.ToString, item)
                .AppendFormatLine("   AND {0} =  {1} ", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.OrdenItem.ToString, ordenItem)
            End With

            Return Execute(sql.ToString)
        End Function

        ''' <summary>
        ''' Records an error message on a single row, located by the same four-column key as the
        ''' processed update. Procesado keeps its current value, so a row that is still unprocessed
        ''' keeps appearing in ListasControlProductosItemsProceso_GA(False).
        ''' </summary>
        Public Function ListasControlProductosItemsProceso_U_ConError(
            ByVal idProducto As String,
            ByVal idListaControl As Integer,
            ByVal item As Integer,
            ByVal ordenItem As Integer,
            ByVal mensajeProcesado As String
            ) As Integer

            Dim sql As New StringBuilder

            With sql
                .AppendFormatLine("UPDATE CalidadListasControlProductosItemsProceso")
                ' Only MensajeProcesado changes, and the new message overwrites the previous one
                ' rather than being appended to it.
                .AppendFormatLine("   SET {0} = '{1}'", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.MensajeProcesado.ToString, Replace(mensajeProcesado, "'", "''"))
                .AppendFormatLine(" WHERE {0} = '{1}'", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.IdProducto.ToString, Replace(idProducto, "'", "''"))
                .AppendFormatLine("   AND {0} =  {1} ", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.IdListaControl.ToString, idListaControl)
                .AppendFormatLine("   AND {0} =  {1} ", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.Item.ToString, item)
                .AppendFormatLine("   AND {0} =  {1} ", EntidadesCalidad.ListaControlProductoItemProceso.Columnas.OrdenItem.ToString, ordenItem)
            End With

            Return Execute(sql.ToString)
        End Function

        ''' <summary>
        ''' Reads rows as a DataTable. Passing Nothing returns every row, while True or False
        ''' returns only rows whose Procesado flag matches.
        ''' </summary>
        Public Function ListasControlProductosItemsProceso_GA(ByVal procesado As Boolean?) As DataTable

            Dim sql As New StringBuilder

            With sql
                .AppendFormatLine("SELECT Pro.IdProducto")
                .AppendFormatLine("     , Pro.IdListaControl")
                .AppendFormatLine("     , Pro.Item")
                .AppendFormatLine("     , Pro.OrdenItem")
                .AppendFormatLine("     , Pro.IdListaControlItem")
                .AppendFormatLine("     , Pro.Ok")
                .AppendFormatLine("     , Pro.NoOk")
                .AppendFormatLine("     , Pro.Obs")
                .AppendFormatLine("     , Pro.Mat")
                .AppendFormatLine("     , Pro.NA")
                .AppendFormatLine("     , Pro.Observ")
                .AppendFormatLine("     , Pro.Orden")
                .AppendFormatLine("     , Pro.Usuario")
                .AppendFormatLine("     , Pro.FechaMod")
                .AppendFormatLine("     , Pro.SoyCalidad")
                .AppendFormatLine("     , Pro.SoyProduccion")
                ' These four other-area columns are read here but are not written by any method in
                ' this class.
                .AppendFormatLine("     , Pro.RespuestaOtraArea")
                .AppendFormatLine("     , Pro.ObservOtraArea")
                .AppendFormatLine("     , Pro.UsuarioOtraArea")
                .AppendFormatLine("     , Pro.FechaModOtraArea")
                .AppendFormatLine("     , Pro.Procesado")
                .AppendFormatLine("     , Pro.MensajeProcesado")
                .AppendFormatLine("  FROM CalidadListasControlProductosItemsProceso Pro")
                ' The always-true condition lets the optional filter below start with AND, whether
                ' or not it is added.
                .AppendFormatLine(" WHERE 1 = 1")
                If procesado.HasValue Then
                    .AppendFormatLine("   AND Pro.Procesado = {0}", GetStringFromBoolean(procesado.Value))
                End If
                ' Rows come back oldest FechaMod first. Rows sharing a FechaMod are ordered by
                ' OrdenItem, which follows insertion order because each insert takes the table
                ' maximum plus one.
                .AppendFormatLine(" ORDER BY Pro.FechaMod, Pro.OrdenItem")
            End With

            ' GetDataTable receives the StringBuilder itself, whereas the other methods pass
            ' sql.ToString to Execute.
            Return GetDataTable(sql)
        End Function


    End Class ' ListasControlProductosItemsProceso

End Namespace

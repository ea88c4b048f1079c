' Builds SQL text for the CalidadListasControlProductosProceso table and runs it through the
' shared Execute and GetDataTable helpers. One method inserts rows and two update rows, all
' returning Execute's result; the fourth reads rows, optionally filtered by the Procesado flag.
' Each row is identified by the triple IdProducto, IdListaControl and OrdenItem: the insert
' computes OrdenItem itself, the read returns it, and both updates need it in their WHERE clause.
' Values are written straight into the SQL text, so every string goes through EscaparTexto first.
Imports System.Text
Imports Eniac.Datos
Imports RalraVan.Calidad.Entidades
Imports RalraVan.Calidad.Entidades.Calidad
Imports RalraVan.Calidad.Entidades.Extensiones

Namespace SqlServer.Calidad
''' <summary>
''' Holds no state of its own; the DataAccess passed to the constructor is handed to Comunes, and
''' all SQL runs through that.
''' </summary>
Public Class ListasControlProductosProceso
    Inherits Comunes

#Region "Constructores"

    Sub New(da As DataAccess)
        MyBase.New(da)
    End Sub

#End Region

#Region "Procedimientos Insert().."

    ''' <summary>
    ''' The caller does not supply OrdenItem: the database assigns it inside the same INSERT, so
    ''' read the row back with ListasControlProductosProceso_GA to learn its value before calling
    ''' either update.
    ''' </summary>
    Public Function ListasControlProductosProceso_I(idProducto As String, _
                                                    idListaControl As Int32, _
                                                    cincoS As String, _
                                                    cincoSComment As String, _
                                                    cincoSUsr As String, _
                                                    cincoSFecha As DateTime, _
                                                    soyCalidad As Boolean, _
                                                    soyProduccion As Boolean, _
                                                    procesado As Boolean, _
                                                    mensajeProcesado As String) As Int32

        'Arma sql insert'
        Dim sql As New StringBuilder()
        With sql
            .AppendFormatLine("INSERT INTO CalidadListasControlProductosProceso")
            .AppendFormatLine("           ({0}", ListaControlProductoProceso.Columnas.IdProducto.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.IdListaControl.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.OrdenItem.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.CincoS.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.CincoSComment.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.CincoSUsr.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.CincoSFecha.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.SoyCalidad.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.SoyProduccion.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.Procesado.ToString)
            .AppendFormatLine("           ,{0}", ListaControlProductoProceso.Columnas.MensajeProcesado.ToString)
            .AppendFormatLine("          ) VALUES (")
            ' Text values are single-quoted literals, so EscaparTexto must wrap each one to keep
            ' an embedded quote from ending the literal early.
            .AppendFormatLine("            '{0}'", EscaparTexto(idProducto))
            .AppendFormatLine("           , {0} ", idListaControl)
            ' OrdenItem is the largest value in the whole table plus one, not per product or list.
            ' If the highest existing OrdenItem is 7, the new row gets 8. On an empty table MAX
            ' yields NULL, ISNULL turns it into 0, and the first row gets 1.
            .AppendFormatLine("           , (SELECT ISNULL(MAX({0}), 0) + 1 FROM CalidadListasControlProductosProceso)", ListaControlProductoProceso.Columnas.OrdenItem.ToString)
            .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoS))
            .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoSComment))
            .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoSUsr))
            ' The date is formatted by ObtenerFecha and then quoted here, so that helper must
            ' return bare text without quotes.
            .AppendFormatLine("           ,'{0}'", ObtenerFecha(cincoSFecha, True, False))
            ' The boolean flags are written unquoted, as whatever literal GetStringFromBoolean
            ' produces; the same helper is used by the updates and the read filter, so stored
            ' values and filters match.
            .AppendFormatLine("           , {0} ", GetStringFromBoolean(soyCalidad))
            .AppendFormatLine("           , {0} ", GetStringFromBoolean(soyProduccion))
            .AppendFormatLine("           , {0} ", GetStringFromBoolean(procesado))
            .AppendFormatLine("           ,'{0}'", EscaparTexto(mensajeProcesado))
            .AppendLine(")")
        End With

        'Ejecuta Insert'
        Return Execute(sql.ToString())
    End Function

#End Region

#Region "Procedimientos Update().."

    ''' <summary>
    ''' Marks one row as processed. MensajeProcesado is left unchanged, so any message stored by an
    ''' earlier call stays in place.
    ''' </summary>
    Public Function ListasControlProductosProceso_U_Procesado(idProducto As String, _
                                                              idListaControl As Int32, _
                                                              ordenItem As Int32) As Int32

        'Arma sql update'
        Dim sql As New StringBuilder()
        With sql
            .AppendFormatLine("UPDATE CalidadListasControlProductosProceso")
            ' The value is built from GetStringFromBoolean(True) rather than a fixed literal, so
            ' it matches the form the insert and the read filter use.
            .AppendFormatLine("   SET {0} =  {1} ", ListaControlProductoProceso.Columnas.Procesado.ToString, GetStringFromBoolean(True))
            .AppendFormatLine(" WHERE {0} = '{1}'", ListaControlProductoProceso.Columnas.IdProducto.ToString, EscaparTexto(idProducto))
            .AppendFormatLine("   AND {0} =  {1} ", ListaControlProductoProceso.Columnas.IdListaControl.ToString, idListaControl)
            .AppendFormatLine("   AND {0} =  {1} ", ListaControlProductoProceso.Columnas.OrdenItem.ToString, ordenItem)
        End With

        'Ejecuta Update'
        Return Execute(sql.ToString())
    End Function

    ''' <summary>
    ''' Stores an error message on one row. Procesado is not touched, so a row read with
    ''' ListasControlProductosProceso_GA(False) is still returned by that filter afterwards.
    ''' </summary>
    Public Function ListasControlProductosProceso_U_ConError(idProducto As String, _
                                                             idListaControl As Int32, _
                                                             ordenItem As Int32, _
                                                             mensajeProcesado As String) As Int32

        'Arma sql update'
        Dim sql As New StringBuilder()
        With sql
            .AppendFormatLine("UPDATE CalidadListasControlProductosProceso")
            .AppendFormatLine("   SET {0} = '{1}'", ListaControlProductoProceso.Columnas.MensajeProcesado.ToString, EscaparTexto(mensajeProcesado))
            ' All three key columns are matched. If no row has that triple, nothing changes and no
            ' error is raised here.
            .AppendFormatLine(" WHERE {0} = '{1}'", ListaControlProductoProceso.Columnas.IdProducto.ToString, EscaparTexto(idProducto))
            .AppendFormatLine("   AND {0} =  {1} ", ListaControlProductoProceso.Columnas.IdListaControl.ToString, idListaControl)
            .AppendFormatLine("   AND {0} =  {1} ", ListaControlProductoProceso.Columnas.OrdenItem.ToString, ordenItem)
        End With

        'Ejecuta Update'
        Return Execute(sql.ToString())
    End Function

#End Region

#Region "Procedimientos Get()..."

    ''' <summary>
    ''' Passing Nothing returns every row. True or False returns only rows whose Procesado flag has
    ''' that value.
    ''' </summary>
    Public Function ListasControlProductosProceso_GA(procesado As Boolean?) As DataTable

        'Arma sql get'
        Dim sql As New StringBuilder()
        With sql
            .AppendFormatLine("SELECT Pro.IdProducto")
            .AppendFormatLine("     , Pro.IdListaControl")
            .AppendFormatLine("     , Pro.OrdenItem")
            .AppendFormatLine("     , Pro.CincoS")
            .AppendFormatLine("     , Pro.CincoSComment")
            .AppendFormatLine("     , Pro.CincoSUsr")
            .AppendFormatLine("     , Pro.CincoSFecha")
            .AppendFormatLine("     , Pro.SoyCalidad")
            .AppendFormatLine("     , Pro.SoyProduccion")
            .AppendFormatLine("     , Pro.Procesado")
            .AppendFormatLine("     , Pro.MensajeProcesado")
            .AppendFormatLine("  FROM CalidadListasControlProductosProceso Pro")
            ' The always-true condition lets the optional filter below start with AND, whether or
            ' not it is added.
            .AppendFormatLine(" WHERE 1 = 1")
            If procesado IsNot Nothing Then
                .AppendFormatLine("   AND Pro.Procesado = {0}", GetStringFromBoolean(procesado.Value))
            End If
            ' Rows come back oldest CincoSFecha first. Rows with the same date are ordered by
            ' OrdenItem, which follows insert order because each insert takes the current maximum
            ' plus one.
            .AppendFormatLine(" ORDER BY Pro.CincoSFecha, Pro.OrdenItem")
        End With

        'Trae informacion'
        Return GetDataTable(sql)

    End Function

#End Region

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a SQL string literal: O'Brien becomes
    ''' O''Brien. Nothing is returned unchanged instead of raising an error.
    ''' </summary>
    Private Shared Function EscaparTexto(valor As String) As String
        If valor Is Nothing Then
            Return Nothing
        End If
        Return valor.Replace("'", "''")
    End Function

End Class
End Namespace

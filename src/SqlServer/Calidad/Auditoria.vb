Namespace SqlServer.Calidad
    ''' <summary>
    ''' Writes audit rows for quality control-list data by building SQL INSERT text with a
    ''' StringBuilder and running it through the inherited Execute call.
    ''' AuditoriaListasControlProductosItems_I inserts one row made entirely from its arguments.
    ''' AuditoriaListasControlProductos_I instead copies the current CalidadListasControlProductos
    ''' row with INSERT ... SELECT and overrides one group of 5S columns with the caller's values.
    ''' Both methods store the audit operation as a one-character code and pass every text value
    ''' through EscaparTexto before placing it between quotes. No state is kept between calls apart
    ''' from the data-access object handed to the base class.
    ''' </summary>
    Public Class Auditoria
        Inherits Comunes

        ''' <summary>
        ''' The data-access object goes to Comunes, whose Execute runs the statements built here.
        ''' </summary>
        Public Sub New(da As Eniac.Datos.DataAccess)
            MyBase.New(da)
        End Sub

        ''' <summary>
        ''' Doubling each apostrophe keeps text inside its quoted SQL literal, so O'Neil becomes
        ''' O''Neil. Nothing is passed through unchanged.
        ''' </summary>
        Private Shared Function EscaparTexto(valor As String) As String
            If valor Is Nothing Then
                Return Nothing
            End If
            Return valor.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Builds the statement and runs it in a single call. The column list and the VALUES list
        ''' must stay in the same order and have the same count, because SQL matches them by
        ''' position. Adding a column means adding a line to both lists.
        ''' </summary>
        Public Function AuditoriaListasControlProductosItems_I(FechaAuditoria As Date, operacionAuditoria As Entidades.Comunes.OperacionesAuditorias, usuarioAuditoria As String,
                             idProducto As String, idListaControl As Integer, item As Integer, idListaControlItem As Integer, orden As Integer,
                             ok As Boolean, noOk As Boolean, obs As Boolean, mat As Boolean, na As Boolean, observ As String, usuario As String,
                             fechaMod As Date?, okCalidad As Boolean, noOkCalidad As Boolean, obsCalidad As Boolean, matCalidad As Boolean,
                             naCalidad As Boolean, observCalidad As String, usuarioCalidad As String, fechaModCalidad As Date?) As Integer

            Dim SQL As New System.Text.StringBuilder
#Disable Warning BC42016 ' Conversión implícita de "String" a "IFormatProvider".
            With SQL
                .AppendFormatLine("INSERT INTO AuditoriaCalidadListasControlProductosItems")
                .AppendFormatLine("           (FechaAuditoria")
                .AppendFormatLine("           ,OperacionAuditoria")
                .AppendFormatLine("           ,UsuarioAuditoria")
                .AppendFormatLine("           ,IdProducto")
                .AppendFormatLine("           ,IdListaControl")
                .AppendFormatLine("           ,Item")
                .AppendFormatLine("           ,IdListaControlItem")
                .AppendFormatLine("           ,Orden")
                .AppendFormatLine("           ,Ok")
                .AppendFormatLine("           ,NoOk")
                .AppendFormatLine("           ,Obs")
                .AppendFormatLine("           ,Mat")
                .AppendFormatLine("           ,NA")
                .AppendFormatLine("           ,Observ")
                .AppendFormatLine("           ,Usuario")
                .AppendFormatLine("           ,FechaMod")
                .AppendFormatLine("           ,OkCalidad")
                .AppendFormatLine("           ,NoOkCalidad")
                .AppendFormatLine("           ,ObsCalidad")
                .AppendFormatLine("           ,MatCalidad")
                .AppendFormatLine("           ,NACalidad")
                .AppendFormatLine("           ,ObservCalidad")
                .AppendFormatLine("           ,UsuarioCalidad")
                .AppendFormatLine("           ,FechaModCalidad")
                .AppendFormatLine("          ) VALUES (")
                ' The audit date is formatted by ObtenerFecha and placed in quotes. The two
                ' modification dates further down are placed without quotes, so their quoting
                ' depends on what ObtenerFecha returns for them.
                .AppendFormatLine("            '{0}'", ObtenerFecha(FechaAuditoria, True, False))
                ' Only the first character of the enum member's name is stored. For example, a
                ' member named Modificacion would be written as 'M', so any two members that share
                ' a first letter cannot be told apart.
                .AppendFormatLine("           ,'{0}'", operacionAuditoria.ToString.Substring(0, 1))
                ' If the format call receives Nothing from EscaparTexto, it writes no text, and
                ' the column gets an empty quoted string instead of NULL.
                .AppendFormatLine("           ,'{0}'", EscaparTexto(usuarioAuditoria))
                .AppendFormatLine("           ,'{0}'", EscaparTexto(idProducto))
                .AppendFormatLine("           , {0} ", idListaControl)
                .AppendFormatLine("           , {0} ", item)
                .AppendFormatLine("           , {0} ", idListaControlItem)
                .AppendFormatLine("           , {0} ", orden)
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(ok))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(noOk))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(obs))
                ' Mat and MatCalidad are wrapped in quotes, unlike the other flags, so these two
                ' columns receive the GetStringFromBoolean result as a text literal.
                .AppendFormatLine("           ,'{0}'", GetStringFromBoolean(mat))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(na))
                .AppendFormatLine("           ,'{0}'", EscaparTexto(observ))
                .AppendFormatLine("           ,'{0}'", EscaparTexto(usuario))
                .AppendFormatLine("           , {0} ", ObtenerFecha(fechaMod, True, False))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(okCalidad))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(noOkCalidad))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(obsCalidad))
                .AppendFormatLine("           ,'{0}'", GetStringFromBoolean(matCalidad))
                .AppendFormatLine("           , {0} ", GetStringFromBoolean(naCalidad))
                .AppendFormatLine("           ,'{0}'", EscaparTexto(observCalidad))
                .AppendFormatLine("           ,'{0}'", EscaparTexto(usuarioCalidad))
                .AppendFormatLine("           , {0} ", ObtenerFecha(fechaModCalidad, True, False))
                .AppendLine(")")
            End With
#Enable Warning BC42016 ' Conversión implícita de "String" a "IFormatProvider".
            ' Whatever Execute returns for the statement is handed straight back to the caller.
            Return Execute(SQL.ToString)
        End Function

        ''' <summary>
        ''' Snapshots the existing control-list row for one product and list into the audit table,
        ''' along with the audit date, operation and user. If no source row matches, nothing is
        ''' inserted. If several rows match, one audit row is written for each.
        ''' </summary>
        Public Function AuditoriaListasControlProductos_I(
                             fechaAuditoria As Date, operacionAuditoria As Entidades.Comunes.OperacionesAuditorias, usuarioAuditoria As String, idProducto As String, idListaControl As Integer,
                             cincoS As String, cincoSComment As String, cincoSUsr As String, cincoSFecha As DateTime, soyProduccion As Boolean) As Integer

            Dim SQL As New System.Text.StringBuilder
#Disable Warning BC42016 ' Conversión implícita de "String" a "IFormatProvider".
            With SQL
                .AppendFormatLine("INSERT INTO AuditoriaCalidadListasControlProductos")
                .AppendFormatLine("           (FechaAuditoria")
                .AppendFormatLine("           ,OperacionAuditoria")
                .AppendFormatLine("           ,UsuarioAuditoria")

                .AppendFormatLine("           ,IdProducto")
                .AppendFormatLine("           ,IdListaControl")
                .AppendFormatLine("           ,Fecha")
                .AppendFormatLine("           ,IdUsuario")
                .AppendFormatLine("           ,FecIngreso")
                .AppendFormatLine("           ,FecEgreso")
                .AppendFormatLine("           ,CincoS")
                .AppendFormatLine("           ,CincoSComment")
                .AppendFormatLine("           ,CincoSUsr")
                .AppendFormatLine("           ,CincoSFecha")
                .AppendFormatLine("           ,CincoSC")
                .AppendFormatLine("           ,CincoSCommentC")
                .AppendFormatLine("           ,CincoSUsrC")
                .AppendFormatLine("           ,CincoSFechaC")
                .AppendFormatLine("           ,Aplica")
                .AppendFormatLine("           ,IdEstadoCalidad")
                .AppendFormatLine("           ,Observacion")
                .AppendFormatLine("          )")

                ' The first three values are literals from the arguments. Every later value is
                ' either a column of the source row or a caller value, in exactly the order of the
                ' INSERT column list above.
                .AppendFormatLine("     SELECT '{0}'", ObtenerFecha(fechaAuditoria, True, False))
                .AppendFormatLine("           ,'{0}'", operacionAuditoria.ToString.Substring(0, 1))
                .AppendFormatLine("           ,'{0}'", EscaparTexto(usuarioAuditoria))
                ' These columns are copied unchanged from the current row, so the audit records
                ' its state at the time of the call.
                .AppendFormatLine("           ,IdProducto")
                .AppendFormatLine("           ,IdListaControl")
                .AppendFormatLine("           ,fecha")
                .AppendFormatLine("           ,IdUsuario")
                .AppendFormatLine("           ,FecIngreso")
                .AppendFormatLine("           ,FecEgreso")
                ' soyProduccion decides which 5S group the caller's values replace. When it is
                ' True, they go into CincoS, CincoSComment, CincoSUsr and CincoSFecha, and the
                ' CincoS*C columns keep the stored values. When it is False, the two groups swap
                ' roles.
                If soyProduccion Then
                    .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoS))
                    .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoSComment))
                    .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoSUsr))
                    .AppendFormatLine("           ,'{0}'", ObtenerFecha(cincoSFecha, True, False))
                    .AppendFormatLine("           ,CincoSC")
                    .AppendFormatLine("           ,CincoSCommentC")
                    .AppendFormatLine("           ,CincoSUsrC")
                    .AppendFormatLine("           ,CincoSFechaC")

                Else
                    ' Both branches must emit eight values in the same order as the eight CincoS
                    ' columns in the INSERT list, or values will land in the wrong columns.
                    .AppendFormatLine("           ,CincoS")
                    .AppendFormatLine("           ,CincoSComment")
                    .AppendFormatLine("           ,CincoSUsr")
                    .AppendFormatLine("           ,CincoSFecha")
                    .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoS))
                    .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoSComment))
                    .AppendFormatLine("           ,'{0}'", EscaparTexto(cincoSUsr))
                    .AppendFormatLine("           ,'{0}'", ObtenerFecha(cincoSFecha, True, False))

                End If
                .AppendFormatLine("           ,Aplica")
                .AppendFormatLine("           ,IdEstadoCalidad")
                .AppendFormatLine("           ,Observacion")
                ' The source row is read from the live table, so the audit row also reflects any
                ' changes committed earlier in the same transaction or session.
                .AppendFormatLine("  FROM CalidadListasControlProductos")
                ' The product id is quoted and escaped because it is text, while the list id is an
                ' Integer and is written as a bare number.
                .AppendFormatLine(" WHERE IdProducto = '{0}'", EscaparTexto(idProducto))
                .AppendFormatLine("   AND IdListaControl = {0}", idListaControl)
            End With
#Enable Warning BC42016 ' Conversión implícita de "String" a "IFormatProvider".
            ' Whatever Execute returns is passed back. When no source row matched, no audit row
            ' was written.
            Return Execute(SQL.ToString)
        End Function
    End Class
End Namespace

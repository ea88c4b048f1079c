Imports RalraVan.Calidad.Entidades.Calidad
Imports RalraVan.Calidad.Entidades.Seguridad
Imports RalraVan.Calidad.Entidades.Extensions
Imports Eniac.Datos

Namespace Reglas.Calidad
    ''' <summary>
    ''' Applies queued 5S scores to the checklists one queue row at a time, then marks each row as
    ''' processed or failed.
    ''' </summary>
    Public Class ListasControlProductosProceso
        Inherits Base

#Region "Constructor"

        Public Sub New(accesoDatos As DataAccess)
            MyBase.New(accesoDatos)
        End Sub

#End Region

#Region "Funciones Friend"

        ''' <summary>
        ''' Queues one 5S score, storing the queuing user's id and area flags with it.
        ''' CincoSFechaMod is parsed with ParseExact, so an empty or differently formatted text
        ''' throws before anything is written. The method returns whatever the data layer's insert
        ''' returns.
        ''' </summary>
        Friend Function _Inserta(item As ListaControlProducto, usuario As Usuario) As Int32
            Dim dataProc As New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosProceso(Da)
            Return dataProc.ListasControlProductosProceso_I(item.IdProducto, item.IdListaControl, item.CincoS, item.CincoSComentarios, usuario.IdUsuario, item.CincoSFechaMod.ToDateTimeFormatoPropio, usuario.UsuarioEsCalidad, usuario.UsuarioEsProduccion, False, String.Empty)
        End Function

#End Region

#Region "Función Pública"

        ''' <summary>
        ''' The rows are applied in the order GetTodos returns them, each in its own transaction. A
        ''' failure in one row does not stop the others.
        ''' </summary>
        Public Sub Procesar(token As Token)
            ' All three objects are built on the same Da. Their commands therefore run on the
            ' connection and transaction that Da holds for the current row.
            Dim reglasCab As New ListasControlProductos(Da)
            Dim auditoria As New Auditoria(Da)
            Dim dataProc As New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosProceso(Da)

            ' Both values are reset at the top of each pass, so one row's failure never carries
            ' over to the next.
            Dim huboError As Boolean
            Dim msgError As String
            Dim itemActual As ListaControlProducto
            Dim fechaModActual As String

            ' The whole queue is loaded into a list before the loop starts. Status updates written
            ' during the loop do not change which rows are visited. If a row cannot be loaded,
            ' CargarUno throws outside any Try and Procesar stops before applying anything.
            For Each itemProc In GetTodos(False)
                huboError = False
                msgError = ""
                Try
                    Da.BeginTransaction()

                    ' If reading the current checklist fails, the catch below rolls back and
                    ' records that message for this row.
                    itemActual = reglasCab.GetUno(itemProc.IdProducto, itemProc.IdListaControl, token)

                    ' VB string comparison treats Nothing as an empty text, so a stored Nothing
                    ' and a queued "" count as equal. A row that repeats the stored score and
                    ' comment commits an empty transaction and is still marked processed.
                    If (itemActual.CincoS <> itemProc.CincoS) Or (itemActual.CincoSComentarios <> itemProc.CincoSComment) Then
                        ' The stored date is kept before itemActual is overwritten, because the
                        ' comparison below needs both the old and the new value.
                        fechaModActual = itemActual.CincoSFechaMod
                        itemActual.CincoS = itemProc.CincoS
                        itemActual.CincoSComentarios = itemProc.CincoSComment
                        itemActual.CincoSUsuario = itemProc.CincoSUsr
                        itemActual.CincoSFechaMod = itemProc.CincoSFecha.ToStringFormatoPropio

                        ' The texts sort in date order. A score never set has String.Empty, so the
                        ' update goes ahead. When the stored date is later, the update is skipped,
                        ' but the audit is still written and the row is marked processed.
                        Try
                            ' The test is <=, so an equal date still updates. For example, on the
                            ' same day a stored 10:00:00 against a queued 09:30:00 compares
                            ' greater and is skipped, while 09:30:00 against 09:30:00 goes ahead.
                            If fechaModActual <= itemActual.CincoSFechaMod Then
                                Call reglasCab.Actualizar(itemActual, itemProc.SoyProduccion, itemProc.SoyCalidad)
                            End If
                        Catch ex As Exception
                            ' The original exception is kept as InnerException, but the outer
                            ' catch records only this prefixed message text.
                            Throw New Exception(String.Format("Error actualizando Lista de Control: {0}", ex.Message), ex)
                        End Try

                        Try
                            ' The audit runs inside the same transaction as the update, so a
                            ' failed audit also rolls back the update.
                            Call auditoria.Insertar(itemProc)
                        Catch ex As Exception
                            Throw New Exception(String.Format("Error insertando auditoria: {0}", ex.Message), ex)
                        End Try
                    End If

                    ' Committing also closes the connection that BeginTransaction opened, so each
                    ' row starts with a fresh connection.
                    Da.CommitTransaction()
                Catch ex As Exception
                    ' RollbakTransaction does nothing when no transaction is open, so the row
                    ' still reaches the status step.
                    Da.RollbakTransaction()
                    huboError = True
                    msgError = ex.Message
                End Try

                ' The status is written outside the transaction, so a failed row still records its
                ' error message.
                Try
                    ' Each status call runs with no transaction open. Any failure here is
                    ' swallowed by the empty catch, so the loop always goes on to the next row.
                    If huboError Then
                        dataProc.ListasControlProductosProceso_U_ConError(itemProc.IdProducto, itemProc.IdListaControl, itemProc.OrdenItem, msgError)
                    Else
                        dataProc.ListasControlProductosProceso_U_Procesado(itemProc.IdProducto, itemProc.IdListaControl, itemProc.OrdenItem)
                    End If
                Catch ex As Exception

                End Try
            Next
        End Sub

#End Region

#Region "Funciones Privadas"

        ''' <summary>
        ''' CargaLista makes one entity per result row, in the order the query returns them, and
        ''' that order is the order Procesar applies them.
        ''' </summary>
        Private Function GetTodos(procesado As Boolean?) As List(Of ListaControlProductoProceso)
            Return CargaLista(Of ListaControlProductoProceso)(New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosProceso(Da).ListasControlProductosProceso_GA(procesado), AddressOf CargarUno, Function() New ListaControlProductoProceso())
        End Function

        ''' <summary>
        ''' Field(Of Int32), Field(Of DateTime) and Field(Of Boolean) throw on a NULL value, and a
        ''' missing column name throws too. Text columns simply give Nothing.
        ''' </summary>
        Private Sub CargarUno(o As ListaControlProductoProceso, dr As DataRow)
            o.IdProducto = dr.Field(Of String)(ListaControlProductoProceso.Columnas.IdProducto.ToString)
            o.IdListaControl = dr.Field(Of Int32)(ListaControlProductoProceso.Columnas.IdListaControl.ToString)
            o.OrdenItem = dr.Field(Of Int32)(ListaControlProductoProceso.Columnas.OrdenItem.ToString)
            o.CincoS = dr.Field(Of String)(ListaControlProductoProceso.Columnas.CincoS.ToString)
            o.CincoSComment = dr.Field(Of String)(ListaControlProductoProceso.Columnas.CincoSComment.ToString)
            o.CincoSUsr = dr.Field(Of String)(ListaControlProductoProceso.Columnas.CincoSUsr.ToString)
            o.CincoSFecha = dr.Field(Of DateTime)(ListaControlProductoProceso.Columnas.CincoSFecha.ToString)
            o.SoyCalidad = dr.Field(Of Boolean)(ListaControlProductoProceso.Columnas.SoyCalidad.ToString)
            o.SoyProduccion = dr.Field(Of Boolean)(ListaControlProductoProceso.Columnas.SoyProduccion.ToString)
        End Sub

#End Region

    End Class
End Namespace

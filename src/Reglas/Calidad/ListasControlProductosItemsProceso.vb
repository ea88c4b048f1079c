' Moves submitted control-list answers through a staging table into the item records. _Inserta
' writes one staged row per item with the submitting user's role flags and an unprocessed mark.
' Procesar later reads the unprocessed rows, compares each with the current item from
' ListasControlProductosItems, and updates the item and writes an audit entry when something
' changed. It then marks the staged row as processed or records the error text. Each staged row
' gets its own transaction, so one failing row does not undo the others.
Imports RalraVan.Calidad.Reglas.Extensions
Imports RalraVan.Calidad.Entidades
Imports RalraVan.Calidad.Entidades.Calidad
Imports RalraVan.Calidad.Entidades.Seguridad
Imports RalraVan.Calidad.Entidades.Extensions
Imports Eniac.Datos
Imports RalraVan.Calidad.SqlServer

Namespace Reglas.Calidad
    Public Class ListasControlProductosItemsProceso
        Inherits Base

#Region "Constructor"

        Public Sub New()
            Me.New(New DataAccess)
        End Sub

        Public Sub New(accesoDatos As DataAccess)
            MyBase.New(accesoDatos)
        End Sub

#End Region

#Region "Funciones Friend"

        ''' <summary>
        ''' Stages one item under the given user; the date is the item's own FechaMod, and the row
        ''' starts unprocessed with an empty message. The data layer's integer result is returned,
        ''' and Insertar treats a value greater than zero as success.
        ''' </summary>
        Friend Function _Inserta(item As Entidades.Calidad.ListaControlProductoItem, usuario As Usuario) As Int32
            Dim dataProc As New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosItemsProceso(da)
            Return dataProc.ListasControlProductosItemsProceso_I(item.IdProducto, item.IdListaControl, item.Item, item.IdListaControlItem, item.Ok, item.NoOk, item.Obs, item.Mat, item.NA, item.Observ, item.Orden, usuario.IdUsuario, item.FechaMod, usuario.UsuarioEsCalidad, usuario.UsuarioEsProduccion, False, String.Empty)
        End Function

#End Region

#Region "Función Pública"

        ''' <summary>
        ''' The item rules, the audit and the staging data layer all reuse da, so all their work for
        ''' one row falls inside the transaction begun on it.
        ''' </summary>
        Public Sub Procesar(token As Token)
            Dim reglasCab As New ListasControlProductosItems(da)
            Dim auditoria As New Calidad.Auditoria(da)
            Dim dataProc As New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosItemsProceso(da)

            Dim huboError As Boolean
            Dim msgError As String
            Dim itemActual As ListaControlProductoItem
            Dim cambio As Boolean
            Dim fechaModActual As String

            'Leer la tabla de sincronización y verificar si hay nuevos items de listas de control
            For Each itemProc In GetTodos(False)
                ' Reset for each row so that an error from the previous row is not reported for
                ' this one.
                huboError = False
                msgError = ""
                Try
                    da.BeginTransaction()

                    'Verificar si se actualizaron los campos de la respuesta y comentarios
                    itemActual = reglasCab.GetUno(itemProc.IdProducto, itemProc.IdListaControl, itemProc.Item, token)
                    ' GetUno throws when the item no longer exists, which rolls back and marks the
                    ' staged row with that message. A change in any of the five flags or in the
                    ' comment text counts as a change; a different user or date alone does not.
                    cambio = (itemActual.Ok <> itemProc.Ok) Or (itemActual.NoOk <> itemProc.NoOk) Or (itemActual.Obs <> itemProc.Obs) Or (itemActual.Mat <> itemProc.Mat) Or (itemActual.NA <> itemProc.NA) Or (itemActual.Observ <> itemProc.Observ)

                    If cambio Then
                        ' The stored date is kept before it is overwritten so that the staged date
                        ' can be compared against it.
                        fechaModActual = itemActual.FechaMod
                        itemActual.Ok = itemProc.Ok
                        itemActual.NoOk = itemProc.NoOk
                        itemActual.Obs = itemProc.Obs
                        itemActual.Mat = itemProc.Mat
                        itemActual.NA = itemProc.NA
                        itemActual.Observ = itemProc.Observ
                        itemActual.FechaMod = itemProc.FechaMod
                        itemActual.Usuario = itemProc.Usuario

                        'Verificar que no haya cambiado en BD el registro entre la verificacion y el update
                        Try
                            ' The dates are compared as text in the custom format, so the order
                            ' follows that text. An item never modified has an empty FechaMod,
                            ' which is not greater than any staged date, so its update goes ahead.
                            ' The audit entry below is written whether or not this update ran.
                            If fechaModActual <= itemProc.FechaMod Then
                                Call reglasCab.Actualizar(itemActual, itemProc.SoyProduccion, itemProc.SoyCalidad)
                            End If
                        Catch ex As Exception
                            Throw New Exception(String.Format("Error actualizando Item de Lista de Control: {0}", ex.Message), ex)
                        End Try

                        Try
                            Call auditoria.Insertar(itemProc)
                        Catch ex As Exception
                            Throw New Exception(String.Format("Error insertando auditoria: {0}", ex.Message), ex)
                        End Try
                    End If

                    da.CommitTransaction()
                Catch ex As Exception
                    ' A failure in reading, updating or auditing undoes only this row's work, and
                    ' the loop continues with the next staged row.
                    da.RollbakTransaction()
                    huboError = True
                    msgError = ex.Message
                End Try

                'Actualizar la tabla de sincronizacion
                Try
                    ' Marking happens outside the row transaction, so it is recorded even after a
                    ' rollback; OrdenItem is passed with the three item keys to select the staged
                    ' row. Errors from these calls are swallowed, and the loop goes on.
                    If huboError Then
                        dataProc.ListasControlProductosItemsProceso_U_ConError(itemProc.IdProducto, itemProc.IdListaControl, itemProc.Item, itemProc.OrdenItem, msgError)
                    Else
                        dataProc.ListasControlProductosItemsProceso_U_Procesado(itemProc.IdProducto, itemProc.IdListaControl, itemProc.Item, itemProc.OrdenItem)
                    End If
                Catch ex As Exception

                End Try
            Next
        End Sub

#End Region

#Region "Funciones Privadas"

        ''' <summary>
        ''' procesado is nullable and passed as is to the data layer; Procesar asks only for False.
        ''' </summary>
        Private Function GetTodos(procesado As Boolean?) As List(Of ListaControlProductoItemProceso)
            Return CargaLista(Of ListaControlProductoItemProceso)(New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosItemsProceso(da).ListasControlProductosItemsProceso_GA(procesado), AddressOf CargarUno, Function() New ListaControlProductoItemProceso())
        End Function

        ''' <summary>
        ''' Both dates are nullable and turned into text with ToStringFormatoPropio, the same form
        ''' that Procesar compares against the item's FechaMod.
        ''' </summary>
        Private Sub CargarUno(o As Entidades.Calidad.ListaControlProductoItemProceso, dr As DataRow)
            o.IdProducto = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.idProducto.ToString)
            o.IdListaControl = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.idListaControl.ToString)
            o.Item = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.item.ToString)
            o.OrdenItem = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.ordenItem.ToString)
            o.IdListaControlItem = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.idListaControlItem.ToString)
            o.Orden = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.orden.ToString)
            o.Ok = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.ok.ToString)
            o.NoOk = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.noOk.ToString)
            o.Obs = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.obs.ToString)
            o.Mat = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.mat.ToString)
            o.NA = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.NA.ToString)
            o.Observ = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.observ.ToString)
            o.Usuario = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.usuario.ToString)
            o.FechaMod = dr.Field(Of DateTime?)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.fechaMod.ToString).ToStringFormatoPropio
            o.SoyCalidad = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.soyCalidad.ToString)
            o.SoyProduccion = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.soyProduccion.ToString)
            o.RespuestaOtraArea = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.respuestaOtraArea.ToString)
            o.ObservOtraArea = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.observOtraArea.ToString)
            o.UsuarioOtraArea = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.usuarioOtraArea.ToString)
            o.FechaModOtraArea = dr.Field(Of DateTime?)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.fechaModOtraArea.ToString).ToStringFormatoPropio
            o.Procesado = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.procesado.ToString)
            o.MensajeProcesado = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItemProceso.Columnas.mensajeProcesado.ToString)
        End Sub

#End Region

    End Class
End Namespace

' Business rules for the items of a product's control list, where each item holds two parallel
' answers, one from production and one from quality. Insertar stages the submitted items through
' ListasControlProductosItemsProceso and then has it apply them to the item records. GetUno and
' GetTodos read rows shaped for the requesting user and map them with CargarUno, which puts that
' user's area in the main fields and summarizes the other area as text. RespuestaToString and
' StringToRespuesta convert between the five answer flags and their labels, using the same
' constants.
Imports RalraVan.Calidad.Entidades
Imports RalraVan.Calidad.Entidades.Calidad
Imports RalraVan.Calidad.Entidades.Extensions
Imports RalraVan.Calidad.Entidades.Seguridad
Imports RalraVan.Calidad.Reglas.Seguridad
Imports RalraVan.Calidad.SqlServer.Calidad
Imports RalraVan.Calidad.Reglas.Extensions
Imports Eniac.Datos

Namespace Reglas.Calidad
    Public Class ListasControlProductosItems
        Inherits Base

#Region "Constructores"

        Public Sub New()
            Me.New(New DataAccess)
        End Sub

        Public Sub New(accesoDatos As DataAccess)
            MyBase.New(accesoDatos)
        End Sub

#End Region

#Region "Funciones Públicas"

        ''' <summary>
        ''' Stages every item under the token's user, then applies the staged rows; it returns the
        ''' same list it received, with no values read back from the database.
        ''' </summary>
        Public Function Insertar(items As List(Of ListaControlProductoItem), token As Token) As List(Of ListaControlProductoItem)
            ' The process rules share this instance's data access, so the staging inserts run
            ' inside the transaction opened below.
            Dim reglas As New ListasControlProductosItemsProceso(da)
            Dim usuario = (New Usuarios).GetUno(token.Username)

            ' All calls _Inserta in list order and stops at the first item whose insert returns
            ' zero or less, leaving the later items unstaged, and its Boolean result is not
            ' checked; processing then runs only with a connection, because Procesar begins and
            ' commits its own transaction for each staged row.
            EjecutaConTransaccion(
                Sub()
                    'Insertar en tabla ListasControlProductosItemsProceso
                    items.All(Function(item) reglas._Inserta(item, usuario) > 0)
                End Sub
            )

            'Llamar a la lógica de procesamiento de ListasControlProductosItems
            EjecutaConConexion(Sub() reglas.Procesar(token))

            Return items
        End Function

        ''' <summary>
        ''' Writes one item's answer, comment, user and date to the area selected by the two flags;
        ''' FechaMod arrives as text in the custom format and is parsed back with
        ''' ToDateTimeFormatoPropio, and the data layer's integer result is returned unchanged.
        ''' </summary>
        Public Function Actualizar(en As ListaControlProductoItem, soyProduccion As Boolean, soyCalidad As Boolean) As Integer
            Return (New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosItems(da).ListasControlProductosItems_U(
                en.IdProducto, en.IdListaControl, en.Item,
                en.Ok, en.NoOk, en.Obs, en.Mat, en.NA, en.Observ,
              en.Usuario, en.FechaMod.ToDateTimeFormatoPropio, soyProduccion, soyCalidad))

        End Function

        ''' <summary>
        ''' Reads one item by product, control list and item number for the token's user, so
        ''' CargarUno maps it from that user's area; a missing row raises an exception whose message
        ''' names the three keys.
        ''' </summary>
        Public Function GetUno(idProducto As String, idListaControl As Integer, item As Integer, token As Token) As ListaControlProductoItem

            Return CargaEntidad(Of ListaControlProductoItem)(New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosItems(da).ListasControlProductosItems_G1(idProducto, idListaControl, item, token.Username), AddressOf CargarUno, Function() New ListaControlProductoItem(), AccionesSiNoExisteRegistro.Excepcion, Function() String.Format("No se pudo encontrar el Item {0} de la lista de control {1} para el producto {2}", item, idListaControl, idProducto))

        End Function

        ''' <summary>
        ''' Returns one page of a product's items for the token's user; page and pageSize pass
        ''' straight to the data layer, and each row is mapped with CargarUno.
        ''' </summary>
        Public Function GetTodos(idProducto As String, token As Token, page As Int32, pageSize As Int32) As List(Of ListaControlProductoItem)
            GetTodos = CargaLista(Of Entidades.Calidad.ListaControlProductoItem)(New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductosItems(da).ListasControlProductosItems_GA(idProducto, token.Username, page, pageSize), AddressOf CargarUno, Function() New ListaControlProductoItem())
        End Function

#End Region

#Region "Funciones Privadas"

        ''' <summary>
        ''' Both areas' columns are read first so either branch can assign them without reading the
        ''' row again; the two date columns are nullable and become an empty string when null, while
        ''' the answer flags are read as non-nullable Booleans.
        ''' </summary>
        Private Sub CargarUno(o As ListaControlProductoItem, dr As DataRow)
            o.IdProducto = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItem.Columnas.idProducto.ToString)
            o.IdListaControl = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItem.Columnas.idListaControl.ToString)
            o.Item = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItem.Columnas.item.ToString)
            o.IdListaControlItem = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItem.Columnas.idListaControlItem.ToString)
            o.NombreListaControlItem = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItem.Columnas.nombreListaControlItem.ToString)
            o.Orden = dr.Field(Of Int32)(Entidades.Calidad.ListaControlProductoItem.Columnas.Orden.ToString)
            'Produccion
            Dim ok_p = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.Ok.ToString)
            Dim noOk_p = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.NoOk.ToString)
            Dim obs_p = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.Obs.ToString)
            Dim mat_p = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.Mat.ToString)
            Dim na_p = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.NA.ToString)
            Dim observ_p = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItem.Columnas.Observ.ToString)
            Dim usuario_p = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItem.Columnas.Usuario.ToString)
            Dim fechaMod_p = dr.Field(Of Nullable(Of DateTime))(Entidades.Calidad.ListaControlProductoItem.Columnas.FechaMod.ToString)
            'Calidad
            Dim ok_c = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.OkCalidad.ToString)
            Dim noOk_c = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.NoOkCalidad.ToString)
            Dim obs_c = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.ObsCalidad.ToString)
            Dim mat_c = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.MatCalidad.ToString)
            Dim na_c = dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.NACalidad.ToString)
            Dim observ_c = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItem.Columnas.ObservCalidad.ToString)
            Dim usuario_c = dr.Field(Of String)(Entidades.Calidad.ListaControlProductoItem.Columnas.UsuarioCalidad.ToString)
            Dim fechaMod_c = dr.Field(Of Nullable(Of DateTime))(Entidades.Calidad.ListaControlProductoItem.Columnas.FechaModCalidad.ToString)
            ' The UsuarioEsProduccion column decides which area's columns fill the caller's own fields.
            ' The other area is shown as a single label. Any value other than True gives the
            ' quality side as the caller's own.
            If dr.Field(Of Boolean)(Entidades.Calidad.ListaControlProductoItem.Columnas.UsuarioEsProduccion.ToString) Then
                o.Ok = ok_p
                o.NoOk = noOk_p
                o.Obs = obs_p
                o.Mat = mat_p
                o.NA = na_p
                o.Observ = observ_p
                o.Usuario = usuario_p
                o.FechaMod = If(fechaMod_p.HasValue, fechaMod_p.Value.ToStringFormatoPropio, String.Empty)
                o.ObservOtraArea = observ_c
                ' Example: for a production user whose quality row has only NoOkCalidad set,
                ' RespuestaOtraArea becomes "No OK" and EtiquetaOtraArea becomes "Calidad".
                o.RespuestaOtraArea = RespuestaToString(ok_c, noOk_c, obs_c, mat_c, na_c)
                o.UsuarioOtraArea = usuario_c
                o.FechaModOtraArea = If(fechaMod_c.HasValue, fechaMod_c.Value.ToStringFormatoPropio, String.Empty)
                o.EtiquetaOtraArea = "Calidad"
            Else
                o.Ok = ok_c
                o.NoOk = noOk_c
                o.Obs = obs_c
                o.Mat = mat_c
                o.NA = na_c
                o.Observ = observ_c
                o.Usuario = usuario_c
                o.FechaMod = If(fechaMod_c.HasValue, fechaMod_c.Value.ToStringFormatoPropio, String.Empty)
                o.ObservOtraArea = observ_p
                o.RespuestaOtraArea = RespuestaToString(ok_p, noOk_p, obs_p, mat_p, na_p)
                o.UsuarioOtraArea = usuario_p
                o.FechaModOtraArea = If(fechaMod_p.HasValue, fechaMod_p.Value.ToStringFormatoPropio, String.Empty)
                o.EtiquetaOtraArea = "Producción"
            End If
        End Sub

        ''' <summary>
        ''' The checks run in the order Ok, NoOk, Obs, Mat, NA, so when several flags are set the
        ''' first one wins; for example, Obs and NA both True give "Observado", and no flag set
        ''' gives "Pendiente".
        ''' </summary>
        Private Function RespuestaToString(Ok As Boolean, NoOk As Boolean, Obs As Boolean, Mat As Boolean, NA As Boolean) As String
            If Ok Then
                Return RespuestaOk
            ElseIf NoOk Then
                Return RespuestaNoOk
            ElseIf Obs Then
                Return RespuestaObs
            ElseIf Mat Then
                Return RespuestaMat
            ElseIf NA Then
                Return RespuestaNA
            End If
            Return RespuestaPendiente
        End Function

        ''' <summary>
        ''' RespuestaToString and StringToRespuesta share these labels, so changing one label
        ''' changes both directions of the conversion.
        ''' </summary>
        Private Const RespuestaOk As String = "OK"
        Private Const RespuestaNoOk As String = "No OK"
        Private Const RespuestaObs As String = "Observado"
        Private Const RespuestaMat As String = "Materiales"
        Private Const RespuestaNA As String = "No Aplica"
        Private Const RespuestaPendiente As String = "Pendiente"

        ''' <summary>
        ''' Inverse of RespuestaToString: it clears all five flags, then sets at most one whose
        ''' label matches exactly. "Pendiente", an empty string or any unknown text leave all five
        ''' False, and converting those flags back yields "Pendiente" again.
        ''' </summary>
        Friend Shared Sub StringToRespuesta(respuesta As String, ByRef Ok As Boolean, ByRef NoOk As Boolean, ByRef Obs As Boolean, ByRef Mat As Boolean, ByRef NA As Boolean)
            Ok = False
            NoOk = False
            Obs = False
            Mat = False
            NA = False
            If respuesta = RespuestaOk Then
                Ok = True
            ElseIf respuesta = RespuestaNoOk Then
                NoOk = True
            ElseIf respuesta = RespuestaObs Then
                Obs = True
            ElseIf respuesta = RespuestaMat Then
                Mat = True
            ElseIf respuesta = RespuestaNA Then
                NA = True
            End If
        End Sub
#End Region

    End Class
End Namespace

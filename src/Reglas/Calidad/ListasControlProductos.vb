' Business rules for the checklists assigned to a product: bulk insert, update of status and 5S
' data, and reads shaped for the calling user. Reads call the SQL-layer ListasControlProductos
' with the token's username and map each row through CargarUno. CargarUno narrows permissions and
' swaps the production and quality 5S columns, so CincoS always holds the caller's own area and
' the "OtraArea" fields hold the other area. Inserts run in a transaction and are followed by a
' separate processing step on a plain connection.
Imports Eniac.Datos

Imports RalraVan.Calidad.Entidades
Imports RalraVan.Calidad.Entidades.Calidad
Imports RalraVan.Calidad.Entidades.Extensions.DateTimeExtensions
Imports RalraVan.Calidad.Entidades.Seguridad
Imports RalraVan.Calidad.SqlServer.Calidad

Namespace Reglas.Calidad
Public Class ListasControlProductos
    Inherits Base

#Region "Constructores"

    Public Sub New()
        MyClass.New(New DataAccess())
    End Sub

    Public Sub New(ByVal accesoDatos As DataAccess)
        MyBase.New(accesoDatos)
    End Sub


#End Region

#Region "INSERTAR"

    ''' <summary>
    ''' The user is loaded once from the token and shared by every insert. The same list is returned
    ''' without changes.
    ''' </summary>
    Public Function Insertar(ByVal items As List(Of ListaControlProducto), ByVal token As Token) As List(Of ListaControlProducto)
        Dim usuario = New Reglas.Seguridad.Usuarios().GetUno(token.Username)
        Dim proceso As ListasControlProductosProceso = New ListasControlProductosProceso(Da)

        ' All stops at the first item whose _Inserta returns 0 or less, so items after it are not
        ' inserted. The Boolean that All returns is discarded.
        EjecutaConTransaccion(Sub() items.All(Function(item) proceso._Inserta(item, usuario) > 0))
        ' Procesar runs only after the transactional inserts have finished, inside its own
        ' connection scope.
        EjecutaConConexion(Sub() proceso.Procesar(token))

        Return items
    End Function

#End Region

#Region "U"

    ''' <summary>
    ''' CincoSFechaMod is held as a formatted string on the entity and is turned back into a
    ''' DateTime before the update. The two area flags go to the data layer with the other values.
    ''' </summary>
    Public Function Actualizar(ByVal en As ListaControlProducto, ByVal soyProduccion As Boolean, ByVal soyCalidad As Boolean) As Integer
        Dim operacion As New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductos(Me.Da)
        Return operacion.ListasControlProductos_U(en.IdProducto, en.IdListaControl, en.IdEstadoCalidad, en.CincoS, en.CincoSComentarios, en.CincoSUsuario, en.CincoSFechaMod.ToDateTimeFormatoPropio, soyProduccion, soyCalidad)
    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' If no row comes back, AccionesSiNoExisteRegistro.Excepcion makes CargaEntidad fail, using
    ''' the message built from the checklist and product ids.
    ''' </summary>
    Public Function GetUno(ByVal idProducto As String, ByVal idListaControl As Integer, ByVal token As Token) As ListaControlProducto
        Return CargaEntidad(Of ListaControlProducto)(New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductos(Da).ListasControlProductos_G1(idProducto, idListaControl, token.Username),
                       Sub(o, dr) CargarUno(o, dr, token),
                       Function() New ListaControlProducto(),
                       AccionesSiNoExisteRegistro.Excepcion,
                       Function() String.Format("No se pudo encontrar la lista de control {0} para el producto {1}", idListaControl, idProducto))
    End Function

    ''' <summary>
    ''' Paging is passed straight to the data-layer query, which also filters by the token's
    ''' username.
    ''' </summary>
    Public Function GetTodos(ByVal idProducto As String, ByVal token As Token, ByVal page As Integer, ByVal pageSize As Integer) As List(Of ListaControlProducto)
        Dim operacion As New RalraVan.Calidad.SqlServer.Calidad.ListasControlProductos(Me.Da)
        Return CargaLista(Of ListaControlProducto)(operacion.ListasControlProductos_GA(idProducto, token.Username, page, pageSize),
                       Sub(o, dr) CargarUno(o, dr, token),
                       Function() New ListaControlProducto())
    End Function

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Maps one row to the entity. Field(Of Integer) and Field(Of Boolean) throw on DBNull, so
    ''' those columns must always hold a value. Color is read as Integer? and may be Nothing.
    ''' </summary>
    Private Sub CargarUno(ByVal o As ListaControlProducto, ByVal dr As DataRow, ByVal token As Token)
        o.IdProducto = dr.Field(Of String)(ListaControlProducto.Columnas.IdProducto.ToString)
        o.IdListaControl = dr.Field(Of Integer)(ListaControlProducto.Columnas.IdListaControl.ToString)
        o.NombreListaControl = dr.Field(Of String)(ListaControlProducto.Columnas.NombreListaControl.ToString)
        o.Orden = dr.Field(Of Integer)(ListaControlProducto.Columnas.Orden.ToString)
        o.SoyCalidad = dr.Field(Of Boolean)(ListaControlProducto.Columnas.SoyCalidad.ToString)
        o.SoyProduccion = dr.Field(Of Boolean)(ListaControlProducto.Columnas.SoyProduccion.ToString)
        o.TienePermisos = dr.Field(Of Boolean)(ListaControlProducto.Columnas.TienePermisos.ToString)

        ' The general permission is ANDed with the permission of the caller's area. For example,
        ' TienePermisos True, SoyProduccion True and TienePermisosProduccion False gives False.
        ' Production wins when both area flags are set. When neither flag is set, the general
        ' value stays.
        If o.TienePermisos Then
            If o.SoyProduccion Then
                o.TienePermisos = dr.Field(Of Boolean)(ListaControlProducto.Columnas.TienePermisosProduccion.ToString)
            ElseIf o.SoyCalidad Then
                o.TienePermisos = dr.Field(Of Boolean)(ListaControlProducto.Columnas.TienePermisosCalidad.ToString)
            End If
        End If

        o.IdEstadoCalidad = dr.Field(Of Integer)(ListaControlProducto.Columnas.IdEstadoCalidad.ToString)
        o.NombreEstadoCalidad = dr.Field(Of String)(ListaControlProducto.Columnas.NombreEstadoCalidad.ToString)
        o.Finalizado = dr.Field(Of Boolean)(ListaControlProducto.Columnas.Finalizado.ToString)
        o.Color = dr.Field(Of Integer?)(ListaControlProducto.Columnas.Color.ToString)

        ' The 5S columns are crossed by area: a production user gets the production columns as
        ' CincoS and the quality columns as OtraArea, and a quality user gets the reverse.
        ' Nullable dates become strings through ToStringFormatoPropio.
        If o.SoyProduccion Then
            o.CincoS = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSProduccion.ToString)
            o.CincoSComentarios = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSComentariosProduccion.ToString)
            o.CincoSUsuario = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSUsuarioProduccion.ToString)
            o.CincoSFechaMod = dr.Field(Of Date?)(ListaControlProducto.Columnas.CincoSFechaModProduccion.ToString).ToStringFormatoPropio()

            o.CincoSOtraArea = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSCalidad.ToString)
            o.CincoSComentariosOtraArea = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSComentariosCalidad.ToString)
            o.CincoSUsuarioOtraArea = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSUsuarioCalidad.ToString)
            o.CincoSFechaModOtraArea = dr.Field(Of Date?)(ListaControlProducto.Columnas.CincoSFechaModCalidad.ToString).ToStringFormatoPropio()
            ' EtiquetaOtraArea names the area whose data sits in the OtraArea fields, the opposite
            ' of the caller's own area.
            o.EtiquetaOtraArea = "Calidad"

        Else
            ' This branch also covers a row with SoyProduccion False and SoyCalidad False, which
            ' is then shown from the quality side.
            o.CincoS = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSCalidad.ToString)
            o.CincoSComentarios = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSComentariosCalidad.ToString)
            o.CincoSUsuario = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSUsuarioCalidad.ToString)
            o.CincoSFechaMod = dr.Field(Of Date?)(ListaControlProducto.Columnas.CincoSFechaModCalidad.ToString).ToStringFormatoPropio()

            o.CincoSOtraArea = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSProduccion.ToString)
            o.CincoSComentariosOtraArea = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSComentariosProduccion.ToString)
            o.CincoSUsuarioOtraArea = dr.Field(Of String)(ListaControlProducto.Columnas.CincoSUsuarioProduccion.ToString)
            o.CincoSFechaModOtraArea = dr.Field(Of Date?)(ListaControlProducto.Columnas.CincoSFechaModProduccion.ToString).ToStringFormatoPropio()
            o.EtiquetaOtraArea = "Producción"
        End If
    End Sub

#End Region

End Class

End Namespace

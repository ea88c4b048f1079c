Namespace Entidades.Calidad
    ''' <summary>
    ''' An item of a product's checklist, with the caller's answer and the other area's.
    ''' </summary>
    Public Class ListaControlProductoItem

        ''' <summary>
        ''' The column names follow the same rule as the other entities: Columnas.ToString must
        ''' equal the query's alias.
        ''' </summary>
        Public Enum Columnas
            IdProducto
            IdListaControl
            Item
            IdListaControlItem
            NombreListaControlItem
            Orden
            Ok
            NoOk
            Obs
            Mat
            NA
            Observ
            Usuario
            FechaMod
            OkCalidad
            NoOkCalidad
            ObsCalidad
            MatCalidad
            NACalidad
            ObservCalidad
            UsuarioCalidad
            FechaModCalidad
            UsuarioEsProduccion
        End Enum

        Public Property IdProducto As String
        Public Property IdListaControl As Integer
        Public Property Item As Integer
        Public Property IdListaControlItem As Integer
        Public Property NombreListaControlItem As String
        Public Property Orden As Integer
        ''' <summary>
        ''' Ok, NoOk, Obs, Mat and NA are five independent Booleans. This class does nothing to keep
        ''' them exclusive of one another.
        ''' </summary>
        Public Property Ok As Boolean
        Public Property NoOk As Boolean
        Public Property Obs As Boolean
        Public Property Mat As Boolean
        Public Property NA As Boolean
        Public Property Observ As String
        Public Property Usuario As String
        Public Property FechaMod As String
        ''' <summary>
        ''' The other area's answer is held as one text, not as the five Booleans that the caller's
        ''' own answer uses.
        ''' </summary>
        Public Property RespuestaOtraArea As String
        Public Property ObservOtraArea As String
        Public Property UsuarioOtraArea As String
        Public Property FechaModOtraArea As String
        Public Property EtiquetaOtraArea As String

    End Class
End Namespace

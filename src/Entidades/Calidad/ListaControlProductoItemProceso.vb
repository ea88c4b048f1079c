Namespace Entidades.Calidad
    ''' <summary>
    ''' A queued answer to a checklist item, waiting to be applied.
    ''' </summary>
    Public Class ListaControlProductoItemProceso

        ''' <summary>
        ''' Unlike the 5S queue row, this entity has both Procesado and MensajeProcesado as
        ''' properties as well as column names.
        ''' </summary>
        Public Enum Columnas
            IdProducto
            IdListaControl
            Item
            ''' <summary>
            ''' In the 5S queue, the status update keys a row by IdProducto, IdListaControl and
            ''' OrdenItem. Item is a separate field here, so OrdenItem is not the checklist item
            ''' number.
            ''' </summary>
            OrdenItem
            IdListaControlItem
            Orden
            Ok
            NoOk
            Obs
            Mat
            NA
            Observ
            Usuario
            FechaMod
            SoyCalidad
            SoyProduccion
            RespuestaOtraArea
            ObservOtraArea
            UsuarioOtraArea
            FechaModOtraArea
            Procesado
            MensajeProcesado
        End Enum

        Public Property IdProducto As String
        Public Property IdListaControl As Integer
        Public Property Item As Integer
        Public Property OrdenItem As Integer
        Public Property IdListaControlItem As Integer
        Public Property Orden As Integer
        Public Property Ok As Boolean
        Public Property NoOk As Boolean
        Public Property Obs As Boolean
        Public Property Mat As Boolean
        Public Property NA As Boolean
        Public Property Observ As String
        Public Property Usuario As String
        Public Property FechaMod As String
        ''' <summary>
        ''' The area flags are stored with the queued row, just as _Inserta does for the 5S queue.
        ''' </summary>
        Public Property SoyCalidad As Boolean
        Public Property SoyProduccion As Boolean
        Public Property RespuestaOtraArea As String
        Public Property ObservOtraArea As String
        Public Property UsuarioOtraArea As String
        Public Property FechaModOtraArea As String
        Public Property Procesado As Boolean
        Public Property MensajeProcesado As String

    End Class
End Namespace

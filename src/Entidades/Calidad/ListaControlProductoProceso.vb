Namespace Entidades.Calidad
    ''' <summary>
    ''' A queued 5S score of a product's checklist, waiting to be applied.
    ''' </summary>
    Public Class ListaControlProductoProceso

        ''' <summary>
        ''' Procesado and MensajeProcesado are column names but not properties. CargarUno never
        ''' reads them, and Procesar writes the status back by key.
        ''' </summary>
        Public Enum Columnas
            IdProducto
            IdListaControl
            OrdenItem
            CincoS
            CincoSComment
            CincoSUsr
            CincoSFecha
            SoyCalidad
            SoyProduccion
            Procesado
            MensajeProcesado
        End Enum

        Public Property IdProducto As String
        Public Property IdListaControl As Integer
        Public Property OrdenItem As Integer
        Public Property CincoS As String
        Public Property CincoSComment As String
        Public Property CincoSUsr As String
        ''' <summary>
        ''' CincoSFecha is a Date, unlike the text dates on the checklist. Procesar turns it into
        ''' formato propio text before comparing.
        ''' </summary>
        Public Property CincoSFecha As Date
        Public Property SoyCalidad As Boolean
        ''' <summary>
        ''' _Inserta stores the queuing user's area flags, and Procesar passes them to Actualizar.
        ''' Applying a row therefore does not look the user up again.
        ''' </summary>
        Public Property SoyProduccion As Boolean

    End Class
End Namespace

Namespace Entidades.Calidad
    ''' <summary>
    ''' A product's checklist, with the caller's 5S score and the other area's.
    ''' </summary>
    Public Class ListaControlProducto

        ''' <summary>
        ''' In the shown loaders, a Columnas member's ToString is used as the DataRow column name. A
        ''' member's spelling must therefore match the query's column alias, and renaming one
        ''' changes the column it reads.
        ''' </summary>
        Public Enum Columnas
            IdProducto
            IdListaControl
            NombreListaControl
            Orden
            SoyCalidad
            SoyProduccion
            TienePermisos
            TienePermisosProduccion
            TienePermisosCalidad
            IdEstadoCalidad
            NombreEstadoCalidad
            Finalizado
            Color
            CincoS
            CincoSComment
            CincoSUsr
            CincoSFecha
            CincoSC
            CincoSCommentC
            CincoSUsrC
            CincoSFechaC
            CincoSProduccion
            CincoSComentariosProduccion
            CincoSUsuarioProduccion
            CincoSFechaModProduccion
            CincoSCalidad
            CincoSComentariosCalidad
            CincoSUsuarioCalidad
            CincoSFechaModCalidad
        End Enum

        Public Property IdProducto As String
        Public Property IdListaControl As Integer
        Public Property NombreListaControl As String
        Public Property Orden As Integer
        Public Property SoyCalidad As Boolean
        Public Property SoyProduccion As Boolean
        Public Property TienePermisos As Boolean
        Public Property IdEstadoCalidad As Integer
        Public Property NombreEstadoCalidad As String
        Public Property Finalizado As Boolean
        Public Property Color As Integer?
        ''' <summary>
        ''' Procesar compares CincoS and CincoSComentarios with a queued score. A difference in
        ''' either one is what leads to an update.
        ''' </summary>
        Public Property CincoS As String
        Public Property CincoSComentarios As String
        Public Property CincoSUsuario As String
        ''' <summary>
        ''' CincoSFechaMod is text in the formato propio. Procesar compares it as text against the
        ''' queued date, and _Inserta parses it with ParseExact. It must stay in that format, or be
        ''' empty for a score that was never set. An empty text makes _Inserta throw.
        ''' </summary>
        Public Property CincoSFechaMod As String
        ''' <summary>
        ''' The OtraArea properties have no Columnas member with the same name, so they cannot be
        ''' read by name the way the caller's own CincoS values are.
        ''' </summary>
        Public Property CincoSOtraArea As String
        Public Property CincoSComentariosOtraArea As String
        Public Property CincoSUsuarioOtraArea As String
        Public Property CincoSFechaModOtraArea As String
        Public Property EtiquetaOtraArea As String

    End Class
End Namespace

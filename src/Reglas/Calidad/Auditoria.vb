' Writes audit rows for quality checklists, for a single item answer or for a product's 5S record.
' The item overload puts the caller's answer in the columns of its own area and the other area's
' answer in the opposite set, so every audit row keeps both areas side by side. Both overloads
' build the SQL-layer Auditoria on the shared Da and return its integer result.
Imports Eniac.Datos

Imports RalraVan.Calidad.Entidades
Imports RalraVan.Calidad.Entidades.Calidad
Imports RalraVan.Calidad.Entidades.Comunes
Imports RalraVan.Calidad.Entidades.Extensions.DateTimeExtensions
Imports RalraVan.Calidad.Entidades.Seguridad
Imports RalraVan.Calidad.Reglas.Seguridad
Imports RalraVan.Calidad.SqlServer.Calidad

Namespace Reglas.Calidad
Public Class Auditoria
    Inherits Base

#Region "Constructores"

    Public Sub New()
        MyClass.New(New DataAccess())
    End Sub

    Public Sub New(ByVal accesoDatos As DataAccess)
        MyBase.New(accesoDatos)
    End Sub


#End Region

    ''' <summary>
    ''' Turns one item answer into an Insert audit row. SoyProduccion picks the branch: a production
    ''' user's Ok/NoOk/Obs/Mat/NA, Observ, Usuario and FechaMod go to the first column set, and a
    ''' quality user's go to the "OtraArea" set. In either case RespuestaOtraArea fills the opposite
    ''' set.
    ''' </summary>
    Public Function Insertar(ByVal itemProc As ListaControlProductoItemProceso) As Integer
        Dim ok As Boolean
        Dim noOk As Boolean
        Dim obs As Boolean
        Dim mat As Boolean
        Dim na As Boolean
        Dim observ As String
        Dim usuario As String
        Dim fechaMod As DateTime?

        Dim okOtraArea As Boolean
        Dim noOkOtraArea As Boolean
        Dim obsOtraArea As Boolean
        Dim matOtraArea As Boolean
        Dim naOtraArea As Boolean
        Dim observOtraArea As String
        Dim usuarioOtraArea As String
        Dim fechaModOtraArea As DateTime?

        If itemProc.SoyProduccion Then
            ok = itemProc.Ok
            noOk = itemProc.NoOk
            obs = itemProc.Obs
            mat = itemProc.Mat
            na = itemProc.NA
            observ = itemProc.Observ
            usuario = itemProc.Usuario
            fechaMod = itemProc.FechaMod.ToDateTimeFormatoPropio()

            ' StringToRespuesta parses the other area's stored answer string and writes the five
            ' flags back through the arguments passed by reference.
            ListasControlProductosItems.StringToRespuesta(itemProc.RespuestaOtraArea, okOtraArea, noOkOtraArea, obsOtraArea, matOtraArea, naOtraArea)
            observOtraArea = itemProc.ObservOtraArea
            usuarioOtraArea = itemProc.UsuarioOtraArea
            fechaModOtraArea = itemProc.FechaModOtraArea.ToDateTimeFormatoPropio(fechaModOtraArea)
        Else
            okOtraArea = itemProc.Ok
            noOkOtraArea = itemProc.NoOk
            obsOtraArea = itemProc.Obs
            matOtraArea = itemProc.Mat
            naOtraArea = itemProc.NA
            observOtraArea = itemProc.Observ
            usuarioOtraArea = itemProc.Usuario
            fechaModOtraArea = itemProc.FechaMod.ToDateTimeFormatoPropio()

            ' Mirror of the production branch: the other area's answer, here production's, is
            ' parsed into the primary flags.
            ListasControlProductosItems.StringToRespuesta(itemProc.RespuestaOtraArea, ok, noOk, obs, mat, na)
            observ = itemProc.ObservOtraArea
            usuario = itemProc.UsuarioOtraArea
            fechaMod = itemProc.FechaModOtraArea.ToDateTimeFormatoPropio(fechaMod)
        End If

        Dim operacion = New RalraVan.Calidad.SqlServer.Calidad.Auditoria(Da)
        ' The audit timestamp and user are always the caller's own FechaMod and Usuario, whatever
        ' branch ran above.
        Return operacion.AuditoriaListasControlProductosItems_I(itemProc.FechaMod.ToDateTimeFormatoPropio(),
                OperacionesAuditorias.Insert,
                itemProc.Usuario,
                itemProc.IdProducto,
                itemProc.IdListaControl,
                itemProc.Item,
                itemProc.IdListaControlItem,
                itemProc.Orden,
                ok,
                noOk,
                obs,
                mat,
                na,
                observ,
                usuario,
                fechaMod,
                okOtraArea, noOkOtraArea, obsOtraArea, matOtraArea, naOtraArea,
                observOtraArea, usuarioOtraArea, fechaModOtraArea)
    End Function


    ''' <summary>
    ''' Audits the product's 5S record. CincoSUsr and CincoSFecha are passed twice, once as the
    ''' audit's user and time and once as the recorded values. SoyProduccion goes last so the row
    ''' shows which area made the change.
    ''' </summary>
    Public Function Insertar(ByVal itemProc As ListaControlProductoProceso) As Integer
        Dim operacion = New RalraVan.Calidad.SqlServer.Calidad.Auditoria(Da)
        Return operacion.AuditoriaListasControlProductos_I(
            itemProc.CincoSFecha,
            OperacionesAuditorias.Insert,
            itemProc.CincoSUsr,
            itemProc.IdProducto,
            itemProc.IdListaControl,
            itemProc.CincoS,
            itemProc.CincoSComment,
            itemProc.CincoSUsr,
            itemProc.CincoSFecha,
            itemProc.SoyProduccion
            )

    End Function


End Class
End Namespace

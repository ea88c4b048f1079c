Imports RalraVan.Calidad.Reglas.Calidad

''' <summary>
''' Exercises ListasControlProductosItems on the database BaseDatos rebuilds for each test, using
''' the single seeded item P1/10/1. The reading tests show the token's user choosing which side of
''' that row is its own answer and which side is folded into one label for the other area. The
''' recording tests follow Insertar as it queues answers, applies them to the item row, audits them
''' and marks each queue row processed. They also cover stale answers, missing items and a batch
''' that cannot be queued.
''' </summary>
Public Class ListasControlProductosItemsTests
    Inherits BaseDatos

    ''' <summary>
    ''' Targets the seeded item; Ok stays False, so Respuesta(True, ...) stores Ok 0 and NoOk 1, and
    ''' FechaMod uses the yyyy-MM-dd HH:mm:ss shape the readers return.
    ''' </summary>
    Private Shared Function Respuesta(noOk As Boolean, observ As String, fecha As String) As ListaControlProductoItem
        Return New ListaControlProductoItem With {.IdProducto = "P1", .IdListaControl = 10, .Item = 1, .IdListaControlItem = 100, .Orden = 1, .NoOk = noOk, .Observ = observ, .FechaMod = fecha}
    End Function

    ''' <summary>
    ''' Callers join several columns with '|' so one scalar checks them all.
    ''' </summary>
    Private Function Item(columnas As String) As String
        Return Valor($"SELECT {columnas} FROM CalidadListasControlProductosItems WHERE IdProducto = 'P1' AND Item = 1")
    End Function

#Region "Reading"

    <Fact>
    Public Sub ProductionSeesItsOwnAnswerAndQualitysAsOneLabel()
        ' Page 1 with page size 0 returns every row.
        Dim items = New ListasControlProductosItems().GetTodos("P1", Token("prod"), 1, 0)

        Dim item = Assert.Single(items)
        ' The date seeded as 2026-12-01T08:00:00 comes back with a space instead of the T.
        Assert.Equal({"Piso limpio", "Limpio", "prod", "2026-12-01 08:00:00"}, {item.NombreListaControlItem, item.Observ, item.Usuario, item.FechaMod})
        Assert.Equal({True, False, False, False, False}, {item.Ok, item.NoOk, item.Obs, item.Mat, item.NA})
        ' Quality's seeded Mat flag becomes the label Materiales.
        Assert.Equal({"Materiales", "Falta material", "cal", "2026-12-02 09:00:00", "Calidad"}, {item.RespuestaOtraArea, item.ObservOtraArea, item.UsuarioOtraArea, item.FechaModOtraArea, item.EtiquetaOtraArea})
        Assert.Equal({1, 100}, {item.Orden, item.IdListaControlItem})
    End Sub

    <Fact>
    Public Sub QualitySeesItsOwnAnswerAndProductionsAsOneLabel()
        ' For the quality user the sides swap: its own flags are the quality columns, and
        ' production's Ok becomes the label OK.
        Dim item = New ListasControlProductosItems().GetUno("P1", 10, 1, Token("cal"))

        Assert.Equal({False, False, False, True, False}, {item.Ok, item.NoOk, item.Obs, item.Mat, item.NA})
        Assert.Equal({"Falta material", "cal"}, {item.Observ, item.Usuario})
        Assert.Equal({"OK", "Limpio", "prod", "Producción"}, {item.RespuestaOtraArea, item.ObservOtraArea, item.UsuarioOtraArea, item.EtiquetaOtraArea})
    End Sub

    <Fact>
    Public Sub TheOtherAreasLabelFollowsTheFlagsInPriorityOrder()
        Dim reglas As New ListasControlProductosItems()
        ' Each call changes the one row's production flags and reads the label as quality; the
        ' updates accumulate, so every step clears the winning flag, tracing the order NoOk, Obs,
        ' Mat, NA and then Pendiente.
        Dim etiqueta = Function(flags As String)
                           Ejecutar($"UPDATE CalidadListasControlProductosItems SET {flags}")
                           Return reglas.GetUno("P1", 10, 1, Token("cal")).RespuestaOtraArea
                       End Function

        Assert.Equal("No OK", etiqueta("Ok = 0, NoOk = 1, Obs = 1"))
        Assert.Equal("Observado", etiqueta("NoOk = 0, Mat = 1"))
        Assert.Equal("Materiales", etiqueta("Obs = 0, NA = 1"))
        Assert.Equal("No Aplica", etiqueta("Mat = 0"))
        Assert.Equal("Pendiente", etiqueta("NA = 0"))
    End Sub

    <Fact>
    Public Sub GetUnoOfAMissingItemThrows()
        ' The same text becomes the queue row's message in Insertar and the web service's error.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New ListasControlProductosItems().GetUno("P1", 10, 7, Token("prod")))

        Assert.Equal("No se pudo encontrar el Item 7 de la lista de control 10 para el producto P1", ex.Message)
    End Sub

#End Region

#Region "Recording answers"

    <Fact>
    Public Sub InsertarQueuesAppliesAndAuditsTheAnswer()
        Dim respuestas As New List(Of ListaControlProductoItem) From {Respuesta(True, "Sucio", "2026-12-10 10:00:00")}

        Dim resultado = New ListasControlProductosItems().Insertar(respuestas, Token("prod"))

        ' Insertar returns the very list it was given.
        Assert.Same(respuestas, resultado)
        ' Success leaves MensajeProcesado empty, hence the trailing '|'.
        Assert.Equal("1|", Valor("SELECT Procesado || '|' || MensajeProcesado FROM CalidadListasControlProductosItemsProceso"))
        Assert.Equal("0|1|Sucio|prod", Item("Ok || '|' || NoOk || '|' || Observ || '|' || Usuario"))
        ' Quality's columns keep their seeded values.
        Assert.Equal("0|0|0|1|Falta material", Item("OkCalidad || '|' || NoOkCalidad || '|' || ObsCalidad || '|' || MatCalidad || '|' || ObservCalidad"))
        Assert.Equal("2026-12-10 10:00:00", New ListasControlProductosItems().GetUno("P1", 10, 1, Token("prod")).FechaMod)
        Assert.Equal("I|prod|0|1|Sucio", Valor("SELECT OperacionAuditoria || '|' || UsuarioAuditoria || '|' || Ok || '|' || NoOk || '|' || Observ FROM AuditoriaCalidadListasControlProductosItems"))
    End Sub

    <Fact>
    Public Sub BothAreasWriteTheirDateInOneFormatWhateverTheCulture()
        Dim cultura = Globalization.CultureInfo.CurrentCulture
        ' es-AR puts the day first; Finally restores the culture even if Insertar throws.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("es-AR")
        Try
            Call New ListasControlProductosItems().Insertar(New List(Of ListaControlProductoItem) From {Respuesta(True, "Sucio", "2026-12-10 10:00:00")}, Token("prod"))
            Call New ListasControlProductosItems().Insertar(New List(Of ListaControlProductoItem) From {Respuesta(False, "Bien", "2026-12-11 11:00:00")}, Token("cal"))
        Finally
            Globalization.CultureInfo.CurrentCulture = cultura
        End Try

        ' Input 2026-12-10 10:00:00 is stored as 2026-12-10T10:00:00 in both the production and
        ' the quality date column.
        Assert.Equal("2026-12-10T10:00:00|2026-12-11T11:00:00", Item("FechaMod || '|' || FechaModCalidad"))
    End Sub

    <Fact>
    Public Sub QualitysAnswerGoesToTheQualityColumnsAndTheAuditParsesTheQueuedOtherAnswer()
        ' Another writer of the queue sent production's answer with the row; Insertar processes
        ' every pending row.
        Ejecutar("INSERT INTO CalidadListasControlProductosItemsProceso (IdProducto, IdListaControl, Item, OrdenItem, IdListaControlItem, Ok, NoOk, Obs, Mat, NA, Observ, Orden, Usuario, FechaMod, SoyCalidad, SoyProduccion, RespuestaOtraArea, ObservOtraArea, UsuarioOtraArea, FechaModOtraArea, Procesado, MensajeProcesado)
                      VALUES ('P1', 10, 1, 1, 100, 0, 0, 1, 0, 0, 'Revisar', 1, 'cal', '2026-12-10T10:00:00', 1, 0, 'Observado', 'Limpio', 'prod', '2026-12-01T08:00:00', 0, '')")

        ' An empty list queues nothing, yet the pending row inserted above is still processed.
        Call New ListasControlProductosItems().Insertar(New List(Of ListaControlProductoItem), Token("cal"))

        Assert.Equal("0|1|Revisar|cal", Item("MatCalidad || '|' || ObsCalidad || '|' || ObservCalidad || '|' || UsuarioCalidad"))
        ' The queued other-area answer is not written back; production keeps Ok and Limpio.
        Assert.Equal("1|0|Limpio", Item("Ok || '|' || Obs || '|' || Observ"))
        ' The audit's production side is parsed from the queued fields: Observado gives Ok 0, Obs
        ' 1, NoOk 0.
        Assert.Equal("0|1|0|Limpio|prod|2026-12-01T08:00:00|1|Revisar", Valor("SELECT Ok || '|' || Obs || '|' || NoOk || '|' || Observ || '|' || Usuario || '|' || FechaMod || '|' || ObsCalidad || '|' || ObservCalidad FROM AuditoriaCalidadListasControlProductosItems"))
        Assert.Equal("1", Valor("SELECT Procesado FROM CalidadListasControlProductosItemsProceso"))
    End Sub

    <Fact>
    Public Sub AnAnswerOlderThanTheStoredOneIsNotAppliedButIsProcessed()
        ' 2026-11-30 precedes the stored 2026-12-01T08:00:00, so nothing changes but the queue row
        ' is still processed.
        Call New ListasControlProductosItems().Insertar(New List(Of ListaControlProductoItem) From {Respuesta(True, "Viejo", "2026-11-30 08:00:00")}, Token("prod"))

        Assert.Equal("1|0|Limpio", Item("Ok || '|' || NoOk || '|' || Observ"))
        Assert.Equal("1", Valor("SELECT Procesado FROM CalidadListasControlProductosItemsProceso"))
    End Sub

    <Fact>
    Public Sub AnAnswerForAMissingItemKeepsItsErrorAndIsNotProcessed()
        Dim faltante = Respuesta(True, "Sucio", "2026-12-10 10:00:00")
        faltante.Item = 7

        ' Insertar does not throw; the row stays unprocessed with the lookup message.
        Call New ListasControlProductosItems().Insertar(New List(Of ListaControlProductoItem) From {faltante}, Token("prod"))

        Assert.Equal("0|No se pudo encontrar el Item 7 de la lista de control 10 para el producto P1", Valor("SELECT Procesado || '|' || MensajeProcesado FROM CalidadListasControlProductosItemsProceso"))
    End Sub

    <Fact>
    Public Sub TheQueueInsertsCommitOrRollBackTogether()
        ' The second answer's empty FechaMod raises FormatException.
        Dim respuestas As New List(Of ListaControlProductoItem) From {Respuesta(True, "Sucio", "2026-12-10 10:00:00"), Respuesta(False, "Sin fecha", "")}

        Assert.ThrowsAny(Of FormatException)(Function() New ListasControlProductosItems().Insertar(respuestas, Token("prod")))

        ' Not even the first answer's queue row remains, and the item keeps Limpio.
        Assert.Equal("0", Valor("SELECT COUNT(*) FROM CalidadListasControlProductosItemsProceso"))
        Assert.Equal("Limpio", Item("Observ"))
    End Sub

#End Region

End Class

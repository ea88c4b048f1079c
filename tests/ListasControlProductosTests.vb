Imports RalraVan.Calidad.Reglas.Calidad

''' <summary>
''' Exercises ListasControlProductos, which reads and records a 5S score per product and checklist,
''' on the database BaseDatos rebuilds for each test. The token's user decides whether the
''' production or the quality columns are its own score and which are shown as the other area.
''' Permission combines the user's role with the checklist's area flags. Insertar queues each score
''' in CalidadListasControlProductosProceso, applies it unless it is older or unchanged, writes an
''' audit row and marks the queue row, and a failing row does not stop the rest; the Auditoria
''' writer is also called directly.
''' </summary>
Public Class ListasControlProductosTests
    Inherits BaseDatos

    ''' <summary>
    ''' The scoring user is not set here; Insertar takes it from the token, as the CincoSUsr checks
    ''' show.
    ''' </summary>
    Private Shared Function Puntaje(idListaControl As Integer, cincoS As String, comentario As String, fecha As String) As ListaControlProducto
        Return New ListaControlProducto With {.IdProducto = "P1", .IdListaControl = idListaControl, .CincoS = cincoS, .CincoSComentarios = comentario, .CincoSFechaMod = fecha}
    End Function

    ''' <summary>
    ''' Reads a column of P1's row for a checklist, 10 unless given; a NULL column reads as an empty
    ''' string through Convert.ToString.
    ''' </summary>
    Private Function Columna(nombre As String, Optional idListaControl As Integer = 10) As String
        Return Valor($"SELECT {nombre} FROM CalidadListasControlProductos WHERE IdProducto = 'P1' AND IdListaControl = {idListaControl}")
    End Function

#Region "Reading"

    <Fact>
    Public Sub ProductionSeesItsOwnScoreAndQualitysAsTheOtherArea()
        ' Page size 0 gives every checklist of P1, ordered 10 then 20.
        Dim listas = New ListasControlProductos().GetTodos("P1", Token("prod"), 1, 0)

        Assert.Equal({10, 20}, listas.Select(Function(l) l.IdListaControl))
        Dim lista = listas(0)
        Assert.True(lista.SoyProduccion)
        ' Granted because prod's role 1 appears for list 10 in CalidadListasControlRoles and list
        ' 10 is checked by production.
        Assert.True(lista.TienePermisos)
        Assert.Equal({"3", "Regular", "prod", "2026-12-01 08:00:00"}, {lista.CincoS, lista.CincoSComentarios, lista.CincoSUsuario, lista.CincoSFechaMod})
        Assert.Equal({"5", "Muy bien", "cal", "2026-12-02 09:00:00"}, {lista.CincoSOtraArea, lista.CincoSComentariosOtraArea, lista.CincoSUsuarioOtraArea, lista.CincoSFechaModOtraArea})
        Assert.Equal("Calidad", lista.EtiquetaOtraArea)
        Assert.Equal({"Recepción", "En curso"}, {lista.NombreListaControl, lista.NombreEstadoCalidad})
        ' Color and the state name come from the seeded state row En curso, whose last value is 5.
        Assert.Equal(5, lista.Color)
        ' A NULL date reaches the caller as an empty string, not Nothing.
        Assert.Equal(String.Empty, listas(1).CincoSFechaMod)
    End Sub

    <Fact>
    Public Sub QualitySeesItsOwnScoreAndProductionsAsTheOtherArea()
        ' For quality the sides swap, and the other-area label becomes Producción.
        Dim lista = New ListasControlProductos().GetUno("P1", 10, Token("cal"))

        Assert.True(lista.SoyCalidad)
        Assert.False(lista.SoyProduccion)
        Assert.Equal({"5", "Muy bien", "cal", "2026-12-02 09:00:00"}, {lista.CincoS, lista.CincoSComentarios, lista.CincoSUsuario, lista.CincoSFechaMod})
        Assert.Equal({"3", "Regular", "prod", "2026-12-01 08:00:00"}, {lista.CincoSOtraArea, lista.CincoSComentariosOtraArea, lista.CincoSUsuarioOtraArea, lista.CincoSFechaModOtraArea})
        Assert.Equal("Producción", lista.EtiquetaOtraArea)
    End Sub

    <Fact>
    Public Sub PermissionIsTheRoleNarrowedByTheListsFlagForTheUsersArea()
        Dim reglas As New ListasControlProductos()

        ' List 10 is checked by production only; list 20 by both areas.
        Assert.True(reglas.GetUno("P1", 10, Token("prod")).TienePermisos)
        ' cal's role is linked to list 10, yet list 10 is not checked by quality, so the role
        ' alone is not enough.
        Assert.False(reglas.GetUno("P1", 10, Token("cal")).TienePermisos)
        Assert.True(reglas.GetUno("P1", 20, Token("cal")).TienePermisos)
        ' No role gives no permission, whatever the list's flags.
        Assert.False(reglas.GetUno("P1", 20, Token("nadie")).TienePermisos)
    End Sub

    <Fact>
    Public Sub ListingWithoutProductGivesEveryProductAndPagesCountFromOne()
        Dim reglas As New ListasControlProductos()

        ' With no product every product's rows come back, ordered by product and then checklist.
        Assert.Equal({"P1/10", "P1/20", "P2/10"}, reglas.GetTodos(Nothing, Token("prod"), 1, 0).Select(Function(l) $"{l.IdProducto}/{l.IdListaControl}"))
        ' Page 2 of size 2 skips the first two rows, so page numbers start at 1.
        Dim pagina = reglas.GetTodos(Nothing, Token("prod"), 2, 2)
        Assert.Equal({"P2/10"}, pagina.Select(Function(l) $"{l.IdProducto}/{l.IdListaControl}"))
    End Sub

    <Fact>
    Public Sub GetUnoOfAMissingChecklistThrows()
        ' The message names the checklist and product; the queue keeps the same text when Insertar
        ' meets it.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New ListasControlProductos().GetUno("P1", 99, Token("prod")))

        Assert.Equal("No se pudo encontrar la lista de control 99 para el producto P1", ex.Message)
    End Sub

#End Region

#Region "Recording 5S scores"

    <Fact>
    Public Sub InsertarQueuesAppliesAndAuditsEveryScore()
        Dim puntajes As New List(Of ListaControlProducto) From {Puntaje(10, "4", "Mejor", "2026-12-10 10:00:00"), Puntaje(20, "2", "Desorden", "2026-12-10 10:05:00")}

        ' Both scores are newer than and differ from the stored ones, so both are applied.
        Dim resultado = New ListasControlProductos().Insertar(puntajes, Token("prod"))

        Assert.Same(puntajes, resultado)
        ' Each successful queue row ends with Procesado 1 and an empty message.
        Assert.Equal("2", Valor("SELECT COUNT(*) FROM CalidadListasControlProductosProceso WHERE Procesado = 1 AND MensajeProcesado = ''"))
        ' Input 2026-12-10 10:00:00 is stored as 2026-12-10T10:00:00 with the token's user.
        Assert.Equal({"4", "Mejor", "prod", "2026-12-10T10:00:00"}, {Columna("CincoS"), Columna("CincoSComment"), Columna("CincoSUsr"), Columna("CincoSFecha")})
        Assert.Equal({"2", "Desorden"}, {Columna("CincoS", 20), Columna("CincoSComment", 20)})
        ' Quality's score is left as it was.
        Assert.Equal({"5", "Muy bien"}, {Columna("CincoSC"), Columna("CincoSCommentC")})
        Assert.Equal("2", Valor("SELECT COUNT(*) FROM AuditoriaCalidadListasControlProductos WHERE OperacionAuditoria = 'I' AND UsuarioAuditoria = 'prod'"))
        ' The audit row carries both areas' comments: production's new one and quality's unchanged
        ' Muy bien.
        Assert.Equal("Mejor|Muy bien", Valor("SELECT CincoSComment || '|' || CincoSCommentC FROM AuditoriaCalidadListasControlProductos WHERE IdListaControl = 10"))
    End Sub

    <Fact>
    Public Sub QualitysScoreGoesToTheQualityColumns()
        ' A quality token writes the C columns; production's stored score stays.
        Call New ListasControlProductos().Insertar(New List(Of ListaControlProducto) From {Puntaje(10, "1", "Mal", "2026-12-10 10:00:00")}, Token("cal"))

        Assert.Equal({"1", "Mal", "cal", "2026-12-10T10:00:00"}, {Columna("CincoSC"), Columna("CincoSCommentC"), Columna("CincoSUsrC"), Columna("CincoSFechaC")})
        Assert.Equal({"3", "Regular"}, {Columna("CincoS"), Columna("CincoSComment")})
        Assert.Equal("Regular|Mal", Valor("SELECT CincoSComment || '|' || CincoSCommentC FROM AuditoriaCalidadListasControlProductos"))
    End Sub

    <Fact>
    Public Sub TheAuditKeepsTheScoresOwnDateApartFromTheAuditDate()
        ' The Auditoria writer is built directly over a DataAccess, bypassing the queue.
        Dim auditoria As New SqlServer.Calidad.Auditoria(New Eniac.Datos.DataAccess())

        ' Arguments: audit date, operation, auditing user, product, checklist, score, comment,
        ' scoring user, score date and a flag; True stores the score date in CincoSFecha, False in
        ' CincoSFechaC.
        auditoria.AuditoriaListasControlProductos_I(#2026-12-16 10:00#, Entidades.Comunes.OperacionesAuditorias.Insert, "prod", "P1", 10, "4", "Bien", "prod", #2026-12-10 09:00#, True)
        auditoria.AuditoriaListasControlProductos_I(#2026-12-16 10:00#, Entidades.Comunes.OperacionesAuditorias.Insert, "cal", "P1", 20, "4", "Bien", "cal", #2026-12-11 09:00#, False)

        ' The audit date and the score date land in separate columns, both as ISO text.
        Assert.Equal("2026-12-16T10:00:00|2026-12-10T09:00:00", Valor("SELECT FechaAuditoria || '|' || CincoSFecha FROM AuditoriaCalidadListasControlProductos WHERE IdListaControl = 10"))
        Assert.Equal("2026-12-11T09:00:00", Valor("SELECT CincoSFechaC FROM AuditoriaCalidadListasControlProductos WHERE IdListaControl = 20"))
    End Sub

    <Fact>
    Public Sub AnUnchangedScoreIsMarkedProcessedWithoutAudit()
        ' Score 3 and comment Regular equal the stored ones, so despite the newer date nothing is
        ' written or audited.
        Call New ListasControlProductos().Insertar(New List(Of ListaControlProducto) From {Puntaje(10, "3", "Regular", "2026-12-10 10:00:00")}, Token("prod"))

        Assert.Equal("1", Valor("SELECT Procesado FROM CalidadListasControlProductosProceso"))
        Assert.Equal("0", Valor("SELECT COUNT(*) FROM AuditoriaCalidadListasControlProductos"))
        Assert.Equal("2026-12-01T08:00:00", Columna("CincoSFecha"))
    End Sub

    <Fact>
    Public Sub AScoreOlderThanTheStoredOneIsNotAppliedButAuditedAndProcessed()
        ' 2026-11-30 is older than the stored 2026-12-01T08:00:00: the row keeps its score, but
        ' unlike an unchanged score it still gets one audit row.
        Call New ListasControlProductos().Insertar(New List(Of ListaControlProducto) From {Puntaje(10, "1", "Viejo", "2026-11-30 08:00:00")}, Token("prod"))

        Assert.Equal({"3", "Regular"}, {Columna("CincoS"), Columna("CincoSComment")})
        Assert.Equal("1", Valor("SELECT Procesado FROM CalidadListasControlProductosProceso"))
        Assert.Equal("1", Valor("SELECT COUNT(*) FROM AuditoriaCalidadListasControlProductos"))
    End Sub

    <Fact>
    Public Sub AFailingRowKeepsItsErrorAndDoesNotStopTheOthers()
        ' Checklist 99 fails first, yet the following row for list 20 is still applied and
        ' Insertar does not throw.
        Call New ListasControlProductos().Insertar(New List(Of ListaControlProducto) From {Puntaje(99, "4", "No existe", "2026-12-10 09:00:00"), Puntaje(20, "4", "Bien", "2026-12-10 10:00:00")}, Token("prod"))

        Assert.Equal("0|No se pudo encontrar la lista de control 99 para el producto P1", Valor("SELECT Procesado || '|' || MensajeProcesado FROM CalidadListasControlProductosProceso WHERE IdListaControl = 99"))
        Assert.Equal("1", Valor("SELECT Procesado FROM CalidadListasControlProductosProceso WHERE IdListaControl = 20"))
        Assert.Equal("4", Columna("CincoS", 20))
    End Sub

    <Fact>
    Public Sub AUserInNeitherAreaChangesNoScore()
        ' nadie exists but has neither area's role, so both score columns stay NULL, read here as
        ' empty strings, while the queue row is processed.
        Call New ListasControlProductos().Insertar(New List(Of ListaControlProducto) From {Puntaje(20, "4", "Bien", "2026-12-10 10:00:00")}, Token("nadie"))

        Assert.Equal({"", ""}, {Columna("CincoS", 20), Columna("CincoSC", 20)})
        Assert.Equal("1", Valor("SELECT Procesado FROM CalidadListasControlProductosProceso"))
    End Sub

    <Fact>
    Public Sub AnUnknownUserIsRefusedBeforeAnythingIsQueued()
        ' otro is not in Usuarios, so the lookup fails before any queue row is written.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() New ListasControlProductos().Insertar(New List(Of ListaControlProducto) From {Puntaje(10, "4", "Bien", "2026-12-10 10:00:00")}, Token("otro")))

        Assert.Equal("No se pudo encontrar el usuario otro", ex.Message)
        Assert.Equal("0", Valor("SELECT COUNT(*) FROM CalidadListasControlProductosProceso"))
    End Sub

#End Region

End Class

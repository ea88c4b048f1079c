Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Json
Imports Microsoft.AspNetCore.Mvc.Testing

''' <summary>
''' Hosts the application in memory through WebApplicationFactory and calls it over HTTP against the
''' test database. It checks that the Authorization header carries the bare user name, that a
''' missing user gets 401 and that a lookup failure gets 500, each with a JSON mensajeError.
''' </summary>
Public Class ProgramaTests
    Inherits BaseDatos

    Private ReadOnly _aplicacion As New WebApplicationFactory(Of Programa)()

    ''' <summary>
    ''' The application is disposed before the base deletes the database file.
    ''' </summary>
    Public Overrides Sub Dispose()
        _aplicacion.Dispose()
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Async Function TheServiceAnswersWithTheUserInAuthorizationAndRefusesWithoutIt() As Task
        Dim cliente = _aplicacion.CreateClient()

        Dim sinUsuario = Await cliente.GetAsync("/api/ListasControlProductos?idProducto=P1")
        Assert.Equal(HttpStatusCode.Unauthorized, sinUsuario.StatusCode)
        Assert.Contains("""mensajeError"":""No se informó el usuario en el encabezado Authorization""", Await sinUsuario.Content.ReadAsStringAsync())

        cliente.DefaultRequestHeaders.TryAddWithoutValidation("Authorization", "cal")
        ' Page 1 of size 1 returns only list 10, with quality's score 5.
        Dim listas = Await cliente.GetFromJsonAsync(Of List(Of ListaControlProducto))("/api/ListasControlProductos?idProducto=P1&page=1&pageSize=1")
        Assert.Equal("5", Assert.Single(listas).CincoS)

        Dim faltante = Await cliente.GetAsync("/api/ListasControlProductosItems/P1/10/7")
        Assert.Equal(HttpStatusCode.InternalServerError, faltante.StatusCode)
        Assert.Contains("""mensajeError"":""No se pudo encontrar el Item 7 de la lista de control 10 para el producto P1""", Await faltante.Content.ReadAsStringAsync())
    End Function

End Class

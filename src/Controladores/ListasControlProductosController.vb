Imports Microsoft.AspNetCore.Mvc
Imports RalraVan.Calidad.Entidades.Calidad

Namespace Controladores
    ''' <summary>
    ''' Each action builds a fresh rules object and reads the caller's token from the Authorization
    ''' header. The header is read before the rules method runs, so a missing header answers 401
    ''' through FiltroErrores.
    ''' </summary>
    <ApiController, Route("api/[controller]")>
    Public Class ListasControlProductosController
        Inherits ControladorBase

        <HttpGet>
        Public Function GetTodos(idProducto As String, Optional page As Integer = 1, Optional pageSize As Integer = 0) As List(Of ListaControlProducto)
            Return New Reglas.Calidad.ListasControlProductos().GetTodos(idProducto, ObtenerToken(), page, pageSize)
        End Function

        <HttpGet("{idProducto}/{idListaControl}")>
        Public Function GetUno(idProducto As String, idListaControl As Integer) As ListaControlProducto
            Return New Reglas.Calidad.ListasControlProductos().GetUno(idProducto, idListaControl, ObtenerToken())
        End Function

        ''' <summary>
        ''' ApiController binds the list from the JSON request body. A body that cannot be read
        ''' answers 400 before the action runs.
        ''' </summary>
        <HttpPost>
        Public Function Insertar(items As List(Of ListaControlProducto)) As List(Of ListaControlProducto)
            Return New Reglas.Calidad.ListasControlProductos().Insertar(items, ObtenerToken())
        End Function

    End Class
End Namespace

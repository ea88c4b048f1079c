Imports Microsoft.AspNetCore.Mvc
Imports RalraVan.Calidad.Entidades.Calidad

Namespace Controladores
    ''' <summary>
    ''' The items follow the same pattern as the checklists: a new rules object per request, with
    ''' the token taken from the Authorization header before the rules method is called.
    ''' </summary>
    <ApiController, Route("api/[controller]")>
    Public Class ListasControlProductosItemsController
        Inherits ControladorBase

        <HttpGet>
        Public Function GetTodos(idProducto As String, Optional page As Integer = 1, Optional pageSize As Integer = 0) As List(Of ListaControlProductoItem)
            Return New Reglas.Calidad.ListasControlProductosItems().GetTodos(idProducto, ObtenerToken(), page, pageSize)
        End Function

        ''' <summary>
        ''' All three keys come from the path. A non-numeric idListaControl or item fails model
        ''' binding, so ApiController answers 400 and the action never runs.
        ''' </summary>
        <HttpGet("{idProducto}/{idListaControl}/{item}")>
        Public Function GetUno(idProducto As String, idListaControl As Integer, item As Integer) As ListaControlProductoItem
            Return New Reglas.Calidad.ListasControlProductosItems().GetUno(idProducto, idListaControl, item, ObtenerToken())
        End Function

        ''' <summary>
        ''' The items arrive as a JSON array in the request body.
        ''' </summary>
        <HttpPost>
        Public Function Insertar(items As List(Of ListaControlProductoItem)) As List(Of ListaControlProductoItem)
            Return New Reglas.Calidad.ListasControlProductosItems().Insertar(items, ObtenerToken())
        End Function

    End Class
End Namespace

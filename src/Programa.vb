Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Mvc.Filters
Imports Microsoft.Extensions.DependencyInjection
Imports RalraVan.Calidad.Respuestas

''' <summary>
''' Starts the back end: a web application with MVC controllers, listening where --urls says.
''' </summary>
Public Class Programa

    Public Shared Sub Main(args As String())
        Dim builder = WebApplication.CreateBuilder(args)
        builder.Services.AddControllers(Sub(opciones) opciones.Filters.Add(Of FiltroErrores)())
        Dim app = builder.Build()
        app.MapControllers()
        app.Run()
    End Sub

End Class

''' <summary>
''' A token error answers 401 with a TokenValidationResponse; any other error answers 500 with an
''' ErrorResponse holding the exception's message.
''' </summary>
Public Class FiltroErrores
    Implements IExceptionFilter

    Public Sub OnException(context As ExceptionContext) Implements IExceptionFilter.OnException
        Dim errorToken = TryCast(context.Exception, TokenValidationException)
        If errorToken IsNot Nothing Then
            context.Result = New UnauthorizedObjectResult(New TokenValidationResponse(errorToken))
        Else
            context.Result = New ObjectResult(New ErrorResponse(StatusCodes.Status500InternalServerError, context.Exception.Message)) With {.StatusCode = StatusCodes.Status500InternalServerError}
        End If
    End Sub

End Class

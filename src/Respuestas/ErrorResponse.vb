' Builds error-response objects that carry an integer code, a user-facing message, optional
' technical detail lines and an optional exception. Every constructor chains down to the (Integer,
' String) one, so code and message are always set first. The subclasses fix preset values: the
' duplicate-key result uses code 2627 and puts the table name in its message. The token response
' takes both code and message from an ErrorResponseList value, which TokenValidationException
' carries so a catch site can build the response from it.
Imports RalraVan.Calidad.Entidades.Extensions

Namespace Respuestas
Public Class ErrorResponse
#Region "Constructores"
    Public Sub New(codigoError As Integer, mensajeError As String)
        Me.CodigoError = codigoError
        Me.MensajeError = mensajeError
    End Sub
    Public Sub New(codigoError As ErrorResponseList, mensajeError As String)
        ' CInt turns the enum into its underlying integer, so CodigoError stores a plain number
        ' rather than the enum value.
        Me.New(CInt(codigoError), mensajeError)
    End Sub
    Public Sub New(codigoError As Integer, mensajeError As String, excepcion As Exception)
        Me.New(codigoError, mensajeError)
        Me.Excepcion = excepcion
    End Sub

    Public Sub New(codigoError As Integer, mensajeError As String, mensajeTecnico As IEnumerable(Of String), excepcion As Exception)
        Me.New(codigoError, mensajeError, excepcion)
        Me.MensajeTecnico = mensajeTecnico
    End Sub
    Public Sub New(codigoError As Integer, mensajeError As String, mensajeTecnico As String, excepcion As Exception)
        ' The single string is wrapped in a one-element array, so a Nothing argument still gives a
        ' sequence of one item.
        Me.New(codigoError, mensajeError, New String() {mensajeTecnico}, excepcion)
    End Sub
#End Region

#Region "Propiedades"
    Private _codigoError As Integer
    Public Property CodigoError As Integer
        Get
            Return _codigoError
        End Get
        Private Set(value As Integer)
            _codigoError = value
        End Set
    End Property

    Private _mensajeError As String
    Public Property MensajeError As String
        Get
            Return _mensajeError
        End Get
        Private Set(value As String)
            _mensajeError = value
        End Set
    End Property

    Private _mensajeTecnico As IEnumerable(Of String)
    ''' <summary>
    ''' This is the only property with a public setter; it stays Nothing when a constructor without
    ''' technical detail is used.
    ''' </summary>
    Public Property MensajeTecnico As IEnumerable(Of String)
        Get
            Return _mensajeTecnico
        End Get
        Set(value As IEnumerable(Of String))
            _mensajeTecnico = value
        End Set
    End Property

    Private _excepcion As Exception
    Public Property Excepcion As Exception
        Get
            Return _excepcion
        End Get
        Private Set(value As Exception)
            _excepcion = value
        End Set
    End Property
#End Region

End Class

''' <summary>
''' Respuesta por defecto al mostrar una excepción de clave duplicada generada por SQL
''' </summary>
Public Class PkErrorResult
    Inherits ErrorResponse
    Public Sub New(tabla As String, mensajeTecnico As String, ex As Exception)
        MyBase.New(2627, String.Format("Error de clave duplicada para la tabla {0}", tabla), mensajeTecnico, ex)
    End Sub
End Class
''' <summary>
''' Respuesta que se genera cuando ocurre una excepción en el manejo del Token
''' </summary>
Public Class TokenValidationResponse
    Inherits ErrorResponse
    Public Sub New(ex As TokenValidationException)
        ' Code and message come only from ex.ErrorType; the exception object itself is not stored
        ' in Excepcion.
        Me.New(ex.ErrorType)
    End Sub
    Public Sub New(errorType As ErrorResponseList)
        MyBase.New(errorType, errorType.GetEnumString())
    End Sub
End Class
''' <summary>
''' Exception que se genera cuando ocurre un error al manipular el token
''' </summary>
Public Class TokenValidationException
    Inherits Exception
    Private _errorType As ErrorResponseList
    Public ReadOnly Property ErrorType As ErrorResponseList
        Get
            Return _errorType
        End Get
    End Property
    Public Sub New(errorType As ErrorResponseList)
        ' Only the error type is kept; no message or inner exception reaches the base Exception.
        _errorType = errorType
    End Sub
End Class

End Namespace

Imports System.ComponentModel

Namespace Respuestas
    ''' <summary>
    ''' The kinds of error that the back end reports by code. GetEnumString gives the message.
    ''' </summary>
    Public Enum ErrorResponseList
        <Description("No se informó el usuario en el encabezado Authorization")>
        TokenNoInformado = 1
    End Enum
End Namespace

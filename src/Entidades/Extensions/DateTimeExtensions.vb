Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace Entidades.Extensions
    ''' <summary>
    ''' Dates travel as text in the "formato propio", which sorts in date order, so two such texts
    ''' compare like the dates they hold.
    ''' </summary>
    Public Module DateTimeExtensions

        Private Const FormatoPropio As String = "yyyy-MM-dd HH:mm:ss"

        <Extension>
        Public Function ToStringFormatoPropio(fecha As Date) As String
            Return fecha.ToString(FormatoPropio, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Nothing gives String.Empty.
        ''' </summary>
        <Extension>
        Public Function ToStringFormatoPropio(fecha As Date?) As String
            Return If(fecha.HasValue, fecha.Value.ToStringFormatoPropio(), String.Empty)
        End Function

        <Extension>
        Public Function ToDateTimeFormatoPropio(texto As String) As Date
            Return Date.ParseExact(texto, FormatoPropio, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' An empty text gives siVacio back.
        ''' </summary>
        <Extension>
        Public Function ToDateTimeFormatoPropio(texto As String, siVacio As Date?) As Date?
            Return If(String.IsNullOrEmpty(texto), siVacio, texto.ToDateTimeFormatoPropio())
        End Function

    End Module
End Namespace

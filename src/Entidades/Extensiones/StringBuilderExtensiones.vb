Imports System.Runtime.CompilerServices
Imports System.Text

Namespace Entidades.Extensiones
    Public Module StringBuilderExtensiones

        ''' <summary>
        ''' The format goes straight to AppendFormat, so literal braces must be doubled. A line
        ''' break always follows the formatted text.
        ''' </summary>
        <Extension>
        Public Sub AppendFormatLine(stb As StringBuilder, format As String, ParamArray args As Object())
            stb.AppendFormat(format, args).AppendLine()
        End Sub

    End Module
End Namespace

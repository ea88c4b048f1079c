Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Entidades.Extensions
    Public Module EnumExtensions

        ''' <summary>
        ''' The text of the value's Description attribute, or its name when it has none.
        ''' </summary>
        <Extension>
        Public Function GetEnumString(valor As [Enum]) As String
            Dim descripcion = valor.GetType().GetField(valor.ToString()).GetCustomAttribute(Of DescriptionAttribute)()
            Return If(descripcion Is Nothing, valor.ToString(), descripcion.Description)
        End Function

    End Module
End Namespace

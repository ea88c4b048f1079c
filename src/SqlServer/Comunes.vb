Imports System.Globalization
Imports System.Text
Imports Eniac.Datos

Namespace SqlServer
    ''' <summary>
    ''' Base of the classes that build SQL Server text: runs it and writes its literals.
    ''' </summary>
    Public MustInherit Class Comunes

        Private ReadOnly _da As DataAccess

        Public Sub New(da As DataAccess)
            _da = da
        End Sub

        ''' <summary>
        ''' Returns the number of rows affected.
        ''' </summary>
        Protected Function Execute(sql As String) As Integer
            Return _da.Execute(sql)
        End Function

        Protected Function GetDataTable(sql As StringBuilder, Optional parametros As IDictionary(Of String, Object) = Nothing) As DataTable
            Return _da.GetDataTable(sql.ToString(), parametros)
        End Function

        ''' <summary>
        ''' "1" or "0", which SQL Server takes for a BIT whether or not it is quoted.
        ''' </summary>
        Protected Function GetStringFromBoolean(valor As Boolean) As String
            Return If(valor, "1", "0")
        End Function

        ''' <summary>
        ''' The date as text in ISO 8601, which SQL Server reads the same whatever its language.
        ''' The caller puts it in quotes.
        ''' </summary>
        Protected Function ObtenerFecha(fecha As Date, conHora As Boolean, conMilisegundos As Boolean) As String
            Return fecha.ToString(If(conHora, If(conMilisegundos, "yyyy-MM-ddTHH:mm:ss.fff", "yyyy-MM-ddTHH:mm:ss"), "yyyy-MM-dd"), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' NULL, or the date in quotes.
        ''' </summary>
        Protected Function ObtenerFecha(fecha As Date?, conHora As Boolean, conMilisegundos As Boolean) As String
            Return If(fecha.HasValue, "'" & ObtenerFecha(fecha.Value, conHora, conMilisegundos) & "'", "NULL")
        End Function

        ''' <summary>
        ''' Keeps one page of the ordered rows; page counts from 1. A pageSize of 0 or less keeps
        ''' every row.
        ''' </summary>
        Protected Sub AgregarPaginado(sql As StringBuilder, page As Integer, pageSize As Integer)
            If pageSize > 0 Then
                sql.AppendFormatLine(" OFFSET {0} ROWS FETCH NEXT {1} ROWS ONLY", (page - 1) * pageSize, pageSize)
            End If
        End Sub

    End Class
End Namespace

' Stand-in for the maker's data-access library Eniac.Datos, which cannot be had here. It runs the
' back end's SQL Server text on SQLite (Microsoft.Data.Sqlite): it rewrites the T-SQL that the back
' end writes ('True'/'False', ISNULL, CONVERT(BIT, ...), OFFSET ... FETCH paging) and gives the
' columns back in the types SQL Server gives (BIT Boolean, INT Integer, DATETIME Date).
' A text value written as exactly 'True' or 'False' is taken for the bit 1 or 0.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Class DataAccess

    Private ReadOnly _cadenaConexion As String
    Private _conexion As SqliteConnection
    Private _aperturas As Integer
    Private _transaccion As SqliteTransaction

    ''' <summary>
    ''' The SQLite connection string comes from the environment variable CALIDAD_DATOS.
    ''' </summary>
    Public Sub New()
        _cadenaConexion = Environment.GetEnvironmentVariable("CALIDAD_DATOS")
    End Sub

    ''' <summary>
    ''' Opens the connection, or keeps the one already open, until the matching CloseConnection.
    ''' </summary>
    Public Sub OpenConnection()
        If _aperturas = 0 Then
            _conexion = New SqliteConnection(_cadenaConexion)
            _conexion.Open()
        End If
        _aperturas += 1
    End Sub

    Public Sub CloseConnection()
        _aperturas -= 1
        If _aperturas = 0 Then
            _conexion.Dispose()
            _conexion = Nothing
        End If
    End Sub

    Public Sub BeginTransaction()
        OpenConnection()
        _transaccion = _conexion.BeginTransaction()
    End Sub

    Public Sub CommitTransaction()
        _transaccion.Commit()
        TerminarTransaccion()
    End Sub

    Public Sub RollbakTransaction()
        If _transaccion IsNot Nothing Then
            _transaccion.Rollback()
            TerminarTransaccion()
        End If
    End Sub

    Private Sub TerminarTransaccion()
        _transaccion.Dispose()
        _transaccion = Nothing
        CloseConnection()
    End Sub

    ''' <summary>
    ''' Runs a statement and returns the number of rows it changed.
    ''' </summary>
    Public Function Execute(sql As String) As Integer
        OpenConnection()
        Try
            Using comando = CrearComando(Traducir(sql, New HashSet(Of String)), Nothing)
                Return comando.ExecuteNonQuery()
            End Using
        Finally
            CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Runs a query and fills a DataTable. The parameters are given by name, e.g. @IdUsuario.
    ''' </summary>
    Public Function GetDataTable(sql As String, parametros As IDictionary(Of String, Object)) As DataTable
        Dim booleanas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim tabla As New DataTable()
        OpenConnection()
        Try
            Using comando = CrearComando(Traducir(sql, booleanas), parametros), lector = comando.ExecuteReader()
                For i = 0 To lector.FieldCount - 1
                    tabla.Columns.Add(lector.GetName(i), TipoColumna(lector.GetName(i), lector.GetDataTypeName(i), booleanas))
                Next
                While lector.Read()
                    Dim fila = tabla.NewRow()
                    For i = 0 To lector.FieldCount - 1
                        If Not lector.IsDBNull(i) Then
                            fila(i) = Convert.ChangeType(lector.GetValue(i), tabla.Columns(i).DataType, CultureInfo.CurrentCulture)
                        End If
                    Next
                    tabla.Rows.Add(fila)
                End While
            End Using
        Finally
            CloseConnection()
        End Try
        Return tabla
    End Function

    Private Function CrearComando(sql As String, parametros As IDictionary(Of String, Object)) As SqliteCommand
        Dim comando = _conexion.CreateCommand()
        comando.CommandText = sql
        comando.Transaction = _transaccion
        If parametros IsNot Nothing Then
            For Each parametro In parametros
                comando.Parameters.AddWithValue(parametro.Key, If(parametro.Value, DBNull.Value))
            Next
        End If
        Return comando
    End Function

    ''' <summary>
    ''' SQLite keeps the declared type only for plain columns, so a CONVERT(BIT, ...) column is
    ''' known by the name it is given.
    ''' </summary>
    Private Shared Function TipoColumna(nombre As String, tipoDeclarado As String, booleanas As HashSet(Of String)) As Type
        If booleanas.Contains(nombre) Then
            Return GetType(Boolean)
        End If
        Select Case tipoDeclarado.Split("("c)(0).Trim().ToUpperInvariant()
            Case "BIT"
                Return GetType(Boolean)
            Case "INT"
                Return GetType(Integer)
            Case "DATETIME"
                Return GetType(Date)
            Case Else
                Return GetType(String)
        End Select
    End Function

    ''' <summary>
    ''' Turns the T-SQL into SQLite's, and adds to booleanas the names of the CONVERT(BIT, ...)
    ''' columns.
    ''' </summary>
    Private Shared Function Traducir(sql As String, booleanas As HashSet(Of String)) As String
        Dim convertir = New Regex("CONVERT\s*\(\s*BIT\s*,", RegexOptions.IgnoreCase)
        Dim encontrado = convertir.Match(sql)
        While encontrado.Success
            ' Finds the parenthesis that closes CONVERT, outside quoted text, and the name after it.
            Dim nivel = 1
            Dim fin = encontrado.Index + encontrado.Length
            Dim enTexto = False
            While nivel > 0
                If sql(fin) = "'"c Then
                    enTexto = Not enTexto
                ElseIf Not enTexto AndAlso sql(fin) = "("c Then
                    nivel += 1
                ElseIf Not enTexto AndAlso sql(fin) = ")"c Then
                    nivel -= 1
                End If
                fin += 1
            End While
            booleanas.Add(Regex.Match(sql.Substring(fin), "^\s*(?:AS\s+)?(\w+)", RegexOptions.IgnoreCase).Groups(1).Value)
            sql = sql.Remove(encontrado.Index, encontrado.Length).Insert(encontrado.Index, "(")
            encontrado = convertir.Match(sql)
        End While
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "(?<!')'True'(?!')", "1", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "(?<!')'False'(?!')", "0", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "OFFSET\s+(\d+)\s+ROWS\s+FETCH\s+NEXT\s+(\d+)\s+ROWS\s+ONLY", "LIMIT $2 OFFSET $1", RegexOptions.IgnoreCase)
    End Function

End Class

Imports Eniac.Datos

Namespace Reglas
    ''' <summary>
    ''' What CargaEntidad does when the query returns no row.
    ''' </summary>
    Public Enum AccionesSiNoExisteRegistro
        Excepcion
    End Enum

    ''' <summary>
    ''' Base of the business rules: the data access they share, its transactions, and the loading
    ''' of entities from query results.
    ''' </summary>
    Public MustInherit Class Base

        Public Sub New(accesoDatos As DataAccess)
            Da = accesoDatos
        End Sub

        Protected ReadOnly Property Da As DataAccess

        ''' <summary>
        ''' Runs the action in one transaction: it commits when the action ends, and rolls back and
        ''' rethrows on an error.
        ''' </summary>
        Protected Sub EjecutaConTransaccion(accion As Action)
            Da.BeginTransaction()
            Try
                accion()
                Da.CommitTransaction()
            Catch
                Da.RollbakTransaction()
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Runs the action on one open connection, with no transaction.
        ''' </summary>
        Protected Sub EjecutaConConexion(accion As Action)
            Da.OpenConnection()
            Try
                accion()
            Finally
                Da.CloseConnection()
            End Try
        End Sub

        ''' <summary>
        ''' Loads the first row into a new entity. With no row, Excepcion throws with the message.
        ''' </summary>
        Protected Function CargaEntidad(Of T)(tabla As DataTable, cargar As Action(Of T, DataRow), crear As Func(Of T), siNoExiste As AccionesSiNoExisteRegistro, mensaje As Func(Of String)) As T
            If tabla.Rows.Count = 0 Then
                If siNoExiste = AccionesSiNoExisteRegistro.Excepcion Then
                    Throw New Exception(mensaje())
                End If
                Return Nothing
            End If
            Dim entidad = crear()
            cargar(entidad, tabla.Rows(0))
            Return entidad
        End Function

        Protected Function CargaLista(Of T)(tabla As DataTable, cargar As Action(Of T, DataRow), crear As Func(Of T)) As List(Of T)
            Dim lista As New List(Of T)
            For Each fila As DataRow In tabla.Rows
                Dim entidad = crear()
                cargar(entidad, fila)
                lista.Add(entidad)
            Next
            Return lista
        End Function

    End Class
End Namespace

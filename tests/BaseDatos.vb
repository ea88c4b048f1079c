Imports Microsoft.Data.Sqlite

' The tests share the CALIDAD_DATOS variable, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temporary SQLite database made from src/SqlServer/Esquema.sql, holding product P1 with
''' checklists 10 (production only) and 20, product P2, and the users prod (production), cal
''' (quality) and nadie (neither). CALIDAD_DATOS points at it. Each test class inherits it, so
''' every test gets a new database.
''' </summary>
Public MustInherit Class BaseDatos
    Implements IDisposable

    Private ReadOnly _archivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")

    Public Sub New()
        Environment.SetEnvironmentVariable("CALIDAD_DATOS", "Data Source=" & _archivo)
        Ejecutar(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Esquema.sql")))
        Ejecutar("
INSERT INTO Usuarios VALUES ('prod'), ('cal'), ('nadie');
INSERT INTO Sucursales VALUES (1, 1);
INSERT INTO RolesFunciones VALUES (1, 'ListasControlProductos-P'), (2, 'ListasControlProductos-C');
INSERT INTO UsuariosRoles VALUES ('prod', 1, 1), ('cal', 2, 1);
INSERT INTO Productos VALUES ('P1', 1, 1), ('P2', 1, 1);
INSERT INTO CalidadEstadosListasControl VALUES (1, 'En curso', 0, 5);
INSERT INTO CalidadListasControl VALUES (10, 'Recepción', 1, 1, 0), (20, 'Despacho', 2, 1, 1);
INSERT INTO CalidadListasControlRoles VALUES (10, 1), (10, 2), (20, 1), (20, 2);
INSERT INTO CalidadListasControlProductos (IdProducto, IdListaControl, IdEstadoCalidad, CincoS, CincoSComment, CincoSUsr, CincoSFecha, CincoSC, CincoSCommentC, CincoSUsrC, CincoSFechaC)
VALUES ('P1', 10, 1, '3', 'Regular', 'prod', '2026-12-01T08:00:00', '5', 'Muy bien', 'cal', '2026-12-02T09:00:00'),
       ('P1', 20, 1, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL),
       ('P2', 10, 1, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL);
INSERT INTO CalidadListasControlItems VALUES (100, 'Piso limpio');
INSERT INTO CalidadListasControlProductosItems VALUES
       ('P1', 10, 1, 100, 1, 1, 0, 0, 0, 0, 'Limpio', 'prod', '2026-12-01T08:00:00', 0, 0, 0, 1, 0, 'Falta material', 'cal', '2026-12-02T09:00:00');")
    End Sub

    Protected Shared Function Token(usuario As String) As Token
        Return New Token With {.Username = usuario}
    End Function

    Public Sub Ejecutar(sql As String)
        Usar(sql, Function(comando) comando.ExecuteNonQuery())
    End Sub

    ''' <summary>
    ''' The first column of the first row, as text.
    ''' </summary>
    Public Function Valor(sql As String) As String
        Return Convert.ToString(Usar(sql, Function(comando) comando.ExecuteScalar()))
    End Function

    Private Function Usar(sql As String, accion As Func(Of SqliteCommand, Object)) As Object
        Using conexion As New SqliteConnection("Data Source=" & _archivo), comando = conexion.CreateCommand()
            conexion.Open()
            comando.CommandText = sql
            Return accion(comando)
        End Using
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        SqliteConnection.ClearAllPools()
        File.Delete(_archivo)
    End Sub

End Class

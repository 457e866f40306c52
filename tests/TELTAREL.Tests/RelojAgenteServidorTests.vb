' Checks that synchronising a clock stores its punches once and recognises them as duplicates on a
' second run. It drops and recreates a dedicated database, loads the repository schema plus one
' active clock row, and copies the clock fixture JSON to a unique temp path. The agent is pointed
' at that fixture through TELTAREL_RELOJ_ZKTECO, and Conexion is put in server mode on the new
' database, before SincronizarReloj is called twice for clock 1.
Imports Xunit
Imports Npgsql
Imports TELTAREL

' 001 joined to the server: RelojAgentePos starts RelojAgente/TELTAREL.RelojAgente.exe (through
' mono off Windows) against the ZKTeco stand-in, and the punches it read land in PostgreSQL.
' Needs TELTAREL_TEST_PG and mono; the build copies the agent into RelojAgente/ beside the tests.
Public Class RelojAgenteServidorTests
    Private Const Base As String = "teltarel_test_relojes"

    ''' <summary>
    ''' CallerFilePath fills fuente with this source file's compile-time path, so two levels up from
    ''' tests/TELTAREL.Tests is the repository root; this depends on the sources still being at that
    ''' path.
    ''' </summary>
    Private Shared Function Raiz(<Runtime.CompilerServices.CallerFilePath> Optional fuente As String = "") As String
        Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(fuente), "..", ".."))
    End Function

    <Fact>
    Public Sub SincronizarReloj_GuardaLasMarcasDelRelojUnaSolaVez()
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        Using cn As New NpgsqlConnection(pg.ConnectionString)
            cn.Open()
            ' FORCE ends other sessions on the database, so the drop still succeeds after an
            ' earlier aborted run. The name is interpolated because DDL takes an identifier, not a
            ' parameter.
            Using cm As New NpgsqlCommand($"DROP DATABASE IF EXISTS {Base} WITH (FORCE); CREATE DATABASE {Base}", cn) : cm.ExecuteNonQuery() : End Using
        End Using
        pg.Database = Base
        Using cn As New NpgsqlConnection(pg.ConnectionString)
            cn.Open()
            ' The extensions are created in the same batch before the schema script. Clock id 1 on
            ' loopback, port 4370, is the clock synchronised below.
            Dim sql = "CREATE EXTENSION citext; CREATE EXTENSION unaccent; CREATE EXTENSION pg_trgm; " &
                      IO.File.ReadAllText(IO.Path.Combine(Raiz(), "database", "pg", "esquema_postgres.sql")) &
                      "; INSERT INTO chk_relojes (id, nombre, ip, puerto, activo) VALUES (1, 'Entrada', '127.0.0.1', 4370, TRUE)"
            Using cm As New NpgsqlCommand(sql, cn) : cm.ExecuteNonQuery() : End Using
        End Using
        ' A uniquely named temp copy keeps repeated runs from sharing one fixture file.
        Dim reloj = IO.Path.Combine(IO.Path.GetTempPath(), "reloj_" & Guid.NewGuid().ToString("N") & ".json")
        IO.File.Copy(IO.Path.Combine(Raiz(), "stubs", "zkteco", "reloj.json"), reloj)
        Environment.SetEnvironmentVariable("TELTAREL_RELOJ_ZKTECO", reloj)
        Conexion.ConfigurarComoServidor()
        Conexion.Server = pg.Host : Conexion.Puerto = CStr(pg.Port) : Conexion.Usuario = pg.Username
        Conexion.Password = pg.Password : Conexion.BaseDatos = Base : Conexion.EsquemaEmpresa = ""

        ' The first run must insert 3 punches from a roster of 2 people.
        Dim r = RelojAgentePos.SincronizarReloj(1, New Date(2026, 11, 30))
        Assert.True(r.Ok, r.Mensaje)
        Assert.Equal(3, r.Insertados)
        Assert.Equal(2, r.Padron)
        ' Each line carries the name that the clock's roster gives its number.
        Assert.Equal({"Ana Lopez", "Ana Lopez", "Beto Ruiz"}, r.Detalle.OrderBy(Function(d) d.NumeroChecada).Select(Function(d) d.EmpleadoChecador).ToArray())
        ' The same call again must insert nothing and report all 3 as duplicates. The direct count
        ' then confirms the table still holds just 3 rows for numbers 101 and 102.
        r = RelojAgentePos.SincronizarReloj(1, New Date(2026, 11, 30))
        Assert.True(r.Ok, r.Mensaje)
        Assert.Equal(0, r.Insertados) : Assert.Equal(3, r.Duplicados)
        Using cn As New NpgsqlConnection(pg.ConnectionString)
            cn.Open()
            Using cm As New NpgsqlCommand("SELECT count(*) FROM chk_checadas WHERE reloj_id=1 AND numero_checada IN ('101','102')", cn)
                Assert.Equal(3L, Convert.ToInt64(cm.ExecuteScalar()))
            End Using
        End Using
        IO.File.Delete(reloj)
    End Sub
End Class

Imports Xunit
Imports Npgsql
Imports MySql.Data.MySqlClient
Imports TELTAREL

' 006: the checador's MySQL (MariaDB) copied into a company's PostgreSQL schema, as the server runs it.
' Needs TELTAREL_TEST_PG (PostgreSQL) and TELTAREL_TEST_MYSQL (MariaDB, a user that creates databases).
Public Class ImportacionChecadorTests
    Private Const BasePg As String = "teltarel_test_checador"
    Private Const BaseMy As String = "checador_test"

    Private Shared Function Raiz(<Runtime.CompilerServices.CallerFilePath> Optional fuente As String = "") As String
        Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(fuente), "..", ".."))
    End Function

    Private Shared ReadOnly Preparado As Boolean = Preparar()

    Private Shared Function Preparar() As Boolean
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        Using cn As New NpgsqlConnection(pg.ConnectionString)
            cn.Open()
            Using cm As New NpgsqlCommand($"DROP DATABASE IF EXISTS {BasePg} WITH (FORCE); CREATE DATABASE {BasePg}", cn) : cm.ExecuteNonQuery() : End Using
        End Using
        pg.Database = BasePg
        Using cn As New NpgsqlConnection(pg.ConnectionString)
            cn.Open()
            Dim sql = "CREATE EXTENSION citext; CREATE EXTENSION unaccent; CREATE EXTENSION pg_trgm; CREATE SCHEMA emp01; CREATE SCHEMA global; " &
                      "SET search_path=emp01,global,public; " & IO.File.ReadAllText(IO.Path.Combine(Raiz(), "database", "pg", "esquema_postgres.sql")) &
                      "; INSERT INTO sis_empresa_configuracion (id, nombre) VALUES (1, 'Vacia')"
            Using cm As New NpgsqlCommand(sql, cn) : cm.ExecuteNonQuery() : End Using
        End Using
        Usar()

        Dim my As New MySqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_MYSQL"))
        Using cn As New MySqlConnection(my.ConnectionString)
            cn.Open()
            Using cm As New MySqlCommand($"DROP DATABASE IF EXISTS {BaseMy}; CREATE DATABASE {BaseMy}; USE {BaseMy}; " &
                                         IO.File.ReadAllText(IO.Path.Combine(Raiz(), "tests", "TELTAREL.Tests", "checador", "checador_mariadb.sql")), cn)
                cm.ExecuteNonQuery()
            End Using
        End Using
        ImportacionChecadorPos.GuardarConexionChecador(New ConexionChecadorDTO With {
            .Server = my.Server, .Puerto = CInt(my.Port), .Usuario = my.UserID, .Password = my.Password, .BaseDatos = BaseMy})
        Return True
    End Function

    ' Other test classes point Conexion elsewhere: each test points it back at this base.
    Public Sub New()
        Assert.True(Preparado)
        Usar()
    End Sub

    Private Shared Sub Usar()
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        Conexion.ConfigurarComoServidor()
        Conexion.Server = pg.Host : Conexion.Puerto = CStr(pg.Port) : Conexion.Usuario = pg.Username
        Conexion.Password = pg.Password : Conexion.BaseDatos = BasePg : Conexion.EsquemaEmpresa = "emp01"
    End Sub

    Private Shared Function Contar(sql As String) As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand(sql, cn)
                Return Convert.ToInt64(cm.ExecuteScalar())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub ProbarConexion_ReconoceElChecadorYDaElErrorDeClaveMala()
        Dim buena = ImportacionChecadorPos.ObtenerConexionChecador()
        Dim r = ImportacionChecadorPos.ProbarConexion(buena)
        Assert.True(r.Exitoso, r.Mensaje)
        Assert.Equal($"Conexion correcta. 10 tablas en '{BaseMy}'.", r.Mensaje)
        buena.Password &= "x"
        r = ImportacionChecadorPos.ProbarConexion(buena)
        Assert.False(r.Exitoso)
        Assert.StartsWith("No fue posible conectar: ", r.Mensaje)
    End Sub

    <Fact>
    Public Sub Analizar_MapeaCadaTablaContraElEsquemaDeLaEmpresa()
        Dim a = ImportacionChecadorPos.Analizar()
        Assert.True(a.Exitoso, a.Mensaje)
        Assert.True(a.PuedeImportar)
        Assert.Equal("Abarrotes Prueba", a.Empresa)
        Assert.Equal(10, a.Tablas.Where(Function(t) t.Listo).Count())
        Assert.Equal(3, a.Tablas.Single(Function(t) t.TablaOrigen = "checadas").FilasOrigen)
    End Sub

    <Fact>
    Public Sub Importar_SimulaSinEscribirYLuegoCopiaUnaSolaVez()
        Dim s = CopiaChecadorPos.Importar(New OpcionesImportacionChecadorDTO())
        Assert.True(s.Exitoso AndAlso s.Simulado, s.Mensaje)
        Assert.Equal(0, Contar("SELECT count(*) FROM nom_empleados"))
        Dim r = CopiaChecadorPos.Importar(New OpcionesImportacionChecadorDTO With {.Simular = False})
        Assert.True(r.Exitoso, r.Mensaje)
        Assert.Equal(3, Contar("SELECT count(*) FROM emp01.chk_checadas WHERE numero_checada IN ('101','102')"))
        Assert.Equal(1, Contar("SELECT count(*) FROM nom_empleados WHERE numero_empleado='103' AND fecha_ingreso IS NULL"))
        Assert.Equal(2, Contar("SELECT count(*) FROM sis_usuarios WHERE usuario IN ('checador_admin','rh')"))
        Dim otra = CopiaChecadorPos.Importar(New OpcionesImportacionChecadorDTO With {.Simular = False})
        Assert.True(otra.Exitoso, otra.Mensaje)
        Assert.Equal(3, Contar("SELECT count(*) FROM nom_empleados"))
        Assert.Equal(2, Contar("SELECT count(*) FROM sis_usuarios"))
    End Sub
End Class

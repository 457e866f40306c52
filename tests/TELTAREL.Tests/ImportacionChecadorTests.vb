' End-to-end tests for the /api/importaciones/checador endpoints, which copy a checador MariaDB
' database into the server's PostgreSQL. ServidorDelChecador is the shared xUnit class fixture: it
' builds a uniquely named MariaDB database from checador_mariadb.sql and keeps the JSON connection
' body that every request sends. Each test posts that body to probar-conexion or conexion/guardar
' and then calls analizar or importar through Pedir. The tests check the results through the JSON
' replies and through Escalar counts on the server's tables.
Imports Xunit
Imports MySql.Data.MySqlClient
Imports TELTAREL

' 006 through the server: /api/importaciones/checador/* copies the checador's MySQL (MariaDB) into the
' server's PostgreSQL, as the panel's ImportarChecadorForm drives it.
' Needs TELTAREL_TEST_PG (PostgreSQL) and TELTAREL_TEST_MYSQL (MariaDB, a user that creates databases).
Public Class ServidorDelChecador
    Inherits ServidorDePrueba
    ''' <summary>
    ''' Shared and fixed once per run, so the message expected in ProbarConexion can name the same
    ''' database the fixture created.
    ''' </summary>
    Public Shared ReadOnly BaseMy As String = "checador_test_" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' JSON connection body posted as-is to the checador endpoints, built in the constructor.
    ''' </summary>
    Public ReadOnly Conexion As String

    Public Sub New()
        MyBase.New("teltarel_servidor_checador", New Dictionary(Of String, String))
        Dim my As New MySqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_MYSQL"))
        Using cn As New MySqlConnection(my.ConnectionString)
            cn.Open()
            ' One multi-statement command drops and recreates the database, switches to it, and
            ' then runs the seed script in it. Every fixture therefore starts from the same seeded
            ' data.
            Using cm As New MySqlCommand($"DROP DATABASE IF EXISTS {BaseMy}; CREATE DATABASE {BaseMy}; USE {BaseMy}; " &
                                         IO.File.ReadAllText(IO.Path.Combine(Raiz(), "tests", "TELTAREL.Tests", "checador", "checador_mariadb.sql")), cn)
                cm.ExecuteNonQuery()
            End Using
        End Using
        ' The property names are the shape the endpoints read. ProbarConexion edits the literal
        ' "Password":" text of this string, so the serialized form matters.
        Conexion = Text.Json.JsonSerializer.Serialize(New With {.Server = my.Server, .Puerto = CInt(my.Port), .Usuario = my.UserID, .Password = my.Password, .BaseDatos = BaseMy})
    End Sub

    ''' <summary>
    ''' CallerFilePath fills in this source file's own path, and two levels up from
    ''' tests/TELTAREL.Tests is the repository root.
    ''' </summary>
    Private Shared Function Raiz(<Runtime.CompilerServices.CallerFilePath> Optional fuente As String = "") As String
        Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(fuente), "..", ".."))
    End Function
End Class

Public Class ImportacionChecadorTests
    Implements IClassFixture(Of ServidorDelChecador)
    Private ReadOnly s As ServidorDelChecador

    Public Sub New(servidor As ServidorDelChecador)
        s = servidor
        ' Every test fails here, in the constructor, if the fixture's server did not come up.
        Assert.True(s.Listo)
    End Sub

    <Fact>
    Public Sub ProbarConexion_ReconoceElChecadorYDaElErrorDeClaveMala()
        Dim r = s.Pedir("POST", "/api/importaciones/checador/probar-conexion", s.Conexion)
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensaje").GetString())
        Assert.Equal($"Conexion correcta. 10 tablas en '{ServidorDelChecador.BaseMy}'.", r.GetProperty("mensaje").GetString())
        ' Inserting x right after the opening quote prepends it to the real password, so the same
        ' server rejects the login.
        r = s.Pedir("POST", "/api/importaciones/checador/probar-conexion", s.Conexion.Replace("""Password"":""", """Password"":""x"))
        Assert.False(r.GetProperty("exitoso").GetBoolean())
        Assert.StartsWith("No fue posible conectar: ", r.GetProperty("mensaje").GetString())
    End Sub

    <Fact>
    Public Sub Analizar_MapeaCadaTablaContraElEsquemaDeLaEmpresa()
        ' The analizar GET carries no body, so it reads the saved connection. Test order is not
        ' fixed, so each test that needs the connection saves it itself.
        s.Pedir("POST", "/api/importaciones/checador/conexion/guardar", s.Conexion)
        Dim a = s.Pedir("GET", "/api/importaciones/checador/analizar")
        Assert.True(a.GetProperty("exitoso").GetBoolean(), a.GetProperty("mensaje").GetString())
        Assert.True(a.GetProperty("puedeImportar").GetBoolean())
        Assert.Equal("Abarrotes Prueba", a.GetProperty("empresa").GetString())
        Dim tablas = a.GetProperty("tablas").EnumerateArray().ToList()
        Assert.Equal(10, tablas.Where(Function(t) t.GetProperty("listo").GetBoolean()).Count())
        Assert.Equal(3, tablas.Single(Function(t) t.GetProperty("tablaOrigen").GetString() = "checadas").GetProperty("filasOrigen").GetInt64())
    End Sub

    <Fact>
    Public Sub Importar_SimulaSinEscribirYLuegoCopiaUnaSolaVez()
        s.Pedir("POST", "/api/importaciones/checador/conexion/guardar", s.Conexion)
        ' The Boolean prints as True or False, and lowering it gives the JSON literal, for example
        ' {"Simular":true}.
        Dim importar = Function(simular As Boolean) s.Pedir("POST", "/api/importaciones/checador/importar", "{""Simular"":" & simular.ToString().ToLower() & "}")
        Dim r = importar(True)
        Assert.True(r.GetProperty("exitoso").GetBoolean() AndAlso r.GetProperty("simulado").GetBoolean(), r.GetProperty("mensaje").GetString())
        ' A simulated run must leave the target tables untouched.
        Assert.Equal(0, s.Escalar("SELECT count(*) FROM nom_empleados"))
        r = importar(False)
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensaje").GetString())
        Assert.Equal(3, s.Escalar("SELECT count(*) FROM chk_checadas WHERE numero_checada IN ('101','102')"))
        Assert.Equal(1, s.Escalar("SELECT count(*) FROM nom_empleados WHERE numero_empleado='103' AND fecha_ingreso IS NULL"))
        Dim usuarios = "SELECT count(*) FROM sis_usuarios WHERE usuario IN ('checador_admin','rh')"
        Assert.Equal(2, s.Escalar(usuarios))
        ' A second real import on the same data must not duplicate rows: the counts stay at 3
        ' employees and 2 users.
        r = importar(False)
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensaje").GetString())
        Assert.Equal(3, s.Escalar("SELECT count(*) FROM nom_empleados"))
        Assert.Equal(2, s.Escalar(usuarios))
    End Sub
End Class

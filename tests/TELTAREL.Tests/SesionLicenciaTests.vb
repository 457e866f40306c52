' Integration tests for licensing, the per-flow session context, API token storage, live
' permission changes, a second company schema, and imports from an external PostgreSQL source.
' Most tests create a fresh database name with BaseNueva, which can also repoint the static
' Conexion settings. SistemaBootstrap.AsegurarBase then builds the schema before the code under
' test runs. Conexion and Sesion are shared static state, so each test sets what it needs before
' use. The class fixture ServidorDeSesiones starts the built server once for the class; the HTTP
' tests talk to it and return early when it is not Listo.
Imports System.Net
Imports System.Net.Http
Imports Npgsql
Imports Xunit
Imports TELTAREL

Public Class SesionLicenciaTests
    Implements IClassFixture(Of ServidorDeSesiones)
    ''' <summary>
    ''' The one server fixture instance that xUnit shares across all tests of this class.
    ''' </summary>
    Private ReadOnly api As ServidorDeSesiones

    Public Sub New(servidor As ServidorDeSesiones)
        api = servidor
    End Sub

    ' Una base nueva propia de estas pruebas, en el PostgreSQL que da TELTAREL_TEST_PG; con
    ' apuntar, Conexion la usa.
    Private Shared Function BaseNueva(nombre As String, Optional apuntar As Boolean = True) As NpgsqlConnectionStringBuilder
        ' Without TELTAREL_TEST_PG it falls back to a local default server. Database is forced to
        ' postgres so the drop runs from the maintenance database, because a database cannot be
        ' dropped from a connection to itself.
        Dim cadena = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        If String.IsNullOrWhiteSpace(cadena) Then cadena = "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres"
        Dim b As New NpgsqlConnectionStringBuilder(cadena) With {.Database = "postgres"}
        Using cn As New NpgsqlConnection(b.ConnectionString)
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & nombre & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Pooled connections of the dropped database are dead.
        NpgsqlConnection.ClearAllPools()
        ' BaseNueva only drops the database. The returned builder names a database that does not
        ' exist yet: the tests either let AsegurarBase build it or create it explicitly.
        b.Database = nombre
        If apuntar Then
            Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
            Conexion.Password = b.Password : Conexion.BaseDatos = nombre : Conexion.EsquemaEmpresa = ""
            Conexion.ConfigurarComoServidor()
        End If
        Return b
    End Function

    <Fact>
    Public Sub InstalacionNueva_QuedaSinLicenciaEnCadaArranque_YNingunaLlaveSeFabrica()
        BaseNueva("teltarel_test_h005a")
        SistemaBootstrap.AsegurarBase()
        Assert.Equal("SIN_LICENCIA", LicenciaActivacionPos.Estado().Estado)
        ' The status is forgotten before each EstadoDelSistema call so the value read reflects
        ' this database, not a result kept from earlier.
        LicenciaEstadoPos.OlvidarEstado()
        Dim estado = LicenciaEstadoPos.EstadoDelSistema()
        Assert.Equal(LicenciaEstadoPos.SinLicencia, estado.Estado)
        Assert.False(estado.Opera)
        Assert.False(LicenciaPos.ObtenerTecho().Abierto)

        ' Another start and the re-adoption of the machine's licences neither lift it nor make a key.
        SistemaBootstrap.AsegurarBase()
        LicenciaPos.ReadoptarLicenciasDelEquipo()
        LicenciaEstadoPos.OlvidarEstado()
        Assert.Equal(LicenciaEstadoPos.SinLicencia, LicenciaEstadoPos.EstadoDelSistema().Estado)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Adds licence rows to companies holding a non-empty signature; 0 means no key exists
            ' in either place.
            Using cmd As New NpgsqlCommand("SELECT (SELECT COUNT(*) FROM sis_licencias) + (SELECT COUNT(*) FROM sis_empresa_configuracion WHERE COALESCE(licencia_firma,'') <> '')", cn)
                Assert.Equal(0L, Convert.ToInt64(cmd.ExecuteScalar()))
            End Using
            ' A session on it gets only the modules the system always has, none that is bought.
            Sesion.CargarPermisos(cn)
            Dim deVenta As New List(Of String)
            ' Modules whose contratacion is not INTERNO count as sellable, and COALESCE puts a
            ' null contratacion among them. NotEmpty stops the check from passing on an empty
            ' list.
            Using cmd As New NpgsqlCommand("SELECT codigo::text FROM sis_modulos WHERE COALESCE(contratacion,'') <> 'INTERNO'", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : deVenta.Add(dr.GetString(0)) : End While
                End Using
            End Using
            Assert.NotEmpty(deVenta)
            ' The module code is the assertion message, so a failure names the module that was
            ' granted.
            Assert.All(deVenta, Sub(m) Assert.False(Sesion.ModuloLicenciado(m), m))
        End Using
    End Sub

    <Fact>
    Public Async Function Sesion_CadaFlujoTieneSuContexto_YLosPermisosNoCargadosSeNiegan() As Task
        ' With one session per process turned off, each async flow keeps its own Sesion.Actual,
        ' which the Task.Run check relies on.
        Sesion.UnaSesionPorProceso = False
        Sesion.Actual = New ContextoSesion With {.UsuarioActualID = 7, .EmpresaActivaId = 1}
        ' The context set inside Task.Run is seen there (9) but does not flow back: the caller
        ' still reads 7 afterwards.
        Dim enOtroFlujo = Await Task.Run(Function()
                                             Sesion.Actual = New ContextoSesion With {.UsuarioActualID = 9}
                                             Return Sesion.UsuarioActualID
                                         End Function)
        Assert.Equal(9, enOtroFlujo)
        Assert.Equal(7, Sesion.UsuarioActualID)

        ' ComoOtraEmpresa switches company and schema only for the Using block and keeps the user.
        ' Disposing it restores company 1 and the empty schema.
        Using Sesion.ComoOtraEmpresa("emp02", 2, 0)
            Assert.Equal(2, Sesion.EmpresaActivaId)
            Assert.Equal("emp02", Sesion.EsquemaDeLaSesion)
            Assert.Equal(7, Sesion.UsuarioActualID)
        End Using
        Assert.Equal(1, Sesion.EmpresaActivaId)
        Assert.Equal("", Sesion.EsquemaDeLaSesion)

        ' An explicit True grants; an explicit False or a key never loaded denies.
        ' EsAdministradorPerfil grants even a key that was never loaded.
        Sesion.Permisos("frmVentas") = True
        Sesion.Permisos("frmCaja") = False
        Assert.True(Sesion.TienePermiso("frmVentas"))
        Assert.False(Sesion.TienePermiso("frmCaja"))
        Assert.False(Sesion.TienePermiso("frmOtro"))
        Sesion.EsAdministradorPerfil = True
        Assert.True(Sesion.TienePermiso("frmOtro"))
    End Function

    <Fact>
    Public Sub ApiTokens_ArchivoCortadoAMedias_NoSeSobrescribe()
        ' TELTAREL_DATOS points at a new folder so the token file is created there. Finally
        ' restores the previous value even when an assertion fails.
        Dim antes = Environment.GetEnvironmentVariable("TELTAREL_DATOS")
        Environment.SetEnvironmentVariable("TELTAREL_DATOS", Dispositivos.CarpetaNueva())
        Try
            ApiTokenServidor.Generar("uno")
            ApiTokenServidor.Generar("dos")
            ' A write cut off halfway leaves the file with part of its JSON.
            Dim cortado = IO.File.ReadAllText(ApiTokenServidor.Archivo)
            ' Halving the text, for example 300 characters down to 150, leaves JSON that no longer
            ' parses.
            cortado = cortado.Substring(0, cortado.Length \ 2)
            IO.File.WriteAllText(ApiTokenServidor.Archivo, cortado)
            ' Both writing calls must throw, and the file must still hold exactly the truncated
            ' text, so neither call replaced the damaged file with a new one.
            Assert.ThrowsAny(Of Exception)(Function() ApiTokenServidor.Generar("tres"))
            Assert.ThrowsAny(Of Exception)(Function() ApiTokenServidor.Revocar("x"))
            Assert.Equal(cortado, IO.File.ReadAllText(ApiTokenServidor.Archivo))
        Finally
            Environment.SetEnvironmentVariable("TELTAREL_DATOS", antes)
        End Try
    End Sub

    ''' <summary>The server keeps each token's permissions in memory: a profile that loses a screen takes
    ''' it from a user who is already logged in.</summary>
    <Fact>
    Public Sub Perfil_QueDejaUnPermisoSeLoQuitaAlUsuarioYaDentro()
        ' If the fixture server did not start, the test returns and counts as passed without
        ' checking anything.
        If Not api.Listo Then Return
        Dim formulario = api.Escalar("SELECT id FROM sis_formularios WHERE nombre_formulario = 'frmUsuarios'")
        ' guardarPerfil posts a profile holding one permission on frmUsuarios, with the permission
        ' passed as a raw JSON true or false. Id 0 creates the profile, and the returned id is
        ' reused to update the same one.
        Dim guardarPerfil = Function(id As Integer, permiso As String) api.Pedir("POST", "/api/perfiles/guardar", "{""Id"":" & id & ",""Codigo"":""CAPTURA"",""Descripcion"":""Captura"",""PantallaInicio"":""PRINCIPAL"",""EsAdministrador"":false,""Activo"":true," &
            """Permisos"":[{""FormularioId"":" & formulario & ",""Permiso"":" & permiso & "}]}").GetProperty("id").GetInt32()
        Dim perfil = guardarPerfil(0, "true")
        ' The new user is tied to that profile, so its token carries the profile's permissions.
        api.Pedir("POST", "/api/usuarios-admin/guardar", "{""Id"":0,""Nombre"":""Capturista"",""Usuario"":""captura"",""Password"":""Captura2026"",""Activo"":true,""SucursalId"":1,""PerfilId"":" & perfil & "}")
        Using http As New HttpClient()
            Dim token = api.Pedir("POST", "/api/sesion/login", "{""Usuario"":""captura"",""Password"":""Captura2026""}").GetProperty("token").GetString()
            http.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)
            ' While the permission is granted, the bearer-token request for the users grid must
            ' return OK.
            Assert.Equal(HttpStatusCode.OK, http.GetAsync(api.Url & "/api/usuarios-admin/grid").Result.StatusCode)
            guardarPerfil(perfil, "false")
            ' The server hears of the change by PostgreSQL's notice, which its listener reads a moment after the commit.
            Dim r = http.GetAsync(api.Url & "/api/usuarios-admin/grid").Result
            ' Polls up to 50 times at 100 ms, about 5 seconds, and stops as soon as the status is
            ' no longer OK. The assertion then requires Forbidden specifically.
            For intento = 1 To 50
                If r.StatusCode <> HttpStatusCode.OK Then Exit For
                Threading.Thread.Sleep(100)
                r = http.GetAsync(api.Url & "/api/usuarios-admin/grid").Result
            Next
            Assert.Equal(HttpStatusCode.Forbidden, r.StatusCode)
            Assert.Contains("No tienes permiso para administrar usuarios.", r.Content.ReadAsStringAsync().Result)
        End Using
    End Sub

    ''' <summary>A second company in the same base (--preparar-base --esquema hermana, as the sister-company jobs
    ''' make it) leaves the first one, in the shipped settings' schema, with its logins: a user saved by the admin and the admin.</summary>
    <Fact>
    Public Sub SegundaEmpresa_LaPrimeraConservaSusAccesos()
        ' The schema name is read from the shipped production settings, so the first company is
        ' set up in the schema those settings name.
        Dim esquema = Text.Json.Nodes.JsonNode.Parse(IO.File.ReadAllText(IO.Path.Combine(Dispositivos.Raiz(), "003_TELTAREL", "src", "appsettings.Production.json")))("Conexion")("Esquema").ToString()
        ' The settings hook writes that schema into the server's Conexion section. The test
        ' returns early if the server did not start.
        Using s As New ServidorDePrueba("teltarel_servidor_hermana", New Dictionary(Of String, String), Sub(c) c("Conexion")("Esquema") = esquema, copia:=True)
            If Not s.Listo Then Return
            ' A user saved through the admin API with profile 1 logs in before the second company
            ' exists.
            s.Pedir("POST", "/api/usuarios-admin/guardar", "{""Id"":0,""Nombre"":""Ana"",""Usuario"":""ana"",""Password"":""Ana2026x"",""Activo"":true,""SucursalId"":1,""PerfilId"":1}")
            s.Pedir("POST", "/api/sesion/login", "{""Usuario"":""ana"",""Password"":""Ana2026x""}")
            ' What TELTAREL.Server --preparar-base --esquema hermana does to the base.
            Dim b As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
            ' The static Conexion is repointed at the server's database with EsquemaEmpresa
            ' hermana, so AsegurarBase prepares the second schema in that same database.
            Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
            Conexion.Password = b.Password : Conexion.BaseDatos = "teltarel_servidor_hermana" : Conexion.EsquemaEmpresa = "hermana"
            Conexion.ConfigurarComoServidor()
            SistemaBootstrap.AsegurarBase()
            ' Both logins are repeated after the second company is prepared; these requests are
            ' the test's only checks.
            s.Pedir("POST", "/api/sesion/login", "{""Usuario"":""ana"",""Password"":""Ana2026x""}")
            s.Pedir("POST", "/api/sesion/login", "{""Usuario"":""admin"",""Password"":""TeltaRel2026""}")
        End Using
    End Sub

    <Fact>
    Public Sub RutinaKepler_CopiaSuCatalogoYAlRepetirseNoDuplica()
        Dim b = BaseNueva("teltarel_test_h005a_imp")
        SistemaBootstrap.AsegurarBase()
        ' The licensed modules are applied to the new database before the import routines run.
        AdminSistemaPos.AplicarModulosLicenciados()
        ' Kepler's database: the SAT countries and two customers of its k95 schema.
        Dim kepler = BaseNueva("teltarel_test_h005a_k95", False)
        ' The builder's database is swapped for postgres so the source database can be created
        ' from the maintenance database.
        Using cn As New NpgsqlConnection(kepler.ConnectionString.Replace("Database=teltarel_test_h005a_k95", "Database=postgres"))
            cn.Open()
            Using cmd As New NpgsqlCommand("CREATE DATABASE teltarel_test_h005a_k95", cn) : cmd.ExecuteNonQuery() : End Using
        End Using
        Using cn As New NpgsqlConnection(kepler.ConnectionString)
            cn.Open()
            ' The source rows carry trailing spaces and an empty name. Per the expected string
            ' below, 'C1 ' must arrive as C1, 'Pais de prueba ' without its space, and the
            ' empty-named C2 as Cliente C2.
            Using cmd As New NpgsqlCommand("CREATE SCHEMA k95;
                CREATE TABLE k95.kdfe33satpais (c1 text, c2 text, c6 text); INSERT INTO k95.kdfe33satpais VALUES ('ZZX', 'Pais de prueba ', 'X');
                CREATE TABLE k95.kdud (c2 text, c3 text, c4 text, c5 text, c6 text, c7 text, c12 text);
                INSERT INTO k95.kdud VALUES ('C1 ', 'Ana', 'Calle 1', 'Centro', 'Culiacan', '555', NULL), ('C2', '', NULL, NULL, NULL, NULL, NULL)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The RP_PGADMIN import connection is read, pointed at the source database and saved, so
        ' EjecutarRutina reads from there.
        Dim conf = ImportacionesServerPos.ObtenerConexionImportacion("RP_PGADMIN")
        conf.Server = kepler.Host : conf.Puerto = kepler.Port : conf.Usuario = kepler.Username
        conf.Password = kepler.Password : conf.BaseDatos = "teltarel_test_h005a_k95"
        ImportacionesServerPos.GuardarConexion(conf)

        ' Each routine runs twice for company 1; the expected string lists each code once, so a
        ' second pass that added rows would fail it.
        For vez = 1 To 2
            For Each rutina In {"SAT_PAIS", "CLIENTES"}
                Dim r = ImportacionesServerPos.EjecutarRutina(rutina, 1)
                Assert.True(r.Exitoso, rutina & ": " & r.Mensaje)
            Next
        Next
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' string_agg ordered by text merges the country and customer results into one value,
            ' so a duplicate row or an untrimmed key changes the string.
            Using cmd As New NpgsqlCommand("SELECT string_agg(x, '|' ORDER BY x) FROM (
                SELECT clave || '=' || nombre x FROM cat_sat_pais WHERE clave = 'ZZX'
                UNION ALL SELECT codigo || '=' || nombre FROM cat_clientes WHERE empresa_id = 1 AND codigo IN ('C1', 'C2')) t", cn)
                Assert.Equal("C1=Ana|C2=Cliente C2|ZZX=Pais de prueba", Convert.ToString(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PolizasKepler_LaImportacionDeUnaEmpresaNoBorraLasDeOtra()
        BaseNueva("teltarel_test_h005a_pol")
        SistemaBootstrap.AsegurarBase()
        AdminSistemaPos.AplicarModulosLicenciados()
        Dim kepler = BaseNueva("teltarel_test_h005a_k95p", False)
        Using cn As New NpgsqlConnection(kepler.ConnectionString.Replace("Database=teltarel_test_h005a_k95p", "Database=postgres"))
            cn.Open()
            Using cmd As New NpgsqlCommand("CREATE DATABASE teltarel_test_h005a_k95p", cn) : cmd.ExecuteNonQuery() : End Using
        End Using
        ' Entry 1 is branch S1's (company 1), entry 2 is branch S2's (company 2).
        Using cn As New NpgsqlConnection(kepler.ConnectionString)
            cn.Open()
            ' Two accounts and two two-line entries, amounts 10 for entry 1 and 20 for entry 2,
            ' with c14 naming the branch each belongs to.
            Using cmd As New NpgsqlCommand("CREATE SCHEMA k95; CREATE TABLE k95.kdc101 (c1 text, c2 text); INSERT INTO k95.kdc101 VALUES ('100', 'Caja'), ('200', 'Proveedores');
                CREATE TABLE k95.kdc22601 (c1 int, c2 date, c3 text, c4 text, c5 numeric, c6 text, c8 text, c9 numeric, c14 text);
                INSERT INTO k95.kdc22601 VALUES (1, '2026-01-05', '100', 'C', 10, 'a', 'D', 0, 'S1'), (1, '2026-01-05', '200', 'A', 10, 'a', 'D', 0, 'S1'),
                (2, '2026-01-06', '100', 'C', 20, 'b', 'D', 0, 'S2'), (2, '2026-01-06', '200', 'A', 20, 'b', 'D', 0, 'S2')", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Dim conf = ImportacionesServerPos.ObtenerConexionImportacion("RP_PGADMIN")
        conf.Server = kepler.Host : conf.Puerto = kepler.Port : conf.Usuario = kepler.Username
        conf.Password = kepler.Password : conf.BaseDatos = "teltarel_test_h005a_k95p"
        ImportacionesServerPos.GuardarConexion(conf)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' These equivalences map company 1 to S1 and company 2 to S2, so each company's import
            ' picks its own entry.
            Using cmd As New NpgsqlCommand("INSERT INTO kep_equivalencias (entidad, empresa_id, clave_kepler) VALUES ('EMPRESA', 1, 'S1'), ('EMPRESA', 2, 'S2')", cn) : cmd.ExecuteNonQuery() : End Using
        End Using

        ' Importing company 1, then 2, then 1 again checks that a repeat import for one company
        ' neither removes the other's entry nor duplicates its own.
        For Each empresa In {1, 2, 1}
            For Each rutina In {"CUENTAS_CONTABLES", "POLIZAS_CONTABLES"}
                Dim r = ImportacionesServerPos.EjecutarRutina(rutina, empresa)
                Assert.True(r.Exitoso, rutina & ": " & r.Mensaje)
            Next
        Next
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Sums cargo per imported entry: 1=10|2=20 means each entry exists exactly once, with
            ' a total charge of 10 and 20.
            Using cmd As New NpgsqlCommand("SELECT string_agg(p.origen_id || '=' || (SELECT SUM(cargo) FROM tes_polizas_detalle WHERE poliza_id = p.id)::int, '|' ORDER BY p.origen_id) FROM tes_polizas p WHERE origen_modulo = 'KEPLER'", cn)
                Assert.Equal("1=10|2=20", Convert.ToString(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

End Class

''' <summary>The built server on a database of its own, for the session tests.</summary>
Public Class ServidorDeSesiones
    Inherits ServidorDePrueba
    ''' <summary>
    ''' Starts the server on database teltarel_servidor_sesiones with no extra settings, once for
    ''' the whole SesionLicenciaTests class.
    ''' </summary>
    Public Sub New()
        MyBase.New("teltarel_servidor_sesiones", New Dictionary(Of String, String))
    End Sub
End Class

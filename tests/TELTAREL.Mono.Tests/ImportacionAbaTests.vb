' Starts a private copy of the built server for the panel tests and runs the ABA import through
' it. ServidorDelPanel copies the server folder to a temporary directory and points its settings
' at a uniquely named PostgreSQL database and a free loopback port. It then launches the server
' and waits for its health endpoint. Tests read that database through Consultar, and Dispose kills
' the process, drops the database and deletes the copy. ImportacionAbaTests builds a fake .mdb
' made of one CSV per table and puts replacement mdb-tables/mdb-export scripts on PATH. It then
' drives the importer either directly through ImportacionAba or through Programa.Main, with the
' fixture's port appended.
Imports System.Net
Imports System.Text.Json.Nodes
Imports Npgsql
Imports TELTAREL.Panel

''' <summary>
''' El servidor construido (003) en una copia de su carpeta, con una base nueva y un puerto libre de
''' 127.0.0.1; el panel lo encuentra por la llave que el servidor deja en TELTAREL_DATOS.
''' </summary>
Public Class ServidorDelPanel
    Implements IDisposable

    ''' <summary>
    ''' Twelve hex characters of a new GUID make the name unique per fixture, so runs sharing one
    ''' PostgreSQL instance do not drop each other's databases.
    ''' </summary>
    Public ReadOnly Base As String = "teltarel_pruebas_panel_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    Public ReadOnly Puerto As Integer
    Public ReadOnly Carpeta As String
    Private ReadOnly cadena As String
    Private ReadOnly proceso As Process

    Public Sub New()
        ' servidor.txt next to the test binaries holds the path of the built server; only its
        ' directory is used, as the root of the copy.
        Dim origen = Path.GetDirectoryName(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "servidor.txt")).Trim())
        carpeta = Path.Combine(Path.GetTempPath(), "teltarel-panel-" & Guid.NewGuid().ToString("N"))
        For Each f In Directory.GetFiles(origen, "*", SearchOption.AllDirectories)
            ' Cutting the source prefix plus one separator keeps each file's relative path under
            ' the new folder.
            Dim destino = Path.Combine(carpeta, f.Substring(origen.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(destino))
            File.Copy(f, destino)
        Next
        Dim ruta = Path.Combine(carpeta, "appsettings.Production.json")
        Dim cfg = JsonNode.Parse(File.ReadAllText(ruta))
        ' The copied settings get this fixture's database name; the file itself is written inside
        ' the retry loop, together with the chosen port.
        cfg("Conexion")("BaseDatos") = Base
        Dim c = cfg("Conexion")
        ' The connection string has no database name, because Consultar appends one: the same
        ' prefix reaches both the postgres maintenance database and the test database. With
        ' pooling off, each call opens and closes its own session.
        cadena = $"Host={c("Host")};Port={c("Puerto")};Username={c("Usuario")};Password={c("Password")};Pooling=false;Search Path={c("Esquema")},global,public;Database="
        ' Clears any leftover database with this name, so the run starts without one.
        Consultar("postgres", "DROP DATABASE IF EXISTS " & Base & " WITH (FORCE)")
        ' This is a process-wide variable, so every later test in the same process sees this
        ' copy's datos folder.
        Environment.SetEnvironmentVariable("TELTAREL_DATOS", Path.Combine(carpeta, "datos"))
        Dim log = Path.Combine(carpeta, "servidor.log")
        ' A port found free here may be taken by another socket before the server binds it (the schema takes
        ' seconds): then the server starts again on two others.
        For intento = 1 To 3
            ' Each attempt picks a new port and rewrites the settings before starting, so a retry
            ' never reuses the port that was just lost.
            Puerto = PuertoLibre()
            cfg("Kestrel")("Endpoints")("Http")("Url") = "http://127.0.0.1:" & Puerto
            File.WriteAllText(ruta, cfg.ToJsonString())
            ' Running through sh -c with exec sends the output to servidor.log in the copy's
            ' folder, while the process that was started becomes dotnet itself. That is why
            ' HasExited and Kill act on the server.
            Dim psi As New ProcessStartInfo("sh", "-c ""exec dotnet TELTAREL.Server.dll > servidor.log 2>&1""") With {.WorkingDirectory = carpeta, .UseShellExecute = False}
            ' The HTTPS port comes from a second free port and is passed through the environment
            ' rather than the settings file.
            psi.EnvironmentVariables("TELTAREL_PUERTO_HTTPS") = PuertoLibre().ToString()
            proceso = Process.Start(psi)
            ' Polls once a second for up to three minutes. The loop stops at the first health
            ' response that succeeds, or as soon as the process has exited.
            Dim limite = Date.Now.AddMinutes(3)
            Using cliente As New WebClient()
                Do
                    Threading.Thread.Sleep(1000)
                    If proceso.HasExited Then Exit Do
                    Try
                        cliente.DownloadString($"http://127.0.0.1:{Puerto}/api/sistema/salud")
                        Exit Do
                    Catch
                    End Try
                Loop While Date.Now < limite
            End Using
            If Not proceso.HasExited Then Exit For
            ' Only a failure to bind the address is retried. Any other early exit, or a third
            ' failed attempt, fails the fixture with the whole log in the exception message.
            If intento = 3 OrElse Not File.ReadAllText(log).Contains("address already in use") Then Throw New InvalidOperationException("El servidor termino al arrancar: " & File.ReadAllText(log))
        Next
    End Sub

    ''' <summary>
    ''' Binding port 0 lets the operating system pick a free port. The listener is stopped at once
    ''' so the server can take the port, which leaves the window described above.
    ''' </summary>
    Private Shared Function PuertoLibre() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>El primer valor de una consulta a la base de pruebas (o a otra base).</summary>
    Public Function Consultar(sql As String) As Object
        ' The public overload always targets the fixture's database; only the constructor and
        ' Dispose reach postgres through the private one.
        Return Consultar(Base, sql)
    End Function

    Private Function Consultar(baseDatos As String, sql As String) As Object
        Using cn As New NpgsqlConnection(cadena & baseDatos)
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                ' ExecuteScalar returns the first column of the first row and Nothing for
                ' statements without rows, so one helper serves SELECT, DDL and DML.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The process is killed only if it still runs, and the code waits for it to exit before
        ' the drop. WITH (FORCE) ends any sessions that remain.
        If Not proceso.HasExited Then proceso.Kill()
        proceso.WaitForExit()
        Consultar("postgres", "DROP DATABASE IF EXISTS " & Base & " WITH (FORCE)")
        Directory.Delete(carpeta, True)
    End Sub
End Class

' 004/005: the ABA (Access) import through the panel against the local server. No program here writes
' an .mdb, so mdbtools' mdb-tables/mdb-export are replaced on PATH by two scripts that serve each
' table as the CSV that mdb-export prints, kept in "<file>.d/<table>.csv".
Public Class ImportacionAbaTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        servidor = s
    End Sub

    ''' <summary>
    ''' Builds a fake ABA file: an empty ABA.mdb with a sibling ABA.mdb.d folder holding one CSV per
    ''' table, plus two shell scripts named like the mdbtools commands. The scripts are put first on
    ''' PATH so the importer runs them instead.
    ''' </summary>
    Private Shared Function ArchivoAba(tablas As Dictionary(Of String, String)) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "aba_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "bin"))
        File.WriteAllText(Path.Combine(dir, "bin", "mdb-tables"), "#!/bin/sh" & vbLf & "for a; do f=""$a""; done" & vbLf & "ls ""$f.d"" | sed 's/\.csv$//'" & vbLf)
        ' mdb-export takes the second-to-last argument as the file and the last as the table, and
        ' prints that table's CSV as stored.
        File.WriteAllText(Path.Combine(dir, "bin", "mdb-export"), "#!/bin/sh" & vbLf & "n=$#; eval f=\${$((n-1))}; eval t=\${$n}" & vbLf & "cat ""$f.d/$t.csv""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(dir, "bin", "mdb-tables") & " " & Path.Combine(dir, "bin", "mdb-export")).WaitForExit()
        ' Each call puts its own bin folder in front of PATH, so the scripts of the latest fake
        ' file are found first.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "bin") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim mdb = Path.Combine(dir, "ABA.mdb")
        File.WriteAllText(mdb, "")
        Directory.CreateDirectory(mdb & ".d")
        For Each t In tablas
            ' Single quotes in the test data become double quotes, so the tables can be written
            ' inside VB strings: 'A100' is stored as "A100".
            File.WriteAllText(Path.Combine(mdb & ".d", t.Key & ".csv"), t.Value.Replace("'", """"))
        Next
        Return mdb
    End Function

    ''' <summary>
    ''' Runs the panel's command line in this process with --puerto set to the fixture's server and
    ''' captures console output. Environment.ExitCode is read and then reset to 0, so a failing
    ''' command neither becomes the test host's exit code nor carries over into the next call.
    ''' </summary>
    Private Function Panel(ParamArray args As String()) As (Codigo As Integer, Salida As String)
        Dim salida As New StringWriter(), antes = Console.Out
        Console.SetOut(salida)
        Try
            Programa.Main(args.Concat({"--puerto", servidor.Puerto.ToString()}).ToArray())
        Finally
            Console.SetOut(antes)
        End Try
        Dim codigo = Environment.ExitCode
        Environment.ExitCode = 0
        Return (codigo, salida.ToString())
    End Function

    <Fact>
    Public Sub ImportarAccess_UneEtiquetasTiraLaBasuraYCuadraAlmacenesYExistencias()
        ' Three products: A100 and A100B share IdUnico U1, which makes them two labels of one
        ' article, and Z900 has no sales and an old last movement. Existences spread A100 over
        ' GRAL and BOD1.
        Dim mdb = ArchivoAba(New Dictionary(Of String, String) From {
            {"Productos", "Codigo,Descripcion,IdUnico,Costo,Precio1,Precio2,Precio3,Precio4,Precio5,Vendido,UltimoMovimiento" & vbLf &
                "'A100','Tornillo',U1,2.5,5,4.5,4,3.8,3.5,120,'" & Date.Today.ToString("yyyy-MM-dd") & " 00:00:00'" & vbLf &
                "'A100B','Tornillo (otra etiqueta)',U1,2.5,5.2,4.6,4,3.8,3.5,10," & vbLf &
                "'Z900','Dormido',U3,1,2,2,2,2,2,0,'2019-01-01 00:00:00'" & vbLf},
            {"INV_Almacenes", "Codigo,Nombre" & vbLf & "'GRAL','General'" & vbLf & "'BOD1','Bodega'" & vbLf},
            {"Existencias", "Codigo,Almacen,Existencia" & vbLf & "'A100','GRAL',50" & vbLf & "'A100B','GRAL',10" & vbLf & "'A100','BOD1',3" & vbLf & "'Z900','GRAL',1" & vbLf}})
        ' The same calls as ImportarAccessForm.Correr, with the suggested decisions.
        Dim importacion As New ImportacionAba(New PanelApi(servidor.Puerto, "", 1), 1, mdb, "ABA.mdb", "", 50D, 12, True)
        Dim analisis = importacion.Analizar()
        ' The analysis asks for a warehouse decision, and the server's existing warehouse is ALM1.
        Assert.True(analisis.PideAlmacen)
        Assert.Equal("ALM1", analisis.AlmacenExistente.Codigo)
        Dim decisiones = ImportacionAba.DecisionesSugeridas(analisis)
        ' The suggested decision makes ABA's GRAL the main warehouse.
        Assert.Equal("GRAL", decisiones.AlmacenPrincipal)
        Dim errores = importacion.Aplicar(analisis, decisiones)
        Assert.Empty(errores)
        Assert.StartsWith("Ejecucion guardada", importacion.GuardarEjecucion(analisis, errores))

        ' Only one article remains for the three codes: the two U1 labels are merged and Z900 is
        ' dropped.
        Assert.Equal(1L, servidor.Consultar("SELECT COUNT(*) FROM cat_articulos WHERE codigo IN ('A100','A100B','Z900')"))
        ' The warehouse row with id 1 ends up carrying ABA's GRAL code.
        Assert.Equal("GRAL", servidor.Consultar("SELECT codigo::text FROM cat_almacenes WHERE id=1"))
        ' A100 in GRAL holds 50 of its own plus 10 from the merged A100B label: 60.
        Assert.Equal(60D, Convert.ToDecimal(servidor.Consultar("SELECT e.existencia FROM cat_existencias_articulo e JOIN cat_articulos a ON a.id=e.articulo_id JOIN cat_almacenes w ON w.id=e.almacen_id WHERE a.codigo='A100' AND w.codigo='GRAL'")))
        ' BOD1 keeps its own 3 units, separate from GRAL.
        Assert.Equal(3D, Convert.ToDecimal(servidor.Consultar("SELECT e.existencia FROM cat_existencias_articulo e JOIN cat_articulos a ON a.id=e.articulo_id JOIN cat_almacenes w ON w.id=e.almacen_id WHERE a.codigo='A100' AND w.codigo='BOD1'")))
        Assert.Equal(1L, servidor.Consultar("SELECT COUNT(*) FROM sis_importaciones_ejecuciones WHERE origen='ABA' AND exitosa"))
    End Sub

    <Fact>
    Public Sub FotosAba_PoneLaImagenQueAbaLeDaAlArticulo()
        ' FLETE points at a file laid out below; PAGO points at a file that is never written.
        Dim mdb = ArchivoAba(New Dictionary(Of String, String) From {
            {"Productos", "Codigo,Descripcion,Imagen" & vbLf & "'FLETE','Flete','fotos\flete.png'" & vbLf & "'PAGO','Pago','no-esta.png'" & vbLf}})
        Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(mdb), "Imagen", "fotos"))
        ' Seven bytes are written, matching the length of imagen_contenido asserted below. The
        ' Imagen value is looked up under an Imagen folder beside the .mdb.
        File.WriteAllBytes(Path.Combine(Path.GetDirectoryName(mdb), "Imagen", "fotos", "flete.png"), {137, 80, 78, 71, 1, 2, 3})
        Dim r = Panel("--fotos-aba", mdb)
        Assert.True(r.Codigo = 0, r.Salida)
        ' One of two photos is set and one is counted as having no file (PAGO).
        Assert.Contains("1 de 2 fotos puestas, 1 sin archivo", r.Salida)
        Assert.Equal(7, servidor.Consultar("SELECT length(imagen_contenido) FROM cat_articulos WHERE codigo='FLETE'"))
    End Sub

    <Fact>
    Public Sub ExistenciasAba_VistaPreviaNoEscribeYAplicarLlevaLaExistenciaAAba()
        ' E300 is created through the API first, so the ABA run only has stock to bring.
        Call New PanelApi(servidor.Puerto, "", 1).Postear(Of Object)("/api/articulos/guardar", New ArticuloGuardarDTO With {
            .EmpresaId = 1, .Codigo = "E300", .Descripcion = "Tuerca", .Precio1 = 3, .FactorConversion = 1, .Activo = True})
        Dim mdb = ArchivoAba(New Dictionary(Of String, String) From {
            {"Productos", "Codigo,Descripcion" & vbLf & "'E300','Tuerca'" & vbLf},
            {"Existencias", "Codigo,Almacen,Existencia" & vbLf & "'E300','" & servidor.Consultar("SELECT codigo::text FROM cat_almacenes WHERE id=1").ToString() & "',4" & vbLf}})
        ' COALESCE turns "no existence row" into 0 for the preview check.
        Dim consulta = "SELECT COALESCE(SUM(existencia),0) FROM cat_existencias_articulo e JOIN cat_articulos a ON a.id=e.articulo_id WHERE a.codigo='E300' AND e.almacen_id=1"
        Dim r = Panel("--existencias-aba", mdb)
        Assert.True(r.Codigo = 0, r.Salida)
        Assert.Contains("Vista previa", r.Salida)
        Assert.Equal(0D, Convert.ToDecimal(servidor.Consultar(consulta)))
        ' The same run with --aplicar must write the 4 units into warehouse 1.
        r = Panel("--existencias-aba", mdb, "--aplicar")
        Assert.True(r.Codigo = 0, r.Salida)
        Assert.True(Convert.ToDecimal(servidor.Consultar(consulta)) = 4D, r.Salida)
    End Sub
End Class

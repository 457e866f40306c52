' Starts the built server the way it is normally run and lends it to the tests as a class fixture.
' ServidorEnMarcha copies the server's folder (found through servidor.txt) to a temp folder. It
' rewrites appsettings.Production.json there for a fixed test database and a free loopback port.
' It drops that database, launches dotnet and waits for the health route. Tests talk to it through
' Enviar (HTTP, with an optional bearer token), Sesion/Entrar (login), Correr (command-line jobs)
' and Conectar (direct SQL). All the tests in a class share one server and one database, so they
' use their own codes and restore any rows they change.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Npgsql
Imports Xunit

''' <summary>
''' El servidor construido (003), corriendo como lo arranca el README: una copia de su carpeta con
''' su appsettings.Production.json apuntado a una base nueva y a un puerto libre de 127.0.0.1.
''' </summary>
Public Class ServidorEnMarcha
    Implements IDisposable

    ''' <summary>
    ''' Every fixture uses this one name and drops it on start.
    ''' </summary>
    Public Const Base As String = "teltarel_pruebas_servidor"
    Public ReadOnly Carpeta As String
    Public ReadOnly Url As String
    Private ReadOnly proceso As Process
    Private ReadOnly conexion As JsonNode
    Private ReadOnly http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(120)}

    Public Sub New()
        ' servidor.txt in the test output holds the path of the built server DLL. Its whole folder
        ' is copied.
        Dim dll = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "servidor.txt")).Trim()
        Carpeta = Path.Combine(Path.GetTempPath(), "teltarel-servidor-" & Guid.NewGuid().ToString("N"))
        ' Working on a copy keeps the changed settings, the data folder and the certificates away
        ' from the build output. The copy is deleted on Dispose.
        Copiar(Path.GetDirectoryName(dll), Carpeta)
        Url = "http://127.0.0.1:" & PuertoLibre()
        Dim ruta = Path.Combine(Carpeta, "appsettings.Production.json")
        Dim cfg = JsonNode.Parse(File.ReadAllText(ruta))
        ' Only the database name and the HTTP URL change. The rest of the Conexion section is kept
        ' and reused by Conectar.
        cfg("Conexion")("BaseDatos") = Base
        cfg("Kestrel")("Endpoints")("Http")("Url") = Url
        File.WriteAllText(ruta, cfg.ToJsonString())
        conexion = cfg("Conexion")
        ' The drop runs from the postgres database, since a database cannot be dropped by a
        ' session connected to it. FORCE ends any other sessions. The server then creates the
        ' database itself.
        Using cn = Conectar("postgres")
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & Base & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        proceso = Process.Start(Inicio())
        ' Polls the health route once per second for up to three minutes. It throws at once if the
        ' process exits, and swallows connection errors while the server is not yet listening.
        Dim limite = Date.Now.AddMinutes(3)
        Do
            Threading.Thread.Sleep(1000)
            If proceso.HasExited Then Throw New InvalidOperationException("El servidor termino al arrancar (codigo " & proceso.ExitCode & ").")
            Try
                If http.GetAsync(Url & "/api/sistema/salud").Result.IsSuccessStatusCode Then Exit Do
            Catch
            End Try
        Loop While Date.Now < limite
    End Sub

    ''' <summary>A connection to <paramref name="baseDatos"/> with the server's user and schema.</summary>
    Public Function Conectar(Optional baseDatos As String = Base) As NpgsqlConnection
        Dim c = conexion
        ' Search Path is set to the server's schema, so the tests' unqualified table names
        ' (sis_usuarios, cat_zonas, wha_cola) resolve there.
        Return New NpgsqlConnection($"Host={c("Host")};Port={c("Puerto")};Username={c("Usuario")};Password={c("Password")};Database={baseDatos};Search Path={c("Esquema")}")
    End Function

    Private Function Inicio(ParamArray args As String()) As ProcessStartInfo
        Dim psi As New ProcessStartInfo("dotnet") With {.WorkingDirectory = Carpeta, .UseShellExecute = False, .RedirectStandardOutput = True}
        ' The server DLL is run from the copy, with the copy as its working directory, so it reads
        ' the rewritten settings.
        psi.ArgumentList.Add(Path.Combine(Carpeta, "TELTAREL.Server.dll"))
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        ' The data folder lives inside the copy and is deleted with it.
        psi.Environment("TELTAREL_DATOS") = Path.Combine(Carpeta, "datos")
        ' Each start also gets its own free port for HTTPS.
        psi.Environment("TELTAREL_PUERTO_HTTPS") = PuertoLibre().ToString()
        Return psi
    End Function

    ''' <summary>Los trabajos de linea de comandos (--generar-token...): lo que imprimen.</summary>
    Public Function Correr(ParamArray args As String()) As String
        ' Runs a second server process with the given arguments, the same settings and the same
        ' database. It reads all of stdout before waiting for the exit.
        Using p = Process.Start(Inicio(args))
            Dim salida = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return salida
        End Using
    End Function

    Public Function Enviar(metodo As HttpMethod, ruta As String, Optional cuerpo As Object = Nothing, Optional token As String = Nothing) As (Codigo As Integer, Json As JsonNode)
        Using req As New HttpRequestMessage(metodo, Url & ruta)
            If cuerpo IsNot Nothing Then req.Content = New StringContent(JsonSerializer.Serialize(cuerpo), Encoding.UTF8, "application/json")
            If token IsNot Nothing Then req.Headers.Add("Authorization", "Bearer " & token)
            Using resp = http.SendAsync(req).Result
                Dim texto = resp.Content.ReadAsStringAsync().Result
                ' The body is parsed as JSON only when, after leading whitespace, it starts with {
                ' or [. Anything else, such as a plain-text error, gives Json = Nothing.
                Return (CInt(resp.StatusCode), If(texto.TrimStart().StartsWith("{") OrElse texto.TrimStart().StartsWith("["), JsonNode.Parse(texto), Nothing))
            End Using
        End Using
    End Function

    ''' <summary>Una sesion por papel: el login admite cinco intentos por minuto y por IP.</summary>
    Private tokens As New Dictionary(Of String, String)
    Public Function Sesion(usuario As String, clave As String) As String
        SyncLock tokens
            If Not tokens.ContainsKey(usuario) Then tokens(usuario) = Entrar(usuario, clave)
            Return tokens(usuario)
        End SyncLock
    End Function

    ''' <summary>
    ''' Always performs a new login, which counts toward the per-minute limit, and asserts a 200
    ''' status before reading the token.
    ''' </summary>
    Public Function Entrar(usuario As String, clave As String) As String
        Dim r = Enviar(HttpMethod.Post, "/api/sesion/login", New With {.usuario = usuario, .password = clave})
        Assert.Equal(200, r.Codigo)
        Return r.Json("token").ToString()
    End Function

    Private Shared Function PuertoLibre() As Integer
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Shared Sub Copiar(origen As String, destino As String)
        Directory.CreateDirectory(destino)
        ' Files are copied without overwrite, which works because the destination is a new
        ' GUID-named folder.
        For Each f In Directory.GetFiles(origen)
            File.Copy(f, Path.Combine(destino, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(origen)
            ' Skips every folder named logs, at any depth.
            If Path.GetFileName(d) <> "logs" Then Copiar(d, Path.Combine(destino, Path.GetFileName(d)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Kill(True) ends the whole process tree. Any error during shutdown or deletion is
            ' swallowed, so Dispose never throws.
            If Not proceso.HasExited Then proceso.Kill(True)
            proceso.WaitForExit(10000)
            Directory.Delete(Carpeta, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>Los trabajos del servidor por sus rutas, con la base que el propio servidor crea.</summary>
Public Class ServidorTests
    Implements IClassFixture(Of ServidorEnMarcha)

    Private ReadOnly s As ServidorEnMarcha

    Public Sub New(servidor As ServidorEnMarcha)
        s = servidor
    End Sub

    <Fact>
    Public Sub Salud_LaBaseNuevaQuedaLista_YSinLicencia()
        ' The health route is called without a token.
        Dim r = s.Enviar(HttpMethod.Get, "/api/sistema/salud")
        Assert.Equal(200, r.Codigo)
        Assert.Equal("activo", r.Json("estado").ToString())
        Assert.True(r.Json("bdAlcanzable").GetValue(Of Boolean)())
        Assert.Equal(ServidorEnMarcha.Base, r.Json("baseDatos").ToString())
        ' A freshly created database has no license.
        Assert.Equal("SIN_LICENCIA", r.Json("licencia").ToString())
    End Sub

    <Fact>
    Public Sub Login_ElAdminDeFabricaEntra_YConOtraClaveNo()
        ' Entrar, not Sesion, so the login itself is exercised and not the cached token.
        Assert.False(String.IsNullOrWhiteSpace(s.Entrar("admin", "TeltaRel2026")))
        Assert.Equal(401, s.Enviar(HttpMethod.Post, "/api/sesion/login", New With {.usuario = "admin", .password = "otra"}).Codigo)
    End Sub

    <Fact>
    Public Sub LicenciaDemo_SeOtorgaUnaSolaVezPorModulo()
        Dim token = s.Sesion("admin", "TeltaRel2026")
        ' Both requests are identical: the PRODUCCION module for 30 days.
        Dim pedir = Function() s.Enviar(HttpMethod.Post, "/api/sistema/licencia/demo", New With {.modulos = {"PRODUCCION"}, .dias = 30}, token)
        Dim primera = pedir()
        ' The trial mark also lives in the user's data folder: a machine that already tried the
        ' module is refused from the first request on.
        If Not primera.Json("exito").GetValue(Of Boolean)() Then Assert.Contains("Ya se probaron", primera.Json("mensaje").ToString())
        Dim segunda = pedir()
        Assert.False(segunda.Json("exito").GetValue(Of Boolean)())
        Assert.Contains("Ya se probaron", segunda.Json("mensaje").ToString())
    End Sub

    <Fact>
    Public Sub Catalogo_UnArticuloGuardadoSeEncuentra()
        Dim token = s.Sesion("admin", "TeltaRel2026")
        ' id 0 creates a new article. Codes start with SRV and are unique per test, since the
        ' database is shared.
        Dim g = s.Enviar(HttpMethod.Post, "/api/articulos/guardar", New With {.id = 0, .empresaId = 1, .codigo = "SRVCAT1", .descripcion = "Clavo de catalogo", .precio1 = 3.5D, .activo = True}, token)
        Assert.Equal(200, g.Codigo)
        Dim id = g.Json("id").GetValue(Of Integer)()
        Dim b = s.Enviar(HttpMethod.Get, "/api/articulos/buscar?filtro=Clavo%20de%20catalogo", Nothing, token)
        ' Each row in filas is an array: column 0 is the id and column 1 is the code.
        Assert.Contains(b.Json("filas").AsArray(), Function(f) f(0).GetValue(Of Integer)() = id AndAlso f(1).ToString() = "SRVCAT1")
    End Sub

    <Fact>
    Public Sub Venta_ConLaCajaAbiertaSeVendeYLaCajaCierra()
        Dim admin = s.Sesion("admin", "TeltaRel2026")
        Dim art = s.Enviar(HttpMethod.Post, "/api/articulos/guardar", New With {.id = 0, .empresaId = 1, .codigo = "SRVVTA1", .descripcion = "Tornillo de venta", .precio1 = 12.5D, .activo = True}, admin).Json("id").GetValue(Of Integer)()
        ' Stocks the article with 10 units at a cost of 5 through an IE0201 movement.
        Dim entrada = s.Enviar(HttpMethod.Post, "/api/inventario/movimiento", New With {.tipoDocumentoCodigo = "IE0201", .sucursalId = 1, .almacenId = 1, .usuarioId = 1,
            .lineas = {New With {.articuloId = art, .cantidad = 10D, .costoUnitario = 5D}}}, admin)
        Assert.Equal(200, entrada.Codigo)

        Dim caja = s.Sesion("caja", "caja")
        ' Opening the till needs a supervisor: the ficha from the supervisor's credentials for
        ' APERTURA_CAJA goes into the open request.
        Dim ficha = s.Enviar(HttpMethod.Post, "/api/sesion/autorizar-supervisor", New With {.usuario = "supervisor", .password = "supervisor", .operacion = "APERTURA_CAJA"}, caja).Json("ficha").ToString()
        Dim abrir = s.Enviar(HttpMethod.Post, "/api/caja/abrir", New With {.cajaId = 1, .sucursalId = 1, .usuarioId = 2, .fondoInicial = 100D, .ficha = ficha}, caja)
        Assert.Equal(200, abrir.Codigo)
        ' The opening's documentoId is the till session id that the sale and the close refer to.
        Dim turno = abrir.Json("documentoId").GetValue(Of Long)()

        ' 2 units at 12.5 make 25, paid with 50 received.
        Dim venta = s.Enviar(HttpMethod.Post, "/api/documentos/venta", New With {.tipoDocumentoCodigo = "VS0201", .sucursalId = 1, .almacenId = 1, .usuarioId = 2, .cajaSesionId = turno, .monedaId = 1,
            .lineas = {New With {.articuloId = art, .almacenId = 1, .cantidad = 2D, .precioUnitario = 12.5D}},
            .pagos = {New With {.formaPagoId = 1, .importe = 25D, .recibido = 50D}}, .intentoId = Guid.NewGuid().ToString()}, caja)
        Assert.Equal(200, venta.Codigo)
        Assert.True(venta.Json("documentoId").GetValue(Of Long)() > 0)
        Dim fila = s.Enviar(HttpMethod.Get, "/api/articulos/buscar?filtro=SRVVTA1", Nothing, admin).Json("filas").AsArray().First(Function(f) f(0).GetValue(Of Integer)() = art)
        ' Column 6 is the stock: 10 in minus 2 sold leaves 8.
        Assert.Equal(8D, fila(6).GetValue(Of Decimal)())

        ' Counted cash of 125 is the opening fund of 100 plus the sale of 25.
        Dim cerrar = s.Enviar(HttpMethod.Post, "/api/caja/cerrar", New With {.cajaSesionId = turno, .usuarioId = 2, .efectivoContado = 125D}, caja)
        Assert.Equal(200, cerrar.Codigo)
        ' Con el turno cerrado ya no se vende en el.
        Dim otra = s.Enviar(HttpMethod.Post, "/api/documentos/venta", New With {.tipoDocumentoCodigo = "VS0201", .sucursalId = 1, .almacenId = 1, .usuarioId = 2, .cajaSesionId = turno, .monedaId = 1,
            .lineas = {New With {.articuloId = art, .almacenId = 1, .cantidad = 1D, .precioUnitario = 12.5D}},
            .pagos = {New With {.formaPagoId = 1, .importe = 12.5D}}, .intentoId = Guid.NewGuid().ToString()}, caja)
        ' Any non-200 answer counts as the refusal.
        Assert.NotEqual(200, otra.Codigo)
    End Sub

    <Fact>
    Public Sub TicketDeArqueo_ElCajeroSinPermisoDeArqueoNoLoLee()
        Assert.Equal(403, s.Enviar(HttpMethod.Get, "/api/tickets/arqueo-caja/1", Nothing, s.Sesion("caja", "caja")).Codigo)
    End Sub

    <Fact>
    Public Sub Tokens_SeGeneranListanYRevocan()
        Dim generado = s.Correr("--generar-token", "pruebas")
        Assert.Contains("TOKEN (guardalo", generado)
        ' Splits the listing on LF and takes the first line for the token named pruebas. Its first
        ' space-separated field is the token id.
        Dim linea = s.Correr("--listar-tokens").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.Contains("pruebas"))
        Assert.Contains("vigente", linea)
        Dim id = linea.Split(" "c)(0)
        Assert.Contains("Revocado: " & id, s.Correr("--revocar-token", id))
        Assert.Contains("REVOCADO", s.Correr("--listar-tokens"))
        ' An id that does not exist gets a message and no revocation.
        Assert.Contains("No se encontro", s.Correr("--revocar-token", "noexiste"))
    End Sub

    <Fact>
    Public Sub TraspasoMarcarImpreso_ElCajeroSinPermisoDeTraspasosNo_YElAdminSi()
        ' The same request: the cashier gets 403 and the admin gets 200.
        Assert.Equal(403, s.Enviar(HttpMethod.Post, "/api/tickets/traspaso/1/marcar-impreso", Nothing, s.Sesion("caja", "caja")).Codigo)
        Assert.Equal(200, s.Enviar(HttpMethod.Post, "/api/tickets/traspaso/1/marcar-impreso", Nothing, s.Sesion("admin", "TeltaRel2026")).Codigo)
    End Sub

    <Fact>
    Public Sub ImprimirEnElServidor_SinPermisoQueImprimaNo_YConElSi()
        ' The cashier, left for a while without its profile, holds no permission that prints. The
        ' empty bodies print nothing: a caller let through gets 400 "No hay nada que imprimir".
        Dim caja = s.Sesion("caja", "caja")
        ' Sets the cashier's perfil_id and returns the previous value. The self-join row o holds
        ' the row as it was before the update, so RETURNING o.perfil_id gives the old id.
        Dim perfil = Function(valor As String) As Object
                         ' Pooled connections may be dead after a fixture dropped the database, so
                         ' the pools are emptied before connecting.
                         NpgsqlConnection.ClearAllPools()
                         Dim anterior As Object
                         Using cn = s.Conectar()
                             cn.Open()
                             Using cmd As New NpgsqlCommand("UPDATE sis_usuarios u SET perfil_id = " & valor & " FROM sis_usuarios o WHERE o.id = u.id AND u.usuario = 'caja' RETURNING o.perfil_id", cn)
                                 anterior = cmd.ExecuteScalar()
                             End Using
                         End Using
                         ' The session reloads its permissions once the server hears of the change.
                         For i = 1 To 50
                             ' Polls for up to 50 × 100 ms until the envio route's 403 matches the
                             ' change. It waits for 403 when the profile is removed, and for
                             ' anything else when it is restored.
                             If (s.Enviar(HttpMethod.Get, "/api/tickets/envio/0", Nothing, caja).Codigo = 403) = (valor = "NULL") Then Exit For
                             Threading.Thread.Sleep(100)
                         Next
                         Return anterior
                     End Function
        ' The original profile id is kept and restored in Finally, so the cashier's later tests
        ' keep their permissions even if an assert fails.
        Dim perfilCaja = perfil("NULL")
        Try
            Assert.Equal(403, s.Enviar(HttpMethod.Post, "/api/tickets/imprimir-texto", New With {.texto = ""}, caja).Codigo)
            Assert.Equal(403, s.Enviar(HttpMethod.Post, "/api/tickets/imprimir-pdf", New With {.pdfBase64 = ""}, caja).Codigo)
        Finally
            perfil(perfilCaja.ToString())
        End Try
        ' With the profile back, the empty bodies reach the handler and get 400.
        Assert.Equal(400, s.Enviar(HttpMethod.Post, "/api/tickets/imprimir-texto", New With {.texto = ""}, caja).Codigo)
        Assert.Equal(400, s.Enviar(HttpMethod.Post, "/api/tickets/imprimir-pdf", New With {.pdfBase64 = ""}, caja).Codigo)
        NpgsqlConnection.ClearAllPools()
    End Sub

    <Fact>
    Public Sub CertificadoLan_LaRaizGuardadaNoAbreConLaClaveFija()
        Dim pfx = Path.Combine(s.Carpeta, "certificados", "teltarel-raiz.pfx")
        Assert.True(File.Exists(pfx))
        ' Loading the stored root with the fixed password must throw a CryptographicException.
        Assert.ThrowsAny(Of Security.Cryptography.CryptographicException)(Function() Security.Cryptography.X509Certificates.X509CertificateLoader.LoadPkcs12FromFile(pfx, "teltarel"))
    End Sub

    <Fact>
    Public Sub CatalogoBaja_ElFiltroDeEmpresaEsElDeLaSesion()
        ' The cashier, given the zones permission, works in company 1: a zone of company 2 stays
        ' whatever company filter the request names, and a zone of company 1 is removed.
        Dim caja = s.Sesion("caja", "caja")
        Dim zonas As New List(Of Integer)
        ' Each fixture drops the database on start, which kills the pooled connections: none is kept.
        NpgsqlConnection.ClearAllPools()
        Using cn = s.Conectar()
            cn.Open()
            ' Grants the cashier open permission on the posZonas form, which is what makes
            ' cat_zonas appear in the cashier's simple catalogs.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_permisos(usuario_id, formulario_id, puede_abrir) SELECT u.id, f.id, true FROM sis_usuarios u, global.sis_formularios f WHERE u.usuario='caja' AND f.nombre_formulario='posZonas'", cn)
                cmd.ExecuteNonQuery()
            End Using
            ' Company 2 goes in first, so zonas(0) is company 2's zone (code SRVZ2) and zonas(1)
            ' is company 1's zone (SRVZ1).
            For Each empresa In {2, 1}
                Using cmd As New NpgsqlCommand("INSERT INTO cat_zonas(codigo, descripcion, empresa_id) VALUES ('SRVZ' || @e, 'Zona de pruebas', @e) RETURNING id", cn)
                    cmd.Parameters.AddWithValue("@e", empresa)
                    zonas.Add(CInt(cmd.ExecuteScalar()))
                End Using
            Next
        End Using
        ' The session reloads its permissions once the server hears of the change.
        For i = 1 To 50
            ' Waits for the reloaded permissions to list cat_zonas, polling up to 50 times at 100
            ' ms.
            If s.Enviar(HttpMethod.Get, "/api/catalogos/simples", Nothing, caja).Json.AsArray().Any(Function(c) c("tabla").ToString() = "cat_zonas") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' Both calls name a filter for company 2 and still return 200. The final query shows that
        ' zone 0 is left untouched.
        Assert.Equal(200, s.Enviar(HttpMethod.Post, "/api/catalogos/desactivar-lote", New With {.tabla = "cat_zonas", .ids = {zonas(0)}, .filtroEmpresa = " AND empresa_id=2"}, caja).Codigo)
        Assert.Equal(200, s.Enviar(HttpMethod.Post, "/api/catalogos/eliminar-o-baja", New With {.tabla = "cat_zonas", .id = zonas(0), .filtroEmpresa = " AND empresa_id=2"}, caja).Codigo)
        ' valor true means company 1's zone was removed.
        Assert.True(s.Enviar(HttpMethod.Post, "/api/catalogos/eliminar-o-baja", New With {.tabla = "cat_zonas", .id = zonas(1), .filtroEmpresa = " AND empresa_id=1"}, caja).Json("valor").GetValue(Of Boolean)())
        Using cn = s.Conectar()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT string_agg(id || ':' || activo, ',') FROM cat_zonas WHERE codigo LIKE 'SRVZ%'", cn)
                ' Only company 2's zone remains, still active. Company 1's row is gone, so the
                ' aggregate is just its "id:true".
                Assert.Equal(zonas(0) & ":true", cmd.ExecuteScalar().ToString())
            End Using
        End Using
        NpgsqlConnection.ClearAllPools()
    End Sub
End Class

' End-to-end tests drive a running server over HTTP and check licence activation, update install,
' cloud and local backup, document sending through the /api/kepler routes, and multi-site sync,
' each against helper processes on loopback ports. ServidorConPortales is the class fixture: it
' starts the licence and update portal processes first, then the server wired to their ports, and
' xUnit hands that one instance to every test of SitiosRespaldosTests. A test returns at once when
' the fixture built no server, which happens when TELTAREL_TEST_PG is unset or blank. Routes that
' need the panel header go through Panel, which reads panel.llave from the fixture's data folder
' on each call.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json
Imports Npgsql
Imports Xunit

''' <summary>The server with the licence portal and update portal stand-ins (stubs/licencias,
''' stubs/actualizaciones) on loopback, its own data folder (the panel key) and Kepler's web-service
''' user in its settings.</summary>
Public Class ServidorConPortales
    Implements IDisposable
    ''' <summary>
    ''' Stays Nothing when TELTAREL_TEST_PG is blank, and every server test checks that before doing
    ''' anything.
    ''' </summary>
    Public ReadOnly Servidor As ServidorDePrueba
    ''' <summary>
    ''' Handed to the server as TELTAREL_DATOS, which is why Panel looks for panel.llave in this
    ''' folder.
    ''' </summary>
    Public ReadOnly Datos As String = Dispositivos.CarpetaNueva()
    ''' <summary>
    ''' The update portal process is started with this folder, and the update test drops its package
    ''' archive here so the portal has something to offer.
    ''' </summary>
    Public ReadOnly Paquetes As String = Dispositivos.CarpetaNueva()
    ''' <summary>
    ''' Index 0 is the licence portal and index 1 the update portal; the constructor reads their
    ''' ports by index, so the order of the two Add calls matters.
    ''' </summary>
    Private ReadOnly portales As New List(Of Aparato)

    Public Sub New()
        ' Without the database variable nothing is started, Servidor stays Nothing and Dispose
        ' walks an empty list.
        If String.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")) Then Return
        ' Both portal processes must be running before the server is built, because their ports go
        ' into the server's environment.
        portales.Add(New Aparato("licencias/portal_licencias.py", Dispositivos.PuertoLibre()))
        portales.Add(New Aparato("actualizaciones/portal_actualizaciones.py", Dispositivos.PuertoLibre(), Paquetes))
        ' The settings callback adds a user and password section; the same pair is given to
        ' kepler/kepler.py in the document test, so the two sides agree.
        Servidor = New ServidorDePrueba("teltarel_sitios_respaldos", New Dictionary(Of String, String) From {
            {"TELTAREL_PORTAL_LICENCIAS", "http://127.0.0.1:" & portales(0).Puerto},
            {"TELTAREL_PORTAL", "http://127.0.0.1:" & portales(1).Puerto},
            {"TELTAREL_DATOS", Datos}},
            Sub(config) config("Kepler") = New Nodes.JsonObject From {{"Usuario", "pos"}, {"Password", "clave-kepler"}})
    End Sub

    ''' <summary>A call as the server's panel (the key it leaves in its data folder), raw answer.</summary>
    Public Function Panel(metodo As String, ruta As String, Optional cuerpo As String = Nothing) As HttpResponseMessage
        ' A new client per call; the response outlives the client, so its body is buffered before
        ' the Using block disposes the client.
        Using http As New HttpClient()
            Dim req As New HttpRequestMessage(New HttpMethod(metodo), Servidor.Url & ruta)
            ' The key is trimmed, so a trailing newline in the file never reaches the header.
            req.Headers.Add("X-TELTAREL-Panel", File.ReadAllText(Path.Combine(Datos, "panel.llave")).Trim())
            If cuerpo IsNot Nothing Then req.Content = New StringContent(cuerpo, Text.Encoding.UTF8, "application/json")
            Dim r = http.Send(req)
            ' Without this buffering, callers reading Content after the client is gone could fail.
            r.Content.LoadIntoBufferAsync().Wait()
            Return r
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Null-conditional because Servidor is Nothing when the database variable was unset.
        Servidor?.Dispose()
        portales.ForEach(Sub(p) p.Dispose())
    End Sub
End Class

' Licence portal, updates, cloud and local backup, Kepler and multi-site sync through the server's API.
<Collection("BaseDeDatos")>
Public Class SitiosRespaldosTests
    Implements IClassFixture(Of ServidorConPortales)
    ''' <summary>
    ''' Gives the tests Panel and the fixture's Datos and Paquetes folders.
    ''' </summary>
    Private ReadOnly f As ServidorConPortales
    Private ReadOnly s As ServidorDePrueba

    Public Sub New(fixture As ServidorConPortales)
        f = fixture
        s = fixture.Servidor
    End Sub

    <Fact>
    Public Sub Activacion_ElPortalLaRechazaYElSistemaSigueEnAviso()
        ' A silent return counts as a pass when no database was configured.
        If s Is Nothing Then Return
        ' The licence portal refuses the series, and the server passes the portal's reason back in
        ' accion.
        Dim r = s.Pedir("POST", "/api/sistema/licencia/activacion/activar", "{""Serie"":""TEL-2026-0001""}")
        Assert.Equal("Esa serie no tiene contrato de TELTAREL en el portal.", r.GetProperty("accion").GetString())
        Assert.NotEqual("CONFIRMADA", r.GetProperty("estado").GetString())
        ' The refused activation must leave the state the health route reports unchanged.
        Dim salud = s.Pedir("GET", "/api/sistema/salud")
        Assert.Equal("AVISO", salud.GetProperty("licenciaCandado").GetString())
        Assert.NotEqual("ACTIVO", salud.GetProperty("licencia").GetString())
        ' Only the request is made; its body is not checked.
        s.Pedir("GET", "/api/sistema/modulos")
    End Sub

    <Fact>
    Public Sub Actualizacion_ElPortalLaOfreceYSeInstala()
        If s Is Nothing Then Return
        Dim obra = Dispositivos.CarpetaNueva()
        Dim marca = Path.Combine(obra, "instalada.txt")
        ' The package holds a teltarel-linux folder whose instalar.sh only writes 3.800 into
        ' instalada.txt, so the file shows that the server really ran the installer.
        Directory.CreateDirectory(Path.Combine(obra, "teltarel-linux"))
        File.WriteAllText(Path.Combine(obra, "teltarel-linux", "instalar.sh"), "#!/bin/sh" & vbLf & "echo 3.800 > '" & marca & "'" & vbLf)
        ' Needs tar on the PATH; the archive name carries 3.800, the version the next request
        ' expects the portal to publish.
        Process.Start("tar", {"czf", Path.Combine(f.Paquetes, "TELTAREL-Servidor-Linux-3.800.tar.gz"), "-C", obra, "teltarel-linux"}).WaitForExit()
        Dim oferta = s.Pedir("GET", "/api/sistema/actualizacion")
        Assert.True(oferta.GetProperty("hay").GetBoolean())
        Assert.Equal("3.800", oferta.GetProperty("versionPublicada").GetString())
        Assert.True(s.Pedir("POST", "/api/sistema/actualizacion/instalar").GetProperty("exito").GetBoolean())
        ' The install runs on after the POST returns, so the marker is polled every 200 ms for up
        ' to 20 seconds; if it never appears, ReadAllText throws and the test fails.
        Dim limite = Date.Now.AddSeconds(20)
        While Not File.Exists(marca) AndAlso Date.Now < limite
            Threading.Thread.Sleep(200)
        End While
        Assert.Equal("3.800", File.ReadAllText(marca).Trim())
    End Sub

    <Fact>
    Public Sub RespaldoNube_SeSubeAlServicioYQuedaEnLaLista()
        If s Is Nothing Then Return
        ' Folder where the backup service process stores each upload it receives.
        Dim guardados = Dispositivos.CarpetaNueva()
        Dim puerto = Dispositivos.PuertoLibre()
        ' ServicioRespaldos.dll from the test output is run with dotnet, given its port and
        ' storage folder as arguments.
        Using servicio As New Aparato("dotnet", puerto, Path.Combine(AppContext.BaseDirectory, "ServicioRespaldos.dll"), CStr(puerto), guardados),
              http As New HttpClient()
            ' The service starts unpaid; the test pays it.
            http.PostAsync("http://127.0.0.1:" & puerto & "/stub/activar", Nothing).Result.EnsureSuccessStatusCode()
            ' Through the panel the server turns cloud backup on, points it at the service's port
            ' and sets the installation key.
            Assert.True(f.Panel("POST", "/api/admin/respaldo-nube/config", "{""Habilitado"":true,""ServicioUrl"":""http://127.0.0.1:" & puerto & """,""NuevaClave"":""clave-instalacion""}").IsSuccessStatusCode)
            ' Panel returns the raw response, so the JSON is parsed here; the message goes to
            ' Assert.True so a failure shows the server's reason.
            Dim hecho = JsonDocument.Parse(f.Panel("POST", "/api/admin/respaldo-nube/ejecutar").Content.ReadAsStringAsync().Result).RootElement
            Assert.True(hecho.GetProperty("exito").GetBoolean(), hecho.GetProperty("mensaje").GetString())
            Assert.Contains("Subido al servicio.", hecho.GetProperty("mensaje").GetString())
            ' Exactly one file must have reached the service.
            Dim subido = Assert.Single(Directory.GetFiles(guardados))
            ' PGDMP opens every PostgreSQL custom-format dump, so the upload is an actual database
            ' dump.
            Assert.Equal("PGDMP", Text.Encoding.ASCII.GetString(File.ReadAllBytes(subido), 0, 5))
            ' The log is searched as raw JSON text: it must name the stored file and hold an OK
            ' entry.
            Dim lista = s.Pedir("GET", "/api/admin/respaldo-nube/bitacora").GetRawText()
            Assert.Contains(Path.GetFileName(subido), lista)
            Assert.Contains("""OK""", lista)
        End Using
    End Sub

    <Fact>
    Public Sub RespaldoLocal_SeRestauraEnUnaBaseNueva()
        If s Is Nothing Then Return
        Dim destino = "teltarel_sitios_restaurada"
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        ' One builder is reused and only Database changes, so the same lambda runs admin
        ' statements on postgres and queries on the restored copy.
        Dim ejecutar = Function(baseDatos As String, sql As String)
                           pg.Database = baseDatos
                           Using cn As New NpgsqlConnection(pg.ConnectionString), cmd As New NpgsqlCommand(sql, cn)
                               cn.Open()
                               Return cmd.ExecuteScalar()
                           End Using
                       End Function
        ' Dropped first so a copy left by an earlier failed run cannot clash; WITH (FORCE) ends
        ' any sessions still connected to it.
        ejecutar("postgres", "DROP DATABASE IF EXISTS " & destino & " WITH (FORCE)")
        ' The backup comes back as bytes through the panel route and is posted back unchanged.
        Dim respaldo = f.Panel("GET", "/api/admin/respaldo")
        Assert.True(respaldo.IsSuccessStatusCode, respaldo.Content.ReadAsStringAsync().Result)
        Dim bytes = respaldo.Content.ReadAsByteArrayAsync().Result
        Using http As New HttpClient()
            ' Sent by hand rather than through Panel, because the body is binary and Panel only
            ' sends JSON text.
            Dim req As New HttpRequestMessage(HttpMethod.Post, s.Url & "/api/admin/restaurar?destino=" & destino) With {.Content = New ByteArrayContent(bytes)}
            req.Headers.Add("X-TELTAREL-Panel", File.ReadAllText(Path.Combine(f.Datos, "panel.llave")).Trim())
            Dim r = http.Send(req)
            Dim texto = r.Content.ReadAsStringAsync().Result
            Assert.True(r.IsSuccessStatusCode, texto)
            Assert.Equal(0, JsonDocument.Parse(texto).RootElement.GetProperty("errores").GetInt32())
        End Using
        ' The admin user at id 1 and a module count equal to the running server's show the copy
        ' matches its source.
        Assert.Equal("admin", CStr(ejecutar(destino, "SELECT usuario FROM sis_usuarios WHERE id=1")))
        Assert.Equal(s.Escalar("SELECT COUNT(*) FROM sis_modulos"), Convert.ToInt64(ejecutar(destino, "SELECT COUNT(*) FROM sis_modulos")))
        ' Skipped when an assertion above fails, which is why the drop at the start also exists.
        ejecutar("postgres", "DROP DATABASE IF EXISTS " & destino & " WITH (FORCE)")
    End Sub

    <Fact>
    Public Sub Kepler_UnDocumentoSeManda()
        If s Is Nothing Then Return
        Dim libro = Dispositivos.CarpetaNueva()
        ' The helper process gets the credentials the fixture put in the server settings and a
        ' folder where it writes each received document as XML.
        Using kepler As New Aparato("kepler/kepler.py", Dispositivos.PuertoLibre(), "pos", "clave-kepler", libro)
            s.Pedir("POST", "/api/kepler/configuracion", "{""UrlBase"":""http://127.0.0.1:" & kepler.Puerto & """,""Activo"":true,""Datasource"":""EMPRESA1""}")
            ' Maps company 1 to key 01, which the sent XML must then carry as k_sucursal.
            s.Escalar("INSERT INTO kep_equivalencias (entidad, empresa_id, clave_kepler, activo) VALUES ('EMPRESA', 1, '01', TRUE) RETURNING id")
            Dim r = s.Pedir("POST", "/api/kepler/documento", "{""Tipo"":""VENTA_REMISION"",""EmpresaId"":1,""OrigenTabla"":""ven_documentos"",""OrigenId"":7,""Tercero"":""C001"",""Importe"":116," &
                            """Partidas"":[{""Articulo"":""CUAD1"",""Descripcion"":""Cuaderno"",""Cantidad"":1,""Unidad"":""PZA"",""Precio"":116,""Importe"":116}]}")
            Assert.True(r.GetProperty("ok").GetBoolean())
            ' The first document sent to a fresh helper gets folio 1.
            Assert.Equal("1", r.GetProperty("folio").GetString())
            ' The documento field of the answer names the XML file the helper wrote.
            Dim doc = File.ReadAllText(Path.Combine(libro, r.GetProperty("documento").GetString() & ".xml"))
            Assert.Contains("<k_sucursal>01</k_sucursal>", doc)
            Assert.Contains("<k_parte>CUAD1</k_parte>", doc)
            ' Counts the whole table, so it holds only while no other applied send exists in this
            ' database.
            Assert.Equal(1, s.Escalar("SELECT COUNT(*) FROM kep_envios WHERE estado='APLICADO'"))
        End Using
    End Sub

    <Fact>
    Public Sub Sitios_LaSucursalSeRegistraNaceConElCatalogoDelCentralYElTechoDeLicenciaSigue()
        If s Is Nothing Then Return
        ' The fixture's server is the central; a second server of this program is the branch.
        s.Pedir("POST", "/api/sync/activar-local", "{""Codigo"":""MATRIZ"",""Nombre"":""Matriz"",""EsCentral"":true,""EmpresaId"":1,""Sucursales"":[1]}")
        ' The new branch id goes into the site registration below.
        Dim sucursal = s.Escalar("INSERT INTO sis_sucursales (empresa_id, nombre, activo) VALUES (1, 'Sucursal Norte', TRUE) RETURNING id")
        s.Pedir("POST", "/api/sync/sitios/registrar", "{""Sitio"":{""Codigo"":""NORTE"",""Nombre"":""Sucursal Norte"",""BloqueId"":1,""EmpresaId"":1},""Sucursales"":[" & sucursal & "]}")
        ' The article is created on the central after the site is registered, so the branch can
        ' only get it from the initialization file.
        s.Pedir("POST", "/api/articulos/guardar", "{""id"":0,""empresaId"":1,""codigo"":""SYNC1"",""descripcion"":""Pala de la matriz"",""precio1"":20,""activo"":true}")
        ' The branch's file; it carries the site's current token (issuing the file registers the site again).
        Dim archivo = s.Pedir("GET", "/api/sync/inicializacion/NORTE?url=" & Uri.EscapeDataString(s.Url))
        Dim inicio = archivo.GetRawText(), token = archivo.GetProperty("Token").GetString()
        ' A second server with its own database and data folder plays the branch.
        Using b As New ServidorDePrueba("teltarel_sitios_sucursal", New Dictionary(Of String, String) From {{"TELTAREL_DATOS", Dispositivos.CarpetaNueva()}}, copia:=True)
            ' Applying the file with Reemplazar makes the branch know itself as NORTE under the
            ' central's URL and brings SYNC1 along.
            b.Pedir("POST", "/api/sync/inicializacion/aplicar", JsonSerializer.Serialize(New With {.Contenido = inicio, .Reemplazar = True}))
            Assert.Equal(1, b.Escalar("SELECT COUNT(*) FROM sync_sitios WHERE es_local AND codigo='NORTE' AND url_central='" & s.Url & "'"))
            Assert.Equal(1, b.Escalar("SELECT COUNT(*) FROM cat_articulos WHERE codigo='SYNC1'"))
            ' The token taken from the file lets the branch authenticate to the central.
            b.Pedir("POST", "/api/sync/configurar-central", JsonSerializer.Serialize(New With {.Codigo = "MATRIZ", .Nombre = "Matriz", .Url = s.Url, .Token = token}))
            ' MULTISITIO goes past the ceiling only through the module's one-time trial, and that is
            ' once per machine: both servers here share it, so one side always stays behind it.
            Dim demo = b.Pedir("POST", "/api/sistema/licencia/demo", "{""Modulos"":[""MULTISITIO""],""Dias"":30}")
            ' The cycle fails either way; which message it gives depends on whether the one-time
            ' trial was still available.
            Dim ciclo = b.Pedir("POST", "/api/sync/ciclo")
            Assert.False(ciclo.GetProperty("ok").GetBoolean())
            If demo.GetProperty("exito").GetBoolean() Then
                ' The branch's cycle reaches the central, which has no MULTISITIO and accepts no sites.
                Assert.Contains("Este TELTAREL no tiene el modulo MULTISITIO en su licencia, asi que no acepta sitios.", ciclo.GetProperty("mensaje").GetString())
            Else
                Assert.Contains("Ya se probaron", demo.GetProperty("mensaje").GetString())
                Assert.Equal("El modulo MULTISITIO no esta en la licencia.", ciclo.GetProperty("mensaje").GetString())
            End If
        End Using
    End Sub

    <Fact>
    Public Sub Sitios_ElSitioConfirmaYRechazaSoloSusPushes()
        ' Runs without the server; it returns early when Preparar reports no usable database.
        If Not Dispositivos.Preparar() Then Return
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Queued as the sites' outbox queues them, with a JSON payload.
            Dim encolar = Function(sitio As Integer, tipo As String)
                              ' A fresh uid lets the new row be found again by uid_doc.
                              Dim uid = Guid.NewGuid().ToString("N")
                              SincronizacionPos.EncolarPush(cn, Nothing, sitio, tipo, uid, "{}")
                              Return CLng(Dispositivos.Escalar(cn, "SELECT id FROM sync_push_pendientes WHERE uid_doc='" & uid & "'"))
                          End Function
            ' Sites 901 and 902 are only ids here: one push belongs to 901 and two to 902.
            Dim propio = encolar(901, "PRECIO"), ajeno = encolar(902, "PETICION"), rechazo = encolar(902, "PRECIO")
            ' Site 901 sends its own id and two of site 902's: only its own is touched.
            SincronizacionPos.ConfirmarPush(901, New List(Of Long) From {propio, ajeno}, New Dictionary(Of Long, String) From {{ajeno, "{}"}})
            SincronizacionPos.RechazarPush(901, New Dictionary(Of Long, String) From {{rechazo, "no"}})
            Assert.Equal("CONFIRMADO", CStr(Dispositivos.Escalar(cn, "SELECT estado FROM sync_push_pendientes WHERE id=" & propio)))
            ' The other site's push keeps PENDIENTE and stores no response, even though one was
            ' sent for it.
            Assert.Equal(1L, CLng(Dispositivos.Escalar(cn, "SELECT COUNT(*) FROM sync_push_pendientes WHERE id=" & ajeno & " AND estado='PENDIENTE' AND respuesta IS NULL")))
            Assert.Equal(1L, CLng(Dispositivos.Escalar(cn, "SELECT COUNT(*) FROM sync_push_pendientes WHERE id=" & rechazo & " AND estado='PENDIENTE'")))
        End Using
    End Sub
End Class

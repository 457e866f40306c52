Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms
Imports TELTAREL.Panel

''' <summary>
''' Answers the message boxes a form shows while it is alive (under Mono each box is a Form whose
''' text is in msgbox_text) with Yes or OK, and keeps their texts.
''' </summary>
Friend Class Dialogos
    Implements IDisposable
    ''' <summary>
    ''' Texts in the order the windows were answered. Tests wait on Count and read the latest
    ''' through Ultimo.
    ''' </summary>
    Public ReadOnly Textos As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so it fires only while a message loop
    ''' runs. That loop is either Esperar's DoEvents or the modal loop of the box being shown.
    ''' </summary>
    Private ReadOnly reloj As New Timer With {.Interval = 150}
    ''' <summary>
    ''' Windows already answered, so a box that stays open briefly after its click is not recorded
    ''' or clicked twice.
    ''' </summary>
    Private ReadOnly vistas As New HashSet(Of Form)

    Public Sub New()
        AddHandler reloj.Tick, Sub()
                                   ' Mono's message box is recognised by its type name, and its
                                   ' text comes from the private msgbox_text field. Stripping "&"
                                   ' lets mnemonic captions such as "&Yes" match. First throws if
                                   ' the box has neither Yes nor OK.
                                   For Each caja In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm" AndAlso Not vistas.Contains(x)).ToList()
                                       vistas.Add(caja)
                                       Textos.Add(CStr(caja.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(caja)))
                                       caja.Controls.OfType(Of Button)().First(Function(b) {"Yes", "OK"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                                   Next
                                   ' A form's own question: a modal window whose button answers Yes.
                                   For Each caja In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso Not vistas.Contains(x)).ToList()
                                       Dim si = Botones(caja).FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes)
                                       If si Is Nothing Then Continue For
                                       vistas.Add(caja)
                                       Textos.Add(caja.Text)
                                       si.PerformClick()
                                   Next
                               End Sub
        reloj.Start()
    End Sub

    ''' <summary>
    ''' Walks nested containers recursively: the window's direct buttons come first, then those of
    ''' every child control.
    ''' </summary>
    Private Shared Function Botones(c As Control) As IEnumerable(Of Button)
        Return c.Controls.OfType(Of Button)().Concat(c.Controls.Cast(Of Control)().SelectMany(AddressOf Botones))
    End Function

    ''' <summary>
    ''' Returns Nothing while no window has been answered.
    ''' </summary>
    Public Function Ultimo() As String
        Return Textos.LastOrDefault()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the timer is stopped; Textos stays readable after disposal.
        reloj.Dispose()
    End Sub
End Class

' The panel pointed at a fixture's copy of the server (the choice it keeps under the machine's common data folder).
Public MustInherit Class PanelContraServidor
    Implements IDisposable

    ''' <summary>
    ''' Path of the file in which the panel keeps its chosen server executable.
    ''' </summary>
    Private ReadOnly eleccion As String = ServicioRp.RutaEleccionExe
    Private ReadOnly antes As String

    Protected Sub New(s As ServidorDelPanel)
        ' Nothing here means no choice existed, and Dispose deletes the file instead of rewriting
        ' it.
        antes = If(File.Exists(eleccion), File.ReadAllText(eleccion), Nothing)
        ' For the life of the test, the panel resolves its server as the fixture's copied dll.
        ServicioRp.GuardarRutaExe(Path.Combine(s.Carpeta, "TELTAREL.Server.dll"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If antes Is Nothing Then File.Delete(eleccion) Else File.WriteAllText(eleccion, antes)
    End Sub

    ''' <summary>
    ''' Same reflection reader as in the checador tests, on any object. It throws if the private
    ''' field does not exist.
    ''' </summary>
    Friend Shared Function Campo(Of T)(f As Object, nombre As String) As T
        Return CType(f.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Friend Shared Sub Llamar(f As Object, metodo As String, ParamArray args As Object())
        f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Sub

    ' Pumps the message loop (the forms finish their work there) until the condition holds.
    Friend Shared Sub Esperar(listo As Func(Of Boolean), Optional segundos As Integer = 60)
        Dim limite = Date.Now.AddSeconds(segundos)
        ' The condition is checked before pumping, so one that already holds returns at once.
        ' After the deadline the assert fails with no message.
        Do Until listo() OrElse Date.Now > limite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Assert.True(listo())
    End Sub
End Class

' 004: the panel's jobs against the local server, from its window and its forms.
Public Class PanelTrabajosTests
    Inherits PanelContraServidor
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        servidor = s
    End Sub

    ''' <summary>
    ''' Posts admin's credentials straight to the login endpoint and returns the HTTP status.
    ''' HttpWebRequest throws on 4xx and 5xx, so the status is read from the exception's response.
    ''' An exception with no response, such as a refused connection, propagates.
    ''' </summary>
    Private Function Entrar(clave As String) As HttpStatusCode
        Dim req = CType(WebRequest.Create($"http://127.0.0.1:{servidor.Puerto}/api/sesion/login"), HttpWebRequest)
        req.Method = "POST" : req.ContentType = "application/json"
        Using w As New StreamWriter(req.GetRequestStream())
            w.Write("{""Usuario"":""admin"",""Password"":""" & clave & """}")
        End Using
        Try
            Using r = CType(req.GetResponse(), HttpWebResponse)
                Return r.StatusCode
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse).StatusCode
        End Try
    End Function

    ' The window shows the server's health; the connection is tested and saved to appsettings.Production.json;
    ' the admin's factory password is restored through the server.
    <Fact>
    Public Sub Ventana_SaludConexionYClaveDelAdmin()
        Using dialogos As New Dialogos(), f As New PanelForm()
            f.Show()
            ' The form fills its labels asynchronously, and the database label is the one the test
            ' waits on.
            Esperar(Function() Campo(Of Label)(f, "lblBd").Text = "Base de datos: alcanzable")
            Assert.Equal("API: responde en el puerto " & servidor.Puerto, Campo(Of Label)(f, "lblApi").Text)
            Assert.Equal(servidor.Base, Campo(Of TextBox)(f, "txtBaseDatos").Text)
            ' The schema the server built the company in and inscribed.
            Dim esquema = CStr(servidor.Consultar("SELECT string_agg(esquema, ',') FROM global.sis_instalacion_empresas"))
            Assert.Equal(esquema, Campo(Of TextBox)(f, "txtEsquema").Text)

            Llamar(f, "ProbarConexion", Nothing, EventArgs.Empty)
            ' Each ProbarConexion shows exactly one box, so counts of 1 and 2 tell the two results
            ' apart.
            Esperar(Function() dialogos.Textos.Count = 1)
            Assert.StartsWith("Conecta a PostgreSQL ", dialogos.Ultimo())
            Assert.EndsWith("La base '" & servidor.Base & "' existe, esquema '" & esquema & "': empresa Empresa 1.", dialogos.Ultimo())
            Campo(Of TextBox)(f, "txtPassword").Text = "mala"
            Llamar(f, "ProbarConexion", Nothing, EventArgs.Empty)
            Esperar(Function() dialogos.Textos.Count = 2)
            Assert.Equal("Usuario o contrasena incorrectos para 'postgres'.", dialogos.Ultimo())
            Llamar(f, "CargarConfiguracion")

            Campo(Of TextBox)(f, "txtUrlServidor").Text = "http://127.0.0.1:" & servidor.Puerto
            Llamar(f, "GuardarConfiguracion", Nothing, EventArgs.Empty)
            ' Saving adds the third box, and the URL read back through LeerConexion must be the
            ' fixture's.
            Esperar(Function() dialogos.Textos.Count = 3)
            Assert.StartsWith("Configuracion guardada.", dialogos.Ultimo())
            Assert.Equal("http://127.0.0.1:" & servidor.Puerto, ServicioRp.LeerConexion().UrlServidor)

            ' Overwrites admin's hash in both user tables, so the next login is expected to be
            ' refused before the restore.
            servidor.Consultar("UPDATE sis_usuarios SET password_hash = 'x' WHERE usuario = 'admin'; UPDATE sis_identidades SET password_hash = 'x' WHERE usuario = 'admin'")
            Assert.Equal(HttpStatusCode.Unauthorized, Entrar("TeltaRel2026"))
            Llamar(f, "RestaurarClaveAdmin", Nothing, EventArgs.Empty)
            ' The restore adds two boxes, taking the count from 3 to 5; the last one is the
            ' success message.
            Esperar(Function() dialogos.Textos.Count = 5)
            Assert.StartsWith("Listo: el usuario admin entra otra vez", dialogos.Ultimo())
            Assert.Equal(HttpStatusCode.OK, Entrar("TeltaRel2026"))
        End Using
    End Sub
    ' A settings file with a comment, as the server reads it, keeps its connection when the panel saves the port.
    <Fact>
    Public Sub GuardarPuerto_ConservaLaConexionDeUnAppsettingsConComentario()
        Dim ruta = Path.Combine(servidor.Carpeta, "appsettings.Production.json")
        ' Prepends a // comment line to the JSON settings. GuardarPuertoHttp must still parse the
        ' file and keep its Conexion section, which LeerConexion then reads back.
        File.WriteAllText(ruta, "// produccion" & vbLf & File.ReadAllText(ruta))
        ServicioRp.GuardarPuertoHttp(servidor.Puerto)
        Assert.Equal(servidor.Base, ServicioRp.LeerConexion().BaseDatos)
    End Sub
    ' The databases window lists the server's databases with their company.
    <Fact>
    Public Sub BasesDatos_ListaLaBaseConSuEmpresa()
        Dim c = ServicioRp.LeerConexion()
        Using dialogos As New Dialogos(), f As New BasesDatosForm(c.Host, c.PuertoBd, c.Usuario, c.Password, c.BaseDatos, c.Esquema)
            ' The grid's DataSource is a DataTable, and the row of the database in use carries a
            ' marker suffix in its Base column.
            Dim filas = CType(Campo(Of DataGridView)(f, "grid").DataSource, DataTable).Rows.Cast(Of DataRow)()
            Assert.Contains(filas, Function(r) CStr(r("Base")) = servidor.Base & "  <-- la que usa ahora" AndAlso CStr(r("Empresa")) = "Empresa 1")
            ' No box at all means the listing raised no error dialog.
            Assert.Empty(dialogos.Textos)
        End Using
    End Sub

    ' The cloud backup set in the panel (the cloud service's stand-in, stubs/respaldo-nube, paid by the test), then
    ' "respaldar ahora": the server makes the local backup (pg_dump) and uploads it.
    <Fact>
    Public Sub Respaldo_LaNubeSeConfiguraYRespaldarAhoraSube()
        ' Five levels above the test binaries is the folder that holds stubs/.
        Dim raiz = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        Dim guardados = Path.Combine(Path.GetTempPath(), "nube_" & Guid.NewGuid().ToString("N"))
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim puerto = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim c = ServicioRp.LeerConexion()
        ' Three Using resources: the stub process, the dialog answerer and the form. Disposing a
        ' Process does not end it, so the finally block kills the stub.
        Using nube = Process.Start(New ProcessStartInfo("dotnet", $"{Path.Combine(raiz, "stubs", "respaldo-nube", "bin", "Debug", "net10.0", "ServicioRespaldos.dll")} {puerto} {guardados}") With {.UseShellExecute = False}),
              dialogos As New Dialogos(), f As New RespaldoForm(c.Host, c.PuertoBd, c.Usuario, c.Password, c.BaseDatos, servidor.Puerto)
            Try
                ' Posting to /stub/activar is retried until the stub answers, which both waits for
                ' it to listen and activates it. Esperar's default of 60 seconds applies.
                Esperar(Function()
                            Try
                                Using w As New WebClient()
                                    w.UploadString($"http://127.0.0.1:{puerto}/stub/activar", "")
                                    Return True
                                End Using
                            Catch
                                Return False
                            End Try
                        End Function)
                f.Show()
                Campo(Of CheckBox)(f, "chkHabilitado").Checked = True
                Campo(Of TextBox)(f, "txtServicioUrl").Text = "http://127.0.0.1:" & puerto
                Campo(Of TextBox)(f, "txtClave").Text = "clave-instalacion"
                Llamar(f, "Guardar", Nothing, EventArgs.Empty)
                Esperar(Function() dialogos.Textos.Count = 1)
                Assert.StartsWith("Configuracion guardada.", dialogos.Ultimo())
                Llamar(f, "RespaldarAhora", Nothing, EventArgs.Empty)
                ' The backup may take up to 120 seconds and adds two boxes after the save's one;
                ' the third is the final report.
                Esperar(Function() dialogos.Textos.Count = 3, 120)
                ' The report starts with "Respaldo guardado en <path>.backup (". The captured path
                ' must exist, and the stub's folder must hold exactly one upload.
                Dim archivo = Text.RegularExpressions.Regex.Match(dialogos.Ultimo(), "^Respaldo guardado en (.+\.backup) \(").Groups(1).Value
                Assert.True(File.Exists(archivo), dialogos.Ultimo())
                Assert.Contains("Subido al servicio.", dialogos.Ultimo())
                Assert.Single(Directory.GetFiles(guardados))
                ' The manual backup leaves exactly one MANUAL row in the backup log.
                Assert.Equal(1L, CLng(servidor.Consultar("SELECT count(*) FROM sis_respaldo_bitacora WHERE disparador = 'MANUAL'")))
            Finally
                nube.Kill()
            End Try
        End Using
    End Sub

    ' The read-only user for copies is made in PostgreSQL and its password shown once.
    <Fact>
    Public Sub UsuarioLectura_SeCreaYSoloLee()
        Using f As New UsuarioLecturaForm()
            f.Show()
            Llamar(f, "Crear", Nothing, EventArgs.Empty)
            Dim clave = Campo(Of TextBox)(f, "txtPassword")
            ' The wait ends when either a password appears or the note reports a failure, and the
            ' assert shows the note when no password came.
            Esperar(Function() clave.Text <> "" OrElse Campo(Of Label)(f, "lblNota").Text.StartsWith("No se pudo"))
            Assert.True(clave.Text <> "", Campo(Of Label)(f, "lblNota").Text)
            Dim c = ServicioRp.LeerConexion()
            ' Connects as teltarel_copias with the password shown in the form. A SELECT must
            ' return rows and a DELETE must raise PostgresException, so the user can read but not
            ' delete.
            Using cn As New Npgsql.NpgsqlConnection($"Host={c.Host};Port={c.PuertoBd};Username=teltarel_copias;Password={clave.Text};Database={c.BaseDatos};Search Path={c.Esquema};Pooling=false")
                cn.Open()
                Using cmd As New Npgsql.NpgsqlCommand("SELECT count(*) FROM sis_usuarios", cn)
                    Assert.True(CLng(cmd.ExecuteScalar()) > 0)
                End Using
                Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM sis_usuarios", cn)
                    Assert.Throws(Of Npgsql.PostgresException)(Sub() cmd.ExecuteNonQuery())
                End Using
            End Using
        End Using
    End Sub
    ' The tablet certificate: the QR of the root's address on the LAN and the root's fingerprint from the service.
    <Fact>
    Public Sub CertificadoTableta_QrYHuellaDeLaRaiz()
        Using f As New CertificadoTabletaForm()
            f.Show()
            Dim huella = Campo(Of Label)(f, "lblHuella")
            Esperar(Function() huella.Text <> "")
            Assert.StartsWith("Huella SHA-256 de la raiz (compara con la de la tableta):", huella.Text)
            ' The URL label must end with the fixture's port and the root certificate route.
            Assert.Matches(":" & servidor.Puerto & "/api/certificado/raiz$", Campo(Of Label)(f, "lblUrl").Text)
            Assert.NotNull(Campo(Of PictureBox)(f, "imagenQr").Image)
        End Using
    End Sub

    ' The start-up report is made by the server and opened in the machine's browser (here a recorder on PATH).
    <Fact>
    Public Sub ActaArranque_SeAbreEnElNavegador()
        Dim bin = Path.Combine(Path.GetTempPath(), "navegador_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(bin)
        ' A fake xdg-open copies whatever file it is given to abierta.html, so the test can read
        ' what the form asked the system to open.
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "cp ""$1"" '" & bin & "/abierta.html'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "xdg-open")).WaitForExit()
        Dim ruta = Environment.GetEnvironmentVariable("PATH")
        ' The recorder goes first on PATH for the whole process; the finally block restores the
        ' old value.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & ruta)
        Try
            Using dialogos As New Dialogos(), f As New ActaArranqueForm()
                f.Show()
                Llamar(f, "Abrir")
                ' Stops on the copied file or on any box. A box would be an error shown by the
                ' form, so the assert requires none.
                Esperar(Function() File.Exists(Path.Combine(bin, "abierta.html")) OrElse dialogos.Textos.Count > 0)
                Assert.Empty(dialogos.Textos)
            End Using
            Assert.Contains("Empresa 1", File.ReadAllText(Path.Combine(bin, "abierta.html")))
        Finally
            Environment.SetEnvironmentVariable("PATH", ruta)
        End Try
    End Sub
    ' A saved connection is dropped from the agenda together with its database, with the master key (a wrong one refused).
    <Fact>
    Public Sub QuitarConexion_BorraLaBaseConLaClaveMaestra()
        ' A throwaway database and a saved agenda connection that points to it, both made here so
        ' the form has something to remove.
        Dim base = "teltarel_quitar_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        servidor.Consultar("CREATE DATABASE " & base)
        Dim c = ServicioRp.LeerConexion()
        Dim guardada As New ConexionesGuardadas.ConexionGuardada With {.Nombre = "Quitar " & base, .Host = c.Host, .PuertoBd = c.PuertoBd, .Usuario = c.Usuario, .Password = c.Password, .BaseDatos = base}
        ConexionesGuardadas.GuardarConexion(guardada, "")
        Using dialogos As New Dialogos(), f As New QuitarConexionForm(guardada)
            f.Show()
            Dim boton = Campo(Of Button)(f, "btnConBase"), estado = Campo(Of Label)(f, "lblEstado")
            ' The test waits for btnConBase to become visible before using it.
            Esperar(Function() boton.Visible)
            Campo(Of TextBox)(f, "txtClave").Text = "otra"
            Llamar(f, "ConBase", Nothing, EventArgs.Empty)
            ' The attempt counts as finished when the button is enabled again and the status no
            ' longer shows the in-progress "Borrando" text.
            Esperar(Function() boton.Enabled AndAlso estado.Text <> "" AndAlso Not estado.Text.StartsWith("Borrando"))
            Assert.Equal("Clave maestra incorrecta: no se borro nada.", estado.Text)
            Campo(Of TextBox)(f, "txtClave").Text = "REEMPLAZAR-CON-CLAVE-MAESTRA"
            Llamar(f, "ConBase", Nothing, EventArgs.Empty)
            ' With the key the server expects, one box confirms the removal.
            Esperar(Function() dialogos.Textos.Count = 1)
        End Using
        ' Both the database and the agenda entry must be gone.
        Assert.Equal(0L, CLng(servidor.Consultar("SELECT count(*) FROM pg_database WHERE datname = '" & base & "'")))
        Assert.Null(ConexionesGuardadas.Cargar().Buscar(guardada.Nombre))
    End Sub
    ' Kepler's catalogues (a PostgreSQL base with its k95 schema) imported through the server's routines.
    <Fact>
    Public Sub ImportarKepler_CopiaLosCatalogosMarcados()
        Dim kepler = "kepler_panel_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        servidor.Consultar("CREATE DATABASE " & kepler)
        Dim c = ServicioRp.LeerConexion()
        ' A separate database holding the k95 tables the routines read: one country, ZZX, and one
        ' customer, C1, enough for the SAT_PAIS and CLIENTES routines.
        Using cn As New Npgsql.NpgsqlConnection($"Host={c.Host};Port={c.PuertoBd};Username={c.Usuario};Password={c.Password};Database={kepler};Pooling=false"),
              cmd As New Npgsql.NpgsqlCommand("CREATE SCHEMA k95; CREATE TABLE k95.kdfe33satpais (c1 text, c2 text, c6 text); INSERT INTO k95.kdfe33satpais VALUES ('ZZX', 'Pais de prueba', 'X');
                CREATE TABLE k95.kdud (c2 text, c3 text, c4 text, c5 text, c6 text, c7 text, c12 text); INSERT INTO k95.kdud VALUES ('C1', 'Ana', 'Calle 1', 'Centro', 'Culiacan', '555', NULL)", cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
        Using dialogos As New Dialogos(), f As New ImportarKeplerForm()
            f.Show()
            Esperar(Function() Campo(Of Object)(f, "_api") IsNot Nothing AndAlso Not Campo(Of Boolean)(f, "_ocupado"))
            Campo(Of TextBox)(f, "txtServidor").Text = c.Host
            Campo(Of TextBox)(f, "txtPuerto").Text = c.PuertoBd
            Campo(Of TextBox)(f, "txtUsuario").Text = c.Usuario
            Campo(Of TextBox)(f, "txtPassword").Text = c.Password
            Campo(Of TextBox)(f, "txtBase").Text = kepler
            Llamar(f, "Conectar", Nothing, EventArgs.Empty)
            Esperar(Function() Campo(Of Label)(f, "lblConexion").Text.EndsWith("Guardada.") AndAlso Not Campo(Of Boolean)(f, "_ocupado"))
            ' Only the two routines whose source tables were created are selected; every other
            ' routine is unchecked.
            For Each r In Campo(Of List(Of RutinaKepler))(f, "_rutinas")
                r.Seleccionado = {"SAT_PAIS", "CLIENTES"}.Contains(r.Codigo)
            Next
            Llamar(f, "Importar", Nothing, EventArgs.Empty)
            Dim reporte = Campo(Of TextBox)(f, "txtReporte")
            ' The import may take up to 300 seconds. The first recorded text is the modal
            ' question's window title.
            Esperar(Function() reporte.Text.Contains("Importacion de Kepler") AndAlso Not Campo(Of Boolean)(f, "_ocupado"), 300)
            Assert.Equal("Importar desde Kepler", dialogos.Textos.First())
            Assert.Contains("Clientes: OK", reporte.Text)
        End Using
        Assert.Equal("Ana", CStr(servidor.Consultar("SELECT nombre FROM cat_clientes WHERE codigo = 'C1'")))
        Assert.Equal("Pais de prueba", CStr(servidor.Consultar("SELECT nombre FROM cat_sat_pais WHERE clave = 'ZZX'")))
        ' The source database is dropped only when the test gets this far.
        servidor.Consultar("DROP DATABASE " & kepler & " WITH (FORCE)")
    End Sub
    ' The server's ticket printer: a CUPS raw queue (lpadmin) to the network printer stand-in (stubs/impresora-red),
    ' chosen in the panel and tried with its test ticket.
    <Fact>
    Public Sub ImpresorasServidor_LaDeTicketsSeEligeYSuPruebaSale()
        Dim raiz = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        Dim trabajos = Path.Combine(Path.GetTempPath(), "cups_" & Guid.NewGuid().ToString("N"))
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim puerto = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim nombre = "Tickets_" & puerto
        Using impresora = Process.Start(New ProcessStartInfo("python3", $"{Path.Combine(raiz, "stubs", "impresora-red", "impresora.py")} {puerto} {trabajos}") With {.UseShellExecute = False})
            Try
                Process.Start("lpadmin", $"-p {nombre} -E -v socket://127.0.0.1:{puerto}").WaitForExit()
                Using f As New ImpresorasServidorForm()
                    f.Show()
                    Dim tickets = Campo(Of ComboBox)(f, "cboTickets")
                    Esperar(Function() tickets.Items.Contains(nombre))
                    tickets.SelectedItem = nombre
                    ' Probar(False) sends the test ticket, and the status label is checked right
                    ' after the call, without waiting.
                    Llamar(f, "Probar", False)
                    Assert.Equal("Se mando el ticket de prueba. Si no sale papel, el destino esta mal puesto.", Campo(Of Label)(f, "lblEstado").Text)
                End Using
                ' One file per received job: exactly one must arrive, and it must contain the
                ' ticket's heading.
                Esperar(Function() Directory.Exists(trabajos) AndAlso Directory.GetFiles(trabajos).Length = 1)
                Assert.Contains("TELTAREL - TICKET DE PRUEBA", Text.Encoding.ASCII.GetString(File.ReadAllBytes(Directory.GetFiles(trabajos)(0))))
            Finally
                Process.Start("lpadmin", "-x " & nombre).WaitForExit()
                impresora.Kill()
            End Try
        End Using
    End Sub
End Class

' 004: copies from the panel's command line and initialising the company: both replace the working data, so a server of their own.
Public Class PanelCopiasTests
    Inherits PanelContraServidor
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        servidor = s
    End Sub

    ''' <summary>
    ''' Works like the ABA tests' Panel helper but without --puerto, so the command finds its server
    ''' through the stored choice set by PanelContraServidor.
    ''' </summary>
    Private Function Consola(ParamArray args As String()) As (Codigo As Integer, Salida As String)
        Dim salida As New StringWriter(), antes = Console.Out
        Console.SetOut(salida)
        Try
            Programa.Main(args)
        Finally
            Console.SetOut(antes)
        End Try
        Dim codigo = Environment.ExitCode
        Environment.ExitCode = 0
        Return (codigo, salida.ToString())
    End Function

    ' Copies from the command line: this installation exported to a .rpcopia (no schema given: the shipped settings'
    ' schema, the one the server built on), imported back as a copy, and its state.
    <Fact>
    Public Sub Copias_ExportaImportaYDaElEstado()
        Dim archivo = Path.Combine(Path.GetTempPath(), "copia_" & Guid.NewGuid().ToString("N") & ".rpcopia")
        ' A marker row that must survive the export/import round trip.
        servidor.Consultar("INSERT INTO cat_articulos (empresa_id, codigo, descripcion, activo) VALUES (1, 'COPIA1', 'Martillo', true)")
        Dim r = Consola("--copia", "exportar", archivo)
        Assert.Equal(0, r.Codigo)
        ' With no schema argument, the export takes the configured schema plus global from the
        ' fixture's database.
        Assert.Contains($": la empresa {ServicioRp.LeerConexion().Esquema} (+ global) de la base " & servidor.Base, r.Salida)
        Assert.True(File.Exists(archivo))
        ' A server that is not a development machine takes the copy as its working database.
        servidor.Consultar("DELETE FROM cat_articulos WHERE codigo = 'COPIA1'")
        ' The marker row deleted after the export must come back from the copy.
        r = Consola("--copia", "importar", archivo)
        Assert.Equal(0, r.Codigo)
        Assert.Contains("este servidor trabaja ahora sobre " & servidor.Base & ".", r.Salida)
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT count(*) FROM cat_articulos WHERE codigo = 'COPIA1'")))
        r = Consola("--copia", "estado", "prueba")
        ' A name that does not exist is reported with the teltarel_ prefix: "prueba" becomes
        ' teltarel_prueba.
        Assert.Equal("teltarel_prueba: no existe", r.Salida.Trim())
    End Sub
    ' Bringing another deploy (a saved connection of the agenda) onto this server, which then works on it.
    <Fact>
    Public Sub Traer_OtroDeployQuedaComoLaBaseDeTrabajo()
        Dim c = ServicioRp.LeerConexion()
        Dim origen = "teltarel_origen_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        servidor.Consultar("CREATE DATABASE " & origen)
        ' pg_dump piped into psql copies the fixture's database into the new one, and PGPASSWORD
        ' serves both tools. The exit code is not read; the later count shows the copy.
        Dim copiar As New ProcessStartInfo("sh", $"-c ""pg_dump -h {c.Host} -p {c.PuertoBd} -U {c.Usuario} {servidor.Base} | psql -q -h {c.Host} -p {c.PuertoBd} -U {c.Usuario} {origen}""") With {.UseShellExecute = False}
        copiar.EnvironmentVariables("PGPASSWORD") = c.Password
        Process.Start(copiar).WaitForExit()
        Using cn As New Npgsql.NpgsqlConnection($"Host={c.Host};Port={c.PuertoBd};Username={c.Usuario};Password={c.Password};Database={origen};Search Path={c.Esquema};Pooling=false"),
              cmd As New Npgsql.NpgsqlCommand("INSERT INTO cat_articulos (empresa_id, codigo, descripcion, activo) VALUES (1, 'TRAER1', 'Serrucho', true)", cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
        ConexionesGuardadas.GuardarConexion(New ConexionesGuardadas.ConexionGuardada With {.Nombre = "Deploy " & origen, .Host = c.Host, .PuertoBd = c.PuertoBd, .Usuario = c.Usuario, .Password = c.Password, .BaseDatos = origen}, "")
        Try
            ' traer takes the saved connection's name and "*", and afterwards the stored
            ' connection must name the source database.
            Dim r = Consola("--copia", "traer", "Deploy " & origen, "*")
            Assert.Equal(0, r.Codigo)
            Assert.Contains("este servidor trabaja ahora sobre " & origen & ".", r.Salida)
            Assert.Equal(origen, ServicioRp.LeerConexion().BaseDatos)
            Using cn As New Npgsql.NpgsqlConnection($"Host={c.Host};Port={c.PuertoBd};Username={c.Usuario};Password={c.Password};Database={origen};Search Path={c.Esquema};Pooling=false"),
                  cmd As New Npgsql.NpgsqlCommand("SELECT count(*) FROM cat_articulos WHERE codigo = 'TRAER1'", cn)
                cn.Open()
                Assert.Equal(1L, CLng(cmd.ExecuteScalar()))
            End Using
        Finally
            ' Puts the original connection back, so later tests in this class work on the
            ' fixture's database again, then drops the copied one.
            ServicioRp.GuardarConexion(c)
            servidor.Consultar("DROP DATABASE " & origen & " WITH (FORCE)")
        End Try
    End Sub

    ' Initialising the company asks for the master key (a wrong one is refused by the server) and leaves it as new.
    <Fact>
    Public Sub Inicializar_ConLaClaveMaestraBorraLosDatosDeLaEmpresa()
        servidor.Consultar("INSERT INTO cat_articulos (empresa_id, codigo, descripcion, activo) VALUES (1, 'INIC1', 'Pinzas', true)")
        Using dialogos As New Dialogos(), f As New InicializarForm()
            f.Show()
            Dim estado = Campo(Of Label)(f, "lblEstado"), boton = Campo(Of Button)(f, "btnInicializar")
            Campo(Of TextBox)(f, "txtClave").Text = "otra"
            Llamar(f, "Inicializar", Nothing, EventArgs.Empty)
            ' The attempt counts as finished when the button is enabled again and the status no
            ' longer shows the in-progress "Inicializando" text.
            Esperar(Function() boton.Enabled AndAlso estado.Text <> "" AndAlso Not estado.Text.StartsWith("Inicializando"))
            Assert.Contains("Clave maestra incorrecta. Se cancelo la inicializacion del sistema.", estado.Text)
            Campo(Of TextBox)(f, "txtClave").Text = "REEMPLAZAR-CON-CLAVE-MAESTRA"
            Llamar(f, "Inicializar", Nothing, EventArgs.Empty)
            ' Initialising may take up to 300 seconds, and its single box reports the result.
            Esperar(Function() dialogos.Textos.Count = 1, 300)
            Assert.Contains(" quedo inicializada en ", dialogos.Ultimo())
        End Using
        ' The marker row is gone, while admin is present again.
        Assert.Equal(0L, CLng(servidor.Consultar("SELECT count(*) FROM cat_articulos WHERE codigo = 'INIC1'")))
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT count(*) FROM sis_usuarios WHERE usuario = 'admin'")))
    End Sub
End Class

''' <summary>The panel's server with the licence and update portal stand-ins (stubs/licencias, which always
''' refuses, and stubs/actualizaciones, which offers what the test leaves in <see cref="Paquetes"/>).</summary>
Public Class ServidorDelPanelConPortales
    Inherits ServidorDelPanel
    Implements IDisposable
    Public Shared ReadOnly Paquetes As String = Path.Combine(Path.GetTempPath(), "paquetes_" & Guid.NewGuid().ToString("N"))
    Private Shared ReadOnly portales As New List(Of Process)

    ' Before the server starts, so that it is started pointing at them.
    Shared Sub New()
        ' A shared constructor runs before the first instance is built, so both portals are up and
        ' their URLs are in the environment when the base constructor starts the server, which
        ' inherits that environment.
        Directory.CreateDirectory(Paquetes)
        Dim stubs = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs"))
        ' Each tuple holds the variable to set, the script under stubs and an extra argument; the
        ' licence portal's is empty.
        For Each p In {("TELTAREL_PORTAL_LICENCIAS", "licencias/portal_licencias.py", ""), ("TELTAREL_PORTAL", "actualizaciones/portal_actualizaciones.py", Paquetes)}
            Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Dim puerto = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
            portales.Add(Process.Start(New ProcessStartInfo("python3", $"{Path.Combine(stubs, p.Item2)} {puerto} {p.Item3}") With {.UseShellExecute = False}))
            Environment.SetEnvironmentVariable(p.Item1, "http://127.0.0.1:" & puerto)
            ' Waits up to 20 seconds for each stub to accept TCP connections before the next one
            ' starts.
            PanelContraServidor.Esperar(Function()
                                           Try
                                               Using c As New Sockets.TcpClient("127.0.0.1", puerto)
                                                   Return True
                                               End Using
                                           Catch
                                               Return False
                                           End Try
                                       End Function, 20)
        Next
    End Sub

    Private Sub Terminar() Implements IDisposable.Dispose
        ' Stops the server first, then the portals, and clears both variables so fixtures built
        ' later in the process do not inherit them.
        MyBase.Dispose()
        portales.ForEach(Sub(p) p.Kill())
        Environment.SetEnvironmentVariable("TELTAREL_PORTAL_LICENCIAS", Nothing)
        Environment.SetEnvironmentVariable("TELTAREL_PORTAL", Nothing)
    End Sub
End Class

' 004: activating the server and installing an update from the panel, against the portal stand-ins.
Public Class PanelPortalesTests
    Inherits PanelContraServidor
    Implements IClassFixture(Of ServidorDelPanelConPortales)
    Private ReadOnly servidor As ServidorDelPanelConPortales

    Public Sub New(s As ServidorDelPanelConPortales)
        MyBase.New(s)
        servidor = s
    End Sub

    ' The portal refuses the serie with the code's own message and the server keeps running in AVISO.
    <Fact>
    Public Sub Activar_ElPortalRechazaYElServidorSigueEnAviso()
        Using f As New ActivarServidorForm()
            f.Show()
            Campo(Of TextBox)(f, "txtSerie").Text = "TEL-2026-0001"
            Llamar(f, "Activar", Nothing, EventArgs.Empty)
            Dim boton = Campo(Of Button)(f, "btnActivar")
            ' The button is enabled again once the attempt has finished.
            Esperar(Function() boton.Enabled)
            Assert.StartsWith("Esa serie no tiene contrato de TELTAREL en el portal.", Campo(Of Label)(f, "lblResultado").Text)
        End Using
        Using w As New WebClient()
            ' After the refusal, the health JSON must still report licenciaCandado as AVISO.
            Assert.Contains("""licenciaCandado"":""AVISO""", w.DownloadString($"http://127.0.0.1:{servidor.Puerto}/api/sistema/salud"))
        End Using
    End Sub

    ' The portal offers a package made here; the panel installs it through the server.
    <Fact>
    Public Sub Actualizaciones_ElPortalOfreceYSeInstala()
        Dim obra = Path.Combine(Path.GetTempPath(), "obra_" & Guid.NewGuid().ToString("N"))
        Dim marca = Path.Combine(obra, "instalada.txt")
        Directory.CreateDirectory(Path.Combine(obra, "teltarel-linux"))
        ' The package's instalar.sh only writes 3.800 into a marker file. It is packed as the
        ' Linux server tarball, named with that version, into the folder the portal offers.
        File.WriteAllText(Path.Combine(obra, "teltarel-linux", "instalar.sh"), "#!/bin/sh" & vbLf & "echo 3.800 > '" & marca & "'" & vbLf)
        Process.Start("tar", $"czf {Path.Combine(ServidorDelPanelConPortales.Paquetes, "TELTAREL-Servidor-Linux-3.800.tar.gz")} -C {obra} teltarel-linux").WaitForExit()
        Using f As New ActualizacionesForm()
            f.Show()
            Dim boton = Campo(Of Button)(f, "btnInstalar")
            Esperar(Function() boton.Visible)
            Assert.StartsWith("Publicada: 3.800", Campo(Of Label)(f, "lblPublicada").Text)
            Llamar(f, "Instalar", Nothing, EventArgs.Empty)
            Dim estado = Campo(Of Label)(f, "lblEstado")
            ' Waits until the status shows Instalando and the marker exists, which shows the
            ' package's script ran.
            Esperar(Function() estado.Text.StartsWith("Instalando") AndAlso File.Exists(marca))
            Assert.Equal("Instalando la version 3.800. El servidor se va a reiniciar; vuelve a entrar en un minuto.", estado.Text)
        End Using
        Assert.Equal("3.800", File.ReadAllText(marca).Trim())
    End Sub
End Class

' 004: a new installation created from the panel: the server, installed as the service (stubs/servicios on PATH),
' builds its database with --preparar-base and starts on it; the installation lands in the panel's saved connections.
Public Class PanelAltaTests
    Implements IClassFixture(Of ServidorDelPanel)
    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        servidor = s
    End Sub

    <Fact>
    Public Sub CrearInstalacion_ElServicioConstruyeLaBaseYArrancaSobreElla()
        Dim raiz = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        Environment.SetEnvironmentVariable("PATH", Path.Combine(raiz, "stubs", "servicios") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("TELTAREL_SERVICIOS", Path.Combine(Path.GetTempPath(), "servicios_" & Guid.NewGuid().ToString("N")))
        ' A copy of the server of its own, on a free port, as the service.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "teltarel-alta-" & Guid.NewGuid().ToString("N"))
        ' Copies the fixture's server without its datos folder, so the new installation starts
        ' without the fixture's data.
        For Each f In Directory.GetFiles(servidor.Carpeta, "*", SearchOption.AllDirectories).Where(Function(x) Not x.Contains(Path.DirectorySeparatorChar & "datos" & Path.DirectorySeparatorChar))
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(carpeta, f.Substring(servidor.Carpeta.Length + 1))))
            File.Copy(f, Path.Combine(carpeta, f.Substring(servidor.Carpeta.Length + 1)))
        Next
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim puerto = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim exe = Path.Combine(carpeta, "TELTAREL.Server")
        l = New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        ' The HTTPS port is again passed through the environment, as for the fixture's server.
        Environment.SetEnvironmentVariable("TELTAREL_PUERTO_HTTPS", CType(l.LocalEndpoint, IPEndPoint).Port.ToString())
        l.Stop()
        Dim eleccion = ServicioRp.RutaEleccionExe
        ' Kept so the finally block can restore or delete the stored choice.
        Dim antes = If(File.Exists(eleccion), File.ReadAllText(eleccion), Nothing)
        Dim base = "teltarel_alta_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Try
            ServicioRp.GuardarRutaExe(exe)
            ServicioRp.GuardarPuertoHttp(puerto)
            ' The service is installed on the chosen port before the form runs. The finally block
            ' uninstalls it and ignores any error, so a cleanup failure does not hide the test's
            ' own.
            ServicioRp.Instalar(exe, puerto)
            Using dialogos As New Dialogos(), f As New CrearInstalacionForm(True)
                f.Show()
                PanelContraServidor.Campo(Of TextBox)(f, "txtCliente").Text = "Ferreteria Alta"
                PanelContraServidor.Campo(Of TextBox)(f, "txtBase").Text = base
                PanelContraServidor.Campo(Of TextBox)(f, "txtRazonSocial").Text = "Ferreteria Alta SA"
                PanelContraServidor.Campo(Of TextBox)(f, "txtEsquema").Text = "norte"
                PanelContraServidor.Llamar(f, "Crear", Nothing, EventArgs.Empty)
                Dim estado = PanelContraServidor.Campo(Of Label)(f, "lblEstado")
                ' Waits up to 600 seconds. The wait ends on a box, or when btnCrear is enabled
                ' again, which happens with no box on failure; the assert then shows lblEstado.
                PanelContraServidor.Esperar(Function() dialogos.Textos.Count > 0 OrElse PanelContraServidor.Campo(Of Button)(f, "btnCrear").Enabled, 600)
                Assert.True(dialogos.Textos.Count > 0, estado.Text)
                Assert.StartsWith("Instalacion 'Ferreteria Alta' creada en ", dialogos.Ultimo())
            End Using
            ' The service must be running, and its health must name the new database.
            Assert.Equal(ServiceProcess.ServiceControllerStatus.Running, ServicioRp.Estado())
            Using w As New WebClient()
                Assert.Contains("""baseDatos"":""" & base & """", w.DownloadString($"http://127.0.0.1:{puerto}/api/sistema/salud"))
            End Using
            ' The new installation is saved in the agenda under the client's name, with its
            ' database.
            Assert.Equal(base, ConexionesGuardadas.Cargar().Buscar("Ferreteria Alta").BaseDatos)
        Finally
            Try : ServicioRp.Desinstalar() : Catch : End Try
            If antes Is Nothing Then File.Delete(eleccion) Else File.WriteAllText(eleccion, antes)
            ' The new database is dropped whether or not the test passed.
            servidor.Consultar("DROP DATABASE IF EXISTS " & base & " WITH (FORCE)")
        End Try
    End Sub
End Class

' Runs the payroll stamping screen end to end against the panel's server, with a separate PAC
' process running beside it. ServidorConPac's shared constructor picks a free loopback port,
' launches the PAC dll on it, publishes its URL in TELTAREL_PAC_URL and waits until the port
' accepts connections. EmpresaConCsd then sets up company 1 through two forms and uploads a newly
' generated certificate and key, which stamping needs first. The test saves the issuer and the
' employee's fiscal data, maps every pending concept and stamps the closed pre-payroll. It then
' checks the stored UUID, XML and request JSON directly in the database.
Imports System.Net
Imports System.Windows.Forms

''' <summary>The panel's server started with the PAC stand-in (stubs/pac, its built dll) on TELTAREL_PAC_URL.</summary>
Public Class ServidorConPac
    Inherits ServidorDelPanel
    Implements IDisposable
    ''' <summary>
    ''' Shared, so one PAC process serves the whole test class; Terminar kills it.
    ''' </summary>
    Private Shared ReadOnly pac As Process

    ' Before the server starts, so that it is started pointing at it.
    Shared Sub New()
        ' Climbs five directories from the test output folder to reach the repository root, where
        ' the stubs folder is looked up.
        Dim raiz = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        ' Port 0 lets the OS choose a free port; the listener is stopped at once so the PAC
        ' process can bind the same number.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim puerto = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        ' Arguments are the dll path, the port and a temp folder name made unique by a dashless
        ' GUID. With no shell, dotnet is found through PATH.
        pac = Process.Start(New ProcessStartInfo("dotnet", $"{Path.Combine(raiz, "stubs", "pac", "bin", "Debug", "net10.0", "TELTAREL.Stubs.Pac.dll")} {puerto} {Path.Combine(Path.GetTempPath(), "pac_" & Guid.NewGuid().ToString("N"))}") With {.UseShellExecute = False})
        Environment.SetEnvironmentVariable("TELTAREL_PAC_URL", "http://127.0.0.1:" & puerto)
        ' Polls until a TCP connect to the port succeeds, with 30 as the limit given to Esperar; a
        ' refused connect throws, and the lambda turns that into False.
        PanelContraServidor.Esperar(Function()
                                       Try
                                           Using c As New Sockets.TcpClient("127.0.0.1", puerto)
                                               Return True
                                           End Using
                                       Catch
                                           Return False
                                       End Try
                                   End Function, 30)
    End Sub

    ''' <summary>
    ''' Company 1 as the issuer: its PAC account in ConfiguracionEmpresaForm, its RFC in EmpresasForm and a CSD of
    ''' that RFC (made with openssl as the SAT's: RFC in 2.5.4.45, DER .cer, encrypted PKCS#8 .key) loaded through
    ''' /api/facturacion/cargar-csd, the route that passes it on to the PAC. Call it logged in as the admin.
    ''' </summary>
    Friend Shared Sub EmpresaConCsd(rfc As String)
        ' Dialogos is declared first in the Using list; its Textos is polled below for the message
        ' that Guardar shows.
        Using dialogos As New Dialogos(), f As New TELTAREL.ConfiguracionEmpresaForm()
            f.Show()
            ' Pumps pending messages after Show so the form finishes loading before its private
            ' controls are read.
            Application.DoEvents()
            ' Edits the configuration object bound to the private PropertyGrid directly, not
            ' through the grid's UI.
            Dim cfg = CType(PanelContraServidor.Campo(Of PropertyGrid)(f, "propiedades").SelectedObject, TELTAREL.EmpresaConfiguracionDTO)
            cfg.FacturamaUsuario = "pruebas" : cfg.FacturamaApiKey = "clave-pac" : cfg.FacturamaModo = "SANDBOX"
            ' Guardar is reached by reflection; its outcome is known only from the message it
            ' shows, hence the wait of up to 20 on Textos.
            PanelContraServidor.Llamar(f, "Guardar")
            PanelContraServidor.Esperar(Function() dialogos.Textos.Count > 0, 20)
            Assert.Equal("Datos de la empresa guardados.", dialogos.Ultimo())
        End Using
        Using f As New TELTAREL.EmpresasForm()
            f.Show()
            Application.DoEvents()
            Dim grid = PanelContraServidor.Campo(Of DataGridView)(f, "grid")
            ' Makes a visible cell of the row with id 1 current, which selects company 1; a
            ' DataGridView refuses a hidden cell as current.
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(x) CInt(x.Cells("id").Value) = 1).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            PanelContraServidor.Campo(Of TextBox)(f, "txtRfc").Text = rfc
            PanelContraServidor.Campo(Of TextBox)(f, "txtNombreFiscal").Text = "ESCUELA KEMPER URGATE"
            PanelContraServidor.Campo(Of TextBox)(f, "txtRegimen").Text = "601"
            PanelContraServidor.Campo(Of TextBox)(f, "txtCp").Text = "42501"
            ' This Guardar has the event-handler signature, so a null sender and EventArgs.Empty
            ' are passed.
            PanelContraServidor.Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Empresa guardada.", PanelContraServidor.Campo(Of Label)(f, "lblEstado").Text)
        End Using
        ' A new temp folder per call keeps the three generated files apart from other runs.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "csd_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        ' The three openssl steps run in order in that folder. First comes a self-signed
        ' certificate and an unencrypted PEM key with the RFC in the subject's
        ' x500UniqueIdentifier. Then the certificate is converted to DER, and the key is rewritten
        ' as DER PKCS#8, encrypted with AES-256-CBC under the password sent below.
        For Each args In {"req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 365 -subj ""/CN=ESCUELA KEMPER URGATE/x500UniqueIdentifier=" & rfc & """",
                          "x509 -in c.pem -outform DER -out c.cer", "pkcs8 -topk8 -in k.pem -outform DER -v2 aes-256-cbc -passout pass:12345678a -out c.key"}
            ' Standard error is redirected so a failing step puts openssl's own message into the
            ' assertion.
            Using p = Process.Start(New ProcessStartInfo("openssl", args) With {.WorkingDirectory = carpeta, .UseShellExecute = False, .RedirectStandardError = True})
                ' Reading stderr to the end before WaitForExit keeps the child from blocking on a
                ' full pipe.
                Dim errores = p.StandardError.ReadToEnd()
                p.WaitForExit()
                Assert.True(p.ExitCode = 0, errores)
            End Using
        Next
        ' Both files travel as Base64 in an anonymous object; the reply is read as raw JSON
        ' because only its exitoso flag is checked.
        Dim r = TELTAREL.ClienteApi.ApiPost(Of Text.Json.JsonElement)("/api/facturacion/cargar-csd", New With {.EmpresaId = 1,
            .CertificadoBase64 = Convert.ToBase64String(File.ReadAllBytes(Path.Combine(carpeta, "c.cer"))),
            .LlaveBase64 = Convert.ToBase64String(File.ReadAllBytes(Path.Combine(carpeta, "c.key"))), .ContrasenaLlave = "12345678a"})
        ' The whole JSON is the failure message, so the server's reason shows when the upload is
        ' refused.
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.ToString())
    End Sub

    ''' <summary>
    ''' Kills the PAC process and disposes the base server, then clears the variable so servers
    ''' started later in the run do not point at a closed port.
    ''' </summary>
    Private Sub Terminar() Implements IDisposable.Dispose
        pac.Kill()
        MyBase.Dispose()
        Environment.SetEnvironmentVariable("TELTAREL_PAC_URL", Nothing)
    End Sub
End Class

' 002: the payroll stamping: NominaFiscalForm's issuer, employee SAT data, concept mapping and the closed
' pre-payroll stamped through the PAC stand-in, logged in as the factory admin.
Public Class ClienteNominaFiscalTests
    Inherits ClienteContraServidor(Of ServidorConPac)

    Public Sub New(s As ServidorConPac)
        MyBase.New(s, enCaja:=True)
    End Sub

    ''' <summary>
    ''' Makes current the row whose cell in columna equals valor. Both are compared as strings, so
    ''' an Integer id matches a cell holding a Long or a string. First throws when no row matches.
    ''' </summary>
    Private Shared Sub Elegir(grid As DataGridView, columna As String, valor As Object)
        Dim fila = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) Convert.ToString(r.Cells(columna).Value) = Convert.ToString(valor))
        grid.CurrentCell = fila.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
    End Sub

    <Fact>
    Public Sub NominaFiscal_RfcCortoSeRechaza_LaPrenominaCerradaSeTimbraConSuUuid()
        Const Rfc = "EKU9003173C9"
        ' Must run before the form is used: stamping needs company 1's PAC account, RFC and
        ' uploaded certificate, and this RFC is the one written into the certificate.
        ServidorConPac.EmpresaConCsd(Rfc)
        ' An employee who punched in Monday to Saturday of last week and pays a loan, in a weekly pre-payroll that is closed.
        Dim periodoId = TELTAREL.ClienteApi.NominaGuardarPeriodo(0, "SEMANAL", 7, True)
        ' Last week's Monday, so the six punches and the seven-day range fall in a finished week.
        Dim lunes = ClienteNominaTests.LunesPasado()
        Dim empleado = TELTAREL.ClienteApi.NominaGuardarEmpleado(New TELTAREL.EmpleadoNominaDTO With {.Nombre = "Carla", .Apellido = "Timbrada",
            .NumeroEmpleado = "701", .SucursalId = 1, .PeriodoId = periodoId, .TipoEmpleadoChecadaId = 2, .Sueldo = 2100D, .HoraEntrada = "08:00:00",
            .HoraSalida = "17:00:00", .FechaIngreso = lunes.AddDays(-60), .Rfc = "TICA850101AB1", .Curp = "TICA850101MDFMRR09", .Nss = "12345678901"})
        ' d runs from 0 to 5, Monday through Saturday, each punch at 7.9 hours past midnight, that
        ' is 07:54, before the 08:00 entry.
        For d = 0 To 5
            TELTAREL.ClienteApi.ChecadoresChecadaManual(empleado, lunes.AddDays(d).AddHours(7.9), 0, "prueba")
        Next
        ' The 200 weekly discount becomes the deduction whose amount is checked in the request
        ' JSON at the end.
        TELTAREL.ClienteApi.NominaCrearPrestamo(New TELTAREL.PrestamoEmpleadoDTO With {.EmpleadoId = empleado, .PeriodoId = periodoId,
            .FechaPrestamo = lunes.AddDays(-7), .MontoTotal = 1000D, .MontoDescuento = 200D, .Periodicidad = "SEMANAL", .Observaciones = "prueba"})
        ' The range is Monday to Sunday, lunes plus 6.
        Dim prenominaId = TELTAREL.ClienteApi.NominaGuardarPrenomina(periodoId, 1, lunes, lunes.AddDays(6), True).PrenominaId

        Using f As New TELTAREL.NominaFiscalForm()
            f.Show()
            Application.DoEvents()
            ' Shorthands over Campo for the form's private text and combo boxes.
            Dim txt = Function(nombre As String) ClienteNominaTests.Campo(Of TextBox)(f, nombre)
            Dim cbo = Function(nombre As String) ClienteNominaTests.Campo(Of ComboBox)(f, nombre)
            ' 1. The issuer: an RFC one character short is refused by the screen.
            txt("txtRfc").Text = Rfc.Substring(1)
            ClienteNominaTests.Llamar(f, "GuardarEmisor")
            Assert.Equal("El RFC del emisor lleva 12 (moral) o 13 (fisica) caracteres.", ClienteNominaTests.Mensaje(f))
            txt("txtRfc").Text = Rfc
            txt("txtNombreEmisor").Text = "ESCUELA KEMPER URGATE"
            cbo("cboRegimenEmisor").Text = "601"
            txt("txtCpExpedicion").Text = "42501"
            txt("txtRegistroPatronal").Text = "B5510768108"
            ClienteNominaTests.Campo(Of CheckBox)(f, "chkEmisorDefault").Checked = True
            ClienteNominaTests.Llamar(f, "GuardarEmisor")
            Assert.Equal("Emisor " & Rfc & " guardado.", ClienteNominaTests.Mensaje(f))
            ' 2. The employee's SAT data and SBC.
            Elegir(ClienteNominaTests.Campo(Of DataGridView)(f, "gridFiscalEmpleados"), "empleado_id", empleado)
            cbo("cboEntidad").Text = "DIF"
            txt("txtCpEmpleado").Text = "06000"
            ClienteNominaTests.Llamar(f, "GuardarFiscalEmpleado")
            Assert.Equal("Datos fiscales guardados.", ClienteNominaTests.Mensaje(f))
            ' Selected again so the SBC is saved for the same employee, whatever row saving the
            ' fiscal data left current.
            Elegir(ClienteNominaTests.Campo(Of DataGridView)(f, "gridFiscalEmpleados"), "empleado_id", empleado)
            ' An SBC of 330 dated 60 days before Monday, the same day as the hire date, so it
            ' covers the whole week.
            ClienteNominaTests.Campo(Of NumericUpDown)(f, "nudSbc").Value = 330D
            ClienteNominaTests.Campo(Of DateTimePicker)(f, "dtpSbc").Value = lunes.AddDays(-60)
            ClienteNominaTests.Llamar(f, "GuardarSbc")
            Assert.Equal("SBC guardado.", ClienteNominaTests.Mensaje(f))
            ' 3. Each concept of the pre-payroll still without its SAT key (the loan's deduction among them).
            Dim pendientes = ClienteNominaTests.Campo(Of DataGridView)(f, "gridPendientes")
            ' At least one concept must be pending, so the loop below does real work.
            Assert.NotEqual(0, pendientes.Rows.Count)
            ' Each saved mapping must take its row out of gridPendientes, since the loop always
            ' works on row 0 until the grid is empty.
            While pendientes.Rows.Count > 0
                pendientes.CurrentCell = pendientes.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                ' A type starting with DEDUC, in any case, counts as a deduction; anything else is
                ' mapped as a perception.
                Dim deduccion = Convert.ToString(pendientes.Rows(0).Cells("tipo").Value).ToUpperInvariant().StartsWith("DEDUC")
                cbo("cboTratamiento").SelectedItem = If(deduccion, "DEDUCCION", "PERCEPCION")
                Dim clave = If(deduccion, "004 - ", "038 - ")
                ' Picks the first catalogue entry whose text starts with the chosen code and
                ' separator; First throws if none does.
                cbo("cboCodigoSat").SelectedItem = cbo("cboCodigoSat").Items.Cast(Of String)().First(Function(x) x.StartsWith(clave))
                ClienteNominaTests.Llamar(f, "GuardarMapeo")
                Assert.StartsWith("Mapeo de ", ClienteNominaTests.Mensaje(f))
            End While
            ' 4. The closed pre-payroll stamped whole.
            ClienteNominaTests.Llamar(f, "CargarPrenominas")
            ' CargarPrenominas must run first so the grid holds the new pre-payroll to select.
            Elegir(ClienteNominaTests.Campo(Of DataGridView)(f, "gridPrenominas"), "id", prenominaId)
            ' Timbrar is public and called directly; one receipt is expected because only one
            ' employee was added to the new period.
            f.Timbrar()
            Assert.Equal("1 recibo(s) timbrados.", ClienteNominaTests.Mensaje(f))
        End Using
        ' Reads the stamp row straight from the database, keyed by pre-payroll, employee and the
        ' TIMBRADO state.
        Dim uuid = CStr(servidor.Consultar($"SELECT uuid FROM nom_fiscal_timbres WHERE prenomina_id = {prenominaId} AND empleado_id = {empleado} AND estado = 'TIMBRADO'"))
        ' Uppercase hex in groups of 8-4-4-4-12.
        Assert.Matches("^[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12}$", uuid)
        ' The stored XML must carry the same UUID as an attribute value.
        Assert.Contains("UUID=""" & uuid & """", CStr(servidor.Consultar($"SELECT xml FROM nom_fiscal_timbres WHERE uuid = '{uuid}'")))
        ' The request sent to the PAC must hold the loan deduction with type and code 004, any
        ' description, and an amount of 200.0.
        Assert.Matches("""DeduccionType"":""004"",""Code"":""004"",""Description"":""[^""]+"",""Amount"":200\.0", CStr(servidor.Consultar($"SELECT request_json FROM nom_fiscal_timbres WHERE uuid = '{uuid}'")))
    End Sub
End Class

' Drives the payroll, report, printing, workshop and time-clock forms against a running server,
' reaching their private members by reflection. Results are checked both on screen and with direct
' SQL. Llamar, Mensaje, LunesPasado and Campo are shared with the other test classes here, and
' Contestando answers confirmation dialogs while an action runs. ServidorConReloj writes a JSON
' clock definition with two punches and points an environment variable at it from a shared field
' initializer. ClienteChecadoresTests then saves a clock, downloads its punches, ties clock number
' 501 to a payroll employee and reads the per-day states.
Imports System.Reflection
Imports System.Windows.Forms

' 002: the payroll, time-clock and workshop screens against the built server,
' logged in as the factory admin: two hires, a pre-payroll with a loan and an absence closed and its
' receipts in PDF; a clock saved and the punches shown per employee; a workshop order.
Public Class ClienteNominaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        ' The forms read the main branch from the session, so it is set to 1, the branch used
        ' throughout these tests.
        TELTAREL.Sesion.SucursalPrincipalID = 1
    End Sub

    ''' <summary>
    ''' Shadows the inherited Llamar. It looks the method up by name among public and non-public
    ''' instance methods and invokes it, so args must match its parameters in count and order. An
    ''' overloaded or missing name throws.
    ''' </summary>
    Friend Shared Shadows Sub Llamar(f As Object, metodo As String, ParamArray args As Object())
        f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(f, args)
    End Sub

    Friend Shared Function Mensaje(f As Form) As String
        ' Each form driven here reports its outcome in a label named lblEstado.
        Return Campo(Of Label)(f, "lblEstado").Text
    End Function

    ''' <summary>Corre la accion contestando Si/Aceptar en cada aviso que abra (llevan el titulo del formulario).</summary>
    Private Shared Sub Contestando(f As Form, accion As Action)
        ' A WinForms timer ticks on the UI thread, so it only fires while accion pumps messages,
        ' as a modal dialog does; every 200 ms it scans the open forms.
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       ' A dialog is recognised by sharing the form's caption
                                       ' without being the form itself; the list is copied first
                                       ' because clicking closes forms and changes OpenForms.
                                       For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot f AndAlso x.Text = f.Text AndAlso x.Visible).ToList()
                                           ' A button counts as affirmative by its DialogResult or
                                           ' by its English or Spanish caption.
                                           Dim boton = ventana.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.Yes OrElse b.DialogResult = DialogResult.OK OrElse
                                                                                                              {"Yes", "OK", "Si", "Sí", "Aceptar"}.Contains(b.Text))
                                           If boton IsNot Nothing Then boton.PerformClick()
                                       Next
                                   End Sub
            reloj.Start()
            ' Leaving the Using disposes the timer, so nothing is clicked after accion returns.
            accion()
        End Using
    End Sub

    ''' <summary>El lunes de la semana pasada: una semana de nomina ya concluida.</summary>
    Friend Shared Function LunesPasado() As Date
        ' DayOfWeek gives Sunday as 0, so (n + 6) mod 7 is the number of days since Monday. On a
        ' Wednesday, (3 + 6) mod 7 = 2 goes back to this Monday, and 7 more gives last Monday. On
        ' a Sunday, (0 + 6) mod 7 = 6.
        Return Date.Today.AddDays(-((CInt(Date.Today.DayOfWeek) + 6) Mod 7) - 7)
    End Function

    ''' <summary>Alta de un empleado por la ficha; devuelve su id.</summary>
    Private Shared Function Contratar(f As TELTAREL.EmpleadosNominaForm, numero As String, nombre As String, periodoId As Integer) As Integer
        ' Limpiar runs first so each hire starts from an empty record rather than the previous
        ' one.
        Llamar(f, "Limpiar")
        Campo(Of TextBox)(f, "txtNumero").Text = numero
        Campo(Of TextBox)(f, "txtNombre").Text = nombre
        Campo(Of TextBox)(f, "txtApellido").Text = "Prueba"
        ' SelectedValue only takes effect if the combo is bound with period ids as its values.
        Campo(Of ComboBox)(f, "cboPeriodo").SelectedValue = periodoId
        Campo(Of NumericUpDown)(f, "nudSueldo").Value = 2100D
        Campo(Of DateTimePicker)(f, "dtpIngreso").Value = LunesPasado().AddDays(-30)
        Llamar(f, "Guardar")
        ' The id is read from the form's private actual field after Guardar; callers assert it is
        ' above 0.
        Return Campo(Of TELTAREL.EmpleadoNominaDTO)(f, "actual").Id
    End Function

    <Fact>
    Public Sub Nomina_DosAltas_PrenominaConPrestamoYFalta_SeCierraYSusRecibosSalenEnPdf()
        ' Five hex characters make names unique per run, so the COUNT queries only see this test's
        ' rows.
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5)
        Dim periodoId = TELTAREL.ClienteApi.NominaGuardarPeriodo(0, "SEMANAL", 7, True)
        Dim ana, beto As Integer
        Using f As New TELTAREL.EmpleadosNominaForm(False)
            f.Show()
            Application.DoEvents()
            ' Quien checa en el reloj necesita su numero: el formulario lo dice y no guarda.
            Campo(Of TextBox)(f, "txtNombre").Text = "Sin numero " & sufijo
            Llamar(f, "Guardar")
            Assert.Contains("necesita su numero", Mensaje(f))
            ' Checks by SQL that nothing was inserted, not only the message.
            Assert.Equal(0L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM nom_empleados WHERE nombre = 'Sin numero {sufijo}'")))
            ' Random number from 1000 to 8999; the second hire takes the next number, so the two
            ' differ.
            Dim numero = New Random().Next(1000, 9000)
            ana = Contratar(f, CStr(numero), "Ana " & sufijo, periodoId)
            beto = Contratar(f, CStr(numero + 1), "Beto " & sufijo, periodoId)
        End Using
        Assert.True(ana > 0 AndAlso beto > 0)
        ' Both hires must have checking type 2 and the 2100 salary; LIKE '% suffix' matches both
        ' through their name ending.
        Assert.Equal(2L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM nom_empleados WHERE nombre LIKE '% {sufijo}' AND tipo_empleado_checada_id = 2 AND sueldo = 2100")))

        ' Ana checa de lunes a sabado; Beto falta el miercoles y el sabado, y debe un prestamo.
        Dim lunes = LunesPasado()
        ' Offsets 2 and 5 are Wednesday and Saturday, so the second hire has two absences; punches
        ' are at 07:54 and 07:48.
        For d = 0 To 5
            TELTAREL.ClienteApi.ChecadoresChecadaManual(ana, lunes.AddDays(d).AddHours(7.9), 0, "prueba")
            If d <> 2 AndAlso d <> 5 Then TELTAREL.ClienteApi.ChecadoresChecadaManual(beto, lunes.AddDays(d).AddHours(7.8), 0, "prueba")
        Next
        TELTAREL.ClienteApi.NominaCrearPrestamo(New TELTAREL.PrestamoEmpleadoDTO With {.EmpleadoId = beto, .PeriodoId = periodoId,
            .FechaPrestamo = lunes.AddDays(-7), .MontoTotal = 1000D, .MontoDescuento = 200D, .Periodicidad = "SEMANAL", .Observaciones = "prueba"})

        Dim prenominaId As Integer
        Using f As New TELTAREL.PrenominaForm()
            f.Show()
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboPeriodo").SelectedValue = periodoId
            Campo(Of DateTimePicker)(f, "dtpDesde").Value = lunes
            Campo(Of DateTimePicker)(f, "dtpHasta").Value = lunes.AddDays(6)
            ' Calcular is public and fills Resultado, which is read before anything is saved.
            f.Calcular()
            Dim r = f.Resultado
            Assert.NotNull(r)
            Dim eAna = r.Empleados.Single(Function(x) x.EmpleadoId = ana)
            Dim eBeto = r.Empleados.Single(Function(x) x.EmpleadoId = beto)
            Assert.Equal(0, eAna.Faltas)
            Assert.Equal(2, eBeto.Faltas)
            Assert.Equal(200D, eBeto.Prestamos)
            ' The second hire's net is lower after two absences and the 200 deduction.
            Assert.True(eBeto.Neto < eAna.Neto)
            ' Guardar(True) runs inside Contestando so that each confirmation it opens is answered
            ' affirmatively.
            Contestando(f, Sub() f.Guardar(True))
            prenominaId = f.Resultado.PrenominaId
            Assert.Equal("CERRADA", f.Resultado.Estado)
        End Using
        ' Checks the stored state as well, not only the form's result.
        Assert.Equal("CERRADA", CStr(servidor.Consultar("SELECT estado FROM nom_prenominas WHERE id = " & prenominaId)))

        Using f As New TELTAREL.RecibosNominaForm(prenominaId)
            f.Show()
            Application.DoEvents()
            Llamar(f, "GenerarPdf")
            Assert.True(File.Exists(f.UltimoPdf), Mensaje(f))
            ' A PDF file begins with the ASCII bytes %PDF.
            Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(File.ReadAllBytes(f.UltimoPdf), 0, 4))
        End Using
    End Sub

    ' The loans report on a machine whose culture writes decimals with a comma: a loan of 1000.50 sums as 1000.50.
    <Fact>
    Public Sub ReportePrestamos_ConComaDecimalSumaLoPrestado()
        Dim periodoId = TELTAREL.ClienteApi.NominaGuardarPeriodo(0, "SEMANAL", 7, True)
        Dim empleado As Integer
        Using f As New TELTAREL.EmpleadosNominaForm(False)
            f.Show()
            Application.DoEvents()
            empleado = Contratar(f, CStr(New Random().Next(10000, 99999)), "Prestamo " & Guid.NewGuid().ToString("N").Substring(0, 5), periodoId)
        End Using
        TELTAREL.ClienteApi.NominaCrearPrestamo(New TELTAREL.PrestamoEmpleadoDTO With {.EmpleadoId = empleado, .PeriodoId = periodoId,
            .FechaPrestamo = Date.Today, .MontoTotal = 1000.5D, .MontoDescuento = 100D, .Periodicidad = "SEMANAL", .Observaciones = "prueba"})
        ' The culture is saved and restored in Finally so that es-ES does not carry over to later
        ' tests on this thread.
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        ' es-ES writes 1000.5 as 1000,5, the case under test.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            Using f As New TELTAREL.ReportesNominaForm()
                ' Sets the private preEmpleadoId directly, filtering the report to this employee
                ' without the picker.
                f.GetType().GetField("preEmpleadoId", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, empleado)
                Llamar(f, "CargarPrestamos")
                ' The expected text uses the same formatter under the same culture; the trailing
                ' space marks the end of the amount.
                Assert.Contains("Monto: " & TELTAREL.FormatoPos.MonedaConSigno(1000.5D) & " ", Campo(Of Label)(f, "lblPreResumen").Text)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    ' The advances and loans reports: clearing the employee box after picking one goes back to every employee.
    <Fact>
    Public Sub Reportes_BorrarElEmpleadoQuitaSuFiltro()
        Using f As New TELTAREL.ReportesNominaForm()
            ' Runs the same check for the advances (Ade) and loans (Pre) sections, building
            ' control, method and field names from the prefix.
            For Each t In {"Ade", "Pre"}
                Campo(Of TextBox)(f, "txt" & t & "Empleado").Text = "1"
                ' Picks employee 1; emptying the box afterwards must reset the private id field to
                ' 0, meaning every employee.
                Llamar(f, "Seleccionar" & t & "Empleado", 1)
                Campo(Of TextBox)(f, "txt" & t & "Empleado").Text = ""
                ' The field name is the lowercased prefix plus EmpleadoId, for example
                ' preEmpleadoId.
                Assert.Equal(0, Campo(Of Integer)(f, LCase(t) & "EmpleadoId"))
            Next
        End Using
    End Sub

    ' The per-employee report: an employee whose concepts are taller than a sheet prints on one page,
    ' and the document ends.
    <Fact>
    Public Sub Reporte_PorEmpleadoMasAltoQueLaHojaTermina()
        ' One block with 100 concepts, more than the printable area holds.
        Dim bloque As New TELTAREL.modImpresionPorEmpleado.BloqueEmpleado With {.Encabezado = "Empleado"}
        For i = 1 To 100
            bloque.Conceptos.Add(New TELTAREL.modImpresionPorEmpleado.ConceptoImpreso With {.Concepto = "Bono " & i, .Importe = 1D})
        Next
        Dim doc = TELTAREL.modImpresionPorEmpleado.CrearDocumento(New List(Of TELTAREL.modImpresionPorEmpleado.BloqueEmpleado) From {bloque}, "Reporte", "")
        Dim paginas = 0
        Dim pagina As System.Drawing.Printing.PrintPageEventArgs
        ' An 850 by 1100 bitmap supplies the Graphics; the margin rectangle is 770 by 1020, inset
        ' 40 units.
        Using hoja As New System.Drawing.Bitmap(850, 1100), g = System.Drawing.Graphics.FromImage(hoja)
            Do
                pagina = New System.Drawing.Printing.PrintPageEventArgs(g, New System.Drawing.Rectangle(40, 40, 770, 1020), New System.Drawing.Rectangle(0, 0, 850, 1100), Nothing)
                ' OnPrintPage is protected, so it is called by reflection with fresh event args
                ' for each page, as the print loop does.
                Llamar(doc, "OnPrintPage", pagina)
                paginas += 1
            Loop While pagina.HasMorePages AndAlso paginas < 5
        End Using
        ' The cap of 5 keeps a document that never ends from looping; exactly one page is
        ' expected.
        Assert.Equal(1, paginas)
    End Sub

    <Fact>
    Public Sub Taller_SinUnidadNoSeRegistra_ConUnidadYServicioExternoSi()
        Dim placa = "T" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        ' Inserted by SQL before the order, with codes built from the plate so that repeated runs
        ' do not collide.
        servidor.Consultar($"INSERT INTO cat_almacenes (sucursal_id, codigo, nombre, tipo, activo) VALUES (1, 'R{placa}', 'Refacciones {placa}', 'REFACCIONES', true)")
        Dim vehiculo = TELTAREL.ClienteApi.GuardarVehiculo(0, placa, "", "Marca", "Modelo", 2020, 1, "", "", Date.Today, Date.Today.AddYears(1), Date.Today.AddYears(1),
                                                            1000D, True, "", "", "", 0D, False, "", "", "", False)
        ' RETURNING id yields the new supplier's id, which the external workshop is tied to.
        Dim proveedor = CInt(servidor.Consultar($"INSERT INTO cat_proveedores (codigo, nombre, activo) VALUES ('P{placa}', 'Taller {placa} SA', true) RETURNING id"))
        Dim taller = TELTAREL.ClienteApi.GuardarTallerExterno(0, "E" & placa, "Taller " & placa, proveedor, "", "", "", "", "", "", "", False, "", "", True)
        Using f As New TELTAREL.OrdenTallerForm()
            f.Show()
            Application.DoEvents()
            Campo(Of TextBox)(f, "txtServicio").Text = "Cambio de frenos"
            Campo(Of NumericUpDown)(f, "nudCostoExterno").Value = 850D
            ' The first Registrar has no vehicle selected and must be refused.
            Llamar(f, "Registrar")
            Assert.Equal("Elige la unidad que entra al taller.", Mensaje(f))
            Campo(Of ComboBox)(f, "cboVehiculo").SelectedValue = vehiculo
            Campo(Of ComboBox)(f, "cboTaller").SelectedValue = taller
            Llamar(f, "Registrar")
            ' OrdenId above 0 means the order was saved; otherwise the status text explains why.
            Assert.True(f.OrdenId > 0, Mensaje(f))
        End Using
        ' Exactly one order row links this vehicle and this workshop.
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM log_ordenes_taller WHERE vehiculo_id = {vehiculo} AND taller_externo_id = {taller}")))
    End Sub
End Class

''' <summary>
''' The panel's server with a ZKTeco clock on 127.0.0.1:4370 (the stand-in in stubs/zkteco, which the
''' server's clock agent reads): employee 501 punched in on time last Monday and late on Tuesday.
''' </summary>
Public Class ServidorConReloj
    Inherits ServidorDelPanel

    ''' <summary>
    ''' A shared initializer runs when the class is first used, so the variable is set before any
    ''' instance of this server exists.
    ''' </summary>
    Private Shared ReadOnly Reloj As String = PrepararReloj()

    Private Shared Function PrepararReloj() As String
        Dim lunes = ClienteNominaTests.LunesPasado()
        ' A GUID in the file name keeps separate runs from sharing a file.
        Dim archivo = Path.Combine(Path.GetTempPath(), "reloj_h17_" & Guid.NewGuid().ToString("N") & ".json")
        ' One clock on loopback port 4370 with user 501 and two punches. Monday's is at 07:54 (7.9
        ' h) and Tuesday's at 08:19:48 (8.33 h): before and after the 08:00 entry given to the
        ' employee later.
        File.WriteAllText(archivo, "{""Relojes"":[{""Ip"":""127.0.0.1"",""Puerto"":4370,""Serial"":""ZK1"",""DesfaseSegundos"":0," &
            """Usuarios"":[{""Numero"":""501"",""Nombre"":""CHECA 501"",""Activo"":true}],""Checadas"":[" &
            $"{{""Numero"":""501"",""FechaHora"":""{lunes.AddHours(7.9):yyyy-MM-ddTHH:mm:ss}"",""VerifyMode"":1,""TipoMarca"":0,""WorkCode"":0}}," &
            $"{{""Numero"":""501"",""FechaHora"":""{lunes.AddDays(1).AddHours(8.33):yyyy-MM-ddTHH:mm:ss}"",""VerifyMode"":1,""TipoMarca"":0,""WorkCode"":0}}]}}]}}")
        ' The server starts its clock agent with its own environment, which it takes from this process.
        Environment.SetEnvironmentVariable("TELTAREL_RELOJ_ZKTECO", archivo)
        Return archivo
    End Function
End Class

' 002: the time-clock screens: a clock typed in its catalogue, its punches downloaded,
' its numbers tied to the payroll employees and the punches shown per employee and day.
Public Class ClienteChecadoresTests
    Inherits ClienteContraServidor(Of ServidorConReloj)

    Public Sub New(s As ServidorConReloj)
        MyBase.New(s, enCaja:=True)
    End Sub

    <Fact>
    Public Sub Reloj_SinNombreNoSeGuarda_SusChecadasSeDescarganSeHomologanYSeVenPorEmpleado()
        Using f As New TELTAREL.RelojesForm()
            f.Show()
            Application.DoEvents()
            ClienteNominaTests.Campo(Of TextBox)(f, "txtIp").Text = "127.0.0.1"
            ' The IP alone is not enough; a clock without a name is refused.
            ClienteNominaTests.Llamar(f, "Guardar")
            Assert.Equal("Escribe el nombre del checador.", ClienteNominaTests.Mensaje(f))
            ClienteNominaTests.Campo(Of TextBox)(f, "txtNombre").Text = "Reloj de entrada"
            ClienteNominaTests.Llamar(f, "Guardar")
            Assert.Equal("Checador guardado.", ClienteNominaTests.Mensaje(f))
        End Using
        ' Confirms the row by name, IP and active flag.
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM chk_relojes WHERE nombre = 'Reloj de entrada' AND ip = '127.0.0.1' AND activo")))

        Using f As New TELTAREL.DescargarChecadasForm()
            f.Show()
            Application.DoEvents()
            ClienteNominaTests.Llamar(f, "Descargar")
            ' One clock and two new punches are expected: the two written by ServidorConReloj.
            Assert.StartsWith("1 checador(es): 2 checadas nuevas", ClienteNominaTests.Mensaje(f))
        End Using

        ' The employee gets number 501, the clock user's number, and an 08:00 entry time.
        Dim empleado = TELTAREL.ClienteApi.NominaGuardarEmpleado(New TELTAREL.EmpleadoNominaDTO With {.Nombre = "Checa", .Apellido = "Quinientos",
            .NumeroEmpleado = "501", .SucursalId = 1, .TipoEmpleadoChecadaId = 2, .HoraEntrada = "08:00:00", .HoraSalida = "17:00:00"})
        Using f As New TELTAREL.HomologarEmpleadosForm()
            f.Show()
            Application.DoEvents()
            ClienteNominaTests.Campo(Of ComboBox)(f, "cboEmpleado").SelectedValue = empleado
            ClienteNominaTests.Llamar(f, "Homologar")
            ' The message names the clock user and then the payroll employee it was tied to.
            Assert.StartsWith("Homologado CHECA 501 -> Checa Quinientos", ClienteNominaTests.Mensaje(f))
        End Using
        ' numero_checada is cast to text, so the comparison holds whatever the column's type.
        Assert.Equal(CLng(empleado), CLng(servidor.Consultar("SELECT empleado_id FROM chk_empleados_reloj WHERE numero_checada::text = '501'")))

        Dim lunes = ClienteNominaTests.LunesPasado()
        Using f As New TELTAREL.ChecadasEmpleadoForm()
            f.Show()
            Application.DoEvents()
            ClienteNominaTests.Campo(Of ComboBox)(f, "cboEmpleado").SelectedValue = empleado
            ' Tuesday to Monday is a reversed range, which the form refuses before querying.
            ClienteNominaTests.Campo(Of DateTimePicker)(f, "dtpDesde").Value = lunes.AddDays(1)
            ClienteNominaTests.Campo(Of DateTimePicker)(f, "dtpHasta").Value = lunes
            ClienteNominaTests.Llamar(f, "Consultar")
            Assert.Equal("La fecha inicial no puede ser mayor a la fecha final.", ClienteNominaTests.Mensaje(f))
            ClienteNominaTests.Campo(Of DateTimePicker)(f, "dtpDesde").Value = lunes
            ' Monday to Wednesday covers three days: on time Monday, late Tuesday, and Wednesday,
            ' with no punch, an absence.
            ClienteNominaTests.Campo(Of DateTimePicker)(f, "dtpHasta").Value = lunes.AddDays(2)
            ClienteNominaTests.Llamar(f, "Consultar")
            Dim dias = CType(ClienteNominaTests.Campo(Of DataGridView)(f, "grid").DataSource, DataTable)
            ' Rows are sorted by date before comparing, so the grid's own order does not matter.
            Dim estados = dias.Rows.Cast(Of DataRow)().OrderBy(Function(r) CDate(r("fecha"))).Select(Function(r) CStr(r("estado_filtro"))).ToList()
            Assert.Equal({"EN_TIEMPO", "TARDE", "FALTA"}, estados)
        End Using
    End Sub
End Class

' Drives the Human Resources, shipment and loan forms by setting their private controls and
' calling their handlers directly, then checks with SQL through servidor.Consultar what the built
' server stored. Each test tags its data with a random six-character code so that repeated runs
' against the same database don't collide. AlAbrir lets a test act on a modal dialog that a
' handler opens: a timer that ticks inside the dialog's message loop finds the dialog and runs the
' action. Elegir selects a grid row by its id, so handlers that act on the current row use that
' row.
Imports System.Reflection
Imports System.Windows.Forms

' 002: the Human Resources, shipment and loan screens against the built server,
' logged in as the factory admin: a document type required of everyone, entered in its catalogue, is
' filed in a new employee's record with its scan; an INFONAVIT credit is entered; a shipment of a sale
' is created and its freight charged; a payroll loan is granted and paid off.
Public Class ClienteRecursosHumanosTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        ' The base constructor must leave a logged-in session, because every test here calls the
        ' API and the forms as that user.
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    <Fact>
    Public Sub Expediente_DocumentoParaTodosSeEntregaConSuEscaneo()
        ' Six upper-case hex characters from a new GUID keep the catalogue key unique for each
        ' run.
        Dim clave = "ACTA" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Using f As New TELTAREL.RhDocumentoTiposForm(), d As New Dialogos()
            Campo(Of TextBox)(f, "txtClave").Text = clave
            Campo(Of TextBox)(f, "txtNombre").Text = "Acta de nacimiento " & clave
            Campo(Of CheckBox)(f, "chkObligatorio").Checked = True
            Campo(Of CheckBox)(f, "chkVence").Checked = True
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Guardado.", d.Ultimo())
        End Using
        ' The filter on obligatorio means this lookup finds the type only if it was saved with the
        ' required check box set.
        Dim tipoId = CInt(servidor.Consultar("SELECT id FROM rh_documento_tipos WHERE obligatorio AND clave = '" & clave & "'"))
        ' Apellido carries the key, so the employee's full name is unique and the EndsWith check
        ' on txtEmpleado can match it.
        Dim empleadoId = TELTAREL.ClienteApi.NominaGuardarEmpleado(New TELTAREL.EmpleadoNominaDTO With {
            .Nombre = "Rosa", .Apellido = clave, .Checa = False, .SucursalId = 1, .FechaIngreso = Date.Today.AddDays(-10)})

        Using f As New TELTAREL.RhExpedienteForm(), d As New Dialogos()
            f.Show()
            Application.DoEvents()
            Llamar(f, "AsignarEmpleado", empleadoId)
            Assert.EndsWith("Rosa " & clave, Campo(Of TextBox)(f, "txtEmpleado").Text)
            Dim grid = Campo(Of DataGridView)(f, "grid")
            ' This is a function, not a fixed row, so each call searches the grid again and reads
            ' the row as it stands after Guardar refreshes it.
            Dim fila = Function() grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells("documento_tipo_id").Value) = tipoId)
            Assert.Equal("FALTA", fila().Cells("situacion").Value)
            ' Making this document type's row current is what ties the dates, state and scan given
            ' to Guardar to that document.
            grid.CurrentCell = fila().Cells("documento")
            Dim emision = Campo(Of DateTimePicker)(f, "dtpEmision"), vence = Campo(Of DateTimePicker)(f, "dtpVence")
            emision.Checked = True : emision.Value = Date.Today
            ' Expiring before it was issued: the form says so and sends nothing.
            vence.Checked = True : vence.Value = Date.Today.AddDays(-1)
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("La fecha de vencimiento no puede ser anterior a la de emisión.", d.Ultimo())
            ' The refused save must also leave the employee's record empty on the server, not only
            ' show the message.
            Assert.Equal(0L, CLng(servidor.Consultar("SELECT COUNT(*) FROM rh_empleado_documentos WHERE empleado_id = " & empleadoId)))

            vence.Value = Date.Today.AddYears(1)
            Campo(Of ComboBox)(f, "cboEstado").SelectedItem = "VALIDADO"
            ' The scan as ElegirArchivo reads it from the file the user picks.
            Dim pdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4 acta")
            ' The scan is placed straight into the form's private pending-file field. Its 13 ASCII
            ' bytes are what the database check below expects in both the declared size and the
            ' blob.
            f.GetType().GetField("archivoPendiente", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f,
                New TELTAREL.RhArchivoDTO With {.Nombre = "acta.pdf", .ContenidoBase64 = Convert.ToBase64String(pdf), .Bytes = pdf.Length})
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            ' Only the earlier date message was shown during the whole form, so a successful save
            ' adds no message.
            Assert.Single(d.Textos)
            Assert.Equal("Validado", fila().Cells("situacion").Value)
        End Using
        ' archivo_bytes and the blob length are both 13, so the base64 content was decoded and
        ' stored whole, not just its declared size.
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM rh_empleado_documentos WHERE estado = 'VALIDADO' AND archivo_nombre = 'acta.pdf' AND archivo_bytes = 13 AND length(archivo_blob) = 13 AND empleado_id = " & empleadoId & " AND documento_tipo_id = " & tipoId)))
    End Sub

    ''' <summary>Runs accion on the dialog of type T that the form opens while hacer runs.</summary>
    Private Shared Sub AlAbrir(Of T As Form)(accion As Action(Of T), hacer As Action)
        ' This flag stops accion from running twice, because the timer keeps ticking while the
        ' dialog stays open.
        Dim hecho = False
        ' A Windows Forms timer ticks on the UI thread, including inside the nested message loop
        ' of a dialog that hacer opens modally, so accion runs while hacer is still waiting.
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       ' Only a visible instance counts, so a form of type T that
                                       ' exists but isn't shown yet is skipped until a later tick.
                                       Dim v = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                       If hecho OrElse v Is Nothing Then Return
                                       hecho = True
                                       accion(v)
                                   End Sub
            reloj.Start()
            hacer()
        End Using
        ' If hacer returned without ever showing T, the test fails and names the dialog type.
        Assert.True(hecho, GetType(T).Name & " no se abrio")
    End Sub

    Private Shared Sub Elegir(grid As DataGridView, id As Long)
        ' Single fails if no row, or more than one row, has that id. The first visible cell is
        ' chosen because DataGridView rejects a current cell in a hidden column, and the id column
        ' may be hidden.
        grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CLng(r.Cells("id").Value) = id).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
    End Sub

    <Fact>
    Public Sub Embarque_UnaVentaSeEmbarcaYSuFleteSeCobra()
        Dim s = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        ' The vehicle, driver, credit customer and SERVICIO article are inserted directly, each
        ' coded with this run's suffix.
        Dim veh = CInt(servidor.Consultar($"INSERT INTO log_vehiculos (placa, aplica_carta_porte, activo, sucursal_id) VALUES ('E{s}', FALSE, TRUE, 1) RETURNING id"))
        Dim cho = CInt(servidor.Consultar($"INSERT INTO log_choferes (codigo, nombre, activo) VALUES ('E{s}', 'Chofer E{s}', TRUE) RETURNING id"))
        Dim cliente = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo, lista_precio_id, limite_credito, plazo_credito_dias) VALUES (1, 'E{s}', 'Cliente E{s}', true, 1, 10000, 30) RETURNING id"))
        Dim servicio = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id) VALUES ('FL{s}', 'Flete {s}', 1, 'SERVICIO', 2, 1, true, 1) RETURNING id"))
        ' The sale is a paid VS0201 document with home delivery, total 500 and balance 0. Its
        ' folio is random from 800000 to 899999.
        Dim venta = CLng(servidor.Consultar($"INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, usuario_id, moneda_id, cliente_id, fecha, folio, total, saldo, estatus, envia_domicilio) SELECT id, 1, 1, 1, {cliente}, now(), {New Random().Next(800000, 900000)}, 500, 0, 'PAGADO', TRUE FROM ven_tipos_documento WHERE codigo = 'VS0201' RETURNING id"))

        Dim embarque As Integer
        Using f As New TELTAREL.EmbarqueForm(), d As New Dialogos()
            f.Show()
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboVehiculo").SelectedValue = veh
            Campo(Of ComboBox)(f, "cboChofer").SelectedValue = cho
            ' A trip with nothing to carry: the form says so and saves nothing.
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Agrega al menos un documento.", d.Ultimo())
            ' AgregarDocumento opens the document search. Inside it, the test selects the sale and
            ' confirms with Seleccionar, which adds the sale to the trip.
            AlAbrir(Of TELTAREL.BuscarDocumentoEmbarqueForm)(Sub(b)
                                                                 Elegir(Campo(Of DataGridView)(b, "grid"), venta)
                                                                 Llamar(b, "Seleccionar", Nothing, EventArgs.Empty)
                                                             End Sub, Sub() Llamar(f, "AgregarDocumento", Nothing, EventArgs.Empty))
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            ' The lookup finds the shipment only if it links this sale with the chosen vehicle and
            ' driver, so the query itself checks what Guardar stored.
            embarque = CInt(servidor.Consultar($"SELECT e.id FROM log_embarques e JOIN log_embarques_documentos ed ON ed.embarque_id = e.id WHERE ed.documento_id = {venta} AND e.vehiculo_id = {veh} AND e.chofer_id = {cho}"))
            Assert.Equal("Embarque creado (#" & embarque & ").", d.Ultimo())
        End Using

        Using f As New TELTAREL.ConsultaEmbarquesForm(), d As New Dialogos()
            f.Show()
            Application.DoEvents()
            Elegir(Campo(Of DataGridView)(f, "grid"), embarque)
            ' CobrarFleteClick opens the freight dialog for the selected shipment. The test fills
            ' it as a VS0103 document for the same customer, with the service article at 250.
            AlAbrir(Of TELTAREL.CobrarFleteForm)(Sub(c)
                                                     Campo(Of ComboBox)(c, "cboTipoDocumento").SelectedValue = "VS0103"
                                                     Llamar(c, "SeleccionarCliente", cliente)
                                                     Llamar(c, "SeleccionarArticulo", servicio)
                                                     Campo(Of TextBox)(c, "txtImporte").Text = "250"
                                                     Llamar(c, "Aceptar", Nothing, EventArgs.Empty)
                                                 End Sub, Sub() Llamar(f, "CobrarFleteClick", Nothing, EventArgs.Empty))
            Assert.StartsWith("Documento generado (#", d.Ultimo())
        End Using
        ' A single joined row proves the shipment points to the generated sale, for that customer
        ' and service article, with importe_flete 250.
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM log_embarques e JOIN ven_documentos v ON v.id = e.documento_venta_id JOIN ven_documentos_detalle dd ON dd.documento_id = v.id WHERE e.id = {embarque} AND e.importe_flete = 250 AND v.cliente_id = {cliente} AND dd.articulo_id = {servicio}")))
    End Sub

    <Fact>
    Public Sub Prestamo_SeOtorgaEnSuPantallaYSeLiquida()
        Dim s = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        ' A weekly period of 7 days is created so that the loan employee belongs to a payroll
        ' period.
        Dim periodoId = TELTAREL.ClienteApi.NominaGuardarPeriodo(0, "SEMANAL", 7, True)
        Dim empleado = TELTAREL.ClienteApi.NominaGuardarEmpleado(New TELTAREL.EmpleadoNominaDTO With {
            .Nombre = "Luis", .Apellido = s, .Checa = False, .SucursalId = 1, .PeriodoId = periodoId, .Sueldo = 2100D, .FechaIngreso = Date.Today.AddYears(-1)})
        Dim prestamo As Integer
        Using f As New TELTAREL.PrestamosEmpleadosForm(), d As New Dialogos()
            f.Show()
            Application.DoEvents()
            ' Granting with no employee chosen: the form asks for one.
            Llamar(f, "Otorgar", Nothing, EventArgs.Empty)
            Assert.Equal("Elige el empleado (F9 en el campo).", d.Ultimo())
            Llamar(f, "SeleccionarEmpleado", empleado)
            Campo(Of TextBox)(f, "txtMonto").Text = "1000"
            Campo(Of TextBox)(f, "txtDescuento").Text = "200"
            Llamar(f, "Otorgar", Nothing, EventArgs.Empty)
            ' Right after granting, the pending balance equals the full 1000, and the 200 discount
            ' is stored in its own column.
            prestamo = CInt(servidor.Consultar($"SELECT id FROM nom_prestamos WHERE empleado_id = {empleado} AND monto_total = 1000 AND monto_descuento = 200 AND saldo_pendiente = 1000"))
            Elegir(Campo(Of DataGridView)(f, "grid"), prestamo)
            ' Liquidar acts on the loan that Elegir made current in the grid.
            Llamar(f, "Liquidar", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM nom_prestamos WHERE id = {prestamo} AND estado = 'LIQUIDADO' AND saldo_pendiente = 0")))
    End Sub

    ' A credit chosen in the list and saved again keeps its start and end dates (a retired one, so the other
    ' tests' lists of current credits don't show it).
    <Fact>
    Public Sub Credito_ElegidoYGuardadoConservaSusFechas()
        Dim s = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim empleado = TELTAREL.ClienteApi.NominaGuardarEmpleado(New TELTAREL.EmpleadoNominaDTO With {
            .Nombre = "Luz", .Apellido = s, .Checa = False, .SucursalId = 1, .Sueldo = 2100D, .FechaIngreso = Date.Today.AddYears(-1)})
        ' The credit is created through the API, not the form, with fixed start and end dates to
        ' compare against after the form saves it again.
        Dim id = TELTAREL.ClienteApi.RhCreditoGuardar(New TELTAREL.RhCreditoDTO With {.EmpleadoId = empleado, .Tipo = "FONACOT", .NumeroCredito = "FON" & s,
            .TipoDescuento = "CUOTA_FIJA", .ValorDescuento = 100D, .SaldoInicial = 1000D, .FechaInicio = New Date(2025, 3, 15), .FechaFin = New Date(2027, 3, 15), .Activo = False})
        Using f As New TELTAREL.RhCreditosForm(), d As New Dialogos()
            f.Show()
            Application.DoEvents()
            ' The credit is inactive, so the grid lists it only once the active-only filter is
            ' cleared.
            Campo(Of CheckBox)(f, "chkSoloActivos").Checked = False
            Elegir(Campo(Of DataGridView)(f, "grid"), id)
            ' Saving without editing any field must write back the same dates that the form loaded
            ' from the chosen row.
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Credito guardado.", d.Ultimo())
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM rh_creditos WHERE id = {id} AND fecha_inicio = '2025-03-15' AND fecha_fin = '2027-03-15'")))
    End Sub

    <Fact>
    Public Sub Credito_InfonavitSeCapturaConSuTipoDeDescuento()
        Dim s = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim empleado = TELTAREL.ClienteApi.NominaGuardarEmpleado(New TELTAREL.EmpleadoNominaDTO With {
            .Nombre = "Eva", .Apellido = s, .Checa = False, .SucursalId = 1, .Sueldo = 2100D, .FechaIngreso = Date.Today.AddYears(-1)})
        Using f As New TELTAREL.RhCreditosForm(), d As New Dialogos()
            f.Show()
            Application.DoEvents()
            ' Type and discount kind are never set here, so the INFONAVIT and CUOTA_FIJA expected
            ' below are the values the freshly opened form starts with.
            Llamar(f, "SeleccionarEmpleado", empleado)
            Campo(Of TextBox)(f, "txtNumero").Text = "INF" & s
            Campo(Of NumericUpDown)(f, "nudValor").Value = 350D
            Campo(Of NumericUpDown)(f, "nudSaldoInicial").Value = 5000D
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Credito guardado.", d.Ultimo())
        End Using
        ' The typed initial balance of 5000 must be stored as the new credit's current balance.
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM rh_creditos WHERE empleado_id = {empleado} AND tipo = 'INFONAVIT' AND tipo_descuento = 'CUOTA_FIJA' AND valor_descuento = 350 AND saldo_actual = 5000")))
    End Sub
End Class

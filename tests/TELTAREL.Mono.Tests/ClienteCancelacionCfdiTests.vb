Imports System.Net
Imports System.Reflection
Imports System.Windows.Forms

' 002: the stamped CFDIs after the stamping, against the server started with the PAC stand-in: a ticket's
' invoice cancelled from FacturarTicketForm, a PPD invoice's payment complement stamped once it is collected, and an
' invoice sent by mail from EnviarCfdiCorreoForm.
Public Class ClienteCancelacionCfdiTests
    Inherits ClienteContraServidor(Of ServidorConPac)

    Public Sub New(s As ServidorConPac)
        MyBase.New(s, enCaja:=True)
    End Sub

    ''' <summary>A ticket of 2 x 58 to a new customer rung up by the till supervisor (paid in cash, or on credit
    ''' when pagado is False), invoiced through the server with the given method; back as the admin.</summary>
    Private Function TicketFacturado(codigo As String, pagado As Boolean, metodo As String) As Long
        Dim cliente = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, rfc, regimen_fiscal, cp_fiscal, uso_cfdi_default, activo, lista_precio_id, limite_credito, plazo_credito_dias) VALUES (1, 'CC-{codigo}', 'UNIVERSIDAD ROBOTICA ESPANOLA', 'URE180429TM6', '601', '65000', 'G03', true, 1, 10000, 30) RETURNING id"))
        Dim articulo = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo, clave_prod_serv_sat, clave_unidad_sat, objeto_impuesto) VALUES ('AC-{codigo}', 'Cuaderno', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1, '14111500', 'H87', '02') RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({articulo}, 1, 100)")
        Dim ticket = VentaDelSupervisor(articulo, cliente, 2, 58D, pagado)
        If CLng(servidor.Consultar("SELECT COUNT(*) FROM cat_clientes WHERE codigo LIKE 'CC-%'")) = 1 Then ServidorConPac.EmpresaConCsd("EKU9003173C9")
        Dim r = TELTAREL.ClienteApi.TimbrarDocumento(ticket, TELTAREL.Sesion.UsuarioActualID, Nothing, If(pagado, "01", "99"), metodo)
        Assert.True(r.Exitoso, r.MensajeError)
        Return ticket
    End Function

    ''' <summary>Runs the action answering what it opens: message boxes accepted, CancelarCfdiForm first sent with
    ''' reason 01 and no replacement UUID, then with reason 02, and the supervisor's authorization signed, the mail addressed; returns
    ''' the message boxes' texts. A click that opens a dialog is posted, so that the timer goes on ticking.</summary>
    Private Shared Function Contestando(accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Dim intentos = 0
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each v In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.Modal OrElse x.GetType().Name = "MessageBoxForm").ToList()
                                           If v.GetType().Name = "MessageBoxForm" Then
                                               textos.Add(CStr(v.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(v)))
                                               v.Controls.OfType(Of Button)().First(Function(b) {"Yes", "OK"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                                           ElseIf TypeOf v Is TELTAREL.CancelarCfdiForm AndAlso Not Application.OpenForms.Cast(Of Form)().Any(Function(m) m.GetType().Name = "MessageBoxForm") Then
                                               ClienteCortesTests.Campo(Of ComboBox)(v, "cboMotivo").SelectedIndex = If(intentos = 0, 0, 1)
                                               intentos += 1
                                               Dim boton = v.Controls.OfType(Of Button)().First(Function(b) b.Text = "Cancelar CFDI")
                                               v.BeginInvoke(New Action(Sub() boton.PerformClick()))
                                           ElseIf TypeOf v Is TELTAREL.EnviarCfdiCorreoForm AndAlso ClienteCortesTests.Campo(Of TextBox)(v, "txtPara").Text = "" Then
                                               ClienteCortesTests.Campo(Of TextBox)(v, "txtPara").Text = "compras@ure.mx"
                                               v.BeginInvoke(New Action(Sub() ClienteCortesTests.Llamar(v, "Enviar", Nothing, EventArgs.Empty)))
                                           ElseIf TypeOf v Is TELTAREL.AutorizacionSupervisorForm Then
                                               ClienteCortesTests.Campo(Of TextBox)(v, "txtUsuario").Text = "supervisor"
                                               ClienteCortesTests.Campo(Of TextBox)(v, "txtPassword").Text = "supervisor"
                                               v.BeginInvoke(New Action(Sub() ClienteCortesTests.Campo(Of Button)(v, "btnAutorizar").PerformClick()))
                                           End If
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return textos
    End Function

    ' A stamped ticket's invoice cancelled from FacturarTicketForm: reason 01 without the replacement UUID is
    ' refused by CancelarCfdiForm's message; with reason 02 and the supervisor's authorization the PAC cancels
    ' it, the server marks that CFDI cancelled and
    ' CancelacionesCfdiForm lists it with its reason.
    <Fact>
    Public Sub CancelarFactura_ElPacLaCancelaYQuedaRegistrada()
        Dim ticket = TicketFacturado("T1", True, "PUE")
        Dim uuid = CStr(servidor.Consultar($"SELECT cfdi_uuid FROM ven_documentos WHERE id = {ticket}"))
        Using f As New TELTAREL.FacturarTicketForm()
            f.Show()
            Application.DoEvents()
            ClienteCortesTests.Campo(Of TextBox)(f, "txtFolio").Text = CStr(servidor.Consultar($"SELECT folio FROM ven_documentos WHERE id = {ticket}"))
            ClienteCortesTests.Llamar(f, "BuscarPorFolio")
            Dim grid = ClienteCortesTests.Campo(Of DataGridView)(f, "gridTickets")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CLng(r.Cells("id").Value) = ticket).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            Dim avisos = Contestando(Sub() ClienteCortesTests.Llamar(f, "CancelarTicket"))
            Assert.True(avisos.Any(Function(a) a.Contains("El motivo 01 exige el UUID del CFDI que sustituye a este.")), String.Join(" | ", avisos))
            Assert.True(CStr(servidor.Consultar($"SELECT cfdi_estatus FROM ven_documentos WHERE id = {ticket} AND cfdi_uuid = '{uuid}'")) = "CANCELADO", String.Join(" | ", avisos))
        End Using
        Using l As New TELTAREL.CancelacionesCfdiForm()
            Dim filas = CType(ClienteCortesTests.Campo(Of DataGridView)(l, "grid").DataSource, DataTable).Rows.Cast(Of DataRow)()
            Assert.Contains(filas, Function(r) CStr(r("uuid")) = uuid AndAlso CStr(r("motivo")) = "02")
        End Using
    End Sub

    ' A credit ticket invoiced PPD and collected later by transfer in CobranzaForm: ComplementosPagoPendientesForm
    ' lists the collection and stamps its payment complement, which leaves its UUID on the collection; stamping
    ' with no row chosen is refused by the screen's message.
    <Fact>
    Public Sub ComplementoPago_ElCobroDeUnaFacturaPpdSeTimbra()
        Dim ticket = TicketFacturado("T2", False, "PPD")
        Dim cliente = CInt(servidor.Consultar($"SELECT cliente_id FROM ven_documentos WHERE id = {ticket}"))
        Using f As New TELTAREL.CobranzaForm(cliente)
            f.Show()
            Application.DoEvents()
            Dim campo = Function(nombre As String) GetType(TELTAREL.CobroTerceroForm).GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
            Dim formas = CType(campo("cboFormaPago"), ComboBox)
            formas.SelectedIndex = Enumerable.Range(0, formas.Items.Count).First(Function(i) CStr(CType(formas.Items(i), DataRowView)("codigo")) <> "EFE")
            CType(campo("cboRepositorio"), ComboBox).SelectedIndex = 0
            CType(campo("txtImporte"), TextBox).Text = "116"
            ClienteCortesTests.Contestando(f, Sub() GetType(TELTAREL.CobroTerceroForm).GetMethod("Registrar", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {Nothing, EventArgs.Empty}))
        End Using
        Dim cobro = CLng(servidor.Consultar($"SELECT documento_pago_id FROM cxc_documentos_aplicaciones WHERE documento_cargo_id = {ticket}"))
        Using f As New TELTAREL.ComplementosPagoPendientesForm()
            f.Show()
            Application.DoEvents()
            Dim grid = ClienteCortesTests.Campo(Of DataGridView)(f, "grid")
            grid.CurrentCell = Nothing
            Dim boton = ClienteCortesTests.Campo(Of Button)(f, "btnTimbrar")
            Assert.Equal({"Selecciona un cobro de la lista."}, Contestando(Sub() boton.PerformClick()))
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CLng(r.Cells("id").Value) = cobro).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            Dim avisos = Contestando(Sub() boton.PerformClick())
            Dim uuid = Convert.ToString(servidor.Consultar($"SELECT cfdi_uuid FROM ven_documentos WHERE id = {cobro}"))
            Assert.True(uuid <> "" AndAlso avisos.Contains("Complemento de pago timbrado. UUID: " & uuid), String.Join(" | ", avisos))
        End Using
    End Sub

    ' A stamped invoice chosen in ConsultaCfdiForm and sent from its EnviarCfdiCorreoForm through the company's outgoing mail server (the SMTP stand-in
    ' of stubs/mensajeria): with no address the screen says so; with one, the mail reaches the server and the
    ' sending is recorded on the invoice.
    <Fact>
    Public Sub EnviarCorreo_LaFacturaLlegaAlServidorDeCorreo()
        Dim ticket = TicketFacturado("T3", True, "PUE")
        Dim puertos = {0, 1}.Select(Function(i)
                                        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
                                        l.Start()
                                        Dim puerto = CType(l.LocalEndpoint, IPEndPoint).Port
                                        l.Stop()
                                        Return puerto
                                    End Function).ToArray()
        Dim carpeta = Path.Combine(Path.GetTempPath(), "correo_" & Guid.NewGuid().ToString("N"))
        Dim dll = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "mensajeria", "bin", "Debug", "net10.0", "TELTAREL.Stubs.Mensajeria.dll"))
        Using correo = Process.Start(New ProcessStartInfo("dotnet", $"{dll} {puertos(0)} {puertos(1)} ventas@ejemplo.mx clave-smtp {carpeta}") With {.UseShellExecute = False})
            Try
                PanelContraServidor.Esperar(Function()
                                                Try
                                                    Using c As New Sockets.TcpClient("127.0.0.1", puertos(1))
                                                        Return True
                                                    End Using
                                                Catch
                                                    Return False
                                                End Try
                                            End Function, 30)
                TELTAREL.ClienteApi.GuardarCorreoSalida(New TELTAREL.CorreoSalidaPos.CorreoSalidaConfigDTO With {.EmpresaId = 1, .Servidor = "127.0.0.1", .Puerto = puertos(1),
                    .Seguridad = "NINGUNA", .Usuario = "ventas@ejemplo.mx", .NuevaContrasena = "clave-smtp", .NombreRemitente = "Ventas", .CorreoRemitente = "ventas@ejemplo.mx", .Activo = True, .EnviarAlTimbrar = False})
                Using f As New TELTAREL.EnviarCfdiCorreoForm(ticket)
                    f.Show()
                    Application.DoEvents()
                    ClienteCortesTests.Campo(Of TextBox)(f, "txtPara").Text = ""
                    ClienteCortesTests.Llamar(f, "Enviar", Nothing, EventArgs.Empty)
                    Assert.Equal("Escribe a que correo mandar la factura.", ClienteCortesTests.Campo(Of Label)(f, "lblAviso").Text)
                End Using
                Using f As New TELTAREL.ConsultaCfdiForm()
                    f.Show()
                    Application.DoEvents()
                    Dim grid = ClienteCortesTests.Campo(Of DataGridView)(f, "grid")
                    grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CLng(CType(r.DataBoundItem, DataRowView)("id")) = ticket).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                    Dim avisos = Contestando(Sub() ClienteCortesTests.Llamar(f, "EnviarPorCorreo"))
                    Assert.True(CBool(servidor.Consultar($"SELECT bool_and(exito) FROM fis_cfdi_envios_correo WHERE documento_id = {ticket} AND para = 'compras@ure.mx'")), String.Join(" | ", avisos))
                End Using
                Assert.Contains(Directory.GetFiles(carpeta, "*.eml"), Function(a) File.ReadAllText(a).Contains("compras@ure.mx"))
            Finally
                correo.Kill()
            End Try
        End Using
    End Sub
End Class

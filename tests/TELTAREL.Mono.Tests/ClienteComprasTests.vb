' Drives the purchase, receivables, payables and supplier screens as a real user would: reflection
' fills private controls, Pulsar clicks buttons, and Bombear pumps messages so forms finish
' loading. Outcomes are checked with direct queries on the server. The class uses one server
' fixture, and one admin session kept in shared fields across test instances. The constructor puts
' that session back before every test, so a test that logs in as another user must restore admin
' when it ends. Proveedor and Articulo create the catalogue rows through their own screens, and
' the tests then read the ids back from the database.
Imports System.Reflection
Imports System.Windows.Forms

' 002: purchases, receivables and payables screens against the built server.
Public Class ClienteComprasTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel
    ' One admin login per server: the server refuses a burst of logins.
    Private Shared admin As TELTAREL.ContextoSesion
    Private Shared puertoAdmin As Integer

    Public Sub New(s As ServidorDelPanel)
        servidor = s
        ' Logs in only for a server not seen before; later tests on the same port reuse the stored
        ' session.
        If puertoAdmin <> s.Puerto Then
            TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
            admin = Entrar("admin", "TeltaRel2026")
            puertoAdmin = s.Puerto
        End If
        ' Resets the current user on every test, because a previous test may have logged in as
        ' someone else.
        TELTAREL.Sesion.Actual = admin
    End Sub

    Private Shared Function Entrar(usuario As String, clave As String) As TELTAREL.ContextoSesion
        ' Sets the global session, and asserts it is not Nothing, so a rejected login fails here
        ' instead of in a later screen.
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login(usuario, clave, "")
        Assert.NotNull(TELTAREL.Sesion.Actual)
        TELTAREL.Sesion.SucursalPrincipalID = 1
        Return TELTAREL.Sesion.Actual
    End Function

    Private Shared Function Campo(Of T)(f As Form, nombre As String) As T
        Dim tipo = f.GetType()
        Do
            ' DeclaredOnly checks one level at a time; the loop climbs BaseType, so fields
            ' declared in a base form are also found.
            Dim c = tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
            If c IsNot Nothing Then Return CType(c.GetValue(f), T)
            tipo = tipo.BaseType
        Loop
    End Function

    Private Shared Sub Bombear()
        ' Twenty rounds of about 20 ms give the form roughly 400 ms to handle queued messages,
        ' such as loads done on Show.
        For i = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
    End Sub

    Private Shared Sub Pulsar(padre As Control, texto As String)
        ' Searches depth-first through nested containers and clicks a visible button whose caption
        ' starts with the given text.
        For Each c As Control In padre.Controls
            If TypeOf c Is Button AndAlso c.Text.StartsWith(texto) AndAlso c.Visible Then
                DirectCast(c, Button).PerformClick()
                Application.DoEvents()
                Return
            End If
            Pulsar(c, texto)
        Next
    End Sub

    ' The supplier (with credit) typed in its screen, saved; returns its id.
    Private Function Proveedor(codigo As String) As Integer
        Using f As New TELTAREL.ProveedoresForm()
            f.Show()
            Bombear()
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Campo(Of TextBox)(f, "txtNombre").Text = "Proveedor " & codigo
            ' Credit limit 50000 and 30-day term, so purchases on credit are accepted.
            Campo(Of TextBox)(f, "txtLimite").Text = "50000"
            Campo(Of TextBox)(f, "txtPlazo").Text = "30"
            Pulsar(f, "Guardar")
        End Using
        ' The screen does not hand back the new id, so it is read by the unique code just typed.
        Return CInt(servidor.Consultar("SELECT id FROM cat_proveedores WHERE codigo='" & codigo & "'"))
    End Function

    Private Sub Articulo(codigo As String, costo As String)
        Using f As New TELTAREL.ArticulosForm(Nothing)
            f.Show()
            Bombear()
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Campo(Of TextBox)(f, "txtDescripcion").Text = "Articulo " & codigo
            Dim unidad = Campo(Of ComboBox)(f, "cboUnidadBase")
            ' Picks the first unit when the form leaves the unit list empty, because the article
            ' needs a base unit.
            If unidad.SelectedIndex < 0 Then unidad.SelectedIndex = 0
            Campo(Of TextBox)(f, "txtCosto").Text = costo
            Campo(Of TextBox)(f, "txtPrecio").Text = "10"
            Pulsar(f, "Guardar")
        End Using
    End Sub

    ' A purchase of two articles typed in CompraForm (one with 16% VAT, its last cost proposed with the tax) raises their
    ' stock and leaves its total owed to the supplier; saving it without a supplier is refused by the screen's message.
    <Fact>
    Public Sub Compra_DeDosArticulosSubeExistenciaYSaldoDelProveedor()
        Dim proveedorId = Proveedor("PC-T1")
        Articulo("AC-T1", "2.50")
        Articulo("AC-T2", "1.20")
        ' Sets tax on AC-T1 after it is saved, so the purchase screen proposes its last cost with
        ' tax: 2.50 x 1.16 = 2.90.
        servidor.Consultar("UPDATE cat_articulos SET impuesto_id=1 WHERE codigo='AC-T1'")
        Using f As New TELTAREL.CompraForm()
            f.Show()
            Bombear()
            ' Saving before a supplier is chosen must leave the screen's refusal in lblEstado.
            Pulsar(f, "Guardar")
            Assert.Equal("Elige el proveedor.", Campo(Of Label)(f, "lblEstado").Text)
            Campo(Of ComboBox)(f, "cboProveedor").SelectedValue = proveedorId
            For Each renglon In {New String() {"AC-T1", "100"}, New String() {"AC-T2", "50"}}
                Campo(Of TextBox)(f, "txtCodigo").Text = renglon(0)
                Campo(Of TextBox)(f, "txtCantidad").Text = renglon(1)
                Pulsar(f, "Agregar")
            Next
            ' Item3 of the first line is the proposed cost, 2.90.
            Assert.Equal(2.9D, f.RenglonesParaPrueba(0).Item3)
            Pulsar(f, "Guardar")
            Assert.StartsWith("Se guardo el documento", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        ' Both articles start at zero stock, so 100 + 50 = 150 after the purchase.
        Assert.Equal(150D, CDec(servidor.Consultar("SELECT SUM(e.existencia) FROM cat_existencias_articulo e JOIN cat_articulos a ON a.id=e.articulo_id WHERE a.codigo IN ('AC-T1','AC-T2')")))
        ' Owed to the supplier: 100 x 2.90 + 50 x 1.20 = 290 + 60 = 350.
        Assert.Equal(350D, TELTAREL.ClienteApi.ObtenerDocumentosAbiertosProveedor(proveedorId).Sum(Function(d) d.Saldo))
    End Sub

    ' A charge typed in CargoForm is owed by the customer and shows in the customer's statement;
    ' one without an amount is refused by the screen's message.
    <Fact>
    Public Sub Cargo_QuedaEnElEstadoDeCuentaDelCliente()
        ' The customer is created directly in the database, with credit, so the charge form has an
        ' account to post to.
        Dim clienteId = CInt(servidor.Consultar("INSERT INTO cat_clientes (codigo, nombre, limite_credito, plazo_credito_dias, activo) VALUES ('CC-T1', 'Cliente CC-T1', 10000, 30, TRUE) RETURNING id"))
        Using f As New TELTAREL.CargoForm(TELTAREL.FamiliaCobranza.CuentasPorCobrar, clienteId)
            f.Show()
            Bombear()
            ' Registering with no amount must be refused with the screen's message before anything
            ' is saved.
            Pulsar(f, "Registrar cargo")
            Assert.Equal("Captura un importe mayor que cero.", Campo(Of Label)(f, "lblEstado").Text)
            Campo(Of TextBox)(f, "txtImporte").Text = "500"
            Campo(Of TextBox)(f, "txtConcepto").Text = "Flete"
            Pulsar(f, "Registrar cargo")
            Assert.StartsWith("Cargo registrado", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Using f As New TELTAREL.EstadoCuentaClienteForm(clienteId)
            f.Show()
            Bombear()
            ' Only the 500 charge appears in the new customer's history.
            Assert.Equal(1, Campo(Of DataGridView)(f, "gridHistorial").Rows.Count)
            Assert.StartsWith("Debe $500.00", Campo(Of Label)(f, "lblResumen").Text)
        End Using
    End Sub

    ' A supplier paid at the till from PagoProveedorCajaForm owes less by what was paid; paying more than is owed
    ' is refused by the screen's message. The till shift is a till supervisor's, typed in UsuariosForm.
    <Fact>
    Public Sub PagoEnCaja_BajaLoQueSeLeDebeAlProveedor()
        Dim proveedorId = Proveedor("PC-T2")
        Articulo("AC-T3", "3.00")
        Using f As New TELTAREL.CompraForm()
            f.Show()
            Bombear()
            Campo(Of ComboBox)(f, "cboProveedor").SelectedValue = proveedorId
            Campo(Of TextBox)(f, "txtCodigo").Text = "AC-T3"
            Campo(Of TextBox)(f, "txtCantidad").Text = "100"
            Pulsar(f, "Agregar")
            ' A purchase of 100 at 3.00 leaves 300 owed to the supplier.
            Pulsar(f, "Guardar")
        End Using
        Using f As New TELTAREL.UsuariosForm()
            f.Show()
            Bombear()
            Pulsar(f, "Nuevo")
            Campo(Of TextBox)(f, "txtNombre").Text = "Supervisora de caja"
            Campo(Of TextBox)(f, "txtUsuario").Text = "supcajat"
            Campo(Of TextBox)(f, "txtPassword").Text = "Caja2026t"
            Campo(Of TextBox)(f, "txtConfirmar").Text = "Caja2026t"
            Dim perfil = Campo(Of ComboBox)(f, "cboPerfil")
            ' Chooses the first profile whose text starts with SUPERVISOR_CAJA; First fails if no
            ' such profile is listed.
            perfil.SelectedIndex = Enumerable.Range(0, perfil.Items.Count).First(Function(i) perfil.Items(i).ToString().StartsWith("SUPERVISOR_CAJA"))
            Dim sucursales = Campo(Of DataGridView)(f, "gridSucursales")
            ' Assigns the user to the first branch and marks them as cashier there, so they can
            ' open a till.
            sucursales.Rows(0).Cells("Asignada").Value = True
            sucursales.Rows(0).Cells("Cajero").Value = True
            Pulsar(f, "Guardar")
        End Using
        Try
            Entrar("supcajat", "Caja2026t")
            ' Opens caja 1 with a 1000 fund under the new user, because supplier payments at the
            ' till need an open shift.
            TELTAREL.ClienteApi.AbrirCaja(1, TELTAREL.Sesion.UsuarioActualID, 1000D, "", 1, Nothing)
            Dim turno = TELTAREL.ClienteApi.ObtenerSesionAbiertaParaPagoProveedores(1, TELTAREL.Sesion.UsuarioActualID)
            ' Shared flag, left set after this test.
            TELTAREL.TicketPos.SinImprimir = True
            Using f As New TELTAREL.PagoProveedorCajaForm(turno)
                f.Show()
                ' Calls the private loader with the supplier id, so the supplier's open documents
                ' are shown.
                f.GetType().GetMethod("BuscarDocs", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {proveedorId})
                Campo(Of TextBox)(f, "txtMonto").Text = "301"
                Pulsar(f, "Pagar")
                ' 301 is more than the 300 owed, so the screen refuses it in lblSaldo.
                Assert.StartsWith("El importe ($301.00) es mayor", Campo(Of Label)(f, "lblSaldo").Text)
                Campo(Of TextBox)(f, "txtMonto").Text = "120"
                Pulsar(f, "Pagar")
                Assert.Equal(DialogResult.OK, f.DialogResult)
            End Using
            ' 300 owed minus 120 paid leaves 180.
            Assert.Equal(180D, TELTAREL.ClienteApi.ObtenerDocumentosAbiertosProveedor(proveedorId).Sum(Function(d) d.Saldo))
        Finally
            ' Runs even after a failure and stores the new admin session in the shared field, so
            ' later tests start as admin again.
            admin = Entrar("admin", "TeltaRel2026")
        End Try
    End Sub
    ' A supplier order typed in DocumentoCompraForm and pulled into the till's purchase leaves the order settled and
    ' the purchase's lines linked to it; pulling with no open order is refused by the screen's message.
    <Fact>
    Public Sub PedidoAProveedor_JaladoALaCompraQuedaLiquidado()
        Dim proveedorId = Proveedor("PC-T3")
        Articulo("AC-T4", "5.00")
        Using f As New TELTAREL.CompraTactilForm(Nothing, "CE0104", Nothing, True)
            f.Show()
            Bombear()
            Campo(Of ComboBox)(f, "cboProveedor").SelectedValue = proveedorId
            ' A supplier just created has no orders yet, so pulling one is refused.
            Pulsar(f, "Jalar pedido")
            Assert.Equal("El proveedor no tiene pedidos abiertos.", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Using f As New TELTAREL.DocumentoCompraForm("CN0101")
            f.Show()
            Bombear()
            Campo(Of ComboBox)(f, "cboProveedor").SelectedValue = proveedorId
            Campo(Of TextBox)(f, "txtCodigo").Text = "AC-T4"
            Campo(Of TextBox)(f, "txtCantidad").Text = "30"
            Pulsar(f, "Agregar")
            Pulsar(f, "Guardar")
        End Using
        ' Takes the newest CN0101 document for this supplier, the order just saved.
        Dim pedidoId = CLng(servidor.Consultar("SELECT MAX(d.id) FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE t.codigo='CN0101' AND d.proveedor_id=" & proveedorId))
        Using f As New TELTAREL.CompraTactilForm(Nothing, "CE0104", Nothing, True)
            f.Show()
            Bombear()
            f.TraerPedido(pedidoId)
            Assert.Equal(pedidoId, f.PedidoLigado)
            ' Single: the pulled order gives one line, and Item4 marks it as linked to that order.
            Assert.True(f.RenglonesParaPrueba.Single().Item4)
            Pulsar(f, "Guardar")
            Assert.StartsWith("Se guardo el documento", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        ' The order becomes LIQUIDADO once the purchase that pulled it is saved.
        Assert.Equal("LIQUIDADO", CStr(servidor.Consultar("SELECT estatus FROM ven_documentos WHERE id=" & pedidoId)))
    End Sub

    ' A line of the touch purchase (the till's) typed in RenglonCompraTactilForm, 10 at 6.50 tapped in its unit, is
    ' saved with that quantity and cost and raises the stock by 10; once saved the touch purchase closes.
    <Fact>
    Public Sub CompraTactil_RenglonDeSuPantallaSeGuarda()
        Dim proveedorId = Proveedor("PC-T4")
        Articulo("AC-T5", "6.40")
        ' The timer answers the line dialog that Agregar opens, because that dialog blocks until a
        ' unit button is pressed.
        Using f As New TELTAREL.CompraTactilForm(Nothing, "CE0104", Nothing, True), reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each r In Application.OpenForms.OfType(Of TELTAREL.RenglonCompraTactilForm)().Where(Function(x) x.Visible).ToList()
                                           Campo(Of TextBox)(r, "txtCantidad").Text = "10"
                                           Campo(Of TextBox)(r, "txtCosto").Text = "6.5"
                                           ' Pressing the first unit button finishes the dialog
                                           ' with the quantity and cost typed above.
                                           DirectCast(Campo(Of FlowLayoutPanel)(r, "panelUnidades").Controls(0), Button).PerformClick()
                                       Next
                                   End Sub
            f.Show()
            Bombear()
            Campo(Of ComboBox)(f, "cboProveedor").SelectedValue = proveedorId
            Campo(Of TextBox)(f, "txtCodigo").Text = "AC-T5"
            reloj.Start()
            Pulsar(f, "Agregar")
            ' Item4 is False because this line does not come from an order.
            Assert.Equal(Tuple.Create(10D, "AC-T5", 6.5D, False), f.RenglonesParaPrueba.Single())
            Pulsar(f, "Guardar")
            ' Saving hides the touch purchase.
            Assert.False(f.Visible)
        End Using
        ' Casting to float8 drops trailing zeros, so quantity 10 and cost 6.5 read as "10 6.5". A
        ' single result row is expected, because this supplier has only this purchase.
        Assert.Equal("10 6.5", CStr(servidor.Consultar("SELECT d.cantidad::float8 || ' ' || d.costo_unitario::float8 FROM ven_documentos_detalle d JOIN ven_documentos c ON c.id=d.documento_id WHERE c.proveedor_id=" & proveedorId)))
        ' Only this purchase touched AC-T5, so its stock is exactly 10.
        Assert.Equal(10D, CDec(servidor.Consultar("SELECT SUM(e.existencia) FROM cat_existencias_articulo e JOIN cat_articulos a ON a.id=e.articulo_id WHERE a.codigo='AC-T5'")))
    End Sub

    ' The purchases query, searched by a purchase's folio, shows that purchase's lines under it (the cancel
    ' prompt reads them for its stock note) without the user picking the row again.
    <Fact>
    Public Sub ConsultaCompras_BuscadaPorFolioMuestraSusRenglones()
        Dim proveedorId = Proveedor("PC-T6")
        Articulo("AC-T6", "3")
        ' Registered through ClienteApi with a new IntentoId, so only the query screen is driven
        ' on screen.
        Dim compra = TELTAREL.ClienteApi.RegistrarCompra(New TELTAREL.RegistrarCompraRequestDTO With {
            .TipoDocumentoCodigo = "CE0104", .ProveedorId = proveedorId, .SucursalId = 1, .AlmacenId = 1,
            .UsuarioId = TELTAREL.Sesion.UsuarioActualID, .IntentoId = Guid.NewGuid().ToString("N"),
            .Lineas = New List(Of TELTAREL.LineaCompraDTO) From {New TELTAREL.LineaCompraDTO With {
                .ArticuloId = CInt(servidor.Consultar("SELECT id FROM cat_articulos WHERE codigo='AC-T6'")), .Cantidad = 4D, .CostoUnitario = 3D}}})
        Using d As New Dialogos(), f As New TELTAREL.ConsultaComprasForm("CE0104")
            f.Show()
            Bombear()
            Campo(Of TextBox)(f, "txtFolio").Text = CStr(servidor.Consultar("SELECT folio FROM ven_documentos WHERE id=" & compra))
            ' Calls the private Buscar by reflection; the pump that follows lets the form fill the
            ' detail grid.
            f.GetType().GetMethod("Buscar", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, Nothing)
            Bombear()
            Dim detalle = Campo(Of DataGridView)(f, "gridDetalle")
            ' Single: the detail grid shows one line, the AC-T6 line of the purchase found by its
            ' folio, with no row picked by hand.
            Assert.Equal("AC-T6", CStr(detalle.Rows.Cast(Of DataGridViewRow)().Single().Cells("codigo_articulo").Value))
        End Using
    End Sub

    ' Suppliers: one without a group, loaded after one with a group, is saved still without a group.
    <Fact>
    Public Sub Proveedor_SinGrupoNoTomaElDelAnterior()
        Dim grupo = CInt(servidor.Consultar("INSERT INTO cat_grupos_proveedores (codigo, descripcion, activo, empresa_id) VALUES ('GP-T7', 'Grupo GP-T7', true, 1) RETURNING id"))
        Dim conGrupo = Proveedor("PC-T7")
        Dim sinGrupo = Proveedor("PC-T8")
        ' The CASE has no ELSE, so conGrupo gets the group and sinGrupo is set to NULL.
        servidor.Consultar($"UPDATE cat_proveedores SET grupo_proveedor_id = CASE id WHEN {conGrupo} THEN {grupo} END WHERE id IN ({conGrupo}, {sinGrupo})")
        Using f As New TELTAREL.ProveedoresForm()
            f.Show()
            Bombear()
            Dim cargar = f.GetType().GetMethod("CargarProveedor", BindingFlags.Instance Or BindingFlags.NonPublic)
            cargar.Invoke(f, {conGrupo})
            ' Loads the grouped supplier first, so a group left over in the form would carry into
            ' sinGrupo.
            cargar.Invoke(f, {sinGrupo})
            Pulsar(f, "Guardar")
        End Using
        ' The saved supplier still has NULL for its group.
        Assert.IsType(Of DBNull)(servidor.Consultar($"SELECT grupo_proveedor_id FROM cat_proveedores WHERE id = {sinGrupo}"))
    End Sub
End Class

' Tests for purchase cost corrections, receivables charges and payments, and the advances screen,
' each run against the shared server fixture. Each test seeds rows with SQL through
' servidor.Consultar and opens a real form. It then sets the form's private controls found by
' Campo and calls its private handlers through the local Llamar. Results are checked with SQL or
' ClienteApi. CompraGuardada builds the saved purchase that both cost-correction tests start from.
' Modal messages are answered either by ClienteCortesTests.Contestando or by a timer that clicks
' them.
Imports System.Reflection
Imports System.Windows.Forms

' 002: the purchase corrections and receivables against the built server, logged in as the factory admin.
Public Class ClienteCuentasTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, True)
    End Sub

    ''' <summary>
    ''' Walks up from the runtime type until some class declares a non-public instance method with
    ''' that name, then invokes it with args. DeclaredOnly plus NonPublic is needed because a
    ''' private method of a base class is not returned by GetMethod on a derived type. If no class
    ''' in the chain declares the name, tipo ends as Nothing and the loop throws
    ''' NullReferenceException.
    ''' </summary>
    Private Shared Shadows Sub Llamar(f As Object, metodo As String, ParamArray args As Object())
        Dim tipo = f.GetType()
        While tipo.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly) Is Nothing
            tipo = tipo.BaseType
        End While
        ' The ParamArray passes its elements as the handler's arguments: Llamar(f,
        ' "AgregarPorCodigo") invokes with none, and Llamar(f, "Guardar", Nothing,
        ' EventArgs.Empty) matches an event handler's (sender, e).
        tipo.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).Invoke(f, args)
    End Sub

    ' A purchase of 10 at $5.00 (before VAT, the supplier's capture mode) saved in CompraForm: the supplier and the purchase.
    Private Function CompraGuardada(sufijo As String) As (Proveedor As Integer, Id As Long)
        ' capturar_sin_impuestos = true is what the form's chkSinImpuestos must reflect once this
        ' supplier is chosen. The sufijo keeps codes distinct between tests sharing the server.
        Dim proveedor = CInt(servidor.Consultar($"INSERT INTO cat_proveedores (codigo, nombre, limite_credito, plazo_credito_dias, activo, empresa_id, capturar_sin_impuestos) VALUES ('PK-{sufijo}', 'Proveedor PK-{sufijo}', 50000, 30, true, 1, true) RETURNING id"))
        Dim articulo = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('AK-{sufijo}', 'Articulo AK-{sufijo}', 1, 'PRODUCTO', 2, 1, true, 1, 5, 5) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({articulo}, 1, NULL, 0, 999999.999, 9)")
        Using f As New TELTAREL.CompraForm()
            f.Show()
            ' Lets the form's load handlers fill its combos before SelectedValue is set on them.
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboProveedor").SelectedValue = proveedor
            Assert.True(Campo(Of CheckBox)(f, "chkSinImpuestos").Checked)
            Campo(Of TextBox)(f, "txtCodigo").Text = "AK-" & sufijo
            Campo(Of TextBox)(f, "txtCantidad").Text = "10"
            Llamar(f, "AgregarPorCodigo")
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.True(Campo(Of Label)(f, "lblEstado").Text.StartsWith("Se guardo el documento"), Campo(Of Label)(f, "lblEstado").Text)
        End Using
        ' The supplier was created just above, so MAX(id) among its documents is the purchase
        ' saved here.
        Return (proveedor, CLng(servidor.Consultar($"SELECT MAX(id) FROM ven_documentos WHERE proveedor_id = {proveedor}")))
    End Function

    ' The purchase opened in CorregirCostosCompraForm and corrected to $4.00: the line keeps the new cost and the
    ' supplier is owed $11.60 less (with VAT); applying without a reason is refused by the screen's message.
    <Fact>
    Public Sub CorregirCostos_ElCostoCorregidoBajaLaCompraYElSaldo()
        Dim c = CompraGuardada("T1")
        Dim compra = c.Id, proveedor = c.Proveedor
        ' Open balance owed to this supplier before the correction, the base for the later
        ' comparison.
        Dim antes = TELTAREL.ClienteApi.ObtenerDocumentosAbiertosProveedor(proveedor).Sum(Function(d) d.Saldo)
        Using f As New TELTAREL.CorregirCostosCompraForm(compra)
            f.Show()
            Application.DoEvents()
            Campo(Of DataGridView)(f, "grid").Rows(0).Cells("nuevo").Value = 4D
            Llamar(f, "Corregir", True)
            ' The first Corregir runs with an empty reason and must leave only the refusal text in
            ' lblDetalle.
            Assert.Equal("Escribe el motivo de la correccion.", Campo(Of Label)(f, "lblDetalle").Text)
            Campo(Of TextBox)(f, "txtMotivo").Text = "El proveedor facturo a $4.00"
            Llamar(f, "Corregir", True)
            Assert.StartsWith("Listo: costos corregidos.", Campo(Of Label)(f, "lblDetalle").Text)
        End Using
        Assert.Equal(4D, CDec(servidor.Consultar($"SELECT precio_unitario FROM ven_documentos_detalle WHERE documento_id = {compra}")))
        ' Worked value: 10 units × (5.00 − 4.00) = 10.00 before VAT, which becomes 11.60 with the
        ' article's tax (a factor of 1.16).
        Assert.Equal(antes - 11.6D, TELTAREL.ClienteApi.ObtenerDocumentosAbiertosProveedor(proveedor).Sum(Function(d) d.Saldo))
    End Sub
    ' Closing CorregirCostosCompraForm with a cost typed and not applied offers to review it: the preview
    ' (RecalculoVistaPreviaForm) takes the reason and applies it, and the purchase keeps the new cost.
    <Fact>
    Public Sub CorregirCostos_AlCerrarOfreceLaVistaPreviaYAplica()
        Dim compra = CompraGuardada("T2").Id
        Dim textos As New List(Of String)
        ' A WinForms Timer ticks on the UI thread, so it keeps running while Close waits on the
        ' modal message box and the preview window.
        Using reloj As New Timer With {.Interval = 200}, f As New TELTAREL.CorregirCostosCompraForm(compra)
            AddHandler reloj.Tick, Sub()
                                       For Each v In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                                           ' Under Mono the message box is a MessageBoxForm whose
                                           ' text sits in the private field msgbox_text. Each text
                                           ' is recorded before the box is answered.
                                           If v.GetType().Name = "MessageBoxForm" Then
                                               textos.Add(CStr(v.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(v)))
                                               ' Clicks Yes or OK, with the mnemonic & stripped
                                               ' from the button text.
                                               v.Controls.OfType(Of Button)().First(Function(b) {"Yes", "OK"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                                           ElseIf TypeOf v Is TELTAREL.RecalculoVistaPreviaForm AndAlso Campo(Of TextBox)(v, "txtMotivo").Text = "" Then
                                               Campo(Of TextBox)(v, "txtMotivo").Text = "El proveedor facturo a $4.00"
                                               ' BeginInvoke queues AplicarCorreccion, so the tick
                                               ' handler returns first. A later tick can then
                                               ' answer the confirmation box it raises.
                                               v.BeginInvoke(New Action(Sub() Llamar(v, "AplicarCorreccion")))
                                           End If
                                       Next
                                   End Sub
            reloj.Start()
            f.Show()
            Application.DoEvents()
            Campo(Of DataGridView)(f, "grid").Rows(0).Cells("nuevo").Value = 4D
            ' Closing with a cost typed but not applied is what raises the first prompt.
            f.Close()
        End Using
        ' Exactly two texts are expected, in order: the prompt about unapplied costs, then the
        ' confirmation starting "Listo (registro ".
        Assert.True(textos.Count = 2 AndAlso textos(0).StartsWith("Escribiste costos que no se aplicaron.") AndAlso textos(1).StartsWith("Listo (registro "), String.Join(" | ", textos))
        Assert.Equal(4D, CDec(servidor.Consultar($"SELECT precio_unitario FROM ven_documentos_detalle WHERE documento_id = {compra}")))
    End Sub

    ' A customer charged $500 in CargoForm pays $200 by transfer in CobranzaForm: the customer then owes $300;
    ' registering with no amount is refused by the screen's message.
    <Fact>
    Public Sub Cobranza_ElCobroBajaElSaldoDelCliente()
        Dim cliente = CInt(servidor.Consultar("INSERT INTO cat_clientes (codigo, nombre, limite_credito, plazo_credito_dias, activo, empresa_id) VALUES ('CK-T1', 'Cliente CK-T1', 10000, 30, true, 1) RETURNING id"))
        Using f As New TELTAREL.CargoForm(TELTAREL.FamiliaCobranza.CuentasPorCobrar, cliente)
            f.Show()
            Application.DoEvents()
            Campo(Of TextBox)(f, "txtImporte").Text = "500"
            Campo(Of TextBox)(f, "txtConcepto").Text = "Flete"
            Llamar(f, "Registrar", Nothing, EventArgs.Empty)
        End Using
        Using f As New TELTAREL.CobranzaForm(cliente)
            f.Show()
            Application.DoEvents()
            ' Registrar with no amount typed must produce the refusal among the answered messages.
            Assert.Contains(ClienteCortesTests.Contestando(f, Sub() Llamar(f, "Registrar", Nothing, EventArgs.Empty)), Function(a) a.Contains("Captura el importe o lo que se aplica a cada documento."))
            Dim formas = Campo(Of ComboBox)(f, "cboFormaPago")
            ' Items are DataRowView rows; the first payment form whose codigo is not EFE is
            ' chosen.
            formas.SelectedIndex = Enumerable.Range(0, formas.Items.Count).First(Function(i) CStr(CType(formas.Items(i), DataRowView)("codigo")) <> "EFE")
            Campo(Of ComboBox)(f, "cboRepositorio").SelectedIndex = 0
            Campo(Of TextBox)(f, "txtImporte").Text = "200"
            Dim avisos = ClienteCortesTests.Contestando(f, Sub() Llamar(f, "Registrar", Nothing, EventArgs.Empty))
            ' 500 charged − 200 paid = 300 open. The dialog texts go into the failure message.
            Assert.True(TELTAREL.ClienteApi.ObtenerDocumentosAbiertosCliente(cliente).Sum(Function(d) d.Saldo) = 300D, String.Join(" | ", avisos))
        End Using
    End Sub

    ' The customers' advances screen shrunk from its 1500 width to its 1180 minimum: the debt panel on the right
    ' stays beside the advances panel, not over it.
    <Fact>
    Public Sub Anticipos_AlAngostarLosPanelesNoSeEnciman()
        Using f As New TELTAREL.AnticipoForm(TELTAREL.FamiliaCobranza.CuentasPorCobrar)
            f.Show()
            Application.DoEvents()
            ' Shrinks the form straight to its minimum width; the next DoEvents lets the layout
            ' run before bounds are read.
            f.Width = f.MinimumSize.Width
            Application.DoEvents()
            Dim izquierdo = Campo(Of GroupBox)(f, "grpDisponibles"), derecho = Campo(Of GroupBox)(f, "grpAplicar")
            ' No horizontal overlap means the left box ends at or before the right box's start.
            ' The bounds are printed on failure.
            Assert.True(izquierdo.Right <= derecho.Left, $"{izquierdo.Bounds} {derecho.Bounds}")
        End Using
    End Sub
End Class

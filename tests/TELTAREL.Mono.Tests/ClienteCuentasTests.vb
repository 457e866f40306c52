Imports System.Reflection
Imports System.Windows.Forms

' 002: issue 15's purchase corrections and receivables against the built server, logged in as the factory admin.
Public Class ClienteCuentasTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel
    Private Shared sesion As TELTAREL.ContextoSesion
    Private Shared puertoSesion As Integer

    Public Sub New(s As ServidorDelPanel)
        servidor = s
        If sesion Is Nothing OrElse puertoSesion <> s.Puerto Then
            TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
            sesion = TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", "")
            puertoSesion = s.Puerto
        End If
        TELTAREL.Sesion.Actual = sesion
        TELTAREL.Sesion.SucursalPrincipalID = 1
        TELTAREL.TicketPos.SinImprimir = True
    End Sub

    ' A private field or method of the form's class or of the class it inherits (CompraForm's are DocumentoCompraForm's).
    Private Shared Function Campo(Of T)(f As Object, nombre As String) As T
        Dim tipo = f.GetType()
        While tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic) Is Nothing
            tipo = tipo.BaseType
        End While
        Return CType(tipo.GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Private Shared Sub Llamar(f As Object, metodo As String, ParamArray args As Object())
        Dim tipo = f.GetType()
        While tipo.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly) Is Nothing
            tipo = tipo.BaseType
        End While
        tipo.GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).Invoke(f, args)
    End Sub

    ' A purchase of 10 at $5.00 saved in CompraForm, opened in CorregirCostosCompraForm and corrected to $4.00: the
    ' line keeps the new cost and the supplier is owed $10.00 less (with VAT); applying without a reason is refused
    ' by the screen's message.
    <Fact>
    Public Sub CorregirCostos_ElCostoCorregidoBajaLaCompraYElSaldo()
        Dim proveedor = CInt(servidor.Consultar("INSERT INTO cat_proveedores (codigo, nombre, limite_credito, plazo_credito_dias, activo, empresa_id) VALUES ('PK-T1', 'Proveedor PK-T1', 50000, 30, true, 1) RETURNING id"))
        Dim articulo = CInt(servidor.Consultar("INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('AK-T1', 'Articulo AK-T1', 1, 'PRODUCTO', 2, 1, true, 1, 5, 5) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_articulo_precios_rango (articulo_id, lista_precio_id, sucursal_id, limite_inferior, limite_superior, precio) VALUES ({articulo}, 1, NULL, 0, 999999.999, 9)")
        Using f As New TELTAREL.CompraForm()
            f.Show()
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboProveedor").SelectedValue = proveedor
            Campo(Of CheckBox)(f, "chkSinImpuestos").Checked = True
            Campo(Of TextBox)(f, "txtCodigo").Text = "AK-T1"
            Campo(Of TextBox)(f, "txtCantidad").Text = "10"
            Llamar(f, "AgregarPorCodigo")
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.True(Campo(Of Label)(f, "lblEstado").Text.StartsWith("Se guardo el documento"), Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Dim compra = CLng(servidor.Consultar($"SELECT MAX(id) FROM ven_documentos WHERE proveedor_id = {proveedor}"))
        Dim antes = TELTAREL.ClienteApi.ObtenerDocumentosAbiertosProveedor(proveedor).Sum(Function(d) d.Saldo)
        Using f As New TELTAREL.CorregirCostosCompraForm(compra)
            f.Show()
            Application.DoEvents()
            Campo(Of DataGridView)(f, "grid").Rows(0).Cells("nuevo").Value = 4D
            Llamar(f, "Corregir", True)
            Assert.Equal("Escribe el motivo de la correccion.", Campo(Of Label)(f, "lblDetalle").Text)
            Campo(Of TextBox)(f, "txtMotivo").Text = "El proveedor facturo a $4.00"
            Llamar(f, "Corregir", True)
            Assert.StartsWith("Listo: costos corregidos.", Campo(Of Label)(f, "lblDetalle").Text)
        End Using
        Assert.Equal(4D, CDec(servidor.Consultar($"SELECT precio_unitario FROM ven_documentos_detalle WHERE documento_id = {compra}")))
        Assert.Equal(antes - 11.6D, TELTAREL.ClienteApi.ObtenerDocumentosAbiertosProveedor(proveedor).Sum(Function(d) d.Saldo))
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
            Assert.Contains(ClienteCortesTests.Contestando(f, Sub() Llamar(f, "Registrar", Nothing, EventArgs.Empty)), Function(a) a.Contains("Captura el importe o lo que se aplica a cada documento."))
            Dim formas = Campo(Of ComboBox)(f, "cboFormaPago")
            formas.SelectedIndex = Enumerable.Range(0, formas.Items.Count).First(Function(i) CStr(CType(formas.Items(i), DataRowView)("codigo")) <> "EFE")
            Campo(Of ComboBox)(f, "cboRepositorio").SelectedIndex = 0
            Campo(Of TextBox)(f, "txtImporte").Text = "200"
            Dim avisos = ClienteCortesTests.Contestando(f, Sub() Llamar(f, "Registrar", Nothing, EventArgs.Empty))
            Assert.True(TELTAREL.ClienteApi.ObtenerDocumentosAbiertosCliente(cliente).Sum(Function(d) d.Saldo) = 300D, String.Join(" | ", avisos))
        End Using
    End Sub
End Class

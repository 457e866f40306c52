Imports System.Reflection
Imports System.Windows.Forms

''' <summary>El servidor del panel, con la terminal apuntada a el, su propia carpeta de datos y el admin de fabrica dentro.</summary>
Public Class ServidorDelCliente
    Inherits ServidorDelPanel

    Public ReadOnly Url As String

    Public Sub New()
        Url = "http://127.0.0.1:" & Puerto
        ' La terminal guarda su servidor en su propia carpeta de datos.
        Environment.SetEnvironmentVariable("TELTAREL_DATOS", Path.Combine(Carpeta, "datos-cliente"))
        TELTAREL.ClienteApi.AplicarUrlServidor(Url)
        Assert.NotNull(TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", ""))
    End Sub
End Class

' 002: the fiscal screens against the built server, logged in as the factory admin.
Public Class ClienteFiscalTests
    Implements IClassFixture(Of ServidorDelCliente)

    Private ReadOnly servidor As ServidorDelCliente

    Public Sub New(s As ServidorDelCliente)
        servidor = s
    End Sub

    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(forma.GetType().GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    Private Shared Function Boton(padre As Control, texto As String) As Button
        For Each c As Control In padre.Controls
            If TypeOf c Is Button AndAlso c.Text = texto AndAlso c.Visible Then Return DirectCast(c, Button)
            Dim dentro = Boton(c, texto)
            If dentro IsNot Nothing Then Return dentro
        Next
        Return Nothing
    End Function

    ' A new withholding rule (the list's Nuevo) saved on the screen lands in its grid and the screen's test box applies it;
    ' a Persona moral counterpart (12-character RFC) falls outside a rule for Personas fisicas.
    <Fact>
    Public Sub ReglasRetencion_LaReglaGuardadaSeAplicaEnLaPrueba()
        Using forma As New TELTAREL.ReglasRetencionForm()
            forma.Show()
            Application.DoEvents()
            Dim grid = Campo(Of DataGridView)(forma, "grid")
            Dim reglas = grid.Rows.Count
            Boton(forma, "Nuevo").PerformClick()
            Campo(Of TextBox)(forma, "txtCodigo").Text = "RET-FLETE-PF"
            Campo(Of TextBox)(forma, "txtNombre").Text = "IVA retenido a fleteros personas fisicas"
            Campo(Of ComboBox)(forma, "cboOperacion").SelectedValue = "COMPRA"
            Campo(Of ComboBox)(forma, "cboContraparte").SelectedValue = "FISICA"
            Campo(Of ComboBox)(forma, "cboImpuesto").SelectedValue = "IVA"
            Campo(Of TextBox)(forma, "txtClaves").Text = "*"
            Campo(Of TextBox)(forma, "txtTasa").Text = "4"
            Campo(Of ComboBox)(forma, "cboBase").SelectedValue = "IMPORTE"
            Campo(Of CheckBox)(forma, "chkActivo").Checked = True
            Boton(forma, "Guardar").PerformClick()
            Assert.Equal(reglas + 1, grid.Rows.Count)
            Assert.Contains(grid.Rows.Cast(Of DataGridViewRow)(), Function(f) "RET-FLETE-PF".Equals(f.Cells("codigo").Value))

            Campo(Of ComboBox)(forma, "cboOperacion").SelectedValue = "COMPRA"
            Campo(Of TextBox)(forma, "txtPruebaRetenedor").Text = "TEL010101AB1"
            Campo(Of TextBox)(forma, "txtPruebaClave").Text = "78101800"
            Campo(Of TextBox)(forma, "txtPruebaContraparte").Text = "GOMJ800101AB1"
            Campo(Of TextBox)(forma, "txtPruebaImporte").Text = "1000"
            Campo(Of TextBox)(forma, "txtPruebaIva").Text = "160"
            Dim prueba = Campo(Of Label)(forma, "lblPrueba")
            Boton(forma, "Probar").PerformClick()
            Assert.Contains("RET-FLETE-PF IVA 4% = ", prueba.Text)

            Campo(Of TextBox)(forma, "txtPruebaContraparte").Text = "ABC800101AB1"
            Boton(forma, "Probar").PerformClick()
            Assert.DoesNotContain("RET-FLETE-PF", prueba.Text)
        End Using
    End Sub

    ' Purchases: a supplier typed on the catalogue screen is saved with the suggested code and
    ' becomes one of the suppliers the purchase and payables screens offer.
    <Fact>
    Public Sub Proveedores_ElProveedorCapturadoQuedaGuardadoConSuCodigo()
        Using forma As New TELTAREL.ProveedoresForm()
            forma.Show()
            Application.DoEvents()
            Dim antes = TELTAREL.ClienteApi.ObtenerProveedoresParaCombo().Rows.Count
            Boton(forma, "Nuevo").PerformClick()
            Dim codigo = Campo(Of TextBox)(forma, "txtCodigo")
            Assert.False(String.IsNullOrWhiteSpace(codigo.Text))
            Campo(Of TextBox)(forma, "txtNombre").Text = "FLETES DEL NORTE"
            Campo(Of TextBox)(forma, "txtRfc").Text = "FNO010101AB1"
            Boton(forma, "Guardar").PerformClick()
            Dim id = CInt(Campo(Of TextBox)(forma, "txtId").Text)
            Assert.True(id > 0)
            Dim combo = TELTAREL.ClienteApi.ObtenerProveedoresParaCombo()
            Assert.Equal(antes + 1, combo.Rows.Count)
            Assert.Contains(combo.Rows.Cast(Of System.Data.DataRow)(), Function(f As System.Data.DataRow) CInt(f("id")) = id AndAlso f("nombre").ToString().Contains("FLETES DEL NORTE"))
        End Using
    End Sub

    ' Tax diagnosis: an article without its tax object is listed, and searching its description with a percent
    ' sign ("16%") finds it.
    <Fact>
    Public Sub DiagnosticoImpuestos_BuscarConPorcientoEncuentraElArticulo()
        servidor.Consultar("INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('DI-T1', 'Jarabe al 16% DI-T1', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1)")
        Using forma As New TELTAREL.DiagnosticoImpuestosForm()
            forma.Show()
            Application.DoEvents()
            Campo(Of TextBox)(forma, "txtFiltro").Text = "16% DI-T1"
            Assert.Equal({"DI-T1"}, Campo(Of DataGridView)(forma, "grid").Rows.Cast(Of DataGridViewRow)().Select(Function(f) CStr(f.Cells("codigo").Value)).Distinct())
        End Using
    End Sub
End Class

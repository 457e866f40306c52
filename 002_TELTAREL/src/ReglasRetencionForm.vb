' Edits the catalogue of retention rules and tries a sample operation against them, all through
' ClienteApi calls. Cargar loads the rules into the grid, and picking a row copies its cells into
' the edit fields through GridSeleccion. Guardar builds a DTO from those fields, saves it, reloads
' the grid and reselects the saved row, which fills the fields again. Probar sends the test fields
' together with the operation chosen in the edit area, and writes the proposed retentions into a
' label. The combo boxes hold the stored code as their value and show a longer text.
Imports System.Windows.Forms

''' <summary>
''' Catálogo de reglas de retención: qué se retiene en cada operación y cuánto
''' (IVA/ISR). Un registro por regla; el motor las evalúa contra esta tabla.
''' Se apagan con "Prendida" sin borrarlas y se puede probar una operación
''' para ver qué propone.
''' </summary>
Partial Public Class ReglasRetencionForm
    Inherits Form

    ''' <summary>
    ''' Each tuple pairs the code that is stored and sent (Valor) with the text shown in the combo
    ''' (Texto). GridSeleccion and Limpiar select items by these codes, so a code must match what
    ''' the rules table holds.
    ''' </summary>
    Private Shared ReadOnly OpcionesOperacion() As (Valor As String, Texto As String) = {
        ("VENTA", "VENTA: facturamos y el cliente nos retiene"),
        ("COMPRA", "COMPRA: pagamos y nosotros retenemos")}
    Private Shared ReadOnly OpcionesContraparte() As (Valor As String, Texto As String) = {
        ("CUALQUIERA", "Cualquiera"),
        ("FISICA", "Persona física"),
        ("MORAL", "Persona moral")}
    Private Shared ReadOnly OpcionesBase() As (Valor As String, Texto As String) = {
        ("IMPORTE", "Importe del concepto (sin IVA)"),
        ("IVA", "IVA trasladado")}

    ''' <summary>
    ''' Construir must run before Cargar, because Cargar binds data to the grid that Construir
    ''' placed and wired. CatalogoPanel.Aplicar runs next, once the grid has its columns, and it
    ''' receives the operation and tax column names.
    ''' </summary>
    Public Sub New()
        Text = "Reglas de retención"
        Width = 1200
        Height = 760
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Drawing.Size(780, 560)
        Construir()
        Cargar()
        CatalogoPanel.Aplicar(Me, grid, {"operacion", "impuesto"})
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Binds the options through a two-column DataTable, so that SelectedValue reads and sets the
    ''' code while the user sees the text.
    ''' </summary>
    Private Shared Sub Llenar(cbo As ComboBox, opciones() As (Valor As String, Texto As String))
        Dim tabla As New DataTable
        tabla.Columns.Add("valor", GetType(String))
        tabla.Columns.Add("texto", GetType(String))
        For Each o In opciones
            tabla.Rows.Add(o.Valor, o.Texto)
        Next
        cbo.DataSource = tabla
        cbo.DisplayMember = "texto"
        cbo.ValueMember = "valor"
    End Sub

    Private Sub Construir()
        ' The id box is added without a label. It holds the id of the selected rule, and Guardar
        ' reads it to tell a new rule from an existing one.
        Controls.Add(txtId)
        Llenar(cboOperacion, OpcionesOperacion)
        Llenar(cboContraparte, OpcionesContraparte)
        Llenar(cboImpuesto, {("IVA", "IVA"), ("ISR", "ISR")})
        Llenar(cboBase, OpcionesBase)

        UiHelpers.AgregarCampo(Me, "Código", 20, 20, txtCodigo, 160, 24, 110)
        UiHelpers.AgregarCampo(Me, "Nombre", 330, 20, txtNombre, 420, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(Me, "Operación", 20, 58, cboOperacion, 330, 24, 110)
        UiHelpers.AgregarCampo(Me, "Contraparte", 500, 58, cboContraparte, 170, 24, 90)
        UiHelpers.AgregarCampo(Me, "Regímenes", 20, 96, txtRegimenes, 160, 24, 110)
        UiHelpers.AgregarCampo(Me, "Excepto régimen", 330, 96, txtExcluidos, 120, 24, 120)
        UiHelpers.AgregarCampo(Me, "Claves SAT", 20, 134, txtClaves, 420, 24, 110)
        UiHelpers.AgregarCampo(Me, "Impuesto", 20, 172, cboImpuesto, 90, 24, 110)
        UiHelpers.AgregarCampo(Me, "Tasa %", 260, 172, txtTasa, 90, 24, 60)
        UiHelpers.AgregarCampo(Me, "Sobre", 450, 172, cboBase, 240, 24, 50)
        UiHelpers.AgregarCampo(Me, "Fundamento", 20, 210, txtFundamento, 690, 24, 110)
        UiHelpers.AgregarCampo(Me, "Excepción / notas", 20, 248, txtExcepcion, 690, 24, 110)
        ' The height is set after AgregarCampo, so the notes box is taller than the 24 passed in.
        txtExcepcion.Height = 54

        chkActivo.SetBounds(134, 310, 200, 24)
        Controls.Add(chkActivo)
        Controls.Add(New Label With {.Left = 340, .Top = 313, .AutoSize = True,
                                      .ForeColor = SystemColors.GrayText,
                                      .Text = "Separados por coma. Régimen vacío = cualquiera. Clave SAT: basta el inicio " &
                                              "(781018 = flete); * = todo; vacía = ninguno."})

        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 20, .Top = 346, .Width = 110, .Height = 30}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 140, .Top = 346, .Width = 110, .Height = 30}
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.AddRange({btnNuevo, btnGuardar})

        ' The test area has its own fields inside a GroupBox, kept apart from the rule being
        ' edited. Its only link to the edit area is the operation combo.
        Dim caja As New GroupBox With {.Text = "Probar una operación (incluye las reglas apagadas)",
                                        .Left = 20, .Top = 392, .Width = 880, .Height = 140,
                                        .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(caja)
        UiHelpers.AgregarCampo(caja, "RFC de quien retiene", 12, 26, txtPruebaRetenedor, 140, 24, 140)
        UiHelpers.AgregarCampo(caja, "RFC de la contraparte", 320, 26, txtPruebaContraparte, 140, 24, 140)
        UiHelpers.AgregarCampo(caja, "Su régimen", 630, 26, txtPruebaRegimen, 60, 24, 80)
        UiHelpers.AgregarCampo(caja, "Clave SAT", 12, 62, txtPruebaClave, 140, 24, 140)
        UiHelpers.AgregarCampo(caja, "Importe sin IVA", 320, 62, txtPruebaImporte, 100, 24, 140)
        UiHelpers.AgregarCampo(caja, "IVA", 590, 62, txtPruebaIva, 90, 24, 40)
        Dim btnProbar As New Button With {.Text = "Probar", .Left = 740, .Top = 58, .Width = 110, .Height = 30}
        AddHandler btnProbar.Click, AddressOf Probar
        caja.Controls.Add(btnProbar)
        lblPrueba.SetBounds(12, 98, 856, 36)
        caja.Controls.Add(lblPrueba)

        ' The grid is anchored on all four sides, so it alone grows when the form is resized. It
        ' is read-only and selects whole rows, so a click always moves to a full rule.
        grid.SetBounds(20, 540, 1140, 160)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Any change of current row, including the one Guardar makes by code, copies that row into
        ' the edit fields.
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Reloads the whole table from the API on each call. This discards the old grid selection,
    ''' which Guardar then restores.
    ''' </summary>
    Private Sub Cargar()
        Dim tabla = ClienteApi.ObtenerReglasRetencion()
        grid.DataSource = tabla
        ' These columns stay in the DataTable so GridSeleccion can read them, but they are hidden
        ' from view. The raw tasa is hidden while tasa_pct is shown.
        For Each c In {"id", "tasa", "regimenes_excluidos", "fundamento", "excepcion"}
            If grid.Columns.Contains(c) Then grid.Columns(c).Visible = False
        Next
        Configurar("codigo", "Código", 130)
        Configurar("nombre", "Nombre", 340)
        Configurar("operacion", "Operación", 85)
        Configurar("contraparte", "Contraparte", 95)
        Configurar("regimenes", "Régimen", 70)
        Configurar("claves_sat", "Claves SAT", 110)
        Configurar("impuesto", "Impuesto", 70)
        Configurar("tasa_pct", "Tasa %", 75)
        Configurar("base", "Sobre", 75)
        Configurar("activo", "Prendida", 70)
        If grid.Columns.Contains("tasa_pct") Then
            grid.Columns("tasa_pct").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
    End Sub

    ''' <summary>
    ''' Skips any column name the API result lacks, so a missing column leaves the grid unchanged
    ''' rather than throwing.
    ''' </summary>
    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Turns Nothing and DBNull into "", so every caller can compare or parse the result without a
    ''' null check.
    ''' </summary>
    Private Shared Function Celda(fila As DataGridViewRow, columna As String) As String
        Dim v = fila.Cells(columna).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return v.ToString()
    End Function

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim fila As DataGridViewRow = grid.CurrentRow
        txtId.Text = Celda(fila, "id")
        txtCodigo.Text = Celda(fila, "codigo")
        txtNombre.Text = Celda(fila, "nombre")
        cboOperacion.SelectedValue = Celda(fila, "operacion")
        cboContraparte.SelectedValue = Celda(fila, "contraparte")
        txtRegimenes.Text = Celda(fila, "regimenes")
        txtExcluidos.Text = Celda(fila, "regimenes_excluidos")
        txtClaves.Text = Celda(fila, "claves_sat")
        cboImpuesto.SelectedValue = Celda(fila, "impuesto")
        Dim tasaPct As Decimal
        ' If tasa_pct is empty or fails to parse, tasaPct stays 0 and the box shows "0". The
        ' format drops trailing zeros, so 16.0000 shows as "16" and 10.6667 stays as it is.
        Decimal.TryParse(Celda(fila, "tasa_pct"), Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, tasaPct)
        txtTasa.Text = tasaPct.ToString("0.####")
        cboBase.SelectedValue = Celda(fila, "base")
        txtFundamento.Text = Celda(fila, "fundamento")
        txtExcepcion.Text = Celda(fila, "excepcion")
        ' The checkbox is ticked only when the cell text is "True" in any letter case, which is
        ' what a Boolean value's ToString gives. Empty or other text leaves it unticked.
        chkActivo.Checked = String.Equals(Celda(fila, "activo"), "True", StringComparison.OrdinalIgnoreCase)
    End Sub

    ''' <summary>
    ''' Resets the fields for a new rule. Clearing txtId makes the next Guardar send Id 0. The
    ''' combos go back to VENTA, MORAL, IVA and IMPORTE.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear() : txtCodigo.Clear() : txtNombre.Clear()
        cboOperacion.SelectedValue = "VENTA" : cboContraparte.SelectedValue = "MORAL"
        txtRegimenes.Clear() : txtExcluidos.Clear() : txtClaves.Clear()
        cboImpuesto.SelectedValue = "IVA" : txtTasa.Clear() : cboBase.SelectedValue = "IMPORTE"
        txtFundamento.Clear() : txtExcepcion.Clear() : chkActivo.Checked = False
        CasillasIniciales.Restablecer(Me)
    End Sub

    ' Lee un número capturado; acepta punto o coma decimal.
    Private Shared Function LeerDecimal(t As TextBox) As Decimal
        Dim n As Decimal
        If Not Decimal.TryParse(t.Text.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, n) Then
            Decimal.TryParse(t.Text.Trim(), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, n)
        End If
        Return n
    End Function

    ''' <summary>
    ''' An empty id box is sent as 0. Otherwise the id is converted with CInt.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim dto As New RetencionesPos.ReglaRetencionDTO With {
            .Id = If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text)),
            .Codigo = txtCodigo.Text,
            .Nombre = txtNombre.Text,
            .Operacion = CStr(cboOperacion.SelectedValue),
            .Contraparte = CStr(cboContraparte.SelectedValue),
            .Regimenes = txtRegimenes.Text,
            .RegimenesExcluidos = txtExcluidos.Text,
            .ClavesSat = txtClaves.Text,
            .Impuesto = CStr(cboImpuesto.SelectedValue),
            .Tasa = Math.Round(LeerDecimal(txtTasa) / 100D, 6),
            .Base = CStr(cboBase.SelectedValue),
            .Fundamento = txtFundamento.Text,
            .Excepcion = txtExcepcion.Text,
            .Activo = chkActivo.Checked}
        ' An API failure shows its message in a warning box, and the grid and fields keep their
        ' current contents.
        Try
            Dim id = ClienteApi.GuardarReglaRetencion(dto)
            Cargar()
            ' Finds the row whose id equals the one the API returned, then makes it current. This
            ' fires GridSeleccion, so the fields show the rule as it was saved.
            For Each fila As DataGridViewRow In grid.Rows
                If Celda(fila, "id") = id.ToString Then
                    grid.CurrentCell = fila.Cells("codigo") : Exit For
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede guardar la regla", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Evalúa la operación de prueba y publica el resultado en la cajita.
    Private Sub Probar(sender As Object, e As EventArgs)
        Try
            ' The operation comes from the edit combo, not from the test box. IncluirApagadas =
            ' True lets rules that are switched off take part in the test.
            Dim res = ClienteApi.EvaluarRetencion(New RetencionesPos.ConsultaRetencionDTO With {
                .Operacion = CStr(cboOperacion.SelectedValue),
                .RfcRetenedor = txtPruebaRetenedor.Text,
                .RfcContraparte = txtPruebaContraparte.Text,
                .RegimenContraparte = txtPruebaRegimen.Text,
                .ClaveSat = txtPruebaClave.Text,
                .Importe = LeerDecimal(txtPruebaImporte),
                .Iva = LeerDecimal(txtPruebaIva),
                .IncluirApagadas = True})
            ' An empty result shows in grey with the reason returned by the API. Any retention
            ' switches the label to green with the total.
            If res.Retenciones.Count = 0 Then
                lblPrueba.ForeColor = Drawing.Color.DimGray
                lblPrueba.Text = "Operación " & CStr(cboOperacion.SelectedValue) & ": no se retiene. " & res.Motivo
            Else
                lblPrueba.ForeColor = Drawing.Color.DarkGreen
                ' Each retention is shown as code, tax, rate times 100 and amount. For example, a
                ' rate of 0.106667 shows as 10.6667%. Rules that are switched off get "(APAGADA)",
                ' and the items are joined with "; ".
                lblPrueba.Text = "Operación " & CStr(cboOperacion.SelectedValue) & ": se retienen " &
                                 FormatoPos.Moneda(res.TotalRetenido) & " — " &
                                 String.Join("; ", res.Retenciones.Select(Function(x)
                                                                              Return x.Codigo & " " & x.Impuesto & " " &
                                                                                     (x.Tasa * 100D).ToString("0.####") & "% = " &
                                                                                     FormatoPos.Moneda(x.Importe) &
                                                                                     If(x.Activa, "", " (APAGADA)")
                                                                          End Function))
            End If
        Catch ex As Exception
            ' Errors from the evaluation, or from building the query, are shown in dark red in the
            ' same label instead of a message box.
            lblPrueba.ForeColor = Drawing.Color.DarkRed
            lblPrueba.Text = ex.Message
        End Try
    End Sub

End Class

' Edits the branch catalog: the upper panels hold one branch's fields, and the read-only grid
' below lists every branch returned by ClienteApi. Selecting a grid row copies its cells into the
' fields through GridSeleccion. Nuevo empties them through Limpiar. Guardar validates the fields,
' saves through ClienteApi, optionally assigns the default bank, logs the change and reloads both
' lists. The hidden txtId is the shared state: empty means a new branch, otherwise it holds the id
' of the row being edited. The last saved id is exposed through IdGuardado for IFormAltaRapida
' callers.
Partial Public Class SucursalesForm
    Inherits Form
    Implements IFormAltaRapida
    ''' <summary>
    ''' Stays 0 until Guardar succeeds, then holds the id returned by ClienteApi.GuardarSucursal.
    ''' </summary>
    Private campoIdGuardado As Integer = 0
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property
    Public Sub New()
        Text = "Sucursales"
        Width = 1180
        Height = 760
        MinimumSize = New Size(1180, 640)
        StartPosition = FormStartPosition.CenterScreen
        ' Order matters: the controls and handlers must exist before anything is bound. Banks are
        ' bound before the grid because filling the grid can select a row, and GridSeleccion then
        ' sets cboBanco.SelectedValue. The theme goes last so it reaches every added control.
        Construir()
        CargarBancos()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub
    Private Sub Construir()
        ' Hidden but kept on the form; its text is what decides between insert and update in
        ' Guardar.
        txtId.Visible = False
        Controls.Add(txtId)
        Dim datos As New GroupBox With {.Text = "Datos de la sucursal", .Left = 20, .Top = 12, .Width = 525, .Height = 150}
        UiHelpers.AgregarCampo(datos, "Nombre", 15, 30, txtNombre, 395, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(datos, "Domicilio", 15, 64, txtDomicilio, 395, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(datos, "Telefono", 15, 98, txtTelefono, 150, 24, UiHelpers.AnchoLabelEstandar)
        ' codigo postal de la sucursal
        UiHelpers.AgregarCampo(datos, "C.P.", 285, 98, txtCodigoPostal, 90, 24, 40)
        chkActivo.SetBounds(435, 95, 80, 24)
        datos.Controls.Add(chkActivo)
        Controls.Add(datos)
        ' Corte de caja de la sucursal: el faltante permitido es el importe
        ' a partir del cual se firma el pagare al cerrar la caja, y la
        ' vigencia en dias del vale de cambio (0 = no vence).
        Dim corte As New GroupBox With {.Text = "Corte de caja", .Left = 20, .Top = 170, .Width = 525, .Height = 87}
        chkFaltantePermitido.Location = New Point(15, 25) ' el check va arriba de sus datos
        corte.Controls.Add(chkFaltantePermitido)
        UiHelpers.AgregarCampo(corte, "Monto $", 15, 53, txtFaltantePermitido, 90, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(corte, "Vale de cambio vence (dias, 0 = no)", 210, 53, txtValeDias, 60, 24, 230)
        ' Keeps the amount box enabled only while the check is on. GridSeleccion and Limpiar also
        ' set Enabled directly, because assigning Checked its current value raises no
        ' CheckedChanged.
        AddHandler chkFaltantePermitido.CheckedChanged, Sub()
                                                            txtFaltantePermitido.Enabled = chkFaltantePermitido.Checked
                                                        End Sub
        Controls.Add(corte)
        Dim pos As New GroupBox With {.Text = "Punto de venta y cobro", .Left = 560, .Top = 12, .Width = 440, .Height = 245}
        ' Index order is shared with LeerPosSinExistencia and Guardar: 0 = inherit (sent as
        ' Nothing), 1 = hide (True), 2 = show (False).
        cboPosSinExistencia.Items.AddRange({"(hereda de la empresa)", "Si: esconder lo que esta en cero", "No: mostrar todo"})
        cboPosSinExistencia.SelectedIndex = 0
        UiHelpers.AgregarCampo(pos, "Articulos en cero", 15, 30, cboPosSinExistencia, 295, 24, 110)
        ' banco default de la sucursal: adonde caen los cobros con tarjeta y
        ' transferencia de las cajas de la sucursal. La caja puede tener fijo
        ' el suyo propio (terminal bancaria) y eso gana a este default.
        UiHelpers.AgregarCampo(pos, "Banco por default", 15, 64, cboBanco, 295, 24, 110)
        pos.Controls.Add(New Label With {
            .Text = "Ahi caen los cobros con tarjeta y transferencia de las cajas de esta sucursal, salvo que la caja tenga su propia terminal (Catalogos > Cajas > Terminales bancarias).",
            .Left = 15,
            .Top = 94,
            .Width = 410,
            .Height = 50})
        ' pedir autorizacion para vender un articulo abajo de su costo
        chkBajoCosto.Location = New Point(15, 150)
        pos.Controls.Add(chkBajoCosto)
        ' cerrar el efectivo del ticket en cantidades exactas
        chkRedondear.Location = New Point(15, 180)
        pos.Controls.Add(chkRedondear)
        ' multiplo al que se cierra (1.00 = pesos enteros, 0.50, 5.00)
        UiHelpers.AgregarCampo(pos, "Multiplo", 15, 208, txtRedondeoPaso, 70, 24, UiHelpers.AnchoLabelCompacto)
        AddHandler chkRedondear.CheckedChanged, Sub()
                                                    txtRedondeoPaso.Enabled = chkRedondear.Checked
                                                End Sub
        ' Starts disabled, matching the rounding-off default that Limpiar sets.
        txtRedondeoPaso.Enabled = False
        Controls.Add(pos)
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 1015, .Top = 22, .Width = 120, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 1015, .Top = 58, .Width = 120, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Controls.AddRange({btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        grid.SetBounds(20, 270, 1120, 440)
        ' Rows are never edited in place; changes go through the fields and Guardar reloads the
        ' grid.
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub
    Private Sub CargarBancos()
        Dim t = ClienteApi.ObtenerBancosParaSucursal()
        ' A synthetic row with id 0 is put first, so SelectedValue 0 means no bank; Guardar turns
        ' 0 into Nothing.
        Dim ninguno = t.NewRow()
        ninguno("id") = 0
        ninguno("nombre") = "(sin banco -- no podra cobrar con tarjeta)"
        t.Rows.InsertAt(ninguno, 0)
        cboBanco.DisplayMember = "nombre"
        cboBanco.ValueMember = "id"
        cboBanco.DataSource = t
    End Sub
    Private Sub Cargar()
        Dim t = ClienteApi.ObtenerSucursalesCatalogo()
        grid.DataSource = t
        ' Each column is hidden or renamed only if present, so a catalog without these columns
        ' still loads.
        If grid.Columns.Contains("repositorio_banco_id") Then grid.Columns("repositorio_banco_id").Visible = False
        If grid.Columns.Contains("pos_ocultar_sin_existencia") Then grid.Columns("pos_ocultar_sin_existencia").HeaderText = "Esconde en cero"
        If grid.Columns.Contains("bloquear_venta_bajo_costo") Then grid.Columns("bloquear_venta_bajo_costo").HeaderText = "Bajo costo pide clave"
        If grid.Columns.Contains("faltante_permitido_activo") Then grid.Columns("faltante_permitido_activo").HeaderText = "Faltante permitido"
        If grid.Columns.Contains("faltante_permitido") Then grid.Columns("faltante_permitido").HeaderText = "Hasta $"
    End Sub
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Skips the empty new-row placeholder and the moment when no row is current, such as
        ' during a reload.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString()
        txtNombre.Text = grid.CurrentRow.Cells("nombre").Value.ToString()
        txtDomicilio.Text = grid.CurrentRow.Cells("domicilio").Value.ToString()
        txtTelefono.Text = grid.CurrentRow.Cells("telefono").Value.ToString()
        ' activo arrives as text; only "Si" checks the box.
        chkActivo.Checked = (grid.CurrentRow.Cells("activo").Value.ToString() = "Si")
        cboPosSinExistencia.SelectedIndex = LeerPosSinExistencia()
        ' A missing column or a DBNull counts as checked, so the default is to require
        ' authorization below cost.
        chkBajoCosto.Checked = Not grid.Columns.Contains("bloquear_venta_bajo_costo") OrElse IsDBNull(grid.CurrentRow.Cells("bloquear_venta_bajo_costo").Value) OrElse Convert.ToBoolean(grid.CurrentRow.Cells("bloquear_venta_bajo_costo").Value)
        ' Accepts "Si" or "true" in any case; a missing column or a DBNull leaves rounding off.
        chkRedondear.Checked = grid.Columns.Contains("redondear_total") AndAlso Not IsDBNull(grid.CurrentRow.Cells("redondear_total").Value) AndAlso (grid.CurrentRow.Cells("redondear_total").Value.ToString() = "Si" OrElse grid.CurrentRow.Cells("redondear_total").Value.ToString().ToLower() = "true")
        ' Currency formatting is applied and then the "$" and thousands commas are stripped, so
        ' Guardar can parse the text back.
        txtRedondeoPaso.Text = FormatoPos.Moneda(LeerRedondeoPaso()).Replace("$", "").Replace(",", "")
        txtRedondeoPaso.Enabled = chkRedondear.Checked
        txtCodigoPostal.Text = grid.CurrentRow.Cells("codigo_postal").Value.ToString()
        Dim bancoValor = grid.CurrentRow.Cells("repositorio_banco_id").Value
        ' A null or DBNull bank selects the id 0 "(sin banco)" row.
        cboBanco.SelectedValue = If(bancoValor Is Nothing OrElse IsDBNull(bancoValor), 0, Convert.ToInt32(bancoValor))
        ' corte de caja: faltante permitido de la sucursal y vigencia del vale
        chkFaltantePermitido.Checked = Not grid.Columns.Contains("faltante_permitido_activo") OrElse IsDBNull(grid.CurrentRow.Cells("faltante_permitido_activo").Value) OrElse Convert.ToBoolean(grid.CurrentRow.Cells("faltante_permitido_activo").Value)
        ' 50 is used when the column is missing or null, the same value Limpiar sets.
        Dim faltante As Decimal = 50
        If grid.Columns.Contains("faltante_permitido") AndAlso Not IsDBNull(grid.CurrentRow.Cells("faltante_permitido").Value) Then faltante = Convert.ToDecimal(grid.CurrentRow.Cells("faltante_permitido").Value, FormatoPos.Proveedor)
        txtFaltantePermitido.Text = faltante.ToString("0.00", FormatoPos.Proveedor)
        txtFaltantePermitido.Enabled = chkFaltantePermitido.Checked
        ' A missing or null value shows "0", meaning the voucher never expires.
        txtValeDias.Text = If(grid.Columns.Contains("vale_devolucion_dias") AndAlso Not IsDBNull(grid.CurrentRow.Cells("vale_devolucion_dias").Value), Convert.ToInt32(grid.CurrentRow.Cells("vale_devolucion_dias").Value).ToString(), "0")
    End Sub
    Private Sub Limpiar()
        txtId.Clear(): txtNombre.Clear(): txtDomicilio.Clear(): txtTelefono.Clear()
        chkActivo.Checked = True
        cboPosSinExistencia.SelectedIndex = 0
        chkBajoCosto.Checked = True
        chkRedondear.Checked = False
        txtRedondeoPaso.Text = "1.00"
        txtRedondeoPaso.Enabled = False
        txtCodigoPostal.Clear()
        cboBanco.SelectedValue = 0
        ' corte de caja a sus valores iniciales: faltante 50.00 permitido
        ' y 0 dias de vigencia
        CasillasIniciales.Restablecer(Me, {chkFaltantePermitido})
        txtFaltantePermitido.Text = (50D).ToString("0.00", FormatoPos.Proveedor)
        txtValeDias.Text = "0"
        txtFaltantePermitido.Enabled = chkFaltantePermitido.Checked
    End Sub
    Private Function LeerPosSinExistencia() As Integer
        Try
            If Not grid.Columns.Contains("pos_ocultar_sin_existencia") Then Return 0
            Dim v = grid.CurrentRow.Cells("pos_ocultar_sin_existencia").Value
            ' Null, DBNull or empty maps to 0 (inherit). "Si" or "true" maps to 1. Any other text,
            ' e.g. "False", maps to 2.
            If v Is Nothing OrElse IsDBNull(v) OrElse v.ToString() = "" Then Return 0
            Return If(v.ToString() = "Si" OrElse v.ToString().ToLower() = "true", 1, 2)
        Catch
            ' Any failure, such as no current row, falls back to inherit.
            Return 0
        End Try
    End Function
    Private Function LeerRedondeoPaso() As Decimal
        '  Lee el multiplo de redondeo del ticket: 1.00 = pesos enteros, 0.50, 5.00.
        '  Si no viene o no sirve, regresa 1.
        Try
            If Not grid.Columns.Contains("redondeo_paso") Then Return 1D
            Dim v = grid.CurrentRow.Cells("redondeo_paso").Value
            If v Is Nothing OrElse IsDBNull(v) Then Return 1D
            Dim n = Convert.ToDecimal(v, FormatoPos.Proveedor)
            ' Zero or negative values become 1, e.g. -0.5 gives 1.
            Return If(n > 0, n, 1D)
        Catch
            Return 1D
        End Try
    End Function
    Private Sub Guardar(sender As Object, e As EventArgs)
        ' An empty id means insert; GuardarSucursal then receives 0.
        Dim esNueva = String.IsNullOrWhiteSpace(txtId.Text)
        '  Multiplo del redondeo del ticket: solo importa si el cierre en cantidades
        '  exactas esta prendido
        Dim paso As Decimal = 1
        ' AndAlso binds tighter than OrElse, so the test reads (checked AndAlso not parsed) OrElse
        ' paso <= 0. When unchecked, paso stays 1 and passes. When checked, "0.50" gives 0.5 and
        ' passes, while "0" or "abc" shows the warning.
        If chkRedondear.Checked AndAlso
            Not Decimal.TryParse(txtRedondeoPaso.Text.Trim().Replace("$", "").Replace(",", ""), Globalization.NumberStyles.Any, FormatoPos.Proveedor, paso) OrElse paso <= 0 Then
            MessageBox.Show("El multiplo del redondeo tiene que ser un numero mayor que cero (1.00 = pesos enteros).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtRedondeoPaso.Focus()
            Return
        End If
        '  corte de caja: el faltante permitido se reserva con el check, como
        '  el redondeo; apagado manda NULL
        Dim faltante As Decimal? = Nothing
        If chkFaltantePermitido.Checked Then
            Dim monto As Decimal
            If Not Decimal.TryParse(txtFaltantePermitido.Text.Trim().Replace("$", "").Replace(",", ""),
                Globalization.NumberStyles.Any, FormatoPos.Proveedor, monto) OrElse monto < 0 Then
                MessageBox.Show("El faltante permitido tiene que ser un numero de cero para arriba (50.00 = cincuenta pesos).",
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                CampoFaltante.Marcar(txtFaltantePermitido)
                Return
            End If
            faltante = monto
        End If
        Dim valeDias As Integer
        ' Always validated, whatever the checks say; "" or "-3" is rejected.
        If Not Integer.TryParse(txtValeDias.Text.Trim(), valeDias) OrElse valeDias < 0 Then
            MessageBox.Show("La vigencia del vale de cambio son dias enteros, de cero para arriba (0 = no vence).",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            CampoFaltante.Marcar(txtValeDias)
            Return
        End If
        ' The combo index becomes Nothing, True or False. The rounding multiple is sent even when
        ' rounding is off, as the default 1.
        Dim id = ClienteApi.GuardarSucursal(If(esNueva, 0, CInt(txtId.Text)), txtNombre.Text.Trim(), txtDomicilio.Text.Trim(),
            txtTelefono.Text.Trim(), chkActivo.Checked, txtCodigoPostal.Text,
            If(cboPosSinExistencia.SelectedIndex = 0, CType(Nothing, Boolean?), cboPosSinExistencia.SelectedIndex = 1),
            chkBajoCosto.Checked, chkRedondear.Checked, paso, faltante,
            chkFaltantePermitido.Checked, valeDias)
        ' Writing the id back turns later saves from this screen into updates of the same branch.
        txtId.Text = id.ToString()
        campoIdGuardado = id
        ' el banco por default se asigna al guardar; en una sucursal nueva solo si se eligio uno
        If Not esNueva OrElse Convert.ToInt32(If(cboBanco.SelectedValue, 0)) <> 0 Then
            Dim bancoId As Integer = Convert.ToInt32(If(cboBanco.SelectedValue, 0))
            ClienteApi.AsignarBancoDeSucursal(id, If(bancoId = 0, CType(Nothing, Integer?), bancoId))
        End If
        ' Logged with the id the save just returned.
        ClienteApi.RegistrarBitacora("GUARDAR", "sucursales", txtId.Text, txtNombre.Text)
        ' Same order as the constructor: banks are rebound before the grid reload can reselect a
        ' row.
        CargarBancos()
        Cargar()
    End Sub
End Class

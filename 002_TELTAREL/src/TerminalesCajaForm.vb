' Manages the bank terminals of one cash point: it lists them, lets the user create, edit or
' delete one, and keeps the commission override editable only with permission. The constructor
' checks the permission, builds the controls, fills the payment-form, bank-account and provider
' catalogs, and then loads the grid; that order matters because the combos must be bound before
' Limpiar selects their first item. terminalId is the state shared by all handlers: 0 means a new
' terminal, and any other value is the row picked in GridSeleccion or the id Guardar got back.
' Saving sends the terminal through GuardarTerminal, then its provider and serial through
' ConfigurarTerminalCobro, and reloads.
Imports System.Drawing
Imports System.Windows.Forms


''' <summary>
''' Las terminales bancarias (datáfonos) de un punto de cobro, dentro del
''' configurador de la caja: qué forma de pago acepta cada una, en qué cuenta
''' de banco deposita y con qué afiliación. Solo el encargado del sistema
''' edita la comisión de la terminal; los demás la ven en solo lectura.
''' </summary>
Public Class TerminalesCajaForm
    Inherits Form

    Private ReadOnly cajaId As Integer
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly cboFormaPago As New ComboBox()
    Private ReadOnly cboRepositorio As New ComboBox()
    Private ReadOnly txtAfiliacion As New TextBox()
    Private ReadOnly txtComisionPct As New TextBox()
    Private ReadOnly txtComisionFija As New TextBox()
    Private ReadOnly txtComisionIva As New TextBox()
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activa", .Checked = True}
    Private ReadOnly chkDefault As New CheckBox() With {.Text = "Es la que se propone al cobrar"}
    Private ReadOnly cboProveedor As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtSerial As New TextBox()
    Private ReadOnly lblAyudaComision As New Label()
    ''' <summary>
    ''' 0 marks a new terminal; GuardarTerminal receives this value as the id to update, and Limpiar
    ''' and Cargar reset it.
    ''' </summary>
    Private terminalId As Integer = 0
    Private ReadOnly puedeEditarComision As Boolean

    Public Sub New(cajaId As Integer, cajaDescripcion As String)
        Me.cajaId = cajaId
        Try
            ' Any failure of the permission call leaves the commission read-only instead of
            ' stopping the form from opening.
            puedeEditarComision = ClienteApi.PuedeEditarComisionesTerminal()
        Catch
            puedeEditarComision = False
        End Try
        Me.Text = "Terminales bancarias - " & cajaDescripcion
        Me.Width = 1180
        Me.Height = 700
        Me.MinimumSize = New Size(1000, 620)
        Me.StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarCombos()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ' Catálogos del alta: forma de pago, cuenta de banco y proveedor (la red).
    Private Sub CargarCombos()
        ' Formas de pago aplicables a una terminal: no tiene caso EFE, ni las que
        ' son de quedarse (crédito) ni las dadas de baja.
        Dim formas = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True)
        Dim opciones As New DataTable()
        opciones.Columns.Add("id", GetType(Integer))
        opciones.Columns.Add("nombre", GetType(String))
        ' Id 0 is a pseudo option meaning the terminal accepts every payment form; Guardar turns
        ' it into Nothing.
        opciones.Rows.Add(0, "(todas las formas)")
        For Each fila As DataRow In formas.Rows
            If fila("codigo").ToString() = "EFE" Then Continue For
            ' Missing columns or null flags do not exclude a row; only an explicit true es_credito
            ' or an explicit false activo does.
            If formas.Columns.Contains("es_credito") AndAlso Not IsDBNull(fila("es_credito")) AndAlso Convert.ToBoolean(fila("es_credito")) Then Continue For
            If formas.Columns.Contains("activo") AndAlso Not IsDBNull(fila("activo")) AndAlso Not Convert.ToBoolean(fila("activo")) Then Continue For
            opciones.Rows.Add(Convert.ToInt32(fila("id")), CStr(fila("nombre")))
        Next
        cboFormaPago.DisplayMember = "nombre"
        cboFormaPago.ValueMember = "id"
        cboFormaPago.DataSource = opciones

        ' Solo las cuentas de banco, que son las que reciben depósitos de los
        ' datáfonos -- el efectivo y los medios digitales nunca llegan por terminal.
        Dim repos = ClienteApi.ObtenerRepositoriosCatalogo()
        ' Clone copies only the schema, so soloBanco keeps the id and nombre columns the combo
        ' binds to but holds just the BANCO rows, matched case-insensitively.
        Dim soloBanco As DataTable = repos.Clone()
        For Each fila As DataRow In repos.Rows
            If String.Equals(fila("tipo").ToString(), "BANCO", StringComparison.OrdinalIgnoreCase) Then
                soloBanco.ImportRow(fila)
            End If
        Next
        cboRepositorio.DisplayMember = "nombre"
        cboRepositorio.ValueMember = "id"
        cboRepositorio.DataSource = soloBanco

        ' La red: "MANUAL" es el modelo sin integración, en el que el cajero
        ' captura la afiliación a mano; después, los adquirentes disponibles.
        cboProveedor.Items.Clear()
        cboProveedor.Items.Add("MANUAL")
        Try
            For Each proveedor As String In ClienteApi.ObtenerAdquirentesTerminal()
                cboProveedor.Items.Add(proveedor)
            Next
        Catch
            ' Sin red: queda solo el alta manual.
        End Try
        cboProveedor.SelectedIndex = 0
    End Sub

    Private Sub Cargar()
        ' The columns come from the returned table, so each one is checked with Contains before
        ' being hidden, renamed or formatted.
        grid.DataSource = ClienteApi.ObtenerTerminalesDeCaja(cajaId)
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("forma_pago_id") Then grid.Columns("forma_pago_id").Visible = False
        If grid.Columns.Contains("repositorio_id") Then grid.Columns("repositorio_id").Visible = False
        If grid.Columns.Contains("comision_efectiva") Then
            grid.Columns("comision_efectiva").HeaderText = "Comision % (efectiva)"
        End If
        If grid.Columns.Contains("origen_comision") Then
            grid.Columns("origen_comision").HeaderText = "Tasa"
        End If
        If grid.Columns.Contains("proveedor") Then
            grid.Columns("proveedor").HeaderText = "Cobro integrado"
        End If
        If grid.Columns.Contains("serial_pos") Then
            grid.Columns("serial_pos").HeaderText = "No. de serie"
        End If
        If grid.Columns.Contains("es_default") Then
            grid.Columns("es_default").HeaderText = "Se propone al cobrar"
        End If
        For Each colNum As String In {"comision_efectiva", "comision_fija", "comision_iva_tasa"}
            If grid.Columns.Contains(colNum) Then
                grid.Columns(colNum).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(colNum).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ' Ending with Limpiar leaves the form in new-terminal state after every load, including
        ' after Guardar and Eliminar, so terminalId returns to 0.
        Limpiar()
    End Sub

    Private Sub Limpiar()
        terminalId = 0
        ' These guards keep an empty catalog from throwing when index 0 is selected.
        If cboFormaPago.Items.Count > 0 Then cboFormaPago.SelectedIndex = 0
        If cboRepositorio.Items.Count > 0 Then cboRepositorio.SelectedIndex = 0
        txtAfiliacion.Text = ""
        txtComisionPct.Text = ""
        txtComisionFija.Text = ""
        txtComisionIva.Text = ""
        chkActivo.Checked = True
        chkDefault.Checked = False
        cboProveedor.SelectedIndex = 0
        txtSerial.Text = ""
    End Sub

    ''' <summary>
    ''' Copies the selected row into the fields and takes its id, so a following Guardar updates
    ''' that terminal and Eliminar removes it.
    ''' </summary>
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Exit Sub
        Dim fila As DataRowView = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        terminalId = Convert.ToInt32(fila("id"))
        ' A null payment form selects the 0 option, matching how Guardar stores that choice.
        cboFormaPago.SelectedValue = If(IsDBNull(fila("forma_pago_id")), 0, Convert.ToInt32(fila("forma_pago_id")))
        cboRepositorio.SelectedValue = Convert.ToInt32(fila("repositorio_id"))
        txtAfiliacion.Text = CStr(fila("afiliacion"))
        ' Una comisión propia de la terminal se ve en los campos de comisión; una
        ' tasa heredada del banco solo se ve en la tabla.
        Dim esOverride As Boolean = (CStr(fila("origen_comision")) = "propia de la terminal")
        ' Only an override fills the commission fields, so saving an inherited-rate terminal
        ' unchanged sends empty fields and keeps inheriting; an own rate of 3.5 shows as 3.5000 in
        ' the current culture, while an inherited 3.5 leaves the box empty.
        txtComisionPct.Text = If(esOverride, Convert.ToDecimal(fila("comision_efectiva")).ToString("N4"), "")
        txtComisionFija.Text = If(esOverride, Convert.ToDecimal(fila("comision_fija")).ToString("N2"), "")
        txtComisionIva.Text = If(esOverride, Convert.ToDecimal(fila("comision_iva_tasa")).ToString("N2"), "")
        chkActivo.Checked = Not IsDBNull(fila("activo")) AndAlso Convert.ToBoolean(fila("activo"))
        chkDefault.Checked = (fila.Row.Table.Columns.Contains("es_default") AndAlso
                              Not IsDBNull(fila("es_default")) AndAlso Convert.ToBoolean(fila("es_default")))
        Dim proveedor As String = If(fila.Row.Table.Columns.Contains("proveedor"),
                                     If(IsDBNull(fila("proveedor")), "MANUAL", CStr(fila("proveedor"))), "MANUAL")
        ' A provider that is not in the list, for example when the acquirers failed to load,
        ' leaves no selection. It is then added to the list, so Guardar keeps storing it.
        cboProveedor.SelectedItem = proveedor
        If cboProveedor.SelectedIndex < 0 Then cboProveedor.SelectedIndex = cboProveedor.Items.Add(proveedor)
        txtSerial.Text = If(fila.Row.Table.Columns.Contains("serial_pos"),
                            If(IsDBNull(fila("serial_pos")), "", CStr(fila("serial_pos"))), "")
    End Sub

    ''' <summary>
    ''' Validates, saves the terminal, then saves its provider and serial using the returned id, and
    ''' reloads; any exception, including an invalid number from LeerDecimalOpcional, is shown as a
    ''' warning.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            If cboRepositorio.SelectedValue Is Nothing Then
                MessageBox.Show("Elige la cuenta de banco donde deposita esta terminal.", Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' If covers a Nothing SelectedValue, so an unset combo counts as all forms, and that 0
            ' then goes out as Nothing.
            Dim formaPago As Integer = Convert.ToInt32(If(cboFormaPago.SelectedValue, 0))
            Dim comisionPct As Decimal? = LeerDecimalOpcional(txtComisionPct, "porcentaje de comision")
            ' All three decimals are parsed while the arguments are built, so an invalid number
            ' aborts before anything is saved.
            Dim id As Integer = ClienteApi.GuardarTerminal(terminalId, cajaId,
                If(formaPago <> 0, CType(formaPago, Integer?), Nothing),
                Convert.ToInt32(cboRepositorio.SelectedValue),
                txtAfiliacion.Text, comisionPct, LeerDecimalOpcional(txtComisionFija, "cuota fija"),
                LeerDecimalOpcional(txtComisionIva, "IVA de la comision"), chkActivo.Checked, chkDefault.Checked)
            ' Keeping the returned id means that if ConfigurarTerminalCobro fails, Cargar is not
            ' reached and a retry sends this id to GuardarTerminal rather than 0.
            terminalId = id
            ClienteApi.ConfigurarTerminalCobro(id, CStr(If(cboProveedor.SelectedItem, "MANUAL")), txtSerial.Text.Trim())
            ' Only an explicit 0 triggers the notice; an empty field is Nothing and means the bank
            ' rate applies.
            If comisionPct.HasValue AndAlso comisionPct.Value = 0 Then
                MessageBox.Show("Esta terminal quedo con comision 0%: no se le descontara nada. " &
                                "Si lo que querias era usar la tasa del banco, deja el campo VACIO.",
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for empty or whitespace text, meaning the terminal has no value of its own;
    ''' otherwise it parses with the current culture and throws an ArgumentException naming the
    ''' field, which Guardar shows as its message.
    ''' </summary>
    Private Function LeerDecimalOpcional(caja As TextBox, etiqueta As String) As Decimal?
        If String.IsNullOrWhiteSpace(caja.Text) Then Return Nothing
        Dim valor As Decimal
        If Not Decimal.TryParse(caja.Text, valor) Then Throw New ArgumentException("El " & etiqueta & " no es un numero valido.")
        Return valor
    End Function

    Private Sub Eliminar(sender As Object, e As EventArgs)
        ' Without a selected terminal there is nothing to delete.
        If terminalId = 0 Then Exit Sub
        ' Button2 makes No the default, so pressing Enter does not delete.
        If MessageBox.Show("Eliminar la terminal seleccionada? " &
                           "Los cobros ya registrados conservan su comision y su cuenta -- " &
                           "solo deja de usarse de aqui en adelante.",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            ClienteApi.EliminarTerminal(terminalId)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

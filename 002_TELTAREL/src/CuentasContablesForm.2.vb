''' <summary>
''' Provides a maintenance screen for accounting accounts: an edit panel, New/Save/Delete buttons
''' and a read-only grid of accounts loaded from ClienteApi. Selecting a grid row copies its cells
''' into the edit controls, and the hidden txtId is the shared state that decides whether saving
''' creates or updates an account. Every save or delete writes a log entry through
''' ClienteApi.RegistrarBitacora and then reloads both the parent combo and the grid. When another
''' form opens it for quick creation, the id returned by the last save is exposed through
''' IdGuardado.
''' </summary>
Public Class CuentasContablesForm
    Implements IFormAltaRapida

    ' Se carga cuando otro formulario abre esto en modo alta rapida por el "+"
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property
    ''' <summary>
    ''' Stays 0 until Guardar completes a save, then holds the id that
    ''' ClienteApi.GuardarCuentaContable returned, whether the account was new or updated.
    ''' </summary>
    Private campoIdGuardado As Integer = 0

    ''' <summary>
    ''' The order matters: the controls must exist before the combo and grid are bound, and
    ''' CargarParents must run before Limpiar, because Limpiar selects the blank parent row that
    ''' CargarParents inserts.
    ''' </summary>
    Public Sub New()
        Text = "Cuentas contables"
        Width = 900
        Height = 620
        Construir()
        CargarParents()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Adds the panel straight to the form and returns it so callers can fill it. The 26-pixel
    ''' title is docked to the top, which is why fields inside start at a Top of about 37.
    ''' </summary>
    Private Function CrearGrupo(titulo As String, left As Integer, top As Integer, width As Integer, height As Integer) As Panel
        Dim grupo As New Panel() With {.Left = left, .Top = top, .Width = width, .Height = height, .BorderStyle = BorderStyle.FixedSingle}

        Dim titulo0 As New Label() With {.Text = titulo, .Dock = DockStyle.Top, .Height = 26, .BackColor = Color.FromArgb(23, 42, 74), .ForeColor = Color.White, .Font = New Font(Font.FontFamily, 10, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
        titulo0.Padding = New Padding(8, 0, 0, 0)
        grupo.Controls.Add(titulo0)
        Controls.Add(grupo)
        Return grupo
    End Function

    Private Sub Construir()
        ' txtId is never shown. It holds the id of the record being edited, and an empty value
        ' means the next save creates a new account.
        txtId.Visible = False
        Controls.Add(txtId)

        Dim grupoCuenta = CrearGrupo("Cuenta contable", 20, 15, 840, 210)
        grupoCuenta.Controls.Add(New Label() With {.Text = "Codigo", .Left = 15, .Top = 40, .Width = 90})
        txtCodigo.SetBounds(140, 37, 150, 24)
        grupoCuenta.Controls.Add(txtCodigo)

        grupoCuenta.Controls.Add(New Label() With {.Text = "Nombre", .Left = 15, .Top = 74, .Width = 90})
        txtNombre.SetBounds(140, 71, 350, 24)
        grupoCuenta.Controls.Add(txtNombre)

        grupoCuenta.Controls.Add(New Label() With {.Text = "Naturaleza", .Left = 15, .Top = 108, .Width = 90})
        cboNaturaleza.SetBounds(140, 105, 160, 24)
        cboNaturaleza.DropDownStyle = ComboBoxStyle.DropDownList
        cboNaturaleza.Items.AddRange(New Object() {"DEUDORA", "ACREEDORA"})
        grupoCuenta.Controls.Add(cboNaturaleza)

        grupoCuenta.Controls.Add(New Label() With {.Text = "Tipo de cuenta", .Left = 320, .Top = 108, .Width = 100})
        cboTipoCuenta.SetBounds(430, 105, 160, 24)
        cboTipoCuenta.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoCuenta.Items.AddRange(New Object() {"ACTIVO", "PASIVO", "CAPITAL", "INGRESOS", "COSTOS", "GASTOS"})
        grupoCuenta.Controls.Add(cboTipoCuenta)

        grupoCuenta.Controls.Add(New Label() With {.Text = "Cuenta padre", .Left = 15, .Top = 142, .Width = 90})
        cboParent.SetBounds(140, 139, 320, 24)
        cboParent.DropDownStyle = ComboBoxStyle.DropDownList
        grupoCuenta.Controls.Add(cboParent)

        ' Alta rapida: "+" para agregar una cuenta padre nueva sin salir del form
        Dim btnAltaPadre = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar cuenta contable nueva")
        ' Sits 4 pixels to the right of the parent combo, with the same top and height, so it
        ' looks attached to it.
        btnAltaPadre.Location = New Point(cboParent.Right + 4, cboParent.Top)
        btnAltaPadre.Size = New Size(26, cboParent.Height)
        grupoCuenta.Controls.Add(btnAltaPadre)
        ' Passes a factory that builds a new instance of this same form, so a parent can be
        ' created through a nested copy of this screen. CargarParents, the routine that rebuilds
        ' this combo's list, is passed along with it.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaPadre, cboParent, "posCuentasContables", Function() New CuentasContablesForm(), AddressOf CargarParents)

        grupoCuenta.Controls.Add(New Label() With {.Text = "Agrupador SAT", .Left = 15, .Top = 176, .Width = 100})
        txtAgrupadorSat.SetBounds(140, 173, 100, 24)
        grupoCuenta.Controls.Add(txtAgrupadorSat)

        chkAceptaMovimientos.SetBounds(320, 173, 320, 24)
        chkAceptaMovimientos.Checked = True
        grupoCuenta.Controls.Add(chkAceptaMovimientos)

        chkActivo.SetBounds(650, 40, 100, 24)
        grupoCuenta.Controls.Add(chkActivo)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 20, .Top = 235, .Width = 110}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 140, .Top = 235, .Width = 110}
        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 260, .Top = 235, .Width = 110}
        Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnEliminar})

        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar

        grid.SetBounds(20, 280, 840, 290)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ' Llena el combo de cuenta padre. La primera opcion es vacia ("sin cuenta
    ' padre").
    Private Sub CargarParents()
        ' The blank row gets a DBNull id, so setting SelectedValue to DBNull.Value in Limpiar or
        ' GridSeleccion selects "(sin cuenta padre)".
        Dim tabla = ClienteApi.ObtenerCuentasContablesParaCombo()
        Dim filaVacia = tabla.NewRow()
        filaVacia("id") = DBNull.Value
        filaVacia("etiqueta") = "(sin cuenta padre)"
        tabla.Rows.InsertAt(filaVacia, 0)
        cboParent.DataSource = tabla
        cboParent.DisplayMember = "etiqueta"
        cboParent.ValueMember = "id"
    End Sub

    Private Sub Cargar()
        Dim tabla = ClienteApi.ObtenerCuentasContables()
        grid.DataSource = tabla
        ' Columns missing from the returned table are skipped silently by ConfigurarColumna, so
        ' the grid still loads if the API omits one.
        ConfigurarColumna("id", "ID", 45)
        ConfigurarColumna("codigo", "Codigo", 90)
        ConfigurarColumna("nombre_indentado", "Nombre", 240)
        ConfigurarColumna("nivel", "Nivel", 45)
        ConfigurarColumna("naturaleza", "Naturaleza", 90)
        ConfigurarColumna("tipo_cuenta", "Tipo", 90)
        ConfigurarColumna("padre", "Padre", 90)
        ConfigurarColumna("acepta_movimientos", "Acepta mov.", 80)
        ConfigurarColumna("codigo_agrupador_sat", "Agr. SAT", 70)
        ConfigurarColumna("activo", "Activo", 55)

        ' Se usan al seleccionar una fila, pero no se quieren ver en la pantalla.
        If grid.Columns.Contains("parent_id") Then grid.Columns("parent_id").Visible = False
        If grid.Columns.Contains("nombre") Then grid.Columns("nombre").Visible = False
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Returns early when there is no current row, for example after a reload with an empty
        ' table.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = Celda("id")
        txtCodigo.Text = Celda("codigo")
        ' Reads the hidden plain "nombre" column, not the displayed "nombre_indentado", so the
        ' edit box gets the name without indentation.
        txtNombre.Text = Celda("nombre")
        cboNaturaleza.Text = Celda("naturaleza")
        cboTipoCuenta.Text = Celda("tipo_cuenta")
        txtAgrupadorSat.Text = Celda("codigo_agrupador_sat")
        ' The grid carries booleans as the text "Si". Any other value, including an empty cell,
        ' leaves the box unchecked.
        chkAceptaMovimientos.Checked = (Celda("acepta_movimientos") = "Si")
        chkActivo.Checked = (Celda("activo") = "Si")

        Dim parentValue = grid.CurrentRow.Cells("parent_id").Value
        ' A missing or DBNull parent maps to DBNull.Value, which selects the blank "(sin cuenta
        ' padre)" row.
        cboParent.SelectedValue = If(parentValue Is Nothing OrElse IsDBNull(parentValue), DBNull.Value, parentValue)
    End Sub

    Private Sub Limpiar()
        txtId.Clear()
        txtCodigo.Clear()
        txtNombre.Clear()
        ' Resets to the first entry of each list and to an active account that accepts movements,
        ' the same defaults Construir sets up.
        cboNaturaleza.Text = "DEUDORA"
        cboTipoCuenta.Text = "ACTIVO"
        txtAgrupadorSat.Clear()
        chkAceptaMovimientos.Checked = True
        chkActivo.Checked = True
        cboParent.SelectedValue = DBNull.Value
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura codigo y nombre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim esNueva = String.IsNullOrWhiteSpace(txtId.Text)
        Dim valorPadre = cboParent.SelectedValue

        ' Compares as text, so editing account 12 with parent 12 selected is rejected. A new
        ' account has no id yet, so it skips this check.
        If Not esNueva AndAlso valorPadre IsNot Nothing AndAlso Not IsDBNull(valorPadre) AndAlso valorPadre.ToString() = txtId.Text Then
            MessageBox.Show("Una cuenta no puede ser su propia cuenta padre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' DBNull or nothing becomes an empty Integer?, meaning no parent. A selected value of 5
        ' becomes 5.
        Dim parentId As Integer? = If(valorPadre IsNot Nothing AndAlso Not IsDBNull(valorPadre), CType(CInt(valorPadre), Integer?), New Integer?())

        campoIdGuardado = ClienteApi.GuardarCuentaContable( _
            If(esNueva, 0, CInt(txtId.Text)), _
            txtCodigo.Text.Trim(), _
            txtNombre.Text.Trim(), _
            cboNaturaleza.Text, _
            cboTipoCuenta.Text, _
            chkAceptaMovimientos.Checked, _
            txtAgrupadorSat.Text, _
            parentId, _
            chkActivo.Checked)

        ' Writing the new id back means a second click on Guardar updates this account instead of
        ' creating a duplicate.
        If esNueva Then txtId.Text = campoIdGuardado.ToString()
        ClienteApi.RegistrarBitacora(If(esNueva, "CREAR", "ACTUALIZAR"), "cuentas_contables", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        ' The parent list is reloaded too, so a new or renamed account can be picked as a parent
        ' right away.
        CargarParents()
        Cargar()
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        ' With no record loaded, the button does nothing, and no confirmation is shown.
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar la cuenta contable seleccionada?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ClienteApi.EliminarCuentaContable(CInt(txtId.Text))
        ' The log entry is written before Limpiar, because it reads the id, code and name still
        ' shown in the fields.
        ClienteApi.RegistrarBitacora("ELIMINAR", "cuentas_contables", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        Limpiar()
        CargarParents()
        Cargar()
    End Sub

    ''' <summary>
    ''' Reads from the current row, so callers must first make sure CurrentRow exists. Null and
    ''' DBNull cells both come back as an empty string.
    ''' </summary>
    Private Function Celda(nombre As String) As String
        Dim valor = grid.CurrentRow.Cells(nombre).Value
        Return If(valor Is Nothing OrElse IsDBNull(valor), "", valor.ToString())
    End Function
End Class

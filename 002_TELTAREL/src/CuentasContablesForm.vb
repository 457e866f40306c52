' Maintains a chart of accounts in a Windows Forms screen whose controls are built in code. A
' parent-account combo and a grid are filled from ClienteApi. Selecting a grid row copies it into
' the edit fields, and Nuevo clears them for a new account. Guardar and Eliminar call ClienteApi,
' log the action with RegistrarBitacora, then reload both the combo and the grid. The hidden txtId
' holds the current record's id and decides between create and update, while IdGuardado exposes
' the last saved id to quick-add callers.
Option Strict On
Option Explicit On

Imports System

Partial Public Class CuentasContablesForm
    Inherits Form
    Implements IFormAltaRapida

    ''' <summary>
    ''' Stays 0 until Guardar runs, then holds the id returned by ClienteApi.GuardarCuentaContable.
    ''' </summary>
    Private campoIdGuardado As Integer = 0
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    Public Sub New()
        Text = "Cuentas contables"
        Width = 900
        Height = 620
        ' Construir must create the controls before CargarParents binds the combo, and Limpiar
        ' needs that binding so its DBNull SelectedValue lands on the "(sin cuenta padre)" row.
        Construir()
        CargarParents()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' The panel is added to the form and returned so callers place controls inside it; child
    ''' coordinates are relative to the panel, so a top of 40 clears the 26-pixel header.
    ''' </summary>
    Private Function CrearGrupo(ByVal titulo As String, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer) As Panel
        Dim contenedor As New Panel With {.Left = left, .Top = top, .Width = width, .Height = height, .BorderStyle = BorderStyle.FixedSingle}
        Dim cabecera As New Label With {
            .Text = titulo,
            .Dock = DockStyle.Top,
            .Height = 26,
            .BackColor = Color.FromArgb(23, 42, 74),
            .ForeColor = Color.White,
            .Font = New Font(Me.Font.FontFamily, 10.0F, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        cabecera.Padding = New Padding(8, 0, 0, 0)
        contenedor.Controls.Add(cabecera)
        Controls.Add(contenedor)
        Return contenedor
    End Function

    Private Sub Construir()
        txtId.Visible = False
        Controls.Add(txtId)
        Dim grupoCuenta As Panel = CrearGrupo("Cuenta contable", 20, 15, 840, 210)
        grupoCuenta.Controls.Add(New Label With {.Text = "Codigo", .Left = 15, .Top = 40, .Width = 90})
        txtCodigo.SetBounds(140, 37, 150, 24)
        grupoCuenta.Controls.Add(txtCodigo)
        grupoCuenta.Controls.Add(New Label With {.Text = "Nombre", .Left = 15, .Top = 74, .Width = 90})
        txtNombre.SetBounds(140, 71, 350, 24)
        grupoCuenta.Controls.Add(txtNombre)
        grupoCuenta.Controls.Add(New Label With {.Text = "Naturaleza", .Left = 15, .Top = 108, .Width = 90})
        cboNaturaleza.SetBounds(140, 105, 160, 24)
        cboNaturaleza.DropDownStyle = ComboBoxStyle.DropDownList
        cboNaturaleza.Items.AddRange(New Object() {"DEUDORA", "ACREEDORA"})
        grupoCuenta.Controls.Add(cboNaturaleza)
        grupoCuenta.Controls.Add(New Label With {.Text = "Tipo de cuenta", .Left = 320, .Top = 108, .Width = 100})
        cboTipoCuenta.SetBounds(430, 105, 160, 24)
        cboTipoCuenta.DropDownStyle = ComboBoxStyle.DropDownList
        cboTipoCuenta.Items.AddRange(New Object() {"ACTIVO", "PASIVO", "CAPITAL", "INGRESOS", "COSTOS", "GASTOS"})
        grupoCuenta.Controls.Add(cboTipoCuenta)
        grupoCuenta.Controls.Add(New Label With {.Text = "Cuenta padre", .Left = 15, .Top = 142, .Width = 90})
        cboParent.SetBounds(140, 139, 320, 24)
        cboParent.DropDownStyle = ComboBoxStyle.DropDownList
        grupoCuenta.Controls.Add(cboParent)
        ' The button beside the parent combo is wired to open a fresh CuentasContablesForm, with
        ' CargarParents passed as the callback that refills the combo.
        Dim btnAgregar As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar cuenta contable nueva")
        btnAgregar.Location = New System.Drawing.Point(cboParent.Right + 4, cboParent.Top)
        btnAgregar.Size = New System.Drawing.Size(26, cboParent.Height)
        grupoCuenta.Controls.Add(btnAgregar)
        modAltaRapidaCombo.VincularAltaRapida(btnAgregar, cboParent, "posCuentasContables", Function() New CuentasContablesForm, AddressOf CargarParents)
        grupoCuenta.Controls.Add(New Label With {.Text = "Agrupador SAT", .Left = 15, .Top = 176, .Width = 100})
        txtAgrupadorSat.SetBounds(140, 173, 100, 24)
        grupoCuenta.Controls.Add(txtAgrupadorSat)
        chkAceptaMovimientos.SetBounds(320, 173, 320, 24)
        ' New accounts default to accepting movements; Limpiar restores the same default.
        chkAceptaMovimientos.Checked = True
        grupoCuenta.Controls.Add(chkAceptaMovimientos)
        chkActivo.SetBounds(650, 40, 100, 24)
        grupoCuenta.Controls.Add(chkActivo)
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 20, .Top = 235, .Width = 110}
        Dim btnSave As New Button With {.Text = "Guardar", .Left = 140, .Top = 235, .Width = 110}
        Dim btnDel As New Button With {.Text = "Eliminar", .Left = 260, .Top = 235, .Width = 110}
        Controls.AddRange(New Control() {btnNuevo, btnSave, btnDel})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnSave.Click, AddressOf Guardar
        AddHandler btnDel.Click, AddressOf Eliminar
        grid.SetBounds(20, 280, 840, 290)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ''' <summary>
    ''' Inserts a row with a DBNull id at index 0 so "no parent" is selectable. Through ValueMember
    ''' "id", SelectedValue is DBNull for that row and the account id otherwise. Rebinding drops the
    ''' current selection.
    ''' </summary>
    Private Sub CargarParents()
        Dim tabla As DataTable = ClienteApi.ObtenerCuentasContablesParaCombo()
        Dim vacio As DataRow = tabla.NewRow()
        vacio("id") = DBNull.Value
        vacio("etiqueta") = "(sin cuenta padre)"
        tabla.Rows.InsertAt(vacio, 0)
        cboParent.DataSource = tabla
        cboParent.DisplayMember = "etiqueta"
        cboParent.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Replaces the grid's data source on each call. ConfigurarColumna silently skips any column
    ''' the API table lacks.
    ''' </summary>
    Private Sub Cargar()
        Dim tabla As DataTable = ClienteApi.ObtenerCuentasContables()
        grid.DataSource = tabla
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
        ' The parent_id and nombre columns stay in the table because GridSeleccion reads them;
        ' they are only hidden, and the grid shows nombre_indentado instead.
        If grid.Columns.Contains("parent_id") Then grid.Columns("parent_id").Visible = False
        If grid.Columns.Contains("nombre") Then grid.Columns("nombre").Visible = False
    End Sub

    Private Sub ConfigurarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(ByVal sender As Object, ByVal e As EventArgs)
        ' Stops when the grid has no current row, since Celda and the parent_id read below
        ' dereference CurrentRow.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = Celda("id")
        txtCodigo.Text = Celda("codigo")
        txtNombre.Text = Celda("nombre")
        cboNaturaleza.Text = Celda("naturaleza")
        cboTipoCuenta.Text = Celda("tipo_cuenta")
        txtAgrupadorSat.Text = Celda("codigo_agrupador_sat")
        ' The flags arrive as text, so only the exact value "Si" checks the box; an empty or null
        ' cell unchecks it.
        chkAceptaMovimientos.Checked = (Celda("acepta_movimientos") = "Si")
        chkActivo.Checked = (Celda("activo") = "Si")
        Dim padre As Object = grid.CurrentRow.Cells("parent_id").Value
        ' Both Nothing and DBNull map to DBNull, which selects the "(sin cuenta padre)" row
        ' inserted by CargarParents.
        cboParent.SelectedValue = If(padre Is Nothing OrElse IsDBNull(padre), DBNull.Value, padre)
    End Sub

    Private Sub Limpiar()
        txtId.Clear()
        txtCodigo.Clear()
        txtNombre.Clear()
        ' On a DropDownList combo, setting Text selects the matching item.
        cboNaturaleza.Text = "DEUDORA"
        cboTipoCuenta.Text = "ACTIVO"
        txtAgrupadorSat.Clear()
        chkAceptaMovimientos.Checked = True
        chkActivo.Checked = True
        cboParent.SelectedValue = DBNull.Value
    End Sub

    Private Sub Guardar(ByVal sender As Object, ByVal e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura codigo y nombre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' An empty txtId means a new record, and 0 is sent as its id.
        Dim esNuevo As Boolean = String.IsNullOrWhiteSpace(txtId.Text)
        Dim parentValue As Object = cboParent.SelectedValue
        ' Compares as strings, so editing id 12 with parent 12 gives "12" = "12" and is rejected.
        ' Only direct self-reference is caught.
        If Not esNuevo AndAlso parentValue IsNot Nothing AndAlso Not IsDBNull(parentValue) AndAlso parentValue.ToString() = txtId.Text Then
            MessageBox.Show("Una cuenta no puede ser su propia cuenta padre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Turns the combo value into Integer?, with Nothing when the no-parent row is chosen.
        Dim parentId As Integer? = If(parentValue IsNot Nothing AndAlso Not IsDBNull(parentValue), New Integer?(CInt(parentValue)), Nothing)
        campoIdGuardado = ClienteApi.GuardarCuentaContable(If(esNuevo, 0, CInt(txtId.Text)), txtCodigo.Text.Trim(), txtNombre.Text.Trim(), cboNaturaleza.Text, cboTipoCuenta.Text, chkAceptaMovimientos.Checked, txtAgrupadorSat.Text, parentId, chkActivo.Checked)
        ' Writing the returned id back means a second Guardar updates this record instead of
        ' creating another, and the log entry carries the new id.
        If esNuevo Then txtId.Text = campoIdGuardado.ToString()
        ClienteApi.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "cuentas_contables", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        ' Both lists are reloaded because a changed code or name appears in the combo labels and
        ' in the grid.
        CargarParents()
        Cargar()
    End Sub

    Private Sub Eliminar(ByVal sender As Object, ByVal e As EventArgs)
        ' Does nothing when no record is loaded.
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar la cuenta contable seleccionada?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ClienteApi.EliminarCuentaContable(CInt(txtId.Text))
        ' Logs from the fields before Limpiar clears them, so this order must be kept.
        ClienteApi.RegistrarBitacora("ELIMINAR", "cuentas_contables", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        Limpiar()
        CargarParents()
        Cargar()
    End Sub

    Private Function Celda(ByVal nombre As String) As String
        ' Assumes CurrentRow is set, as GridSeleccion checks; null and DBNull cells become an
        ' empty string.
        Dim valor As Object = grid.CurrentRow.Cells(nombre).Value
        Return If(valor Is Nothing OrElse IsDBNull(valor), "", valor.ToString())
    End Function
End Class

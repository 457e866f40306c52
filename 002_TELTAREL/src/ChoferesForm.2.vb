''' <summary>
''' Catalog screen for creating, editing and deleting chofer records through ClienteApi, and for
''' returning the last saved id to its caller through IFormAltaRapida.IdGuardado. The constructor
''' builds the controls, clears the editor, fills the grid and applies the theme. Picking a grid row
''' fetches that chofer's detail and copies it into the editor, with the hidden txtId holding the
''' record id; an empty txtId means the editor holds a new record. Guardar and Eliminar both write a
''' bitacora entry and reload the grid. Guardar also keeps the returned id in campoIdGuardado, which
''' is what IdGuardado reports.
''' </summary>
Public Class ChoferesForm
    Inherits Form
    Implements IFormAltaRapida

    Private campoIdGuardado As Integer = 0
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    Public Sub New()
        Text = "Choferes"
        Width = 900
        Height = 640
        Construir()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' txtId is never shown to the user; Guardar and Eliminar read its text to tell a new
        ' record (empty) from an existing one (its id).
        txtId.Visible = False
        Controls.Add(txtId)

        UiHelpers.AgregarCampo(Me, "Codigo", 25, 25, txtCodigo, 130, 24, 95)
        UiHelpers.AgregarCampo(Me, "Nombre", 270, 25, txtNombre, 300, 24, 95)
        UiHelpers.AgregarCampo(Me, "Telefono", 25, 62, txtTelefono, 140, 24, 95)
        UiHelpers.AgregarCampo(Me, "No. licencia", 270, 62, txtLicenciaNumero, 200, 24, 90)
        UiHelpers.AgregarCampo(Me, "Vigencia licencia", 570, 62, dtpLicenciaVigencia, 140, 24, 120)
        UiHelpers.AgregarCampo(Me, "RFC", 25, 99, txtRfc, 140, 24, 95)
        UiHelpers.AgregarCampo(Me, "Tipo de figura", 270, 99, cboTipoFigura, 220, 24, 90)
        ' DropDownList blocks typed text, so SelectedValue can only be one of the catalog ids or
        ' Nothing.
        cboTipoFigura.DropDownStyle = ComboBoxStyle.DropDownList
        chkActivo.SetBounds(25, 136, 90, 24)
        Controls.Add(chkActivo)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 25, .Top = 177, .Width = 110}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 145, .Top = 177, .Width = 110}
        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 265, .Top = 177, .Width = 110}
        Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnEliminar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar

        grid.SetBounds(25, 222, 840, 350)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        ' The tipo figura combo is bound here, before the constructor calls Limpiar, so Limpiar's
        ' default of "01" has items to match against.
        CargarTipoFigura()
    End Sub

    Private Sub CargarTipoFigura()
        Dim tabla As DataTable = ClienteApi.ObtenerTiposFiguraTransporte()
        cboTipoFigura.DataSource = tabla
        cboTipoFigura.DisplayMember = "descripcion"
        cboTipoFigura.ValueMember = "id"
    End Sub

    Private Sub Cargar()
        Dim tabla As DataTable = ClienteApi.ObtenerChoferesCatalogo()
        grid.DataSource = tabla
        ' ConfigurarColumna ignores names that the returned table lacks, so a missing column
        ' leaves the grid as bound instead of throwing.
        ConfigurarColumna("id", "ID", 45)
        ConfigurarColumna("codigo", "Codigo", 90)
        ConfigurarColumna("nombre", "Nombre", 220)
        ConfigurarColumna("telefono", "Telefono", 120)
        ConfigurarColumna("licencia_numero", "No. licencia", 130)
        ConfigurarColumna("licencia_vigencia_hasta", "Licencia vence", 110)
        ConfigurarColumna("activo", "Activo", 55)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' Only the id is taken from the grid; the editor is filled from a fresh detail query, and
        ' if that query returns no row the editor keeps its previous contents.
        Dim id As Integer = CInt(grid.CurrentRow.Cells("id").Value)
        Dim tabla As DataTable = ClienteApi.ObtenerChoferDetalle(id)
        If tabla.Rows.Count = 0 Then Return
        Dim row As DataRow = tabla.Rows(0)
        txtId.Text = id.ToString()
        txtCodigo.Text = row("codigo").ToString()
        txtNombre.Text = row("nombre").ToString()
        ' Nullable text columns become empty strings.
        txtTelefono.Text = If(IsDBNull(row("telefono")), "", row("telefono").ToString())
        txtLicenciaNumero.Text = If(IsDBNull(row("licencia_numero")), "", row("licencia_numero").ToString())
        ' A null license expiry shows as today's date, so saving the record unchanged will store
        ' today's date for it.
        dtpLicenciaVigencia.Value = If(IsDBNull(row("licencia_vigencia_hasta")), Date.Today, CDate(row("licencia_vigencia_hasta")))
        chkActivo.Checked = Convert.ToBoolean(row("activo"))
        txtRfc.Text = If(IsDBNull(row("rfc")), "", row("rfc").ToString())
        cboTipoFigura.SelectedValue = row("tipo_figura_clave").ToString()
    End Sub

    Private Sub Limpiar()
        txtId.Clear()
        txtCodigo.Clear()
        txtNombre.Clear()
        txtTelefono.Clear()
        txtLicenciaNumero.Clear()
        dtpLicenciaVigencia.Value = Date.Today
        ' New records default to active and to tipo figura "01"; Guardar uses the same "01" when
        ' the combo has no selection.
        chkActivo.Checked = True
        txtRfc.Clear()
        cboTipoFigura.SelectedValue = "01"
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura codigo y nombre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' For example, an empty txtId sends id 0 to GuardarChofer. If it returns 15, both
        ' campoIdGuardado and txtId become 15, so clicking Guardar again updates record 15 instead
        ' of creating another one.
        Dim esNuevo As Boolean = String.IsNullOrWhiteSpace(txtId.Text)
        Dim tipoFigura As String = If(cboTipoFigura.SelectedValue Is Nothing, "01", cboTipoFigura.SelectedValue.ToString())
        ' Codigo and nombre are trimmed and the RFC is upper-cased with the invariant culture.
        ' Telefono and license number are sent exactly as typed, and only the date part of the
        ' expiry is sent.
        campoIdGuardado = ClienteApi.GuardarChofer(If(esNuevo, 0, CInt(txtId.Text)), txtCodigo.Text.Trim(), txtNombre.Text.Trim(),
                                                   txtTelefono.Text, txtLicenciaNumero.Text,
                                                   dtpLicenciaVigencia.Value.Date, chkActivo.Checked,
                                                   txtRfc.Text.ToUpperInvariant(), tipoFigura)
        txtId.Text = campoIdGuardado.ToString()
        ' txtId is set before logging, so the bitacora entry for a new record carries the id just
        ' returned, not an empty string.
        ClienteApi.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "choferes", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        Cargar()
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar el chofer seleccionado?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' The Boolean result decides both the log action and the message: True is logged as
        ' ELIMINAR, and False is logged as DESACTIVAR with a notice to the user.
        Dim eliminado As Boolean = ClienteApi.EliminarOBaja("log_choferes", CInt(txtId.Text), "")
        ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "choferes", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        If Not eliminado Then
            MessageBox.Show("El chofer tiene movimientos relacionados, se desactivo en vez de eliminarse.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Clearing before reloading empties txtId, so the next Guardar creates a new record rather
        ' than targeting the one just removed.
        Limpiar()
        Cargar()
    End Sub

End Class

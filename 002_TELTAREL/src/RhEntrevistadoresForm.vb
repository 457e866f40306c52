''' <summary>
''' A form for listing, selecting, creating and editing interviewers through ClienteApi. The
''' constructor builds an edit group box above a grid, then loads the list and clears the editor.
''' Cargar fills the grid with rows projected to Id, Nombre, Cargo and Estado. Selecting a row
''' copies it into the editor through PintarSeleccion, and Guardar sends the editor contents back
''' and reloads. The shared idSeleccionado records which entry the editor holds.
''' </summary>
Public Class RhEntrevistadoresForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly chkVerInactivos As New CheckBox With {.Text = "Ver tambien los inactivos"}
    Private ReadOnly lblConteo As New Label With {.AutoSize = True}
    Private ReadOnly txtNombre As New TextBox With {.MaxLength = 120}
    Private ReadOnly txtCargo As New TextBox With {.MaxLength = 120}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly btnNuevo As New Button With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Width = 110}
    ''' <summary>
    ''' Id of the record in the editor. Limpiar resets it to 0, PintarSeleccion sets it from the
    ''' selected row, and Guardar sends it unchanged as the DTO Id.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' True while Cargar rebinds the grid, so the SelectionChanged events that binding raises do
    ''' not overwrite the editor.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New()
        Text = "Entrevistadores"
        Width = 780 : Height = 560 : MinimumSize = New Size(700, 500) : StartPosition = FormStartPosition.CenterScreen

        Dim grp As New GroupBox With {.Text = "Entrevistador", .Left = 15, .Top = 10, .Width = 735, .Height = 120, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(grp)
        AgregarCampo(grp, "Nombre", 15, 30, txtNombre, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        AgregarCampo(grp, "Cargo", 15, 62, txtCargo, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        chkActivo.SetBounds(400, 64, 120, 22) : grp.Controls.Add(chkActivo)
        btnNuevo.SetBounds(605, 28, 110, 28)
        btnGuardar.SetBounds(605, 62, 110, 28)
        grp.Controls.AddRange(New Control() {btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar

        chkVerInactivos.SetBounds(15, 140, 220, 22) : Me.Controls.Add(chkVerInactivos)
        AddHandler chkVerInactivos.CheckedChanged, Sub() Cargar()
        lblConteo.SetBounds(250, 142, 480, 20) : Me.Controls.Add(lblConteo)

        grid.SetBounds(15, 168, 735, 340) : grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(grid) : Me.Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf PintarSeleccion
        ' CellClick covers clicking the row that is already current, where SelectionChanged does
        ' not fire. Header clicks (RowIndex -1) are ignored.
        AddHandler grid.CellClick, Sub(s, ev) If ev.RowIndex >= 0 Then PintarSeleccion(s, ev)

        ' Limpiar runs after Cargar so the form opens with an empty editor and idSeleccionado at
        ' 0.
        Cargar() : Limpiar() : TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            cargando = True
            ' The argument is the negation of the checkbox: unchecked passes True, asking for
            ' active entries only.
            Dim datos = ClienteApi.RhEntrevistadores(Not chkVerInactivos.Checked)
            ' PintarSeleccion reads these anonymous-type properties by name through reflection, so
            ' renaming Id, Nombre, Cargo or Estado here breaks the editor.
            grid.DataSource = datos.Select(Function(e) New With {e.Id, e.Nombre, e.Cargo, .Estado = If(e.Activo, "Activo", "Inactivo")}).ToList()
            OcultarColumnasGrid(grid, "Id")
            ' Estado is shown only when inactive entries are listed; otherwise every row would
            ' read "Activo".
            If grid.Columns.Contains("Estado") Then grid.Columns("Estado").Visible = chkVerInactivos.Checked
            lblConteo.Text = $"Mostrando: {datos.Count}  " & If(chkVerInactivos.Checked, "(activos e inactivos)", "(solo activos)")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub PintarSeleccion(ByVal sender As Object, ByVal e As EventArgs)
        If cargando OrElse grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim item = grid.CurrentRow.DataBoundItem
        idSeleccionado = CInt(item.GetType().GetProperty("Id").GetValue(item))
        txtNombre.Text = CStr(item.GetType().GetProperty("Nombre").GetValue(item))
        txtCargo.Text = CStr(item.GetType().GetProperty("Cargo").GetValue(item))
        ' Activo is recovered from the display text, so this comparison depends on the "Activo"
        ' literal used in Cargar.
        chkActivo.Checked = (CStr(item.GetType().GetProperty("Estado").GetValue(item)) = "Activo")
    End Sub

    Private Sub Limpiar()
        idSeleccionado = 0 : txtNombre.Clear() : txtCargo.Clear() : chkActivo.Checked = True : txtNombre.Focus()
    End Sub

    Private Sub Guardar(ByVal sender As Object, ByVal e As EventArgs)
        ' Blank or whitespace-only names stop before any API call. Cargo may be empty, and the
        ' name is sent untrimmed.
        If txtNombre.Text.Trim() = "" Then
            MessageBox.Show("El nombre es obligatorio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtNombre.Focus() : Return
        End If
        Try
            ClienteApi.RhGuardarEntrevistador(New RhEntrevistadorDTO With {.Id = idSeleccionado, .Nombre = txtNombre.Text, .Cargo = txtCargo.Text, .Activo = chkActivo.Checked})
            ' Reload and clear happen only after a successful save. On an exception the editor
            ' keeps its values, so the user can retry.
            Cargar() : Limpiar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

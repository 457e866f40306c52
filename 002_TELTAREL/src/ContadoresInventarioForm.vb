''' <summary>
''' Contadores del inventario fisico: las personas que cuentan marbetes, con sus datos, si son temporales y su
''' vigencia, y los almacenes donde cuentan (ninguno = todos); alta, cambio y baja (/api/inventario-fisico/contadores).
''' </summary>
Public Class ContadoresInventarioForm
    Inherits Form

    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly txtTelefono As New TextBox
    Private ReadOnly txtIdentificacion As New TextBox
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}
    Private ReadOnly chkTemporal As New CheckBox With {.Text = "Temporal, vigente hasta", .AutoSize = True}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly lstAlmacenes As New CheckedListBox With {.CheckOnClick = True}
    Private ReadOnly btnNuevo As New Button With {.Text = "Nuevo"}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar"}
    ''' <summary>
    ''' Warehouse catalog loaded once in the constructor; list item i is the name of row i, so a
    ''' checked index maps straight back to that row's id.
    ''' </summary>
    Private ReadOnly almacenes As DataTable
    ''' <summary>
    ''' Id of the counter being edited; Limpiar, and so the Nuevo button, sets it to 0.
    ''' </summary>
    Private idActual As Integer
    ''' <summary>
    ''' Carried from the selected row so that saving keeps the counter's linked user; Nothing after
    ''' Limpiar.
    ''' </summary>
    Private usuarioId As Integer?

    Public Sub New()
        Text = "Contadores de inventario"
        Width = 1000
        Height = 600
        StartPosition = FormStartPosition.CenterParent
        grid.SetBounds(16, 16, 520, 530)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        Controls.Add(grid)
        Dim x = 560, y = 24
        For Each par In {("Codigo", txtCodigo, 140), ("Nombre", txtNombre, 280), ("Telefono", txtTelefono, 160),
                         ("Identificacion", txtIdentificacion, 200), ("Observaciones", txtObservaciones, 280)}
            UiHelpers.AgregarCampo(Me, par.Item1, x, y, par.Item2, par.Item3)
            y += 34
        Next
        chkActivo.Location = New Point(x, y)
        chkTemporal.Location = New Point(x + 80, y)
        dtpHasta.SetBounds(x + 260, y - 2, 120, 24)
        Controls.Add(New Label With {.Text = "Almacenes donde cuenta (ninguno = todos):", .Left = x, .Top = y + 34, .AutoSize = True})
        lstAlmacenes.SetBounds(x, y + 56, 380, 130)
        btnNuevo.SetBounds(x, y + 200, 90, 32)
        btnGuardar.SetBounds(x + 100, y + 200, 110, 32)
        Controls.AddRange({chkActivo, chkTemporal, dtpHasta, lstAlmacenes, btnNuevo, btnGuardar})
        almacenes = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        For Each r As DataRow In almacenes.Rows
            lstAlmacenes.Items.Add(Convert.ToString(r("nombre")))
        Next
        ' Hides the detail columns after every binding; their values stay in the cells for Elegir
        ' to read.
        AddHandler grid.DataBindingComplete, Sub() OcultarColumnas(grid, "id", "usuario_id", "telefono", "identificacion", "observaciones", "vigencia_desde")
        AddHandler grid.SelectionChanged, Sub() Elegir()
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        Cargar(0)
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Reloads the list, clears the editor and reselects the row whose id equals elegirId, which
    ''' Guardar uses with the saved id; if no row matches, the editor stays blank.
    ''' </summary>
    Private Sub Cargar(elegirId As Integer)
        grid.DataSource = ClienteApi.ObtenerContadores(False)
        ' Clearing the selection keeps Elegir, which needs a selected current row, from filling
        ' the editor with the first row.
        grid.ClearSelection()
        Limpiar()
        For Each f As DataGridViewRow In grid.Rows
            ' With full-row selection, setting CurrentCell selects the row; Elegir is then called
            ' directly to load its data.
            If Convert.ToInt32(f.Cells("id").Value) = elegirId Then grid.CurrentCell = f.Cells("nombre") : Elegir()
        Next
    End Sub

    Private Sub Limpiar()
        idActual = 0 : usuarioId = Nothing
        For Each t In {txtCodigo, txtNombre, txtTelefono, txtIdentificacion, txtObservaciones}
            t.Clear()
        Next
        ' A new counter defaults to active and not temporary, with the end date a week ahead.
        chkActivo.Checked = True : chkTemporal.Checked = False : dtpHasta.Value = Date.Today.AddDays(7)
        For i = 0 To lstAlmacenes.Items.Count - 1
            lstAlmacenes.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub Elegir()
        ' Ignores selection changes that leave no selected current row, such as the one after
        ' ClearSelection.
        If grid.CurrentRow Is Nothing OrElse Not grid.CurrentRow.Selected Then Return
        Dim c = grid.CurrentRow.Cells
        idActual = Convert.ToInt32(c("id").Value)
        ' A null usuario_id stays Nothing instead of failing in Convert.ToInt32.
        usuarioId = If(IsDBNull(c("usuario_id").Value), CType(Nothing, Integer?), Convert.ToInt32(c("usuario_id").Value))
        txtCodigo.Text = Convert.ToString(c("codigo").Value) : txtNombre.Text = Convert.ToString(c("nombre").Value)
        txtTelefono.Text = Convert.ToString(c("telefono").Value) : txtIdentificacion.Text = Convert.ToString(c("identificacion").Value)
        txtObservaciones.Text = Convert.ToString(c("observaciones").Value)
        chkActivo.Checked = Convert.ToBoolean(c("activo").Value) : chkTemporal.Checked = Convert.ToBoolean(c("es_temporal").Value)
        ' A null end date leaves the picker at its previous value.
        If Not IsDBNull(c("vigencia_hasta").Value) Then dtpHasta.Value = Convert.ToDateTime(c("vigencia_hasta").Value)
        ' Each selection change asks the server for this counter's warehouse ids and checks the
        ' matching list items.
        Dim suyos = ClienteApi.ObtenerAlmacenesContador(idActual)
        For i = 0 To almacenes.Rows.Count - 1
            lstAlmacenes.SetItemChecked(i, suyos.Contains(Convert.ToInt32(almacenes.Rows(i)("id"))))
        Next
    End Sub

    Private Sub Guardar()
        ' Only the name is required; the code and other text fields may be blank.
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Escribe el nombre del contador.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus() : Return
        End If
        ' A temporary counter's validity must last until at least today; counters that are not
        ' temporary skip this check.
        If chkTemporal.Checked AndAlso dtpHasta.Value.Date < Date.Today Then
            MessageBox.Show("La vigencia de un contador temporal no puede terminar antes de hoy.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' Checked list indices are mapped to catalog rows to get warehouse ids; an empty list
        ' means the counter works in all warehouses.
        Dim ids = lstAlmacenes.CheckedIndices.Cast(Of Integer)().Select(Function(i) Convert.ToInt32(almacenes.Rows(i)("id"))).ToList()
        Try
            ' For a temporary counter, validity runs from today to the picked date; otherwise both
            ' dates are sent as Nothing. Cargar then reselects the returned id.
            Dim id = ClienteApi.GuardarContador(idActual, txtCodigo.Text.Trim(), txtNombre.Text.Trim(), txtTelefono.Text.Trim(),
                                                txtIdentificacion.Text.Trim(), txtObservaciones.Text.Trim(), chkActivo.Checked, usuarioId,
                                                chkTemporal.Checked, If(chkTemporal.Checked, Date.Today, CType(Nothing, Date?)),
                                                If(chkTemporal.Checked, dtpHasta.Value.Date, CType(Nothing, Date?)), ids)
            Cargar(id)
        Catch ex As Exception
            ' A failed save keeps the editor as typed, so the user can retry.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class

''' <summary>
''' Mis movimientos: lo que el usuario de la sesion registro (inventario, compras, produccion) entre fechas,
''' con su detalle; un movimiento propio se cancela dando motivo (/api/inventario/mis-movimientos).
''' </summary>
Public Class MisMovimientosForm
    Inherits Form

    ''' <summary>
    ''' The search opens on the last seven days through today.
    ''' </summary>
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = Date.Today.AddDays(-7)}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Value = Date.Today}
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar"}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly gridDetalle As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly btnCancelar As New Button With {.Text = "Cancelar movimiento"}

    Public Sub New()
        Text = "Mis movimientos"
        Width = 900
        Height = 620
        StartPosition = FormStartPosition.CenterParent
        UiHelpers.AgregarCampo(Me, "Desde", 16, 20, dtpDesde, 120)
        UiHelpers.AgregarCampo(Me, "Hasta", dtpDesde.Right + 16, 20, dtpHasta, 120)
        btnBuscar.SetBounds(dtpHasta.Right + 16, 14, 100, 30)
        grid.SetBounds(16, 56, 850, 260)
        gridDetalle.SetBounds(16, 326, 850, 170)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gridDetalle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.AddRange({btnBuscar, grid, gridDetalle})
        UiHelpers.AgregarCampo(Me, "Motivo", 16, 516, txtMotivo, 420)
        btnCancelar.SetBounds(txtMotivo.Right + 12, 508, 180, 32)
        Controls.Add(btnCancelar)
        For Each c As Control In {txtMotivo, btnCancelar}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Next
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler grid.SelectionChanged, Sub() MostrarDetalle()
        AddHandler btnCancelar.Click, Sub() Cancelar()
        ' The first search runs once the window is shown, not in the constructor.
        AddHandler Shown, Sub() Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Nothing when no row is current, or when the bound result has no "id" column, as before the
    ''' first search.
    ''' </summary>
    Private Function DocumentoElegido() As Long?
        If grid.CurrentRow Is Nothing OrElse Not grid.Columns.Contains("id") Then Return Nothing
        Return Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
    End Function

    Private Sub Buscar()
        Try
            ' Whatever the server returns is bound directly; its "id" column is kept but hidden,
            ' because DocumentoElegido reads it.
            grid.DataSource = ClienteApi.ObtenerMisMovimientos(dtpDesde.Value, dtpHasta.Value)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            ' Rebinding can move the current row, so the detail is refreshed to match it.
            MostrarDetalle()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarDetalle()
        Dim id = DocumentoElegido()
        If Not id.HasValue Then gridDetalle.DataSource = Nothing : Return
        Try
            gridDetalle.DataSource = ClienteApi.ObtenerDetalleMiMovimiento(id.Value)
        Catch ex As Exception
            ' A failed detail fetch just empties the lower grid, with no message.
            gridDetalle.DataSource = Nothing
        End Try
    End Sub

    Private Sub Cancelar()
        ' Both a selected movement and a non-blank reason are required before the server is
        ' called.
        Dim id = DocumentoElegido()
        If Not id.HasValue Then
            MessageBox.Show("Elige el movimiento que vas a cancelar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Escribe el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus() : Return
        End If
        Try
            ClienteApi.CancelarMiMovimiento(id.Value, txtMotivo.Text.Trim())
            ' The reason is cleared only after success; on an error it stays for another try.
            txtMotivo.Clear()
            ' Searching again picks up the movement's new state.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

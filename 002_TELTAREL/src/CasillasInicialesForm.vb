''' <summary>
''' Sistema > Casillas iniciales: con que valor aparece marcada cada casilla de las pantallas (por
''' modulo y pantalla, el de fabrica y el decidido, quien lo cambio). Marcar o desmarcar guarda al
''' instante; "Volver a fabrica" quita lo decidido para la elegida.
''' </summary>
Public Class CasillasInicialesForm
    Inherits Form

    ''' <summary>
    ''' The grid shows one row per checkbox setting; only the "Valor" column is made editable, in
    ''' Cargar.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    ''' <summary>
    ''' True while Cargar rebinds the grid, so CasillaCambiada ignores value changes that come from
    ''' loading rather than from the user.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Text = "Casillas iniciales"
        Width = 1000
        Height = 640
        StartPosition = FormStartPosition.CenterParent
        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 40, .Padding = New Padding(8, 6, 8, 0)}
        Dim btnFabrica As New Button With {.Text = "Volver a fabrica", .Width = 150}
        ' Passing Nothing as the value clears the chosen setting so the factory default applies
        ' again; with no current row, Guardar does nothing.
        AddHandler btnFabrica.Click, Sub() Guardar(TryCast(grid.CurrentRow?.DataBoundItem, CasillaInicialDTO), Nothing)
        barra.Controls.Add(btnFabrica)
        ' Commits a checkbox click at once, so CellValueChanged fires, and the setting saves,
        ' without the user having to leave the cell.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        AddHandler grid.CellValueChanged, AddressOf CasillaCambiada
        Controls.Add(grid)
        Controls.Add(barra)
        TemaVisual.AplicarTema(Me)
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        cargando = True
        Try
            grid.DataSource = ClienteApi.ObtenerCasillasIniciales()
            For Each c As DataGridViewColumn In grid.Columns
                c.ReadOnly = c.DataPropertyName <> "Valor"
            Next
            ' The key stays in the bound object and is still used by Guardar; it is only hidden
            ' from view.
            If grid.Columns.Contains("Clave") Then grid.Columns("Clave").Visible = False
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub CasillaCambiada(sender As Object, e As DataGridViewCellEventArgs)
        If cargando OrElse e.RowIndex < 0 OrElse grid.Columns(e.ColumnIndex).DataPropertyName <> "Valor" Then Return
        Dim casilla = TryCast(grid.Rows(e.RowIndex).DataBoundItem, CasillaInicialDTO)
        Guardar(casilla, casilla?.Valor)
    End Sub

    Private Sub Guardar(casilla As CasillaInicialDTO, valor As Boolean?)
        If casilla Is Nothing Then Return
        Try
            ClienteApi.GuardarCasillaInicial(casilla.Clave, valor)
            ' Las pantallas que se abran despues leen lo nuevo.
            CasillasIniciales.Invalidar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Reloads after both success and failure, so the grid always shows what the server holds;
        ' BeginInvoke defers it until the current grid event has finished.
        BeginInvoke(Sub() Cargar())
    End Sub

End Class

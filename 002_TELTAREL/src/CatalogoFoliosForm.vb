''' <summary>
''' Lists folio series in a read-only, single-select grid filled by ClienteApi.ObtenerGridFolios
''' from the trimmed search text, hiding the id columns and setting headers and widths after each
''' load. Buscar is the refresh path, run at construction and through the callbacks given to
''' CambiosEnVivo.Vincular and modBusquedaDinamica.Vincular. Double-click, Enter and the new button
''' all end in AbrirEditor, which closes this catalog and opens FoliosForm under the same MDI parent
''' with the row's id, or Nothing for a new series. Printing sends the current grid to
''' modImpresionGrid.ImprimirGrid with a caption built from the filter and the row count.
''' </summary>
Public Class CatalogoFoliosForm
    Inherits Form

    Public Sub New()
        Text = "Catalogo de folios"
        Width = 1400
        Height = 850
        ' The 1000 by 560 minimum keeps the filter box and grid usable when the window is
        ' restored; it opens centered and is maximized once shown.
        MinimumSize = New Drawing.Size(1000, 560)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Buscar, Nothing)
        AddHandler Shown, Sub() WindowState = FormWindowState.Maximized
    End Sub

    Private Sub Construir()
        ' The group box spans the width minus 15-pixel margins and is anchored left and right, so
        ' it widens with the form and carries its right-anchored buttons along.
        Dim filtros As New GroupBox() With {.Text = "Filtros", .Left = 15, .Top = 12, .Width = ClientSize.Width - 30, .Height = 96, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        Controls.Add(filtros)
        Dim lblBuscar As Label = Nothing
        UiHelpers.AgregarCampo(filtros, "Buscar", 15, 30, txtFiltro, 460, 24, UiHelpers.AnchoLabelEstandar, lblBuscar)
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)
        filtros.Controls.Add(New Label() With {.Text = "Busca por serie, clave o nombre del tipo, sucursal o caja.", .Left = 18, .Top = 66, .Width = 480, .ForeColor = Drawing.Color.Gray, .Font = New Drawing.Font(Font.FontFamily, 8)})
        lblConteo.Left = 520 : lblConteo.Top = 66 : lblConteo.Width = 300
        filtros.Controls.Add(lblConteo)

        ' The print button sits 140 pixels from the group box's right edge and the new button 280,
        ' so they stay side by side as the box resizes.
        btnImprimir.Left = filtros.Width - 140 : btnImprimir.Top = 28 : btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        filtros.Controls.Add(btnImprimir) : AddHandler btnImprimir.Click, AddressOf Imprimir

        btnNuevo.Left = filtros.Width - 280 : btnNuevo.Top = 28 : btnNuevo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        filtros.Controls.Add(btnNuevo) : AddHandler btnNuevo.Click, Sub() AbrirEditor(Nothing)

        ' The grid starts 10 pixels below the group box (12 plus 96 is 108), and height minus 133
        ' covers that 118 top plus a 15-pixel bottom margin.
        grid.SetBounds(15, 118, ClientSize.Width - 30, ClientSize.Height - 133)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf AbrirDesdeGrid
        AddHandler grid.KeyDown, AddressOf GridKeyDown
    End Sub

    Private Sub Buscar()
        grid.DataSource = ClienteApi.ObtenerGridFolios(txtFiltro.Text.Trim())
        ' These columns stay in the bound table, so AbrirDesdeGrid can still read the row's id
        ' after it is hidden.
        For Each columnaOculta In New String() {"id", "sucursal_id", "tipo_id", "caja_id"}
            If grid.Columns.Contains(columnaOculta) Then grid.Columns(columnaOculta).Visible = False
        Next
        ConfigurarColumna("sucursal", "Sucursal", 200)
        ConfigurarColumna("modulo", "Modulo", 110)
        ConfigurarColumna("tipo_codigo", "Clave", 90)
        ConfigurarColumna("tipo_documento", "Documento", 260)
        ConfigurarColumna("caja", "Caja", 120)
        ConfigurarColumna("serie", "Serie", 200)
        ConfigurarColumna("ultimo_folio", "Ultimo folio", 110)
        ConfigurarColumna("activo", "Activa", 60)
        If grid.Columns.Contains("ultimo_folio") Then grid.Columns("ultimo_folio").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
        lblConteo.Text = grid.Rows.Count & " serie(s) de folio"
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' In a single-line If every colon-separated statement after Then belongs to the condition,
        ' so a missing column skips both header and width.
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).HeaderText = encabezado : grid.Columns(nombre).Width = ancho
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        ' Nothing is passed for the cell arguments, which AbrirDesdeGrid does not use.
        If e.KeyCode = Keys.Enter Then AbrirDesdeGrid(sender, Nothing)
    End Sub

    Private Sub AbrirDesdeGrid(sender As Object, e As DataGridViewCellEventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        AbrirEditor(CInt(grid.CurrentRow.Cells("id").Value))
    End Sub

    Private Sub AbrirEditor(serieFolioId As Integer?)
        ' MdiParent is read before Close so FoliosForm opens under the same parent window.
        Dim padre = MdiParent : Close() : SesionUI.AbrirFormularioConPermiso("posFolios", New FoliosForm(serieFolioId), padre)
    End Sub

    Private Sub Imprimir(sender As Object, e As EventArgs)
        ' The Return is also under the If, so printing stops only when the grid is empty.
        If grid.Rows.Count = 0 Then MessageBox.Show("No hay series de folio que imprimir con este filtro.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        ' For filter "norte" with 3 rows the caption is "Busqueda: norte   |   3 serie(s)"; a
        ' blank filter gives "Todas las series".
        Dim etiquetaBusqueda = If(String.IsNullOrWhiteSpace(txtFiltro.Text), "Todas las series", "Busqueda: " & txtFiltro.Text.Trim())
        modImpresionGrid.ImprimirGrid(grid, "Catalogo de folios", etiquetaBusqueda & "   |   " & grid.Rows.Count & " serie(s)", Nothing, Nothing)
    End Sub

End Class

''' <summary>
''' Shows one DataTable, or two stacked tables, in read-only grids with bold summary labels above
''' them and an optional action button at the top right. The constructor does all the layout. The
''' first grid fills the window, and when a second table is passed the window grows and the first
''' grid shrinks to the top half. Each grid and its noun go to ConteoGrid. The form goes to
''' CambiosEnVivo and TemaVisual only after every control is added.
''' </summary>
Public Class DetalleTableroForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()

    Public Sub New(titulo As String, resumen As String, datos As DataTable,
                   sustantivo As String,
                   Optional textoAccion As String = Nothing,
                   Optional accion As Action = Nothing,
                   Optional datos2 As DataTable = Nothing,
                   Optional resumen2 As String = "",
                   Optional sustantivo2 As String = "")
        Text = titulo
        Width = 1100
        Height = 640
        MinimumSize = New Size(700, 400)
        StartPosition = FormStartPosition.CenterParent

        Dim lbl As New Label With {.Text = resumen, .Location = New Point(16, 14), .AutoSize = True,
                                   .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
        Controls.Add(lbl)

        ' The button is created only when accion is given, and textoAccion is its caption.
        If accion IsNot Nothing Then
            Dim btn As New Button With {.Text = textoAccion, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            ' With x = ClientSize.Width - 256 and a width of 240, a 16-pixel right margin remains,
            ' and the top-right anchor keeps it there when the form is resized.
            btn.SetBounds(ClientSize.Width - 256, 8, 240, 32)
            AddHandler btn.Click, Sub() accion.Invoke()
            Controls.Add(btn)
        End If

        grid.SetBounds(16, 48, ClientSize.Width - 32, ClientSize.Height - 96)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.DataSource = datos
        Controls.Add(grid)
        ConteoGrid.Mostrar(grid, False)
        ConteoGrid.FijarSustantivo(grid, sustantivo)

        If datos2 IsNot Nothing Then
            ' The window is made taller before mitad is computed, so the halves come from the new
            ' ClientSize. For example, a client height of 780 gives mitad = (780 - 96) \ 2 = 342,
            ' and the first grid is then 322 pixels tall.
            Height = 820
            Dim mitad = (ClientSize.Height - 96) \ 2
            grid.SetBounds(16, 48, ClientSize.Width - 32, mitad - 20)
            ' Bottom is dropped from the anchor so the first grid keeps its height and only grid2
            ' stretches vertically.
            grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Dim lbl2 As New Label With {.Text = resumen2, .Location = New Point(16, 48 + mitad + 4), .AutoSize = True,
                                        .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
            Controls.Add(lbl2)
            Dim grid2 As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
                                                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            ' grid2 starts 30 pixels below the midpoint, leaving room for lbl2, and stops 48
            ' pixels above the bottom.
            grid2.SetBounds(16, 48 + mitad + 30, ClientSize.Width - 32, ClientSize.Height - (48 + mitad + 30) - 48)
            grid2.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            grid2.DataSource = datos2
            Controls.Add(grid2)
            ConteoGrid.Mostrar(grid2, False)
            ConteoGrid.FijarSustantivo(grid2, sustantivo2)
        End If

        CambiosEnVivo.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
    End Sub
End Class

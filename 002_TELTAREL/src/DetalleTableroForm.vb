''' <summary>
''' Shows a read-only detail window with a bold summary caption above one data table, and optionally
''' a second captioned table below it. The constructor builds the whole layout: an optional action
''' button at the top right, then the first grid filling the window, then, when a second table is
''' given, a taller window split into two stacked grids. Each grid gets its count display and noun
''' through ConteoGrid. EngancharAbrir wires an optional per-row callback, so a double-click or
''' Enter passes the selected DataRow back to the caller.
''' </summary>
Public Class DetalleTableroForm

  Public Sub New(titulo As String, resumen As String, datos As DataTable, sustantivo As String,
                 Optional textoAccion As String = Nothing, Optional accion As Action = Nothing,
                 Optional datos2 As DataTable = Nothing, Optional resumen2 As String = "",
                 Optional sustantivo2 As String = "",
                 Optional alAbrir As Action(Of DataRow) = Nothing,
                 Optional alAbrir2 As Action(Of DataRow) = Nothing)
    Me.Text = titulo
    Me.Width = 1100 : Me.Height = 640 : Me.MinimumSize = New Size(700, 400)
    Me.StartPosition = FormStartPosition.CenterParent

    Dim lbl As New Label With {.Text = resumen, .Location = New Point(16, 14), .AutoSize = True,
                               .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
    Me.Controls.Add(lbl)
    If accion IsNot Nothing Then
      Dim btn As New Button With {.Text = textoAccion, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
      ' The 256 offset is the 240 button width plus a 16 margin, so the button lines up with the
      ' grid's right edge and stays there through the right anchor.
      btn.SetBounds(Me.ClientSize.Width - 256, 8, 240, 32)
      AddHandler btn.Click, Sub() accion()
      Me.Controls.Add(btn)
    End If

    ' A top of 48 clears the summary label, and subtracting 96 leaves a matching 48 margin below
    ' the grid.
    grid.SetBounds(16, 48, Me.ClientSize.Width - 32, Me.ClientSize.Height - 96)
    grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    grid.ReadOnly = True : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
    grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    grid.DataSource = datos
    Me.Controls.Add(grid)
    ConteoGrid.Mostrar(grid, False)
    ConteoGrid.FijarSustantivo(grid, sustantivo)
    EngancharAbrir(grid, alAbrir)

    If datos2 IsNot Nothing Then
      Me.Height = 820
      ' ClientSize is read after the height change, so the split uses the enlarged window. For
      ' example, a client height of 780 gives mitad 342, a first grid 322 high, a label at y 394,
      ' and a second grid at y 420 that is 312 high.
      Dim mitad = (Me.ClientSize.Height - 96) \ 2
      grid.SetBounds(16, 48, Me.ClientSize.Width - 32, mitad - 20)
      ' The bottom anchor is dropped so that only the lower grid stretches when the window is
      ' resized.
      grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
      Dim lbl2 As New Label With {.Text = resumen2, .Location = New Point(16, 48 + mitad + 4),
                                  .AutoSize = True,
                                  .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
      Me.Controls.Add(lbl2)
      Dim grid2 As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False,
                                          .RowHeadersVisible = False,
                                          .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                          .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
      grid2.SetBounds(16, 48 + mitad + 30, Me.ClientSize.Width - 32,
                      Me.ClientSize.Height - (48 + mitad + 30) - 48)
      grid2.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
      grid2.DataSource = datos2
      Me.Controls.Add(grid2)
      ConteoGrid.Mostrar(grid2, False)
      ConteoGrid.FijarSustantivo(grid2, sustantivo2)
      EngancharAbrir(grid2, alAbrir2)
    End If
    CambiosEnVivo.NoAplica(Me)
    TemaVisual.AplicarTema(Me)
  End Sub

  ' Doble clic en una fila (y Enter sobre ella) invoca la acción de apertura con esa fila.
  Private Shared Sub EngancharAbrir(g As DataGridView, abrir As Action(Of DataRow))
    If abrir Is Nothing Then Return
    g.Cursor = Cursors.Hand
    Dim fila = Function() As DataRow
                 If g.CurrentRow Is Nothing Then Return Nothing
                 Return TryCast(g.CurrentRow.DataBoundItem, DataRowView)?.Row
               End Function
    AddHandler g.CellDoubleClick, Sub(s, e)
                                    ' RowIndex is -1 for the column header, so double-clicking a
                                    ' header opens nothing.
                                    If e.RowIndex >= 0 AndAlso fila() IsNot Nothing Then abrir(fila())
                                  End Sub
    AddHandler g.KeyDown, Sub(s, e)
                            If e.KeyCode = Keys.Enter AndAlso fila() IsNot Nothing Then
                              ' Suppressing the key press stops Enter from moving the selection to
                              ' the next row.
                              e.Handled = True : e.SuppressKeyPress = True : abrir(fila())
                            End If
                          End Sub
  End Sub

End Class

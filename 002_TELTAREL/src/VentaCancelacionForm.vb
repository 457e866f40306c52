''' <summary>
''' Finds sales documents by folio and cancels the selected one after the user gives a reason and
''' confirms. One constructor opens the form empty. The other fills in a folio and searches once the
''' form is shown. Each search rebinds the grid and re-evaluates whether the cancel button is
''' enabled. Cancelling looks up the open cash session for the main branch and calls
''' `CancelarVenta`. If the error carries the `[AJUSTAR_CORTE]` marker, it asks the user and retries
''' with the adjust flag set. It then tries to print a ticket and repeats the search so the new
''' status shows.
''' </summary>
Public Class VentaCancelacionForm

    Public Sub New()
        Me.Text = "Cancelar documento de venta"
        Me.Width = 780
        Me.Height = 560
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Public Sub New(ByVal folio As Long)
        ' Chaining to `Me.New()` builds the controls first, so `txtFolio` exists before the folio
        ' is written into it.
        Me.New()
        txtFolio.Text = folio.ToString
        ' The search waits for `Shown` so that any message box it raises appears over a visible
        ' form.
        AddHandler Me.Shown, Sub() Buscar(Me, EventArgs.Empty)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Folio del documento", .Left = 20, .Top = 20, .Width = 120})
        txtFolio.SetBounds(150, 17, 150, 26)
        Me.Controls.Add(txtFolio)
        AddHandler txtFolio.KeyDown, AddressOf TxtFolioKeyDown

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 310, .Top = 15, .Width = 100}
        Me.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, AddressOf Buscar

        grid.SetBounds(20, 55, 725, 340)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion

        Me.Controls.Add(New Label With {.Text = "Motivo de la cancelacion (obligatorio)", .Left = 20, .Top = 400, .Width = 300})
        txtMotivo.SetBounds(20, 460, 500, 26)
        Me.Controls.Add(txtMotivo)
        Me.Controls.Add(btnCancelar)
        AddHandler btnCancelar.Click, AddressOf Cancelar
    End Sub

    Private Sub TxtFolioKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' `SuppressKeyPress` keeps Enter from reaching the text box as a keystroke once it has
            ' started a search.
            e.SuppressKeyPress = True
            Buscar(sender, e)
        End If
    End Sub

    Private Sub Buscar(ByVal sender As Object, ByVal e As EventArgs)
        Dim folio As Long
        ' Surrounding spaces are trimmed, so " 42 " searches for folio 42. Empty or non-numeric
        ' text only shows a warning.
        If Not Long.TryParse(txtFolio.Text.Trim, folio) Then
            MessageBox.Show("Captura un folio valido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim resultados = ClienteApi.BuscarDocumentosPorFolio(folio)
        grid.DataSource = resultados
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("tipo") Then grid.Columns("tipo").HeaderText = "Tipo"
        ' Re-evaluated after every search from the row that the binding left selected.
        GridSeleccion(grid, EventArgs.Empty)
        ' The message comes after binding, so the grid is already empty behind it.
        If resultados.Rows.Count = 0 Then
            MessageBox.Show("No se encontro ningun documento con ese folio.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub GridSeleccion(ByVal sender As Object, ByVal e As EventArgs)
        ' The button is enabled only for a real current row whose `estatus` is not "CANCELADO". An
        ' empty result leaves `CurrentRow` as Nothing, which disables it. A null `estatus`
        ' compares as an empty string in VB, which enables it.
        btnCancelar.Enabled = grid.CurrentRow IsNot Nothing AndAlso Not grid.CurrentRow.IsNewRow AndAlso
                              grid.CurrentRow.Cells("estatus").Value?.ToString <> "CANCELADO"
    End Sub

    Private Sub Cancelar(ByVal sender As Object, ByVal e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        ' A reason made only of whitespace is rejected. The trimmed text is what gets sent.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Exit Sub
        End If
        ' The id comes from the hidden `id` column of the selected row.
        Dim ventaId As Long = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim tipo As String = grid.CurrentRow.Cells("sucursal").Value.ToString()
        Dim total As Decimal = Convert.ToDecimal(grid.CurrentRow.Cells("total").Value)

        ' `N2` formats with the current culture, so 1234.5 reads "1,234.50" under en-US.
        If MessageBox.Show("¿Confirmas cancelar el documento seleccionado por " & total.ToString("N2") & "?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Dim sesionCaja As CajaSesionDTO = ClienteApi.ObtenerSesionAbierta(Sesion.SucursalPrincipalID, Nothing)
        ' `CType(Nothing, Long?)` keeps the `If` result nullable. A bare Nothing would become 0
        ' when paired with a Long.
        Dim corteId As Long? = If(sesionCaja Is Nothing, CType(Nothing, Long?), sesionCaja.Id)

        Try
            ' The inner filter catches only errors carrying the marker. It asks the user, with No
            ' as the default, and retries with adjustment set to True. Declining exits without a
            ' message. Any other error, including a failed retry, reaches the outer handler, which
            ' strips the marker before showing it.
            Try
                ClienteApi.CancelarVenta(ventaId, Sesion.UsuarioActualID, txtMotivo.Text.Trim, corteId, False)
            Catch ex As Exception When ex.Message.Contains("[AJUSTAR_CORTE]")
                If MessageBox.Show(ex.Message.Replace("[AJUSTAR_CORTE]", "").Trim & vbCrLf & vbCrLf & "¿Cancelar y ajustar el corte?",
                                   Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
                ClienteApi.CancelarVenta(ventaId, Sesion.UsuarioActualID, txtMotivo.Text.Trim, corteId, True)
            End Try
        Catch ex As Exception
            MessageBox.Show(ex.Message.Replace("[AJUSTAR_CORTE]", "").Trim, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' An empty result from `IntentarImprimir` keeps the Information icon. Any other text is
        ' appended to the message and switches it to Warning.
        Dim impresion = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(ventaId, Nothing, False))
        MessageBox.Show("Documento cancelado correctamente." & impresion, Me.Text, MessageBoxButtons.OK,
                        If(impresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
        txtMotivo.Clear()
        ' The search runs again so the grid shows the new status and `GridSeleccion` updates the
        ' button.
        Buscar(sender, e)
    End Sub
End Class

''' <summary>
''' Lets the user look up sales documents by folio, pick one, and cancel it with a required reason.
''' Buscar binds the rows ClienteApi returns and calls GridSeleccion, which enables the cancel
''' button only for a current row whose estatus is not CANCELADO. Cancelar reads id and total from
''' that row and asks for confirmation. It then finds the open cash session of the main branch,
''' calls CancelarVenta, tries to print a ticket, and searches again so the grid reflects the new
''' state. The folio constructor prefills the box and searches once the form is shown.
''' </summary>
Public Class VentaCancelacionForm
    Inherits Form

    Private ReadOnly txtFolio As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtMotivo As New TextBox()
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar documento seleccionado", .Left = 20, .Top = 430, .Width = 220, .Enabled = False}

    Public Sub New()
        Text = "Cancelar documento de venta"
        Width = 780
        Height = 560
        StartPosition = FormStartPosition.CenterParent
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Public Sub New(folio As Long)
        Me.New()
        txtFolio.Text = folio.ToString()
        ' The search is deferred to the Shown event, so any message box it raises appears over a
        ' visible form instead of during construction.
        AddHandler Shown, Sub() Buscar(Me, EventArgs.Empty)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Folio del documento", .Left = 20, .Top = 20, .Width = 120})
        txtFolio.SetBounds(150, 17, 150, 26)
        Controls.Add(txtFolio)
        AddHandler txtFolio.KeyDown, AddressOf TxtFolioKeyDown

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 310, .Top = 15, .Width = 100}
        Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, AddressOf Buscar

        grid.SetBounds(20, 55, 725, 340)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion

        Controls.Add(New Label() With {.Text = "Motivo de la cancelacion (obligatorio)", .Left = 20, .Top = 400, .Width = 300})
        txtMotivo.SetBounds(20, 460, 500, 26)
        Controls.Add(txtMotivo)

        Controls.Add(btnCancelar)
        AddHandler btnCancelar.Click, AddressOf Cancelar
    End Sub

    Private Sub TxtFolioKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter from reaching the text box, so the key only
            ' triggers the search.
            e.SuppressKeyPress = True
            Buscar(sender, e)
        End If
    End Sub

    Private Sub Buscar(sender As Object, e As EventArgs)
        Dim folio As Long
        ' An unparseable folio stops here with a warning and leaves the grid as it was.
        If Not Long.TryParse(txtFolio.Text.Trim(), folio) Then
            MessageBox.Show("Captura un folio valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim dt As DataTable = ClienteApi.BuscarDocumentosPorFolio(folio)
        grid.DataSource = dt
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("tipo") Then grid.Columns("tipo").HeaderText = "Tipo"
        ' Re-evaluated after every search from the row that the binding left selected.
        GridSeleccion(grid, EventArgs.Empty)

        ' The binding and button update above run first, so an empty result clears the grid and
        ' leaves the cancel button disabled before this notice appears.
        If dt.Rows.Count = 0 Then
            MessageBox.Show("No se encontro ningun documento con ese folio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' The button is disabled when there is no current row, so a search with no results also
        ' turns it off.
        btnCancelar.Enabled = grid.CurrentRow IsNot Nothing AndAlso Not grid.CurrentRow.IsNewRow AndAlso
            grid.CurrentRow.Cells("estatus").Value?.ToString() <> "CANCELADO"
    End Sub

    Private Sub Cancelar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If

        Dim ventaId As Long = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim sucursal As String = grid.CurrentRow.Cells("sucursal").Value.ToString()
        Dim importe As Decimal = Convert.ToDecimal(grid.CurrentRow.Cells("total").Value)
        ' The amount uses the N2 format, so a total of 1234.5 shows as 1,234.50 under a culture
        ' with comma grouping. Any answer other than Yes aborts before anything is sent.
        If MessageBox.Show("¿Confirmas cancelar el documento seleccionado por " & importe.ToString("N2") & "?",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        Dim sesionAbierta As CajaSesionDTO = ClienteApi.ObtenerSesionAbierta(Sesion.SucursalPrincipalID, Nothing)
        ' When no session is open, the cancellation is still sent, with a null session id.
        Dim cajaSesionId As Long? = If(sesionAbierta Is Nothing, CType(Nothing, Long?), sesionAbierta.Id)

        Try
            ClienteApi.CancelarVenta(ventaId, Sesion.UsuarioActualID, txtMotivo.Text.Trim(), cajaSesionId)
        Catch ex As Exception
            ' On failure, the reason and the selection stay as they were, so the user can retry.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The ticket text is passed as a function, so IntentarImprimir decides when to build it;
        ' the text it returns is appended to the success message.
        Dim mensajeTicket As String = TicketPos.IntentarImprimir(
            Function() ClienteApi.ConstruirTextoTicket(ventaId, Nothing, False))
        MessageBox.Show("Documento cancelado correctamente." & mensajeTicket, Text, MessageBoxButtons.OK,
                        If(mensajeTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
        txtMotivo.Clear()
        ' Searching again rebinds the grid with fresh rows and re-evaluates the button, which
        ' turns off if the document now reports CANCELADO.
        Buscar(sender, e)
    End Sub

End Class

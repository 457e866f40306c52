' Shows the manual cash movements (deposits, withdrawals and expenses) of one cash session and
' lets the user cancel a movement that is still active, after giving a reason on the on-screen
' keyboard. Cargar fetches the rows from ClienteApi and turns them into a display table. Seleccion
' reads the current row back from that table, and PintarBoton derives the button's text, colour
' and enabled state from it. CancelarSeleccionado validates the reason and asks for confirmation,
' then calls the API, retrying once with an authorization ticket if the server asks for one. It
' then prints a ticket and reloads, so the grid and the reason box are the state these methods
' share.
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms

Public Class CancelarMovimientoCajaForm
    Inherits Form

    ''' <summary>
    ''' Its Id selects which movements are listed and cancelled, and its SucursalId goes into the
    ''' authorization request.
    ''' </summary>
    Private ReadOnly sesionCaja As CajaSesionDTO
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .Font = New Font("Segoe UI", 12)}
    Private ReadOnly txtMotivo As New TextBox With {.Font = New Font("Segoe UI", 13)}
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly btnCancelarMov As New Button With {.Height = 70, .Width = 330, .FlatStyle = FlatStyle.Flat,
        .Font = New Font("Segoe UI", 13, FontStyle.Bold), .TabStop = False}

    ''' <summary>
    ''' Construir has to run before Cargar, because Cargar fills the grid and repaints the button.
    ''' PintarBoton runs again last, so its button colours are applied after whatever AplicarTema
    ''' sets.
    ''' </summary>
    Public Sub New(sesionCaja As CajaSesionDTO)
        Me.sesionCaja = sesionCaja
        Text = "Cancelar un movimiento del turno"
        Width = 1100
        Height = 720
        StartPosition = FormStartPosition.CenterParent
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
        ConteoGrid.NoAplica(Me)
        CambiosEnVivo.NoAplica(Me)
        PintarBoton()
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {.Text = "Depositos, retiros y gastos de este turno", .Left = 20, .Top = 12,
            .Width = 700, .Height = 28, .Font = New Font("Segoe UI", 13, FontStyle.Bold)})
        grid.SetBounds(20, 45, 1045, 240)
        grid.RowTemplate.Height = 38
        Controls.Add(grid)
        ' Moving the selection changes which movement the button describes, so the button is
        ' repainted on every change.
        AddHandler grid.SelectionChanged, Sub() PintarBoton()
        Controls.Add(New Label With {.Text = "Motivo", .Left = 20, .Top = grid.Bottom + 18, .Width = 80, .Font = New Font("Segoe UI", 12, FontStyle.Bold)})
        txtMotivo.SetBounds(100, grid.Bottom + 12, grid.Right - 100, 34)
        Controls.Add(txtMotivo)
        ' The touch keyboard types into the reason box.
        teclado.TextoAsociado = txtMotivo
        teclado.SetBounds(20, txtMotivo.Bottom + 14, teclado.Width, teclado.Height)
        Controls.Add(teclado)
        ' The button takes the width left to the right of the keyboard, 15 pixels from it, and
        ' matches the keyboard's top and height.
        btnCancelarMov.SetBounds(teclado.Right + 15, teclado.Top, grid.Right - teclado.Right - 15, teclado.Height)
        AddHandler btnCancelarMov.Click, AddressOf CancelarSeleccionado
        Controls.Add(btnCancelarMov)
        AcceptButton = btnCancelarMov
        ClientSize = New Size(grid.Right + 20, teclado.Bottom + 20)
        ' KeyPreview lets Escape close the form even while the grid or text box has focus.
        KeyPreview = True
        AddHandler KeyDown, Sub(s As Object, e As KeyEventArgs)
                                If e.KeyCode = Keys.Escape Then Close()
                            End Sub
    End Sub

    Private Sub Cargar()
        Dim dt As DataTable
        ' If loading fails, a warning is shown and the grid keeps whatever data source it already
        ' had, which is none on the first load.
        Try
            dt = ClienteApi.ObtenerMovimientosManualesTurno(sesionCaja.Id)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Seleccion and the grey-row loop read these column names back, so renaming a column
        ' breaks those lookups.
        Dim vista As New DataTable
        vista.Columns.Add("id", GetType(Long))
        vista.Columns.Add("Hora", GetType(String))
        vista.Columns.Add("Que", GetType(String))
        vista.Columns.Add("Importe", GetType(Decimal))
        vista.Columns.Add("Concepto", GetType(String))
        vista.Columns.Add("Estado", GetType(String))
        For Each fila As DataRow In dt.Rows
            Dim tipo As String = fila("tipo_movimiento").ToString
            Dim cg As String = fila("concepto_gasto").ToString
            ' A DEPOSITO shows as "Deposito". Any other type becomes "Gasto: X" when
            ' concepto_gasto is not empty, otherwise "Retiro". For example, type RETIRO with
            ' concepto_gasto "Luz" gives "Gasto: Luz".
            Dim que As String = If(tipo = "DEPOSITO", "Deposito", If(cg <> "", "Gasto: " & cg, "Retiro"))
            ' The state is exactly "Vigente" unless estatus is CANCELADO. In that case it becomes,
            ' for example, "CANCELADO 14:05 por Ana -- error", with each optional part dropped
            ' when its field is null or empty. Seleccion treats only the exact text "Vigente" as
            ' cancellable.
            Dim estado As String = If(fila("estatus").ToString <> "CANCELADO", "Vigente",
                "CANCELADO" & If(Not IsDBNull(fila("cancelado_en")), " " & Convert.ToDateTime(fila("cancelado_en")).ToString("HH:mm"), "") &
                If(fila("cancelado_por").ToString <> "", " por " & fila("cancelado_por").ToString, "") &
                If(fila("motivo_cancelacion").ToString <> "", " -- " & fila("motivo_cancelacion").ToString, ""))
            vista.Rows.Add(Convert.ToInt64(fila("id")), Convert.ToDateTime(fila("fecha")).ToString("HH:mm"),
                que, Convert.ToDecimal(fila("importe")), fila("concepto").ToString, estado)
        Next
        grid.DataSource = vista
        ' The id stays in the data for Seleccion but is hidden from the user.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("Hora") Then grid.Columns("Hora").FillWeight = 40
        If grid.Columns.Contains("Importe") Then grid.Columns("Importe").FillWeight = 60
        For Each fila As DataGridViewRow In grid.Rows
            If fila.Cells("Estado").Value.ToString.StartsWith("CANCELADO") Then fila.DefaultCellStyle.ForeColor = Color.Gray
        Next
        ' Replacing the data source changes the current row, so the button is repainted.
        PintarBoton()
    End Sub

    ''' <summary>movimiento seleccionado: id, que, importe y si todavia se puede cancelar.</summary>
    Private Function Seleccion() As (Id As Long, Que As String, Importe As Decimal, Vigente As Boolean)?
        ' With no current row, for example on an empty list, the result is Nothing, and
        ' PintarBoton shows "Escoge un movimiento".
        If grid.CurrentRow Is Nothing Then Return Nothing
        Dim fila As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return Nothing
        Return (Convert.ToInt64(fila("id")), fila("Que").ToString, Convert.ToDecimal(fila("Importe")),
                fila("Estado").ToString = "Vigente")
    End Function

    Private Sub PintarBoton()
        Dim sel = Seleccion()
        Dim activo As Boolean = sel.HasValue AndAlso sel.Value.Vigente
        If activo Then
            btnCancelarMov.Text = "Cancelar " & sel.Value.Que.ToLower & Environment.NewLine & "de " & FormatoPos.MonedaConSigno(sel.Value.Importe)
        Else
            btnCancelarMov.Text = If(sel.HasValue, "Ya esta cancelado", "Escoge un movimiento")
        End If
        btnCancelarMov.Enabled = activo
        ' Red while a cancellable movement is selected, grey otherwise.
        btnCancelarMov.BackColor = If(activo, Color.FromArgb(192, 57, 43), Color.FromArgb(189, 195, 199))
        btnCancelarMov.ForeColor = If(activo, Color.White, Color.FromArgb(90, 90, 90))
    End Sub

    Private Sub CancelarSeleccionado(sender As Object, e As EventArgs)
        Dim sel = Seleccion()
        ' The selection is checked again here because the click handler can run apart from the
        ' button's painted state, for example through AcceptButton.
        If Not sel.HasValue OrElse Not sel.Value.Vigente Then Return
        ' The reason needs at least 5 characters after trimming, so "ok" or "     " is rejected.
        If txtMotivo.Text.Trim.Length < 5 Then
            MessageBox.Show(Me, "Escribe el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        ' No is the default button, so pressing Enter on this prompt does not confirm.
        If MessageBox.Show(Me, "¿Cancelar el " & sel.Value.Que.ToLower & " de " & FormatoPos.MonedaConSigno(sel.Value.Importe) & "?" &
            Environment.NewLine & Environment.NewLine &
            "El importe se regresa a este turno y el corte lo mostrara como cancelado.", Text, MessageBoxButtons.YesNo,
            MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim res As ClienteApi.ResultadoCancelacion
        Try
            ' The first attempt sends no authorization ticket (Nothing).
            res = ClienteApi.CancelarMovimientoCaja(sel.Value.Id, sesionCaja.Id, Sesion.UsuarioActualID, txtMotivo.Text.Trim, Nothing)
        Catch ex As Exception When ex.Message.IndexOf("autorizacion", StringComparison.OrdinalIgnoreCase) >= 0
            ' Authorization is requested against the ven_caja_movimientos record with the
            ' movement's id. If it is denied, the method returns without a message.
            Dim aut = MotorAutorizacionesPos.SolicitarAutorizacion(True, "Cancelar movimiento de caja",
                sel.Value.Que & " de " & FormatoPos.MonedaConSigno(sel.Value.Importe) & Environment.NewLine & "Motivo: " & txtMotivo.Text.Trim,
                Nothing, Nothing, "ven_caja_movimientos", sel.Value.Id.ToString, Nothing, Nothing,
                "CANCELACION_MOVIMIENTO_CAJA", sesionCaja.SucursalId, False)
            If Not aut.Autorizado Then Return
            Try
                ' The retry carries aut.Ficha. If it also fails, the error is shown and there is
                ' no further retry.
                res = ClienteApi.CancelarMovimientoCaja(sel.Value.Id, sesionCaja.Id, Sesion.UsuarioActualID, txtMotivo.Text.Trim, aut.Ficha)
            Catch exAut As Exception
                MessageBox.Show(Me, exAut.Message, "No se pudo cancelar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo cancelar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' The ticket is printed only after a successful cancellation. A print failure does not
        ' undo anything: it only appends a notice and switches the icon to a warning.
        Dim avisoTicket As String = ""
        Try
            TicketPos.ImprimirTicketMovimientoCaja(res.DocumentoId)
        Catch exTk As Exception
            avisoTicket = Environment.NewLine & Environment.NewLine & "No se pudo imprimir el ticket: " & exTk.Message
        End Try
        MessageBox.Show(Me, "Movimiento cancelado." & Environment.NewLine & Environment.NewLine & res.TextoDinero & avisoTicket,
            Text, MessageBoxButtons.OK, If(avisoTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
        ' Clearing the reason and reloading shows the row as cancelled and leaves the button
        ' disabled for it.
        txtMotivo.Clear()
        Cargar()
    End Sub
End Class

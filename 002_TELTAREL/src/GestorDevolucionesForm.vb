''' <summary>
''' Devolucion de venta: se busca el ticket (por folio o entre los de los ultimos dias), se captura
''' cuanto se devuelve de cada renglon y el motivo, y se devuelve en efectivo, en vale de cambio, a su
''' saldo (si el ticket debe) o al mismo medio con que se pago (tarjeta o transferencia). Una
''' devolucion por vez: al terminar la pantalla se cierra. POST /api/devoluciones.
''' </summary>
Public Class GestorDevolucionesForm
    Inherits Form

    ''' <summary>
    ''' tactil makes the buttons, fields and rows larger for the touch screens.
    ''' </summary>
    Private ReadOnly tactil As Boolean
    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly gridTickets As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly gridRenglones As New DataGridView With {.AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly lblTicket As New Label With {.AutoSize = False}
    Private ReadOnly btnRegistrar As New Button With {.Text = "Efectivo", .Enabled = False}
    Private ReadOnly btnVale As New Button With {.Text = "Vale de cambio", .Enabled = False}
    Private ReadOnly btnSaldo As New Button With {.Text = "A su saldo", .Visible = False}
    Private ReadOnly btnMedio As New Button With {.Text = "Al mismo medio", .Visible = False}
    ''' <summary>
    ''' ticketId is 0 while no ticket is loaded. TicketSeleccionado compares against it to avoid
    ''' reloading the same ticket, and Devolver refuses to run with 0.
    ''' </summary>
    Private ticketId As Long
    Private ticketFolio As String = ""

    ''' <summary>esSupervisor: la pantalla de los escritorios tactiles (botones y renglones grandes).</summary>
    Public Sub New(Optional esSupervisor As Boolean = False)
        tactil = esSupervisor
        Text = "Devolucion de venta"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(1000, 680)
        ' alto is the button height. Text boxes use alto - 8, and the action buttons use alto + 8.
        Dim alto = If(tactil, 48, 32)
        If tactil Then Font = New Font("Segoe UI", 11.0F)
        UiHelpers.AgregarCampo(Me, "Folio", 12, 16, txtFolio, 140, alto - 8)
        Dim btnFolio As New Button With {.Text = "Buscar", .Left = txtFolio.Right + 8, .Top = 10, .Width = 100, .Height = alto}
        Dim btnHoy As New Button With {.Text = "Hoy", .Left = btnFolio.Right + 24, .Top = 10, .Width = 100, .Height = alto}
        Dim btnSemana As New Button With {.Text = "Ultimos 7 dias", .Left = btnHoy.Right + 8, .Top = 10, .Width = 150, .Height = alto}
        AddHandler btnFolio.Click, Sub() BuscarFolio()
        AddHandler txtFolio.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : BuscarFolio()
                                     End Sub
        AddHandler btnHoy.Click, Sub() BuscarDias(0, True)
        AddHandler btnSemana.Click, Sub() BuscarDias(7, True)
        gridTickets.SetBounds(12, 20 + alto, 976, 200)
        lblTicket.SetBounds(12, gridTickets.Bottom + 6, 976, 24)
        gridRenglones.SetBounds(12, lblTicket.Bottom + 4, 976, 230)
        If tactil Then gridTickets.RowTemplate.Height = 40 : gridRenglones.RowTemplate.Height = 40
        UiHelpers.AgregarCampo(Me, "Motivo", 12, gridRenglones.Bottom + 14, txtMotivo, 600, alto - 8)
        Dim y = txtMotivo.Bottom + 10
        Dim x = 12
        ' The four buttons are 230 px wide and placed every 242 px, leaving 12 px gaps. They start
        ' at x = 12, 254, 496 and 738, so the last one ends at 968.
        For Each b In {btnRegistrar, btnVale, btnSaldo, btnMedio}
            b.SetBounds(x, y, 230, alto + 8)
            x += 242
        Next
        ' The client height is recomputed so the form ends 12 px below the action buttons, which
        ' are alto + 8 tall.
        ClientSize = New Size(1000, y + alto + 20)
        AddHandler gridTickets.SelectionChanged, AddressOf TicketSeleccionado
        ' Each button sends its own forma code: EFECTIVO, VALE, SALDO or MEDIO. Devolver uses the
        ' code for the confirmation text and passes it on to RegistrarDevolucion.
        AddHandler btnRegistrar.Click, Sub() Devolver("EFECTIVO")
        AddHandler btnVale.Click, Sub() Devolver("VALE")
        AddHandler btnSaldo.Click, Sub() Devolver("SALDO")
        AddHandler btnMedio.Click, Sub() Devolver("MEDIO")
        Controls.AddRange({btnFolio, btnHoy, btnSemana, gridTickets, lblTicket, gridRenglones, btnRegistrar, btnVale, btnSaldo, btnMedio})
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Today's tickets load on opening without a warning, so an empty day stays silent.
        BuscarDias(0, False)
    End Sub

    ''' <summary>Los tickets de la sucursal de hace dias dias a hoy; avisar dice si no hay ninguno.</summary>
    Private Sub BuscarDias(dias As Integer, avisar As Boolean)
        Try
            MostrarTickets(ClienteApi.BuscarTicketsPorFecha(Sesion.SucursalPrincipalID, Date.Today.AddDays(-dias), Date.Today), avisar)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BuscarFolio()
        Dim folio As Long
        ' The folio must parse as a Long, so text, spaces inside the number or an empty box are
        ' rejected before any call is made.
        If Not Long.TryParse(txtFolio.Text.Trim(), folio) Then
            MessageBox.Show("Escribe el folio del ticket (solo numeros).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtFolio.Focus()
            Return
        End If
        Try
            MostrarTickets(ClienteApi.BuscarTicketPorFolio(folio), True)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarTickets(tabla As DataTable, avisar As Boolean)
        gridTickets.DataSource = tabla
        For Each c As DataGridViewColumn In gridTickets.Columns
            ' The id columns are hidden but stay in the data, because TicketSeleccionado reads id
            ' from the current row.
            c.Visible = Not {"id", "sucursal_id", "cliente_id"}.Contains(c.Name)
            If c.Name = "total" OrElse c.Name = "saldo" Then c.DefaultCellStyle.Format = "N2"
        Next
        ' An empty result clears any loaded ticket. The notice appears only when avisar is set,
        ' which the automatic load on opening does not do.
        If tabla.Rows.Count = 0 Then
            LimpiarTicket()
            If avisar Then MessageBox.Show("No se encontro ningun ticket.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub LimpiarTicket()
        ticketId = 0
        gridRenglones.DataSource = Nothing
        lblTicket.Text = ""
        btnRegistrar.Enabled = False
        btnVale.Enabled = False
        btnSaldo.Visible = False
        btnMedio.Visible = False
    End Sub

    ''' <summary>Carga los renglones del ticket elegido y las formas en que se puede devolver.</summary>
    Private Sub TicketSeleccionado(sender As Object, e As EventArgs)
        Dim fila = gridTickets.CurrentRow
        If fila Is Nothing OrElse Not gridTickets.Columns.Contains("id") Then Return
        Dim id = Convert.ToInt64(fila.Cells("id").Value)
        ' Reselecting the loaded ticket returns early, so quantities already typed into the
        ' Devolver column are kept.
        If id = ticketId Then Return
        ' Clearing first means a cancelled ticket, or a failed load, leaves ticketId at 0 and the
        ' action buttons off.
        LimpiarTicket()
        If Convert.ToString(fila.Cells("estatus").Value) = "CANCELADO" Then
            lblTicket.Text = "El ticket esta cancelado: no se puede devolver."
            Return
        End If
        Try
            Dim renglones = ClienteApi.ObtenerTicketParaDevolucion(id)
            ' DefaultValue only applies to rows added later. The server's existing rows therefore
            ' get their 0 in the loop below.
            renglones.Columns.Add("cantidad_devolver", GetType(Decimal)).DefaultValue = 0D
            For Each r As DataRow In renglones.Rows
                r("cantidad_devolver") = 0D
            Next
            gridRenglones.DataSource = renglones
            For Each c As DataGridViewColumn In gridRenglones.Columns
                ' Every column except Devolver is read-only, so only the returned quantity can be
                ' edited.
                c.ReadOnly = c.Name <> "cantidad_devolver"
                If c.Name = "id" Then c.Visible = False
                If c.Name = "precio_unitario" OrElse c.Name = "total_linea" Then c.DefaultCellStyle.Format = "N2"
            Next
            gridRenglones.Columns("cantidad_devolver").HeaderText = "Devolver"
            gridRenglones.Columns("cantidad_devolver").DefaultCellStyle.BackColor = Color.LightYellow
            Dim formas = ClienteApi.FormasDevolucion(id)
            ' ticketId is set only after both calls succeed. If either throws, it stays 0, and
            ' choosing the same ticket again retries the load.
            ticketId = id
            ticketFolio = Convert.ToString(fila.Cells("folio").Value)
            lblTicket.Text = "Ticket " & ticketFolio & "  " & Convert.ToString(fila.Cells("cliente").Value) & "  total " & FormatoPos.MonedaConSigno(Convert.ToDecimal(fila.Cells("total").Value))
            btnRegistrar.Enabled = True
            btnVale.Enabled = True
            ' The 0.005 threshold ignores sub-cent remainders; for example, a Debe of 0.004 keeps
            ' "A su saldo" hidden. The mismo-medio button also needs a medio name.
            btnSaldo.Visible = formas IsNot Nothing AndAlso formas.Debe > 0.005D
            btnMedio.Visible = formas IsNot Nothing AndAlso Not String.IsNullOrEmpty(formas.MedioNombre) AndAlso formas.MedioMaximo > 0.005D
            If btnMedio.Visible Then btnMedio.Text = "Al mismo medio (" & formas.MedioNombre & ")"
        Catch ex As Exception
            lblTicket.Text = ex.Message
        End Try
    End Sub

    ''' <summary>Valida lo capturado, confirma y registra la devolucion en la forma dada.</summary>
    Private Sub Devolver(forma As String)
        Dim tabla = TryCast(gridRenglones.DataSource, DataTable)
        If ticketId = 0 OrElse tabla Is Nothing Then
            MessageBox.Show("Elige el ticket que se devuelve.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' EndEdit commits a value still being typed into a cell before the table is read.
        gridRenglones.EndEdit()
        Dim lineas As New List(Of LineaDevolucionDTO)
        Dim importe = 0D
        For Each r As DataRow In tabla.Rows
            ' A DBNull quantity counts as 0. Zero and negative quantities are skipped rather than
            ' rejected.
            Dim cantidad = If(IsDBNull(r("cantidad_devolver")), 0D, CDec(r("cantidad_devolver")))
            If cantidad <= 0D Then Continue For
            ' One quantity above disponible aborts the whole return with nothing sent.
            If cantidad > CDec(r("disponible")) Then
                MessageBox.Show("De '" & CStr(r("descripcion_articulo")) & "' solo se pueden devolver " & CDec(r("disponible")).ToString("N3") & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            lineas.Add(New LineaDevolucionDTO With {.DetalleId = Convert.ToInt64(r("id")), .Cantidad = cantidad})
            ' The amount is prorated from the line total and only feeds the confirmation text; the
            ' final figures come back from the server. For example, a 90.00 line of 3 units with 2
            ' returned gives 60.00. Math.Max keeps a zero cantidad from dividing by zero.
            importe += Math.Round(CDec(r("total_linea")) * cantidad / Math.Max(0.0001D, CDec(r("cantidad"))), 2)
        Next
        If lineas.Count = 0 Then
            MessageBox.Show("Captura en la columna Devolver cuanto se devuelve de cada renglon.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If txtMotivo.Text.Trim() = "" Then
            MessageBox.Show("Captura el motivo de la devolucion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        ' For MEDIO, the button text is reused in lower case, so the medio name appears in the
        ' question.
        Dim como = If(forma = "VALE", "en vale de cambio", If(forma = "SALDO", "a su saldo", If(forma = "MEDIO", btnMedio.Text.ToLower(), "en efectivo")))
        If MessageBox.Show($"Devolver {lineas.Count} renglon{If(lineas.Count = 1, "", "es")} del ticket {ticketFolio} por {FormatoPos.MonedaConSigno(importe)} {como}?", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' The turno may be Nothing, in which case a null session id is passed on to the
            ' registration and to the printing.
            Dim turno = ClienteApi.ObtenerSesionAbiertaParaDevolucion(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            Dim r = ClienteApi.RegistrarDevolucion(ticketId, lineas, Sesion.UsuarioActualID, turno?.Id, txtMotivo.Text.Trim(), forma)
            ' Printing runs inside IntentarAccion and is skipped when SinImprimir is set. Its
            ' aviso is appended to the final message.
            Dim aviso = TicketPos.IntentarAccion(Sub() If Not TicketPos.SinImprimir Then ClienteApi.ImprimirTicketDevolucion(r.DocumentoDevolucionId, turno?.Id))
            ' Only the first non-zero amount is described, checked in the order vale, same medio,
            ' cash. A credit-note amount is added on its own line after it.
            Dim detalle = If(r.MontoVale > 0D, $"VALE DE CAMBIO {r.FolioTexto} por {FormatoPos.MonedaConSigno(r.MontoVale)}",
                          If(r.MontoMismoMedio > 0D, $"Regresa {FormatoPos.MonedaConSigno(r.MontoMismoMedio)} al mismo medio de pago.",
                          If(r.MontoEfectivoDevuelto > 0D, $"Entrega {FormatoPos.MonedaConSigno(r.MontoEfectivoDevuelto)} en efectivo.", "")))
            If r.MontoNotaCredito > 0D Then detalle &= Environment.NewLine & $"Se abonan {FormatoPos.MonedaConSigno(r.MontoNotaCredito)} a su saldo."
            MessageBox.Show($"Devolucion {r.FolioTexto} registrada por {FormatoPos.MonedaConSigno(r.TotalDevuelto)}." & Environment.NewLine & detalle & aviso, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The form closes after one return with DialogResult OK. On error it stays open with
            ' the captured data intact.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class

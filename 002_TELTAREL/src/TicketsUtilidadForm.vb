''' <summary>Tickets con su utilidad. Renglón por arriba: dinero, utilidad y una columna "Parte" solo si hay
''' kits prorrateados. El grid de abajo muestra los renglones del ticket elegido arriba. Doble clic abre el
''' ticket en consulta. Solo lectura.</summary>
Public Class TicketsUtilidadForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly gridRen As New DataGridView
    Private ReadOnly lblTitulo As New Label
    Private ReadOnly lblRen As New Label
    Private ReadOnly filtro As String
    Private tickets As DataTable
    Private ticketPedido As Long
    Private ReadOnly negritas As New Dictionary(Of Font, Font)

    Public Sub New(dias As Integer, forma As String, fecha As Date?)
        ' A window of exactly one day reads "hoy"; any other count, such as 7, reads "ultimos 7
        ' dias".
        Dim efecto = If(dias = 1, "hoy", $"ultimos {dias} dias")
        ' A given date replaces the day-count text, and an empty or Nothing payment method reads
        ' as all methods. This text is the subtitle for export, printing and the title label.
        filtro = If(fecha IsNot Nothing, $"Dia {fecha.Value.ToString(FormatoFecha)}", efecto) &
            If(String.IsNullOrEmpty(forma), " · todas las formas de pago", " · " & forma)
        Text = "Tickets con su utilidad · " & filtro
        Width = 1240
        Height = 820
        MinimumSize = New Size(900, 560)
        StartPosition = FormStartPosition.CenterParent
        lblTitulo.SetBounds(16, 12, 700, 22)
        lblTitulo.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblTitulo.Text = "Cargando…"
        Controls.Add(lblTitulo)

        Dim barra As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .WrapContents = False,
                                               .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' The bar is 440 wide at Width-456, leaving a 16-pixel right margin. Because the flow runs
        ' right to left, the first button added, Excel, sits at the far right.
        barra.SetBounds(ClientSize.Width - 456, 8, 440, 32)
        barra.Controls.Add(Mando("Excel", Sub() If grid.Rows.Count > 0 Then ExportarGridExcel(grid, "Tickets con su utilidad", filtro, Nothing)))
        barra.Controls.Add(Mando("Imprimir", Sub() If grid.Rows.Count > 0 Then ImprimirGrid(grid, "Tickets con su utilidad", filtro, Nothing, Nothing)))
        barra.Controls.Add(Mando("Abrir la venta", AddressOf AbrirVenta))
        Controls.Add(barra)

        ' The grids split the client height minus 60. For example, a client height of 780 gives
        ' 360: the top grid spans 44 to 374, the label sits at 406, and the lower grid starts at
        ' 434 with height 306.
        Dim altoSup = (ClientSize.Height - 60) \ 2
        PrepararGrid(grid)
        grid.SetBounds(16, 44, ClientSize.Width - 32, altoSup - 30)
        ' The top grid is not anchored to the bottom, so when the form is resized only the lower
        ' grid grows vertically.
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
        ConteoGrid.Mostrar(grid, False)
        FijarSustantivo(grid, "tickets")

        lblRen.SetBounds(16, 44 + altoSup + 2, 800, 22)
        lblRen.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        lblRen.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        lblRen.Text = "Renglones del ticket (elige uno arriba)"
        Controls.Add(lblRen)

        Dim barraRen As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .WrapContents = False,
                                                  .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        barraRen.SetBounds(ClientSize.Width - 236, 44 + altoSup - 2, 220, 32)
        barraRen.Controls.Add(Mando("Excel", Sub() If gridRen.Rows.Count > 0 Then ExportarGridExcel(gridRen, "Renglones del ticket", lblRen.Text, Nothing)))
        barraRen.Controls.Add(Mando("Imprimir", Sub() If gridRen.Rows.Count > 0 Then ImprimirGrid(gridRen, "Renglones del ticket", lblRen.Text, Nothing, Nothing)))
        Controls.Add(barraRen)
        PrepararGrid(gridRen)
        gridRen.SetBounds(16, 44 + altoSup + 30, ClientSize.Width - 32, ClientSize.Height - (44 + altoSup + 30) - 40)
        gridRen.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gridRen)
        ConteoGrid.Mostrar(gridRen, False)
        FijarSustantivo(gridRen, "renglones")

        ' Each change of the current row in the top grid drives the lower grid through
        ' CargarRenglones.
        AddHandler grid.SelectionChanged, Sub() CargarRenglones()
        AddHandler grid.CellDoubleClick,
            Sub(s, e)
                ' A double click on the column header arrives with RowIndex -1 and is ignored.
                If e.RowIndex < 0 Then Return
                AbrirVenta()
            End Sub
        AddHandler grid.CellFormatting, AddressOf PintarNegativos
        AddHandler gridRen.CellFormatting, AddressOf PintarNegativos
        ' Loading waits until the form is shown, so the window and its "Cargando…" title appear
        ' before the query runs.
        AddHandler Shown, Sub() Cargar(dias, forma, fecha)
        ' The bold fonts that PintarNegativos created are released together with the form.
        AddHandler Disposed, Sub()
                                 For Each f In negritas.Values
                                     f.Dispose()
                                 Next
                                 negritas.Clear()
                             End Sub
        ConteoGrid.NoAplica(Me)
        AplicarTema(Me)
    End Sub

    Private Shared Function Mando(texto As String, alClic As Action) As Button
        Dim b As New Button With {.Text = texto}
        ' Texts longer than 8 characters get 130 pixels: "Abrir la venta" has 14, while "Imprimir"
        ' has exactly 8 and gets 90.
        b.Width = If(texto.Length > 8, 130, 90)
        b.Height = 28
        b.Margin = New Padding(4, 2, 4, 0)
        AddHandler b.Click, Sub() alClic()
        Return b
    End Function

    Private Shared Sub PrepararGrid(g As DataGridView)
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        ' Single full-row selection makes CurrentRow identify exactly one ticket for
        ' TicketElegido.
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.MultiSelect = False
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    End Sub

    ''' <summary>Utilidad y margen en rojo y negrita cuando son negativos (venta menor al costo).</summary>
    Private Sub PintarNegativos(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim g = TryCast(sender, DataGridView)
        If g Is Nothing OrElse e.RowIndex < 0 Then Return
        Dim col = g.Columns(e.ColumnIndex).Name
        ' Only the two profit columns are painted, and only for a Decimal below zero. The DBNull
        ' cells of the total row fail the TypeOf check, but the total row's Utilidad is a Decimal
        ' and can turn red.
        If (col <> "Utilidad" AndAlso col <> "% utilidad") OrElse Not TypeOf e.Value Is Decimal OrElse CDec(e.Value) >= 0 Then Return
        e.CellStyle.ForeColor = Color.Firebrick
        Dim negrita As Font = Nothing
        ' One bold font is kept per distinct grid font and reused across formatting events,
        ' instead of a new font per cell.
        If Not negritas.TryGetValue(g.Font, negrita) Then
            negrita = New Font(g.Font, FontStyle.Bold)
            negritas(g.Font) = negrita
        End If
        e.CellStyle.Font = negrita
    End Sub

    Private Sub Cargar(dias As Integer, forma As String, fecha As Date?)
        Dim datos As List(Of TableroPos.TicketUtilidadDTO)
        Try
            datos = ObtenerTableroTickets(dias, forma, fecha)
        Catch ex As Exception
            ' On failure the warning is owned by this form, and the method returns with the title
            ' still reading "Cargando…" and the grid unbound.
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        tickets = New DataTable
        tickets.Columns.Add("id", GetType(Long))
        tickets.Columns.Add("Fecha", GetType(Date))
        tickets.Columns.Add("Folio", GetType(String))
        tickets.Columns.Add("Tipo", GetType(String))
        tickets.Columns.Add("Cliente", GetType(String))
        tickets.Columns.Add("Elaboro", GetType(String))
        tickets.Columns.Add("Forma de pago", GetType(String))
        ' Parte holds a percentage: the row stores t.Parte times 100, rounded to one decimal, so
        ' 0.3333 becomes 33.3.
        tickets.Columns.Add("Parte", GetType(Decimal))
        ' Total es lo cobrado en el ticket; Venta - Costo = Utilidad.
        For Each col In {"Total", "Venta", "Costo", "Utilidad", "% utilidad"}
            tickets.Columns.Add(col, GetType(Decimal))
        Next
        For Each t In datos
            tickets.Rows.Add(t.Id, t.Fecha, t.Folio, t.Tipo, t.Cliente, t.Vendedor, t.FormaPago,
                             Math.Round(t.Parte * 100, 1), t.Total, t.Venta, t.Costo, t.Utilidad, t.Porcentaje)
        Next
        ' These totals feed only the title label. Venta 1000 and costo 750 give utilidad 250 and
        ' (25.0%).
        Dim venta = datos.Sum(Function(t) t.Venta)
        Dim costo = datos.Sum(Function(t) t.Costo)
        grid.DataSource = tickets
        ' The id stays in the table although hidden, because TicketElegido reads it from the bound
        ' row.
        grid.Columns("id").Visible = False
        ' "Parte" solo cuando algún kit se prorrateó.
        grid.Columns("Parte").Visible = datos.Any(Function(t) t.Parte < 1)
        For Each c In {"Total", "Venta", "Costo", "Utilidad"}
            grid.Columns(c).DefaultCellStyle.Format = "N2"
            grid.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' % utilidad gets two decimals but is left out of the right-alignment loop above.
        grid.Columns("% utilidad").DefaultCellStyle.Format = "N2"
        grid.Columns("Fecha").DefaultCellStyle.Format = FormatoFechaHora
        lblTitulo.Text = filtro & " · " & datos.Count & " ticket(s) · venta " & Moneda(venta) & " · costo " & Moneda(costo) &
            " · utilidad " & Moneda(venta - costo) & If(venta = 0, "", $" ({Math.Round((venta - costo) / venta * 100, 1)}%)")
        ' With no tickets the whole summary is replaced, so no zero totals are shown.
        If datos.Count = 0 Then lblTitulo.Text = filtro & " · sin tickets"
    End Sub

    Private Function TicketElegido() As Long
        ' Zero means no ticket; CargarRenglones and AbrirVenta both return early on it.
        If grid.CurrentRow Is Nothing Then Return 0
        Dim rv = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        Return If(rv Is Nothing, 0, Convert.ToInt64(rv.Row("id")))
    End Function

    ''' <summary>El grid de abajo con los renglones del ticket elegido. La utilidad por renglón es venta
    ''' menos costo.</summary>
    Private Sub CargarRenglones()
        Dim id = TicketElegido()
        ' SelectionChanged can fire several times for the same row. Remembering the last requested
        ' id avoids querying the same ticket again.
        If id = 0 OrElse id = ticketPedido Then Return
        ticketPedido = id
        Dim det As TableroPos.TicketDetalleUtilidadDTO
        Try
            det = ObtenerTableroTicket(id)
        Catch ex As Exception
            ' On failure the lower grid is unbound and the label carries the error instead of the
            ' ticket header.
            lblRen.Text = "No se pudo leer el ticket: " & ex.Message
            gridRen.DataSource = Nothing
            Return
        End Try
        Dim dt As New DataTable
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Articulo", GetType(String))
        dt.Columns.Add("Cantidad", GetType(Decimal))
        dt.Columns.Add("Unidad", GetType(String))
        For Each col In {"Precio unitario", "Venta", "Costo unitario", "Costo", "Utilidad", "% utilidad"}
            dt.Columns.Add(col, GetType(Decimal))
        Next
        For Each r In det.Renglones
            dt.Rows.Add(r.Codigo, r.Descripcion, r.Cantidad, r.Unidad, r.PrecioUnitario,
                        r.Venta, r.CostoUnitario, r.Costo, r.Utilidad, r.Porcentaje)
        Next
        ' Renglón de total del ticket al pie; no hay precio unitario ni cantidad que sumar.
        dt.Rows.Add("", "TOTAL", DBNull.Value, "", DBNull.Value, det.Venta, DBNull.Value, det.Costo, det.Utilidad, det.Porcentaje)
        gridRen.DataSource = dt
        ' Cantidad shares the two-decimal, right-aligned style even though it is not money.
        For Each c In {"Precio unitario", "Venta", "Costo unitario", "Costo", "Utilidad", "% utilidad", "Cantidad"}
            gridRen.Columns(c).DefaultCellStyle.Format = "N2"
            gridRen.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' The default fill weight is 100, so 260 gives Articulo about 2.6 times the width of each
        ' other column.
        gridRen.Columns("Articulo").FillWeight = 260
        ' An empty Vendedor shows as a dash, and the percentage is written as the raw Decimal
        ' without the N2 format.
        lblRen.Text = $"Ticket {det.Folio} · {det.Fecha.ToString(FormatoFechaHora)} · {det.Cliente} · elaboro {If(det.Vendedor = "", "—", det.Vendedor)} · {det.FormaPago} · venta {Moneda(det.Venta)} · costo {Moneda(det.Costo)} · utilidad {Moneda(det.Utilidad)} ({det.Porcentaje}%)"
    End Sub

    Private Sub AbrirVenta()
        Dim id = TicketElegido()
        If id = 0 Then Return
        ' The sale opens as a modal dialog owned by this form, and Using disposes it when it
        ' closes.
        Using f As New DocumentoVentaConsultaForm(id)
            f.ShowDialog(Me)
        End Using
    End Sub

End Class

''' <summary>
''' Cobro de una venta: un renglon por forma de pago (forma, importe, referencia y, con la forma
''' Vale, el folio del vale de devolucion, GET /api/devoluciones/vales). Las formas salen del
''' catalogo cat_formas_pago, tambien como botones tactiles. El efectivo puede pasar del total y da
''' cambio; las demas formas no. Aceptar entrega los pagos (PagoDTO) a la venta.
''' </summary>
Public Class PagoForm
    Inherits Form

    ''' <summary>
    ''' Rounded to two decimals once here, so every later comparison (the Falta/Cambio label and the
    ''' checks in Aceptar) works against the rounded figure; for example 99.999 becomes 100.00.
    ''' </summary>
    Private ReadOnly total As Decimal
    Private ReadOnly clienteId As Integer?
    Private ReadOnly referencia As String
    ''' <summary>
    ''' When set, ElegirFormaDePago clears the grid before adding, so picking a button replaces the
    ''' current row instead of adding a second one.
    ''' </summary>
    Private ReadOnly soloUnaForma As Boolean
    ''' <summary>
    ''' Read only by Aceptar, where any excess above the 0.004 tolerance is rejected even if it is
    ''' cash.
    ''' </summary>
    Private ReadOnly sinCambio As Boolean
    Private ReadOnly cajaId As Integer?
    Private ReadOnly cajaSesionId As Long?
    ''' <summary>
    ''' Filtered copy of the catalog. It is both the combo column's DataSource and the table
    ''' FilaForma searches, so a form removed in the constructor can neither be chosen nor resolved
    ''' to a code.
    ''' </summary>
    Private ReadOnly formas As DataTable
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly colForma As New DataGridViewComboBoxColumn With {.Name = "forma", .HeaderText = "Forma de pago", .FillWeight = 160}
    Private ReadOnly colImporte As New DataGridViewTextBoxColumn With {.Name = "importe", .HeaderText = "Importe", .FillWeight = 80}
    Private ReadOnly colReferencia As New DataGridViewTextBoxColumn With {.Name = "referencia", .HeaderText = "Referencia", .FillWeight = 120}
    Private ReadOnly colVale As New DataGridViewTextBoxColumn With {.Name = "vale", .HeaderText = "Folio del vale", .FillWeight = 80}
    ''' <summary>
    ''' Holds the vale id that AplicarVale resolves. Nothing means no valid vale, which Aceptar
    ''' rejects for VAL rows; otherwise it becomes DocumentoValeId.
    ''' </summary>
    Private ReadOnly colValeId As New DataGridViewTextBoxColumn With {.Name = "vale_id", .Visible = False}
    Private ReadOnly colValeDisponible As New DataGridViewTextBoxColumn With {.Name = "vale_disponible", .Visible = False}
    Private ReadOnly lblPagado As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
    Private ReadOnly lblResta As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 14, FontStyle.Bold)}

    ''' <summary>Los pagos aceptados; el efectivo va por lo que cubre y lo recibido en Recibido.</summary>
    Public ReadOnly Property Pagos As New List(Of PagoDTO)
    ''' <summary>Cambio que se entrega en efectivo.</summary>
    Public ReadOnly Property Cambio As Decimal

    ''' <param name="permiteCredito">Ofrece las formas a credito (es_credito) cuando hay cliente.</param>
    ''' <param name="soloEfectivo">Solo la forma EFE (caja de solo efectivo).</param>
    ''' <param name="referencia">Referencia que llevan los renglones que no traen una.</param>
    ''' <param name="aceptaVale">Ofrece la forma Vale de devolucion (VAL).</param>
    ''' <param name="soloUnaForma">Un solo renglon: elegir otra forma reemplaza la anterior.</param>
    ''' <param name="sinCambio">Lo pagado debe ser exactamente el total.</param>
    Public Sub New(total As Decimal, clienteId As Integer?, monedaId As Integer, cajaId As Integer?, cajaSesionId As Long?,
                   permiteCredito As Boolean, clienteNombre As String, soloEfectivo As Boolean, referencia As String,
                   aceptaVale As Boolean, titulo As String, soloUnaForma As Boolean, Optional sinCambio As Boolean = False)
        Me.total = Math.Round(total, 2)
        Me.clienteId = clienteId
        Me.referencia = If(referencia, "")
        Me.soloUnaForma = soloUnaForma
        Me.sinCambio = sinCambio
        Me.cajaId = cajaId
        Me.cajaSesionId = cajaSesionId
        Text = If(String.IsNullOrWhiteSpace(titulo), "Cobro", titulo) & If(cajaSesionId.HasValue, "  -  turno " & cajaSesionId.Value, "")
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        KeyPreview = True
        ClientSize = New Size(760, 520)

        formas = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True)
        ' ToList takes a snapshot, so Rows.Remove inside the loop does not change the sequence
        ' being enumerated.
        For Each r In formas.Rows.Cast(Of DataRow)().ToList()
            Dim codigo = Convert.ToString(r("codigo")).ToUpperInvariant()
            ' A null es_credito counts as not credit.
            Dim esCredito = Not IsDBNull(r("es_credito")) AndAlso Convert.ToBoolean(r("es_credito"))
            ' Credit forms stay only with permiteCredito and a client, VAL only with aceptaVale,
            ' and with soloEfectivo every code but EFE goes. Codes are uppercased, so "efe"
            ' matches too.
            If (esCredito AndAlso Not (permiteCredito AndAlso clienteId.HasValue)) OrElse
               (codigo = "VAL" AndAlso Not aceptaVale) OrElse (soloEfectivo AndAlso codigo <> "EFE") Then formas.Rows.Remove(r)
        Next

        Controls.Add(New Label With {.Text = "Total a cobrar" & If(String.IsNullOrWhiteSpace(clienteNombre), "", "  -  " & clienteNombre) & If(monedaId > 1, "  (moneda " & monedaId & ")", ""),
                                     .Left = 16, .Top = 10, .Width = 560, .Height = 22, .UseMnemonic = False})
        Controls.Add(New Label With {.Text = FormatoPos.Moneda(Me.total), .Left = 16, .Top = 32, .Width = 400, .Height = 48, .Font = New Font("Segoe UI", 26, FontStyle.Bold), .ForeColor = Color.FromArgb(0, 150, 60)})
        ' Un boton tactil por forma: agrega su renglon con lo que falta.
        Dim x = 16
        ' Runs over the already filtered table, so there is one button per remaining form; idForma
        ' is declared inside the loop, so each click lambda captures its own id.
        For Each r As DataRow In formas.Rows
            Dim idForma = Convert.ToInt32(r("id"))
            Dim btn As New Button With {.Text = Convert.ToString(r("nombre")), .Left = x, .Top = 88, .Width = 128, .Height = 48, .UseMnemonic = False, .FlatStyle = FlatStyle.Flat, .TabStop = False}
            AddHandler btn.Click, Sub() ElegirFormaDePago(idForma)
            Controls.Add(btn)
            x += 134
        Next
        ' Widens the window when the buttons overflow, capped at 1400. With six forms x ends at 16
        ' + 6 × 134 = 820, which is over 760, so the width becomes 830.
        If x > ClientSize.Width Then ClientSize = New Size(Math.Min(x + 10, 1400), ClientSize.Height)

        ' The cell Value is the integer id from "id", which FilaForma and CodigoDe turn back into
        ' a catalog row.
        colForma.DataSource = formas
        colForma.ValueMember = "id"
        colForma.DisplayMember = "nombre"
        grid.Columns.AddRange(colForma, colImporte, colReferencia, colVale, colValeId, colValeDisponible)
        ' Uses ClientSize after any widening, so the grid spans the full window.
        grid.SetBounds(16, 146, ClientSize.Width - 32, 260)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.RowHeadersVisible = False
        grid.AllowUserToAddRows = False
        grid.Font = New Font("Segoe UI", 11)
        grid.RowTemplate.Height = 32
        ' CellEndEdit triggers the vale lookup and the totals; RowsRemoved keeps the labels
        ' current after Quitar renglon or Rows.Clear.
        AddHandler grid.CellEndEdit, AddressOf CeldaEditada
        AddHandler grid.RowsRemoved, Sub() RecalcularTotales()
        Controls.Add(grid)

        lblPagado.SetBounds(16, 414, 360, 26)
        lblResta.SetBounds(16, 442, 460, 30)
        lblPagado.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        lblResta.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Dim btnQuitar As New Button With {.Text = "Quitar renglon", .Left = ClientSize.Width - 376, .Top = 414, .Width = 120, .Height = 34, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom, .TabStop = False}
        Dim btnAceptar As New Button With {.Text = "Aceptar (F12)", .Left = ClientSize.Width - 248, .Top = 470, .Width = 112, .Height = 40, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = ClientSize.Width - 128, .Top = 470, .Width = 112, .Height = 40, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom, .DialogResult = DialogResult.Cancel}
        AddHandler btnQuitar.Click, Sub()
                                        If grid.CurrentRow IsNot Nothing Then grid.Rows.Remove(grid.CurrentRow)
                                    End Sub
        AddHandler btnAceptar.Click, AddressOf Aceptar
        ' Works while the grid has focus because KeyPreview is on.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.F12 Then Aceptar(s, e)
                            End Sub
        Controls.AddRange({lblPagado, lblResta, btnQuitar, btnAceptar, btnCancelar})
        CancelButton = btnCancelar

        ' Arranca con un renglon de efectivo por el total.
        Dim efectivo = formas.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToString(r("codigo")).ToUpperInvariant() = "EFE")
        ' With EFE available the form opens with one cash row for the whole total; otherwise it
        ' only refreshes the labels, which then show the full total as Falta.
        If efectivo IsNot Nothing Then ElegirFormaDePago(Convert.ToInt32(efectivo("id"))) Else RecalcularTotales()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Returns Nothing for an id that is no longer in the filtered table.
    ''' </summary>
    Private Function FilaForma(formaId As Integer) As DataRow
        Return formas.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToInt32(r("id")) = formaId)
    End Function

    Private Function CodigoDe(fila As DataGridViewRow) As String
        ' An empty combo or an unknown id yields "", so the checks against "EFE", "VAL", "TDC" and
        ' "TDD" simply fail for such rows.
        Dim f = If(fila.Cells(colForma.Index).Value Is Nothing, Nothing, FilaForma(Convert.ToInt32(fila.Cells(colForma.Index).Value)))
        Return If(f Is Nothing, "", Convert.ToString(f("codigo")).ToUpperInvariant())
    End Function

    Private Shared Function Importe(fila As DataGridViewRow) As Decimal
        Dim v As Decimal
        ' Parsing uses the invariant culture, so "12.50" gives 12.50. Unparseable or empty text
        ' leaves v at 0, and a leading minus is accepted; Aceptar rejects negative amounts.
        Decimal.TryParse(Convert.ToString(fila.Cells("importe").Value), NumberStyles.Number, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    Private Function Pagado() As Decimal
        ' Counts every row, including rows with no form chosen.
        Return grid.Rows.Cast(Of DataGridViewRow)().Sum(Function(r) Importe(r))
    End Function

    ''' <summary>Agrega un renglon de la forma con lo que falta; con Vale espera el folio.</summary>
    Private Sub ElegirFormaDePago(formaId As Integer)
        Dim forma = FilaForma(formaId)
        If forma Is Nothing Then Return
        ' Commits a cell still being typed, so Pagado sees its value.
        grid.EndEdit()
        If soloUnaForma Then grid.Rows.Clear()
        ' Un renglon sin importe se reusa en lugar de dejarlo vacio.
        Dim vacia = grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) Importe(r) = 0D AndAlso Convert.ToString(r.Cells(colVale.Index).Value) = "")
        ' The reused row has amount 0, so it does not affect Pagado. With a total of 500 and 200
        ' in cash the new row gets 300; when the payment already covers the total it gets 0.
        Dim falta = Math.Max(0D, total - Pagado())
        Dim i = If(vacia IsNot Nothing, vacia.Index, grid.Rows.Add())
        Dim fila = grid.Rows(i)
        fila.Cells(colForma.Index).Value = formaId
        ' Clears the folio and vale id so a reused row cannot carry an earlier vale into the new
        ' form.
        fila.Cells(colVale.Index).Value = ""
        fila.Cells(colValeId.Index).Value = Nothing
        fila.Cells(colReferencia.Index).Value = referencia
        ' A vale row starts with no amount until its folio resolves. BeginInvoke opens the editor
        ' on the folio cell after the current handler returns, and the IsDisposed check covers a
        ' form closed in between.
        If Convert.ToString(forma("codigo")).ToUpperInvariant() = "VAL" Then
            fila.Cells(colImporte.Index).Value = ""
            grid.CurrentCell = fila.Cells(colVale.Index)
            BeginInvoke(New MethodInvoker(Sub() If Not grid.IsDisposed Then grid.BeginEdit(True)))
        Else
            fila.Cells(colImporte.Index).Value = falta.ToString("0.00", CultureInfo.InvariantCulture)
            grid.CurrentCell = fila.Cells(colImporte.Index)
        End If
        RecalcularTotales()
    End Sub

    ''' <summary>Venta a credito: un solo renglon de la forma a credito por el total.</summary>
    Private Sub GrabarCredito(formaId As Integer)
        If Not clienteId.HasValue Then
            MessageBox.Show("La venta a credito necesita un cliente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        grid.Rows.Clear()
        Dim i = grid.Rows.Add()
        grid.Rows(i).Cells(colForma.Index).Value = formaId
        grid.Rows(i).Cells(colImporte.Index).Value = total.ToString("0.00", CultureInfo.InvariantCulture)
        grid.Rows(i).Cells(colReferencia.Index).Value = referencia
        RecalcularTotales()
    End Sub

    Private Sub CeldaEditada(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        ' Only a folio edit triggers the server lookup; every other edit just recomputes the
        ' totals.
        If e.ColumnIndex = colVale.Index Then AplicarVale(grid.Rows(e.RowIndex))
        RecalcularTotales()
    End Sub

    ''' <summary>El folio tecleado en el renglon del vale: importe = saldo del vale topado a lo que falta.</summary>
    Private Sub AplicarVale(fila As DataGridViewRow)
        Dim folio = Convert.ToString(fila.Cells(colVale.Index).Value).Trim()
        ' The old id is dropped first, so an emptied or failed folio leaves the row without a
        ' vale, and Aceptar then asks for one.
        fila.Cells(colValeId.Index).Value = Nothing
        If folio = "" Then Return
        Dim vales As DataTable
        Try
            vales = ClienteApi.BuscarValesDevolucion(folio)
        Catch ex As Exception
            MessageBox.Show("No se pudo consultar el vale: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' A candidate must not be CANCELADO, must have more than 0.005 available, and must have no
        ' due date or one no earlier than today. Only exactly one match is accepted.
        Dim candidatos = vales.Rows.Cast(Of DataRow)().Where(Function(r) Convert.ToString(r("estatus")) <> "CANCELADO" AndAlso Convert.ToDecimal(r("disponible")) > 0.005D AndAlso
                                                                 (IsDBNull(r("vence")) OrElse Convert.ToDateTime(r("vence")).Date >= Date.Today)).ToList()
        If candidatos.Count <> 1 Then
            MessageBox.Show(If(candidatos.Count = 0, "No hay un vale vigente con saldo con el folio " & folio & ".", "Hay varios vales con el folio " & folio & ": escribelo con su serie."),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            fila.Cells(colImporte.Index).Value = ""
            Return
        End If
        Dim vale = candidatos(0)
        Dim disponible = Convert.ToDecimal(vale("disponible"))
        ' The row's amount is the vale balance capped at what the other rows leave unpaid. With a
        ' total of 500, 300 in cash and 350 available, the row gets min(350, 200) = 200; if the
        ' other rows already reach the total it gets 0.
        Dim otros = grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r IsNot fila).Sum(Function(r) Importe(r))
        fila.Cells(colValeId.Index).Value = Convert.ToInt64(vale("id"))
        fila.Cells(colValeDisponible.Index).Value = disponible
        fila.Cells(colImporte.Index).Value = Math.Min(disponible, Math.Max(0D, total - otros)).ToString("0.00", CultureInfo.InvariantCulture)
        ' Overwrites whatever reference the row had with the vale's formatted series and folio.
        fila.Cells(colReferencia.Index).Value = "Vale " & FolioDocumento.Formatear(Convert.ToString(vale("serie")), Convert.ToInt64(vale("folio")))
    End Sub

    Private Sub RecalcularTotales()
        Dim suma = Pagado()
        Dim resta = total - suma
        lblPagado.Text = "Pagado: " & FormatoPos.Moneda(suma)
        ' The 0.004 tolerance absorbs rounding; an exact payment shows "Cambio" with zero.
        If resta > 0.004D Then
            lblResta.Text = "Falta: " & FormatoPos.Moneda(resta)
            lblResta.ForeColor = Color.Firebrick
        Else
            lblResta.Text = "Cambio: " & FormatoPos.Moneda(-resta)
            lblResta.ForeColor = Color.FromArgb(0, 150, 60)
        End If
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        grid.EndEdit()
        RecalcularTotales()
        ' Rows with no form or a zero amount are left out of both the checks and the payments.
        Dim filas = grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) r.Cells(colForma.Index).Value IsNot Nothing AndAlso Importe(r) <> 0D).ToList()
        Dim suma = filas.Sum(Function(r) Importe(r))
        Dim efectivo = filas.Where(Function(r) CodigoDe(r) = "EFE").Sum(Function(r) Importe(r))
        Dim aviso As String = Nothing
        ' Only the first rule that fails is reported, in this order.
        If filas.Count = 0 Then
            aviso = "Captura al menos una forma de pago con su importe."
        ElseIf filas.Any(Function(r) Importe(r) < 0D) Then
            aviso = "Un importe no puede ser negativo."
        ElseIf suma < total - 0.004D Then
            aviso = "Falta cobrar " & FormatoPos.Moneda(total - suma) & "."
        ElseIf suma - total > 0.004D AndAlso (sinCambio OrElse suma - total > efectivo + 0.004D) Then
            aviso = If(sinCambio, "El cobro debe ser exacto: ", "Solo el efectivo da cambio; las demas formas no pueden pasar del total. ") & "Sobran " & FormatoPos.Moneda(suma - total) & "."
        ElseIf filas.Any(Function(r) CodigoDe(r) = "VAL" AndAlso r.Cells(colValeId.Index).Value Is Nothing) Then
            aviso = "Escribe el folio del vale en su renglon."
        ElseIf filas.Any(Function(r) RequiereReferencia(r) AndAlso Convert.ToString(r.Cells(colReferencia.Index).Value).Trim() = "") Then
            aviso = "La forma de pago pide una referencia."
        End If
        If aviso IsNot Nothing Then
            MessageBox.Show(aviso, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Sets the backing field of the read-only Cambio property.
        _Cambio = Math.Max(0D, suma - total)
        Pagos.Clear()
        ' The change is taken from the cash rows in grid order. With a change of 30 and cash rows
        ' of 20 and 50, the first falls to 0 and is not added, and the second is recorded as 40
        ' with Recibido 50.
        Dim cambioPendiente = _Cambio
        For Each r In filas
            Dim monto = Importe(r)
            Dim pago As New PagoDTO With {.FormaPagoId = Convert.ToInt32(r.Cells(colForma.Index).Value), .Importe = monto, .Recibido = monto,
                                          .Referencia = Convert.ToString(r.Cells(colReferencia.Index).Value)}
            If r.Cells(colValeId.Index).Value IsNot Nothing Then pago.DocumentoValeId = Convert.ToInt64(r.Cells(colValeId.Index).Value)
            ' La tarjeta lleva el banco emisor, la autorizacion y la terminal que pide la conciliacion.
            If CodigoDe(r) = "TDC" OrElse CodigoDe(r) = "TDD" Then
                ' For a card row the pago is replaced by whatever modCobroTarjeta.Cobrar returns;
                ' Nothing ends Aceptar without setting DialogResult, so the form stays open.
                pago = modCobroTarjeta.Cobrar(Me, Convert.ToString(FilaForma(pago.FormaPagoId)("nombre")), pago.FormaPagoId, monto, cajaId, cajaSesionId, pago.Referencia)
                If pago Is Nothing Then Return
            End If
            ' El efectivo registra lo que cubre; lo entregado queda en Recibido.
            If CodigoDe(r) = "EFE" AndAlso cambioPendiente > 0D Then
                Dim quita = Math.Min(cambioPendiente, monto)
                pago.Importe = monto - quita
                cambioPendiente -= quita
            End If
            ' Zero-amount payments, such as a cash row fully used for change, are not returned.
            If pago.Importe > 0D Then Pagos.Add(pago)
        Next
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Function RequiereReferencia(fila As DataGridViewRow) As Boolean
        Dim f = FilaForma(Convert.ToInt32(fila.Cells(colForma.Index).Value))
        ' False when the catalog has no requiere_referencia column or its value is null.
        Return f IsNot Nothing AndAlso f.Table.Columns.Contains("requiere_referencia") AndAlso Not IsDBNull(f("requiere_referencia")) AndAlso Convert.ToBoolean(f("requiere_referencia"))
    End Function

End Class

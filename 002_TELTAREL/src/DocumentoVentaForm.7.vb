' Shows a modal summary of an invoice before stamping, and resets the sale form after a save.
' MostrarResumenFactura totals the tax columns of the line table and asks ClienteApi for a
' withholding calculation. It then builds a dialog with header fields, SAT method and form combos
' copied from the form's own boxes, a read-only line grid and a totals block. It returns Yes to
' stamp, No to save only, or Cancel to edit. On Yes or No it writes the modal SAT choices back to
' the form while pintandoSat is set. LimpiarTrasGuardar clears the per-document fields and flags
' and optionally closes the form.
Imports System.Drawing.Printing
Imports System.Text.Json

Partial Public Class DocumentoVentaForm
    Inherits Form
    Private Function MostrarResumenFactura(dt As DataTable) As DialogResult
        Dim monto = Function(v As Decimal) FormatoPos.MonedaConSigno(v)
        ' Returns 0 for a row when the column is missing, so absent tax columns add nothing; it
        ' sums every row of dt, without the deleted or no-article filter used for the withholding
        ' request below.
        Dim suma = Function(col As String) As Decimal
                       Return dt.AsEnumerable().
                              Sum(Function(f) If(dt.Columns.Contains(col), ConvertirDecimal(f(col)), 0D))
                   End Function

        Dim importe = suma("Importe")
        Dim iva = suma("Impuesto")
        Dim ieps = suma("Impuesto2")
        Dim otros = suma("Impuesto3") + suma("Impuesto4") + suma("Impuesto5")
        ' Importe is taken as tax-inclusive: with Importe 116, IVA 16 and no other taxes, the
        ' subtotal is 100.
        Dim subtotal = importe - iva - ieps - otros
        ' Stays Nothing when the request fails; detalleRet then holds the error text, and both
        ' values decide the totals rows and the side label.
        Dim retencion As FacturacionElectronicaPos.RetencionCapturaDTO = Nothing
        Dim detalleRet As String = ""
        Try
            Dim req As New FacturacionElectronicaPos.RetencionCapturaRequestDTO() With {
                .ClienteId = ClienteSeleccionadoId()
            }
            For Each f As DataRow In dt.Rows
                ' Only live rows that carry an article are sent, and their tax columns are read
                ' directly, so a missing column throws and ends up in the Catch.
                If f.RowState = DataRowState.Deleted OrElse IsDBNull(f("ArticuloId")) Then Continue For
                Dim impIva = ConvertirDecimal(f("Impuesto"))
                Dim impIeps = ConvertirDecimal(f("Impuesto2"))
                Dim otrosR = ConvertirDecimal(f("Impuesto3")) + ConvertirDecimal(f("Impuesto4")) + ConvertirDecimal(f("Impuesto5"))
                ' Each line's Importe is sent net of all its taxes, matching the subtotal formula
                ' above; IVA and IEPS go separately, while the remaining taxes are only
                ' subtracted.
                req.Renglones.Add(New FacturacionElectronicaPos.RetencionCapturaRenglonDTO() With {
                    .ArticuloId = CInt(f("ArticuloId")),
                    .Importe = ConvertirDecimal(f("Importe")) - impIva - impIeps - otrosR,
                    .Iva = impIva,
                    .Ieps = impIeps
                })
            Next
            retencion = ClienteApi.RetencionCaptura(req)
        Catch ex As Exception
            ' Any failure, including the API call, still opens the dialog: the message appears in
            ' the side label, and the totals leave out withholding.
            detalleRet = "No se pudo calcular la retencion: " & ex.Message
        End Try
        Using dlg As New Form() With {
            .Text = "Resumen de la factura",
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False,
            .MinimizeBox = False,
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(760, 600),
            .ShowInTaskbar = False
        }
            Dim fEt As New Font("Segoe UI", 10, FontStyle.Bold)
            Dim fVa As New Font("Segoe UI", 10)
            ' Running top coordinate. fila captures the variable itself, so each call uses the
            ' current y, and two calls before the next y += 26 share one row at x 16 and x 380.
            Dim y As Integer = 14
            ' Draws a grey 120-pixel caption, then the bold value starting at x + 120 with the
            ' given width, ellipsized if it overflows.
            Dim fila = Sub(etiqueta As String, valor As String, x As Integer, ancho As Integer)
                           dlg.Controls.Add(New Label() With {
                               .Text = etiqueta,
                               .Left = x, .Top = y, .Width = 120, .Height = 22, .Font = fVa, .ForeColor = Color.DimGray
                           })
                           dlg.Controls.Add(New Label() With {
                               .Text = valor,
                               .Left = x + 120, .Top = y, .Width = ancho, .Height = 22, .Font = fEt, .AutoEllipsis = True
                           })
                       End Sub
            ' True only when the checkbox is both visible and checked; otherwise the "Ya cobrada"
            ' row shows the "No" text.
            Dim sinRiesgo = chkSinAfectarRepositorios.Visible AndAlso chkSinAfectarRepositorios.Checked
            fila("Fecha", DateTime.Today.ToString("dd/MM/yyyy"), 16, 230)
            fila("Documento", tipoActual.Nombre, 380, 250)
            y += 26
            fila("Cliente", cboCliente.Text, 16, 600)
            y += 26
            fila("RFC", txtRFC.Text, 16, 230)
            fila("Uso CFDI", If(txtUsoCfdi.Visible, txtUsoCfdi.Text, ""), 380, 250)
            y += 26
            fila("Cobro", cboFormaPago.Text, 16, 230)
            fila("Moneda", cboMoneda.Text, 380, 250)
            y += 26
            Dim cboMetodoModal As New ComboBox() With {
                .DropDownStyle = ComboBoxStyle.DropDownList, .Left = 136, .Top = y - 2, .Width = 230, .Font = fEt
            }
            Dim cboFormaModal As New ComboBox() With {
                .DropDownStyle = ComboBoxStyle.DropDownList, .Left = 500, .Top = y - 2, .Width = 244,
                .Font = fEt, .DropDownWidth = 320
            }
            dlg.Controls.Add(New Label() With {
                .Text = "Método SAT", .Left = 16, .Top = y, .Width = 120, .Height = 22, .Font = fVa,
                .ForeColor = Color.DimGray
            })
            dlg.Controls.Add(New Label() With {
                .Text = "Forma SAT", .Left = 380, .Top = y, .Width = 120, .Height = 22, .Font = fVa,
                .ForeColor = Color.DimGray
            })
            For Each it In cboMetodoSat.Items
                cboMetodoModal.Items.Add(it)
            Next
            For Each it In cboFormaSat.Items
                cboFormaModal.Items.Add(it)
            Next
            ' A form index of -1 on the main form becomes the first item here, while the method
            ' index at the next line is copied as is and may stay -1.
            If cboFormaModal.Items.Count > 0 Then cboFormaModal.SelectedIndex = Math.Max(0, cboFormaSat.SelectedIndex)
            cboMetodoModal.SelectedIndex = cboMetodoSat.SelectedIndex
            ' Only the method box copies the form's enabled state; the form box's enabled state
            ' comes from pintarSatModal.
            cboMetodoModal.Enabled = cboMetodoSat.Enabled
            ' When both SAT boxes on the form are disabled, stamping is blocked only while no
            ' method is chosen; a real payment form leaves PUE (the first entry) fixed and stamps.
            Dim satSinNada As Boolean = Not cboMetodoSat.Enabled AndAlso Not cboFormaSat.Enabled
            dlg.Controls.AddRange({cboMetodoModal, cboFormaModal})
            y += 30
            fila("Vencimiento", dtpVencimiento.Value.ToString("dd/MM/yyyy"), 16, 230)
            If chkSinAfectarRepositorios.Visible Then fila("Ya cobrada",
            If(sinRiesgo, "Sí: no mueve caja ni banco", "No: mueve caja/banco"), 380, 250)
            y += 26
            If txtObservaciones.Text.Trim() <> "" Then
                fila("Observaciones", txtObservaciones.Text.Trim(), 16, 600)
                y += 26
            End If
            If lblFaltaFiscal.Visible AndAlso lblFaltaFiscal.Text <> "" Then
                ' The height is measured with word wrap at the label width, plus 8 pixels of
                ' padding, so a long warning pushes everything below it down.
                Dim altoAviso = TextRenderer.MeasureText(lblFaltaFiscal.Text, fEt, New Size(728, 0),
                TextFormatFlags.WordBreak).Height + 8
                dlg.Controls.Add(New Label() With {
                    .Text = lblFaltaFiscal.Text, .Left = 16, .Top = y + 2, .Width = 728, .Height = altoAviso,
                    .Font = fEt, .ForeColor = AvisoBajoCosto.ColorTexto, .BackColor = AvisoBajoCosto.ColorFondo
                })
                y += altoAviso + 8
            End If
            ' Height 0 is a placeholder; the real height is set once the number of totals rows is
            ' known.
            Dim dgv As New DataGridView() With {
                .Left = 16, .Top = y + 4, .Width = 728, .Height = 0,
                .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            }
            dgv.Columns.Add("c", "Código")
            dgv.Columns.Add("d", "Descripción")
            dgv.Columns.Add("q", "Cantidad")
            dgv.Columns.Add("u", "Unidad")
            dgv.Columns.Add("p", "Precio")
            dgv.Columns.Add("i", "Importe")
            dgv.Columns.Add("o", "Observaciones")
            dgv.Columns("d").FillWeight = 220
            dgv.Columns("o").FillWeight = 160
            For Each c In {"q", "p", "i"}
                dgv.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            For Each f As DataRow In dt.Rows
                dgv.Rows.Add(f("Codigo"), f("Descripcion"),
                         ConvertirDecimal(f("Cantidad")).ToString("N2"), f("Unidad"),
                         monto(ConvertirDecimal(f("Precio"))),
                         monto(ConvertirDecimal(f("Importe"))),
                         If(dt.Columns.Contains("Observaciones") AndAlso Not IsDBNull(f("Observaciones")),
                         CStr(f("Observaciones")), ""))
            Next
            ' Rows run Subtotal, IVA, optional IEPS and other taxes, withholding as a negative
            ' amount, and Total always last.
            Dim totales As New List(Of (String, Decimal)) From {
                ("Subtotal", subtotal),
                ("IVA", iva)
            }
            If ieps <> 0D Then totales.Add(("IEPS", ieps))
            If otros <> 0D Then totales.Add(("Otros impuestos", otros))
            If retencion IsNot Nothing Then totales.Add(("Retenciones", -retencion.Total))
            ' With Importe 116 and a withholding total of 10, Total shows 106; without a
            ' withholding result it equals Importe.
            totales.Add(("Total", importe - If(retencion Is Nothing, 0D, retencion.Total)))
            ' The grid fills the space between its top and the totals block: 4 totals take 96
            ' pixels, the buttons sit at 600 - 56 = 544, so the grid height is 544 - 96 - 12 -
            ' dgv.Top.
            Dim altoTotales = totales.Count * 24
            Dim topBotones = dlg.ClientSize.Height - 56
            dgv.Height = topBotones - altoTotales - 12 - dgv.Top
            dlg.Controls.Add(dgv)
            Dim yT = dgv.Bottom + 6
            ' The error text has priority; otherwise the label is empty without a result, or lists
            ' the withholding detail, or gives the reason when there is no detail.
            Dim textoLateral = If(detalleRet <> "", detalleRet,
            If(retencion Is Nothing, "",
            If(retencion.Detalle.Count > 0,
            "Retencion: " & String.Join("; ", retencion.Detalle),
            "Sin retencion: " & retencion.Motivo)))
            If textoLateral <> "" Then
                dlg.Controls.Add(New Label() With {
                    .Text = textoLateral, .Left = 16, .Top = yT, .Width = 440, .Height = altoTotales,
                    .Font = If(detalleRet <> "" OrElse
                               (retencion IsNot Nothing AndAlso retencion.Total <> 0D),
                               fEt, fVa),
                    .ForeColor = If(detalleRet <> "", AvisoBajoCosto.ColorTexto, Color.DimGray),
                    .BackColor = If(detalleRet <> "", AvisoBajoCosto.ColorFondo, Color.Transparent)
                })
            End If
            For Each tot In totales
                ' The Total row is recognised by its caption and gets the larger 12-point bold
                ' amount.
                Dim esTotal = tot.Item1 = "Total"
                dlg.Controls.Add(New Label() With {
                    .Text = tot.Item1, .Left = 470, .Top = yT, .Width = 130, .Height = 22,
                    .TextAlign = ContentAlignment.MiddleRight, .Font = If(esTotal, fEt, fVa)
                })
                dlg.Controls.Add(New Label() With {
                    .Text = monto(tot.Item2), .Left = 604, .Top = yT, .Width = 140, .Height = 22,
                    .TextAlign = ContentAlignment.MiddleRight,
                    .Font = If(esTotal, New Font("Segoe UI", 12, FontStyle.Bold), fEt)
                })
                yT += 24
            Next
            Dim btnOk As New Button() With {
                .Text = "Timbrar",
                .Left = 16, .Top = topBotones, .Width = 200, .Height = 40,
                .Font = New Font("Segoe UI", 11, FontStyle.Bold),
                .DialogResult = DialogResult.Yes,
                .BackColor = Color.FromArgb(46, 125, 50),
                .ForeColor = Color.White,
                .FlatStyle = FlatStyle.Flat
            }
            Dim btnEditar As New Button() With {
                .Text = "Editar", .Left = 226, .Top = topBotones, .Width = 140, .Height = 40,
                .Font = fVa, .DialogResult = DialogResult.Cancel
            }
            Dim btnGuardarSolo As New Button() With {
                .Text = "Solo guardar (sin timbrar)",
                .Left = 544, .Top = topBotones + 6, .Width = 200, .Height = 30,
                .Font = fVa, .DialogResult = DialogResult.No
            }
            dlg.Controls.AddRange({btnOk, btnEditar, btnGuardarSolo})
            dlg.CancelButton = btnEditar
            ' The button colours are set again after AplicarTema and CambiosEnVivo.NoAplica, so
            ' the green and white given above win over anything those calls assign.
            TemaVisual.AplicarTema(dlg)
            CambiosEnVivo.NoAplica(dlg)
            btnOk.BackColor = Color.FromArgb(46, 125, 50)
            btnOk.ForeColor = Color.White
            ' Guards the two handlers against running again while pintarSatModal is still running.
            Dim marcandoSat As Boolean = False
            Dim pintarSatModal = Sub()
                                     ' The stamp button is disabled only when both SAT boxes on
                                     ' the form were disabled and no method is selected; the
                                     ' save-only button stays enabled.
                                     btnOk.Enabled = Not (satSinNada AndAlso cboMetodoModal.SelectedIndex < 0)
                                     Dim porMetodo = (cboMetodoModal.SelectedItem IsNot Nothing AndAlso
                                                 cboMetodoModal.SelectedItem.ToString().StartsWith("PU"))
                                     ' The form combo is enabled only when the selected method
                                     ' text does not start with "PU" and the form's SAT boxes were
                                     ' not both disabled.
                                     cboFormaModal.Enabled = Not porMetodo AndAlso Not satSinNada
                                 End Sub
            AddHandler cboMetodoModal.SelectedIndexChanged,
            Sub()
                If marcandoSat Then Return
                marcandoSat = True
                pintarSatModal()
                marcandoSat = False
            End Sub
            AddHandler cboFormaModal.SelectedIndexChanged,
            Sub()
                If marcandoSat Then Return
                marcandoSat = True
                pintarSatModal()
                marcandoSat = False
            End Sub
            ' Sets the initial enabled state before the dialog is shown, since the handlers only
            ' fire on a later change.
            pintarSatModal()
            btnOk.Select()
            Dim resultado = dlg.ShowDialog(Me)
            ' Cancel, from Editar or Esc through CancelButton, leaves the form's SAT boxes
            ' untouched.
            If resultado = DialogResult.Yes OrElse resultado = DialogResult.No Then
                ' A choice that differs from the form is recorded as manual, both for the method
                ' and, below, for the form.
                If cboMetodoModal.SelectedIndex <> cboMetodoSat.SelectedIndex Then satElegidoAMano = True
                ' Raised while the form's boxes are written, and cleared in Finally even if a
                ' change handler throws.
                pintandoSat = True
                Try
                    cboMetodoSat.SelectedIndex = cboMetodoModal.SelectedIndex
                    ' The form choice is copied back only when the method is the first entry; for
                    ' any other method the form's existing form value is kept.
                    If cboMetodoModal.SelectedIndex = 0 Then
                        If cboFormaSat.SelectedIndex <> cboFormaModal.SelectedIndex Then satElegidoAMano = True
                        cboFormaSat.SelectedIndex = cboFormaModal.SelectedIndex
                    End If
                Finally
                    pintandoSat = False
                End Try
            End If
            Return resultado
        End Using
    End Function
    ''' <summary>
    ''' Resets the sale form for the next document after a save, and closes it with OK when
    ''' CerrarAlGuardar is set.
    ''' </summary>
    Private Sub LimpiarTrasGuardar()
        corrigeDocumentoId = Nothing
        InicializarGrid()
        txtObservaciones.Clear()
        PintarObsPartida()
        lblTotal.Text = ""
        lblPeso.Text = "Peso: 0.00 kg"
        pesoTotalActual = 0D
        chkEnviaDomicilio.Checked = False
        CasillasIniciales.Restablecer(Me, chkApartar, chkSinAfectarRepositorios)
        documentoReferenciaSeleccionado = Nothing
        ' Cleared before ActualizarUsoCfdi runs, so that call starts with no chosen use.
        usoCfdiElegido = ""
        ActualizarUsoCfdi()
        ' Reset before PintarSat, so that call repaints the SAT boxes with no manual choice
        ' recorded.
        satElegidoAMano = False
        PintarSat()
        If CerrarAlGuardar Then
            ' Setting DialogResult before Close gives a caller that opened the form modally the OK
            ' result.
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub
End Class

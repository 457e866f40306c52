''' <summary>
''' Aviso estándar tras guardar un documento que conviene IMPRIMIR. Además de «Aceptar», el aviso
''' trae un botón «Imprimir (carta)» que obtiene la hoja completa y la manda a imprimir.
''' </summary>
Public Module AvisoDocumentoGuardado

    ''' <param name="icono">MessageBoxIcon.Warning muestra el icono de advertencia; cualquier otro
    ''' valor, el de información.</param>
    ''' <param name="documentoId">Id del documento ya guardado; de él sale la hoja carta al
    ''' oprimir el botón.</param>
    Public Sub Mostrar(owner As IWin32Window, mensaje As String, titulo As String,
                        icono As MessageBoxIcon, documentoId As Long)
        ' The PDF is wrapped in a function so it is fetched only when the print button is pressed,
        ' not when the notice opens.
        Mostrar(owner, mensaje, titulo, icono, Function() ClienteApi.PdfCartaDocumento(documentoId),
                "documento-" & documentoId & ".pdf")
    End Sub

    ''' <summary>
    ''' Igual que Mostrar, pero la hoja carta es la del recibo de cobranza del documento.
    ''' </summary>
    Public Sub MostrarRecibo(owner As IWin32Window, mensaje As String, titulo As String,
                              icono As MessageBoxIcon, documentoId As Long)
        Mostrar(owner, mensaje, titulo, icono, Function() ClienteApi.PdfCartaReciboCobranza(documentoId),
                "recibo-" & documentoId & ".pdf")
    End Sub

    ''' <summary>Núcleo compartido: el aviso con el botón «Imprimir (carta)», con el PDF que da
    ''' <paramref name="pdf"/>. El modal se abre sobre owner.</summary>
    Public Sub Mostrar(owner As IWin32Window, mensaje As String, titulo As String,
                        icono As MessageBoxIcon, pdf As Func(Of Byte()), nombrePdf As String)
        ' Using disposes the form and its controls once ShowDialog returns.
        Using f As New Form With {
            .Text = titulo, .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False, .MinimizeBox = False,
            .StartPosition = FormStartPosition.CenterParent, .ClientSize = New Size(520, 150),
            .ShowInTaskbar = False}
            Dim ico As New PictureBox With {.Left = 16, .Top = 18, .Width = 32, .Height = 32,
                .SizeMode = PictureBoxSizeMode.StretchImage,
                .Image = If(icono = MessageBoxIcon.Warning, SystemIcons.Warning, SystemIcons.Information).ToBitmap()}
            ' El texto se alarga a varias líneas cuando hace falta: el control crece y la barra de
            ' botones baja para que todo quede a la vista
            Dim altoTexto = Math.Max(80, TextRenderer.MeasureText(If(mensaje, ""), f.Font,
                New Size(444, 0), TextFormatFlags.WordBreak).Height + 8)
            ' The height is the message measured at the label's 444 px width plus 8, with a
            ' minimum of 80. For example, a 120 px message gives 128, a client height of 198, and
            ' buttons at top 154.
            f.ClientSize = New Size(520, altoTexto + 70)
            Dim lbl As New Label With {.Text = mensaje, .Left = 60, .Top = 16, .Width = 444,
                .Height = altoTexto}
            Dim imp As New Button With {.Text = "Imprimir (carta)", .Width = 140, .Height = 30,
                .Left = 230, .Top = altoTexto + 26}
            Dim ok As New Button With {.Text = "Aceptar", .Width = 120, .Height = 30,
                .Left = 384, .Top = altoTexto + 26, .DialogResult = DialogResult.OK}
            AddHandler imp.Click, Sub()
                                     Try
                                         ' Each press fetches the PDF again. A non-empty text from
                                         ' ImprimirPdf is shown as information; any failure is
                                         ' shown as a warning and the notice stays open.
                                         Dim aviso = FormatosImpresosForm.ImprimirPdf(pdf(), nombrePdf)
                                         If aviso <> "" Then MessageBox.Show(f, aviso, titulo,
                                             MessageBoxButtons.OK, MessageBoxIcon.Information)
                                     Catch ex As Exception
                                         MessageBox.Show(f, "No se pudo armar la hoja carta: " & ex.Message,
                                             titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                     End Try
                                 End Sub
            f.Controls.AddRange(New Control() {ico, lbl, imp, ok})
            ' Enter and Esc both close the notice with OK, so the print button is never triggered
            ' from the keyboard by default.
            f.AcceptButton = ok : f.CancelButton = ok
            TemaVisual.AplicarTema(f)
            CambiosEnVivo.NoAplica(f)
            f.ShowDialog(owner)
        End Using
    End Sub
End Module

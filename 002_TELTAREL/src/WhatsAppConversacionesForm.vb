''' <summary>
''' Conversaciones de WhatsApp de la sucursal donde esta la sesion.
'''
''' Leemos el comprobante junto al cliente y desde aqui le contestamos. Lo que
''' no se identifica aqui se asigna a su cliente para que el flujo siga solo.
''' </summary>
''' <remarks>
''' El comprobante se muestra lo mas grande que cabe, completo y legible: hay
''' que leerlo nosotros mismos, no confiar solo en lo que se leyo automaticamente.
''' </remarks>
Partial Public Class WhatsAppConversacionesForm

    ''' <summary>
    ''' Kept in the same order as the combo items after the first one, so combo item i maps to
    ''' canalesVisibles(i - 1); index 0 is the "all numbers" entry.
    ''' </summary>
    Private canalesVisibles As New List(Of WhatsAppCanalesPos.CanalDTO)()

    ''' <summary>
    ''' The last list read from the API. It is replaced only when a read succeeds, so a failed
    ''' reload leaves the previous list and grid in place.
    ''' </summary>
    Private conversaciones As List(Of WhatsAppPanelPos.ConversacionDTO) = New List(Of WhatsAppPanelPos.ConversacionDTO)()
    ''' <summary>
    ''' The conversation shown in the lower half. It is Nothing after LimpiarDetalle, and both
    ''' MostrarComprobante and MostrarVentana read it instead of taking a parameter.
    ''' </summary>
    Private detalle As WhatsAppPanelPos.DetalleConversacionDTO
    ''' <summary>
    ''' Id of the receipt whose image is in imgComprobante. LimpiarImagen resets it to 0, and it is
    ''' set only after the image has decoded.
    ''' </summary>
    Private comprobanteMostrado As Long
    ''' <summary>
    ''' Created once on first need and shared by every highlighted row, so it is disposed only when
    ''' the form is disposed, not on each reload.
    ''' </summary>
    Private fuenteNegrita As System.Drawing.Font

    Public Sub New()
        Text = "TELTAREL - Conversaciones de WhatsApp"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1500, 880)
        MinimumSize = New Size(1000, 620)

        ' Panel1 is fixed, so when the form is resized the list keeps its height and the
        ' conversation area below takes up the change.
        Dim split = New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal, .FixedPanel = FixedPanel.Panel1, .SplitterWidth = 6}

        ' --- arriba: la lista ---
        chkPendientes.Dock = DockStyle.Top
        chkPendientes.Padding = New Padding(6, 6, 6, 6)
        ' CargarLista takes no parameters; VB relaxed delegates let it handle events directly, so
        ' ticking the box reloads the list with the pending-only filter.
        AddHandler chkPendientes.CheckedChanged, AddressOf CargarLista

        ' Selector del numero por el que escribe el cliente.
        Dim pnlCanal = New Panel() With {.Dock = DockStyle.Top, .Height = 32, .Padding = New Padding(6, 4, 6, 2)}
        cboCanal.Dock = DockStyle.Fill
        ' Changing the number reloads the list filtered to that channel through CanalElegido.
        AddHandler cboCanal.SelectedIndexChanged, AddressOf CargarLista
        pnlCanal.Controls.Add(cboCanal)

        gridConv.Dock = DockStyle.Fill
        gridConv.ReadOnly = True
        gridConv.AllowUserToAddRows = False
        gridConv.AllowUserToResizeRows = False
        gridConv.MultiSelect = False
        gridConv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridConv.AutoGenerateColumns = False
        gridConv.RowHeadersVisible = False
        gridConv.BorderStyle = BorderStyle.None
        gridConv.Columns.Add(Columna("telefono", "Telefono", 110))
        gridConv.Columns.Add(Columna("cliente", "Cliente", 160))
        gridConv.Columns.Add(Columna("canal", "Numero", 110))
        gridConv.Columns.Add(Columna("ventana", "Ventana", 62))
        gridConv.Columns.Add(Columna("ultimo", "Ultimo mensaje", 260))
        ' Selecting a row is what loads the lower half; CargarLista ends by selecting a row, which
        ' raises this event.
        AddHandler gridConv.SelectionChanged, AddressOf CargarDetalle

        ' Docking is laid out from the last control added to the first. pnlCanal therefore takes
        ' the very top, chkPendientes goes below it, and the grid fills what is left.
        split.Panel1.Controls.Add(gridConv)
        split.Panel1.Controls.Add(chkPendientes)
        split.Panel1.Controls.Add(pnlCanal)

        ' --- abajo: el cliente, su plática, su comprobante y la contestación ---
        lblCliente.Dock = DockStyle.Top
        lblCliente.Height = 40
        lblCliente.Padding = New Padding(8, 8, 8, 0)

        ' Barra de botones siempre visible arriba de la caja de texto.
        Dim pnlBotones = New Panel() With {.Dock = DockStyle.Bottom, .Height = 44, .Padding = New Padding(8, 4, 8, 8)}
        btnMandar.Dock = DockStyle.Left
        btnAsignar.Dock = DockStyle.Left
        btnAtendida.Dock = DockStyle.Left
        ' Added in reverse, so left to right the buttons read Mandar, Asignar, Atendida.
        pnlBotones.Controls.Add(btnAtendida)
        pnlBotones.Controls.Add(btnAsignar)
        pnlBotones.Controls.Add(btnMandar)
        AddHandler btnMandar.Click, AddressOf Contestar
        AddHandler btnAsignar.Click, AddressOf Asignar
        AddHandler btnAtendida.Click, AddressOf Atender

        txtRespuesta.Dock = DockStyle.Bottom
        txtRespuesta.Height = 56
        ' Enter sends the reply; see AtajoMandar.
        AddHandler txtRespuesta.KeyDown, AddressOf AtajoMandar

        lblVentana.Dock = DockStyle.Bottom
        lblVentana.Height = 22
        lblVentana.Padding = New Padding(8, 2, 8, 2)

        ' Adentro, la plática de texto arriba y el comprobante debajo.
        Dim abajoIz = New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal, .SplitterWidth = 6}
        txtPlatica.Dock = DockStyle.Fill
        txtPlatica.BorderStyle = BorderStyle.FixedSingle
        abajoIz.Panel1.Controls.Add(txtPlatica)
        lblLectura.Dock = DockStyle.Bottom
        lblLectura.Height = 76
        lblLectura.Padding = New Padding(4, 4, 4, 4)
        imgComprobante.Dock = DockStyle.Fill
        ' The label docks first at the bottom because it was added last, and the image fills the
        ' space above it.
        abajoIz.Panel2.Controls.Add(imgComprobante)
        abajoIz.Panel2.Controls.Add(lblLectura)

        ' By the same docking order, lblCliente sits at the top. Along the bottom, lblVentana is
        ' lowest, then txtRespuesta, then pnlBotones, and abajoIz fills the middle.
        split.Panel2.Controls.Add(abajoIz)
        split.Panel2.Controls.Add(pnlBotones)
        split.Panel2.Controls.Add(txtRespuesta)
        split.Panel2.Controls.Add(lblVentana)
        split.Panel2.Controls.Add(lblCliente)

        Controls.Add(split)
        ' Splitter distances are set on Shown, once the form has its real size. A distance outside
        ' the panel limits throws, and swallowing it leaves the default split so the form still
        ' opens. For example, a 1000-high abajoIz gives 550.
        AddHandler Shown, Sub()
                              Try
                                  split.SplitterDistance = 520
                                  ' The 0.55 factor keeps a little over half of the lower area for
                                  ' the chat text and the rest for the receipt.
                                  abajoIz.SplitterDistance = CInt(abajoIz.Height * 0.55)
                              Catch
                              End Try
                          End Sub

        TemaVisual.AplicarTema(Me)
        ConteoGrid.NoAplica(Me)
        ' Channels must be loaded before the list because CanalElegido reads the combo. Setting
        ' SelectedIndex in CargarCanales already raises SelectedIndexChanged, which loads the list
        ' from there as well.
        CargarCanales()
        CargarLista()
        CambiosEnVivo.SoloF5(Me, AddressOf CargarLista)
        ' Rows hold a reference to the shared bold font, so it is freed only together with the
        ' form.
        AddHandler Disposed, Sub()
                                 If fuenteNegrita IsNot Nothing Then
                                     fuenteNegrita.Dispose()
                                 End If
                             End Sub
    End Sub

    ''' <summary>
    ''' Name is the key used later in Cells("telefono"), Cells("cliente") and Cells("ultimo").
    ''' Renaming a column breaks those lookups.
    ''' </summary>
    Private Function Columna(nombre As String, titulo As String, ancho As Integer) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn() With {.Name = nombre, .HeaderText = titulo, .Width = ancho}
    End Function

    Private Sub CargarCanales()
        Try
            ' If the call fails, an empty list is used, so the combo offers only "all numbers" and
            ' its panel stays hidden.
            canalesVisibles = ClienteApi.CanalesWhatsAppMios()
        Catch
            canalesVisibles = New List(Of WhatsAppCanalesPos.CanalDTO)()
        End Try
        cboCanal.Items.Clear()
        cboCanal.Items.Add("Todos los numeros")
        For Each c As WhatsAppCanalesPos.CanalDTO In canalesVisibles
            ' The visible number is appended only when it is non-empty, for example "Caja ·
            ' 5512345678"; otherwise only the label is shown.
            cboCanal.Items.Add(c.Etiqueta & If(c.NumeroVisible = "", "", "  ·  " & c.NumeroVisible))
        Next
        cboCanal.SelectedIndex = 0
        ' Solo se muestra cuando la sucursal tiene mas de un numero.
        cboCanal.Parent.Visible = canalesVisibles.Count > 1
    End Sub

    ' 0 si se ven todos los numeros.
    Private Function CanalElegido() As Integer
        ' Both -1 (nothing selected) and 0 (all numbers) give 0. For example, SelectedIndex 2
        ' returns canalesVisibles(1).Id.
        If cboCanal.SelectedIndex <= 0 Then Return 0
        Return canalesVisibles(cboCanal.SelectedIndex - 1).Id
    End Function

    Private Sub CargarLista()
        ' Read before Rows.Clear, which drops the selection, so the same conversation can be
        ' reselected afterwards.
        Dim teleAnterior = TelefonoElegido()
        Try
            ' The arguments are the pending-only flag and the chosen channel, with 0 meaning all.
            conversaciones = ClienteApi.ConversacionesWhatsApp(chkPendientes.Checked, 30, CanalElegido())
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las conversaciones: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        gridConv.Rows.Clear()
        For Each conv As WhatsAppPanelPos.ConversacionDTO In conversaciones
            ' Values go in the order the columns were added. An empty client name shows "(sin
            ' identificar)".
            Dim idx = gridConv.Rows.Add(conv.Telefono, If(conv.ClienteNombre = "", "(sin identificar)", conv.ClienteNombre), conv.CanalNombre, conv.Ventana, conv.UltimoTexto)
            ' Lo que espera respuesta en negritas para que no se le vaya
            ' ninguno. Lo que no se identifica lo pinta distinto para que se
            ' identifique.
            If conv.RequiereAtencion Then
                ' Pale yellow background for conversations that need attention.
                gridConv.Rows(idx).DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(255, 249, 219)
                If fuenteNegrita Is Nothing Then
                    fuenteNegrita = New System.Drawing.Font(gridConv.Font, FontStyle.Bold)
                End If
                gridConv.Rows(idx).DefaultCellStyle.Font = fuenteNegrita
            End If
            If conv.ClienteId = 0 Then
                gridConv.Rows(idx).Cells("cliente").Style.ForeColor = System.Drawing.Color.Firebrick
            End If
            If conv.ComprobantesPendientes > 0 Then
                ' Overwrites the text already placed in the row. For example, 2 pending receipts
                ' gives "[2 comprobante(s)] " followed by the last text.
                gridConv.Rows(idx).Cells("ultimo").Value = "[" & conv.ComprobantesPendientes & " comprobante(s)] " & conv.UltimoTexto
            End If
        Next

        If gridConv.Rows.Count = 0 Then
            ' With nothing to select, the detail is cleared and lblCliente is reused to explain
            ' why the list is empty.
            LimpiarDetalle()
            lblCliente.Text = If(chkPendientes.Checked, "No hay nada esperando respuesta." & vbCrLf & "Quita la palomita de arriba para ver todas las conversaciones.", "Todavia no hay conversaciones de WhatsApp.")
            Return
        End If

        ' Volvemos a donde estabamos si todavia esta en la lista.
        Dim fila = 0
        If teleAnterior <> "" Then
            For i = 0 To gridConv.Rows.Count - 1
                If Convert.ToString(gridConv.Rows(i).Cells("telefono").Value) = teleAnterior Then
                    fila = i
                    Exit For
                End If
            Next
        End If
        ' Clearing first guarantees SelectionChanged fires even when the same row is reselected,
        ' so the detail reloads after a reply or an assignment.
        gridConv.ClearSelection()
        gridConv.Rows(fila).Selected = True
    End Sub

    ''' <summary>
    ''' The phone is the key every action sends to the API. An empty string means no row is
    ''' selected.
    ''' </summary>
    Private Function TelefonoElegido() As String
        If gridConv.SelectedRows.Count = 0 Then Return ""
        Return Convert.ToString(gridConv.SelectedRows(0).Cells("telefono").Value)
    End Function

    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        Dim tele = TelefonoElegido()
        ' This happens, for example, during ClearSelection in CargarLista, before the row is
        ' selected again.
        If tele = "" Then
            LimpiarDetalle()
            Return
        End If
        Try
            ' If the call throws, the previous detail stays on screen unchanged.
            detalle = ClienteApi.ConversacionWhatsApp(tele)
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la conversacion: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If detalle Is Nothing Then
            LimpiarDetalle()
            Return
        End If

        lblCliente.Text = If(detalle.ClienteNombre = "", tele & "  —  SIN IDENTIFICAR (asignale un cliente para que el flujo siga solo)", detalle.ClienteNombre & "  —  " & tele)
        lblCliente.ForeColor = If(detalle.ClienteNombre = "", System.Drawing.Color.Firebrick, System.Drawing.Color.Black)
        ' Assigning is allowed whether or not the conversation already has a client.
        btnAsignar.Enabled = True

        Dim linea = New System.Text.StringBuilder()
        For Each m As WhatsAppPanelPos.MensajeDTO In detalle.Mensajes
            ' Any direction other than ENTRADA (what the webhook records), in any case, is shown as ours.
            Dim de = If(String.Equals(m.Direccion, "ENTRADA", StringComparison.OrdinalIgnoreCase), "Cliente", "Nosotros")
            ' Example line: "05/03 14:20  Cliente  hola". PadRight(8) lines up "Cliente" and
            ' "Nosotros". A message with no text shows its type in brackets.
            linea.AppendLine(m.CreatedAt.ToString("dd/MM HH:mm") & "  " & de.PadRight(8) & " " & If(m.Texto = "", "[" & m.Tipo & "]", m.Texto))
        Next
        txtPlatica.Text = linea.ToString()
        ' Moves the caret to the end and scrolls there so the newest message is visible.
        txtPlatica.SelectionStart = Math.Max(0, txtPlatica.TextLength)
        txtPlatica.ScrollToCaret()

        ' Both helpers read detalle, so they must run after it is assigned.
        MostrarComprobante()
        MostrarVentana()
    End Sub

    Private Sub MostrarComprobante()
        LimpiarImagen()

        ' The old image is already released above, so returning here leaves no stale receipt on
        ' screen.
        If detalle Is Nothing OrElse detalle.Comprobantes.Count = 0 Then
            lblLectura.Text = "Esta conversacion no trae comprobantes."
            Return
        End If

        ' Only the first receipt of the conversation is displayed.
        Dim cmp = detalle.Comprobantes(0)
        ' Three lines: what was read (bank, account, amount), the date with reference and
        ' confidence, and the status with any review reason. Unread values show "?".
        lblLectura.Text = String.Join(vbCrLf, {
            "Leido: " & If(cmp.BancoLeido = "", "banco ?", cmp.BancoLeido) & "  ·  cuenta " & If(cmp.CuentaLeida = "", "?", cmp.CuentaLeida) & "  ·  " & cmp.ImporteLeido.ToString("C2"),
            "Fecha: " & If(cmp.FechaLeida.HasValue, cmp.FechaLeida.Value.ToString(FormatoPos.FormatoFecha), "?") & "  ·  ref " & If(cmp.ReferenciaLeida = "", "?", cmp.ReferenciaLeida) & "  ·  confianza " & cmp.Confianza.ToString("0") & "%",
            "Estado: " & cmp.Estado & If(cmp.MotivoRevision = "", "", "  (" & cmp.MotivoRevision & ")")})

        Try
            Dim datos = ClienteApi.ImagenComprobanteWhatsApp(cmp.Id)
            ' With no bytes, only the text is shown and comprobanteMostrado stays 0.
            If datos Is Nothing OrElse datos.Length = 0 Then Return
            ' The stream is left open with the image, as GDI+ needs it readable for the image's
            ' lifetime. Data that is not an image throws here, and the catch adds the note below.
            imgComprobante.Image = Image.FromStream(New System.IO.MemoryStream(datos))
            comprobanteMostrado = cmp.Id
        Catch
            lblLectura.Text &= vbCrLf & "(no se puede previsualizar este archivo)"
        End Try
    End Sub

    Private Sub MostrarVentana()
        ' A missing expiry date counts as closed, so replying is disabled until the server reports
        ' a future time.
        Dim abierta = detalle IsNot Nothing AndAlso detalle.VentanaVenceAt.HasValue AndAlso detalle.VentanaVenceAt.Value > DateTime.Now
        txtRespuesta.Enabled = abierta
        btnMandar.Enabled = abierta
        If abierta Then
            Dim falta = detalle.VentanaVenceAt.Value - DateTime.Now
            ' Hours are floored. For example, 5 h 40 min left shows "5 h mas", and 30 minutes left
            ' shows "0 h mas".
            lblVentana.Text = "Puedes escribir libremente " & CInt(Math.Floor(falta.TotalHours)) & " h mas (hasta " & detalle.VentanaVenceAt.Value.ToString("dd/MM HH:mm") & ")."
            lblVentana.ForeColor = System.Drawing.Color.DimGray
        Else
            lblVentana.Text = "Ventana de 24 horas cerrada: Meta solo acepta plantillas aprobadas hasta que el cliente vuelva a escribir."
            lblVentana.ForeColor = System.Drawing.Color.Firebrick
        End If
    End Sub

    ''' <summary>
    ''' Leaves the form in a state where no action except selecting a row does anything.
    ''' </summary>
    Private Sub LimpiarDetalle()
        detalle = Nothing
        lblCliente.Text = ""
        txtPlatica.Text = ""
        lblLectura.Text = ""
        lblVentana.Text = ""
        btnAsignar.Enabled = False
        txtRespuesta.Enabled = False
        btnMandar.Enabled = False
        LimpiarImagen()
    End Sub

    ''' <summary>
    ''' The image is detached before disposing so the PictureBox never paints a disposed image.
    ''' </summary>
    Private Sub LimpiarImagen()
        If imgComprobante.Image IsNot Nothing Then
            Dim viejo = imgComprobante.Image
            imgComprobante.Image = Nothing
            viejo.Dispose()
        End If
        comprobanteMostrado = 0
    End Sub

    Private Sub AtajoMandar(sender As Object, e As KeyEventArgs)
        ' Shift+Enter is left to the text box. SuppressKeyPress keeps the plain Enter from
        ' reaching it.
        If e.KeyCode = Keys.Enter AndAlso Not e.Shift Then
            e.SuppressKeyPress = True
            Contestar(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub Contestar(sender As Object, e As EventArgs)
        Dim tele = TelefonoElegido()
        ' Text that is only whitespace is ignored, and the trimmed text is what gets sent.
        If tele = "" OrElse txtRespuesta.Text.Trim() = "" Then Return
        Try
            Dim res = ClienteApi.ResponderConversacionWhatsApp(tele, txtRespuesta.Text.Trim())
            ' On a reported failure the typed reply is kept so it can be retried.
            If Not res.Exito Then
                MessageBox.Show(res.Mensaje, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            txtRespuesta.Clear()
            ' Reloading reselects the same phone, and the resulting detail reload shows the sent
            ' message.
            CargarLista()
        Catch ex As Exception
            MessageBox.Show("No se pudo mandar: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Atender(sender As Object, e As EventArgs)
        Dim tele = TelefonoElegido()
        If tele = "" Then Return
        Try
            ClienteApi.AtenderConversacionWhatsApp(tele)
            ' Reloads so the row reflects its new state with the current filters.
            CargarLista()
        Catch ex As Exception
            MessageBox.Show("No se pudo marcar: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Asignar(sender As Object, e As EventArgs)
        Dim tele = TelefonoElegido()
        If tele = "" Then Return
        ' Using disposes the search dialog after it closes, whatever the outcome.
        Using buscador = New BuscarClienteForm("", 0, False)
            If buscador.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Dim res = ClienteApi.AsignarClienteConversacionWhatsApp(tele, buscador.SelectedClienteId)
                ' The server message is shown either way, and the list is reloaded even when the
                ' assignment was rejected.
                MessageBox.Show(res.Mensaje, "WhatsApp", MessageBoxButtons.OK, If(res.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
                CargarLista()
            Catch ex As Exception
                MessageBox.Show("No se pudo asignar: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub
End Class

' Manages Telegram alert delivery from a form backed by an HTTP API: a bot section for the token
' and on/off switch, and a grid of destinations with one checkbox column per event. Leer fetches
' the bot config and then calls LeerDestinos, which rebuilds the grid. Each grid row keeps its DTO
' in Tag and its id in a hidden column, and edits in the grid post straight back to the API. The
' shared pintando flag tells CambioCasilla to ignore value changes that the code itself makes, so
' refilling or reverting the grid never posts a subscription.
Imports TELTAREL.Core.Infrastructure
Imports TELTAREL.Core.Infrastructure.Services
Imports System.Text.Json

Public Class TelegramAvisosForm

    ''' <summary>
    ''' Shape read from GET /api/telegram/config. It exposes only whether a token exists and the
    ''' bot's user name, never the token itself.
    ''' </summary>
    Private Class ConfigTelegramDTO
        Public Property Habilitado As Boolean
        Public Property TokenConfigurado As Boolean
        Public Property BotUsuario As String = ""
        Public Property Advertencia As String = ""
    End Class

    ''' <summary>
    ''' Body posted by Guardar. Token is the trimmed text box contents, so it is empty when the user
    ''' only toggles Habilitado.
    ''' </summary>
    Private Class GuardarConfigTelegramDTO
        Public Property Habilitado As Boolean
        Public Property Token As String = ""
    End Class

    Private Class DestinoNuevoTelegramDTO
        Public Property Nombre As String = ""
    End Class

    ''' <summary>
    ''' Body posted by CambioCasilla for one checkbox. This form always sends Umbral as 0.
    ''' </summary>
    Private Class SuscripcionTelegramDTO
        Public Property DestinoId As Integer
        Public Property EventoCodigo As String = ""
        Public Property Activo As Boolean
        Public Property Umbral As Decimal
    End Class

    Private Class RespuestaGuardarTelegram
        Public Property Exito As Boolean
        Public Property BotUsuario As String = ""
    End Class

    Private Class EventoTelegram
        Public Property Codigo As String
        Public Property Nombre As String
        Public Property Nota As String
    End Class

    ''' <summary>
    ''' Drives the grid. Each entry becomes a checkbox column named "ev_" plus Codigo, and
    ''' LeerDestinos and CambioCasilla rely on that prefix, so adding an entry here adds a column
    ''' with no other change.
    ''' </summary>
    Private Shared ReadOnly Eventos() As EventoTelegram = {
        New EventoTelegram With {.Codigo = "TES_CORTE_CAJA", .Nombre = "Cierre de caja",
                                 .Nota = "Cuanto se esperaba, cuanto se conto y la diferencia."},
        New EventoTelegram With {.Codigo = "TES_ARQUEO_DIFERENCIA", .Nombre = "Diferencia en el corte",
                                 .Nota = "Aparte del anterior: este es el que exige hacer algo hoy."}
    }

    Private config As ConfigTelegramDTO
    ''' <summary>
    ''' True while the code itself writes cell values. While it is set, CambioCasilla ignores the
    ''' change instead of posting it.
    ''' </summary>
    Private pintando As Boolean

    Public Sub New()
        Text = "Avisos por Telegram"
        Width = 1180
        Height = 760
        MinimumSize = New Size(900, 600)
        StartPosition = FormStartPosition.CenterParent

        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {
            .Text = "El canal hacia adentro: el corte de caja y las alertas le llegan al dueno y al supervisor, no al cliente. No cuesta por mensaje y no necesita plantilla aprobada.",
            .Left = 14, .Top = 10, .Width = 1130, .Height = 22, .ForeColor = SystemColors.GrayText,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        Dim gbBot As New GroupBox() With {
            .Text = "1. El bot", .Left = 14, .Top = 36, .Width = 1136, .Height = 176,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        gbBot.Controls.Add(New Label() With {
            .Text = "En Telegram busca @BotFather, mandale /newbot, ponle nombre, y pega aqui el token que te devuelve. Se guarda cifrado y no vuelve a salir de aqui.",
            .Left = 14, .Top = 22, .Width = 1100, .Height = 20, .ForeColor = SystemColors.GrayText,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })
        gbBot.Controls.Add(New Label() With {.Text = "Token del bot", .Left = 14, .Top = 52, .Width = 110})
        ' These controls are fields used across the class and are only positioned here.
        txtToken.SetBounds(128, 48, 520, 24)
        gbBot.Controls.Add(txtToken)
        chkHabilitado.Location = New Point(668, 51)
        gbBot.Controls.Add(chkHabilitado)
        lblBot.SetBounds(14, 82, 900, 22)
        lblBot.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
        gbBot.Controls.Add(lblBot)
        btnGuardar.SetBounds(14, 108, 140, 32)
        gbBot.Controls.Add(btnGuardar)
        lblAviso.SetBounds(166, 108, 950, 60)
        lblAviso.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gbBot.Controls.Add(lblAviso)
        AddHandler btnGuardar.Click, Sub() Guardar()
        Controls.Add(gbBot)

        Dim gbDest As New GroupBox() With {
            .Text = "2. A quien le llega", .Left = 14, .Top = 220, .Width = 1136, .Height = 488,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        gbDest.Controls.Add(New Label() With {
            .Text = "Un bot no le puede escribir a quien no lo haya iniciado. Por eso das de alta el destino aqui y le pasas su enlace: quien lo abra y toque Iniciar queda enganchado solo. Sirve igual para una persona que para un grupo.",
            .Left = 14, .Top = 22, .Width = 1100, .Height = 36, .ForeColor = SystemColors.GrayText,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        gbDest.Controls.Add(New Label() With {.Text = "Nombre del destino", .Left = 14, .Top = 68, .Width = 130})
        txtNombre.SetBounds(148, 64, 380, 24)
        gbDest.Controls.Add(txtNombre)
        btnAgregar.SetBounds(538, 61, 110, 30)
        gbDest.Controls.Add(btnAgregar)
        AddHandler btnAgregar.Click, Sub() Agregar()
        ' Enter in the name box adds the destination. SuppressKeyPress stops the key from also
        ' being handled as a key press by the text box.
        AddHandler txtNombre.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Agregar()
                                          End If
                                      End Sub

        Dim bPrint As New Button() With {
            .Text = "Imprimir", .Left = 960, .Top = 61, .Width = 76, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler bPrint.Click, Sub() Imprimir()
        gbDest.Controls.Add(bPrint)
        Dim bXls As New Button() With {
            .Text = "Excel", .Left = 1042, .Top = 61, .Width = 76, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler bXls.Click, Sub()
                                   ' Exports only when there are rows. The subtitle is the bot
                                   ' summary built by Filtro.
                                   If grid.Rows.Count > 0 Then
                                       ExportarGridExcel(grid, Text & " - Destinos", Filtro(), Nothing)
                                   End If
                               End Sub
        gbDest.Controls.Add(bXls)

        grid.SetBounds(14, 100, 1106, 372)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False

        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "nombre", .HeaderText = "Destino", .Width = 200, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "estado", .HeaderText = "Estado", .Width = 150, .ReadOnly = True})
        grid.Columns.Add(New DataGridViewLinkColumn() With {
            .Name = "enlace", .HeaderText = "Enlace para enganchar", .Width = 280,
            .ToolTipText = "Clic: lo abre y lo copia para mandarlo al celular de quien lo va a enganchar."})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "codigo", .HeaderText = "Codigo", .Width = 110, .ReadOnly = True})
        For Each ev In Eventos
            grid.Columns.Add(New DataGridViewCheckBoxColumn() With {
                .Name = "ev_" & ev.Codigo, .HeaderText = ev.Nombre, .Width = 110,
                .ToolTipText = ev.Nota})
        Next
        grid.Columns.Add(New DataGridViewButtonColumn() With {
            .Name = "probar", .HeaderText = "", .Width = 70})
        grid.Columns.Add(New DataGridViewButtonColumn() With {
            .Name = "quitar", .HeaderText = "", .Width = 70, .Text = "Quitar", .UseColumnTextForButtonValue = True})
        ' Holds the destination id. CambioCasilla uses it for the post, and LeerDestinos uses it
        ' to restore the selected row.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "id", .Visible = False})

        ' A checkbox normally stays in edit mode until the cell loses focus, which would delay
        ' CellValueChanged. Committing on the dirty event makes each click raise CambioCasilla at
        ' once.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                          If grid.IsCurrentCellDirty AndAlso TypeOf grid.CurrentCell Is DataGridViewCheckBoxCell Then
                                                              grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                          End If
                                                      End Sub
        AddHandler grid.CellValueChanged, AddressOf CambioCasilla
        AddHandler grid.CellContentClick, AddressOf ClicCelda

        gbDest.Controls.Add(grid)
        Controls.Add(gbDest)

        ' The second lambda reports pending user input: a typed token, a non-blank destination
        ' name, or a checkbox that differs from the loaded config.
        CambiosEnVivo.Vincular(
            Me,
            Sub() Leer(),
            Function() _
                txtToken.Text <> "" OrElse
                txtNombre.Text.Trim() <> "" OrElse
                (config IsNot Nothing AndAlso chkHabilitado.Checked <> config.Habilitado))
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Leer()
    End Sub

    Private Function Filtro() As String
        If config Is Nothing Then Return ""
        Return If(config.TokenConfigurado,
                  "Bot " & If(config.BotUsuario <> "", "@" & config.BotUsuario, "configurado"),
                  "Sin bot") & " - " & If(config.Habilitado, "mandando avisos", "apagado")
    End Function

    ''' <summary>
    ''' Shows a status line, green when ok and red otherwise. Nothing becomes empty text, which
    ''' clears the label.
    ''' </summary>
    Private Sub Avisar(texto As String, ok As Boolean)
        lblAviso.Text = If(texto, "")
        lblAviso.ForeColor = If(ok, Color.FromArgb(10, 125, 50), Color.FromArgb(180, 40, 30))
    End Sub

    ''' <summary>
    ''' Empties the token box first because the API never returns the token, so the box only ever
    ''' holds new input. A failed config read shows a message but still goes on to load the
    ''' destinations.
    ''' </summary>
    Private Sub Leer()
        txtToken.Text = ""
        Try
            config = ClienteApi.ApiGet(Of ConfigTelegramDTO)("/api/telegram/config")
            ' A null response becomes defaults, so later code can read config without null checks.
            If config Is Nothing Then config = New ConfigTelegramDTO()
            chkHabilitado.Checked = config.Habilitado
            lblBot.Text = If(config.TokenConfigurado,
                "Bot configurado" & If(config.BotUsuario <> "", ": @" & config.BotUsuario, "") & ".",
                "Todavia no hay bot.")
            ' Always passes False, so any server warning shows in red, and an empty warning clears
            ' the label.
            Avisar(config.Advertencia, False)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        LeerDestinos()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the API. If the fetch fails, the existing rows stay as they are.
    ''' </summary>
    Private Sub LeerDestinos()
        Dim lista As List(Of TelegramPos.DestinoDTO)
        Try
            lista = ClienteApi.ApiGet(Of List(Of TelegramPos.DestinoDTO))("/api/telegram/destinos")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If lista Is Nothing Then lista = New List(Of TelegramPos.DestinoDTO)()

        ' Keeps the selected destination's id so the same row can be selected again after
        ' Rows.Clear.
        Dim recordar As Object = If(grid.CurrentRow IsNot Nothing, grid.CurrentRow.Cells("id").Value, Nothing)
        pintando = True
        Try
            grid.Rows.Clear()
            For Each d In lista
                Dim i = grid.Rows.Add()
                Dim fila = grid.Rows(i)
                fila.Cells("nombre").Value = d.Nombre
                fila.Cells("id").Value = d.Id
                fila.Tag = d

                ' Three states: already linked (no link or code shown), link available, or no link
                ' because the bot token is missing, in which case only the code is shown.
                If d.Enganchado Then
                    fila.Cells("estado").Value = "Enganchado"
                    fila.Cells("estado").Style.ForeColor = Color.FromArgb(10, 125, 50)
                    fila.Cells("enlace").Value = ""
                    fila.Cells("codigo").Value = ""
                ElseIf Not String.IsNullOrEmpty(d.Enlace) Then
                    fila.Cells("estado").Value = "Falta engancharlo"
                    fila.Cells("enlace").Value = d.Enlace
                    fila.Cells("codigo").Value = d.CodigoEnganche
                Else
                    fila.Cells("estado").Value = "Falta el token del bot"
                    fila.Cells("estado").Style.ForeColor = SystemColors.GrayText
                    fila.Cells("enlace").Value = ""
                    fila.Cells("codigo").Value = d.CodigoEnganche
                End If

                For Each ev In Eventos
                    ' Checked when the destination's Eventos list contains this event code. A null
                    ' list leaves every box unchecked.
                    fila.Cells("ev_" & ev.Codigo).Value =
                        (d.Eventos IsNot Nothing AndAlso d.Eventos.Contains(ev.Codigo))
                    fila.Cells("ev_" & ev.Codigo).ToolTipText = ev.Nota
                Next

                ' The Probar button shows text only on linked rows. ClicCelda checks Enganchado
                ' again, since the empty button can still be clicked.
                fila.Cells("probar").Value = If(d.Enganchado, "Probar", "")
                If recordar IsNot Nothing AndAlso CInt(recordar) = d.Id Then
                    grid.CurrentCell = fila.Cells("nombre")
                End If
            Next
        Finally
            pintando = False
        End Try
        ConteoGrid.Mostrar(grid, False)
    End Sub

    ''' <summary>
    ''' Disables the button during the blocking post so it cannot be sent twice. Finally re-enables
    ''' it on both success and failure.
    ''' </summary>
    Private Sub Guardar()
        btnGuardar.Enabled = False
        Cursor = Cursors.WaitCursor
        Try
            Dim r = ClienteApi.ApiPost(Of RespuestaGuardarTelegram)("/api/telegram/config", New GuardarConfigTelegramDTO() With {
                .Habilitado = chkHabilitado.Checked, .Token = txtToken.Text.Trim()})
            ' Clears the token and calls Leer so the label and checkbox reflect what the server
            ' now holds. The warning checked below comes from that refreshed config.
            txtToken.Text = ""
            Leer()

            Dim txt = "Guardado" & If(r IsNot Nothing AndAlso r.BotUsuario <> "", " (@" & r.BotUsuario & ")." & "", ".")
            Dim adv = If(config IsNot Nothing, config.Advertencia, "")
            ' With no warning the result shows green. Otherwise the warning is appended and the
            ' whole line turns red.
            If String.IsNullOrEmpty(adv) Then
                Avisar(txt, True)
            Else
                Avisar(txt & " " & adv, False)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            btnGuardar.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a blank or whitespace-only name before calling the API. On success it clears the
    ''' box, which also clears the pending-input condition, and reloads only the destinations.
    ''' </summary>
    Private Sub Agregar()
        Dim nombre = txtNombre.Text.Trim()
        If nombre = "" Then
            MessageBox.Show(Me, "Ponle nombre al destino.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return
        End If

        Try
            ClienteApi.ApiPost(Of JsonDocument)("/api/telegram/destinos", New DestinoNuevoTelegramDTO() With {.Nombre = nombre})
            txtNombre.Text = ""
            LeerDestinos()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Posts one subscription change per checkbox click. It skips programmatic changes, header
    ''' cells and columns without the "ev_" prefix.
    ''' </summary>
    Private Sub CambioCasilla(sender As Object, e As DataGridViewCellEventArgs)
        If pintando OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim col = grid.Columns(e.ColumnIndex)
        If Not col.Name.StartsWith("ev_") Then Return

        Dim cel = grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
        ' A Nothing cell value is treated as unchecked.
        Dim activo = CBool(If(cel.Value, False))
        Try
            ClienteApi.ApiPost(Of JsonDocument)("/api/telegram/suscripcion", New SuscripcionTelegramDTO() With {
                .DestinoId = CInt(grid.Rows(e.RowIndex).Cells("id").Value),
                .EventoCodigo = col.Name.Substring(3), .Activo = activo, .Umbral = 0D})
        Catch ex As Exception
            ' If the post fails, the box is set back to its previous value with pintando raised,
            ' so the revert does not trigger another post.
            pintando = True
            Try
                cel.Value = Not activo
            Finally
                pintando = False
            End Try
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ClicCelda(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        ' Reads the DTO stored in Tag by LeerDestinos. Rows without one are ignored.
        Dim d = TryCast(grid.Rows(e.RowIndex).Tag, TelegramPos.DestinoDTO)
        If d Is Nothing Then Return

        Select Case grid.Columns(e.ColumnIndex).Name
            Case "enlace" : AbrirEnlace(d)
            Case "probar" : If d.Enganchado Then Probar(d)
            Case "quitar" : Quitar(d)
        End Select
    End Sub

    Private Sub AbrirEnlace(d As TelegramPos.DestinoDTO)
        If String.IsNullOrEmpty(d.Enlace) Then Return
        ' A clipboard failure is swallowed so that opening the link is still attempted.
        Try : Clipboard.SetText(d.Enlace) : Catch : End Try
        Try
            ' UseShellExecute lets the operating system pick the handler for the link. If that
            ' fails, the user is told the link was copied.
            Process.Start(New ProcessStartInfo(d.Enlace) With {.UseShellExecute = True})
            Avisar("Enlace de «" & d.Nombre & "» abierto y copiado: mandaselo a quien lo va a enganchar (codigo " &
                   d.CodigoEnganche & ").", True)
        Catch ex As Exception
            Avisar("Enlace de «" & d.Nombre & "» copiado; no se pudo abrir aqui: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Probar(d As TelegramPos.DestinoDTO)
        Cursor = Cursors.WaitCursor
        ' Disables the grid during the blocking test post so no other row action can start in the
        ' meantime.
        grid.Enabled = False
        Try
            ClienteApi.ApiPost(Of JsonDocument)("/api/telegram/probar/" & d.Id, New Object())
            Avisar("Mensaje mandado a «" & d.Nombre & "». Revisa el chat.", True)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            grid.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Quitar(d As TelegramPos.DestinoDTO)
        ' Acts only on an explicit Yes. Closing the dialog or choosing No does nothing.
        If MessageBox.Show(Me,
                "¿Quitar el destino «" & d.Nombre & "»? Deja de recibir todos los avisos; " &
                "para volver a recibirlos hay que darlo de alta y engancharlo otra vez.",
                Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' Reloads only on success. On failure the row stays, and the error message shows the
            ' exception text.
            ClienteApi.ApiPost(Of JsonDocument)("/api/telegram/destinos/" & d.Id & "/eliminar", New Object())
            LeerDestinos()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the currently visible button columns for printing and restores exactly those in
    ''' Finally. Columns that were already hidden stay hidden even if printing throws.
    ''' </summary>
    Private Sub Imprimir()
        If grid.Rows.Count = 0 Then Return
        Dim botones = grid.Columns.OfType(Of DataGridViewButtonColumn)() _
                        .Where(Function(c) c.Visible).ToList()
        Try
            For Each c In botones
                c.Visible = False
            Next
            ImprimirGrid(grid, Text & " - Destinos", Filtro(), Nothing, Nothing)
        Finally
            For Each c In botones
                c.Visible = True
            Next
        End Try
    End Sub

End Class

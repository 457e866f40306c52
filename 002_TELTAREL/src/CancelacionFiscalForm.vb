''' <summary>
''' Cancelación ante el SAT de un documento timbrado, en una sola hoja:
''' muestra la ficha, lo ligado y las cancelaciones pedidas. Para el motivo 01
''' busca sola las candidatas a SUSTITUTA y verifica la elegida antes de cancelar.
''' Motivos y reglas del SAT: CancelacionFiscalPos.
''' </summary>
Public Class CancelacionFiscalForm

    ''' <summary>
    ''' Identifies the document in every ClienteApi call (ficha, candidates, verification and
    ''' cancellation), so it is fixed at construction and never changes while the dialog is open.
    ''' </summary>
    Private ReadOnly tipo As String
    Private ReadOnly id As Long
    ''' <summary>
    ''' Set by Cargar once the form is shown; Pintar, Verificar and the button captions read it, so
    ''' none of them may run before Cargar succeeds.
    ''' </summary>
    Private f As FichaCancelacionDTO
    ''' <summary>
    ''' Holds the last verification only while it says Valido; a UUID edit or a failed check clears
    ''' it, and Cancelar01 does nothing while it is Nothing.
    ''' </summary>
    Private sustitutoValido As SustitutoCancelacionDTO
    ''' <summary>
    ''' Makes the candidate search run at most once per dialog, even when that search fails.
    ''' </summary>
    Private candidatosCargados As Boolean

    ''' <summary>
    ''' Stays Nothing unless Ejecutar got an answer from the server; Pedir returns it to the caller.
    ''' </summary>
    Public Property Resultado() As ResultadoCancelacionFiscalDTO

    Public Sub New(tipo As String, id As Long, Optional uuidSustituto As String = "")
        Me.tipo = tipo
        Me.id = id
        Text = "Cancelar ante el SAT"
        Width = 900
        Height = 820
        MinimumSize = New Size(640, 420)
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(raiz)
        TemaVisual.AplicarTema(Me)
        ' Turning Nothing into an empty string lets Pintar test for a prefilled UUID with a plain
        ' comparison against "".
        txtUuid.Text = If(uuidSustituto, "")
        ' Loading waits for Shown, so the wait cursor and any error box appear over the visible
        ' form, and Close can end it from there.
        AddHandler Shown, Sub() Cargar()
    End Sub

    ''' <summary>
    ''' Abre el diálogo de cancelación para el documento (tipo, id). Si viene
    ''' `uuidSustituto`, pre-llena el sustituto del 01 y se revisa al abrir.
    ''' Devuelve el resultado, o Nothing si no se canceló.
    ''' </summary>
    Public Shared Function Pedir(owner As IWin32Window, tipo As String, id As Long,
            Optional uuidSustituto As String = "") As ResultadoCancelacionFiscalDTO
        ' The result is read before Using disposes the form, so it survives the dialog.
        Using dlg As New CancelacionFiscalForm(tipo, id, uuidSustituto)
            dlg.ShowDialog(owner)
            Return dlg.Resultado
        End Using
    End Function

    ''' <summary>
    ''' On a read error it warns and closes before Pintar, leaving Resultado as Nothing; Finally
    ''' still restores the cursor on that early Return.
    ''' </summary>
    Private Sub Cargar()
        Try
            Cursor = Cursors.WaitCursor
            f = ClienteApi.CancelacionFiscalFicha(tipo, id)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer el documento: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Close()
            Return
        Finally
            Cursor = Cursors.Default
        End Try
        Pintar()
    End Sub

    ''' <summary>
    ''' Rebuilds the sheet from scratch on every call; the order of the Add calls is the order shown
    ''' on screen, top to bottom.
    ''' </summary>
    Private Sub Pintar()
        raiz.SuspendLayout()
        raiz.Controls.Clear()
        Text = "Cancelar ante el SAT · " & f.Clase & " " & f.Folio

        raiz.Controls.Add(Titulo(f.Clase.ToUpperInvariant() & "  " & f.Folio, 13))
        raiz.Controls.Add(Renglon("Receptor",
            f.Receptor & If(f.ReceptorRfc <> "", "  (" & f.ReceptorRfc & ")", "")))
        raiz.Controls.Add(Renglon("Total", FormatoPos.MonedaConSigno(f.Total)))
        raiz.Controls.Add(Renglon("UUID", f.Uuid))
        If f.FechaTimbrado.HasValue Then _
            raiz.Controls.Add(Renglon("Timbrado", f.FechaTimbrado.Value.ToString("dd/MM/yyyy HH:mm")))
        raiz.Controls.Add(Renglon("Estatus", EstatusTexto(f.Estatus)))

        ' Lo que tiene ligado: si se cancela, sufre (nada se borra, sólo se marca).
        If f.Ligados.Count > 0 Then
            raiz.Controls.Add(Titulo("Lo que tiene ligado", 10))
            For Each ligado In f.Ligados
                raiz.Controls.Add(New Label() With {.AutoSize = True,
                    .MaximumSize = New Size(840, 0), .Text = "•  " & ligado.Que & " " &
                        ligado.Folio & " — " & ligado.Efecto})
            Next
        End If

        raiz.Controls.Add(New Label() With {.AutoSize = True, .MaximumSize = New Size(840, 0),
            .Padding = New Padding(0, 8, 0, 8), .Font = New Font(Font, FontStyle.Italic),
            .Text = f.AlCancelar})

        If f.Historial.Count > 0 Then
            raiz.Controls.Add(Titulo("Cancelaciones pedidas", 10))
            For Each m In f.Historial
                raiz.Controls.Add(New Label() With {.AutoSize = True,
                    .Text = m.Fecha.ToString("dd/MM/yyyy HH:mm") & "  ·  motivo " & m.Motivo &
                        If(m.UuidSustitucion <> "", " (sustituido por " & m.UuidSustitucion & ")", "") &
                        "  ·  " & EstatusTexto(m.Estatus) &
                        If(m.Usuario <> "", "  ·  " & m.Usuario, "")})
            Next
        End If

        ' The three branches exclude each other: a pending request gets a single retry button, a
        ' non-cancelable document gets its reason in red, and any other document gets one button
        ' per SAT motive.
        If f.Pendiente Then
            ' Ya había pedido una cancelación que quedó en trámite (el SAT —o el
            ' receptor— no la había procesado). Se deja intentar otra vez.
            raiz.Controls.Add(Titulo("La cancelación está PENDIENTE: el receptor tiene 72 horas " &
                "para aceptarla", 10))
            ' The retry sends the same motive and substitute UUID that were stored with the
            ' pending request, so no new choice is asked for.
            Dim reintentar = Boton("Revisar con el SAT cómo quedó (motivo " & f.MotivoPendiente & ")",
                Sub() Ejecutar(f.MotivoPendiente, f.UuidSustitucionPendiente))
            raiz.Controls.Add(reintentar)
        ElseIf Not f.Cancelable Then
            raiz.Controls.Add(New Label() With {.AutoSize = True, .MaximumSize = New Size(840, 0),
                .ForeColor = Color.Firebrick, .Padding = New Padding(0, 8, 0, 0),
                .Text = f.NoCancelable})
        Else
            raiz.Controls.Add(Titulo("Motivo de la cancelación (tocar uno CANCELA)", 10))
            ' Each entry is read by position: 0 is the code, 1 the short name for the button, 2
            ' the description shown in grey beneath it.
            For Each motivoSat In CancelacionFiscalPos.MotivosSat
                ' Because it is declared inside the loop body, each lambda below captures its own
                ' motive rather than the last one.
                Dim motivo = motivoSat(0)
                ' 01: se abre la búsqueda de la sustituta. Del resto: toque = cancelar.
                Dim t As String = If(motivo = "01",
                    "01 · " & motivoSat(1) & "  →  verificar el CFDI que la sustituye…",
                    "Cancelar " & f.Clase.ToUpperInvariant() & " " & f.Folio & "  ·  " &
                    motivo & " " & motivoSat(1))
                ' Me. is needed because the local named boton hides the Boton method, as Visual
                ' Basic names ignore case.
                Dim boton = Me.Boton(t,
                    If(motivo = "01", Sub() MostrarSustituto(),
                    Sub() Ejecutar(motivo, "")))
                raiz.Controls.Add(boton)
                raiz.Controls.Add(New Label() With {.AutoSize = True, .MaximumSize = New Size(840, 0),
                    .ForeColor = SystemColors.GrayText, .Padding = New Padding(18, 0, 0, 6),
                    .Text = motivoSat(2)})
                ' The substitute panel goes right after the 01 description, so it opens under that
                ' button.
                If motivo = "01" Then raiz.Controls.Add(pnlSustituto)
            Next
            ' Runs after the loop: the panel is already placed, and this fills it and wires its
            ' events.
            ArmarSustituto()
        End If

        raiz.ResumeLayout()
        ' Si entró ya con un UUID, revísalo.
        If txtUuid.Text <> "" AndAlso f.Cancelable Then
            MostrarSustituto()
            Verificar()
        End If
    End Sub

    ''' <summary>
    ''' Prepara el panel del sustituto (eventos, columnas, fila y botón) y lo deja
    ''' colgado del renglón del 01, oculto: MostrarSustituto lo muestra.
    ''' </summary>
    Private Sub ArmarSustituto()
        ' raiz.Controls.Clear in Pintar does not empty this panel, so it is cleared here before
        ' being filled again.
        pnlSustituto.Controls.Clear()
        pnlSustituto.Padding = New Padding(18, 0, 0, 8)
        pnlSustituto.Controls.Add(New Label() With {.AutoSize = True,
            .Text = "Elige el CFDI que la sustituye (★ = ya trae la relación 04 hacia esta):"})

        ' Removing before adding keeps exactly one Click handler however many times this runs;
        ' removing a handler that is not attached does nothing.
        RemoveHandler lstCandidatos.Click, AddressOf ElegirCandidato
        AddHandler lstCandidatos.Click, AddressOf ElegirCandidato
        ' The six columns are created only once and line up with the six subitems built in
        ' MostrarSustituto: star, document, receiver, total, stamp date and UUID.
        If lstCandidatos.Columns.Count = 0 Then
            lstCandidatos.Columns.Add("", 26)
            lstCandidatos.Columns.Add("Documento", 170)
            lstCandidatos.Columns.Add("Receptor", 200)
            lstCandidatos.Columns.Add("Total", 90, HorizontalAlignment.Right)
            lstCandidatos.Columns.Add("Timbrado", 115)
            lstCandidatos.Columns.Add("UUID", 155)
        End If

        pnlSustituto.Controls.Add(lstCandidatos)
        pnlSustituto.Controls.Add(lblSinCandidatos)

        Dim fila As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}
        fila.Controls.Add(New Label() With {.AutoSize = True,
            .Text = "O, si se timbró fuera, su UUID:", .Padding = New Padding(0, 6, 4, 0)})
        fila.Controls.Add(txtUuid)
        Dim btnVerificar As New Button() With {.Text = "Verificar", .AutoSize = True,
            .Padding = New Padding(10, 2, 10, 2)}
        AddHandler btnVerificar.Click, Sub() Verificar()
        fila.Controls.Add(btnVerificar)
        pnlSustituto.Controls.Add(fila)

        pnlSustituto.Controls.Add(lblRevision)
        ' Same remove-then-add pattern, so one click cancels only once.
        RemoveHandler btnCancelar01.Click, AddressOf Cancelar01
        AddHandler btnCancelar01.Click, AddressOf Cancelar01
        ' Provisional caption; a valid Verificar appends the substitute's folio.
        btnCancelar01.Text = "Cancelar " & f.Clase.ToUpperInvariant() & " " & f.Folio & "  ·  01 sustituida por…"
        pnlSustituto.Controls.Add(btnCancelar01)

        ' Al editar el UUID se invalida la revisión y se apaga el botón.
        AddHandler txtUuid.TextChanged, Sub()
                                            btnCancelar01.Enabled = False
                                            sustitutoValido = Nothing
                                        End Sub
    End Sub

    ''' <summary>
    ''' Muestra la búsqueda de la sustituta y la hace sola la primera vez: la
    ''' candidata vive aquí, no en un botón extra. Sólo si no hay vigente que la
    ''' reemplace el UUID es a mano (timbrada fuera).
    ''' </summary>
    Private Sub MostrarSustituto()
        pnlSustituto.Visible = True
        If Not candidatosCargados Then
            ' The flag is raised before the call, so a failed search is not retried when the panel
            ' is shown again.
            candidatosCargados = True
            Try
                Cursor = Cursors.WaitCursor
                Dim lista = ClienteApi.CancelacionFiscalSustitutos(tipo, id)
                lstCandidatos.Items.Clear()
                For Each c In lista
                    ' Tag: el candidato, para leerlo al elegir.
                    lstCandidatos.Items.Add(New ListViewItem(New String() {
                        If(c.Relacionado, "★", ""),
                        c.Clase & " " & c.Folio,
                        c.Receptor,
                        FormatoPos.MonedaConSigno(c.Total),
                        If(c.Fecha.HasValue, c.Fecha.Value.ToString("dd/MM/yyyy HH:mm"), ""),
                        c.Uuid}) With {.Tag = c})
                Next
                ' Exactly one of the two is visible: the message when the list is empty, the list
                ' otherwise.
                lblSinCandidatos.Visible = lista.Count = 0
                lstCandidatos.Visible = lista.Count > 0
                ' La ya ligada con 04 (★) va arriba y seleccionada.
                If lista.Count > 0 AndAlso lista(0).Relacionado Then
                    lstCandidatos.Items(0).Selected = True
                    ' Calling the handler directly works because it reads only the current
                    ' selection, never sender or e.
                    ElegirCandidato(Nothing, EventArgs.Empty)
                End If
            Catch ex As Exception
                lblSinCandidatos.Text = "No se pudieron buscar los sustitutos: " & ex.Message
                lblSinCandidatos.Visible = True
                lstCandidatos.Visible = False
            Finally
                Cursor = Cursors.Default
            End Try
        End If
        ' Focus goes to the list when it has candidates, otherwise to the UUID box for typing by
        ' hand.
        If lstCandidatos.Visible Then lstCandidatos.Focus() Else txtUuid.Focus()
    End Sub

    ''' <summary>Al elegir: explaya en el UUID y revisa enseguida, sin un botón más.</summary>
    Private Sub ElegirCandidato(sender As Object, e As EventArgs)
        ' A click that leaves nothing selected is ignored.
        If lstCandidatos.SelectedItems.Count = 0 Then Return
        ' The Tag holds the candidate object stored when the list was filled.
        Dim c = DirectCast(lstCandidatos.SelectedItems(0).Tag, CandidatoSustitutoDTO)
        txtUuid.Text = c.Uuid
        Verificar()
    End Sub

    ''' <summary>
    ''' El contraste: lo que se cancela y lo que lo sustituye, lado a lado, y
    ''' todos los problemas a la vez. En monoespaciada para que el contraste
    ''' se lea a golpe de vista.
    ''' </summary>
    Private Sub Verificar()
        Try
            Cursor = Cursors.WaitCursor
            ' The UUID is trimmed but still sent when empty; the server reply decides what is
            ' wrong.
            Dim s = ClienteApi.CancelacionFiscalVerificarSustituto(tipo, id, txtUuid.Text.Trim())
            Dim m As New System.Text.StringBuilder()
            ' The side-by-side table appears only when the UUID was found; otherwise only the
            ' bullet lists below are shown.
            If s.Encontrado Then
                m.AppendLine("                     SE CANCELA" &
                    "                                   LO SUSTITUYE")
                ' PadRight(45) starts the second column at the same offset on every row; with a
                ' monospaced font, "FACTURA 123" gets 34 spaces after it.
                m.AppendLine("Documento:   " & (f.Clase & " " & f.Folio).PadRight(45) &
                    s.Clase & " " & s.Folio)
                ' Corto limits each side to 43 characters, so PadRight(45) always leaves at least
                ' two spaces between the columns.
                m.AppendLine("Receptor:    " & Corto(f.Receptor & " " & f.ReceptorRfc, 45).PadRight(45) &
                    Corto(s.Receptor & " " & s.ReceptorRfc, 45))
                m.AppendLine("Total:       " & FormatoPos.MonedaConSigno(f.Total).PadRight(45) &
                    FormatoPos.MonedaConSigno(s.Total))
                ' A Nullable date with no value formats as an empty string here, so the column
                ' stays aligned.
                m.AppendLine("Timbrado:    " & $"{f.FechaTimbrado:dd/MM/yyyy HH:mm}".PadRight(45) &
                    $"{s.Fecha:dd/MM/yyyy HH:mm}")
                m.AppendLine("Estatus:     " & EstatusTexto(f.Estatus).PadRight(45) &
                    EstatusTexto(s.Estatus))
                m.AppendLine()
            End If
            ' Passed checks, warnings and problems are listed together in that order, so every
            ' issue shows at once.
            For Each b In s.Bien : m.AppendLine("✔ " & b) : Next
            For Each a In s.Avisos : m.AppendLine("• " & a) : Next
            For Each p In s.Problemas : m.AppendLine("✘ " & p) : Next
            lblRevision.Font = New Font(FontFamily.GenericMonospace, 9)
            lblRevision.ForeColor = If(s.Valido, Color.DarkGreen, Color.Firebrick)
            lblRevision.Text = m.ToString()
            ' Only a valid reply is kept, which is what later enables Cancelar01.
            sustitutoValido = If(s.Valido, s, Nothing)
            btnCancelar01.Enabled = s.Valido
            If s.Valido Then _
                btnCancelar01.Text = "Cancelar " & f.Clase.ToUpperInvariant() & " " & f.Folio &
                "  ·  01 sustituida por " & s.Folio
        Catch ex As Exception
            lblRevision.ForeColor = Color.Firebrick
            lblRevision.Text = "No se pudo verificar: " & ex.Message
            btnCancelar01.Enabled = False
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Cancelar01(sender As Object, e As EventArgs)
        ' Guards against a click arriving after an edit has cleared the verification.
        If sustitutoValido Is Nothing Then Return
        Ejecutar("01", sustitutoValido.Uuid)
    End Sub

    Private Sub Ejecutar(motivo As String, uuidSust As String)
        Try
            Cursor = Cursors.WaitCursor
            ' El traspaso/venta pide autorización (ficha) antes de cancelar;
            ' los demás tipos van sin ella.
            Dim r As ResultadoCancelacionFiscalDTO
            ' A case-insensitive "VENTA" sends the cancel through AutorizacionDinero.ConFicha,
            ' which supplies the fc argument; every other type passes Nothing.
            If String.Equals(tipo, "VENTA", StringComparison.OrdinalIgnoreCase) Then
                r = AutorizacionDinero.ConFicha(Function(fc) _
                    ClienteApi.CancelacionFiscalCancelar(tipo, id, motivo, uuidSust, fc))
            Else
                r = ClienteApi.CancelacionFiscalCancelar(tipo, id, motivo, uuidSust, Nothing)
            End If
            ' Any server reply closes the dialog with OK, even one that is not CANCELADO; that
            ' case only gets a warning icon instead of an information icon.
            Resultado = r
            MessageBox.Show(Me, r.Mensaje, Text, MessageBoxButtons.OK,
                If(r.Estatus = "CANCELADO", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            DialogResult = DialogResult.OK
            Close()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' An OperationCanceledException is swallowed silently, while other errors are
            ' reported; in both cases the dialog stays open and Resultado is unchanged.
            MessageBox.Show(Me, "No se canceló: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Function Titulo(t As String, tam As Single) As Label
        Return New Label() With {.AutoSize = True, .MaximumSize = New Size(840, 0),
            .Text = t, .Font = New Font(Font.FontFamily, tam, FontStyle.Bold),
            .Padding = New Padding(0, 10, 0, 4)}
    End Function

    ''' <summary>
    ''' The value sits in a read-only, borderless TextBox so it can be selected and copied without
    ''' being edited; the local f hides the field f.
    ''' </summary>
    Private Function Renglon(etq As String, valor As String) As Control
        Dim f As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False,
            .Margin = New Padding(0)}
        f.Controls.Add(New Label() With {.AutoSize = False, .Width = 90,
            .Text = etq & ":", .ForeColor = SystemColors.GrayText,
            .Padding = New Padding(0, 2, 0, 0)})
        f.Controls.Add(New TextBox() With {.Text = valor, .ReadOnly = True,
            .BorderStyle = BorderStyle.None, .Width = 700, .TabStop = False})
        Return f
    End Function

    ''' <summary>
    ''' The 520-pixel minimum width keeps the motive buttons the same width even when their captions
    ''' are short.
    ''' </summary>
    Private Function Boton(t As String, accion As Action) As Button
        Dim b As New Button() With {.Text = t, .AutoSize = True, .Padding = New Padding(10, 4, 10, 4),
            .TextAlign = ContentAlignment.MiddleLeft, .MinimumSize = New Size(520, 0)}
        AddHandler b.Click, Sub() accion()
        Return b
    End Function

    ''' <summary>
    ''' Nothing and "" both read as "Sin timbrar"; unknown codes are shown as they come.
    ''' </summary>
    Private Shared Function EstatusTexto(e As String) As String
        Select Case If(e, "")
            Case "TIMBRADO" : Return "Vigente (timbrado)"
            Case "CANCELADO" : Return "Cancelado ante el SAT"
            Case "CANCELACION_PENDIENTE" : Return "Cancelación pendiente (72 h)"
            Case "RECHAZADA" : Return "El receptor rechazó la cancelación"
            Case "" : Return "Sin timbrar"
            Case Else : Return e
        End Select
    End Function

    ''' <summary>
    ''' With n = 45, text of up to 43 characters is kept, and longer text becomes its first 42
    ''' characters plus "…", which is also 43.
    ''' </summary>
    Private Shared Function Corto(s As String, n As Integer) As String
        s = If(s, "").Trim()
        Return If(s.Length <= n - 2, s, s.Substring(0, n - 3) & "…")
    End Function
End Class

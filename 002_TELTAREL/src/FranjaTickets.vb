' Franja de tickets abiertos: fichas (nombre y total, con una X para
' descartar) pegadas abajo de la venta, para guardar ventas sin
' cobrarlas y retomarlas despues para cobrarlas. Se alimenta de
' IVentaConTickets (la venta tal cual esta SIN cobrar). Dos fuentes: la
' memoria de esta caja o el servidor de la sucursal. Siempre se ve el
' boton de Guardar; las fichas que no caben a lo ancho van a un boton
' "▸ N más" que las abre en un menu (no se pierden). En memoria la X
' pide confirmacion; en servidor pide el motivo (queda en la bitacora).
Public Class FranjaTickets
    Inherits FlowLayoutPanel

    ''' <summary>
    ''' Width of each discard X; Pintar counts it, plus its 3 px right margin, when deciding what
    ''' fits.
    ''' </summary>
    Private Const AnchoX As Integer = 34
    ' Ancho que se reserva para el boton "▸ N más".
    Private Const AnchoMas As Integer = 96

    Private _host As IVentaConTickets
    Private _enMemoria As Boolean

    ' Siempre visible, siempre primer lugar.
    Private ReadOnly btnGuardar As New Button With {.UseMnemonic = False}

    Private ReadOnly memoria As New List(Of TicketEnMemoria)
    Private enServidor As New List(Of TicketAbiertoDTO)
    Private errorServidor As String = ""
    ' El id que tiene EN PANTALLA cuando viene de retomarlo; nothing si
    ' la venta no viene de un ticket abierto.
    Private _enPantallaId As Long?
    Private _enPantallaNombre As String = ""
    Private consecutivoMemoria As Integer = 0

    Private ReadOnly ayuda As New ToolTip()
    Private _anchoPintado As Integer = -1
    ' Fuente comun de los botones de la franja; se rehace solo si cambia TamanoFuente.
    Private _fuente As Font

    Private _TextoGuardar As String = "Guardar ticket"
    Public Property TextoGuardar As String
        Get
            Return _TextoGuardar
        End Get
        Set(value As String)
            _TextoGuardar = value
        End Set
    End Property

    ' <Enviar>: guarda la venta en pantalla enviandola al surtidor
    ' indicado. Regresa el id del ticket guardado (0 si no se guardo).
    Public Function Enviar(surtidorId As Integer) As Long
        ' Set before Guardar and cleared in Finally, so a later plain Guardar (button click) never
        ' inherits a pump or Enviado = True.
        _surtidorDelEnvio = surtidorId
        ' Reset because only a successful server save writes it. Memory mode and an empty sale
        ' return True without touching it, so Enviar returns 0 for them.
        _ultimoGuardadoId = 0
        Try
            If Not Guardar() Then Return 0
        Finally
            _surtidorDelEnvio = Nothing
        End Try
        Return _ultimoGuardadoId
    End Function

    Private _surtidorDelEnvio As Integer?
    Private _ultimoGuardadoId As Long

    Private _TamanoFuente As Single = 10
    Public Property TamanoFuente As Single
        Get
            Return _TamanoFuente
        End Get
        Set(value As Single)
            _TamanoFuente = value
        End Set
    End Property

    Private _AltoBoton As Integer = 36
    Public Property AltoBoton As Integer
        Get
            Return _AltoBoton
        End Get
        Set(value As Integer)
            _AltoBoton = value
        End Set
    End Property

    Private Shared ReadOnly ColorNormal As Color = Color.FromArgb(238, 244, 251)
    Private Shared ReadOnly ColorMuchos As Color = Color.FromArgb(255, 236, 179)
    Private Shared ReadOnly ColorEnPantalla As Color = Color.FromArgb(222, 245, 231)
    Private Shared ReadOnly ColorBorde As Color = Color.FromArgb(44, 123, 229)
    Private Shared ReadOnly ColorTexto As Color = Color.FromArgb(23, 42, 74)

    Private Class Ficha
        Public Texto As String
        Public Ayuda As String   ' tooltip
        Public Disponible As Boolean = True
        Public EnPantalla As Boolean
        Public AlTocar As Action
        Public AlDescartar As Action
        Public AlMenu As Action(Of Control)
    End Class

    ''' <summary>
    ''' WrapContents is off so everything stays on one row. Pintar handles overflow by moving chips
    ''' to the "▸ N más" menu.
    ''' </summary>
    Public Sub New()
        FlowDirection = FlowDirection.LeftToRight
        WrapContents = False
        AutoScroll = False
        Margin = New Padding(0)
        Padding = New Padding(2, 3, 2, 0)
        BackColor = ColorNormal

        AddHandler btnGuardar.Click, Sub() Guardar()
    End Sub

    ' <Iniciar>: el modo de la caja se conoce hasta que carga su config.
    Public Sub Iniciar(host As IVentaConTickets, modoTickets As String)
        _host = host
        ' Nothing or any value other than "MEMORIA" (any case) means server mode.
        _enMemoria = String.Equals(If(modoTickets, ""), "MEMORIA", StringComparison.OrdinalIgnoreCase)
        Refrescar()
    End Sub

    Public ReadOnly Property EnMemoria As Boolean
        Get
            Return _enMemoria
        End Get
    End Property

    ' <TicketParaCobro>: el id que tiene la venta en pantalla -- solo
    ' aplica en modo servidor. En memoria nada.
    Public ReadOnly Property TicketParaCobro As Long?
        Get
            ' In memory mode there is no server ticket to close on payment, even after resuming
            ' one.
            Return If(_enMemoria, Nothing, _enPantallaId)
        End Get
    End Property

    ' <PendientesEnMemoria>: cuantos tickets hay guardados en la memoria
    ' de esta caja (modo memoria) -- avisa al cerrar turno que no se
    ' pierdan.
    Public ReadOnly Property PendientesEnMemoria As Integer
        Get
            Return If(_enMemoria, memoria.Count, 0)
        End Get
    End Property

    ' <CarritoQuedoVacio>: la caja dejo la venta en pantalla en cero sin
    ' cobrarla: ya no hay ticket en pantalla. Nada se guarda.
    Public Sub CarritoQuedoVacio()
        ' In memory mode a resumed ticket was already taken out of memoria, so once its name is
        ' cleared it exists nowhere.
        Dim quedoGuardado As Boolean = _enPantallaNombre <> ""
        _enPantallaNombre = ""
        ' Server mode: once the id is dropped, the ticket needs a fresh listing to stop showing as
        ' "en pantalla".
        If _enPantallaId.HasValue Then
            _enPantallaId = Nothing
            Refrescar()
            Exit Sub
        End If
        If quedoGuardado Then Pintar()   ' que se borre el nombre de pantalla
    End Sub

    ' <VentaCobrada>: la caja cobro la venta en pantalla -- se cerro el
    ' ticket con ese cobro y ya no queda nada que retomar.
    Public Sub VentaCobrada()
        _enPantallaId = Nothing
        _enPantallaNombre = ""
        Refrescar()
    End Sub

    ' <Refrescar>: arma y muestra las fichas. En servidor las consulta
    ' de nuevo; en memoria solo repinta.
    Public Sub Refrescar()
        If _host Is Nothing Then Exit Sub

        If Not _enMemoria Then
            errorServidor = ""
            ' A value of 0 or less means the till has no open shift. The list is emptied rather
            ' than queried.
            If _host.CajaSesionIdTickets <= 0 Then
                ' Caja sin turno: no hay guardados que consultar.
                enServidor = New List(Of TicketAbiertoDTO)
            Else
                Try
                    enServidor = ClienteApi.ListarTicketsAbiertos(Sesion.SucursalPrincipalID, _host.CajaSesionIdTickets)
                Catch ex As Exception
                    ' Se puede operar sin ellos: el aviso no estorba --
                    ' "toca para volver a intentar".
                    enServidor = New List(Of TicketAbiertoDTO)
                    ' Non-empty errorServidor makes Fichas show a warning chip that calls
                    ' Refrescar when touched.
                    errorServidor = ex.Message
                End Try
            End If
        End If

        Pintar()
    End Sub

    ' <Guardar>: sube la venta que hay en pantalla a los tickets
    ' abiertos y despeja la caja para el siguiente cliente. Regresa
    ' False solo si fallo el guardado en el servidor (la venta se
    ' queda donde estaba).
    Public Function Guardar() As Boolean
        If _host Is Nothing Then Return False

        If _enMemoria Then
            Dim foto = _host.FotoLocal()
            ' Nothing to save still counts as success, so callers such as the resume methods carry
            ' on.
            If foto Is Nothing Then Return True

            ' A resumed ticket keeps its name. Only an unnamed sale gets a number, e.g. the first
            ' two become "Ticket 1" and "Ticket 2". The counter never goes back, so numbers are
            ' not reused while this control lives.
            If _enPantallaNombre <> "" Then
                foto.Nombre = _enPantallaNombre
            ElseIf String.IsNullOrWhiteSpace(foto.Nombre) Then
                consecutivoMemoria += 1
                foto.Nombre = "Ticket " & consecutivoMemoria
            End If
            foto.Guardado = Date.Now
            memoria.Add(foto)
            ' The sale is now a chip in memoria, so it is no longer "en pantalla".
            _enPantallaNombre = ""

            _host.LimpiarVentaSinCobrar()
            Pintar()
            Return True
        End If

        Dim req As GuardarTicketAbiertoRequestDTO = _host.TicketParaGuardar()
        If req Is Nothing Then Return True

        ' Si la venta esta cargada desde un ticket abierto se SOBREESCRIBE
        ' ese mismo ticket; si es una venta nueva, se crea uno.
        req.Id = _enPantallaId
        ' The server gets the id of the ticket on screen, or Nothing to create a new one.
        req.CajaSesionId = _host.CajaSesionIdTickets
        req.UsuarioId = Sesion.UsuarioActualID
        ' Enviar() pone el surtidor; Guardar() solo, no.
        req.SurtidorId = _surtidorDelEnvio
        req.Enviado = _surtidorDelEnvio.HasValue
        Try
            _ultimoGuardadoId = ClienteApi.GuardarTicketAbierto(req).Id
        Catch ex As Exception
            MessageBox.Show(FindForm(), "No se pudo guardar el ticket: " & ex.Message & Environment.NewLine &
                            "La venta sigue en pantalla.",
                            "Tickets abiertos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The id and the sale on screen are left as they were, so the next attempt overwrites
            ' the same ticket.
            Return False
        End Try

        _enPantallaId = Nothing
        _host.LimpiarVentaSinCobrar()
        Refrescar()
        Return True
    End Function

    Private Sub RetomarDelServidor(t As TicketAbiertoDTO)
        ' Checked before Guardar so a ticket held by another till does not cost the current sale
        ' its place on screen.
        If Not t.Disponible Then
            MessageBox.Show(FindForm(), "Ese ticket lo tiene en pantalla la caja " & t.CajaCodigo & ".",
                            "Tickets abiertos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Si hay venta en pantalla, se guarda primero (Guardar limpia la
        ' caja).
        If Not Guardar() Then Exit Sub

        Dim retomado As TicketRetomadoDTO
        Try
            retomado = ClienteApi.RetomarTicketAbierto(t.Id, New RetomarTicketRequestDTO With {
                .CajaSesionId = _host.CajaSesionIdTickets,
                .UsuarioId = Sesion.UsuarioActualID,
                .AlmacenId = _host.AlmacenIdTickets
            })
        Catch ex As Exception
            MessageBox.Show(FindForm(), "No se pudo retomar el ticket: " & ex.Message,
                            "Tickets abiertos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The current sale was already saved and cleared, so the refresh shows it as a chip.
            Refrescar()
            Exit Sub
        End Try

        _host.CargarDelServidor(retomado)
        _enPantallaId = retomado.Id
        Refrescar()

        ' Warnings are shown after the refresh, so the strip is already up to date behind the
        ' message.
        If retomado.Avisos IsNot Nothing AndAlso retomado.Avisos.Count > 0 Then
            MessageBox.Show(FindForm(), "Al retomar """ & retomado.Nombre & """:" & Environment.NewLine &
                            "- " & String.Join(Environment.NewLine & "- ", retomado.Avisos),
                            "Tickets abiertos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub RetomarDeMemoria(t As TicketEnMemoria)
        ' Guardar appends the current sale to memoria before t is removed and loaded; t is a
        ' different entry from the one just added.
        If Not Guardar() Then Exit Sub
        memoria.Remove(t)
        _host.CargarFotoLocal(t)
        ' Keeping the name lets the next Guardar reuse it instead of numbering a new ticket.
        _enPantallaNombre = t.Nombre
        Pintar()
    End Sub

    Private Sub DescartarServidor(t As TicketAbiertoDTO)
        ' En servidor, descartar pide el porque (queda en la bitacora).
        Dim motivo = TecladoFlotante.Capturar(FindForm(), "Por que se descarta """ & t.Nombre & """ (queda en la bitacora)", "", False)
        ' Nothing means the capture was cancelled; an empty reason is still sent.
        If motivo Is Nothing Then Exit Sub

        ' Taken before the action. The sale on screen is cleared only if the server accepted the
        ' discard.
        Dim eraEnPantalla As Boolean = _enPantallaId.HasValue AndAlso _enPantallaId.Value = t.Id
        If Accion(t.Id, "descartar", New TicketAccionRequestDTO With {.Motivo = motivo.Trim()}) Then
            If eraEnPantalla Then
                _enPantallaId = Nothing
                _host.LimpiarVentaSinCobrar()   ' el ticket ya no existe: no queda cargado
                Refrescar()
            End If
        End If
    End Sub

    Private Sub DescartarDeMemoria(t As TicketEnMemoria)
        If Confirmar(t.Nombre, t.Total) Then
            memoria.Remove(t)
            Pintar()
        End If
    End Sub

    Private Sub DescartarEnPantallaMemoria()
        ' The total is not shown because the sale on screen is not in memoria.
        If Confirmar(_enPantallaNombre, Nothing) Then
            _enPantallaNombre = ""
            _host.LimpiarVentaSinCobrar()
            Pintar()
        End If
    End Sub

    Private Function Confirmar(nombre As String, total As Decimal?) As Boolean
        Return MessageBox.Show(FindForm(), "¿Descartar """ & nombre & """" &
                        If(total.HasValue, " (" & FormatoPos.Moneda(total.Value) & ")", "") &
                        "? Se borra sin cobrarse.",
                        "Tickets abiertos", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ' Menu de un ticket del servidor: renombrar, pasar a OTRA caja con
    ' turno y descartar. El que esta EN pantalla no se pasa.
    Private Sub MenuServidor(t As TicketAbiertoDTO, boton As Control)
        ' A ticket held by another till gets no menu at all.
        If Not t.Disponible Then Exit Sub
        Dim menu As New ContextMenuStrip
        menu.Items.Add("Cambiar nombre...", Nothing, Sub(s, e) RenombrarServidor(t))
        ' The ticket on screen cannot be passed to another till.
        If Not (_enPantallaId.HasValue AndAlso _enPantallaId.Value = t.Id) Then
            Dim pasar As New ToolStripMenuItem("Pasar a otra caja")
            ' Placeholder so the submenu has an entry and can open. The real list is fetched on
            ' every opening, which clears it first.
            pasar.DropDownItems.Add("(buscando cajas...)")
            AddHandler pasar.DropDownOpening, Sub() LlenarCajasDestino(pasar, t)
            menu.Items.Add(pasar)
        End If
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Descartar ticket...", Nothing, Sub(s, e) DescartarServidor(t))
        ' Disposal is posted to run after the Closed event returns, not inside it.
        AddHandler menu.Closed, Sub(s, e) BeginInvoke(New Action(AddressOf menu.Dispose))
        ' Abre hacia abajo del boton.
        menu.Show(boton, New Point(0, boton.Height))
    End Sub

    Private Sub LlenarCajasDestino(pasar As ToolStripMenuItem, t As TicketAbiertoDTO)
        pasar.DropDownItems.Clear()
        Dim destinos As List(Of CajaDestinoTicketDTO)
        Try
            destinos = ClienteApi.CajasDestinoTicket(Sesion.SucursalPrincipalID, _host.CajaSesionIdTickets)
        Catch ex As Exception
            pasar.DropDownItems.Add(New ToolStripMenuItem("No se pudo consultar: " & ex.Message) With {.Enabled = False})
            Exit Sub
        End Try
        If destinos.Count = 0 Then
            pasar.DropDownItems.Add(New ToolStripMenuItem("(no hay otra caja con turno abierto)") With {.Enabled = False})
            Exit Sub
        End If
        For Each d As CajaDestinoTicketDTO In destinos
            Dim destino = d   ' captura: una por iteracion
            pasar.DropDownItems.Add(destino.Etiqueta, Nothing, Sub() Accion(t.Id, "pasar", New TicketAccionRequestDTO With {.CajaSesionDestinoId = destino.CajaSesionId}))
        Next
    End Sub

    Private Sub RenombrarServidor(t As TicketAbiertoDTO)
        Dim nombre = TecladoFlotante.Capturar(FindForm(), "Nombre del ticket", t.Nombre, False)
        ' Blank or unchanged names (compared after trimming) send nothing to the server.
        If String.IsNullOrWhiteSpace(nombre) OrElse nombre.Trim() = t.Nombre Then Exit Sub
        Accion(t.Id, "renombrar", New TicketAccionRequestDTO With {.Nombre = nombre.Trim()})
    End Sub

    ' <Accion>: manda una accion sobre un ticket del servidor y
    ' refresca siempre. Regresa False si el servidor no la acepto.
    Private Function Accion(id As Long, queHacer As String, req As TicketAccionRequestDTO) As Boolean
        req.CajaSesionId = _host.CajaSesionIdTickets
        req.UsuarioId = Sesion.UsuarioActualID
        Dim ok As Boolean = True
        Try
            ClienteApi.AccionTicketAbierto(id, queHacer, req)
        Catch ex As Exception
            ok = False
            MessageBox.Show(FindForm(), ex.Message, "Tickets abiertos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Runs on failure too, so the strip shows what the server holds after a rejected action.
        Refrescar()
        Return ok
    End Function

    Private Sub MenuMemoria(t As TicketEnMemoria, boton As Control)
        Dim menu As New ContextMenuStrip
        menu.Items.Add("Cambiar nombre...", Nothing,
            Sub(s, e)
                Dim nombre = TecladoFlotante.Capturar(FindForm(), "Nombre del ticket", t.Nombre, False)
                If Not String.IsNullOrWhiteSpace(nombre) Then t.Nombre = nombre.Trim()
                Pintar()
            End Sub)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Descartar ticket...", Nothing, Sub(s, e) DescartarDeMemoria(t))
        AddHandler menu.Closed, Sub(s, e) BeginInvoke(New Action(AddressOf menu.Dispose))
        ' Abre hacia abajo del boton.
        menu.Show(boton, New Point(0, boton.Height))
    End Sub

    ' <OnResize>: el ancho nuevo puede caber mas fichas antes del "▸ N más".
    ' Quien define el ancho real es el Dock del contenedor.
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Only a width change repaints. A height change cannot alter which chips fit.
        If _host IsNot Nothing AndAlso ClientSize.Width <> _anchoPintado Then Pintar()
    End Sub

    Private Function Fichas() As List(Of Ficha)
        Dim r As New List(Of Ficha)

        If _enMemoria Then
            ' El que esta en pantalla va PRIMERO, con marca.
            If _enPantallaNombre <> "" Then
                r.Add(New Ficha With {
                    .Texto = "● " & _enPantallaNombre & " · en pantalla",
                    .EnPantalla = True,
                    .Ayuda = "Es la venta que esta en pantalla. La X la descarta sin cobrarla.",
                    .AlDescartar = AddressOf DescartarEnPantallaMemoria
                })
            End If
            For Each t As TicketEnMemoria In memoria
                Dim foto = t
                r.Add(New Ficha With {
                    .Texto = foto.Nombre & "   " & FormatoPos.Moneda(foto.Total),
                    .Ayuda = foto.Renglones & " renglon(es) · guardado " & foto.Guardado.ToString("HH:mm") & " · en esta pantalla",
                    .AlTocar = Sub() RetomarDeMemoria(foto),
                    .AlDescartar = Sub() DescartarDeMemoria(foto),
                    .AlMenu = Sub(b) MenuMemoria(foto, b)
                })
            Next
            Return r
        End If

        ' The warning chip has AlTocar but carries "⚠", which is how Pintar leaves it out of the
        ' ticket count.
        If errorServidor <> "" Then
            r.Add(New Ficha With {.Texto = "⚠ No se ven los tickets",
                                 .Ayuda = errorServidor & " -- toca para volver a intentar.",
                                 .AlTocar = AddressOf Refrescar})
        End If
        ' El ticket que esta en pantalla va primero, con marca y sin
        ' toque para recargarlo (ya esta ahi); su X pide el motivo.
        Dim enP = If(_enPantallaId.HasValue, enServidor.FirstOrDefault(Function(x) x.Id = _enPantallaId.Value), Nothing)
        ' The ticket on screen gets a marked chip only while the server still lists it. It has no
        ' AlTocar because it is already loaded.
        If enP IsNot Nothing Then
            r.Add(New Ficha With {
                .Texto = "● " & enP.Nombre & " · en pantalla",
                .EnPantalla = True,
                .Ayuda = "Es la venta que esta en pantalla. La X la descarta sin cobrarla (pide el motivo).",
                .AlDescartar = Sub() DescartarServidor(enP),
                .AlMenu = Sub(b) MenuServidor(enP, b)
            })
        End If
        For Each t As TicketAbiertoDTO In enServidor
            If enP IsNot Nothing AndAlso t.Id = enP.Id Then Continue For
            Dim ticket = t
            Dim donde As String = If(Not ticket.Disponible, "lo tiene en pantalla la caja " & ticket.CajaCodigo,
                                If(ticket.Estado = "EN_CAJA", "estaba en esta caja", "guardado en " & ticket.CajaCodigo & " por " & ticket.UsuarioNombre))
            r.Add(New Ficha With {
                .Texto = ticket.Nombre & "   " & FormatoPos.Moneda(ticket.Total),
                .Disponible = ticket.Disponible,
                .Ayuda = ticket.Renglones & " renglon(es) · " & ticket.Guardado & " · " & donde,
                .AlTocar = Sub() RetomarDelServidor(ticket),
                .AlDescartar = If(ticket.Disponible, Sub() DescartarServidor(ticket), Nothing),
                .AlMenu = Sub(b) MenuServidor(ticket, b)
            })
        Next
        Return r
    End Function

    Private Sub Pintar()
        SuspendLayout()
        ' Se quitan los chips y las X pero se CONSERVA el de Guardar: es
        ' el unico mostrado siempre, aun sin tickets.
        For Each c As Control In (From x As Control In Controls Where x IsNot btnGuardar).ToList
            Controls.Remove(c)
            c.Dispose()
        Next
        If Not Controls.Contains(btnGuardar) Then Controls.Add(btnGuardar)
        Formar(btnGuardar, "💾 " & TextoGuardar, Color.FromArgb(0, 150, 110), Color.White, New Padding(0, 0, 3, 0))
        ayuda.SetToolTip(btnGuardar, "Guarda esta venta y deja la pantalla libre para el siguiente cliente" &
            If(_enMemoria, " (en esta pantalla: si se cierra el programa, se pierde).", " (en el servidor: la retoma cualquier caja de la sucursal)."))

        Dim todas = Fichas()

        ' Caben las fichas que alcancen a lo ancho; lo que no cabe se va
        ' al "▸ N más". Al cambiar el ancho se vuelve a pintar (OnResize).
        _anchoPintado = ClientSize.Width
        Dim disponible = ClientSize.Width - Padding.Horizontal - btnGuardar.Width - btnGuardar.Margin.Horizontal
        Dim sobran As New List(Of Ficha)
        For i = 0 To todas.Count - 1
            Dim chip = NuevoChip(todas(i))
            Dim equis = If(todas(i).AlDescartar IsNot Nothing, NuevaX(todas(i)), Nothing)
            ' The last chip reserves nothing for "▸ N más", because if it fits no menu button is
            ' needed. Example: 500 px free, 120 px chip + 3 margin + 34 X + 3 margin + 96 reserve
            ' = 256, so it fits and 340 px remain.
            Dim reservaMas = If(i < todas.Count - 1, AnchoMas, 0)
            If chip.Width + chip.Margin.Horizontal + If(equis Is Nothing, 0, equis.Width + equis.Margin.Horizontal) + reservaMas > disponible Then
                chip.Dispose() : equis?.Dispose()
                ' Once one chip does not fit, every later one goes to the menu too, even if a
                ' smaller one would fit, so the order is kept.
                sobran.AddRange(todas.Skip(i))   ' de aqui en adelante, todas al menu
                Exit For
            End If
            Controls.Add(chip)
            If equis IsNot Nothing Then Controls.Add(equis)
            disponible -= chip.Width + chip.Margin.Horizontal + If(equis Is Nothing, 0, equis.Width + equis.Margin.Horizontal)
        Next
        If sobran.Count > 0 Then Controls.Add(BotonMas(sobran))

        ' Con cuatro o mas tickets que se pueden retomar la franja cambia
        ' de color como aviso.
        Dim cuantos = Enumerable.Count(todas, Function(f) Not f.EnPantalla AndAlso f.AlTocar IsNot Nothing AndAlso f.Texto.IndexOf("⚠"c) < 0)
        BackColor = If(cuantos >= 4, ColorMuchos, ColorNormal)
        ayuda.SetToolTip(Me, If(cuantos >= 4, cuantos & " tickets abiertos: con muchos es facil cobrar el equivocado.", ""))
        ResumeLayout()
    End Sub

    Private Function NuevoChip(f As Ficha) As Button
        Dim b As New Button With {.UseMnemonic = False}
        Dim fondo As Color = If(f.EnPantalla, ColorEnPantalla,
                            If(f.Disponible, Color.White, Color.FromArgb(225, 225, 225)))
        Dim texto As Color = If(f.Disponible, ColorTexto, Color.DimGray)
        ' La X (si la tiene) va pegada a su derecha.
        Formar(b, f.Texto, fondo, texto, New Padding(3, 0, If(f.AlDescartar Is Nothing, 3, 0), 0))
        If f.EnPantalla Then b.FlatAppearance.BorderColor = Color.FromArgb(46, 157, 91)
        ' Chips with nothing to do on a touch get the normal cursor instead of the hand.
        If f.AlTocar Is Nothing Then b.Cursor = Cursors.Default
        ayuda.SetToolTip(b, f.Ayuda)
        If f.AlTocar IsNot Nothing Then AddHandler b.Click, Sub() f.AlTocar()
        If f.AlMenu IsNot Nothing Then
            ' Right-click opens the ticket menu; left-click is kept for resuming.
            AddHandler b.MouseUp, Sub(s, e)
                                      If e.Button = MouseButtons.Right Then f.AlMenu(CType(s, Control))
                                  End Sub
        End If
        Return b
    End Function

    Private Function NuevaX(f As Ficha) As Button
        Dim b As New Button With {
            .UseMnemonic = False, .Text = "✕",
            .AutoSize = False, .Size = New Size(AnchoX, AltoBoton), .Margin = New Padding(0, 0, 3, 0), .FlatStyle = FlatStyle.Flat,
            .Cursor = Cursors.Hand,
            .BackColor = If(f.EnPantalla, ColorEnPantalla, Color.White),
            .ForeColor = Color.FromArgb(179, 38, 30),
            .Font = Fuente()
        }
        b.FlatAppearance.BorderColor = If(f.EnPantalla, Color.FromArgb(46, 157, 91), ColorBorde)
        ayuda.SetToolTip(b, If(_enMemoria, "Descartar este ticket", "Descartar este ticket (pide el motivo: queda en la bitacora)"))
        AddHandler b.Click, Sub() f.AlDescartar()
        Return b
    End Function

    Private Function BotonMas(sobran As List(Of Ficha)) As Button
        Dim mas As New Button With {.UseMnemonic = False}
        ' El resto no se pierde: este boton lo abre en un menu.
        Formar(mas, "▸ " & sobran.Count & " más", Color.FromArgb(44, 123, 229), Color.White, New Padding(3, 0, 0, 0))
        mas.Width = Math.Max(mas.Width, 93)
        ayuda.SetToolTip(mas, "Los tickets que no caben en la franja")
        AddHandler mas.Click,
            Sub()
                Dim m As New ContextMenuStrip
                For Each f In sobran
                    Dim fi = f
                    ' Items that cannot be resumed, or whose ticket is held by another till,
                    ' appear disabled.
                    Dim item As New ToolStripMenuItem(fi.Texto) With {.Enabled = fi.AlTocar IsNot Nothing AndAlso fi.Disponible}
                    item.ToolTipText = fi.Ayuda
                    AddHandler item.Click, Sub() fi.AlTocar()
                    m.Items.Add(item)
                Next
                AddHandler m.Closed, Sub(s2, e2) BeginInvoke(New Action(AddressOf m.Dispose))
                m.Show(mas, New Point(0, mas.Height))
            End Sub
        Return mas
    End Function

    ' Dimensiones, fuente y colores como los demas botones de la caja.
    Private Sub Formar(b As Button, texto As String, fondo As Color, colorTexto As Color, margen As Padding)
        b.Text = texto
        b.FlatStyle = FlatStyle.Flat
        b.BackColor = fondo
        b.ForeColor = colorTexto
        b.FlatAppearance.BorderColor = ColorBorde
        b.Font = Fuente()
        b.AutoSize = False
        b.MinimumSize = Size.Empty
        ' Width is the text width plus 22, with a minimum of 80. A 150 px text gives 172; a 40 px
        ' text gives 80.
        b.Size = New Size(Math.Max(80, TextRenderer.MeasureText(texto, b.Font).Width + 22), AltoBoton)
        b.Margin = margen
        b.Padding = New Padding(0)
        b.Cursor = Cursors.Hand
    End Sub

    Private Function Fuente() As Font
        If _fuente Is Nothing OrElse _fuente.Size <> TamanoFuente Then
            _fuente = New Font("Segoe UI", TamanoFuente, FontStyle.Bold)
        End If
        Return _fuente
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)
        If disposing AndAlso _fuente IsNot Nothing Then
            _fuente.Dispose()
            _fuente = Nothing
        End If
    End Sub

End Class

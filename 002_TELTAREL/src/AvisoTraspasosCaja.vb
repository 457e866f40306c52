''' <summary>
''' Avisos de traspasos para la caja: pedidos por enviar y envíos por recibir.
''' Los ve quien tenga permiso de surtir o recibir traspasos, o quien tenga el
''' punto de venta sin permisos propios del módulo de traspasos.
''' </summary>
Public Module AvisoTraspasosCaja

    '''¿Aplica en este equipo? -- Solo si puede echar mano de un traspaso.
    Public Function Puede() As Boolean
        ' Without this check no notices are shown, whatever the user's permissions.
        If Not TraspasosCajaForm.CajaConcede() Then Return False
        Return Envia() OrElse Recibe()
    End Function

    '''¿No trae permisos propios del módulo de traspasos? (jala los del punto de venta)
    Private Function SinPermisosDelModulo() As Boolean
        ' Any single transfer-module permission turns off the fallback to the point-of-sale
        ' permission.
        Return Not {"traMsSolicitud", "traMsSurtir", "traMsRecepcion", "traMsConsulta"}.Any(AddressOf Sesion.TienePermiso) AndAlso Sesion.TienePermiso("posVenta")
    End Function

    '''¿Toca avisos de caja de salida? -- los pedidos por enviar (traMsSurtir).
    Private Function Envia() As Boolean
        Return Sesion.TienePermiso("traMsSurtir") OrElse SinPermisosDelModulo()
    End Function

    '''¿Toca avisos de caja de recepción? -- los envíos por recibir (traMsRecepcion).
    Private Function Recibe() As Boolean
        Return Sesion.TienePermiso("traMsRecepcion") OrElse SinPermisosDelModulo()
    End Function

    '''Ventana anfitriona, la franja de aviso y su botón.
    Private anfitrion As Form
    Private franja As Form
    Private boton As Button
    Private ReadOnly alMover As EventHandler = Sub(s, e) Acomodar()

    '''El primer aviso de la última lectura — es lo que el botón va a abrir.
    Private primero As AvisoTraspasoDTO

    '''Ventana de traspaso que se abrió desde el botón (Nothing si ninguna).
    Private abierta As Form

    '''La última lista leída, por si tocan el botón antes de la siguiente lectura.
    Private ultimaLista As List(Of AvisoTraspasoDTO)

    '''Los avisos que ya se mostraron — para no sonar dos veces por el mismo.
    Private ReadOnly vistas As New HashSet(Of String)

    '''<summary>Arranca los avisos en la ventana dada.</summary>
    Public Sub Iniciar(ventana As Form)
        If ventana Is Nothing OrElse Not Puede() Then Return
        ' Only one host at a time; a second call is ignored while the first host is still open.
        If anfitrion IsNot Nothing AndAlso Not anfitrion.IsDisposed Then Return
        anfitrion = ventana
        Escuchar(ventana)
        AddHandler ventana.FormClosed, Sub()
                                           If franja IsNot Nothing AndAlso Not franja.IsDisposed Then franja.Close()
                                           franja = Nothing
                                           anfitrion = Nothing
                                       End Sub
    End Sub

    '''La ventana dueña: el padre MDI si lo hay, o la misma ventana.
    Private Function Duena(ventana As Form) As Form
        Return If(ventana.MdiParent, ventana)
    End Function

    '''Crea la franja con su botón, ligada a la ventana dueña.
    Private Sub CrearFranja(ventana As Form)
        If franja IsNot Nothing AndAlso Not franja.IsDisposed Then Return
        franja = New Form With {
            .FormBorderStyle = FormBorderStyle.None,
            .ShowInTaskbar = False,
            .StartPosition = FormStartPosition.Manual,
            .BackColor = Color.FromArgb(230, 126, 34),
            .Size = New Size(900, 56),
            .Text = "Traspasos pendientes"}
        boton = New Button With {
            .Dock = DockStyle.Fill,
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.White,
            .BackColor = Color.FromArgb(230, 126, 34),
            .Font = New Font("Segoe UI Semibold", 13),
            .Cursor = Cursors.Hand,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        boton.FlatAppearance.BorderSize = 0
        franja.Controls.Add(boton)
        AddHandler boton.Click, AddressOf Atender
        Dim a = Duena(ventana)
        franja.Owner = a
        RemoveHandler a.Move, alMover
        RemoveHandler a.Resize, alMover
        AddHandler a.Move, alMover
        AddHandler a.Resize, alMover
    End Sub

    '''<summary>Centra la franja en la parte de arriba de la ventana dueña.</summary>
    Private Sub Acomodar()
        If franja Is Nothing OrElse franja.IsDisposed OrElse anfitrion Is Nothing OrElse anfitrion.IsDisposed Then Return
        Dim caja = Duena(anfitrion)
        Dim area = caja.RectangleToScreen(caja.ClientRectangle)
        ' 70% of the owner's client width, kept between 480 and 1100: 1000 gives 700, 2000 gives
        ' 1100, 600 gives 480.
        Dim ancho = Math.Max(480, Math.Min(1100, CInt(area.Width * 0.7)))
        ' Centered horizontally and 64 pixels below the top of the owner's client area.
        franja.Bounds = New Rectangle(area.Left + (area.Width - ancho) \ 2, area.Top + 64, ancho, 56)
    End Sub

    '''Deja solo los avisos que le tocan al usuario.
    Private Function Filtrar(lista As List(Of AvisoTraspasoDTO)) As List(Of AvisoTraspasoDTO)
        Dim puedeEnviar = Envia()
        Dim puedeRecibir = Recibe()
        ' Anything that is not PEDIDO is treated as a shipment to receive.
        Return lista.Where(Function(a) If(a.Clase = "PEDIDO", puedeEnviar, puedeRecibir)).ToList()
    End Function

    '''<summary>Muestra u oculta la franja según la lista y suena si llegan
    '''avisos nuevos.</summary>
    Private Sub Pintar(ventana As Form, lista As List(Of AvisoTraspasoDTO))
        If lista.Count = 0 Then
            ' Forgetting here means a notice that leaves the list and comes back later sounds
            ' again.
            vistas.Clear()
            If franja IsNot Nothing AndAlso Not franja.IsDisposed Then franja.Hide()
            Return
        End If
        CrearFranja(ventana)
        primero = lista(0)
        ultimaLista = lista
        boton.Text = TextoDe(lista)
        Acomodar()
        If Not franja.Visible Then franja.Show(Duena(ventana))
        ' A notice is identified by its class and id joined together, so the same id under PEDIDO
        ' and ENVIO sounds separately.
        Dim nuevos = lista.Where(Function(x) Not vistas.Contains(x.Clase & x.Id)).ToList()
        For Each n In nuevos
            vistas.Add(n.Clase & n.Id)
        Next
        ' One sound per read, however many new notices arrived.
        If nuevos.Count > 0 Then System.Media.SystemSounds.Exclamation.Play()
    End Sub

    '''<summary>El texto de la franja, en una sola línea.</summary>
    Public Function TextoDe(lista As List(Of AvisoTraspasoDTO)) As String
        If lista Is Nothing OrElse lista.Count = 0 Then Return ""
        Dim pedidos = lista.Where(Function(a) a.Clase = "PEDIDO").ToList()
        Dim envios = lista.Where(Function(a) a.Clase = "ENVIO").ToList()
        Dim partes As New List(Of String)

        If pedidos.Count = 1 Then
            partes.Add(pedidos(0).Sucursal & " pidió un traspaso: " & pedidos(0).Folio & ", " & pedidos(0).Renglones & " artículo(s) — tocar para enviar")
        ElseIf pedidos.Count > 1 Then
            partes.Add(pedidos.Count & " pedidos de " & String.Join(", ", pedidos.Select(Function(x) x.Sucursal).Distinct()) & " por enviar")
        End If

        If envios.Count = 1 Then
            partes.Add("Viene un traspaso de " & envios(0).Sucursal & ": " & envios(0).Folio & ", " & envios(0).Renglones & " artículo(s) — tocar para recibir")
        ElseIf envios.Count > 1 Then
            partes.Add(envios.Count & " traspasos en camino de " & String.Join(", ", envios.Select(Function(x) x.Sucursal).Distinct()) & " por recibir")
        End If

        Return String.Join("   ·   ", partes)
    End Function

    '''<summary>Abre la ventana del primer aviso, o el panel si hay varios de la misma clase.</summary>
    Private Sub Atender()
        If anfitrion Is Nothing OrElse anfitrion.IsDisposed OrElse primero Is Nothing Then Return
        ' A window already opened from the banner is brought back instead of opening a second one.
        If abierta IsNot Nothing AndAlso Not abierta.IsDisposed Then
            If abierta.WindowState = FormWindowState.Minimized Then abierta.WindowState = FormWindowState.Normal
            abierta.Activate()
            Return
        End If
        ' The Sucursal suffix is added only when it is not empty.
        Dim titulo = primero.Folio & If(primero.Sucursal <> "", " (" & primero.Sucursal & ")", "")
        ' More than one notice of the first notice's class opens the list panel instead of a
        ' single transfer.
        If ultimaLista IsNot Nothing AndAlso ultimaLista.Where(Function(a) a.Clase = primero.Clase).Count > 1 Then
            abierta = New TraspasosPanelForm(If(primero.Clase = "PEDIDO", "PEDIDO", "ENVIO"))
        ElseIf primero.Clase = "PEDIDO" Then
            abierta = New SurtirTraspasoForm(True, primero.Id, titulo)
        Else
            abierta = New RecepcionTraspasoForm(True, primero.Id, titulo)
        End If
        TemaVisual.AplicarTema(abierta)
        ' Clearing the reference lets the next click open a fresh window.
        AddHandler abierta.FormClosed, Sub() abierta = Nothing
        abierta.Show(Duena(anfitrion))
    End Sub

    Private Async Sub Escuchar(ventana As Form)
        Dim desde As Long = 0
        ' The loop runs only while this window is the current host and is alive; closing it or
        ' starting another host ends this loop.
        While anfitrion Is ventana AndAlso Not ventana.IsDisposed
            Dim fallo As Boolean = False
            Try
                Dim c = Await Task.Run(Function() ClienteApi.EsperarAvisosTraspasoCaja(desde))
                ' Checked again after the wait, since the window may have closed or been replaced
                ' while the server call was pending.
                If ventana.IsDisposed OrElse anfitrion IsNot ventana Then Exit While
                ' The cursor moves only after a successful read, so a failed read retries from the
                ' same generation after the 5-second pause.
                desde = c.Generacion
                ' A missing list counts as empty, which hides the banner and forgets the notices
                ' already heard.
                Pintar(ventana, Filtrar(If(c.Avisos, New List(Of AvisoTraspasoDTO))))
            Catch
                fallo = True
            End Try
            If fallo Then
                If ventana.IsDisposed Then Exit While
                Await Task.Delay(5000)
            End If
        End While
    End Sub

End Module

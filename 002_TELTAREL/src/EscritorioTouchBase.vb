''' <summary>
''' Base del escritorio de la caja (modo pantalla táctil).
''' Lenguaje táctil: mosaicos tarjeta y acciones menos frecuentes en una
''' barra abajo (jerarquía visual clara).
''' </summary>
Public MustInherit Class EscritorioTouchBase
    Inherits Form

    ''' <summary>
    ''' Sections in the order they were created through NuevaSeccion; Armar turns each one that has
    ''' at least one tile into a card, in this same order.
    ''' </summary>
    Private ReadOnly secciones As New List(Of Seccion)
    ''' <summary>
    ''' Holds the section cards. It grows with its content and never shrinks (GrowOnly), and it sits
    ''' inside a scrolling panel, so many sections scroll rather than being clipped.
    ''' </summary>
    Private ReadOnly tarjetas As New FlowLayoutPanel With {
        .Dock = DockStyle.Top, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowOnly,
        .Padding = New Padding(4, 8, 0, 4), .WrapContents = True, .BackColor = TemaVisual.FondoClaro}
    ''' <summary>
    ''' The bottom bar for less frequent account actions. WrapContents is False, so buttons line up
    ''' in a single row of fixed height.
    ''' </summary>
    Private ReadOnly barraCuenta As New FlowLayoutPanel With {
        .Dock = DockStyle.Bottom, .Height = 58, .BackColor = TemaVisual.Superficie,
        .Padding = New Padding(14, 6, 10, 4), .WrapContents = False}
    ''' <summary>
    ''' Protected so derived screens can write their own status text. It goes in the header's
    ''' right-hand group, next to the exit button.
    ''' </summary>
    Protected ReadOnly lblEstado As New Label With {.AutoSize = True, .ForeColor = Color.White,
        .Font = New Font("Segoe UI Semibold", 11), .Margin = New Padding(0, 12, 18, 0), .BackColor = Color.Transparent}

    'Banda de aviso superior: cuando llegan depósitos APALABRADOS de una
    'empresa hermana que se vendieron y se capturaron allá pero la caja
    'física está aquí, esta banda avisa y, al tocarla, abre Depósitos por
    'recibir para cargarlos y entregar el efectivo.
    Private ReadOnly avisoDeposito As New Button With {
        .Dock = DockStyle.Top, .Height = 56, .Visible = False, .FlatStyle = FlatStyle.Flat,
        .BackColor = Color.FromArgb(230, 126, 34), .ForeColor = Color.White,
        .Font = New Font("Segoe UI Semibold", 14), .Cursor = Cursors.Hand}
    ''' <summary>
    ''' Polls every 60 000 ms (one minute) for deposits. It starts only in ShellShown and is
    ''' disposed when the form closes.
    ''' </summary>
    Private ReadOnly relojDepositos As New Timer With {.Interval = 60000}
    ''' <summary>
    ''' Set while a deposit check is running, so a timer tick or a click cannot start a second
    ''' overlapping query.
    ''' </summary>
    Private consultandoDepositos As Boolean
    'Depósitos ya vistos a lo largo del día: si aparece uno nuevo, lo resaltamos
    '(aviso de "te entró solo"). Se conservan en disco para que una ventana
    'cerrada/reabierta o un reinicio no vuelvan a avisar por el mismo depósito.
    Private ReadOnly recibidosVistos As HashSet(Of Long) = CargarRecibidosVistos()
    ''' <summary>
    ''' A file under the user's local application data folder. A shared field, so it is initialised
    ''' before the instance field that loads from it.
    ''' </summary>
    Private Shared ReadOnly ArchivoVistos As String = IO.Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TELTAREL", "depositos_vistos.json")

    ''' <summary>
    ''' Returns the ids saved under today's key ("yyyy-MM-dd"). A missing file, another day's key,
    ''' unreadable JSON or any other exception all give an empty set, so a new day starts with
    ''' nothing marked as seen.
    ''' </summary>
    Private Shared Function CargarRecibidosVistos() As HashSet(Of Long)
        Try
            If IO.File.Exists(ArchivoVistos) Then
                Dim guardado = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, List(Of Long)))(IO.File.ReadAllText(ArchivoVistos))
                Dim hoy = Date.Today.ToString("yyyy-MM-dd")
                If guardado IsNot Nothing AndAlso guardado.ContainsKey(hoy) Then
                    Return New HashSet(Of Long)(guardado(hoy))
                End If
            End If
        Catch
        End Try
        Return New HashSet(Of Long)()
    End Function

    ''' <summary>
    ''' Overwrites the file with a single entry for today. Earlier days are dropped on every save.
    ''' Write errors are swallowed, so the in-memory set stays the source of truth for this window.
    ''' </summary>
    Private Sub GuardarRecibidosVistos()
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ArchivoVistos))
            Dim salida = New Dictionary(Of String, List(Of Long)) From {{Date.Today.ToString("yyyy-MM-dd"), recibidosVistos.ToList()}}
            IO.File.WriteAllText(ArchivoVistos, System.Text.Json.JsonSerializer.Serialize(salida))
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' True when the deposit banner only reports deposits that already came in (green). Clicking it
    ''' then just hides it instead of opening the receiving dialog.
    ''' </summary>
    Private avisoEsInformativo As Boolean
    ''' <summary>
    ''' Stays Nothing unless AgregarPendientesDeRecibir was called with visible True.
    ''' RevisarDepositos only updates its text when it exists.
    ''' </summary>
    Private mosaicoDepositos As Mosaico
    'Avisos de ventana de autorización: alguien (mesero, cajero) pidió permiso
    'y el que puede autorizar espera aquí sin necesidad de andar tronando los
    'dedos. Tocar el aviso abre las solicitudes para resolverlas. Si hay varias,
    'se listan y se acumulan los nuevos para reproducir el sonido.
    Private ReadOnly avisoAutorizacion As New Button With {
        .Dock = DockStyle.Top, .Height = 56, .Visible = False, .FlatStyle = FlatStyle.Flat,
        .BackColor = Color.FromArgb(142, 68, 173), .ForeColor = Color.White,
        .Font = New Font("Segoe UI Semibold", 14), .Cursor = Cursors.Hand}
    ''' <summary>
    ''' Guards against a second listening loop. It is never cleared, because one loop runs for the
    ''' life of the form.
    ''' </summary>
    Private escuchandoAutorizaciones As Boolean
    ''' <summary>
    ''' Request ids already announced with a sound, so each pending request beeps only once while it
    ''' stays pending.
    ''' </summary>
    Private autorizacionesVistas As New HashSet(Of Long)()

    ''' <summary>
    ''' Only wires events here. The layout is built later by Armar, which derived classes call once
    ''' their sections are filled.
    ''' </summary>
    Protected Sub New(titulo As String)
        Me.Text = "TELTAREL - " & titulo & " (" & Sesion.NombreUsuarioActual & ")"
        Me.WindowState = FormWindowState.Maximized
        Me.IsMdiContainer = False
        AddHandler Me.Shown, AddressOf ShellShown
        AvisoMercanciaHermana.Iniciar(Me)
        ' The deposit banner has two behaviours. When green and informative it hides itself;
        ' otherwise (orange pending or red error) it opens the receiving dialog, which rechecks on
        ' close.
        AddHandler avisoDeposito.Click,
            Sub()
                If avisoEsInformativo Then
                    avisoDeposito.Visible = False
                Else
                    AbrirDepositosPorRecibir()
                End If
            End Sub
        AddHandler relojDepositos.Tick, Sub() RevisarDepositos()
        AddHandler Me.FormClosed, Sub() relojDepositos.Dispose()
        AddHandler avisoAutorizacion.Click,
            Sub()
                Using f As New SolicitudesAutorizacionForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
    End Sub

    ''' <summary>
    ''' A long-poll loop. Each call passes the last generation received, and the server answer
    ''' brings a new generation plus the full pending list. Only users with the "autorizaSupervisor"
    ''' permission listen.
    ''' </summary>
    Private Async Sub EscucharAutorizaciones()
        If escuchandoAutorizaciones OrElse Not Sesion.TienePermiso("autorizaSupervisor") Then Return
        escuchandoAutorizaciones = True
        ' Starts at 0, so the first call asks for the current state without waiting on any known
        ' generation.
        Dim generacion As Long = 0
        While Not IsDisposed
            Dim fallo As Boolean = False
            Try
                Dim desde = generacion
                ' The blocking call runs on a worker thread. The continuation after Await returns
                ' to the UI thread, where the banner is painted.
                Dim respuesta = Await Task.Run(Function() ClienteApi.EsperarSolicitudesAutorizacion(desde))
                ' The form may have closed while the call was waiting, so nothing is painted on a
                ' disposed form.
                If IsDisposed Then Return
                generacion = respuesta.Generacion
                PintarAutorizaciones(If(respuesta.Pendientes, New List(Of SolicitudPendienteDTO)()))
            Catch
                fallo = True
            End Try
            ' On any failure the loop waits 5 s before retrying with the same generation, instead
            ' of hammering the server.
            If fallo Then
                If IsDisposed Then Return
                Await Task.Delay(5000)
            End If
        End While
    End Sub
    ''' <summary>
    ''' Receives the full current list, not just changes. The banner text is rebuilt each time, and
    ''' only ids never seen before trigger the sound.
    ''' </summary>
    Private Sub PintarAutorizaciones(lista As List(Of SolicitudPendienteDTO))
        avisoAutorizacion.Visible = lista.Count > 0
        ' An empty list forgets all seen ids, so a request that is raised again later beeps again.
        If lista.Count = 0 Then
            autorizacionesVistas.Clear()
            Return
        End If
        Dim primera = lista(0)
        ' One request shows who asks and for what. For example, three requests from two users read
        ' "3 autorizaciones esperando: Ana, Luis", with each name listed once.
        avisoAutorizacion.Text = If(lista.Count = 1,
            primera.UsuarioSolicitoNombre & " pide autorización: " & primera.TipoOperacionDescripcion,
            lista.Count & " autorizaciones esperando: " & String.Join(", ", lista.Select(Function(s) s.UsuarioSolicitoNombre).Distinct())) & "   —   tocar para resolver"
        Dim nuevas = lista.Where(Function(s) Not autorizacionesVistas.Contains(s.Id)).ToList()
        For Each s In nuevas
            autorizacionesVistas.Add(s.Id)
        Next
        If nuevas.Count > 0 Then System.Media.SystemSounds.Exclamation.Play()
    End Sub

    ''' <summary>
    ''' After the modal dialog closes, the check runs again immediately, so the banner and tile
    ''' reflect what was just received without waiting for the timer.
    ''' </summary>
    Private Sub AbrirDepositosPorRecibir()
        Using f As New DepositosPorRecibirForm()
            f.ShowDialog(Me)
        End Using
        RevisarDepositos()
    End Sub

    ''' <summary>Agrega el mosaico fijo de depósitos por recibir a la sección indicada.</summary>
    Protected Sub AgregarPendientesDeRecibir(s As Seccion, visible As Boolean)
        If visible Then
            mosaicoDepositos = New Mosaico("Pendientes de recibir", s.Color)
            Call New ToolTip().SetToolTip(mosaicoDepositos, "Los depósitos de las empresas hermanas que te toca recibir (Mirador, etc.)")
            AddHandler mosaicoDepositos.Click, AddressOf AbrirDepositosPorRecibir
            s.Mosaicos.Controls.Add(mosaicoDepositos)
        End If
    End Sub
    ''' <summary>
    ''' Builds three banner states. Orange means deposits are pending, green reports deposits
    ''' already received today that were not seen before, and red means the query failed. It also
    ''' refreshes the fixed tile.
    ''' </summary>
    Private Async Sub RevisarDepositos()
        If consultandoDepositos OrElse IsDisposed Then Return
        consultandoDepositos = True
        Try
            Dim porRecibir = Await Task.Run(Function() ClienteApi.ObtenerDepositosPorRecibir())
            If IsDisposed Then Return
            ' Remembers whether a green banner was showing before the reset below.
            Dim eraInformativo = avisoEsInformativo AndAlso avisoDeposito.Visible
            avisoEsInformativo = False
            avisoDeposito.Visible = porRecibir.Count > 0
            avisoDeposito.BackColor = Color.FromArgb(230, 126, 34)
            ' With nothing pending, a green banner that was already showing stays visible in green
            ' with its earlier text until the user taps it.
            If porRecibir.Count = 0 AndAlso eraInformativo Then
                avisoEsInformativo = True
                avisoDeposito.Visible = True
                avisoDeposito.BackColor = Color.FromArgb(39, 174, 96)
            End If
            ' The received-today list is only queried when nothing is pending, so the orange
            ' banner always takes priority over the green one.
            If porRecibir.Count = 0 Then
                Dim recibidos = Await Task.Run(Function() ClienteApi.ObtenerDepositosRecibidosHoy())
                If IsDisposed Then Return
                ' For example, if today's received ids are {5, 7} and 5 was already seen, only 7
                ' is announced. Both ids are then recorded and saved, so reopening the window does
                ' not announce them again.
                Dim nuevos = recibidos.Where(Function(d) Not recibidosVistos.Contains(d.Id)).ToList()
                If nuevos.Count > 0 Then
                    For Each d In nuevos
                        recibidosVistos.Add(d.Id)
                    Next
                    GuardarRecibidosVistos()
                    avisoEsInformativo = True
                    avisoDeposito.Visible = True
                    avisoDeposito.BackColor = Color.FromArgb(39, 174, 96)
                    avisoDeposito.Text = "Entró solo: " & String.Join(" · ", nuevos.Select(Function(d) d.Empresa & " " & FormatoPos.MonedaConSigno(d.Total) & " a " & d.Repositorio)) & "   —   tocar para ocultar"
                End If
            End If
            ' For example, two pending deposits from the same company read "Tienes 2 depósitos por
            ' recibir de X: <sum of both totals>", with each company named once.
            If porRecibir.Count > 0 Then
                Dim empresas = String.Join(", ", porRecibir.Select(Function(d) d.Empresa).Distinct())
                avisoDeposito.Text = (If(porRecibir.Count = 1, "Tienes un depósito por recibir", "Tienes " & porRecibir.Count & " depósitos por recibir")) & " de " & empresas & ": " & FormatoPos.MonedaConSigno(porRecibir.Sum(Function(d) d.Total)) & "   —   tocar para recibir"
            End If
            ' The tile shows the count and total on two lines while deposits are pending, and goes
            ' back to its fixed caption when none are.
            If mosaicoDepositos IsNot Nothing Then
                mosaicoDepositos.Text = If(porRecibir.Count > 0, "Por recibir (" & porRecibir.Count & ")" & ControlChars.Lf & FormatoPos.MonedaConSigno(porRecibir.Sum(Function(d) d.Total)), "Pendientes de recibir")
                mosaicoDepositos.Invalidate()
            End If
        Catch
            ' Sin conexión no presentamos un dato inventado: se avisa que no se
            ' pudo consultar y se reintentará solo.
            If IsDisposed Then Return
            avisoDeposito.Visible = True
            avisoEsInformativo = False
            avisoDeposito.BackColor = Color.FromArgb(192, 57, 43)
            avisoDeposito.Text = "No se pudo revisar si tienes depósitos por recibir   —   tocar para reintentar"
        Finally
            ' Always released, including on the early returns after disposal, so later timer ticks
            ' can check again.
            consultandoDepositos = False
        End Try
    End Sub

    ''' <summary>
    ''' A hook for derived screens. It runs after every tile action added with Agregar, and once at
    ''' the end of Armar.
    ''' </summary>
    Protected Overridable Sub DespuesDeUnaAccion()
    End Sub

    ''' <summary>
    ''' The order of calls decides the order of the cards on screen.
    ''' </summary>
    Protected Function NuevaSeccion(titulo As String, color As Color) As Seccion
        Dim s As New Seccion(titulo, color)
        secciones.Add(s)
        Return s
    End Function

    ''' <summary>
    ''' Does nothing when visible is False, so permission checks can be passed straight in. An empty
    ''' ayuda string skips the tooltip.
    ''' </summary>
    Protected Sub Agregar(s As Seccion, texto As String, visible As Boolean, accion As Action, Optional ayuda As String = "")
        If visible Then
            Dim m As New Mosaico(texto, s.Color)
            If ayuda <> "" Then Call New ToolTip().SetToolTip(m, ayuda)
            ' The action runs first, then the refresh hook, so the derived screen updates after
            ' whatever the action changed.
            AddHandler m.Click,
                Sub()
                    accion()
                    DespuesDeUnaAccion()
                End Sub
            s.Mosaicos.Controls.Add(m)
        End If
    End Sub

    Protected Sub AgregarACuenta(texto As String, visible As Boolean, accion As Action, ayuda As String)
        If visible Then
            ' "Actualizar sistema" gets 170 px because its caption is longer; every other button
            ' is 140 px.
            Dim b As New Button With {.Text = texto, .Width = If(texto = "Actualizar sistema", 170, 140), .Height = 44, .Margin = New Padding(4, 2, 4, 2),
                .FlatStyle = FlatStyle.Flat, .BackColor = TemaVisual.FondoClaro, .ForeColor = TemaVisual.TextoPrincipal,
                .Font = New Font("Segoe UI", 11), .Cursor = Cursors.Hand}
            b.FlatAppearance.BorderColor = TemaVisual.Borde
            b.FlatAppearance.MouseOverBackColor = Color.FromArgb(214, 226, 244)
            Call New ToolTip().SetToolTip(b, ayuda)
            AddHandler b.Click, Sub() accion()
            barraCuenta.Controls.Add(b)
        End If
    End Sub

    ''' <summary>Acciones cotidianas que son iguales en todos los escritorios:
    ''' impresora, videos, contraseña y actualización.</summary>
    Protected Sub AgregarCuentaComun(conImpresora As Boolean)
        ' The printer button depends on conImpresora; the other three buttons are always added.
        AgregarACuenta("Impresora", conImpresora, Sub()
                                                       Using f As New ImpresoraConfigForm()
                                                           f.ShowDialog(Me)
                                                       End Using
                                                   End Sub, "Impresora de tickets de esta máquina")
        AgregarACuenta("Videos", True, Sub()
                                           Using f As New VideosAyudaForm()
                                               f.ShowDialog(Me)
                                           End Using
                                       End Sub, "Videos tutoriales")
        AgregarACuenta("Mi contraseña", True, Sub()
                                                 Using f As New CambiarPasswordForm()
                                                     f.ShowDialog(Me)
                                                 End Using
                                             End Sub, "Cambiar mi contraseña")
        AgregarACuenta("Actualizar sistema", True, Sub() ActualizacionDisponibleForm.RevisarAPeticion(Me), "Buscar una versión nueva")
    End Sub

    ''' <summary>
    ''' Builds a three-column header. The middle column at 100 % takes the spare width, which pushes
    ''' the status and exit group to the right edge.
    ''' </summary>
    Private Function Encabezado(titulo As String) As Control
        Dim tl As New TableLayoutPanel With {.Dock = DockStyle.Top, .Height = 76, .BackColor = TemaVisual.Primario,
            .ColumnCount = 3, .RowCount = 1, .Padding = New Padding(18, 8, 14, 8)}
        tl.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        tl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tl.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        tl.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim marca As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .WrapContents = False, .Margin = New Padding(0), .BackColor = Color.Transparent}
        marca.Controls.Add(New Label With {.Text = titulo, .AutoSize = True, .ForeColor = Color.White, .Font = New Font("Segoe UI Semibold", 18), .Margin = New Padding(0)})
        marca.Controls.Add(New Label With {.Text = Sesion.NombreUsuarioActual, .AutoSize = True, .ForeColor = Color.FromArgb(186, 202, 226), .Font = New Font("Segoe UI", 11), .Margin = New Padding(1, 0, 0, 0)})
        tl.Controls.Add(marca, 0, 0)
        'Estado + salir juntos a la derecha, sin solaparse.
        Dim derecha As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0), .Anchor = AnchorStyles.Right, .BackColor = Color.Transparent}
        ' The status label is the protected lblEstado, so text that derived classes set appears
        ' here.
        derecha.Controls.Add(lblEstado)
        derecha.Controls.Add(BotonDeBanda("Salir", 96, Sub() Me.Close()))
        tl.Controls.Add(derecha, 2, 0)
        Return tl
    End Function

    ''' <summary>
    ''' A header-style button in the same dark tones as the header band. The width is passed in by
    ''' the caller.
    ''' </summary>
    Private Function BotonDeBanda(texto As String, ancho As Integer, accion As Action) As Button
        Dim b As New Button With {.Text = texto, .Width = ancho, .Height = 44, .Margin = New Padding(4, 4, 4, 0),
            .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(44, 66, 104), .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 11), .Cursor = Cursors.Hand}
        b.FlatAppearance.BorderColor = Color.FromArgb(96, 120, 160)
        b.FlatAppearance.MouseOverBackColor = Color.FromArgb(62, 88, 134)
        AddHandler b.Click, Sub() accion()
        Return b
    End Function

    ''' <summary>
    ''' Must be called once, after all sections and tiles are added. Later additions to a section
    ''' that was skipped here are not shown.
    ''' </summary>
    Protected Sub Armar(titulo As String)
        For Each s In secciones
            ' Sections with no visible tiles produce no empty card.
            If s.Mosaicos.Controls.Count = 0 Then Continue For
            Dim tarjeta As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowOnly,
                .WrapContents = False, .BackColor = TemaVisual.Superficie, .Margin = New Padding(6), .Padding = New Padding(10, 8, 10, 8)}
            AddHandler tarjeta.Paint,
                Sub(o, e)
                    Using p As New Pen(TemaVisual.Borde)
                        e.Graphics.DrawRectangle(p, 0, 0, tarjeta.Width - 1, tarjeta.Height - 1)
                    End Using
                End Sub
            tarjeta.Controls.Add(New Label With {.Text = s.Titulo.ToUpperInvariant(), .AutoSize = True, .ForeColor = s.Color,
                .Font = New Font("Segoe UI Semibold", 10), .Margin = New Padding(5, 0, 0, 4), .BackColor = Color.Transparent})
            ' Limits the wrap width to the column count. With the default of 2 columns the limit
            ' is 372 px, and each tile takes 176 + 5 + 5 = 186 px, so two tiles fit per row.
            s.Mosaicos.MaximumSize = New Size(s.Columnas * 186, 0)
            tarjeta.Controls.Add(s.Mosaicos)
            tarjetas.Controls.Add(tarjeta)
        Next
        ' Added first, so it fills whatever space the docked bars added later leave free.
        Dim centro As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = TemaVisual.FondoClaro}
        centro.Controls.Add(tarjetas)
        ' Docking gives the outermost place to the control added last. The header ends up at the
        ' top, the bottom bar below everything, the authorization banner under the header, the
        ' deposit banner under that, and the centre fills the rest.
        Me.Controls.Add(centro)
        Me.Controls.Add(avisoDeposito)
        Me.Controls.Add(avisoAutorizacion)
        Me.Controls.Add(barraCuenta)
        Me.Controls.Add(Encabezado(titulo))
        DespuesDeUnaAccion()
    End Sub

    ''' <summary>
    ''' Runs once the form is visible. Polling and listening start here so their results have a
    ''' visible form to paint on.
    ''' </summary>
    Private Sub ShellShown(sender As Object, e As EventArgs)
        ' BeginInvoke posts the update check to run after this handler returns, so it does not
        ' hold up the first deposit check.
        BeginInvoke(Sub() ActualizacionDisponibleForm.AvisarSiElServidorEsMasNuevo(Me))
        RevisarDepositos()
        relojDepositos.Start()
        EscucharAutorizaciones()
    End Sub

    ''' <summary>Botón de mosaico: texto grande y franja de color a la izquierda.</summary>
    Private Class Mosaico
        Inherits Button
        ''' <summary>
        ''' The colour of the 7 px stripe on the left, taken from the section's colour.
        ''' </summary>
        Private ReadOnly _franja As Color
        ''' <summary>
        ''' Hover and pressed state that drive the background colour in OnPaint.
        ''' </summary>
        Private _encima, _presionado As Boolean

        Public Sub New(texto As String, franja As Color)
            _franja = franja
            Me.Text = texto
            Me.Width = 176 : Me.Height = 60
            Me.Margin = New Padding(5)
            Me.Font = New Font("Segoe UI Semibold", 12)
            Me.FlatStyle = FlatStyle.Flat
            Me.BackColor = TemaVisual.Superficie
            Me.Cursor = Cursors.Hand
            ' UserPaint hands all drawing to OnPaint. Double buffering keeps the repaints on every
            ' mouse change from flickering.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            _encima = True : Invalidate() : MyBase.OnMouseEnter(e)
        End Sub
        ''' <summary>
        ''' Leaving the tile also clears the pressed state, so pressing and then dragging off does
        ''' not leave the tile in its pressed colour.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            _encima = False : _presionado = False : Invalidate() : MyBase.OnMouseLeave(e)
        End Sub
        Protected Overrides Sub OnMouseDown(mevent As MouseEventArgs)
            _presionado = True : Invalidate() : MyBase.OnMouseDown(mevent)
        End Sub
        Protected Overrides Sub OnMouseUp(mevent As MouseEventArgs)
            _presionado = False : Invalidate() : MyBase.OnMouseUp(mevent)
        End Sub

        Protected Overrides Sub OnPaint(pevent As PaintEventArgs)
            Dim g = pevent.Graphics
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            ' Pressed takes priority over hover, and hover over the plain surface colour.
            Dim fondo = If(_presionado, Color.FromArgb(214, 226, 244), If(_encima, TemaVisual.FondoClaro, TemaVisual.Superficie))
            Using b As New SolidBrush(fondo)
                g.FillRectangle(b, Me.ClientRectangle)
            End Using
            Using fr As New SolidBrush(_franja)
                g.FillRectangle(fr, 0, 0, 7, Me.Height)
            End Using
            ' A focused tile gets a 2 px border in the secondary colour; otherwise the border is 1
            ' px in the border colour.
            Using p As New Pen(If(Me.Focused, TemaVisual.Secundario, TemaVisual.Borde), If(Me.Focused, 2, 1))
                g.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
            End Using
            Using sf As New StringFormat With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisWord}
                Using tb As New SolidBrush(TemaVisual.TextoPrincipal)
                    ' The text starts at x = 18, clear of the stripe. For the 176 × 60 tile the
                    ' text box is 152 × 52 px. A line break (as in the deposits tile) gives two
                    ' lines, and long words are cut with an ellipsis.
                    g.DrawString(Me.Text, Me.Font, tb, New RectangleF(18, 4, Me.Width - 24, Me.Height - 8), sf)
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' A group of tiles. Its Mosaicos panel is moved into a card by Armar.
    ''' </summary>
    Protected Class Seccion
        Public ReadOnly Titulo As String
        Public ReadOnly Color As Color
        ''' <summary>
        ''' The number of tiles per row, used by Armar to cap the wrap width. It can be changed
        ''' before Armar runs.
        ''' </summary>
        Public Columnas As Integer = 2
        Public ReadOnly Mosaicos As New FlowLayoutPanel With {.AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowOnly,
            .WrapContents = True, .Margin = New Padding(0), .BackColor = TemaVisual.Superficie}
        Public Sub New(titulo As String, color As Color)
            Me.Titulo = titulo : Me.Color = color
        End Sub
    End Class
End Class

' Drives the cashier application through one scripted scenario and reports the result, using
' reflection for the Invocar and Pulsar helpers that call non-public form methods. Arguments are
' parsed into one shared EstadoVideoCaja, and a 250 ms WinForms timer is started that calls its
' Vigilar handler. The cashier shell is then opened, and the code polls until a sale screen
' appears. A single Select Case runs the chosen scenario: actions are queued onto the UI thread
' with BeginInvoke, espera pumps messages while waiting, OpenForms is polled until the dialogs
' involved close, and each step takes a snapshot and records a check. The timer is stopped and the
' shell closed before the Fallas value is returned.
Imports System.Reflection

Partial Public Module QaRecorrido

    ''' <summary>Recorrido de la caja de video. Levanta la caja del cajero, espera a que
    ''' llegue a la venta y la lleva por el tramo que pide --proceso: abrir,
    ''' presentacion o kit, vender o tarjeta, deposito, merma, cerrar, cxc, cxp, gasto,
    ''' compra, precios, existencias, sobrantes, credito, espera o mas. Otros argumentos:
    ''' --articulo, --sup-usuario, --sup-clave, --contado, --cliente, --proveedor,
    ''' --proveedor-id y --nombre. Cada paso deja una marca (foto) y se verifica.
    ''' Devuelve el resultado que acumulan las verificaciones.</summary>
    Private Function ProbarVideoCaja(args() As String) As Integer
        ' Estado del recorrido.
        Dim estado As New EstadoVideoCaja With {
            .Args = args,
            .Fallas = 0
        }
        ' Binds the check delegate to the state's own method, so every check in every case goes
        ' through the same place that feeds Fallas.
        estado.Verificar = AddressOf estado.RegistrarVerificacion
        ' ToLowerInvariant makes the scenario name case-insensitive, so "Vender" selects the
        ' "vender" branch. With no --proceso argument, "vender" is the default.
        estado.Proceso = Argumento(estado.Args, "--proceso", "vender").ToLowerInvariant
        ' Val reads only the leading number and accepts only a period as the decimal point, so
        ' "12x" gives 12 and "abc" gives 0. CInt then rounds the result, so 0 is what the sale
        ' steps pass when --articulo is absent.
        estado.Articulo = CInt(Val(Argumento(estado.Args, "--articulo", "0")))
        estado.SupUsuario = Argumento(estado.Args, "--sup-usuario", "gerente")
        estado.SupClave = Argumento(estado.Args, "--sup-clave", "gerente")
        ' CDec(Val(...)) reads a decimal such as "150.50" as 150.5 regardless of the machine
        ' culture; a comma would stop the parse at the integer part.
        estado.Contado = CDec(Val(Argumento(estado.Args, "--contado", "0")))
        ' No imprimir tickets y contestar que si a las preguntas.
        TicketPos.SinImprimir = True
        contestarSi = True
        ' Marcar: guarda la foto de la forma y la anota en la bitacora.
        estado.Marcar = Sub(f As System.Windows.Forms.Form, nombre As String)
                            GuardarImagen(f, nombre)
                            Escribir("    marca " & nombre)
                        End Sub
        ' Waits at least ms milliseconds while pumping messages about every 15 ms, so 250 ms is
        ' roughly 16 rounds. Pumping is what lets timer ticks and BeginInvoke-queued actions run
        ' while this method is itself on the UI thread.
        Dim espera = Sub(ms As Integer)
                         Dim cron As Stopwatch = Stopwatch.StartNew
                         Do While cron.ElapsedMilliseconds < ms
                             System.Windows.Forms.Application.DoEvents()
                             Threading.Thread.Sleep(15)
                         Loop
                     End Sub
        ' Llamar un metodo de instancia no publico por su nombre.
        estado.Invocar = Sub(o As Object, metodo As String, parametros As Object()) o.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(o, parametros)
        ' Pulsar un manejador de evento (sender, e) por su nombre.
        estado.Pulsar = Sub(o As Object, metodo As String) o.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic,
                                                 Nothing, {GetType(Object), GetType(EventArgs)}, Nothing).Invoke(o, New Object() {Nothing, EventArgs.Empty})
        ' El cliente o proveedor elegido para la venta (nombres o ids).
        estado.Cliente = Argumento(estado.Args, "--cliente", "")
        estado.Proveedor = Argumento(estado.Args, "--proveedor", "")
        estado.ProveedorId = CInt(Val(Argumento(estado.Args, "--proveedor-id", "0")))
        estado.Nombre = Argumento(estado.Args, "--nombre", "")
        ' All shared collections and counters are set before the timer starts, so the first tick
        ' never finds them uninitialized. This method only reads Atendidas and Movimientos
        ' afterwards; it never adds to them.
        estado.Vistas = New Dictionary(Of String, Integer)
        estado.Foto = "exist"
        estado.Formas = New Dictionary(Of System.Windows.Forms.Form, Integer)
        estado.Atendidas = New HashSet(Of String)
        estado.Movimientos = 0
        estado.Terminado = False
        ' WinForms timer ticks are delivered through the message pump, so they fire during
        ' espera's DoEvents calls and inside any modal loop. They do not fire while this method
        ' runs without pumping.
        Dim grand As New System.Windows.Forms.Timer With {.Interval = 250}
        AddHandler grand.Tick, AddressOf estado.Vigilar
        ' The timer starts before the shell is shown, so it is already running during startup. The
        ' abrir case relies on this: it never opens the apertura itself and only checks that a
        ' CajaAperturaForm entry was recorded.
        grand.Start()
        estado.Caja = New CajeroShellForm()
        ' Registering the shell in conocidas keeps the cxc-family loop from counting it as an
        ' extra visible window still open.
        conocidas.Add(estado.Caja)
        estado.Caja.Show()
        ' Esperar a que la caja llegue a la venta.
        Dim cajaLlego As System.Windows.Forms.Form = Nothing
        ' Polls 240 times at 250 ms, that is at least 60 seconds, for a VentaForm or
        ' VentaTactilForm among the open forms.
        For i = 1 To 240
            espera.Invoke(250)
            cajaLlego = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().FirstOrDefault(
                Function(x) TypeOf x Is VentaForm OrElse TypeOf x Is VentaTactilForm)
            If cajaLlego IsNot Nothing Then Exit For
        Next
        ' The checked form type's name goes into the message, or "no" when none appeared, so the
        ' log shows which sale screen was reached.
        estado.Verificar.Invoke(cajaLlego IsNot Nothing, "la caja llego a la venta (" & If(cajaLlego Is Nothing, "no", cajaLlego.GetType().Name) & ")")
        ' Without a sale screen nothing else can run: the timer is stopped and the shell closed.
        ' Any error from Close is swallowed so that the failure count is still returned.
        If cajaLlego Is Nothing Then
            grand.Stop()
            Try
                If Not estado.Caja.IsDisposed Then estado.Caja.Close()
            Catch
            End Try
            Return estado.Fallas
        End If
        conocidas.Add(cajaLlego)
        ' The pause lets the sale screen settle before the "caja-lista" snapshot is taken.
        espera.Invoke(1500)
        estado.Marcar.Invoke(estado.Caja, "caja-lista")
        Select Case estado.Proceso
            Case "abrir"
                ' Passes only if an Atendidas entry starting with "CajaAperturaForm" was recorded
                ' during startup. The pause after it gives the screen time to redraw before the
                ' snapshot.
                estado.Verificar.Invoke(estado.Atendidas.Any(Function(h) h.StartsWith("CajaAperturaForm", StringComparison.Ordinal)), "la apertura se capturo y se acepto")
                espera.Invoke(2500)
                estado.Marcar.Invoke(estado.Caja, "abrir-venta")

            Case "presentacion", "kit"
                ' Existencias antes y despues de una venta (el kit o 40 unidades sueltas).
                Dim kit As New EstadoKit()
                kit.Estado = estado
                ' TryCast leaves Venta as Nothing for the touch screen, so this scenario records a
                ' failure and stops unless the classic VentaForm is open.
                kit.Venta = TryCast(cajaLlego, VentaForm)
                estado.Verificar.Invoke(kit.Venta IsNot Nothing, "es la caja clasica")
                If kit.Venta Is Nothing Then Exit Select
                ' The "antes" pass only shows stock. The "despues" pass first sells and then shows
                ' stock, so both snapshots bracket one sale.
                For Each paso As String In {"antes", "despues"}
                    If paso = "despues" Then
                        ' Clearing the form's detail table first ensures that the cart holds only
                        ' the quantity added in this pass.
                        CampoQa(Of System.Data.DataTable)(kit.Venta, "detalle").Rows.Clear()
                        espera.Invoke(800)
                        ' "kit" sells 1 unit of the article and "presentacion" sells 40, so the
                        ' stock difference between the two snapshots reflects that quantity.
                        Dim qacan As Decimal = If(estado.Proceso = "kit", 1D, 40D)
                        estado.Invocar.Invoke(kit.Venta, "AgregarArticuloConUnidad", New Object() {estado.Articulo, qacan, Nothing, 1D})
                        espera.Invoke(2500)
                        estado.Marcar.Invoke(estado.Caja, If(estado.Proceso = "kit", "kit-carrito", "venta-40"))
                        ' Contar los tickets de hoy para saber que quedo la venta.
                        Dim ventaAntes As Integer = ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count
                        ' BeginInvoke queues Cobrar so that it starts during the next pump inside
                        ' espera. If it opens a modal window, that window's loop runs from inside
                        ' espera's DoEvents call.
                        estado.Caja.BeginInvoke(New Action(AddressOf kit.Cobrar))
                        espera.Invoke(500)
                        ' Waits up to 240 × 250 ms, at least 60 seconds, until no PagoForm or
                        ' CambioVentaForm remains open.
                        For i = 1 To 240
                            espera.Invoke(250)
                            If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                                Function(x) TypeOf x Is PagoForm OrElse TypeOf x Is CambioVentaForm) Then Exit For
                        Next
                        espera.Invoke(1500)
                        estado.Marcar.Invoke(estado.Caja, "venta-cobrada")
                        estado.Verificar.Invoke(ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count > ventaAntes,
                               If(estado.Proceso = "kit", "la venta del paquete quedo cobrada", "la venta de 40 kg quedo cobrada"))
                    End If
                    ' Foto is set before MostrarExistencias is queued, so the stock screen shown
                    ' in this pass carries the pass name, for example "exist-despues".
                    estado.Foto = "exist-" & paso
                    estado.Caja.BeginInvoke(New Action(AddressOf estado.MostrarExistencias))
                    espera.Invoke(800)
                    ' Waits up to 120 × 250 ms, at least 30 seconds, for the stock window to close
                    ' before the next pass.
                    For i = 1 To 120
                        espera.Invoke(250)
                        If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                            Function(x) TypeOf x Is ExistenciasGrupoForm) Then Exit For
                    Next
                    espera.Invoke(800)
                Next

            ' Both "vender" and "tarjeta" run this same sequence; this branch itself makes no
            ' distinction between them, so the wait loop below also watches for TarjetaPagoForm.
            Case "vender", "tarjeta"
                Dim tramo As New EstadoVenta()
                tramo.Estado = estado
                tramo.Venta = TryCast(cajaLlego, VentaForm)
                estado.Verificar.Invoke(tramo.Venta IsNot Nothing, "es la caja clasica (pantalla de mas de 1400 de ancho)")
                If tramo.Venta Is Nothing Then Exit Select
                CampoQa(Of System.Data.DataTable)(tramo.Venta, "detalle").Rows.Clear()
                espera.Invoke(800)
                Dim preparar As Action = AddressOf tramo.Preparar
                ' Preparar runs synchronously on the form's thread in both branches, so the pause
                ' that follows starts only after it has finished.
                If tramo.Venta.InvokeRequired Then
                    tramo.Venta.Invoke(preparar)
                Else
                    preparar.Invoke()
                End If
                espera.Invoke(800)
                ' Confirmar is called at three points, and each call is labelled with the state
                ' the screen should be in.
                Dim VentaConfirmar As Action(Of String) = AddressOf tramo.Confirmar
                VentaConfirmar("con la caja lista")
                ' Seleccionar el articulo: la fila de unidades queda a la vista.
                estado.Invocar.Invoke(tramo.Venta, "SeleccionarArticuloParaCaptura", New Object() {estado.Articulo})
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "venta-captura")
                VentaConfirmar("con el articulo elegido (fila de unidades a la vista)")
                ' Deshacer la seleccion y agregar el articulo dos veces al carrito.
                estado.Invocar.Invoke(tramo.Venta, "LimpiarSeleccionArticulo", New Object() {})
                espera.Invoke(600)
                ' The article is added twice, one unit each time, with a snapshot after each add,
                ' so the cart can be seen going from one line to two.
                estado.Invocar.Invoke(tramo.Venta, "AgregarArticuloConUnidad", New Object() {estado.Articulo, 1D, Nothing, 1D})
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "venta-uno")
                estado.Invocar.Invoke(tramo.Venta, "AgregarArticuloConUnidad", New Object() {estado.Articulo, 1D, Nothing, 1D})
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "venta-carrito")
                VentaConfirmar("con el carrito lleno")
                ' Cobrar y confirmar que la venta queda cobrada: un ticket mas de hoy.
                Dim ventaDespues As Integer
                ventaDespues = ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count
                ' As in the kit case, charging is queued with BeginInvoke, and the loop below then
                ' waits for the payment, change and card windows to close.
                estado.Caja.BeginInvoke(New Action(AddressOf tramo.Cobrar))
                espera.Invoke(500)
                For i = 1 To 240
                    espera.Invoke(250)
                    If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is PagoForm OrElse TypeOf x Is CambioVentaForm OrElse
                                    TypeOf x Is TarjetaPagoForm) Then Exit For
                Next
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "venta-cobrada")
                ' The charge is confirmed through the ticket count rather than through the form:
                ' the count taken before charging must have grown.
                estado.Verificar.Invoke(ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count > ventaDespues, "la venta quedo cobrada (un ticket mas de hoy)")

            Case "deposito"
                ' Dos movimientos de caja: el deposito y el retiro.
                For i = 1 To 2
                    estado.Caja.BeginInvoke(New Action(AddressOf estado.AbrirDeposito))
                    espera.Invoke(800)
                    ' Each round waits up to 200 × 250 ms, at least 50 seconds, for
                    ' CajaMovimientoForm to close, then pauses before the next round.
                    For ii = 1 To 200
                        espera.Invoke(250)
                        If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                            Function(x) TypeOf x Is CajaMovimientoForm) Then Exit For
                    Next
                    espera.Invoke(1500)
                Next
                estado.Marcar.Invoke(estado.Caja, "deposito-fin")
                estado.Verificar.Invoke(estado.Movimientos = 2, "se registraron el deposito y el retiro (" & estado.Movimientos & ")")

            Case "merma"
                estado.Caja.BeginInvoke(New Action(AddressOf estado.AbrirMerma))
                espera.Invoke(800)
                For i = 1 To 200
                    espera.Invoke(250)
                    If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is MovimientoInventarioForm OrElse TypeOf x Is InventariosCajaForm) Then Exit For
                Next
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "merma-fin")
                ' An Atendidas entry such as "MovimientoInventarioForm#1" counts as a pass, but
                ' one ending in "art" does not.
                estado.Verificar.Invoke(estado.Atendidas.Any(Function(h) h.StartsWith("MovimientoInventarioForm", StringComparison.Ordinal) AndAlso Not h.EndsWith("art", StringComparison.Ordinal)), "la merma se capturo y se guardo")

            Case "cerrar"
                estado.Caja.BeginInvoke(New Action(AddressOf estado.AbrirCierre))
                espera.Invoke(800)
                For i = 1 To 240
                    espera.Invoke(250)
                    ' The loop stops as soon as the shell is disposed or hidden, because closing
                    ' the register may take the shell down with it.
                    If estado.Caja.IsDisposed OrElse Not estado.Caja.Visible Then Exit For
                    ' While a CajaCierreForm is open, the loop keeps waiting and skips the
                    ' Atendidas test for that round.
                    If System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is CajaCierreForm) Then Continue For
                    ' Once the window is gone and a "CajaCierreForm#" entry not ending in "conteo"
                    ' exists, the loop pauses 2.5 seconds and stops. That entry is the same
                    ' condition checked after the loop.
                    If estado.Atendidas.Any(Function(h) h.StartsWith("CajaCierreForm#", StringComparison.Ordinal) AndAlso Not h.EndsWith("conteo", StringComparison.Ordinal)) Then
                        espera.Invoke(2500)
                        Exit For
                    End If
                Next
                estado.Verificar.Invoke(estado.Atendidas.Any(Function(h) h.StartsWith("CajaCierreForm#", StringComparison.Ordinal) AndAlso Not h.EndsWith("conteo", StringComparison.Ordinal)), "el cierre se conto y se acepto")

            Case "cxc", "cxp", "gasto", "compra", "precios", "existencias"
                Dim abrir As System.Action = Nothing
                ' Every value of the outer case maps to an opener here, so abrir is never Nothing
                ' when it is queued.
                Select Case estado.Proceso
                    Case "cxc" : abrir = AddressOf estado.AbrirCxc
                    Case "cxp" : abrir = AddressOf estado.AbrirCxp
                    Case "gasto" : abrir = AddressOf estado.AbrirGasto
                    Case "compra" : abrir = AddressOf estado.AbrirCompra
                    Case "precios" : abrir = AddressOf estado.AbrirPrecios
                    Case "existencias" : abrir = AddressOf estado.AbrirExistencias
                End Select
                estado.Caja.BeginInvoke(abrir)
                espera.Invoke(800)
                ' Waits up to 320 × 250 ms, at least 80 seconds. Only once Movimientos is positive
                ' does it stop, and then only when no visible form outside conocidas remains.
                For i = 1 To 320
                    espera.Invoke(250)
                    If estado.Movimientos > 0 Then
                        If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(Function(x) x.Visible AndAlso Not conocidas.Contains(x)) Then Exit For
                    End If
                Next
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, estado.Proceso & "-fin")
                ' Passing needs only one movement, so a process that records several still passes.
                estado.Verificar.Invoke(estado.Movimientos > 0, "el proceso " & estado.Proceso & " se capturo y se termino")

            Case "sobrantes"
                ' Same flow as merma, with a different opener and the same
                ' MovimientoInventarioForm or InventariosCajaForm wait and Atendidas test.
                estado.Caja.BeginInvoke(New Action(AddressOf estado.AbrirSobrantes))
                espera.Invoke(800)
                For i = 1 To 200
                    espera.Invoke(250)
                    If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is MovimientoInventarioForm OrElse TypeOf x Is InventariosCajaForm) Then Exit For
                Next
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "sobrantes-fin")
                estado.Verificar.Invoke(estado.Atendidas.Any(Function(h) h.StartsWith("MovimientoInventarioForm", StringComparison.Ordinal) AndAlso Not h.EndsWith("art", StringComparison.Ordinal)), "el ajuste sobrantes se capturo y se guardo")

            Case "credito"
                ' Venta a credito: se elige el cliente, se agregan dos piezas y se cobra.
                Dim credito As New EstadoCredito()
                credito.Estado = estado
                credito.Venta = TryCast(cajaLlego, VentaForm)
                estado.Verificar.Invoke(credito.Venta IsNot Nothing, "es la caja clasica")
                If credito.Venta Is Nothing Then Exit Select
                ' The cart is emptied before the customer is chosen, so the credit sale carries
                ' only the two units added below.
                CampoQa(Of System.Data.DataTable)(credito.Venta, "detalle").Rows.Clear()
                espera.Invoke(800)
                estado.Caja.BeginInvoke(New Action(AddressOf credito.ElegirCliente))
                espera.Invoke(800)
                ' Waits up to 80 × 250 ms, at least 20 seconds, for the customer search window to
                ' close.
                For i = 1 To 80
                    espera.Invoke(250)
                    If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is BusquedaClienteForm) Then Exit For
                Next
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "credito-cliente")
                estado.Invocar.Invoke(credito.Venta, "AgregarArticuloConUnidad", New Object() {estado.Articulo, 2D, Nothing, 1D})
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "venta-carrito")
                Dim ventaT1 As Integer = ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count
                estado.Caja.BeginInvoke(New Action(AddressOf credito.Cobrar))
                espera.Invoke(500)
                ' The wait also covers AutorizacionSupervisorForm, since a credit charge may bring
                ' up a supervisor prompt in addition to the payment windows.
                For i = 1 To 240
                    espera.Invoke(250)
                    If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is PagoForm OrElse TypeOf x Is CambioVentaForm OrElse TypeOf x Is AutorizacionSupervisorForm) Then Exit For
                Next
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "venta-cobrada")
                ' Success is again measured by today's ticket count growing past the value read
                ' just before the charge.
                estado.Verificar.Invoke(ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count > ventaT1, "la venta a credito quedo registrada")

            Case "espera"
                ' Ticket en espera: se guarda con F4 y se retoma desde la franja de tickets.
                Dim frmp As VentaForm = TryCast(cajaLlego, VentaForm)
                estado.Verificar.Invoke(frmp IsNot Nothing, "es la caja clasica")
                If frmp Is Nothing Then Exit Select
                ' CampoQa reaches the form's "franjaTickets" field. That strip supplies both the
                ' saved-ticket buttons and the Guardar call.
                Dim FarmFT As FranjaTickets = CampoQa(Of FranjaTickets)(frmp, "franjaTickets")
                CampoQa(Of System.Data.DataTable)(frmp, "detalle").Rows.Clear()
                espera.Invoke(800)
                estado.Invocar.Invoke(frmp, "AgregarArticuloConUnidad", New Object() {estado.Articulo, 1D, Nothing, 1D})
                espera.Invoke(1200)
                estado.Invocar.Invoke(frmp, "AgregarArticuloConUnidad", New Object() {estado.Articulo, 1D, Nothing, 1D})
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "espera-cliente1")
                ' The button count is taken before saving, so the later check can see that saving
                ' added at least one button to the strip.
                Dim ButAmarillosAntes As Integer = BotonesDentro(FarmFT).Count
                ' Guardar's Boolean result is recorded directly as the check for the save.
                estado.Verificar.Invoke(FarmFT.Guardar(), "guardar el ticket en espera (F4)")
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "espera-guardado")
                ' A new cart of 3 units is built after saving, so the snapshot shows a fresh
                ' ticket while the saved one waits in the strip.
                estado.Invocar.Invoke(frmp, "AgregarArticuloConUnidad", New Object() {estado.Articulo, 3D, Nothing, 1D})
                espera.Invoke(1500)
                estado.Marcar.Invoke(estado.Caja, "espera-cliente2")
                estado.Verificar.Invoke(BotonesDentro(FarmFT).Count > ButAmarillosAntes, "el ticket guardado aparece arriba, listo para retomarlo")
                ' Retomar el ultimo boton de ticket visible.
                Dim ticketEspera As System.Windows.Forms.Button = BotonesDentro(FarmFT).Where(Function(b) b.Visible AndAlso b.Text.Contains("Ticket")).LastOrDefault
                ' Without such a button the case ends quietly: no resume click is made and no
                ' extra check is recorded.
                If ticketEspera Is Nothing Then Exit Select
                ' PerformClick raises the button's Click event as if it had been pressed, so the
                ' form's own resume handling runs.
                ticketEspera.PerformClick()
                espera.Invoke(2000)
                estado.Marcar.Invoke(estado.Caja, "espera-retomado")

            Case "mas"
                ' Bascula, impresora y actualizacion de la base desde el menu.
                estado.Caja.BeginInvoke(New Action(AddressOf estado.AbrirBascula))
                espera.Invoke(800)
                ' The scale and printer windows are handled in turn, each waiting up to 80 × 250
                ' ms, at least 20 seconds, to close.
                For i = 1 To 80
                    espera.Invoke(250)
                    If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is BasculaConfigForm) Then Exit For
                Next
                espera.Invoke(800)
                estado.Caja.BeginInvoke(New Action(AddressOf estado.AbrirImpresora))
                espera.Invoke(800)
                For i = 1 To 80
                    espera.Invoke(250)
                    If Not System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().Any(
                        Function(x) TypeOf x Is ImpresoraConfigForm) Then Exit For
                Next
                espera.Invoke(800)
                estado.Marcar.Invoke(estado.Caja, "mas-actualizar")
                ' Unlike the other steps, the database update is given a fixed 6-second wait
                ' instead of polling for a window.
                estado.Caja.BeginInvoke(New Action(AddressOf estado.ActualizarBase))
                espera.Invoke(6000)
                estado.Marcar.Invoke(estado.Caja, "mas-fin")
                ' Both windows must have left an Atendidas entry; the database update itself is
                ' not checked.
                estado.Verificar.Invoke(estado.Atendidas.Any(Function(h) h.StartsWith("BasculaConfigForm", StringComparison.Ordinal)) AndAlso estado.Atendidas.Any(Function(h) h.StartsWith("ImpresoraConfigForm", StringComparison.Ordinal)), "bascula e impresora se mostraron y se cerraron")

            Case Else
                ' An unknown --proceso records one failure and runs no steps; the cleanup below
                ' still stops the timer and closes the shell.
                estado.Verificar.Invoke(False, "proceso desconocido: " & estado.Proceso)
        End Select

        ' Parar el vigilante y cerrar la caja.
        grand.Stop()
        ' Close is skipped when the shell was already disposed, for example after the cerrar case,
        ' and any error from it is ignored so that Fallas is still returned.
        Try
            If Not estado.Caja.IsDisposed Then estado.Caja.Close()
        Catch
        End Try
        Return estado.Fallas
    End Function

End Module

Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Text.Json
Imports Docnet.Core
Imports Docnet.Core.Models
Imports QRCoder
Imports TELTAREL.Negocio

Partial Public Module QaRecorrido

    ''' <summary>
    ''' Recorrido automatizado de la caja: abre la caja del cajero, espera a que llegue
    ''' a la venta y prueba el proceso pedido con <c>--proceso</c>: apertura,
    ''' presentaciones y kit, ventas cobradas, venta a credito, dejar y retomar un
    ''' ticket en espera, deposito y retiro, merma, sobrantes, traspasos entre
    ''' sucursales, cierre, cuentas, gastos, compras, precios, existencias y lo de mas
    ''' de la caja (bascula, impresora y actualizar). Devuelve el numero de fallas.
    ''' </summary>
    Private Function ProbarVideoCaja(args() As String) As Integer
        ' Logs an ok or FALLA line and counts each failure; the function returns this count,
        ' so 0 means every check passed.
        Dim nFallas As Integer = 0
        Dim nCaja = Sub(cumple As Boolean, texto As String)
                        Escribir(If(cumple, "  ok    ", "  FALLA ") & texto)
                        If Not cumple Then nFallas += 1
                    End Sub
        ' Lowercased so the Select Case below matches regardless of how the argument was
        ' typed; with no --proceso the sale walkthrough runs.
        Dim proceso As String = Argumento(args, "--proceso", "vender").ToLowerInvariant()
        ' Val reads only the leading number and yields 0 for text that does not start with
        ' one; CInt then rounds, so "12.7" becomes 13.
        Dim nPresent As Integer = CInt(Val(Argumento(args, "--articulo", "0")))
        Dim supUsuario As String = Argumento(args, "--sup-usuario", "gerente")
        Dim supClave As String = Argumento(args, "--sup-clave", "gerente")
        Dim montoContado As Decimal = CDec(Val(Argumento(args, "--contado", "0")))
        TicketPos.SinImprimir = True : contestarSi = True
        Dim marcar = Sub(f As Form, nombre As String)
                         GuardarImagen(f, nombre)
                         Escribir("    marca " & nombre)
                     End Sub
        ' Pumps the message loop while waiting. Forms opened through BeginInvoke and the timer
        ' run on this same UI thread, so a plain Sleep would freeze them. The wait can run
        ' past ms by however long a pumped handler takes.
        Dim dormir = Sub(ms As Integer)
                         Dim reloj = Stopwatch.StartNew()
                         Do While reloj.ElapsedMilliseconds < ms
                             Application.DoEvents() : Threading.Thread.Sleep(15)
                         Loop
                     End Sub
        ' Calls a non-public instance method by name. A misspelled name makes GetMethod return
        ' Nothing and the call fails; an overloaded name raises an ambiguous-match error.
        ' Exceptions inside the method come back wrapped by Invoke.
        Dim invocar =
            Sub(o As Object, metodo As String, parametros As Object())
                o.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).
                    Invoke(o, parametros)
            End Sub
        Dim invocarClick =
            Sub(o As Object, metodo As String)
                o.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic,
                    Nothing, {GetType(Object), GetType(EventArgs)}, Nothing).Invoke(o, New Object() {Nothing, EventArgs.Empty})
            End Sub
        Dim cliente As String = Argumento(args, "--cliente", "")
        Dim proveedor As String = Argumento(args, "--proveedor", "")
        Dim nomProveedor As Integer = CInt(Val(Argumento(args, "--proveedor-id", "0")))
        Dim nombreProveedor As String = Argumento(args, "--nombre", "")
        Dim codigos As New Dictionary(Of String, Integer)
        Dim nombreCaptura As String = "exist"
        Dim vistas As New Dictionary(Of Form, Integer)
        Dim claves As New HashSet(Of String)
        Dim hechos As Integer = 0
        Dim ocupado As Boolean = False
        Dim mFase As Integer = 0
        ' Ticks every 250 ms, but only while messages are pumped in dormir; it is stopped on
        ' both return paths.
        Dim e As New Timer() With {.Interval = 250}
        AddHandler e.Tick, Sub(s As Object, ev As EventArgs)
                           End Sub
        e.Start()

        Dim Caja As Object = New CajeroShellForm()
        ' Forms in conocidas are excluded from the "no extra window left open" wait used by
        ' the accounting and purchase processes.
        conocidas.Add(Caja)
        Caja.Show()

        Dim cajaVenta As Form = Nothing
        ' Polls up to 240 times at 250 ms, about 60 s, for either the classic or the touch
        ' sale screen.
        For intento = 1 To 240
            dormir(250)
            cajaVenta = Application.OpenForms.Cast(Of Form)().
                FirstOrDefault(Function(x) TypeOf x Is VentaForm OrElse TypeOf x Is VentaTactilForm)
            If cajaVenta IsNot Nothing Then Exit For
        Next
        nCaja(cajaVenta IsNot Nothing, "la caja llego a la venta (" &
              If(cajaVenta Is Nothing, "no", cajaVenta.GetType().Name) & ")")
        ' With no sale screen no process can run, so this returns with that single failure
        ' recorded.
        If cajaVenta Is Nothing Then
            e.Stop()
            Return nFallas
        End If
        ' Added so the sale screen is not mistaken for a window the process still has to
        ' close.
        conocidas.Add(cajaVenta)
        dormir(1500)
        marcar(Caja, "caja-lista")
        Select Case proceso
            Case "abrir"
                nCaja(claves.Any(Function(h) h.StartsWith("CajaAperturaForm",
                    StringComparison.Ordinal)), "la apertura se capturo y se acepto")
                dormir(2500)
                marcar(Caja, "abrir-venta")
            Case "presentacion",
                 "kit"
                Dim venta = TryCast(cajaVenta, VentaForm)
                nCaja(venta IsNot Nothing, "es la caja clasica")
                If venta Is Nothing Then Exit Select
                ' "antes" only captures stock; "despues" first sells the item and then
                ' captures stock again, so the two captures bracket one sale.
                For Each momento In {"antes", "despues"}
                    If momento = "despues" Then
                        ' Emptying the cart first leaves the sold item as the only line on the
                        ' ticket.
                        CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                        dormir(800)
                        invocar(venta, "AgregarArticuloConUnidad",
                                New Object() {nPresent, If(proceso = "kit", Decimal.One, 40D), Nothing, Decimal.One})
                        dormir(2500)
                        marcar(Caja, If(proceso = "kit", "kit-carrito", "venta-40"))
                        ' Success is judged by today's ticket count growing, so a run that
                        ' crosses midnight compares counts from two different days.
                        Dim ticketsAntes = ClienteApi.BuscarTicketsPorFecha(0,
                            Date.Today, Date.Today, "").Rows.Count
                        ' Queued with BeginInvoke so this method keeps control and can poll
                        ' for the payment forms while they are open.
                        Caja.BeginInvoke(Sub() invocarClick(venta, "Cobrar"))
                        dormir(500)
                        ' Up to 60 s for the payment and change forms to close. It also exits
                        ' at once if they never appeared, which is why there is a short pause
                        ' before it.
                        For espera = 1 To 240
                            dormir(250)
                            If Not Application.OpenForms.
                                Cast(Of Form).Any(Function(x) TypeOf x Is PagoForm OrElse
                                                      TypeOf x Is CambioVentaForm) Then Exit For
                        Next
                        dormir(1500)
                        marcar(Caja, "venta-cobrada")
                        nCaja(ClienteApi.BuscarTicketsPorFecha(0,
                            Date.Today, Date.Today, "").Rows.Count > ticketsAntes,
                            If(proceso = "kit",
                               "la venta del paquete quedo cobrada",
                               "la venta de 40 kg quedo cobrada"))
                    End If
                    nombreCaptura = "exist-" & momento
                    Caja.BeginInvoke(Sub() ExistenciasGrupoForm.AbrirDesdeCaja(Caja, 0, ""))
                    dormir(800)
                    ' Up to 30 s for the stock window to close before the next capture or the
                    ' end of the loop.
                    For intento2 = 1 To 120
                        dormir(250)
                        If Not Application.OpenForms.
                            Cast(Of Form).Any(Function(x) TypeOf x Is ExistenciasGrupoForm) Then Exit For
                    Next
                    dormir(800)
                Next
            Case "vender",
                 "tarjeta"
                Dim venta = TryCast(cajaVenta, VentaForm)
                nCaja(venta IsNot Nothing, "es la caja clasica (pantalla de mas de 1400 de ancho)")
                If venta Is Nothing Then Exit Select
                CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                dormir(800)
                ' SelecAgregar runs on the form's thread when called from elsewhere, and is
                ' called directly when already on it.
                Dim prepararVenta = Sub() CType(venta, Object).SelecAgregar(True)
                If venta.InvokeRequired Then
                    venta.Invoke(prepararVenta)
                Else
                    prepararVenta()
                End If
                dormir(800)
                Dim pasoCaja = Sub(texto As String) Escribir("    " & texto)
                pasoCaja("con la caja lista")
                ' Selecting the item shows its unit row for the screenshot; the selection is
                ' cleared before adding so the add starts from a clean state.
                invocar(venta, "SeleccionarArticuloParaCaptura", New Object() {nPresent})
                dormir(1500)
                marcar(Caja, "venta-captura")
                pasoCaja("con el articulo elegido (fila de unidades a la vista)")
                invocar(venta, "LimpiarSeleccionArticulo", Array.Empty(Of Object)())
                dormir(600)
                ' Two single-unit adds leave two units in the cart before charging.
                invocar(venta, "AgregarArticuloConUnidad", New Object() {nPresent, Decimal.One, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "venta-uno")
                invocar(venta, "AgregarArticuloConUnidad", New Object() {nPresent, Decimal.One, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "venta-carrito")
                pasoCaja("con el carrito lleno")
                Dim ticketsAntes = ClienteApi.BuscarTicketsPorFecha(0,
                    Date.Today, Date.Today, "").Rows.Count
                Caja.BeginInvoke(Sub() invocarClick(venta, "Cobrar"))
                dormir(500)
                For espera3 = 1 To 240
                    dormir(250)
                    ' Card payments open TarjetaPagoForm, so the wait covers it as well as
                    ' cash payment and change.
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is PagoForm OrElse
                                              TypeOf x Is CambioVentaForm OrElse TypeOf x Is TarjetaPagoForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "venta-cobrada")
                nCaja(ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count >
                    ticketsAntes, "la venta quedo cobrada (un ticket mas de hoy)")
            Case "traspasos"
                ' --fase 0 or no value runs phases 1 to 3 in order; --fase 2 runs only phase
                ' 2.
                Dim desde As Integer = CInt(Val(Argumento(args, "--fase", "0")))
                Dim desdeFase As Integer = If(desde > 0, desde, 1)
                Dim hastaFase As Integer = If(desde > 0, desde, 3)
                For numFase = desdeFase To hastaFase
                    mFase = numFase
                    ' A single phase 2 or 3 expects the "Traspasos pendientes" banner to
                    ' appear on its own, matched by exact window text. Every other phase opens
                    ' transfers from the shell.
                    If numFase >= 2 AndAlso desde > 0 Then
                        Dim aviso As Form = Nothing
                        For espera = 1 To 240
                            dormir(250)
                            aviso = Application.OpenForms.Cast(Of Form).FirstOrDefault(
                                Function(x) x.Visible AndAlso x.Text = "Traspasos pendientes")
                            If aviso IsNot Nothing Then Exit For
                        Next
                        nCaja(aviso IsNot Nothing, "la franja de traspasos aparecio sola en la caja (" &
                              If(numFase = 2, "pedido de la tienda", "envio de Norte") & ")")
                        ' Without the banner the phase loop ends, but the final screenshot is
                        ' still taken.
                        If aviso Is Nothing Then Exit For
                        Escribir("    franja: " & BotonesDentro(aviso).Select(Function(b) b.Text).FirstOrDefault())
                        dormir(1500)
                        marcar(Caja, If(numFase = 2, "aviso-pedido", "aviso-envio"))
                        ' The banner stays on screen for 4.5 s before its first button is
                        ' clicked.
                        dormir(4500)
                        Dim destacado = BotonesDentro(aviso).FirstOrDefault()
                        If destacado IsNot Nothing Then _
                            aviso.BeginInvoke(Sub() destacado.PerformClick())
                    Else
                        Caja.BeginInvoke(Sub() TraspasosCajaForm.Abrir(Caja, False))
                    End If
                    dormir(1500)
                    ' Up to 150 s for every transfer window to close, since a phase can step
                    ' through several forms.
                    For espera = 1 To 600
                        dormir(250)
                        If Not Application.OpenForms.
                               Cast(Of Form).Any(Function(x) TypeOf x Is TraspasosCajaForm OrElse
                                       TypeOf x Is SolicitudTraspasoForm OrElse
                                       TypeOf x Is SurtirTraspasoForm OrElse
                                       TypeOf x Is RecepcionTraspasoForm) Then Exit For
                    Next
                    dormir(1500)
                    ' numFase - 1 indexes the three names, so phases must stay within 1 to 3.
                    marcar(Caja, "traspasos-" & (New String() {"pedido", "envio", "recepcion"})(numFase - 1) & "-listo")
                Next
                marcar(Caja, "traspasos-fin")
            Case "deposito"
                ' Opens the movement form twice, once for the deposit and once for the
                ' withdrawal, which is why the check expects exactly 2.
                For intento = 1 To 2
                    Caja.BeginInvoke(Sub() invocarClick(Caja, "DepositoRetiro"))
                    dormir(800)
                    For espera = 1 To 200
                        dormir(250)
                        If Not Application.OpenForms.
                            Cast(Of Form).Any(Function(x) TypeOf x Is CajaMovimientoForm) Then Exit For
                    Next
                    dormir(1500)
                Next
                marcar(Caja, "deposito-fin")
                nCaja(hechos = 2, "se registraron el deposito y el retiro (" & hechos & ")")
            Case "merma"
                Caja.BeginInvoke(Sub() invocarClick(Caja, "RegistrarMerma"))
                dormir(800)
                For espera = 1 To 200
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is MovimientoInventarioForm OrElse TypeOf x Is InventariosCajaForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "merma-fin")
                ' Keys ending in "art" are excluded, so only a saved movement counts, not an
                ' item step inside it.
                nCaja(claves.Any(Function(h) h.StartsWith("MovimientoInventarioForm", StringComparison.Ordinal) AndAlso
                    Not h.EndsWith("art", StringComparison.Ordinal)),
                          "la merma se capturo y se guardo")
            Case "cerrar"
                Caja.BeginInvoke(Sub() invocarClick(Caja, "CerrarCaja"))
                dormir(800)
                For espera = 1 To 240
                    dormir(250)
                    ' Closing can hide or dispose the shell, which ends the wait.
                    If Caja.IsDisposed OrElse Not Caja.Visible Then Exit For
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is CajaCierreForm) Then
                        ' While the closing form is gone and no finished-count key has been
                        ' recorded yet, polling continues up to the 60 s limit.
                        If claves.Any(Function(h) h.StartsWith("CajaCierreForm#", StringComparison.Ordinal) AndAlso
                            Not h.EndsWith("conteo", StringComparison.Ordinal)) Then
                            dormir(2500)
                            Exit For
                        End If
                    End If
                Next
                nCaja(claves.Any(Function(h) h.StartsWith("CajaCierreForm#", StringComparison.Ordinal) AndAlso
                    Not h.EndsWith("conteo", StringComparison.Ordinal)),
                          "el cierre se conto y se acepto")
            Case "cxc",
                 "cxp",
                 "gasto",
                 "compra",
                 "precios",
                 "existencias"
                ' Every value in the outer Case has a branch here, so mCaja is always set
                ' before BeginInvoke.
                Dim mCaja As Action = Nothing
                Select Case proceso
                    Case "cxc"
                        mCaja = Sub() invocar(Caja, "AbrirCobros", Array.Empty(Of Object)())
                    Case "cxp"
                        mCaja = Sub() invocar(Caja, "AbrirPagoProveedores", Array.Empty(Of Object)())
                    Case "gasto"
                        mCaja = Sub() invocarClick(Caja, "DepositoRetiro")
                    Case "compra"
                        mCaja = Sub() invocar(Caja, "AbrirCompras", Array.Empty(Of Object)())
                    Case "precios"
                        mCaja = Sub() invocar(Caja, "AbrirPrecios", Array.Empty(Of Object)())
                    Case "existencias"
                        mCaja = Sub() ExistenciasGrupoForm.AbrirDesdeCaja(Caja, 0, "")
                End Select
                Caja.BeginInvoke(mCaja)
                dormir(800)
                ' Up to 80 s. This stops only after something was recorded and no visible
                ' window outside conocidas remains.
                For espera = 1 To 320
                    dormir(250)
                    If hechos > 0 AndAlso
                        Not Application.OpenForms.
                           Cast(Of Form).Any(Function(x) x.Visible AndAlso
                               Not conocidas.Contains(x)) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, proceso & "-fin")
                nCaja(hechos > 0, "el proceso " & proceso & " se capturo y se termino")
            Case "sobrantes"
                Caja.BeginInvoke(Sub() invocarClick(Caja, "RegistrarMerma"))
                dormir(800)
                For espera = 1 To 200
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is MovimientoInventarioForm OrElse TypeOf x Is InventariosCajaForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "merma-fin")
                nCaja(claves.Any(Function(h) h.StartsWith("MovimientoInventarioForm", StringComparison.Ordinal) AndAlso
                    Not h.EndsWith("art", StringComparison.Ordinal)),
                          "el ajuste sobrantes se capturo y se guardo")
            Case "credito"
                Dim venta = TryCast(cajaVenta, VentaForm)
                nCaja(venta IsNot Nothing, "es la caja clasica")
                If venta Is Nothing Then Exit Select
                CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                dormir(800)
                Caja.BeginInvoke(Sub() invocar(venta, "BuscarClienteTactil", Array.Empty(Of Object)()))
                dormir(800)
                ' Up to 20 s for the customer search opened by the credit action to close.
                For esperaBusca = 1 To 80
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is BusquedaClienteForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "credito-cliente")
                invocar(venta, "AgregarArticuloConUnidad", New Object() {nPresent, 2D, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "venta-carrito")
                Dim ticketsAntesCredito = ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count
                Caja.BeginInvoke(Sub() invocarClick(venta, "Cobrar"))
                dormir(500)
                For espera = 1 To 240
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is PagoForm OrElse
                                  TypeOf x Is CambioVentaForm OrElse TypeOf x Is AutorizacionSupervisorForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "venta-cobrada")
                nCaja(ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count >
                    ticketsAntesCredito, "la venta a credito quedo registrada")
            Case "espera"
                Dim venta = TryCast(cajaVenta, VentaForm)
                nCaja(venta IsNot Nothing, "es la caja clasica")
                If venta Is Nothing Then Exit Select
                ' Read before the cart is cleared; the same strip is used both to save and to
                ' resume the ticket.
                Dim franja As FranjaTickets = CampoQa(Of FranjaTickets)(venta, "franjaTickets")
                CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                dormir(800)
                invocar(venta, "AgregarArticuloConUnidad", New Object() {nPresent, 1D, Nothing, Decimal.One})
                dormir(1200)
                invocar(venta, "AgregarArticuloConUnidad", New Object() {nPresent, 1D, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "espera-cliente1")
                ' The saved ticket must add a button to the strip, so the button count is
                ' taken before saving.
                Dim botonesAntes = BotonesDentro(franja).Count
                ' Called directly rather than queued, so the result is known before the second
                ' customer's cart is built.
                nCaja(franja.Guardar(), "guardar el ticket en espera (F4)")
                dormir(1500)
                marcar(Caja, "espera-guardado")
                ' Three units make the second customer's cart differ from the saved ticket of
                ' two.
                invocar(venta, "AgregarArticuloConUnidad", New Object() {nPresent, 3D, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "espera-cliente2")
                nCaja(BotonesDentro(franja).Count > botonesAntes,
                    "el ticket guardado aparece arriba, listo para retomarlo")
                ' Takes the last visible button whose text contains "Ticket".
                Dim unBoton = BotonesDentro(franja).
                    Where(Function(b) b.Visible AndAlso b.Text.Contains("Ticket")).LastOrDefault()
                ' With no such button nothing is resumed; the earlier button-count check
                ' already recorded the failure.
                If unBoton Is Nothing Then Exit Select
                unBoton.PerformClick()
                dormir(2000)
                marcar(Caja, "espera-retomado")
            Case "mas"
                Caja.BeginInvoke(Sub() Call New BasculaConfigForm().ShowDialog(Caja))
                dormir(800)
                For espera = 1 To 80
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is BasculaConfigForm) Then Exit For
                Next
                dormir(800)
                Caja.BeginInvoke(Sub() Call New ImpresoraConfigForm().ShowDialog(Caja))
                dormir(800)
                For espera = 1 To 80
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is ImpresoraConfigForm) Then Exit For
                Next
                dormir(800)
                marcar(Caja, "mas-actualizar")
                Caja.BeginInvoke(Sub() ActualizacionDisponibleForm.RevisarAPeticion(Caja))
                ' Updating opens no form to wait on, so it gets a fixed 6 s.
                dormir(6000)
                marcar(Caja, "mas-fin")
                nCaja(claves.Any(Function(h) h.StartsWith("BasculaConfigForm", StringComparison.Ordinal)) AndAlso
                    claves.Any(Function(h) h.StartsWith("ImpresoraConfigForm", StringComparison.Ordinal)),
                          "bascula e impresora se mostraron y se cerraron")
            Case Else
                nCaja(False, "proceso desconocido: " & proceso)
        End Select
        e.Stop()
        ' Closing errors are ignored so the failure count is still returned.
        Try
            If Not Caja.IsDisposed Then Caja.Close()
        Catch
        End Try
        Return nFallas
    End Function

End Module

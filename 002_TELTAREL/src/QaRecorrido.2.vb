' Drives the cashier shell through one scripted walk and reports how many checks failed. A
' WinForms timer ticking every 250 ms looks at each visible window that is not in conocidas,
' counts the ticks it has seen that window, and at fixed tick counts fills fields, saves
' screenshots and presses buttons. Meanwhile the main code opens the till, waits for a sale screen
' and runs the branch chosen by --proceso, pumping messages so the ticks and posted calls can run.
' The two sides share state through closures: vistas, claves, hechos, ocupado, mFase and codigos.
' Each tick first hands native dialogs to AtenderDialogosNativos, which answers them according to
' contestarSi and adds them to conocidas.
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
        ' nFallas is the function's result. It is raised only through nCaja, and by nothing else
        ' in the tick handler, so the FALLA lines written directly by the handler appear in the
        ' log but do not add to it.
        Dim nFallas As Integer = 0
        ' nCaja records one check. It writes an ok or FALLA line with the given text, and a false
        ' condition adds one to nFallas.
        Dim nCaja = Sub(cumple As Boolean, texto As String)
                        Escribir(If(cumple, "  ok    ", "  FALLA ") & texto)
                        If Not cumple Then nFallas += 1
                    End Sub
        ' Lowercased so that the Select Case labels below, which are all lowercase, match whatever
        ' case was typed. A value none of them names reaches Case Else and counts one failure.
        Dim proceso As String = Argumento(args, "--proceso", "vender").ToLowerInvariant()
        ' Val reads the leading number and gives 0 when there is none. For example "12abc" becomes
        ' 12 and "x" becomes 0. CInt then rounds, so "3.7" becomes 4. The id is passed to
        ' AgregarArticuloConUnidad and SeleccionarArticulo, and it picks the purchase row in the
        ' article search.
        Dim articuloId As Integer = CInt(Val(Argumento(args, "--articulo", "0")))
        Dim supUsuario As String = Argumento(args, "--sup-usuario", "gerente")
        Dim supClave As String = Argumento(args, "--sup-clave", "gerente")
        ' The cash target used only by the closing count: the denomination loop in the
        ' CajaCierreForm branch hands out pieces until this amount is covered.
        Dim montoContado As Decimal = CDec(Val(Argumento(args, "--contado", "0")))
        ' contestarSi = True makes AtenderDialogosNativos press the affirmative button (Sí, OK,
        ' Abrir, Guardar and similar) on every native dialog met during the walk.
        TicketPos.SinImprimir = True : contestarSi = True
        ' Saves a screenshot of the form under the given label through GuardarImagen and logs the
        ' label, so the log and the image names can be matched.
        Dim marcar = Sub(f As Form, nombre As String)
                         GuardarImagen(f, nombre)
                         Escribir("    marca " & nombre)
                     End Sub
        ' Waits while keeping the UI thread's message loop running. Application.DoEvents lets the
        ' timer's ticks and every BeginInvoke posted by either side run during the wait; a plain
        ' Thread.Sleep would freeze them. The 15 ms slices mean a wait can overrun by a slice plus
        ' whatever a tick handler takes.
        Dim dormir = Sub(ms As Integer)
                         Dim reloj = Stopwatch.StartNew()
                         Do While reloj.ElapsedMilliseconds < ms
                             Application.DoEvents() : Threading.Thread.Sleep(15)
                         Loop
                     End Sub
        ' Calls a non-public instance method by name through reflection. GetMethod returns Nothing
        ' when the name is absent, which turns into a NullReferenceException here, and throws
        ' AmbiguousMatchException when there are overloads. Exceptions thrown by the target arrive
        ' wrapped in TargetInvocationException.
        Dim invocar =
            Sub(o As Object, metodo As String, parametros As Object())
                o.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).
                    Invoke(o, parametros)
            End Sub
        ' Selects the overload shaped like an event handler, (Object, EventArgs), so that a name
        ' with other overloads still resolves. It is called with a Nothing sender and
        ' EventArgs.Empty, as if the handler's button had been pressed.
        Dim invocarClick =
            Sub(o As Object, metodo As String)
                o.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic,
                    Nothing, {GetType(Object), GetType(EventArgs)}, Nothing).Invoke(o, New Object() {Nothing, EventArgs.Empty})
            End Sub
        ' Search texts typed into the client and supplier search windows at their phase 3.
        Dim cliente As String = Argumento(args, "--cliente", "")
        Dim proveedor As String = Argumento(args, "--proveedor", "")
        ' The supplier id handed to ElegirProveedor in the touch purchase screen.
        Dim nomProveedor As Integer = CInt(Val(Argumento(args, "--proveedor-id", "0")))
        ' Typed into the search box of ExistenciasGrupoForm, not into any supplier field.
        Dim nombreProveedor As String = Argumento(args, "--nombre", "")
        ' Per-instance integers for the expense steps, stored under llaveInst plus "intento" (the
        ' next concept index to try) and llaveInst plus "listo" (the phase at which a concept was
        ' accepted).
        Dim codigos As New Dictionary(Of String, Integer)
        ' The prefix for the stock screenshots. The presentacion and kit walk changes it to
        ' exist-antes and exist-despues, and it is also part of that window's one-shot key.
        Dim nombreCaptura As String = "exist"
        ' The phase counter of each window, meaning the number of ticks in which it was seen
        ' visible. Closed windows stay in the dictionary, and a new instance starts again at 1.
        Dim vistas As New Dictionary(Of Form, Integer)
        ' One-shot keys. HashSet.Add returns False when the key is already present, so placing
        ' claves.Add last in a condition makes its step run once per key. After a step, the main
        ' walk checks these keys by type-name prefix to decide whether the step was reached.
        Dim claves As New HashSet(Of String)
        ' hechos counts completed steps: the accepts counted by aceptarConSuBoton, accepted
        ' collections and payments, and the price, stock and purchase steps. The main walk reads
        ' it to decide success, and the CajaMovimientoForm branch uses it to choose between
        ' deposit and withdrawal.
        Dim hechos As Integer = 0
        ' Posted: the window's accept button, counted in hechos when asked and the window closed with OK; a
        ' window still open afterwards (no row, or refused) is closed.
        Dim aceptarConSuBoton = Sub(f As Form, contar As Boolean)
                                    ' Posted rather than run inline, so the tick handler returns
                                    ' first. A modal window opened by the click would otherwise
                                    ' keep this handler waiting.
                                    f.BeginInvoke(DirectCast(Sub()
                                                                 f.AcceptButton.PerformClick()
                                                                 ' Read after PerformClick returns. If the button
                                                                 ' opened another modal window, this runs only once
                                                                 ' that window has closed.
                                                                 If contar AndAlso f.DialogResult = System.Windows.Forms.DialogResult.OK Then hechos += 1
                                                                 If f.Visible Then f.Close()
                                                             End Sub, System.Action))
                                End Sub
        ' Set once any card payment row has a reference. It is shared by every PagoForm instance,
        ' and the accept at phase 38 waits for it.
        Dim ocupado As Boolean = False
        ' The transfer stage currently run by the traspasos walk: 1 request, 2 send, 3 receive. It
        ' stays 0 for every other process, and the TraspasosCajaForm branch reads 0 as Recibir.
        Dim mFase As Integer = 0
        ' The polling timer. With a 250 ms interval, phase N is roughly N quarter-seconds after a
        ' window first became visible, so phase 16 is about 4 s. Ticks run only while the message
        ' loop runs, so the real times stretch during long handlers.
        Dim e As New Timer() With {.Interval = 250}
        ' Each tick runs the whole pass in order: native dialogs first, then every other open
        ' window by type. Only the first matching ElseIf branch runs for a window, so a
        ' process-specific branch placed earlier hides a general one for the same type.
        AddHandler e.Tick, Sub(s As Object, ev As EventArgs)
                               ' -------- Diálogos nativos abiertos (MessageBox/OpenFileDialog) ----------
                               For Each dlg In AtenderDialogosNativos()
                                   ' One log line per dialog answered on this tick, giving its
                                   ' title, text and the button pressed.
                                   Escribir("    " & dlg)
                               Next

                               ' ---------------- Atender formularios abiertos -------------------
                               For Each frm In Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                                   ' The loop walks a copy of OpenForms, because steps here close
                                   ' windows and that changes the live collection. Invisible
                                   ' windows are skipped without advancing their phase. The shell,
                                   ' the sale screen and the dialogs already answered are in
                                   ' conocidas and are left alone.
                                   If Not frm.Visible OrElse conocidas.Contains(frm) Then Continue For
                                   ' TryGetValue leaves 0 for a window seen for the first time, so
                                   ' its first visible tick is phase 1, and each later visible
                                   ' tick adds one.
                                   Dim cuentaFase As Integer = 0
                                   vistas.TryGetValue(frm, cuentaFase)
                                   cuentaFase += 1
                                   vistas(frm) = cuentaFase
                                   ' A per-instance key of type name, '#', and hash code. Suffixes
                                   ' such as suc, art, ok, buscar or toque give one window several
                                   ' independent one-shot steps. The bare key marks the window's
                                   ' final action, which is what the main walk later looks for.
                                   Dim llaveInst = frm.GetType().Name & "#" & frm.GetHashCode()
                                   ' An exception while handling one window is written as a FALLA
                                   ' line and the loop goes on with the next window. The phase has
                                   ' already advanced, so a step that threw at its phase does not
                                   ' run again.
                                   Try
                                       ' The supervisor prompt is photographed at phase 4. At
                                       ' phase 8 it receives the --sup-usuario and --sup-clave
                                       ' values, which default to gerente, and its accept button
                                       ' is pressed once through a posted call.
                                       If TypeOf frm Is AutorizacionSupervisorForm Then
                                           If cuentaFase = 4 Then marcar(frm, "supervisor")
                                           If cuentaFase = 8 AndAlso claves.Add(llaveInst) Then
                                               CampoQa(Of TextBox)(frm, "txtUsuario").Text = supUsuario
                                               CampoQa(Of TextBox)(frm, "txtPassword").Text = supClave
                                               frm.BeginInvoke(DirectCast(Sub() frm.AcceptButton.PerformClick(), System.Action))
                                           End If
                                       ElseIf TypeOf frm Is PreguntaTouchForm Then
                                           If cuentaFase = 4 Then marcar(frm, "pregunta")
                                           If cuentaFase = 8 AndAlso claves.Add(llaveInst) Then
                                               Dim btn As Button = frm.Controls.OfType(Of Button)().
                                                   FirstOrDefault(Function(b) b.Visible AndAlso b.DialogResult = Windows.Forms.DialogResult.Yes)
                                               If btn IsNot Nothing Then frm.BeginInvoke(DirectCast(Sub() btn.PerformClick(), System.Action))
                                           End If
                                       ElseIf TypeOf frm Is CajaAperturaForm Then
                                           If cuentaFase = 6 Then marcar(frm, "abrir-ventana")
                                           If cuentaFase = 10 Then
                                               Dim fi = CampoQa(Of TextBox)(frm, "txtFondoInicial")
                                               If fi.Enabled Then fi.Text = "1000"
                                               marcar(frm, "abrir-fondo")
                                           End If
                                           If cuentaFase = 16 AndAlso claves.Add(llaveInst) Then
                                               ' Its accept button opens the till (Aceptar) and closes it with OK; one the
                                               ' server refuses is closed, so the walk goes on without a sale screen.
                                               aceptarConSuBoton(frm, False)
                                           End If
                                       ElseIf TypeOf frm Is InicioTurnoCajaForm Then
                                           ' At phase 12 the shift check is dismissed by setting
                                           ' DialogResult to OK through a posted call. On a window
                                           ' shown with ShowDialog, setting DialogResult closes
                                           ' it.
                                           If cuentaFase = 6 Then marcar(frm, "abrir-revision")
                                           If cuentaFase = 12 AndAlso claves.Add(llaveInst) Then
                                               frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                                           End If
                                       ElseIf TypeOf frm Is PagoForm Then
                                           ' The payment window's steps depend on proceso. Phase
                                           ' 10 prepares the payment rows. Cash sales accept at
                                           ' 18, credit at 20, and card or receivable sales accept
                                           ' at 38, once ocupado is set.
                                           If cuentaFase = 6 Then marcar(frm, "cobro-ventana")
                                           If cuentaFase = 10 AndAlso (proceso = "vender" OrElse proceso = "presentacion" OrElse
                                                                      proceso = "kit") Then
                                               ' The cash handed over is the total rounded up to
                                               ' the next hundred, plus one more hundred when the
                                               ' total already is a multiple of 100, so there is
                                               ' always change. For example 237.50 gives 300.00,
                                               ' 300.00 gives 400.00, and 0 gives 100.00.
                                               Dim pt As Decimal = CDec(CampoQa(Of Object)(frm, "total"))
                                               Dim ef As Decimal = Math.Ceiling(pt / 100D) * 100D +
                                                                    If(pt Mod 100D = 0, 100D, 0D)
                                               Dim rejC = CampoQa(Of DataGridView)(frm, "grid")
                                               Dim colIC = CampoQa(Of DataGridViewTextBoxColumn)(frm, "colImporte")
                                               ' EndEdit commits any cell being edited and
                                               ' CurrentCell = Nothing leaves edit mode, so the
                                               ' value written to row 0 is not overwritten by an
                                               ' open editor. RecalcularTotales then recomputes the
                                               ' form's totals from the grid.
                                               rejC.EndEdit() : rejC.CurrentCell = Nothing
                                               ' Writes into the first payment row only. A grid
                                               ' with no rows throws here, and the Try around the
                                               ' window logs it as a FALLA line.
                                               rejC.Rows(0).Cells(colIC.Index).Value = ef.ToString("0.00")
                                               rejC.RefreshEdit()
                                               invocar(frm, "RecalcularTotales", Array.Empty(Of Object)())
                                               marcar(frm, "cobro-cambio")
                                           End If
                                           ' For a credit sale, takes the first row of the
                                           ' payment-method table whose es_credito is true and
                                           ' posts GrabarCredito with its id. The "cred" suffix
                                           ' keeps this step apart from the final accept key. When
                                           ' no method is marked as credit, nothing is recorded.
                                           If cuentaFase = 10 AndAlso proceso = "credito" AndAlso claves.Add(llaveInst & "cred") Then
                                               Dim colForma = CampoQa(Of DataGridViewComboBoxColumn)(frm, "colForma")
                                               Dim renglon = DirectCast(colForma.DataSource, DataTable).Rows.Cast(Of DataRow)().
                                                   FirstOrDefault(Function(r) Convert.ToBoolean(r("es_credito")))
                                               If renglon IsNot Nothing Then
                                                   Dim formaId As Integer = Convert.ToInt32(renglon("id"))
                                                   frm.BeginInvoke(DirectCast(Sub() invocar(frm, "GrabarCredito", New Object() {formaId}), System.Action))
                                               End If
                                           End If
                                           If cuentaFase = 20 AndAlso proceso = "credito" AndAlso claves.Add(llaveInst) Then
                                               ' Aceptar fills the form's Pagos before closing it with OK.
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Aceptar", New Object() {Nothing, EventArgs.Empty}), System.Action))
                                           End If
                                           ' In receivable mode, 300.00 goes into the first row as
                                           ' cash at phase 10. The TDC step just below runs on the
                                           ' same tick, so the card row is added after the cash
                                           ' amount is in place.
                                           If cuentaFase = 10 AndAlso proceso = "cxc" AndAlso claves.Add(llaveInst & "efe") Then
                                               Dim rejE = CampoQa(Of DataGridView)(frm, "grid")
                                               Dim colIE = CampoQa(Of DataGridViewTextBoxColumn)(frm, "colImporte")
                                               rejE.EndEdit() : rejE.CurrentCell = Nothing
                                               rejE.Rows(0).Cells(colIE.Index).Value = "300.00"
                                               rejE.RefreshEdit()
                                               invocar(frm, "RecalcularTotales", Array.Empty(Of Object)())
                                               marcar(frm, "cobro-efectivo")
                                           End If
                                           ' Finds the payment method whose codigo is TDC and
                                           ' posts ElegirFormaDePago with its id. Because the call
                                           ' is posted, it runs after this tick returns.
                                           If cuentaFase = 10 AndAlso (
                                               (proceso = "tarjeta" OrElse proceso = "cxc") AndAlso
                                               claves.Add(llaveInst & "tdc")) Then
                                               Dim colForma = CampoQa(Of DataGridViewComboBoxColumn)(frm, "colForma")
                                               Dim renglon = DirectCast(colForma.DataSource, DataTable).Rows.Cast(Of DataRow)().
                                                   FirstOrDefault(Function(r) Convert.ToString(r("codigo")) = "TDC")
                                               If renglon IsNot Nothing Then
                                                   Dim formaId As Integer = Convert.ToInt32(renglon("id"))
                                                   frm.BeginInvoke(DirectCast(Sub() invocar(frm, "ElegirFormaDePago", New Object() {formaId}), System.Action))
                                               Else
                                                   ' Without a TDC payment form, no reference is ever filled, so ocupado
                                                   ' stays false and the phase-38 accept never fires.
                                                   Escribir("  FALLA no hay forma de pago TDC")
                                               End If
                                           End If
                                           If proceso = "tarjeta" OrElse proceso = "cxc" Then
                                               ' From phase 13 on, every tick scans the reference
                                               ' column of all rows until one is not empty.
                                               ' String.IsNullOrEmpty on Convert.ToString treats
                                               ' both Nothing and DBNull as empty.
                                               If cuentaFase > 12 AndAlso Not ocupado Then
                                                   Dim rejT = CampoQa(Of DataGridView)(frm, "grid")
                                                   Dim cT As DataGridViewTextBoxColumn = CampoQa(Of DataGridViewTextBoxColumn)(frm, "colReferencia")
                                                   If rejT.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Not String.IsNullOrEmpty(Convert.ToString(r.Cells(cT.Index).Value))) Then
                                                       ' Once any row has a reference, card capture counts as done.
                                                       ' The counter jumps to 30, so the phase-10 and phase-12 steps
                                                       ' cannot run again, and the accept at phase 38 comes eight
                                                       ' ticks later. ocupado is one flag shared by all forms, and
                                                       ' nothing here resets it.
                                                       ocupado = True : vistas(frm) = 30
                                                       marcar(frm, "cobro-tarjeta-lista")
                                                   End If
                                               End If
                                           End If
                                           ' AndAlso binds tighter than OrElse, so each sale mode pairs with its own
                                           ' phase. claves.Add is evaluated last, so the one-shot key is used only when
                                           ' one of the two phase tests matches.
                                           If ((proceso = "vender" OrElse proceso = "presentacion" OrElse proceso = "kit") AndAlso cuentaFase = 18 OrElse
                                               ((proceso = "tarjeta" OrElse proceso = "cxc") AndAlso ocupado AndAlso cuentaFase = 38)) AndAlso claves.Add(llaveInst) Then
                                               ' PagoForm accepts through its Aceptar (F12) button; it sets no AcceptButton.
                                               frm.BeginInvoke(DirectCast(Sub()
                                                                              invocar(frm, "Aceptar", New Object() {Nothing, EventArgs.Empty})
                                                                          End Sub, System.Action))
                                           End If
                                       ElseIf TypeOf frm Is TarjetaPagoForm Then
                                           ' The card window is photographed at 5. At 9 the first
                                           ' visible button whose Tag holds an Integer is pressed,
                                           ' and the fixed authorization and last-digit values are
                                           ' typed. At 16 the window is closed with OK.
                                           If cuentaFase = 5 Then marcar(frm, "tarjeta-ventana")
                                           If cuentaFase = 9 AndAlso claves.Add(llaveInst) Then
                                               Dim botBnk = BotonesDentro(frm).FirstOrDefault(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer)
                                               If botBnk IsNot Nothing Then botBnk.PerformClick()
                                               CampoQa(Of TextBox)(frm, "txtAutorizacion").Text = "482913"
                                               CampoQa(Of TextBox)(frm, "txtUltimosDigitos").Text = "4242"
                                               marcar(frm, "tarjeta-datos")
                                           End If
                                           If cuentaFase = 16 AndAlso claves.Add(llaveInst & "ok") Then
                                               frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                                           End If
                                       ElseIf TypeOf frm Is CambioVentaForm Then
                                           ' The change screen is photographed at 3 and closed at
                                           ' 14, about 3.5 s after it appeared.
                                           If cuentaFase = 3 Then marcar(frm, "cambio")
                                           If cuentaFase = 14 AndAlso claves.Add(llaveInst) Then frm.Close()
                                       ElseIf TypeOf frm Is CajaMovimientoForm AndAlso proceso = "gasto" Then
                                           ' Comes before the general CajaMovimientoForm branch
                                           ' below, so in gasto mode that branch is not reached
                                           ' and the window is driven as an expense instead.
                                           ' ElegirModo("GASTO") is called at phase 8, and phase 8
                                           ' comes once.
                                           If cuentaFase = 5 Then marcar(frm, "gasto-ventana")
                                           If cuentaFase = 8 Then invocar(frm, "ElegirModo", New Object() {"GASTO"})
                                           ' Entrar a la captura de Gasto: tocar el PRIMER botón de categoría.
                                           If cuentaFase = 11 Then
                                               ' Presses the first visible category button in the
                                               ' flow panel, found by its Integer Tag. With no such
                                               ' button, only the screenshot is taken.
                                               Dim bCata As Button = BotonesDentro(CampoQa(Of FlowLayoutPanel)(frm, "flow")).
                                                   FirstOrDefault(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer)
                                               If bCata IsNot Nothing Then bCata.PerformClick()
                                               marcar(frm, "gasto-familia")
                                           End If
                                           ' A concept is tried on phases 14, 17, ..., 38, which is nine attempts; 40
                                           ' is never reached by the step of 3. Each attempt clicks the concept at
                                           ' index intentoConcepto. The capture is accepted only after at least one concept has
                                           ' been clicked, and only if that concept has a name and does not ask for
                                           ' an employee.
                                           If cuentaFase >= 14 AndAlso cuentaFase <= 40 AndAlso (cuentaFase - 14) Mod 3 = 0 AndAlso Not codigos.ContainsKey(llaveInst & "listo") Then
                                               ' TryGetValue leaves 0 for the first attempt. The
                                               ' two private fields read next, conceptoPideEmpleado
                                               ' and conceptoNombre, describe whichever concept the
                                               ' form holds now. A missing field makes GetField
                                               ' return Nothing, which throws here.
                                               Dim intentoConcepto As Integer = 0 : codigos.TryGetValue(llaveInst & "intento", intentoConcepto)
                                               Dim pid As Boolean = CBool(frm.GetType().GetField("conceptoPideEmpleado",
                                                   System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm))
                                               Dim cn As String = CStr(If(frm.GetType().GetField("conceptoNombre",
                                                   System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm), ""))
                                               If intentoConcepto > 0 AndAlso Not pid AndAlso cn <> "" Then
                                                   codigos(llaveInst & "listo") = cuentaFase
                                                   CampoQa(Of TextBox)(frm, "txtImporte").Text = "150"
                                                   CampoQa(Of TextBox)(frm, "txtRecibe").Text = "Repartidor de garrafones"
                                                   marcar(frm, "gasto-capturado")
                                               Else
                                                   ' A concept that asks for an employee is backed out
                                                   ' of with btnAtras, when that button is visible,
                                                   ' before the next index is pressed.
                                                   If pid Then
                                                       Dim bAtr As Button = CampoQa(Of Button)(frm, "btnAtras")
                                                       If bAtr.Visible Then bAtr.PerformClick()
                                                   End If
                                                   Dim bCon = BotonesDentro(CampoQa(Of FlowLayoutPanel)(frm, "flow")).
                                                       Where(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer).ToList()
                                                   ' When intentoConcepto runs past the number of visible concept buttons, nothing
                                                   ' is clicked, but the attempt still counts.
                                                   If intentoConcepto < bCon.Count Then bCon(intentoConcepto).PerformClick()
                                                   codigos(llaveInst & "intento") = intentoConcepto + 1
                                               End If
                                           End If
                                           Dim faseListo As Integer = 0
                                           ' The save comes seven phases after the concept was
                                           ' accepted. For example, concept 0 is pressed at 14
                                           ' (intento becomes 1). At 17 it proves to have a name
                                           ' and no employee, so listo becomes 17, the fields are
                                           ' filled, and the accept is posted at 24.
                                           If codigos.TryGetValue(llaveInst & "listo", faseListo) AndAlso cuentaFase = faseListo + 7 AndAlso claves.Add(llaveInst) Then
                                               ' Registrar (its accept button) saves the movement and closes with
                                               ' OK; one refused is closed and not counted.
                                               aceptarConSuBoton(frm, True)
                                           End If
                                       ElseIf TypeOf frm Is CobrosForm OrElse TypeOf frm Is PagoProveedorCajaForm Then
                                           ' Collections and supplier payments share one script.
                                           ' cp only selects the screenshot prefix, cxc or cxp.
                                           Dim esC As Boolean = TypeOf frm Is CobrosForm
                                           Dim cp As String = If(esC, "cxc", "cxp")
                                           If cuentaFase = 5 Then marcar(frm, cp & "-ventana")
                                           ' Posts BuscarDocs(0) at phase 8. The pending documents
                                           ' then have until phase 26 (about 4.5 s) to load before
                                           ' the amount is typed.
                                           If cuentaFase = 8 AndAlso claves.Add(llaveInst & "buscar") Then
                                               frm.BeginInvoke(DirectCast(Sub()
                                                                              invocar(frm, "BuscarDocs", New Object() {0})
                                                                          End Sub, System.Action))
                                           End If
                                           ' Types 500 as the amount to apply at phase 26, leaving
                                           ' four ticks before the touch test at 30.
                                           If cuentaFase = 26 AndAlso claves.Add(llaveInst & "monto") Then
                                               CampoQa(Of TextBox)(frm, "txtMonto").Text = "500"
                                               marcar(frm, cp & "-aplicado")
                                           End If
                                           ' Tocar el renglón una vez lo selecciona, y por segunda vez
                                           ' (cuando ya está seleccionado) lo QUITA. Se verifica el saldo
                                           ' pendiente antes y después de cada toque.
                                           If cuentaFase = 30 AndAlso claves.Add(llaveInst & "toque") Then
                                               Dim rejT = CampoQa(Of DataGridView)(frm, "grid")
                                               ' Reads the private rejilla field and then its
                                               ' SaldoPendiente property, both by reflection.
                                               ' saldoFn reads the property again on each call, so
                                               ' the three readings below show the state after each
                                               ' click.
                                               Dim rejilla = frm.GetType().GetField("rejilla",
                                                   System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm)
                                               Dim saldoFn = Function() CDec(rejilla.GetType().GetProperties().First(
                                                       Function(q) q.Name = "SaldoPendiente").GetValue(rejilla))
                                               ' Needs at least two rows, because the test clicks
                                               ' row index 1. With fewer rows it only logs the
                                               ' count.
                                               If rejT.Rows.Count < 2 Then
                                                   Escribir(String.Format("  (solo hay {0} documento: no se prueba el toque en otro renglon)", rejT.Rows.Count))
                                               Else
                                                   ' DataGridView.OnCellClick is a protected method.
                                                   ' Calling it raises CellClick on the Folio cell of
                                                   ' row 1 through the grid's own handlers, with no
                                                   ' mouse and no focus change.
                                                   Dim clic2 As System.Reflection.MethodInfo = GetType(DataGridView).GetMethod("OnCellClick",
                                                       System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                                                   Dim sinCubrir As Decimal = saldoFn()
                                                   ' The second row's own balance, read from the column
                                                   ' named Saldo. It is the amount the first click is
                                                   ' expected to add.
                                                   Dim saldo2 As Decimal = CDec(rejT.Rows(1).Cells("Saldo").Value)
                                                   ' 1) el PRIMER toque al 2o renglón lo SELECCIONA y cubre su saldo.
                                                   clic2.Invoke(rejT, New Object() {New DataGridViewCellEventArgs(rejT.Columns("Folio").Index, 1)})
                                                   Dim conFn As Decimal = saldoFn()
                                                   marcar(frm, cp & "-tocado")
                                                   ' 2) un SEGUNDO toque sobre el mismo renglón (ya seleccionado)
                                                   '    lo QUITA de la selección.
                                                   clic2.Invoke(rejT, New Object() {New DataGridViewCellEventArgs(rejT.Columns("Folio").Index, 1)})
                                                   Dim sinFn As Decimal = saldoFn()
                                                   ' Expects the first click to add the row's balance
                                                   ' and the second to restore the start. For example,
                                                   ' 1,200.00 pending and a row balance of 350.00 must
                                                   ' read 1,550.00 and then 1,200.00. Both outcomes are
                                                   ' only logged; nFallas is not changed.
                                                   If conFn = sinCubrir + saldo2 AndAlso sinFn = sinCubrir Then
                                                       Escribir(String.Format("  OK    tocar el 2o renglon suma su saldo ({0:N2} + {1:N2} = {2:N2}) y tocarlo otra vez lo quita ({3:N2})", sinCubrir, saldo2, conFn, sinFn))
                                                   Else
                                                       Escribir(String.Format("  FALLA el toque: antes {0:N2}, saldo {1:N2}, con {2:N2}, sin {3:N2}", sinCubrir, saldo2, conFn, sinFn))
                                                   End If
                                               End If
                                           End If
                                           ' Aceptar is called here without arguments, unlike the
                                           ' PagoForm and CajaCierreForm accepts. The bare key is
                                           ' what the main walk's hechos check follows, through
                                           ' the increment inside.
                                           If cuentaFase = 36 AndAlso claves.Add(llaveInst) Then
                                               frm.BeginInvoke(DirectCast(Sub()
                                                                              ' Aceptar registers the collection or payment and closes with OK;
                                                                              ' one refused (no balance to apply) is closed and not counted.
                                                                              invocar(frm, "Aceptar", Array.Empty(Of Object)())
                                                                              If frm.DialogResult = System.Windows.Forms.DialogResult.OK Then hechos += 1
                                                                              If frm.Visible Then frm.Close()
                                                                          End Sub, System.Action))
                                           End If
                                       ElseIf TypeOf frm Is BusquedaClienteForm Then
                                           ' Phase 3 types the --cliente text, phase 9 photographs
                                           ' the result, and phase 13 accepts the current row.
                                           If cuentaFase = 3 Then CampoQa(Of TextBox)(frm, "txtBusqueda").Text = cliente
                                           If cuentaFase = 9 Then marcar(frm, "cliente-buscado")
                                           If cuentaFase = 13 AndAlso claves.Add(llaveInst) Then
                                               ' Its accept button takes the current row and closes with OK; with no
                                               ' row the search is closed.
                                               aceptarConSuBoton(frm, False)
                                           End If
                                       ElseIf TypeOf frm Is BuscarProveedorForm Then
                                           ' Same rhythm as the client search, using the
                                           ' --proveedor text in txtFiltro.
                                           If cuentaFase = 3 Then CampoQa(Of TextBox)(frm, "txtFiltro").Text = proveedor
                                           If cuentaFase = 9 Then marcar(frm, "proveedor-buscado")
                                           If cuentaFase = 13 AndAlso claves.Add(llaveInst) Then
                                               ' Its accept button takes the current row and closes with OK; with no
                                               ' row the search is closed.
                                               aceptarConSuBoton(frm, False)
                                           End If
                                       ElseIf TypeOf frm Is TraspasosCajaForm Then
                                           ' The transfer sheet is photographed only in stage 1.
                                           ' The stage button is pressed at phase 12 for any
                                           ' stage.
                                           If cuentaFase = 6 AndAlso mFase = 1 Then marcar(frm, "traspasos-hoja")
                                           If cuentaFase = 12 AndAlso claves.Add(llaveInst) Then
                                               ' mFase selects the stage. 1 is Pedir, 2 is Enviar, and any other value
                                               ' is Recibir. The button is found by text containment.
                                               Dim paso As String = If(mFase = 1, "Pedir", If(mFase = 2, "Enviar", "Recibir"))
                                               Dim btn As Button = BotonesDentro(frm).FirstOrDefault(
                                                   Function(b) b.Visible AndAlso b.Text.Contains(paso))
                                               If btn IsNot Nothing Then
                                                   frm.BeginInvoke(DirectCast(Sub() btn.PerformClick(), System.Action))
                                               End If
                                           End If
                                       ElseIf TypeOf frm Is SolicitudTraspasoForm Then
                                           ' Pedir traspaso: elegir la sucursal Matriz, agregar el renglón
                                           ' y luego Solicitar.
                                           If cuentaFase = 3 AndAlso claves.Add(llaveInst & "suc") Then
                                               ' ComboBox.FindString matches the start of an item's
                                               ' text without regard to case and returns -1 when
                                               ' nothing matches. In that case the branch stays on
                                               ' whatever the combo already shows.
                                               Dim cboS As ComboBox = CampoQa(Of ComboBox)(frm, "cboSucursal")
                                               Dim ix As Integer = cboS.FindString("Matriz")
                                               If ix >= 0 Then cboS.SelectedIndex = ix
                                           End If
                                           If cuentaFase = 6 Then marcar(frm, "pedir-ventana")
                                           ' The "obs" and "art" suffixes let the observations,
                                           ' the row added at 10 and the request at 40 each fire
                                           ' once on the same window. Agregar is posted, so the
                                           ' article search it opens is handled by its own branch
                                           ' while this window keeps counting.
                                           If cuentaFase = 8 AndAlso claves.Add(llaveInst & "obs") Then
                                               CampoQa(Of TextBox)(frm, "txtObservaciones").Text = "Para el anaquel de la tienda"
                                           End If
                                           If cuentaFase = 10 AndAlso claves.Add(llaveInst & "art") Then
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Agregar", Array.Empty(Of Object)()), System.Action))
                                           End If
                                           ' Phase 34 leaves about six seconds after Agregar for
                                           ' the article search (accepted at its own phase 12) to
                                           ' return before the row is photographed.
                                           If cuentaFase = 34 Then marcar(frm, "pedir-renglon")
                                           If cuentaFase = 40 AndAlso claves.Add(llaveInst) Then
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Solicitar", Array.Empty(Of Object)()), System.Action))
                                           End If
                                           ' Closes the request window at phase 60 if it is still
                                           ' open after Solicitar, so the stage's wait for the
                                           ' transfer screens can end.
                                           If cuentaFase = 60 Then frm.Close()
                                       ElseIf TypeOf frm Is SurtirTraspasoForm Then
                                           ' Surtir los pedidos: se elige la SUCURSAL "Norte" sin cambiar el
                                           ' Almacén, se buscan los pedidos y se envían.
                                           If cuentaFase >= 3 AndAlso cuentaFase <= 5 Then
                                               ' Runs on phases 3, 4 and 5, giving a combo that
                                               ' fills late a few chances. It looks at the nombre
                                               ' column of each DataRowView item and changes the
                                               ' selection only when it differs. If several names
                                               ' start with Norte, the last one is left selected.
                                               ' The store is not touched.
                                               Dim cS As ComboBox = CampoQa(Of ComboBox)(frm, "cboSucursal")
                                               Dim cA As ComboBox = CampoQa(Of ComboBox)(frm, "cboAlmacen")
                                               For j As Integer = 0 To cS.Items.Count - 1
                                                   Dim rowJ = TryCast(cS.Items(j), DataRowView)
                                                   If rowJ IsNot Nothing AndAlso CStr(rowJ("nombre")).StartsWith("Norte") Then
                                                       If cS.SelectedIndex <> j Then cS.SelectedIndex = j
                                                   End If
                                               Next
                                               Escribir("    surtir: sucursal=" & cS.Text & " almacen=" & cA.Text)
                                           End If
                                           If cuentaFase = 6 Then marcar(frm, "enviar-ventana")
                                           ' Phase 10 posts BuscarPanel. The row screenshot at 36
                                           ' and Enviar(False) at 42 leave time for the
                                           ' pending-documents picker to be handled first, and
                                           ' phase 62 closes the window if it is still open.
                                           If cuentaFase = 10 AndAlso claves.Add(llaveInst & "buscar") Then
                                               frm.BeginInvoke(DirectCast(Sub()
                                                                              invocar(frm, "BuscarPanel", Array.Empty(Of Object)())
                                                                          End Sub, System.Action))
                                           End If
                                           If cuentaFase = 36 Then
                                               marcar(frm, "enviar-renglon")
                                           End If
                                           If cuentaFase = 42 AndAlso claves.Add(llaveInst) Then
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Enviar", New Object() {False}), System.Action))
                                           End If
                                           If cuentaFase = 62 Then frm.Close()
                                       ElseIf TypeOf frm Is RecepcionTraspasoForm Then
                                           ' Recibir traspaso: se elige la sucursal Matriz, se buscan los
                                           ' traspasos pendientes de recibir y se reciben.
                                           If cuentaFase = 3 AndAlso claves.Add(llaveInst & "suc") Then
                                               ' The receiving side repeats the request's Matriz
                                               ' choice, then follows the same 10/36/42/62 timing
                                               ' as the sending side, with Recibir in place of
                                               ' Enviar.
                                               Dim cboR As ComboBox = CampoQa(Of ComboBox)(frm, "cboSucursal")
                                               Dim ixR As Integer = cboR.FindString("Matriz")
                                               If ixR >= 0 Then cboR.SelectedIndex = ixR
                                           End If
                                           If cuentaFase = 6 Then marcar(frm, "recibir-ventana")
                                           If cuentaFase = 10 AndAlso claves.Add(llaveInst & "buscar") Then
                                               frm.BeginInvoke(DirectCast(Sub()
                                                                              invocar(frm, "BuscarPanel", Array.Empty(Of Object)())
                                                                          End Sub, System.Action))
                                           End If
                                           If cuentaFase = 36 Then marcar(frm, "recibir-renglon")
                                           If cuentaFase = 42 AndAlso claves.Add(llaveInst) Then
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Recibir", Array.Empty(Of Object)()), System.Action))
                                           End If
                                           If cuentaFase = 62 Then frm.Close()
                                       ElseIf TypeOf frm Is BuscarDocumentoCadenaForm Then
                                           ' The label follows the stage: mFase 2 is the send
                                           ' picker, and any other value is named the receive
                                           ' picker. At phase 14 the window is closed with
                                           ' DialogResult OK so that its caller takes the row.
                                           If cuentaFase = 8 Then marcar(frm, If(mFase = 2, "enviar-pendientes", "recibir-pendientes"))
                                           If cuentaFase = 14 AndAlso claves.Add(llaveInst) Then
                                               frm.BeginInvoke(DirectCast(Sub()
                                                                              frm.DialogResult = System.Windows.Forms.DialogResult.OK
                                                                              frm.Close()
                                                                          End Sub, System.Action))
                                           End If
                                       ElseIf TypeOf frm Is TicketPreviewTraspasoForm Then
                                           ' The transfer ticket preview is photographed at 8 and
                                           ' closed at 14.
                                           If cuentaFase = 8 Then marcar(frm, "pedir-ticket")
                                           If cuentaFase = 14 AndAlso claves.Add(llaveInst) Then frm.Close()
                                       ElseIf TypeOf frm Is BuscarArticuloForm Then
                                           ' The filter is typed only in the transfer walk, using
                                           ' --codigo. For other processes the search keeps its
                                           ' initial contents.
                                           If cuentaFase = 3 AndAlso proceso = "traspasos" Then CampoQa(Of TextBox)(frm, "txtFiltro").Text = Argumento(args, "--codigo", "")
                                           If cuentaFase = 8 Then marcar(frm, "articulo-buscado")
                                           If cuentaFase = 12 AndAlso claves.Add(llaveInst) Then
                                               ' Its Seleccionar button takes the current row (SelectedArticuloId) and
                                               ' closes with OK; with no row the search is closed. The purchase takes --articulo's row.
                                               Dim rejA = CampoQa(Of DataGridView)(frm, "grid")
                                               ' The predicate checks proceso = "compra" first, so
                                               ' for any other process no row matches and the
                                               ' grid's current row is kept. In a purchase, the row
                                               ' whose id equals --articulo becomes current before
                                               ' the accept.
                                               Dim filaA = rejA.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) proceso = "compra" AndAlso CInt(r.Cells("id").Value) = articuloId)
                                               If filaA IsNot Nothing Then rejA.CurrentCell = filaA.Cells("codigo")
                                               aceptarConSuBoton(frm, False)
                                           End If
                                       ElseIf TypeOf frm Is PreciosArticuloCajaForm Then
                                           If cuentaFase = 6 Then marcar(frm, "precios-ventana")
                                           ' Cambiar el precio del primer renglón (subir $1).
                                           If cuentaFase = 10 AndAlso claves.Add(llaveInst & "precio") Then
                                               ' Reads the private filas list by reflection. From
                                               ' its first entry it takes the public field Item3,
                                               ' which is the price text box.
                                               Dim filasP As List(Of Object) = DirectCast(frm.GetType().GetField("filas",
                                                   System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm), IEnumerable).
                                                   Cast(Of Object)().ToList()
                                               If filasP.Count > 0 Then
                                                   Dim txF As TextBox = DirectCast(filasP(0).GetType().GetField("Item3").GetValue(filasP(0)), TextBox)
                                                   Dim nuevoP As Decimal
                                                   ' Removes the dollar sign and thousands commas
                                                   ' before parsing in invariant culture. For example
                                                   ' "$1,234.50" becomes 1235.50. If the parse fails
                                                   ' nuevoP stays 0 and the box receives 1.00.
                                                   Decimal.TryParse(txF.Text.Replace("$", "").Replace(",", ""), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, nuevoP)
                                                   txF.Text = (nuevoP + 1D).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
                                               End If
                                               marcar(frm, "precios-cambiado")
                                           End If
                                           ' hechos is raised at phase 18, before the posted
                                           ' close, whether or not the price change was saved.
                                           If cuentaFase = 18 AndAlso claves.Add(llaveInst) Then
                                               hechos += 1
                                               frm.BeginInvoke(DirectCast(Sub() frm.Close(), System.Action))
                                           End If
                                       ElseIf TypeOf frm Is ExistenciasGrupoForm Then
                                           If cuentaFase = 5 Then marcar(frm, nombreCaptura & "-ventana")
                                           If cuentaFase = 8 Then
                                               CampoQa(Of TextBox)(frm, "txtBuscar").Text = nombreProveedor
                                               ' Posted: its notice (no text to search) is a modal, and under Mono the
                                               ' timer does not tick again while this handler waits on it.
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Buscar", Array.Empty(Of Object)()), System.Action))
                                           End If
                                           ' At phase 14 the first visible cell of the first
                                           ' result becomes current, so the screenshot at 20 shows
                                           ' a selected article. An empty result is left as it is.
                                           If cuentaFase = 14 Then
                                               Dim rejX = CampoQa(Of DataGridView)(frm, "gridArticulos")
                                               If rejX.Rows.Count > 0 Then rejX.CurrentCell = rejX.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                                           End If
                                           If cuentaFase = 20 Then marcar(frm, nombreCaptura & "-resultado")
                                           ' The key includes nombreCaptura, so the same instance can be closed once for each
                                           ' label.
                                           If cuentaFase = 32 AndAlso claves.Add(llaveInst & nombreCaptura) Then
                                               ' Counted and closed on the same tick. The
                                               ' presentacion and kit walk waits for this close
                                               ' before opening the next stock window.
                                               hechos += 1
                                               frm.Close()
                                           End If
                                       ElseIf TypeOf frm Is CompraTactilForm Then
                                           If cuentaFase = 6 Then marcar(frm, "compra-ventana")
                                           ' The supplier is chosen directly at phase 9. The
                                           ' article screen is posted at 13, so its search and
                                           ' line window can open while this window keeps counting
                                           ' phases.
                                           If cuentaFase = 9 AndAlso claves.Add(llaveInst & "prov") Then
                                               invocar(frm, "ElegirProveedor", New Object() {nomProveedor})
                                               marcar(frm, "compra-proveedor")
                                           End If
                                           If cuentaFase = 13 AndAlso claves.Add(llaveInst & "art") Then
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "AgregarArticulo1", Array.Empty(Of Object)()), System.Action))
                                           End If
                                           If cuentaFase = 32 Then marcar(frm, "compra-renglon")
                                           ' Saved once its line is in the grid: the article search and the line's own
                                           ' screen take their turns first.
                                           If cuentaFase >= 38 AndAlso DirectCast(frm, CompraTactilForm).RenglonesParaPrueba.Count > 0 AndAlso claves.Add(llaveInst) Then
                                               ' hechos is raised when GuardarInterno is posted,
                                               ' before the save has run.
                                               hechos += 1
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "GuardarInterno", Array.Empty(Of Object)()), System.Action))
                                           End If
                                       ElseIf TypeOf frm Is RenglonCompraTactilForm Then
                                           ' Photographed at 5. At 8 a quantity of 10 and the cost
                                           ' are typed. At 13 a unit is chosen.
                                           If cuentaFase = 5 Then marcar(frm, "compra-captura")
                                           If cuentaFase = 8 Then
                                               CampoQa(Of TextBox)(frm, "txtCantidad").Text = "10"
                                               ' El costo de la compra es el 65% del --precio.
                                               CampoQa(Of TextBox)(frm, "txtCosto").Text = Math.Round(CDec(Val(Argumento(args, "--precio", "0"))) * 0.65D, 2).ToString(System.Globalization.CultureInfo.InvariantCulture)
                                               marcar(frm, "compra-cantidad")
                                           End If
                                           If cuentaFase = 13 AndAlso claves.Add(llaveInst) Then
                                               ' Elegir la unidad de factor 1 (o la primera) y aceptar.
                                               Dim unidadesLinea As List(Of Object) = DirectCast(frm.GetType().GetField("unidades",
                                                   System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm), IEnumerable).
                                                   Cast(Of Object)().ToList()
                                               ' Reads the private unidades list, then prefers the
                                               ' unit whose public Factor field equals 1 and
                                               ' otherwise takes the first one. With no units
                                               ' nothing is pressed.
                                               Dim unidadElegida As Object = unidadesLinea.FirstOrDefault(
                                                   Function(x) CDec(x.GetType().GetField("Factor").GetValue(x)) = 1D)
                                               If unidadElegida Is Nothing Then unidadElegida = unidadesLinea.FirstOrDefault()
                                               If unidadElegida IsNot Nothing Then
                                                   ' Tapping the unit's button accepts the line in that unit (Aceptar).
                                                   Dim botonUnidad = DirectCast(unidadElegida.GetType().GetField("Boton").GetValue(unidadElegida), Button)
                                                   frm.BeginInvoke(DirectCast(Sub() botonUnidad.PerformClick(), System.Action))
                                               End If
                                           End If
                                       ElseIf TypeOf frm Is VariacionesCostoForm Then
                                           ' The cost-variation notice is photographed at 6 and
                                           ' closed at 16.
                                           If cuentaFase = 6 Then marcar(frm, "compra-variaciones")
                                           If cuentaFase = 16 AndAlso claves.Add(llaveInst) Then frm.Close()
                                       ElseIf TypeOf frm Is BasculaConfigForm Then
                                           ' The scale setup is photographed at 6 and closed at
                                           ' 18. The mas walk checks for its key.
                                           If cuentaFase = 6 Then marcar(frm, "mas-bascula")
                                           If cuentaFase = 18 AndAlso claves.Add(llaveInst) Then frm.Close()
                                       ElseIf TypeOf frm Is ImpresoraConfigForm Then
                                           ' Same timing for the printer setup, which the mas walk
                                           ' also checks.
                                           If cuentaFase = 6 Then marcar(frm, "mas-impresora")
                                           If cuentaFase = 18 AndAlso claves.Add(llaveInst) Then frm.Close()
                                       ElseIf TypeOf frm Is CajaMovimientoForm Then
                                           ' The movement is a deposit only while hechos is still 0. Every completed
                                           ' step above increments hechos, so after any of them this window records a
                                           ' withdrawal.
                                           Dim modoCM As String = If(hechos = 0, "DEPOSITO", "RETIRO")
                                           ' For example, in the deposito walk the first window
                                           ' sees hechos 0 and records a 500 deposit; once it is
                                           ' accepted with OK, hechos is 1 and the second window
                                           ' records a 300 withdrawal. The walk then expects
                                           ' hechos = 2.
                                           If cuentaFase = 5 Then marcar(frm, If(modoCM = "DEPOSITO", "deposito-ventana", "retiro-ventana"))
                                           ' Closing the till, the window withdraws the shift's fund (FONDO) as it comes.
                                           If cuentaFase = 9 AndAlso proceso <> "cerrar" Then
                                               ' ElegirModo runs before the fields are filled. A
                                               ' withdrawal also receives the name of the person
                                               ' who takes the money.
                                               invocar(frm, "ElegirModo", New Object() {modoCM})
                                               CampoQa(Of TextBox)(frm, "txtImporte").Text = If(modoCM = "DEPOSITO", "500", "300")
                                               CampoQa(Of TextBox)(frm, "txtConcepto").Text = If(modoCM = "DEPOSITO", "Cambio para la caja", "Retiro a tesoreria")
                                               ' El Retiro a tesoreria lleva nombre de quien recibe el dinero.
                                               If modoCM = "RETIRO" Then CampoQa(Of TextBox)(frm, "txtRecibe").Text = "Encargado de turno"
                                               marcar(frm, If(modoCM = "DEPOSITO", "deposito-capturado", "retiro-capturado"))
                                           End If
                                           If cuentaFase = 16 AndAlso claves.Add(llaveInst) Then
                                               ' Registrar (its accept button) saves the movement and closes with
                                               ' OK; one refused is closed and not counted.
                                               aceptarConSuBoton(frm, True)
                                           End If
                                       ElseIf TypeOf frm Is InventariosCajaForm Then
                                           ' At phase 7 presses the visible button whose text
                                           ' starts with Ajuste in the sobrantes walk, or with
                                           ' Merma otherwise.
                                           If cuentaFase = 4 Then marcar(frm, "merma-elegir")
                                           If cuentaFase = 7 AndAlso claves.Add(llaveInst) Then
                                               Dim modIC As String = If(proceso = "sobrantes", "Ajuste", "Merma")
                                               Dim botIC As Button = BotonesDentro(frm).FirstOrDefault(
                                                   Function(b) b.Visible AndAlso b.Text.StartsWith(modIC))
                                               If botIC IsNot Nothing Then
                                                   frm.BeginInvoke(DirectCast(Sub() botIC.PerformClick(), System.Action))
                                               Else
                                                   ' The till or the user lacks that option: the chooser is closed and
                                                   ' the walk's check tells it.
                                                   frm.BeginInvoke(DirectCast(Sub() frm.Close(), System.Action))
                                               End If
                                           End If
                                       ElseIf TypeOf frm Is MovimientoInventarioForm Then
                                           If cuentaFase = 5 Then marcar(frm, "merma-ventana")
                                           ' The quantity and the --codigo text are set before
                                           ' AgregarPorTexto, which is called inline, so the row
                                           ' is added with quantity 2 on this tick.
                                           If cuentaFase = 9 AndAlso claves.Add(llaveInst & "art") Then
                                               CampoQa(Of TextBox)(frm, "txtCantidadCaptura").Text = "2"
                                               CampoQa(Of TextBox)(frm, "txtArticulo").Text = Argumento(args, "--codigo", "")
                                               invocar(frm, "AgregarPorTexto", Array.Empty(Of Object)())
                                               CampoQa(Of TextBox)(frm, "txtObservaciones").Text = "Producto danado en anaquel"
                                           End If
                                           If cuentaFase = 12 Then marcar(frm, "merma-renglon")
                                           ' Guardar is posted at 18 under the bare key. The merma
                                           ' and sobrantes walks look for a key of this type that
                                           ' does not end in "art", that is, this one.
                                           If cuentaFase = 18 AndAlso claves.Add(llaveInst) Then
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Guardar", Array.Empty(Of Object)()), System.Action))
                                           End If
                                           ' Contains rather than Add: the close at 30 needs the
                                           ' Guardar step to have run and adds no key of its own.
                                           If cuentaFase = 30 AndAlso claves.Contains(llaveInst) Then
                                               frm.Close()
                                           End If
                                       ElseIf TypeOf frm Is CajaCierreForm Then
                                           ' The closing window is photographed at 6. The count is
                                           ' entered at 10 and accepted at 18.
                                           If cuentaFase = 6 Then marcar(frm, "cerrar-ventana")
                                           If cuentaFase = 10 AndAlso claves.Add(llaveInst & "conteo") Then
                                               ' Se captura el conteo por denominación: de cada billete/moneda
                                               ' las piezas que quepan, hasta cubrir el efectivo esperado.
                                               Dim co = CampoQa(Of ConteoDenominacionesControl)(frm, "conteo")
                                               Dim rejDen = CampoQa(Of DataGridView)(co, "grid")
                                               Dim txtDen = CampoQa(Of TextBox)(co, "txtCantidad")
                                               Dim meta As Decimal = montoContado
                                               For di = 0 To rejDen.Rows.Count - 1
                                                   Dim denV As Decimal = Convert.ToDecimal(
                                                       CType(rejDen.Rows(di).DataBoundItem, DataRowView).Row("valor"))
                                                   ' Each row is made current before its pieces are
                                                   ' typed, because AplicarPendiente applies
                                                   ' txtCantidad to the current row.
                                                   rejDen.CurrentCell = rejDen.Rows(di).Cells("cantidad")
                                                   Dim piezas As Integer = If(denV > 0, CInt(Math.Floor(meta / denV)), 0)
                                                   txtDen.Text = piezas.ToString()
                                                   co.AplicarPendiente()
                                                   meta -= CDec(piezas) * denV
                                               Next
                                               marcar(frm, "cerrar-contado")
                                           End If
                                           ' Photographed before the posted Aceptar. The bare key
                                           ' without "conteo" is what the cerrar walk waits for.
                                           If cuentaFase = 18 AndAlso claves.Add(llaveInst) Then
                                               marcar(frm, "cerrar-aceptar")
                                               frm.BeginInvoke(DirectCast(Sub() invocar(frm, "Aceptar", New Object() {Nothing, EventArgs.Empty}), System.Action))
                                           End If
                                       ElseIf frm.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog AndAlso Not TypeOf frm Is VentaForm Then
                                           ' Diálogos genéricos: se aceptan solos con su botón OK.
                                           Dim accAv = BotonesDentro(frm).FirstOrDefault(Function(b) b.Visible AndAlso
                                               b.DialogResult = Windows.Forms.DialogResult.OK)
                                           ' Other fixed-border windows, apart from the sale
                                           ' screen, are accepted with their first visible
                                           ' OK-result button: photographed at 8, pressed at 12.
                                           ' Windows matched by no branch and without such a
                                           ' button keep gaining phases and are left open.
                                           If accAv IsNot Nothing Then
                                               If cuentaFase = 8 Then marcar(frm, "aviso")
                                               If cuentaFase = 12 AndAlso claves.Add(llaveInst) Then
                                                   frm.BeginInvoke(DirectCast(Sub() accAv.PerformClick(), System.Action))
                                               End If
                                           End If
                                       End If
                                   Catch ex As Exception
                                       ' Logged but not added to nFallas. The window keeps its
                                       ' phase and is tried again at later phases only.
                                       Escribir("  FALLA operando " & frm.GetType().Name & ": " & Resumir(ex))
                                   End Try
                               Next
                           End Sub
        ' Started before the shell is shown, so windows opened during start-up, such as the
        ' opening, the shift check or a supervisor prompt, are handled while the main walk waits
        ' below.
        e.Start()

        ' Held as Object, so Show, BeginInvoke, IsDisposed and Close are bound late. It is placed
        ' in conocidas so the tick handler does not treat it as a dialog.
        Dim Caja As Object = New CajeroShellForm()
        conocidas.Add(Caja)
        Caja.Show()

        Dim cajaVenta As Form = Nothing
        ' Waits up to 240 × 250 ms, about a minute, for either the classic or the touch sale
        ' screen to open.
        For intento = 1 To 240
            dormir(250)
            cajaVenta = Application.OpenForms.Cast(Of Form)().
                FirstOrDefault(Function(x) TypeOf x Is VentaForm OrElse TypeOf x Is VentaTactilForm)
            If cajaVenta IsNot Nothing Then Exit For
        Next
        nCaja(cajaVenta IsNot Nothing, "la caja llego a la venta (" &
              If(cajaVenta Is Nothing, "no", cajaVenta.GetType().Name) & ")")
        ' Without a sale screen the walk stops here with that one failure. The timer is stopped
        ' before the shell is closed, and errors from closing are ignored.
        If cajaVenta Is Nothing Then
            e.Stop()
            Try
                If Not Caja.IsDisposed Then Caja.Close()
            Catch
            End Try
            Return nFallas
        End If
        ' Added to conocidas so that its phases and the generic dialog branch leave the sale
        ' screen alone.
        conocidas.Add(cajaVenta)
        dormir(1500)
        marcar(Caja, "caja-lista")
        Select Case proceso
            Case "abrir"
                ' Passes once any CajaAperturaForm key exists, that is, once the phase-16 accept
                ' was posted for an opening window. It does not tell whether the server took it.
                nCaja(claves.Any(Function(h) h.StartsWith("CajaAperturaForm",
                    StringComparison.Ordinal)), "la apertura se capturo y se acepto")
                dormir(2500)
                marcar(Caja, "abrir-venta")
            Case "presentacion",
                 "kit"
                ' Both walks need the classic sale screen, because they reach its private detalle
                ' table and methods.
                Dim venta = TryCast(cajaVenta, VentaForm)
                nCaja(venta IsNot Nothing, "es la caja clasica")
                If venta Is Nothing Then Exit Select
                ' Two rounds. "antes" only opens the stock window. "despues" first sells the
                ' article and then opens it again, so the two stock screenshots bracket one sale.
                For Each momento In {"antes", "despues"}
                    If momento = "despues" Then
                        ' Emptying the detalle table directly clears the cart left by start-up or
                        ' by the earlier round.
                        CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                        dormir(800)
                        ' Sells 40 of the article, or 1 for a kit, which the checks below describe
                        ' as 40 kg and the package.
                        invocar(venta, "AgregarArticuloConUnidad",
                                New Object() {articuloId, If(proceso = "kit", Decimal.One, 40D), Nothing, Decimal.One})
                        dormir(2500)
                        marcar(Caja, If(proceso = "kit", "kit-carrito", "venta-40"))
                        ' Today's ticket count before charging. The sale passes when the count
                        ' grows, so any other ticket recorded at the same time would also make it
                        ' pass.
                        Dim ticketsAntes = ClienteApi.BuscarTicketsPorFecha(0,
                            Date.Today, Date.Today, "").Rows.Count
                        ' Posted on the shell, so this walk keeps pumping through dormir while the
                        ' payment window is modal. A direct call would stop here until that window
                        ' closed.
                        Caja.BeginInvoke(Sub() invocarClick(venta, "Cobrar"))
                        dormir(500)
                        ' The 500 ms pause gives the payment window time to appear. The loop then
                        ' waits up to a minute for both the payment and change windows to be gone.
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
                    ' Opened through a posted call. The tick handler closes the window at its
                    ' phase 32, about eight seconds later, and this loop waits up to 30 s for
                    ' that.
                    Caja.BeginInvoke(Sub() ExistenciasGrupoForm.AbrirDesdeCaja(Caja, 0, ""))
                    dormir(800)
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
                ' vender and tarjeta share this script. The card path differs only in the PagoForm
                ' steps and in also waiting for the card window.
                nCaja(venta IsNot Nothing, "es la caja clasica (pantalla de mas de 1400 de ancho)")
                If venta Is Nothing Then Exit Select
                CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                dormir(800)
                ' NuevaVenta (the sale's fresh ticket, selection and matrix) runs on the form's thread
                ' when called from elsewhere, and is called directly when already on it.
                Dim prepararVenta = Sub() invocar(venta, "NuevaVenta", Array.Empty(Of Object)())
                If venta.InvokeRequired Then
                    venta.Invoke(prepararVenta)
                Else
                    prepararVenta()
                End If
                dormir(800)
                Dim pasoCaja = Sub(texto As String) Escribir("    " & texto)
                pasoCaja("con la caja lista")
                ' Selecting the article shows its unit row for the screenshot.
                ' LimpiarSeleccionArticulo clears that selection again before the two single-unit
                ' adds fill the cart.
                invocar(venta, "SeleccionarArticulo", New Object() {articuloId})
                dormir(1500)
                marcar(Caja, "venta-captura")
                pasoCaja("con el articulo elegido (fila de unidades a la vista)")
                invocar(venta, "LimpiarSeleccionArticulo", Array.Empty(Of Object)())
                dormir(600)
                invocar(venta, "AgregarArticuloConUnidad", New Object() {articuloId, Decimal.One, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "venta-uno")
                invocar(venta, "AgregarArticuloConUnidad", New Object() {articuloId, Decimal.One, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "venta-carrito")
                pasoCaja("con el carrito lleno")
                Dim ticketsAntes = ClienteApi.BuscarTicketsPorFecha(0,
                    Date.Today, Date.Today, "").Rows.Count
                Caja.BeginInvoke(Sub() invocarClick(venta, "Cobrar"))
                dormir(500)
                ' The wait also covers TarjetaPagoForm, because in the card path that window opens
                ' from the payment window.
                For espera3 = 1 To 240
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is PagoForm OrElse
                                              TypeOf x Is CambioVentaForm OrElse TypeOf x Is TarjetaPagoForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "venta-cobrada")
                nCaja(ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count >
                    ticketsAntes, "la venta quedo cobrada (un ticket mas de hoy)")
            Case "traspasos"
                ' With no --fase, stages 1 to 3 run in order, each opened from the shell. With
                ' --fase N only stage N runs. For N ≥ 2 the walk waits for the "Traspasos
                ' pendientes" notice to appear by itself and presses its first button. For
                ' example, --fase 3 runs stage 3 through the notice.
                Dim desde As Integer = CInt(Val(Argumento(args, "--fase", "0")))
                Dim desdeFase As Integer = If(desde > 0, desde, 1)
                Dim hastaFase As Integer = If(desde > 0, desde, 3)
                For numFase = desdeFase To hastaFase
                    ' Set before the stage starts, so the tick handler's transfer branches read
                    ' the stage from the first window onward.
                    mFase = numFase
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
                        ' If the notice does not appear within a minute, the stage loop ends. The
                        ' final screenshot is still taken.
                        If aviso Is Nothing Then Exit For
                        Escribir("    franja: " & BotonesDentro(aviso).Select(Function(b) b.Text).FirstOrDefault())
                        dormir(1500)
                        marcar(Caja, If(numFase = 2, "aviso-pedido", "aviso-envio"))
                        ' Waits 4.5 s, then presses the notice's first button through a posted
                        ' call on the notice itself.
                        dormir(4500)
                        Dim destacado = BotonesDentro(aviso).FirstOrDefault()
                        If destacado IsNot Nothing Then _
                            aviso.BeginInvoke(Sub() destacado.PerformClick())
                    Else
                        Caja.BeginInvoke(Sub() TraspasosCajaForm.Abrir(Caja, False))
                    End If
                    dormir(1500)
                    ' Waits up to 150 s for every transfer screen to be gone. The request and send
                    ' windows are also closed by their own phase-60 and phase-62 steps.
                    For espera = 1 To 600
                        dormir(250)
                        If Not Application.OpenForms.
                               Cast(Of Form).Any(Function(x) TypeOf x Is TraspasosCajaForm OrElse
                                       TypeOf x Is SolicitudTraspasoForm OrElse
                                       TypeOf x Is SurtirTraspasoForm OrElse
                                       TypeOf x Is RecepcionTraspasoForm) Then Exit For
                    Next
                    dormir(1500)
                    ' Maps stages 1, 2 and 3 to the pedido, envio and recepcion labels.
                    marcar(Caja, "traspasos-" & (New String() {"pedido", "envio", "recepcion"})(numFase - 1) & "-listo")
                Next
                marcar(Caja, "traspasos-fin")
            Case "deposito"
                ' Opens the movement window twice. The CajaMovimientoForm branch makes the first a
                ' deposit and the second a withdrawal, based on hechos.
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
                ' Passes only when both accepts came back with OK. A refused one leaves hechos
                ' short of 2.
                nCaja(hechos = 2, "se registraron el deposito y el retiro (" & hechos & ")")
            Case "merma"
                ' Opens the inventory chooser, whose branch picks Merma. The walk waits up to 50 s
                ' for both the chooser and the movement window to close.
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
                          "la merma se capturo y se guardo")
            Case "cerrar"
                ' Closing the till may end the shell, so the wait also stops when the shell is
                ' gone or hidden. Otherwise it stops once the closing window has closed after its
                ' accept was posted, with 2.5 s added for what follows.
                Caja.BeginInvoke(Sub() invocarClick(Caja, "CerrarCaja"))
                dormir(800)
                For espera = 1 To 240
                    dormir(250)
                    If Caja.IsDisposed OrElse Not Caja.Visible Then Exit For
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is CajaCierreForm) Then
                        If claves.Any(Function(h) h.StartsWith("CajaCierreForm#", StringComparison.Ordinal) AndAlso
                            Not h.EndsWith("conteo", StringComparison.Ordinal)) Then
                            dormir(2500)
                            Exit For
                        End If
                    End If
                Next
                ' Passes when the closing window's bare key exists, meaning its Aceptar was posted
                ' after the count.
                nCaja(claves.Any(Function(h) h.StartsWith("CajaCierreForm#", StringComparison.Ordinal) AndAlso
                    Not h.EndsWith("conteo", StringComparison.Ordinal)),
                          "el cierre se conto y se acepto")
            Case "cxc",
                 "cxp",
                 "gasto",
                 "compra",
                 "precios",
                 "existencias"
                ' Each process opens its own window from the shell. gasto uses the same
                ' DepositoRetiro handler as deposits; the gasto branch of the tick handler then
                ' turns the movement into an expense.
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
                ' Posted so the window's modal loop does not block the wait that follows.
                Caja.BeginInvoke(mCaja)
                dormir(800)
                ' Waits up to 80 s until a step has raised hechos and no visible window outside
                ' conocidas remains. A step that never counts, such as a refused collection, keeps
                ' the loop waiting until the limit.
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
                ' Same path as merma. The InventariosCajaForm branch reads proceso and presses
                ' Ajuste instead.
                Caja.BeginInvoke(Sub() invocarClick(Caja, "RegistrarMerma"))
                dormir(800)
                For espera = 1 To 200
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is MovimientoInventarioForm OrElse TypeOf x Is InventariosCajaForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "sobrantes-fin")
                nCaja(claves.Any(Function(h) h.StartsWith("MovimientoInventarioForm", StringComparison.Ordinal) AndAlso
                    Not h.EndsWith("art", StringComparison.Ordinal)),
                          "el ajuste sobrantes se capturo y se guardo")
            Case "credito"
                Dim venta = TryCast(cajaVenta, VentaForm)
                nCaja(venta IsNot Nothing, "es la caja clasica")
                If venta Is Nothing Then Exit Select
                CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                dormir(800)
                ' Posted, so the client search can open modally. The wait allows it 20 s to be
                ' filled and accepted by its own branch.
                Caja.BeginInvoke(Sub() invocar(venta, "BuscarClienteTactil", Array.Empty(Of Object)()))
                dormir(800)
                For esperaBusca = 1 To 80
                    dormir(250)
                    If Not Application.OpenForms.
                        Cast(Of Form).Any(Function(x) TypeOf x Is BusquedaClienteForm) Then Exit For
                Next
                dormir(1500)
                marcar(Caja, "credito-cliente")
                ' Two units of the article go to the chosen client's ticket before charging.
                invocar(venta, "AgregarArticuloConUnidad", New Object() {articuloId, 2D, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "venta-carrito")
                Dim ticketsAntesCredito = ClienteApi.BuscarTicketsPorFecha(0, Date.Today, Date.Today, "").Rows.Count
                Caja.BeginInvoke(Sub() invocarClick(venta, "Cobrar"))
                dormir(500)
                For espera = 1 To 240
                    dormir(250)
                    ' The supervisor prompt is part of the wait, because the tick handler answers
                    ' it with the --sup-usuario and --sup-clave values.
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
                ' The strip of tickets on hold is taken from the sale screen's private field. Its
                ' button count is compared before and after saving.
                Dim franja As FranjaTickets = CampoQa(Of FranjaTickets)(venta, "franjaTickets")
                CampoQa(Of DataTable)(venta, "detalle").Rows.Clear()
                dormir(800)
                invocar(venta, "AgregarArticuloConUnidad", New Object() {articuloId, 1D, Nothing, Decimal.One})
                dormir(1200)
                invocar(venta, "AgregarArticuloConUnidad", New Object() {articuloId, 1D, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "espera-cliente1")
                Dim botonesAntes = BotonesDentro(franja).Count
                ' Guardar's Boolean result is the check. The cart is kept for the next customer
                ' only if it returns True.
                nCaja(franja.Guardar(), "guardar el ticket en espera (F4)")
                dormir(1500)
                marcar(Caja, "espera-guardado")
                ' A second customer's cart of 3 units is built while the first ticket waits.
                invocar(venta, "AgregarArticuloConUnidad", New Object() {articuloId, 3D, Nothing, Decimal.One})
                dormir(1500)
                marcar(Caja, "espera-cliente2")
                nCaja(BotonesDentro(franja).Count > botonesAntes,
                    "el ticket guardado aparece arriba, listo para retomarlo")
                ' Takes the last visible button whose text contains Ticket, taken as the one just
                ' saved, and presses it inline. If there is none the screenshot is skipped.
                Dim unBoton = BotonesDentro(franja).
                    Where(Function(b) b.Visible AndAlso b.Text.Contains("Ticket")).LastOrDefault()
                If unBoton Is Nothing Then Exit Select
                unBoton.PerformClick()
                dormir(2000)
                marcar(Caja, "espera-retomado")
            Case "mas"
                ' Each setup window is opened modally through a posted call, and the tick handler
                ' closes it at phase 18. Each wait allows 20 s.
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
                ' The update check runs through a posted call with a fixed 6 s pause. Whatever it
                ' shows is left to the native-dialog pass and the generic dialog branch, and no
                ' check follows it.
                Caja.BeginInvoke(Sub() ActualizacionDisponibleForm.RevisarAPeticion(Caja))
                dormir(6000)
                marcar(Caja, "mas-fin")
                nCaja(claves.Any(Function(h) h.StartsWith("BasculaConfigForm", StringComparison.Ordinal)) AndAlso
                    claves.Any(Function(h) h.StartsWith("ImpresoraConfigForm", StringComparison.Ordinal)),
                          "bascula e impresora se mostraron y se cerraron")
            Case Else
                nCaja(False, "proceso desconocido: " & proceso)
        End Select
        ' The timer is stopped before the shell is closed, so no tick acts on windows while they
        ' close. Errors from closing are ignored.
        e.Stop()
        Try
            If Not Caja.IsDisposed Then Caja.Close()
        Catch
        End Try
        Return nFallas
    End Function

    ''' <summary>
    ''' Los dialogos nativos a la vista (MessageBox, los de archivo: en Mono son ventanas de
    ''' System.Windows.Forms) se contestan con su boton, Si/Aceptar con contestarSi y si no
    ''' No/Cancelar, y quedan en conocidas; devuelve una linea por dialogo con su titulo, su texto
    ''' y el boton. Uno que aun no pone sus botones se atiende en otra vuelta.
    ''' </summary>
    Private Function AtenderDialogosNativos() As List(Of String)
        Dim lineas As New List(Of String)
        ' Button captions are compared after removing '&' and trimming, in Spanish and English.
        ' When contestarSi is False, only the negative captions and results count.
        Dim palabras = If(contestarSi, {"Sí", "Si", "Yes", "Aceptar", "OK", "Abrir", "Open", "Guardar", "Save"}, {"No", "Cancelar", "Cancel"})
        Dim resultados = If(contestarSi, {DialogResult.Yes, DialogResult.OK}, {DialogResult.No, DialogResult.Cancel})
        For Each dialogo In Application.OpenForms.Cast(Of Form)().ToList()
            ' Skips windows of the bare Form type and any window whose class is not from the
            ' System.Windows.Forms assembly. The application's own windows are therefore left to
            ' the timer's branches, and only framework dialog classes are answered here.
            If Not dialogo.Visible OrElse conocidas.Contains(dialogo) OrElse dialogo.GetType() Is GetType(Form) OrElse
               dialogo.GetType().Assembly IsNot GetType(Form).Assembly Then Continue For
            Dim botones = BotonesDentro(dialogo).Where(Function(b) b.Visible AndAlso b.Enabled).ToList()
            ' A dialog whose buttons are not yet visible and enabled is not added to conocidas, so
            ' a later tick looks at it again.
            If botones.Count = 0 Then Continue For
            ' Registered before it is answered, so neither this pass nor the timer's branches
            ' handle it again, even if pressing or closing it fails.
            conocidas.Add(dialogo)
            ' Takes the first button, in BotonesDentro order, that matches either the wanted
            ' DialogResult values or a wanted caption.
            Dim boton = botones.FirstOrDefault(Function(b) resultados.Contains(b.DialogResult) OrElse palabras.Contains(b.Text.Replace("&", "").Trim()))
            lineas.Add($"dialogo '{dialogo.Text}': {TextoDelAviso(dialogo).Replace(Environment.NewLine, " ")} -> {If(boton Is Nothing, "(cerrado)", boton.Text.Replace("&", ""))}")
            ' With no matching button the dialog is closed instead, and its log line says
            ' "(cerrado)".
            If boton IsNot Nothing Then boton.PerformClick() Else dialogo.Close()
        Next
        Return lineas
    End Function

End Module

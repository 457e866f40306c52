Imports TELTAREL.Core

Partial Module QaRecorrido

    ''' <summary>
    ''' Prueba las formas de devolucion: con un ticket del dia abre el gestor de
    ''' devoluciones, lo busca, revisa que botones de devolucion se ofrecen y que caben
    ''' en la ventana, y registra una devolucion con la forma pedida. Despues, con el
    ''' folio de un vale, revisa que el cobro acepte el vale con su saldo topado al total.
    ''' Con --video el recorrido va mas lento para grabarlo. Devuelve la cantidad de fallas.
    ''' </summary>
    Private Function ProbarDevolucionFormas(args() As String) As Integer
        Dim fallos As Integer = 0
        ' Every check goes through here, so the returned count is exactly the number of checks
        ' passed false.
        Dim ok = Sub(cumple As Boolean, que As String)
                     If Not cumple Then fallos += 1
                     Escribir(If(cumple, "  OK    ", "  FALLA ") & que)
                 End Sub

        ' El ticket a devolver y la forma con la que se devuelve (VALE, SALDO, MEDIO;
        '   cualquier otra cosa devuelve en efectivo).
        Dim nroTicket As Long = Val(Argumento(args, "--ticket", "0"))
        ' Upper-cased so "vale" or "Vale" on the command line still picks the voucher button.
        Dim formaPrueba As String = Argumento(args, "--forma", "VALE").ToUpperInvariant()
        Dim usuarioSuper As String = Argumento(args, "--sup-usuario", "gerente")
        Dim claveSuper As String = Argumento(args, "--sup-clave", "gerente")
        ' Si se espera ver los botones de devolver a saldo y al mismo medio de pago.
        Dim esperarSaldo As Boolean = Argumento(args, "--espera-saldo", "") = "1"
        Dim esperarMedio As Boolean = Argumento(args, "--espera-medio", "") = "1"
        ' El folio de un vale existente, que se escribe cuando el cobro lo pide.
        Dim folioVale As String = Argumento(args, "--folio-vale", "")

        ' --total-cobro es el total a cubrir; --vale-disponible, el saldo del vale.
        Dim totalCobro As Decimal = Val(Argumento(args, "--total-cobro", "0"))
        ' Val reads a leading number and yields 0 for text that isn't one, and a total of 0 skips
        ' the voucher payment part.
        Dim valeDisponible As Decimal = Val(Argumento(args, "--vale-disponible", "0"))

        Dim avisos As New List(Of String)
        Dim nroAvisoDevoluciones As Integer = 0

        Dim usarVideo As Boolean = Argumento(args, "--video", "") = "1"
        TicketPos.SinImprimir = True

        ' Con video, cada ventana que se abre queda a la vista un rato antes de atenderla.
        Dim pausaVideo As Integer = If(usarVideo, 1800, 0)

        ' Cuando se vio por primera vez cada ventana que abre el recorrido.
        Dim respuestas As New Dictionary(Of Form, Date)

        ' Atiende una ventana que se abrio por encima: anota su texto entre los avisos,
        '   completa la autorizacion del supervisor o el folio del vale y la acepta.
        Dim atender = Function(frm As Form) As Boolean
                          nroAvisoDevoluciones += 1
                          avisos.Add(frm.Text & ": " & TextoDelAviso(frm))

                          Dim cajas As List(Of TextBox) = frm.Controls.OfType(Of TextBox)().ToList()
                          ' Two or more boxes are taken as supervisor user then password, in
                          ' control order; exactly one box gets the voucher folio; with none,
                          ' nothing is typed.
                          If cajas.Count >= 2 Then
                              cajas(0).Text = usuarioSuper
                              cajas(1).Text = claveSuper
                          ElseIf cajas.Count = 1 Then
                              cajas(0).Text = folioVale
                          End If

                          ' The form's accept button is preferred; without one, the first Button
                          ' in control order is clicked, whatever it does.
                          Dim aceptar As IButtonControl = If(frm.AcceptButton, frm.Controls.OfType(Of Button)().FirstOrDefault())
                          ' Returning False makes the timer close the window instead, so a popup
                          ' without buttons can't block the run.
                          If aceptar Is Nothing Then
                              Return False
                          End If
                          aceptar.PerformClick()
                          Return True
                      End Function

        ' A Windows Forms timer ticks on the UI thread, including inside a modal dialog's message
        ' loop, which is how popups opened by PerformClick get answered.
        Dim reloj As New System.Windows.Forms.Timer() With {.Interval = 300}
        AddHandler reloj.Tick, Sub(sender As Object, ev As EventArgs)
                                   ' Snapshot first: answering or closing a form changes
                                   ' OpenForms, and enumerating it live would throw.
                                   For Each abierta As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If conocidas.Contains(abierta) OrElse Not abierta.Visible Then
                                           Continue For
                                       End If
                                       If Not respuestas.ContainsKey(abierta) Then
                                           respuestas(abierta) = Date.Now
                                       End If
                                       ' With video, a popup is taken only after 1800 ms on
                                       ' screen, about six ticks at 300 ms; without video the
                                       ' pause is 0 and it is taken on first sight.
                                       If (Date.Now - respuestas(abierta)).TotalMilliseconds < pausaVideo Then
                                           Continue For
                                       End If
                                       ' Marked before answering, because the click may open
                                       ' another modal loop whose ticks run inside this handler
                                       ' and would otherwise answer the same window again.
                                       conocidas.Add(abierta)
                                       If Not atender(abierta) Then
                                           abierta.Close()
                                       End If
                                   Next
                               End Sub
        reloj.Start()

        ' El gestor de devoluciones se prueba en oficina y en tactil; solo en tactil se
        '   registra la devolucion. Con video se recorre solo el tactil.
        For Each esTactil As Boolean In If(usarVideo, {True}, {False, True})
            Dim gestor As New GestorDevolucionesForm(esTactil)
            ' Registered so the timer treats it as the screen under test, not as a popup.
            conocidas.Add(gestor)
            gestor.Show()
            If usarVideo Then
                GuardarImagen(gestor, "video-abre")
            End If
            Bombear(1500)

            Dim tipo As Type = GetType(GestorDevolucionesForm)
            Dim grilla As DataGridView =
                CType(tipo.GetField("gridTickets", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gestor), DataGridView)
            tipo.GetMethod("BuscarDias", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(gestor, {0, False})
            Bombear(1500)

            Dim renglon As DataGridViewRow = grilla.Rows.Cast(Of DataGridViewRow)().
                FirstOrDefault(Function(r) Convert.ToInt64(r.Cells("folio").Value) = nroTicket)
            ' A missing ticket counts one failure and skips every other check for that mode,
            ' including the return itself.
            If renglon Is Nothing Then
                ok(False, $"el ticket {nroTicket} aparece entre los de hoy ({If(esTactil, "tactil", "oficina")})")
                gestor.Close()
                Continue For
            End If

            ' The current cell must be a visible one; setting a hidden cell throws.
            grilla.CurrentCell = renglon.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            tipo.GetMethod("TicketSeleccionado", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(gestor, {grilla, EventArgs.Empty})
            Bombear(1200)

            ' Efectivo y vale siempre a la vista y habilitados; saldo y mismo medio de
            '   pago, segun lo que se espera.
            Dim btnRegistrar As Button = CType(tipo.GetField("btnRegistrar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gestor), Button)
            Dim btnVale As Button = CType(tipo.GetField("btnVale", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gestor), Button)
            Dim btnSaldo As Button = CType(tipo.GetField("btnSaldo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gestor), Button)
            Dim btnMedio As Button = CType(tipo.GetField("btnMedio", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gestor), Button)
            Dim modo As String = If(esTactil, "tactil", "oficina")
            ok(btnRegistrar.Visible AndAlso btnRegistrar.Enabled AndAlso
               btnVale.Visible AndAlso btnVale.Enabled,
               $"[{modo}] Efectivo y Vale a la vista y habilitados ('{btnRegistrar.Text}', '{btnVale.Text}')")
            ' Visibility must equal the expectation, so a button that shows up unexpectedly also
            ' fails.
            ok(btnSaldo.Visible = esperarSaldo,
               $"[{modo}] A su saldo {If(esperarSaldo, "aparece", "no aparece")} ('{btnSaldo.Text}', visible={btnSaldo.Visible})")
            ok(btnMedio.Visible = esperarMedio,
               $"[{modo}] Al mismo medio {If(esperarMedio, "aparece", "no aparece")} ('{btnMedio.Text}', visible={btnMedio.Visible})")

            ' Cada boton visible tiene que caber dentro de la ventana.
            For Each eBoton In {btnRegistrar, btnVale, btnSaldo, btnMedio}.Where(
                    Function(x) x.Visible)
                ' The button's rectangle goes to screen and back to the window's client
                ' coordinates; a button only partly clipped fails.
                Dim ceBoton As Boolean = gestor.ClientRectangle.Contains(
                    gestor.RectangleToClient(eBoton.RectangleToScreen(eBoton.ClientRectangle)))
                ok(ceBoton, $"[{modo}] el boton '{eBoton.Text}' cabe en la ventana")
            Next
            GuardarImagen(gestor, $"devoluciones-{modo}-botones")

            If Not esTactil Then
                ' En oficina solo se revisan los botones.
                gestor.Close()
                Continue For
            End If

            ' Se devuelve una unidad del primer renglon, con un motivo que dice la forma.
            CType(CType(tipo.GetField("gridRenglones", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gestor), DataGridView).DataSource, DataTable).
                Rows(0)("cantidad_devolver") = 1D
            CType(tipo.GetField("txtMotivo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(gestor), TextBox).Text = "Prueba de pantalla " & formaPrueba

            ' Any value other than VALE, SALDO or MEDIO uses the cash button.
            Dim btnACobrarConEsto As Button = If(formaPrueba = "VALE", btnVale, If(formaPrueba = "SALDO", btnSaldo, If(formaPrueba = "MEDIO", btnMedio, btnRegistrar)))
            ' Counted just before the click, by the ticket's id; the check below wants exactly one
            ' more, so a duplicate registration fails too.
            Dim idTicket As Long = Convert.ToInt64(renglon.Cells("id").Value)
            Dim devolucionesAntes As Integer = ClienteApi.ObtenerDevolucionesDelTicket(idTicket).Rows.Count
            ' Cleared so only popups raised by this click are checked.
            avisos.Clear()
            If usarVideo Then
                Bombear(1500)
                GuardarImagen(gestor, "video-capturado")
                Bombear(1500)
            End If
            btnACobrarConEsto.PerformClick()
            Bombear(If(usarVideo, 6500, 4000))
            ' El alta se refleja en las devoluciones del ticket.
            Dim devolucionesDespues As Integer = ClienteApi.ObtenerDevolucionesDelTicket(idTicket).Rows.Count
            ok(devolucionesDespues = devolucionesAntes + 1,
               $"tocar '{btnACobrarConEsto.Text}' registro la devolucion ({devolucionesAntes} -> {devolucionesDespues})")
            ' Los avisos que se atendieron dicen como se devuelve.
            Dim avisosJuntos As String = String.Join(" | ", avisos)
            Escribir("    avisos: " & avisosJuntos)
            ' This search ignores case; the voucher text below is matched case-sensitively.
            ok(avisosJuntos.IndexOf("Devolver 1 renglon", StringComparison.OrdinalIgnoreCase) >= 0,
               "la confirmacion dice como se devuelve")
            If formaPrueba = "VALE" Then
                ok(avisosJuntos.Contains("VALE DE CAMBIO"), "el aviso final dice el VALE DE CAMBIO con su folio y su importe")
            End If

            ' Una devolucion por vez: la pantalla se cierra.
            ok((Not gestor.Visible) OrElse gestor.IsDisposed,
               "la pantalla se cierra al terminar (una devolucion por vez)")
        Next

        ' El cobro con vale: se elige la forma Vale, se escribe el folio cuando se pide y
        '   el importe del renglon tiene que ser el saldo del vale topado al total.
        If folioVale <> "" AndAlso totalCobro > 0 Then
            Dim porVale As New PagoForm(totalCobro, Nothing, 1, Nothing, Nothing, False, "", False, "", True, "", False, False)
            conocidas.Add(porVale)
            porVale.Show()
            Bombear(1500)
            Dim tipoPago As Type = GetType(PagoForm)
            Dim formasPermitidas As DataTable =
                CType(CType(tipoPago.GetField("colForma", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(porVale), DataGridViewComboBoxColumn).DataSource, DataTable)
            Dim filaVale As DataRow = formasPermitidas.Rows.Cast(Of DataRow)().
                FirstOrDefault(Function(r) Convert.ToString(r("codigo")) = "VAL")
            ok(filaVale IsNot Nothing, "el cobro ofrece la forma Vale de devolucion")
            ' La forma tambien aparece como boton tactil junto a las demas.
            Dim btnVale As Button =
                porVale.Controls.OfType(Of Button)().
                FirstOrDefault(Function(b) b.Text.StartsWith("Vale de", StringComparison.Ordinal))
            ok(btnVale IsNot Nothing, "  como boton tactil, junto a las demas formas")
            GuardarImagen(porVale, "cobro-formas")
            If usarVideo Then
                Bombear(2000)
            End If
            If filaVale IsNot Nothing Then
                Dim renglonVale As DataGridViewTextBoxColumn = Nothing
                ' Cleared so the failure message lists only popups from choosing the voucher,
                ' where the single-box popup receives the folio.
                avisos.Clear()
                ' Con boton se elige el vale tocandolo; sin boton se elige la forma directamente.
                If btnVale IsNot Nothing Then
                    btnVale.PerformClick()
                Else
                    tipoPago.GetMethod("ElegirFormaDePago", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(porVale, {Convert.ToInt32(filaVale("id"))})
                End If
                Bombear(If(usarVideo, 3500, 3000))
                Dim gridDelCobro As DataGridView =
                    CType(tipoPago.GetField("grid", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(porVale), DataGridView)
                renglonVale = CType(tipoPago.GetField("colVale", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(porVale), DataGridViewTextBoxColumn)
                Dim filaEnGrilla As DataGridViewRow = gridDelCobro.Rows.Cast(Of DataGridViewRow)().
                    FirstOrDefault(Function(r) Not r.IsNewRow AndAlso Convert.ToString(r.Cells(renglonVale.Index).Value) <> "")
                ok(filaEnGrilla IsNot Nothing,
                   "escribir el folio del vale llena un renglon apuntando al vale" &
                   If(avisos.Count > 0, " (avisos: " & String.Join(" | ", avisos) & ")", ""))
                If filaEnGrilla IsNot Nothing Then
                    Dim importeVale As Decimal = Val(Convert.ToString(filaEnGrilla.Cells("importe").Value))
                    ' The voucher pays what it has, up to the total: 500 left on a 320 sale gives
                    ' 320; 200 left gives 200. A difference under 0.01 passes.
                    Dim importeEsperado As Decimal = Math.Min(valeDisponible, totalCobro)
                    ok(Math.Abs(importeVale - importeEsperado) < 0.01D,
                       $"  con lo que le queda al vale, topado al total ({importeVale} = {importeEsperado})")
                    ok(Convert.ToString(filaEnGrilla.Cells("referencia").Value).StartsWith("Vale ", StringComparison.Ordinal),
                       "  y la referencia dice el folio del vale: " & Convert.ToString(filaEnGrilla.Cells("referencia").Value))
                    GuardarImagen(porVale, "cobro-con-vale")
                    If usarVideo Then
                        Bombear(2500)
                    End If
                    ' Accepted only when the voucher covers the whole total; then exactly one
                    ' payment, tied to the voucher, must come out.
                    If valeDisponible >= totalCobro Then
                        tipoPago.GetMethod("Aceptar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(porVale, {Nothing, EventArgs.Empty})
                        Bombear(500)
                        Dim pagosCerrados As List(Of PagoDTO) = porVale.Pagos
                        ok(pagosCerrados.Count = 1 AndAlso pagosCerrados(0).DocumentoValeId.HasValue,
                           "Aceptar entrega el pago con el vale a la venta")
                    End If
                End If
            End If
            ' After Aceptar the form may already be closed, so any error from closing is ignored
            ' and the count is still returned.
            Try
                porVale.Close()
            Catch
            End Try
        End If

        ' Stopped so no window opened after the run gets answered.
        reloj.Stop()
        Return fallos
    End Function

End Module

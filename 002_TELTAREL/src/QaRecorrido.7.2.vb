' Drives the application's open windows through scripted QA runs by polling them. Each call
' handles native dialogs first. Then, for every visible window not in conocidas, it advances a
' per-window pass counter in pasosPorVentana and uses that count as a clock: at fixed counts it
' passes the window and a label to capturar, writes into controls reached through CampoQa, or
' calls the window's methods by name through invocar. The shared escenario string picks which
' steps run in the payment, cash-movement and inventory windows, and labels added to hechos keep
' each committing step to one firing per window. Steps that accept, save or close a window are
' mostly queued with BeginInvoke, and an exception while handling one window is logged without
' stopping the loop.
Imports System.Globalization
Imports System.Reflection
Imports TELTAREL.Core

Partial Public Module QaRecorrido

    Partial Friend NotInheritable Class AtencionVentanas

        ''' <summary>
        ''' One call is one tick. The thresholds below count the calls on which the window was
        ''' visible and not in conocidas, so how long a step waits depends on how often the caller
        ''' repeats this method. A window seen for the first time gets count 1, and a step keyed to
        ''' count N runs on that window's Nth pass. Each count comes round once unless the stored
        ''' counter is rewritten, as the card-payment branch does.
        ''' </summary>
        Friend Sub AtenderVentanas()
            ' Native dialogs are handled before any form, and each string returned is written
            ' indented.
            For Each d In TELTAREL.QaRecorrido.AtenderDialogosNativos()
                TELTAREL.QaRecorrido.Escribir("    " & d)
            Next
            ' ToList takes a snapshot of Application.OpenForms. Steps below close windows
            ' directly, and changing that collection while enumerating it would make the
            ' enumerator throw. Windows opened during this pass are picked up on the next call.
            For Each abierta In Application.OpenForms.Cast(Of Form)().ToList()
                ' Each lambda passed to BeginInvoke captures this per-iteration local, so a
                ' deferred call acts on the window it was queued for.
                Dim ventana = abierta
                ' Hidden windows and those in conocidas get no counter increment and no handling
                ' on this pass.
                If ventana.Visible AndAlso Not TELTAREL.QaRecorrido.conocidas.Contains(ventana) Then
                    Dim pasos As Integer = 0
                    ' TryGetValue leaves pasos at 0 for a window not yet in pasosPorVentana, so
                    ' its first pass stores 1, the second 2, and so on. The stored value is what
                    ' later passes add to; the local copy is what every check in this pass reads.
                    TELTAREL.QaRecorrido.pasosPorVentana.TryGetValue(ventana, pasos)
                    pasos += 1
                    TELTAREL.QaRecorrido.pasosPorVentana(ventana) = pasos
                    ' The label combines the type name with the instance hash code, so the
                    ' once-only keys in hechos and marcas are kept per window instance rather than
                    ' per form type, and a new window of the same type normally gets its own keys.
                    ' Suffixes such as "cred", "tdc" or "ok" give separate once-only keys to
                    ' different stages of the same window.
                    Dim etiqueta As String = ventana.GetType().Name & "#" & ventana.GetHashCode()
                    ' Every step for this window runs inside this Try. A missing field, a failed
                    ' conversion or an exception from a directly invoked method is reported by the
                    ' Catch, and the loop continues with the next window. The counter has already
                    ' been stored, so the next pass moves on to later steps rather than retrying
                    ' this one.
                    Try
                        ' Supervisor authorization takes the "supervisor" label at pass 4. At pass
                        ' 8 the user and password boxes get usuarioSupervisor and
                        ' passwordSupervisor, and AceptarForm is queued.
                        If TypeOf ventana Is TELTAREL.AutorizacionSupervisorForm Then
                            If pasos = 4 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "supervisor")
                            If pasos = 8 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtUsuario").Text = TELTAREL.QaRecorrido.usuarioSupervisor
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtPassword").Text = TELTAREL.QaRecorrido.passwordSupervisor
                                ' AceptarForm is posted with BeginInvoke instead of called here,
                                ' so it runs from the window's message loop after this pass
                                ' returns. If it closes the window or shows another one, that
                                ' happens outside the enumeration and outside this Try.
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "AceptarForm", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.PreguntaTouchForm Then
                            If pasos = 4 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "pregunta")
                            If pasos = 8 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                ' Only the form's direct child controls are searched for the first
                                ' visible button whose DialogResult is Yes. If there is none,
                                ' nothing is clicked, yet the hechos key is still used up, so no
                                ' later pass answers the question.
                                Dim si = CType(ventana, Form).Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Visible AndAlso b.DialogResult = DialogResult.Yes)
                                If si IsNot Nothing Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                              TELTAREL.QaRecorrido.ProgramarClick(si)
                                                                                          End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.CajaAperturaForm Then
                            ' Cash-drawer opening takes a label at pass 6. At pass 10 the opening
                            ' amount is set to 1000 only if its box is enabled, and a second label
                            ' is taken either way. At pass 16 the ejecutar delegate is queued
                            ' once.
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "abrir-ventana")
                            If pasos = 10 Then
                                Dim fondo = TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtFondoInicial")
                                If fondo.Enabled Then fondo.Text = "1000"
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "abrir-fondo")
                            End If
                            If pasos = 16 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                    TELTAREL.QaRecorrido.ejecutar()
                                                                                                                                End Sub)
                        ElseIf TypeOf ventana Is TELTAREL.InicioTurnoCajaForm Then
                            ' Shift start takes a label at pass 6 and queues ComenzarVenta once at
                            ' pass 12.
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "abrir-revision")
                            If pasos = 12 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                    TELTAREL.QaRecorrido.invocar.Invoke(ventana, "ComenzarVenta", Array.Empty(Of Object)())
                                                                                                                                End Sub)
                        ElseIf TypeOf ventana Is TELTAREL.PagoForm Then
                            ' Payment window timeline: a label at pass 6, then at pass 10 each
                            ' scenario does its own setup (overpayment, credit, cash plus card, or
                            ' card). After pass 12, the card scenarios watch for a card reference.
                            ' FinalizarCobro is queued at pass 18 for the cash scenarios, or at
                            ' pass 38 of the reset count for the card ones. The credito scenario
                            ' gets no FinalizarCobro here and only takes a label at pass 20.
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cobro-ventana")
                            If pasos = 10 Then
                                ' This pass-10 block for vender, presentacion and kit has no
                                ' hechos guard; it runs once because the count passes 10 only
                                ' once.
                                If TELTAREL.QaRecorrido.escenario = "vender" OrElse TELTAREL.QaRecorrido.escenario = "presentacion" OrElse TELTAREL.QaRecorrido.escenario = "kit" Then
                                    Dim total As Decimal = CDec(TELTAREL.QaRecorrido.CampoQa(Of Object)(ventana, "total"))
                                    ' Pays with the next whole hundred strictly above the total,
                                    ' so change is due. A total of 237.50 gives Ceiling(2.375) ×
                                    ' 100 = 300, plus 0. An exact 200 gives 200 plus 100 = 300. A
                                    ' total of 0 gives 100.
                                    Dim sobrepago As Decimal = Math.Ceiling(total / 100) * 100 + If(total Mod 100 = 0, 100, 0)
                                    With TELTAREL.QaRecorrido.CampoQa(Of DataGridView)(ventana, "grid")
                                        Dim colImporte = TELTAREL.QaRecorrido.CampoQa(Of DataGridViewTextBoxColumn)(ventana, "colImporte")
                                        ' EndEdit commits any cell being edited, and clearing
                                        ' CurrentCell leaves no cell in edit mode, so an open
                                        ' editor's text does not replace the amount written to row
                                        ' 0. RefreshEdit then redisplays the cell values. The cell
                                        ' is addressed by the index of the colImporte column taken
                                        ' from the form through CampoQa.
                                        .EndEdit()
                                        .CurrentCell = Nothing
                                        .Rows(0).Cells(colImporte.Index).Value = sobrepago.ToString("0.00")
                                        .RefreshEdit()
                                    End With
                                    ' RecalcularTotales is called directly after the cell write,
                                    ' so the form recomputes its totals from the new amount before
                                    ' the "cobro-cambio" label is taken.
                                    TELTAREL.QaRecorrido.invocar.Invoke(ventana, "RecalcularTotales", Array.Empty(Of Object)())
                                    TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cobro-cambio")
                                End If
                            End If
                            ' The credit step uses its own "cred" key, which leaves the bare label
                            ' free for the pass-20 step on the same window instance.
                            If pasos = 10 AndAlso TELTAREL.QaRecorrido.escenario = "credito" AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "cred") Then
                                ' Takes the first form of payment flagged es_credito and records the
                                ' sale on it. If there is none, the credit snapshot is skipped.
                                Dim creditoFila = CType(TELTAREL.QaRecorrido.CampoQa(Of DataGridViewComboBoxColumn)(ventana, "colForma").DataSource, DataTable).Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToBoolean(r("es_credito")))
                                ' GrabarCredito and the "credito-forma" label are queued in one
                                ' lambda, so the label is taken only after GrabarCredito returns
                                ' without throwing.
                                If creditoFila IsNot Nothing Then
                                    Dim idCredito = Convert.ToInt32(creditoFila("id"))
                                    CType(ventana, Form).BeginInvoke(Sub()
                                                                         TELTAREL.QaRecorrido.invocar.Invoke(ventana, "GrabarCredito", New Object() {idCredito})
                                                                         TELTAREL.QaRecorrido.capturar.Invoke(ventana, "credito-forma")
                                                                     End Sub)
                                End If
                            End If
                            If pasos = 20 AndAlso TELTAREL.QaRecorrido.escenario = "credito" AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                                                                  TELTAREL.QaRecorrido.capturar.Invoke(ventana, "credito-aceptado")
                                                                                                                                                                              End Sub)
                            ' In cxc the payment is split, and this block runs first on pass 10:
                            ' it writes a fixed 300.00 into row 0 and recalculates. The block
                            ' after it queues the card selection on the same pass, so
                            ' ElegirFormaDePago runs after the cash amount is in place.
                            If pasos = 10 AndAlso TELTAREL.QaRecorrido.escenario = "cxc" AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "efe") Then
                                With TELTAREL.QaRecorrido.CampoQa(Of DataGridView)(ventana, "grid")
                                    Dim colImporte = TELTAREL.QaRecorrido.CampoQa(Of DataGridViewTextBoxColumn)(ventana, "colImporte")
                                    .EndEdit()
                                    .CurrentCell = Nothing
                                    .Rows(0).Cells(colImporte.Index).Value = "300.00"
                                    .RefreshEdit()
                                End With
                                TELTAREL.QaRecorrido.invocar.Invoke(ventana, "RecalcularTotales", Array.Empty(Of Object)())
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cobro-efectivo")
                            End If
                            If pasos = 10 AndAlso (TELTAREL.QaRecorrido.escenario = "tarjeta" OrElse TELTAREL.QaRecorrido.escenario = "cxc") AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "tdc") Then
                                ' The card form of payment is found by codigo "TDC" in the
                                ' DataTable bound to the colForma combo column, and its id is
                                ' passed to ElegirFormaDePago.
                                Dim tdc = CType(TELTAREL.QaRecorrido.CampoQa(Of DataGridViewComboBoxColumn)(ventana, "colForma").DataSource, DataTable).Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToString(r("codigo")) = "TDC")
                                If tdc IsNot Nothing Then
                                    Dim idTdc = Convert.ToInt32(tdc("id"))
                                    CType(ventana, Form).BeginInvoke(Sub()
                                                                         TELTAREL.QaRecorrido.invocar.Invoke(ventana, "ElegirFormaDePago", New Object() {idTdc})
                                                                         TELTAREL.QaRecorrido.capturar.Invoke(ventana, "seleccionar-tdc")
                                                                     End Sub)
                                Else
                                    ' The "tdc" key is consumed before this check, so a missing
                                    ' TDC row is reported only once. After that, no step here
                                    ' queues FinalizarCobro unless a reference appears in the grid
                                    ' by some other means.
                                    TELTAREL.QaRecorrido.Escribir("  FALLA no hay forma de pago TDC")
                                End If
                            End If
                            If TELTAREL.QaRecorrido.escenario = "tarjeta" OrElse TELTAREL.QaRecorrido.escenario = "cxc" Then
                                ' From pass 13 onward, each pass checks whether any grid row has a
                                ' non-empty reference cell. tarjetaLista is a field shared across
                                ' windows, so once it is true this check stops for every later
                                ' payment window in the run.
                                If pasos > 12 AndAlso Not TELTAREL.QaRecorrido.tarjetaLista Then
                                    Dim col = TELTAREL.QaRecorrido.CampoQa(Of DataGridView)(ventana, "grid")
                                    Dim colReferencia = TELTAREL.QaRecorrido.CampoQa(Of DataGridViewTextBoxColumn)(ventana, "colReferencia")
                                    If col.Rows.Cast(Of DataGridViewRow)().Any(Function(rw) Not String.IsNullOrEmpty(Convert.ToString(rw.Cells(colReferencia.Index).Value))) Then
                                        TELTAREL.QaRecorrido.tarjetaLista = True
                                        ' Rewriting the stored count to 30 puts FinalizarCobro
                                        ' exactly eight passes later (31 to 38), however late the
                                        ' reference appeared. This pass still reads its old local
                                        ' count. For example, a reference seen on pass 25 stores
                                        ' 30, and FinalizarCobro is queued on the eighth pass
                                        ' after that, when the count reaches 38.
                                        TELTAREL.QaRecorrido.pasosPorVentana(ventana) = 30
                                        TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cobro-tarjeta-lista")
                                    End If
                                End If
                            End If
                            ' One finalize condition covers both flows: pass 18 for vender,
                            ' presentacion and kit, or pass 38 once tarjetaLista is set for
                            ' tarjeta and cxc. The bare label in hechos keeps it to one queued
                            ' FinalizarCobro per window.
                            If (((TELTAREL.QaRecorrido.escenario = "vender" OrElse TELTAREL.QaRecorrido.escenario = "presentacion" OrElse TELTAREL.QaRecorrido.escenario = "kit") AndAlso pasos = 18) OrElse ((TELTAREL.QaRecorrido.escenario = "tarjeta" OrElse TELTAREL.QaRecorrido.escenario = "cxc") AndAlso (TELTAREL.QaRecorrido.tarjetaLista AndAlso pasos = 38))) AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "FinalizarCobro", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.TarjetaPagoForm Then
                            ' The card details window takes a label at pass 5. At pass 9 the first
                            ' visible button tagged with an Integer is clicked, the authorization
                            ' and last-digit boxes get fixed test values, and a label is taken.
                            ' Aceptar is queued at pass 16 under its own "ok" key.
                            If pasos = 5 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "tarjeta-ventana")
                            If pasos = 9 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                ' With no such button nothing is clicked, but the fields are still
                                ' filled and the label still taken.
                                Dim banco = TELTAREL.QaRecorrido.BotonesDentro(ventana).FirstOrDefault(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer)
                                If banco IsNot Nothing Then banco.PerformClick()
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtAutorizacion").Text = "482913"
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtUltimosDigitos").Text = "4242"
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "tarjeta-datos")
                            End If
                            If pasos = 16 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "ok") Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                          TELTAREL.QaRecorrido.invocar.Invoke(ventana, "Aceptar", Array.Empty(Of Object)())
                                                                                                                                      End Sub)
                        ElseIf TypeOf ventana Is TELTAREL.CambioVentaForm Then
                            ' The change window takes a label at pass 3 and is closed directly at
                            ' pass 14 rather than through a queued call.
                            If pasos = 3 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cambio")
                            If pasos = 14 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then ventana.Close()
                        ElseIf TypeOf ventana Is TELTAREL.CajaMovimientoForm AndAlso TELTAREL.QaRecorrido.escenario = "gasto" Then
                            ' This expense branch comes before the general CajaMovimientoForm
                            ' branch further down. In the gasto scenario a movement window is
                            ' driven here; in any other scenario it falls through to the
                            ' deposit/withdrawal steps. Timeline: a label at 5, GASTO mode at 8,
                            ' the first family button at 11, concept attempts from 14, and the
                            ' save seven passes after a concept is accepted.
                            If pasos = 5 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "gasto-ventana")
                            If pasos = 8 Then TELTAREL.QaRecorrido.invocar.Invoke(ventana, "ElegirModo", New Object() {"GASTO"})
                            If pasos = 11 Then
                                Dim familia = TELTAREL.QaRecorrido.BotonesDentro(TELTAREL.QaRecorrido.CampoQa(Of FlowLayoutPanel)(ventana, "flow")).FirstOrDefault(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer)
                                If familia IsNot Nothing Then familia.PerformClick()
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "gasto-familia")
                            End If
                            ' Concept attempts run on passes 14, 17, 20 … 38, which is nine
                            ' chances three passes apart, until marcas holds the "listo" mark.
                            ' marcas keeps the attempt count under the label plus "intento", and
                            ' the pass on which a concept was accepted under the label plus
                            ' "listo".
                            If pasos >= 14 AndAlso pasos <= 40 AndAlso (pasos - 14) Mod 3 = 0 AndAlso Not TELTAREL.QaRecorrido.marcas.ContainsKey(etiqueta & "listo") Then
                                Dim intento As Integer = 0
                                TELTAREL.QaRecorrido.marcas.TryGetValue(etiqueta & "intento", intento)
                                ' Reads the window's private fields conceptoPideEmpleado and
                                ' conceptoNombre by reflection; a Nothing name counts as empty.
                                Dim pidePersona As Boolean = CBool(ventana.GetType().GetField("conceptoPideEmpleado", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ventana))
                                Dim conceptoListo As String = CStr(If(ventana.GetType().GetField("conceptoNombre", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ventana), ""))
                                ' A concept is accepted only after at least one click (intento >
                                ' 0), and only if it does not ask for a person and has a non-empty
                                ' name. The amount and recipient are then filled, and the current
                                ' pass is recorded as the ready pass.
                                If intento > 0 AndAlso Not pidePersona AndAlso conceptoListo <> "" Then
                                    TELTAREL.QaRecorrido.marcas(etiqueta & "listo") = pasos
                                    TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtImporte").Text = "150"
                                    TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtRecibe").Text = "Repartidor de garrafones"
                                    TELTAREL.QaRecorrido.capturar.Invoke(ventana, "gasto-capturado")
                                Else
                                    ' Otherwise, a concept that asks for a person is backed out of
                                    ' with btnAtras, when that button is visible, before the next
                                    ' concept is tried.
                                    If pidePersona Then
                                        Dim btnAtras = TELTAREL.QaRecorrido.CampoQa(Of Button)(ventana, "btnAtras")
                                        If btnAtras.Visible Then btnAtras.PerformClick()
                                    End If
                                    ' The buttons are listed again after the back click, and the
                                    ' attempt number picks the next one in order: attempt 0 clicks
                                    ' the first visible Integer-tagged button, attempt 1 the
                                    ' second. Once intento reaches the list's length nothing more
                                    ' is clicked, but the count still goes up.
                                    Dim rubro = TELTAREL.QaRecorrido.BotonesDentro(TELTAREL.QaRecorrido.CampoQa(Of FlowLayoutPanel)(ventana, "flow")).Where(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer).ToList()
                                    If intento < rubro.Count Then rubro(intento).PerformClick()
                                    TELTAREL.QaRecorrido.marcas(etiqueta & "intento") = intento + 1
                                End If
                            End If
                            Dim slot As Integer = 0
                            ' The save is queued seven passes after the ready pass, so a concept
                            ' accepted on 17 gives GuardarMovimiento on 24. If no concept is
                            ' accepted by pass 38, no mark exists and nothing is saved.
                            ' movimientosHechos is raised here when the save is queued, not when
                            ' it runs.
                            If TELTAREL.QaRecorrido.marcas.TryGetValue(etiqueta & "listo", slot) AndAlso pasos = slot + 7 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                TELTAREL.QaRecorrido.movimientosHechos += 1
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "GuardarMovimiento", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.CobrosForm OrElse TypeOf ventana Is TELTAREL.PagoProveedorCajaForm Then
                            ' CobrosForm and PagoProveedorCajaForm share one timeline, with labels
                            ' prefixed "cxc" or "cxp". Buscar is queued at 8, the amount 500 and a
                            ' label come at 26, the row-toggle check runs at 30, and Aceptar is
                            ' queued at 36.
                            Dim esCobro = TypeOf ventana Is TELTAREL.CobrosForm
                            Dim pref As String = If(esCobro, "cxc", "cxp")
                            If pasos = 5 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, pref & "-ventana")
                            If pasos = 8 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "buscar") Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                             TELTAREL.QaRecorrido.invocar.Invoke(ventana, "Buscar", Array.Empty(Of Object)())
                                                                                                                                         End Sub)
                            If pasos = 26 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "monto") Then
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtMonto").Text = "500"
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, pref & "-aplicado")
                            End If
                            If pasos = 30 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "toque") Then
                                Dim col = TELTAREL.QaRecorrido.CampoQa(Of DataGridView)(ventana, "grid")
                                ' rejilla is the window's private collection, read by reflection,
                                ' whose items carry a public Selec field. The lambda below pairs
                                ' item i with col.Rows(i), so it relies on the two lining up by
                                ' index.
                                Dim rejilla = ventana.GetType().GetField("rejilla", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ventana)
                                ' Sums the grid Saldo of rows whose entry in the private "rejilla"
                                ' list has its public Selec field true. It is evaluated again after
                                ' each click.
                                Dim renglonesSeleccionados = Function() DirectCast(rejilla, System.Collections.IEnumerable).Cast(Of Object)().Select(Function(s, i) If(CBool(s.GetType().GetField("Selec").GetValue(s)), CDec(col.Rows(i).Cells("Saldo").Value), 0D)).Sum()
                                ' Toggling row 1 needs at least two rows. With fewer, the check is
                                ' skipped with a note, and the flow still reaches Aceptar at pass
                                ' 36.
                                If col.Rows.Count < 2 Then
                                    TELTAREL.QaRecorrido.Escribir($"  (solo hay {col.Rows.Count} documento: no se prueba el toque en otro renglon)")
                                Else
                                    ' OnCellClick is a protected DataGridView method, so it is
                                    ' reached by reflection. Invoking it raises CellClick with the
                                    ' given arguments, as a click on the Folio cell of row 1
                                    ' would, without mouse input.
                                    Dim onCellClick As MethodInfo = GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.NonPublic Or BindingFlags.Instance)
                                    Dim antes As Decimal = renglonesSeleccionados()
                                    Dim saldo2 As Decimal = CDec(col.Rows(1).Cells("Saldo").Value)
                                    ' The same cell is clicked twice; the sum is read after each
                                    ' click, and a label is taken between the two clicks.
                                    onCellClick.Invoke(col, New Object() {New DataGridViewCellEventArgs(col.Columns("Folio").Index, 1)})
                                    Dim con As Decimal = renglonesSeleccionados()
                                    TELTAREL.QaRecorrido.capturar.Invoke(ventana, pref & "-tocado")
                                    onCellClick.Invoke(col, New Object() {New DataGridViewCellEventArgs(col.Columns("Folio").Index, 1)})
                                    Dim sin As Decimal = renglonesSeleccionados()
                                    ' Passes only if the first click added exactly row 1's saldo
                                    ' and the second click brought the sum back to where it
                                    ' started. Example: with antes 0 and a row 1 saldo of 250, con
                                    ' must be 250 and sin must be 0; any other result writes a
                                    ' FALLA line with all four numbers.
                                    If con = antes + saldo2 AndAlso sin = antes Then
                                        TELTAREL.QaRecorrido.Escribir($"  OK    tocar el 2o renglon suma su saldo ({antes:N2} + {saldo2:N2} = {con:N2}) y tocarlo otra vez lo quita ({sin:N2})")
                                    Else
                                        TELTAREL.QaRecorrido.Escribir($"  FALLA el toque: antes {antes:N2}, saldo {saldo2:N2}, con {con:N2}, sin {sin:N2}")
                                    End If
                                End If
                            End If
                            ' Aceptar is queued once at pass 36 and counted in movimientosHechos
                            ' when queued.
                            If pasos = 36 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                TELTAREL.QaRecorrido.movimientosHechos += 1
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "Aceptar", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.BusquedaClienteForm Then
                            ' Client search: the search text is set from clienteBuscado at pass 3,
                            ' a label is taken at 9, and SeleccionarCliente is queued at 13.
                            If pasos = 3 Then TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtBusqueda").Text = TELTAREL.QaRecorrido.clienteBuscado
                            If pasos = 9 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cliente-buscado")
                            If pasos = 13 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                    TELTAREL.QaRecorrido.invocar.Invoke(ventana, "SeleccionarCliente", Array.Empty(Of Object)())
                                                                                                                                End Sub)
                        ElseIf TypeOf ventana Is TELTAREL.BuscarProveedorForm Then
                            ' Supplier search follows the same 3/9/13 timeline with
                            ' proveedorBuscado and SeleccionarProveedor.
                            If pasos = 3 Then TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtFiltro").Text = TELTAREL.QaRecorrido.proveedorBuscado
                            If pasos = 9 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "proveedor-buscado")
                            If pasos = 13 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                    TELTAREL.QaRecorrido.invocar.Invoke(ventana, "SeleccionarProveedor", Array.Empty(Of Object)())
                                                                                                                                End Sub)
                        ElseIf TypeOf ventana Is TELTAREL.BuscarArticuloForm Then
                            ' The article search only takes a label at 8 and queues
                            ' SeleccionarArticulo at 12; no text is typed here.
                            If pasos = 8 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "articulo-buscado")
                            If pasos = 12 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                    TELTAREL.QaRecorrido.invocar.Invoke(ventana, "SeleccionarArticulo", Array.Empty(Of Object)())
                                                                                                                                End Sub)
                        ElseIf TypeOf ventana Is TELTAREL.PreciosArticuloCajaForm Then
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "precios-ventana")
                            ' Price window: at pass 10 the first row's price box is raised by 1
                            ' and a label is taken, and Aceptar is queued at 18. filas is a
                            ' private collection read by reflection whose items expose a public
                            ' Item3 field holding the price TextBox.
                            If pasos = 10 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "precio") Then
                                Dim filas = CType(ventana.GetType().GetField("filas", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ventana), System.Collections.IEnumerable).Cast(Of Object)().ToList()
                                If filas.Count > 0 Then
                                    Dim precio = CType(filas(0).GetType().GetField("Item3").GetValue(filas(0)), TextBox)
                                    Dim valor As Decimal
                                    ' The text is stripped of "$" and "," and parsed with
                                    ' invariant culture, so "$1,234.50" becomes 1234.50 and is
                                    ' written back as "1235.50". If parsing fails, valor stays 0
                                    ' and the box gets "1.00".
                                    Decimal.TryParse(precio.Text.Replace("$", "").Replace(",", ""), NumberStyles.Any, CultureInfo.InvariantCulture, valor)
                                    precio.Text = (valor + 1D).ToString("0.00", CultureInfo.InvariantCulture)
                                End If
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "precios-cambiado")
                            End If
                            If pasos = 18 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                TELTAREL.QaRecorrido.movimientosHechos += 1
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "Aceptar", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.ExistenciasGrupoForm Then
                            ' Stock window labels use prefijoExistencias. At pass 8
                            ' articuloBuscado is typed and Buscar is called directly, at 14 the
                            ' first row is selected, at 20 a result label is taken, and at 32 the
                            ' window is closed directly.
                            If pasos = 5 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, TELTAREL.QaRecorrido.prefijoExistencias & "-ventana")
                            If pasos = 8 Then
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtBuscar").Text = TELTAREL.QaRecorrido.articuloBuscado
                                TELTAREL.QaRecorrido.invocar.Invoke(ventana, "Buscar", Array.Empty(Of Object)())
                            End If
                            If pasos = 14 Then
                                Dim grid = TELTAREL.QaRecorrido.CampoQa(Of DataGridView)(ventana, "gridArticulos")
                                ' CurrentCell can only be a visible cell, so the first visible
                                ' cell of row 0 is used; with no rows, nothing is selected.
                                If grid.Rows.Count > 0 Then grid.CurrentCell = grid.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                            End If
                            If pasos = 20 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, TELTAREL.QaRecorrido.prefijoExistencias & "-resultado")
                            ' Adding prefijoExistencias to the key keeps it apart from keys taken
                            ' under another prefix for a window with the same label.
                            If pasos = 32 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & TELTAREL.QaRecorrido.prefijoExistencias) Then
                                TELTAREL.QaRecorrido.movimientosHechos += 1
                                ventana.Close()
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.CompraTactilForm Then
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "compra-ventana")
                            ' Purchase window: a label at 6. At 9, ElegirProveedor is called
                            ' directly with idProveedor and a label is taken. At 13,
                            ' AgregarRenglon is queued. A label follows at 32, and RegistrarCompra
                            ' is queued at 38 and counted in movimientosHechos.
                            If pasos = 9 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "prov") Then
                                TELTAREL.QaRecorrido.invocar.Invoke(ventana, "ElegirProveedor", New Object() {TELTAREL.QaRecorrido.idProveedor})
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "compra-proveedor")
                            End If
                            If pasos = 13 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "art") Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                           TELTAREL.QaRecorrido.invocar.Invoke(ventana, "AgregarRenglon", Array.Empty(Of Object)())
                                                                                                                                       End Sub)
                            If pasos = 32 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "compra-renglon")
                            If pasos = 38 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                TELTAREL.QaRecorrido.movimientosHechos += 1
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "RegistrarCompra", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.RenglonCompraTactilForm Then
                            ' Purchase line: a label at 5. At 8 the quantity is set to 10 and the
                            ' cost to the --precio argument times 0.65, rounded to two places.
                            ' GuardarRenglon is queued at 13.
                            If pasos = 5 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "compra-captura")
                            If pasos = 8 Then
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtCantidad").Text = "10"
                                ' Val reads the number with a period as the decimal separator and
                                ' gives 0 for text that does not start with a number. For example,
                                ' --precio 20 gives 13.00, and --precio 15.99 gives 10.3935,
                                ' rounded to 10.39.
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtCosto").Text = Math.Round(CDec(Val(TELTAREL.QaRecorrido.Argumento(TELTAREL.QaRecorrido.argumentos, "--precio", "0"))) * 0.65D, 2).ToString(CultureInfo.InvariantCulture)
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "compra-cantidad")
                            End If
                            If pasos = 13 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                ' unidades is a private collection read by reflection; a unit with
                                ' Factor 1 is preferred, otherwise the first one. GuardarRenglon
                                ' is queued only when the list holds at least one unit. With an
                                ' empty list the hechos key is used up and nothing is saved.
                                Dim unidades = CType(ventana.GetType().GetField("unidades", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(ventana), System.Collections.IEnumerable).Cast(Of Object)().ToList()
                                Dim unidad = unidades.FirstOrDefault(Function(x) CDec(x.GetType().GetField("Factor").GetValue(x)) = 1D)
                                If unidad Is Nothing Then unidad = unidades.FirstOrDefault()
                                If unidad IsNot Nothing Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                  TELTAREL.QaRecorrido.invocar.Invoke(ventana, "GuardarRenglon", Array.Empty(Of Object)())
                                                                                              End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.VariacionesCostoForm Then
                            ' The cost variations, scale settings and printer settings windows are
                            ' only shown, labelled at pass 6, and closed directly: at 16 for
                            ' variations and at 18 for the other two.
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "compra-variaciones")
                            If pasos = 16 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then ventana.Close()
                        ElseIf TypeOf ventana Is TELTAREL.BasculaConfigForm Then
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "mas-bascula")
                            If pasos = 18 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then ventana.Close()
                        ElseIf TypeOf ventana Is TELTAREL.ImpresoraConfigForm Then
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "mas-impresora")
                            If pasos = 18 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then ventana.Close()
                        ElseIf TypeOf ventana Is TELTAREL.CajaMovimientoForm Then
                            ' Deposit or withdrawal is chosen from movimientosHechos, which
                            ' several branches raise when they queue their final step. With none
                            ' counted yet, the window makes a DEPOSITO of 500; otherwise a RETIRO
                            ' of 300 with a recipient. The mode is recomputed each pass, so a
                            ' count changed by another window between passes 5 and 16 changes the
                            ' labels and values used.
                            Dim modoMov As String = If(TELTAREL.QaRecorrido.movimientosHechos = 0, "DEPOSITO", "RETIRO")
                            If pasos = 5 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, If(modoMov = "DEPOSITO", "deposito-ventana", "retiro-ventana"))
                            If pasos = 9 Then
                                TELTAREL.QaRecorrido.invocar.Invoke(ventana, "ElegirModo", New Object() {modoMov})
                                ' ElegirModo runs before the fields are written, on the same pass.
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtImporte").Text = If(modoMov = "DEPOSITO", "500", "300")
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtConcepto").Text = If(modoMov = "DEPOSITO", "Cambio para la caja", "Retiro a tesoreria")
                                If modoMov = "RETIRO" Then TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtRecibe").Text = "Encargado de turno"
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, If(modoMov = "DEPOSITO", "deposito-capturado", "retiro-capturado"))
                            End If
                            ' The movement is counted when queued, so a later movement window in
                            ' the same run is handled as a RETIRO.
                            If pasos = 16 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                TELTAREL.QaRecorrido.movimientosHechos += 1
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "GuardarMovimiento", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.InventariosCajaForm Then
                            ' Inventory menu: a label at 4. At 7, a button whose text contains
                            ' "Ajuste" (sobrantes scenario) or "Merma" (all others) is clicked
                            ' through a queued ProgramarClick. With no match, the key is used up
                            ' and nothing is clicked.
                            If pasos = 4 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "merma-elegir")
                            If pasos = 7 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                Dim ajuste As Boolean = TELTAREL.QaRecorrido.escenario = "sobrantes"
                                Dim titulo As String = If(ajuste, "Ajuste", "Merma")
                                Dim opcion = TELTAREL.QaRecorrido.BotonesDentro(ventana).FirstOrDefault(Function(b) b.Text.Contains(titulo))
                                If opcion IsNot Nothing Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                  TELTAREL.QaRecorrido.ProgramarClick(opcion)
                                                                                              End Sub)
                            End If
                        ElseIf TypeOf ventana Is TELTAREL.MovimientoInventarioForm Then
                            If pasos = 5 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "merma-ventana")
                            ' Inventory movement: at 9 the quantity 2 and the --codigo argument
                            ' are entered, AgregarPorTexto is called directly, and then an
                            ' observation is written. A label is taken at 12, and Aceptar is
                            ' queued at 18.
                            If pasos = 9 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "art") Then
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtCantidadCaptura").Text = "2"
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtArticulo").Text = TELTAREL.QaRecorrido.Argumento(TELTAREL.QaRecorrido.argumentos, "--codigo", "")
                                TELTAREL.QaRecorrido.invocar.Invoke(ventana, "AgregarPorTexto", Array.Empty(Of Object)())
                                TELTAREL.QaRecorrido.CampoQa(Of TextBox)(ventana, "txtObservaciones").Text = "Producto danado en anaquel"
                            End If
                            If pasos = 12 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "merma-renglon")
                            If pasos = 18 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                    TELTAREL.QaRecorrido.invocar.Invoke(ventana, "Aceptar", Array.Empty(Of Object)())
                                                                                                                                End Sub)
                            ' At pass 30 the window is closed only if the pass-18 step fired for
                            ' it, which means it is still open twelve passes after Aceptar was
                            ' queued.
                            If pasos = 30 AndAlso TELTAREL.QaRecorrido.hechos.Contains(etiqueta) Then ventana.Close()
                        ElseIf TypeOf ventana Is TELTAREL.CajaCierreForm Then
                            If pasos = 6 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cerrar-ventana")
                            ' Cash-drawer closing: at pass 10 the denomination grid inside the
                            ' ConteoDenominacionesControl is filled to total fondoCierre and a
                            ' label is taken. At 18 another label is taken and Aceptar is queued.
                            If pasos = 10 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta & "conteo") Then
                                Dim conteo = TELTAREL.QaRecorrido.CampoQa(Of ConteoDenominacionesControl)(ventana, "conteo")
                                Dim grid = TELTAREL.QaRecorrido.CampoQa(Of DataGridView)(conteo, "grid")
                                Dim cantidad = TELTAREL.QaRecorrido.CampoQa(Of TextBox)(conteo, "txtCantidad")
                                Dim restante = TELTAREL.QaRecorrido.fondoCierre
                                Dim i As Integer
                                ' Counts greedily in grid order: each row gets as many pieces of
                                ' its valor as fit in what is left. With fondoCierre 1250 and rows
                                ' 1000, 200, 50: 1 × 1000 leaves 250, 1 × 200 leaves 50, and 1 ×
                                ' 50 leaves 0. The result depends on the grid's row order, and any
                                ' remainder smaller than the remaining values stays uncounted.
                                For i = 0 To grid.Rows.Count - 1
                                    Dim valor As Decimal = CDec(CType(grid.Rows(i).DataBoundItem, DataRowView).Row("valor"))
                                    ' The row's quantity cell is made current, then the count is
                                    ' written into the control's txtCantidad box and
                                    ' AplicarPendiente is called, in the same order for each row.
                                    grid.CurrentCell = grid.Rows(i).Cells("cantidad")
                                    ' A valor of zero or less gets 0 pieces, which avoids a
                                    ' division by zero.
                                    Dim piezas As Integer = If(valor > 0D, CInt(Math.Floor(restante / valor)), 0)
                                    cantidad.Text = piezas.ToString()
                                    conteo.AplicarPendiente()
                                    restante -= piezas * valor
                                Next
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cerrar-contado")
                            End If
                            If pasos = 18 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then
                                TELTAREL.QaRecorrido.capturar.Invoke(ventana, "cerrar-aceptar")
                                CType(ventana, Form).BeginInvoke(Sub()
                                                                     TELTAREL.QaRecorrido.invocar.Invoke(ventana, "Aceptar", Array.Empty(Of Object)())
                                                                 End Sub)
                            End If
                        Else
                            ' Any other fixed-border dialog except VentaForm that shows a visible
                            ' OK button gets an "aviso" label at 8, and at 12 that button is
                            ' clicked through a queued ProgramarClick. Other windows are left
                            ' alone.
                            If ventana.FormBorderStyle = FormBorderStyle.FixedDialog AndAlso Not TypeOf ventana Is VentaForm Then
                                Dim aceptarDlg = TELTAREL.QaRecorrido.BotonesDentro(ventana).FirstOrDefault(Function(b) b.Visible AndAlso b.DialogResult = DialogResult.OK)
                                If aceptarDlg IsNot Nothing Then
                                    If pasos = 8 Then TELTAREL.QaRecorrido.capturar.Invoke(ventana, "aviso")
                                    If pasos = 12 AndAlso TELTAREL.QaRecorrido.hechos.Add(etiqueta) Then CType(ventana, Form).BeginInvoke(Sub()
                                                                                                                                            TELTAREL.QaRecorrido.ProgramarClick(aceptarDlg)
                                                                                                                                        End Sub)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' The FALLA line names the window type and carries Resumir's summary of
                        ' the exception; the remaining windows in the snapshot are still handled.
                        TELTAREL.QaRecorrido.Escribir("  FALLA operando " & ventana.GetType().Name & ": " & TELTAREL.QaRecorrido.Resumir(ex))
                    End Try
                End If
            Next
        End Sub

    End Class

End Module

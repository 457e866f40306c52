Partial Public Module QaRecorrido

    Partial Friend NotInheritable Class aiv

        Friend Sub nlx()
            ' -------- Diálogos nativos abiertos (MessageBox/OpenFileDialog) ----------
            For Each dlg In AtenderDialogosNativos()
                Escribir("    " & dlg)
            Next

            ' ---------------- Atender formularios abiertos -------------------
            For Each frm In Application.OpenForms.Cast(Of System.Windows.Forms.Form)().ToList()
                ' Hidden forms and forms in conocidas are skipped, and their counter does not
                ' advance.
                If Not frm.Visible OrElse conocidas.Contains(frm) Then Continue For
                Dim cuentaFase As Integer = 0
                ' On a miss, TryGetValue leaves 0, so a newly seen form reaches phase 1 on this
                ' pass. Each form acts only on exact phase numbers, so its steps are spaced by
                ' calls to this method.
                nkw.TryGetValue(frm, cuentaFase)
                cuentaFase += 1
                nkw(frm) = cuentaFase
                ' This is the key for the one-shot actions of this form instance. Suffixes such as
                ' "cred", "tdc" or "ok" give separate one-shots inside the same form, so they do
                ' not consume the plain key used for the final accept.
                Dim llaveInst = frm.GetType().Name & "#" & frm.GetHashCode()
                Try
                    If TypeOf frm Is AutorizacionSupervisorForm Then
                        If cuentaFase = 4 Then nkx.Invoke(frm, "supervisor")
                        If cuentaFase = 8 AndAlso nky.Add(llaveInst) Then
                            CampoQa(Of TextBox)(frm, "txtUsuario").Text = nkz
                            CampoQa(Of TextBox)(frm, "txtPassword").Text = nla
                            ' The click is posted with BeginInvoke so that, if it opens a modal
                            ' window, that window does not block this pass over the forms.
                            frm.BeginInvoke(DirectCast(Sub() frm.AcceptButton.PerformClick(), System.Action))
                        End If
                    ElseIf TypeOf frm Is PreguntaTouchForm Then
                        If cuentaFase = 4 Then nkx.Invoke(frm, "pregunta")
                        If cuentaFase = 8 AndAlso nky.Add(llaveInst) Then
                            Dim btn As Button = frm.Controls.OfType(Of Button)().
                                FirstOrDefault(Function(b) b.Visible AndAlso b.DialogResult = Windows.Forms.DialogResult.Yes)
                            If btn IsNot Nothing Then frm.BeginInvoke(DirectCast(Sub() btn.PerformClick(), System.Action))
                        End If
                    ElseIf TypeOf frm Is CajaAperturaForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "abrir-ventana")
                        If cuentaFase = 10 Then
                            Dim fi = CampoQa(Of TextBox)(frm, "txtFondoInicial")
                            ' The opening fund is typed only when the field is editable, but the
                            ' capture is taken either way.
                            If fi.Enabled Then fi.Text = "1000"
                            nkx.Invoke(frm, "abrir-fondo")
                        End If
                        If cuentaFase = 16 AndAlso nky.Add(llaveInst) Then
                            ' Setting DialogResult on a form shown modally closes it with that
                            ' result.
                            frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                        End If
                    ElseIf TypeOf frm Is InicioTurnoCajaForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "abrir-revision")
                        If cuentaFase = 12 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                        End If
                    ElseIf TypeOf frm Is PagoForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "cobro-ventana")
                        If cuentaFase = 10 AndAlso (nlc = "vender" OrElse nlc = "presentacion" OrElse
                                                   nlc = "kit") Then
                            Dim pt As Decimal = CDec(CampoQa(Of Object)(frm, "total"))
                            ' Cash tendered is the total rounded up to the next hundred, plus
                            ' another hundred when the total is already a multiple of 100, so it
                            ' is always strictly above the total and a change amount appears. For
                            ' example, 237.50 gives 300 and 300 gives 400.
                            Dim ef As Decimal = Math.Ceiling(pt / 100D) * 100D +
                                                 If(pt Mod 100D = 0, 100D, 0D)
                            Dim rejC = CampoQa(Of DataGridView)(frm, "grid")
                            Dim colIC = CampoQa(Of DataGridViewTextBoxColumn)(frm, "colImporte")
                            ' Editing is ended and the current cell cleared before the value is
                            ' written, so an open cell editor does not keep the old text.
                            rejC.EndEdit() : rejC.CurrentCell = Nothing
                            rejC.Rows(0).Cells(colIC.Index).Value = ef.ToString("0.00")
                            rejC.RefreshEdit()
                            ' The cell was written directly, so the totals are recomputed
                            ' explicitly before the capture.
                            nlb.Invoke(frm, "RecalcularTotales")
                            nkx.Invoke(frm, "cobro-cambio")
                        End If
                        If cuentaFase = 10 AndAlso nlc = "credito" AndAlso nky.Add(llaveInst & "cred") Then
                            Dim cfg = CampoQa(Of DataGridViewComboBoxColumn)(frm, "colForma")
                            Dim renglon = DirectCast(cfg.DataSource, DataTable).Rows.Cast(Of DataRow)().
                                FirstOrDefault(Function(r) Convert.ToBoolean(r("es_credito")))
                            If renglon IsNot Nothing Then
                                Dim crIdx As Integer = Convert.ToInt32(renglon("id"))
                                ' The first payment form flagged es_credito is used. If there is
                                ' none, no credit is recorded, but the accept at phase 20 still
                                ' fires.
                                frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "GrabarCredito", crIdx), System.Action))
                            End If
                        End If
                        If cuentaFase = 20 AndAlso nlc = "credito" AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                        End If
                        ' For cxc, a fixed 300 is paid in cash first. The card charge below is
                        ' posted with BeginInvoke, so it runs after this cash step in the same
                        ' phase.
                        If cuentaFase = 10 AndAlso nlc = "cxc" AndAlso nky.Add(llaveInst & "efe") Then
                            Dim rejE = CampoQa(Of DataGridView)(frm, "grid")
                            Dim colIE = CampoQa(Of DataGridViewTextBoxColumn)(frm, "colImporte")
                            rejE.EndEdit() : rejE.CurrentCell = Nothing
                            rejE.Rows(0).Cells(colIE.Index).Value = "300.00"
                            rejE.RefreshEdit()
                            nlb.Invoke(frm, "RecalcularTotales")
                            nkx.Invoke(frm, "cobro-efectivo")
                        End If
                        If cuentaFase = 10 AndAlso (
                            (nlc = "tarjeta" OrElse nlc = "cxc") AndAlso
                            nky.Add(llaveInst & "tdc")) Then
                            Dim cxc = CampoQa(Of DataGridViewComboBoxColumn)(frm, "colForma")
                            Dim renglon = DirectCast(cxc.DataSource, DataTable).Rows.Cast(Of DataRow)().
                                FirstOrDefault(Function(r) Convert.ToString(r("codigo")) = "TDC")
                            If renglon IsNot Nothing Then
                                Dim crIdx As Integer = Convert.ToInt32(renglon("id"))
                                frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "GrabarTarjeta", crIdx), System.Action))
                            Else
                                ' Without a TDC payment form, no reference is ever filled, so nld
                                ' stays false and the phase-38 accept never fires.
                                Escribir("  FALLA no hay forma de pago TDC")
                            End If
                        End If
                        If nlc = "tarjeta" OrElse nlc = "cxc" Then
                            ' No check is made before phase 13, which leaves time for the card
                            ' window to open and return.
                            If cuentaFase > 12 AndAlso Not nld Then
                                Dim rejT = CampoQa(Of DataGridView)(frm, "grid")
                                Dim cT As DataGridViewTextBoxColumn = CampoQa(Of DataGridViewTextBoxColumn)(frm, "colReferencia")
                                If rejT.Rows.Cast(Of DataGridViewRow)().Any(Function(r) Not String.IsNullOrEmpty(Convert.ToString(r.Cells(cT.Index).Value))) Then
                                    ' Once any row has a reference, card capture counts as done.
                                    ' The counter jumps to 30, so the phase-10 and phase-12 steps
                                    ' cannot run again, and the accept at phase 38 comes eight
                                    ' ticks later. nld is one flag shared by all forms, and
                                    ' nothing here resets it.
                                    nld = True : nkw(frm) = 30
                                    nkx.Invoke(frm, "cobro-tarjeta-lista")
                                End If
                            End If
                        End If
                        ' AndAlso binds tighter than OrElse, so each sale mode pairs with its own
                        ' phase. nky.Add is evaluated last, so the one-shot key is used only when
                        ' one of the two phase tests matches.
                        If ((nlc = "vender" OrElse nlc = "presentacion" OrElse nlc = "kit") AndAlso cuentaFase = 18 OrElse
                            ((nlc = "tarjeta" OrElse nlc = "cxc") AndAlso nld AndAlso cuentaFase = 38)) AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           frm.AcceptButton.PerformClick()
                                                       End Sub, System.Action))
                        End If
                    ElseIf TypeOf frm Is TarjetaPagoForm Then
                        If cuentaFase = 5 Then nkx.Invoke(frm, "tarjeta-ventana")
                        If cuentaFase = 9 AndAlso nky.Add(llaveInst) Then
                            ' The first visible button whose Tag is an Integer is chosen. If there
                            ' is none, only the text fields are filled.
                            Dim botBnk = BotonesDentro(frm).FirstOrDefault(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer)
                            If botBnk IsNot Nothing Then botBnk.PerformClick()
                            CampoQa(Of TextBox)(frm, "txtAutorizacion").Text = "482913"
                            CampoQa(Of TextBox)(frm, "txtUltimosDigitos").Text = "4242"
                            nkx.Invoke(frm, "tarjeta-datos")
                        End If
                        If cuentaFase = 16 AndAlso nky.Add(llaveInst & "ok") Then
                            frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                        End If
                    ElseIf TypeOf frm Is CambioVentaForm Then
                        If cuentaFase = 3 Then nkx.Invoke(frm, "cambio")
                        ' The change window is closed directly, without posting.
                        If cuentaFase = 14 AndAlso nky.Add(llaveInst) Then frm.Close()
                    ElseIf TypeOf frm Is CajaMovimientoForm AndAlso nlc = "gasto" Then
                        If cuentaFase = 5 Then nkx.Invoke(frm, "gasto-ventana")
                        If cuentaFase = 8 Then nlb.Invoke(frm, "ElegirModo", "GASTO")
                        ' Entrar a la captura de Gasto: tocar el PRIMER botón de categoría.
                        If cuentaFase = 11 Then
                            Dim bCata As Button = BotonesDentro(CampoQa(Of FlowLayoutPanel)(frm, "flow")).
                                FirstOrDefault(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer)
                            If bCata IsNot Nothing Then bCata.PerformClick()
                            nkx.Invoke(frm, "gasto-familia")
                        End If
                        ' A concept is tried on phases 14, 17, ..., 38, which is nine attempts; 40
                        ' is never reached by the step of 3. Each attempt clicks the concept at
                        ' index ga. The capture is accepted only after at least one concept has
                        ' been clicked, and only if that concept has a name and does not ask for
                        ' an employee.
                        If cuentaFase >= 14 AndAlso cuentaFase <= 40 AndAlso (cuentaFase - 14) Mod 3 = 0 AndAlso Not nle.ContainsKey(llaveInst & "listo") Then
                            Dim ga As Integer = 0 : nle.TryGetValue(llaveInst & "intento", ga)
                            ' If either private field is renamed, GetField returns Nothing and the
                            ' call throws. The catch at the bottom logs that as a failure for this
                            ' form.
                            Dim pid As Boolean = CBool(frm.GetType().GetField("conceptoPideEmpleado",
                                System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm))
                            Dim cn As String = CStr(If(frm.GetType().GetField("conceptoNombre",
                                System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm), ""))
                            If ga > 0 AndAlso Not pid AndAlso cn <> "" Then
                                nle(llaveInst & "listo") = cuentaFase
                                CampoQa(Of TextBox)(frm, "txtImporte").Text = "150"
                                CampoQa(Of TextBox)(frm, "txtRecibe").Text = "Repartidor de garrafones"
                                nkx.Invoke(frm, "gasto-capturado")
                            Else
                                ' A concept that asks for an employee is backed out of, so the
                                ' next attempt picks the following concept from the list.
                                If pid Then
                                    Dim bAtr As Button = CampoQa(Of Button)(frm, "btnAtras")
                                    If bAtr.Visible Then bAtr.PerformClick()
                                End If
                                Dim bCon = BotonesDentro(CampoQa(Of FlowLayoutPanel)(frm, "flow")).
                                    Where(Function(b) b.Visible AndAlso TypeOf b.Tag Is Integer).ToList()
                                ' When ga runs past the number of visible concept buttons, nothing
                                ' is clicked, but the attempt still counts.
                                If ga < bCon.Count Then bCon(ga).PerformClick()
                                nle(llaveInst & "intento") = ga + 1
                            End If
                        End If
                        Dim gL As Integer = 0
                        ' The OK is posted seven ticks after the phase stored under "listo". If no
                        ' concept ever qualified, this form is never accepted here.
                        If nle.TryGetValue(llaveInst & "listo", gL) AndAlso cuentaFase = gL + 7 AndAlso nky.Add(llaveInst) Then
                            nlf += 1
                            frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                        End If
                    ElseIf TypeOf frm Is CobrosForm OrElse TypeOf frm Is PagoProveedorCajaForm Then
                        Dim esC As Boolean = TypeOf frm Is CobrosForm
                        Dim cp As String = If(esC, "cxc", "cxp")
                        If cuentaFase = 5 Then nkx.Invoke(frm, cp & "-ventana")
                        If cuentaFase = 8 AndAlso nky.Add(llaveInst & "buscar") Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           nlb.Invoke(frm, "BuscarDocs", New Object() {0})
                                                       End Sub, System.Action))
                        End If
                        If cuentaFase = 26 AndAlso nky.Add(llaveInst & "monto") Then
                            CampoQa(Of TextBox)(frm, "txtMonto").Text = "500"
                            nkx.Invoke(frm, cp & "-aplicado")
                        End If
                        ' Tocar el renglón una vez lo selecciona, y por segunda vez
                        ' (cuando ya está seleccionado) lo QUITA. Se verifica el saldo
                        ' pendiente antes y después de cada toque.
                        If cuentaFase = 30 AndAlso nky.Add(llaveInst & "toque") Then
                            Dim rejT = CampoQa(Of DataGridView)(frm, "grid")
                            Dim rej30 = frm.GetType().GetField("rejilla",
                                System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm)
                            ' The pending balance is re-read on every call through reflection, so
                            ' each check sees the grid state after the preceding touch.
                            Dim saldoFn = Function() CDec(rej30.GetType().GetProperties().First(
                                    Function(q) q.Name = "SaldoPendiente").GetValue(rej30))
                            ' With fewer than two documents, the toggle test is only logged, not
                            ' failed.
                            If rejT.Rows.Count < 2 Then
                                Escribir(String.Format("  (solo hay {0} documento: no se prueba el toque en otro renglon)", rejT.Rows.Count))
                            Else
                                ' OnCellClick is protected, so it is called through reflection.
                                ' This raises CellClick on row 1 as a user click would.
                                Dim clic2 As System.Reflection.MethodInfo = GetType(DataGridView).GetMethod("OnCellClick",
                                    System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
                                Dim sinCubrir As Decimal = saldoFn()
                                Dim saldo2 As Decimal = CDec(rejT.Rows(1).Cells("Saldo").Value)
                                ' 1) el PRIMER toque al 2o renglón lo SELECCIONA y cubre su saldo.
                                clic2.Invoke(rejT, New Object() {New DataGridViewCellEventArgs(rejT.Columns("Folio").Index, 1)})
                                Dim conFn As Decimal = saldoFn()
                                nkx.Invoke(frm, cp & "-tocado")
                                ' 2) un SEGUNDO toque sobre el mismo renglón (ya seleccionado)
                                '    lo QUITA de la selección.
                                clic2.Invoke(rejT, New Object() {New DataGridViewCellEventArgs(rejT.Columns("Folio").Index, 1)})
                                Dim sinFn As Decimal = saldoFn()
                                ' Both toggles must hold. For example, with 500 pending and a
                                ' second-row balance of 120, the first touch must give 620 and the
                                ' second must return to 500.
                                If conFn = sinCubrir + saldo2 AndAlso sinFn = sinCubrir Then
                                    Escribir(String.Format("  OK    tocar el 2o renglon suma su saldo ({0:N2} + {1:N2} = {2:N2}) y tocarlo otra vez lo quita ({3:N2})", sinCubrir, saldo2, conFn, sinFn))
                                Else
                                    Escribir(String.Format("  FALLA el toque: antes {0:N2}, saldo {1:N2}, con {2:N2}, sin {3:N2}", sinCubrir, saldo2, conFn, sinFn))
                                End If
                            End If
                        End If
                        If cuentaFase = 36 AndAlso nky.Add(llaveInst) Then
                            nlf += 1
                            frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                        End If
                    ElseIf TypeOf frm Is BusquedaClienteForm Then
                        ' The search text is typed at phase 3 and captured at phase 9. This leaves
                        ' several ticks for the results to load before the accept at phase 13.
                        If cuentaFase = 3 Then CampoQa(Of TextBox)(frm, "txtBusqueda").Text = nlh
                        If cuentaFase = 9 Then nkx.Invoke(frm, "cliente-buscado")
                        If cuentaFase = 13 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           frm.DialogResult = System.Windows.Forms.DialogResult.OK
                                                           frm.Close()
                                                       End Sub, System.Action))
                        End If
                    ElseIf TypeOf frm Is BuscarProveedorForm Then
                        If cuentaFase = 3 Then CampoQa(Of TextBox)(frm, "txtFiltro").Text = nli
                        If cuentaFase = 9 Then nkx.Invoke(frm, "proveedor-buscado")
                        If cuentaFase = 13 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           frm.DialogResult = System.Windows.Forms.DialogResult.OK
                                                           frm.Close()
                                                       End Sub, System.Action))
                        End If
                    ElseIf TypeOf frm Is TraspasosCajaForm Then
                        ' The transfers sheet is captured only on the first stage.
                        If cuentaFase = 6 AndAlso nlj = 1 Then nkx.Invoke(frm, "traspasos-hoja")
                        If cuentaFase = 12 AndAlso nky.Add(llaveInst) Then
                            ' nlj selects the stage. 1 is Pedir, 2 is Enviar, and any other value
                            ' is Recibir. The button is found by text containment.
                            Dim paso As String = If(nlj = 1, "Pedir", If(nlj = 2, "Enviar", "Recibir"))
                            Dim btn As Button = BotonesDentro(frm).FirstOrDefault(
                                Function(b) b.Visible AndAlso b.Text.Contains(paso))
                            If btn IsNot Nothing Then
                                frm.BeginInvoke(DirectCast(Sub() btn.PerformClick(), System.Action))
                            End If
                        End If
                    ElseIf TypeOf frm Is SolicitudTraspasoForm Then
                        ' Pedir traspaso: elegir la sucursal Matriz, agregar el renglón
                        ' y luego Solicitar.
                        If cuentaFase = 3 AndAlso nky.Add(llaveInst & "suc") Then
                            Dim cboS As ComboBox = CampoQa(Of ComboBox)(frm, "cboSucursal")
                            ' FindString does a case-insensitive prefix match and returns -1 when
                            ' nothing matches. In that case the current selection is left as it
                            ' is.
                            Dim ix As Integer = cboS.FindString("Matriz")
                            If ix >= 0 Then cboS.SelectedIndex = ix
                        End If
                        If cuentaFase = 6 Then nkx.Invoke(frm, "pedir-ventana")
                        If cuentaFase = 8 AndAlso nky.Add(llaveInst & "obs") Then
                            CampoQa(Of TextBox)(frm, "txtObservaciones").Text = "Para el anaquel de la tienda"
                        End If
                        If cuentaFase = 10 AndAlso nky.Add(llaveInst & "art") Then
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "Agregar"), System.Action))
                        End If
                        If cuentaFase = 34 Then nkx.Invoke(frm, "pedir-renglon")
                        If cuentaFase = 40 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "Solicitar"), System.Action))
                        End If
                        If cuentaFase = 60 Then frm.Close()
                    ElseIf TypeOf frm Is SurtirTraspasoForm Then
                        ' Surtir los pedidos: se elige la SUCURSAL "Norte" sin cambiar el
                        ' Almacén, se buscan los pedidos y se envían.
                        If cuentaFase >= 3 AndAlso cuentaFase <= 5 Then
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
                        If cuentaFase = 6 Then nkx.Invoke(frm, "enviar-ventana")
                        If cuentaFase = 10 AndAlso nky.Add(llaveInst & "buscar") Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           nlb.Invoke(frm, "BuscarPanel")
                                                       End Sub, System.Action))
                        End If
                        If cuentaFase = 36 Then
                            nkx.Invoke(frm, "enviar-renglon")
                        End If
                        If cuentaFase = 42 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "Enviar", False), System.Action))
                        End If
                        If cuentaFase = 62 Then frm.Close()
                    ElseIf TypeOf frm Is RecepcionTraspasoForm Then
                        ' Recibir traspaso: se elige la sucursal Matriz, se buscan los
                        ' traspasos pendientes de recibir y se reciben.
                        If cuentaFase = 3 AndAlso nky.Add(llaveInst & "suc") Then
                            Dim cboR As ComboBox = CampoQa(Of ComboBox)(frm, "cboSucursal")
                            Dim ixR As Integer = cboR.FindString("Matriz")
                            If ixR >= 0 Then cboR.SelectedIndex = ixR
                        End If
                        If cuentaFase = 6 Then nkx.Invoke(frm, "recibir-ventana")
                        If cuentaFase = 10 AndAlso nky.Add(llaveInst & "buscar") Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           nlb.Invoke(frm, "BuscarPanel")
                                                       End Sub, System.Action))
                        End If
                        If cuentaFase = 36 Then nkx.Invoke(frm, "recibir-renglon")
                        If cuentaFase = 42 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "Recibir"), System.Action))
                        End If
                        If cuentaFase = 62 Then frm.Close()
                    ElseIf TypeOf frm Is BuscarDocumentoCadenaForm Then
                        If cuentaFase = 8 Then nkx.Invoke(frm, If(nlj = 2, "enviar-pendientes", "recibir-pendientes"))
                        If cuentaFase = 14 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           frm.DialogResult = System.Windows.Forms.DialogResult.OK
                                                           frm.Close()
                                                       End Sub, System.Action))
                        End If
                    ElseIf TypeOf frm Is TicketPreviewTraspasoForm Then
                        If cuentaFase = 8 Then nkx.Invoke(frm, "pedir-ticket")
                        If cuentaFase = 14 AndAlso nky.Add(llaveInst) Then frm.Close()
                    ElseIf TypeOf frm Is BuscarArticuloForm Then
                        If cuentaFase = 3 AndAlso nlc = "traspasos" Then CampoQa(Of TextBox)(frm, "txtFiltro").Text = Argumento(nlk, "--codigo", "")
                        If cuentaFase = 8 Then nkx.Invoke(frm, "articulo-buscado")
                        If cuentaFase = 12 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub()
                                                           frm.DialogResult = System.Windows.Forms.DialogResult.OK
                                                           frm.Close()
                                                       End Sub, System.Action))
                        End If
                    ElseIf TypeOf frm Is PreciosArticuloCajaForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "precios-ventana")
                        ' Cambiar el precio del primer renglón (subir $1).
                        If cuentaFase = 10 AndAlso nky.Add(llaveInst & "precio") Then
                            Dim filasP As List(Of Object) = DirectCast(frm.GetType().GetField("filas",
                                System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm), IEnumerable).
                                Cast(Of Object)().ToList()
                            If filasP.Count > 0 Then
                                ' Each entry of filas is read as a tuple whose Item3 holds the
                                ' price text box.
                                Dim txF As TextBox = DirectCast(filasP(0).GetType().GetField("Item3").GetValue(filasP(0)), TextBox)
                                Dim nuevoP As Decimal
                                ' Currency signs and thousands separators are stripped before an
                                ' invariant parse, so "$1,234.50" becomes 1235.50. If the parse
                                ' fails, nuevoP stays 0 and the price is written as 1.00.
                                Decimal.TryParse(txF.Text.Replace("$", "").Replace(",", ""), System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, nuevoP)
                                txF.Text = (nuevoP + 1D).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture)
                            End If
                            nkx.Invoke(frm, "precios-cambiado")
                        End If
                        If cuentaFase = 18 AndAlso nky.Add(llaveInst) Then
                            nlf += 1
                            frm.BeginInvoke(DirectCast(Sub() frm.Close(), System.Action))
                        End If
                    ElseIf TypeOf frm Is ExistenciasGrupoForm Then
                        If cuentaFase = 5 Then nkx.Invoke(frm, nll & "-ventana")
                        If cuentaFase = 8 Then
                            CampoQa(Of TextBox)(frm, "txtBuscar").Text = nlm
                            nlb.Invoke(frm, "Buscar")
                        End If
                        If cuentaFase = 14 Then
                            Dim rejX = CampoQa(Of DataGridView)(frm, "gridArticulos")
                            ' Only a visible cell may become the current cell, so the first
                            ' visible one is chosen. An empty grid is left without a selection.
                            If rejX.Rows.Count > 0 Then rejX.CurrentCell = rejX.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                        End If
                        If cuentaFase = 20 Then nkx.Invoke(frm, nll & "-resultado")
                        ' The key includes nll, so the same instance can be closed once for each
                        ' label.
                        If cuentaFase = 32 AndAlso nky.Add(llaveInst & nll) Then
                            nlf += 1
                            frm.Close()
                        End If
                    ElseIf TypeOf frm Is CompraTactilForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "compra-ventana")
                        If cuentaFase = 9 AndAlso nky.Add(llaveInst & "prov") Then
                            nlb.Invoke(frm, "ElegirProveedor", nln)
                            nkx.Invoke(frm, "compra-proveedor")
                        End If
                        If cuentaFase = 13 AndAlso nky.Add(llaveInst & "art") Then
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "AgregarArticulo1"), System.Action))
                        End If
                        If cuentaFase = 32 Then nkx.Invoke(frm, "compra-renglon")
                        If cuentaFase = 38 AndAlso nky.Add(llaveInst) Then
                            nlf += 1
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "GuardarInterno"), System.Action))
                        End If
                    ElseIf TypeOf frm Is RenglonCompraTactilForm Then
                        If cuentaFase = 5 Then nkx.Invoke(frm, "compra-captura")
                        If cuentaFase = 8 Then
                            CampoQa(Of TextBox)(frm, "txtCantidad").Text = "10"
                            ' El costo de la compra es el 65% del --precio.
                            CampoQa(Of TextBox)(frm, "txtCosto").Text = Math.Round(CDec(Val(Argumento(nlk, "--precio", "0"))) * 0.65D, 2).ToString(System.Globalization.CultureInfo.InvariantCulture)
                            nkx.Invoke(frm, "compra-cantidad")
                        End If
                        If cuentaFase = 13 AndAlso nky.Add(llaveInst) Then
                            ' Elegir la unidad de factor 1 (o la primera) y aceptar.
                            Dim unidadesLinea As List(Of Object) = DirectCast(frm.GetType().GetField("unidades",
                                System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(frm), IEnumerable).
                                Cast(Of Object)().ToList()
                            ' A unit with factor 1 is preferred, otherwise the first one. With no
                            ' units, nothing is accepted.
                            Dim uRC As Object = unidadesLinea.FirstOrDefault(
                                Function(x) CDec(x.GetType().GetField("Factor").GetValue(x)) = 1D)
                            If uRC Is Nothing Then uRC = unidadesLinea.FirstOrDefault()
                            If uRC IsNot Nothing Then
                                frm.BeginInvoke(DirectCast(Sub()
                                                               ' Selecting the unit and accepting run in the same
                                                               ' posted call, so the selection is already in place
                                                               ' when Aceptar runs.
                                                               nlb.Invoke(frm, "SeleccionarUnidad", uRC)
                                                               nlb.Invoke(frm, "Aceptar")
                                                           End Sub, System.Action))
                            End If
                        End If
                    ElseIf TypeOf frm Is VariacionesCostoForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "compra-variaciones")
                        If cuentaFase = 16 AndAlso nky.Add(llaveInst) Then frm.Close()
                    ElseIf TypeOf frm Is BasculaConfigForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "mas-bascula")
                        If cuentaFase = 18 AndAlso nky.Add(llaveInst) Then frm.Close()
                    ElseIf TypeOf frm Is ImpresoraConfigForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "mas-impresora")
                        If cuentaFase = 18 AndAlso nky.Add(llaveInst) Then frm.Close()
                    ElseIf TypeOf frm Is CajaMovimientoForm Then
                        ' The movement is a deposit only while nlf is still 0. Every completed
                        ' step above increments nlf, so after any of them this window records a
                        ' withdrawal.
                        Dim modoCM As String = If(nlf = 0, "DEPOSITO", "RETIRO")
                        If cuentaFase = 5 Then nkx.Invoke(frm, If(modoCM = "DEPOSITO", "deposito-ventana", "retiro-ventana"))
                        If cuentaFase = 9 Then
                            nlb.Invoke(frm, "ElegirModo", modoCM)
                            CampoQa(Of TextBox)(frm, "txtImporte").Text = If(modoCM = "DEPOSITO", "500", "300")
                            CampoQa(Of TextBox)(frm, "txtConcepto").Text = If(modoCM = "DEPOSITO", "Cambio para la caja", "Retiro a tesoreria")
                            ' El Retiro a tesoreria lleva nombre de quien recibe el dinero.
                            If modoCM = "RETIRO" Then CampoQa(Of TextBox)(frm, "txtRecibe").Text = "Encargado de turno"
                            nkx.Invoke(frm, If(modoCM = "DEPOSITO", "deposito-capturado", "retiro-capturado"))
                        End If
                        If cuentaFase = 16 AndAlso nky.Add(llaveInst) Then
                            nlf += 1
                            frm.BeginInvoke(DirectCast(Sub() frm.DialogResult = System.Windows.Forms.DialogResult.OK, System.Action))
                        End If
                    ElseIf TypeOf frm Is InventariosCajaForm Then
                        If cuentaFase = 4 Then nkx.Invoke(frm, "merma-elegir")
                        If cuentaFase = 7 AndAlso nky.Add(llaveInst) Then
                            ' With "sobrantes", the adjustment button is used; in every other mode
                            ' the shrink button is used. The match is by text prefix.
                            Dim modIC As String = If(nlc = "sobrantes", "Ajuste", "Merma")
                            Dim botIC As Button = BotonesDentro(frm).FirstOrDefault(
                                Function(b) b.Visible AndAlso b.Text.StartsWith(modIC))
                            If botIC IsNot Nothing Then
                                frm.BeginInvoke(DirectCast(Sub() botIC.PerformClick(), System.Action))
                            End If
                        End If
                    ElseIf TypeOf frm Is MovimientoInventarioForm Then
                        If cuentaFase = 5 Then nkx.Invoke(frm, "merma-ventana")
                        If cuentaFase = 9 AndAlso nky.Add(llaveInst & "art") Then
                            ' Quantity and code are both filled before AgregarPorTexto runs.
                            CampoQa(Of TextBox)(frm, "txtCantidadCaptura").Text = "2"
                            CampoQa(Of TextBox)(frm, "txtArticulo").Text = Argumento(nlk, "--codigo", "")
                            nlb.Invoke(frm, "AgregarPorTexto")
                            CampoQa(Of TextBox)(frm, "txtObservaciones").Text = "Producto danado en anaquel"
                        End If
                        If cuentaFase = 12 Then nkx.Invoke(frm, "merma-renglon")
                        If cuentaFase = 18 AndAlso nky.Add(llaveInst) Then
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "Guardar"), System.Action))
                        End If
                        ' Contains is used instead of Add, so the window is closed only if Guardar
                        ' was issued for this instance.
                        If cuentaFase = 30 AndAlso nky.Contains(llaveInst) Then
                            frm.Close()
                        End If
                    ElseIf TypeOf frm Is CajaCierreForm Then
                        If cuentaFase = 6 Then nkx.Invoke(frm, "cerrar-ventana")
                        If cuentaFase = 10 AndAlso nky.Add(llaveInst & "conteo") Then
                            ' Se captura el conteo por denominación: de cada billete/moneda
                            ' las piezas que quepan, hasta cubrir el efectivo esperado.
                            Dim co = CampoQa(Of ConteoDenominacionesControl)(frm, "conteo")
                            Dim rejDen = CampoQa(Of DataGridView)(co, "grid")
                            Dim txtDen = CampoQa(Of TextBox)(co, "txtCantidad")
                            ' Pieces are counted greedily in grid order, and each row takes as
                            ' many pieces as fit in the remainder. For example, 1370 over rows
                            ' 500, 200, 100, 50, 20 gives 2, 1, 1, 1, 1. A remainder smaller than
                            ' the last denomination stays uncounted.
                            Dim meta As Decimal = nlp
                            For di = 0 To rejDen.Rows.Count - 1
                                Dim denV As Decimal = Convert.ToDecimal(
                                    CType(rejDen.Rows(di).DataBoundItem, DataRowView).Row("valor"))
                                ' The count is typed into the current cell, so the cell is
                                ' selected before AplicarPendiente applies it.
                                rejDen.CurrentCell = rejDen.Rows(di).Cells("cantidad")
                                ' A denomination of 0 gets 0 pieces, which avoids dividing by
                                ' zero.
                                Dim pz As Integer = If(denV > 0, CInt(Math.Floor(meta / denV)), 0)
                                txtDen.Text = pz.ToString()
                                co.AplicarPendiente()
                                meta -= CDec(pz) * denV
                            Next
                            nkx.Invoke(frm, "cerrar-contado")
                        End If
                        If cuentaFase = 18 AndAlso nky.Add(llaveInst) Then
                            ' The capture is taken before Aceptar is posted, so it shows the count
                            ' as entered.
                            nkx.Invoke(frm, "cerrar-aceptar")
                            frm.BeginInvoke(DirectCast(Sub() nlb.Invoke(frm, "Aceptar"), System.Action))
                        End If
                    ElseIf frm.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog AndAlso Not TypeOf frm Is VentaForm Then
                        ' Diálogos genéricos: se aceptan solos con su botón OK.
                        Dim accAv = BotonesDentro(frm).FirstOrDefault(Function(b) b.Visible AndAlso
                            b.DialogResult = Windows.Forms.DialogResult.OK)
                        If accAv IsNot Nothing Then
                            If cuentaFase = 8 Then nkx.Invoke(frm, "aviso")
                            If cuentaFase = 12 AndAlso nky.Add(llaveInst) Then
                                frm.BeginInvoke(DirectCast(Sub() accAv.PerformClick(), System.Action))
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' An error skips the rest of this form for this pass, and the loop moves on to
                    ' the next form. The counter was already advanced and any key added stays
                    ' used, so a failed step is not retried.
                    Escribir("  FALLA operando " & frm.GetType().Name & ": " & Resumir(ex))
                End Try
            Next

        End Sub
    End Class

End Module

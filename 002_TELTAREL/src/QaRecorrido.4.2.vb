' Drives real screens as a cashier would and counts failed checks. Each function builds its own
' verifica lambda, which writes an [OK] or [FALLA] line through Escribir, adds to a failure count
' and returns that count. ProbarDevolucionFormas opens the returns screen and reaches its private
' fields and handlers by reflection. It relies on a timer that answers each modal dialog not
' listed in conocidas and collects dialog text for later checks. ProbarProveedoresArticulo seeds
' an article's suppliers on the server, edits them in the dialog and restores the originals in a
' Finally.
Partial Public Module QaRecorrido

    ''' <summary>
    ''' La devolucion desde el ticket original, en la pantalla de oficina
    ''' y en la tactil, y el cobro con el folio de un vale.
    ''' </summary>
    Private Function ProbarDevolucionFormas(args() As String) As Integer
        Dim fallas As Integer = 0
        Dim verifica = Sub(ok As Boolean, texto As String)
                           Escribir(If(ok, "  [OK]    ", "  [FALLA] ") & texto)
                           If Not ok Then fallas += 1
                       End Sub
        ' Val reads the leading number of the text, so a missing or non-numeric --ticket gives 0
        ' and "123x" gives 123.
        Dim ticket As Long = Val(Argumento(args, "--ticket", "0"))
        Dim forma As String = Argumento(args, "--forma", "VALE").ToUpperInvariant()
        Dim supUsuario As String = Argumento(args, "--sup-usuario", "gerente")
        Dim supClave As String = Argumento(args, "--sup-clave", "gerente")
        ' Only the exact text "1" turns these expectations on; an absent flag means the button
        ' must be hidden.
        Dim esperaSaldo As Boolean = Argumento(args, "--espera-saldo", "") = "1"
        Dim esperaMedio As Boolean = Argumento(args, "--espera-medio", "") = "1"
        Dim folioVale As String = Argumento(args, "--folio-vale", "")
        Dim totalCobro As Decimal = Val(Argumento(args, "--total-cobro", "0"))
        Dim valeDisponible As Decimal = Val(Argumento(args, "--vale-disponible", "0"))
        Dim avisos As New List(Of String)()
        Dim contestados As Integer = 0
        Dim video As Boolean = Argumento(args, "--video", "") = "1"
        TicketPos.SinImprimir = True
        ' In video mode each dialog stays on screen at least 1800 ms before it is answered;
        ' otherwise it is answered on the first tick that sees it.
        Dim pausaVideo As Integer = If(video, 1800, 0)
        ' Records when each pending dialog was first seen, so the video delay is measured per
        ' dialog.
        Dim ultimo As New Dictionary(Of Form, Date)()
        ' Los dialogos que abren las pantallas (confirmaciones, avisos,
        ' autorizacion del supervisor, folio del vale) se contestan solos,
        ' como lo haria la cajera.
        Dim gestionar = Function(f As Form) As Boolean
                            ' Walks the whole control tree with an explicit stack, so text boxes
                            ' and labels nested in panels at any depth are found.
                            Dim controles As New List(Of Control)()
                            Dim pendientes As New Stack(Of Control)()
                            pendientes.Push(f)
                            While pendientes.Count > 0
                                Dim c As Control = pendientes.Pop()
                                controles.Add(c)
                                For Each hijo As Control In c.Controls
                                    pendientes.Push(hijo)
                                Next
                            End While
                            ' Only visible, enabled, writable text boxes count as fields the
                            ' cashier could type into.
                            Dim cajas = controles.OfType(Of TextBox)().Where(Function(t) t.Visible AndAlso t.Enabled AndAlso Not t.ReadOnly).ToList()
                            Dim claves = cajas.Where(Function(t) t.UseSystemPasswordChar OrElse t.PasswordChar <> ControlChars.NullChar).ToList()
                            ' A password box marks a supervisor authorization: the first password
                            ' box gets supClave and the first non-password box, if any, gets
                            ' supUsuario.
                            If claves.Count > 0 Then
                                claves(0).Text = supClave
                                Dim usuario = cajas.Except(claves).FirstOrDefault()
                                If usuario IsNot Nothing Then usuario.Text = supUsuario
                            Else
                                ' Any other dialog has its caption and all its label texts
                                ' appended to avisos, which the return and payment checks search
                                ' later.
                                avisos.Add(f.Text & ": " & String.Join(" ", controles.OfType(Of Label)().Select(Function(lb) lb.Text)))
                                ' When a voucher folio was given, it is typed into the first
                                ' editable box of every non-password dialog that has one.
                                If cajas.Count > 0 AndAlso folioVale <> "" Then cajas(0).Text = folioVale
                            End If
                            ' Setting DialogResult on a modal form closes it, so each answered
                            ' dialog is dismissed either way.
                            If f.AcceptButton IsNot Nothing Then
                                f.AcceptButton.PerformClick()
                            Else
                                f.DialogResult = DialogResult.OK
                            End If
                            ' The result is always True, so contestados counts every dialog
                            ' answered.
                            Return True
                        End Function

        Dim contestador As New Timer() With {.Interval = 300}
        AddHandler contestador.Tick, Sub(s, ev)
                                         For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                             ' Forms added to conocidas are the screens under test
                                             ' themselves, so they are never auto-answered; only
                                             ' visible modal dialogs are.
                                             If f.IsDisposed OrElse Not f.Visible OrElse Not f.Modal OrElse conocidas.Contains(f) Then Continue For
                                             If Not ultimo.ContainsKey(f) Then ultimo(f) = Date.Now
                                             ' Example in video mode: a dialog first seen at tick
                                             ' t is skipped until 1800 ms have passed, about the
                                             ' sixth later tick at a 300 ms interval.
                                             If (Date.Now - ultimo(f)).TotalMilliseconds < pausaVideo Then Continue For
                                             ' The entry is dropped before answering, so a dialog
                                             ' that stays open is timed afresh on the next tick.
                                             ultimo.Remove(f)
                                             If gestionar(f) Then contestados += 1
                                         Next
                                     End Sub
        contestador.Start()

        ' Primero la pantalla de oficina y luego la tactil (en video, solo
        ' la tactil).
        Dim modos As Boolean() = If(video, {True}, {False, True})
        For Each enTactil As Boolean In modos

            Dim pantalla As New GestorDevolucionesForm(enTactil)
            ' Listed in conocidas before Show so the timer never answers the screen itself.
            conocidas.Add(pantalla)
            pantalla.Show()
            If video Then GuardarImagen(pantalla, "video-abre")
            Bombear(1500)

            ' El ticket se busca por su id entre los de hoy y se selecciona
            ' como lo haria la cajera.
            Dim pType = GetType(GestorDevolucionesForm)
            ' Private members are looked up by name strings, so renaming them in
            ' GestorDevolucionesForm makes GetField or GetMethod return Nothing and the following
            ' call throw.
            Dim grid = DirectCast(pType.GetField("gridTickets", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pantalla), DataGridView)
            pType.GetMethod("BuscarDias", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(pantalla, New Object() {0, False})
            Bombear(1500)
            Dim fila = grid.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(
                Function(r) Convert.ToInt64(r.Cells("id").Value) = ticket)
            ' A ticket that is not listed fails this mode only; the loop closes the screen and
            ' still tries the next mode.
            If fila Is Nothing Then
                verifica(False, $"el ticket {ticket} aparece entre los de hoy ({If(enTactil, "tactil", "oficina")})")
                pantalla.Close()
                Continue For
            End If
            ' CurrentCell must be a visible cell, hence the first visible one in the row; the
            ' selection handler is then invoked directly with the grid as sender.
            grid.CurrentCell = fila.Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            pType.GetMethod("TicketSeleccionado", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(pantalla, New Object() {grid, EventArgs.Empty})
            Bombear(1200)

            Dim btnRegistrar = DirectCast(pType.GetField("btnRegistrar", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pantalla), Button)
            Dim btnVale = DirectCast(pType.GetField("btnVale", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pantalla), Button)
            Dim btnSaldo = DirectCast(pType.GetField("btnSaldo", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pantalla), Button)
            Dim btnMedio = DirectCast(pType.GetField("btnMedio", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pantalla), Button)
            Dim dev = If(enTactil, "tactil", "oficina")
            verifica(btnRegistrar.Visible AndAlso btnRegistrar.Enabled AndAlso
                btnVale.Visible AndAlso btnVale.Enabled,
                $"[{dev}] Efectivo y Vale a la vista y habilitados ('{btnRegistrar.Text}', '{btnVale.Text}')")
            ' Compared with equality, so the check also fails when the button shows but was not
            ' expected.
            verifica(btnSaldo.Visible = esperaSaldo,
                $"[{dev}] A su saldo {If(esperaSaldo, "aparece", "no aparece")} ('{btnSaldo.Text}', visible={btnSaldo.Visible})")
            verifica(btnMedio.Visible = esperaMedio,
                $"[{dev}] Al mismo medio {If(esperaMedio, "aparece", "no aparece")} ('{btnMedio.Text}', visible={btnMedio.Visible})")

            ' Los botones visibles caben en la ventana.
            For Each b In {btnRegistrar, btnVale, btnSaldo, btnMedio}.Where(Function(x) x.Visible)
                ' The button's area is moved to screen coordinates and back into the form's client
                ' coordinates; Contains needs the whole rectangle inside, so a client width of 800
                ' and a button spanning 760 to 840 fails.
                Dim cPlegada As Boolean =
                    pantalla.ClientRectangle.Contains(pantalla.RectangleToClient(b.RectangleToScreen(b.ClientRectangle)))
                verifica(cPlegada, $"[{dev}] el boton '{b.Text}' cabe en la ventana")
            Next
            GuardarImagen(pantalla, $"devoluciones-{dev}-botones")

            If Not enTactil Then
                ' La de oficina solo se revisa; en tactil se registra la
                ' devolucion con la forma que se pidio.
                pantalla.Close()
                Continue For
            End If

            ' Sets a quantity of 1 on the first detail row of the bound table, which the
            ' confirmation text "Devolver 1 renglon" checked below depends on; a ticket with no
            ' rows makes Rows(0) throw.
            DirectCast(DirectCast(pType.GetField("gridRenglones", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pantalla), DataGridView).DataSource, DataTable).Rows(0)("cantidad_devolver") = 1D
            DirectCast(pType.GetField("txtMotivo", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pantalla), TextBox).Text = "Prueba de pantalla " & forma
            ' VALE, SALDO and MEDIO pick their buttons; any other --forma value, such as EFECTIVO,
            ' falls back to btnRegistrar.
            Dim boton As Button = If(forma = "VALE", btnVale, If(forma = "SALDO", btnSaldo, If(forma = "MEDIO", btnMedio, btnRegistrar)))
            ' The server's count of returns for the ticket, taken before the click and again
            ' after, must grow by exactly one.
            Dim antes As Integer = ClienteApi.ObtenerDevolucionesDelTicket(ticket).Rows.Count
            ' Cleared so only the dialogs raised by this click are inspected.
            avisos.Clear()
            If video Then
                Bombear(1500)
                GuardarImagen(pantalla, "video-capturado")
                Bombear(1500)
            End If
            boton.PerformClick()
            ' The wait must cover every dialog the click opens, each answered by the timer after
            ' its own delay in video mode.
            Bombear(If(video, 6500, 4000))
            Dim despues As Integer = ClienteApi.ObtenerDevolucionesDelTicket(ticket).Rows.Count
            verifica(despues = antes + 1, $"tocar '{boton.Text}' registro la devolucion ({antes} -> {despues})")
            Dim textoAvisos As String = String.Join(" | ", avisos)
            Escribir("    avisos: " & textoAvisos)
            ' Matched ignoring case, while the VALE DE CAMBIO check below is case-sensitive.
            verifica(textoAvisos.IndexOf("Devolver 1 renglon", StringComparison.OrdinalIgnoreCase) >= 0, "la confirmacion dice como se devuelve")
            If forma = "VALE" Then
                verifica(textoAvisos.Contains("VALE DE CAMBIO"), "el aviso final dice el VALE DE CAMBIO con su folio y su importe")
            End If
            verifica(Not pantalla.Visible OrElse pantalla.IsDisposed, "la pantalla se cierra al terminar (una devolucion por vez)")
        Next

        ' Con el folio de un vale, el cobro ofrece la forma Vale y el
        ' renglon toma el importe del vale.
        If folioVale <> "" AndAlso totalCobro > 0D Then
            Dim pagoFrm As New PagoForm(totalCobro, Nothing, 1, Nothing, Nothing, False, "", False, "", True, "", False)
            conocidas.Add(pagoFrm)
            pagoFrm.Show()
            Bombear(1500)
            Dim fs = GetType(PagoForm)
            Dim idsForma = DirectCast(DirectCast(fs.GetField("colForma", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pagoFrm), DataGridViewComboBoxColumn).DataSource, DataTable)
            ' The voucher payment form is found by its code "VAL" in the data source of the
            ' form-of-payment combo column.
            Dim filaVale As DataRow = System.Linq.Enumerable.FirstOrDefault(idsForma.Rows.Cast(Of DataRow), Function(r) Convert.ToString(r("codigo")) = "VAL")
            verifica(filaVale IsNot Nothing, "el cobro ofrece la forma Vale de devolucion")

            ' Tambien va como boton tactil junto a las demas formas.
            Dim botonVale As Button = System.Linq.Enumerable.FirstOrDefault(
                pagoFrm.Controls.OfType(Of Button)(), Function(b) b.Text.StartsWith("Vale de", StringComparison.Ordinal))
            verifica(botonVale IsNot Nothing, "  como boton tactil, junto a las demas formas")
            GuardarImagen(pagoFrm, "cobro-formas")
            If video Then Bombear(2000)
            If filaVale IsNot Nothing Then
                avisos.Clear()
                ' Without the touch button the same choice is made by invoking ElegirFormaDePago
                ' with the row's id.
                If botonVale IsNot Nothing Then
                    botonVale.PerformClick()
                Else
                    fs.GetMethod("ElegirFormaDePago", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(pagoFrm, New Object() {Convert.ToInt32(filaVale("id"))})
                End If
                ' El folio del vale lo teclea el contestador; se le da
                ' tiempo a que el renglon se llene.
                Bombear(If(video, 3500, 3000))
                Dim gridPagos = DirectCast(fs.GetField("grid", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pagoFrm), DataGridView)
                Dim colValeCob = DirectCast(fs.GetField("colVale", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).GetValue(pagoFrm), DataGridViewTextBoxColumn)
                Dim filaCobro = gridPagos.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(
                    Function(r) String.Equals(Convert.ToString(r.Cells(colValeCob.Index).Value), folioVale, StringComparison.OrdinalIgnoreCase))
                verifica(filaCobro IsNot Nothing,
                         "escribir el folio del vale llena un renglon apuntando al vale" &
                         If(avisos.Count > 0, " (avisos: " & String.Join(" | ", avisos) & ")", ""))
                If filaCobro IsNot Nothing Then
                    ' El importe es lo que le queda al vale, sin pasar del
                    ' total del cobro.
                    Dim importe As Decimal = Val(Convert.ToString(filaCobro.Cells("importe").Value))
                    ' Example: 150 left on the voucher against a total of 100 gives an expected
                    ' amount of 100; 60 left gives 60.
                    Dim cubre As Decimal = Math.Min(valeDisponible, totalCobro)
                    verifica(Math.Abs(importe - cubre) < 0.01D,
                             $"  con lo que le queda al vale, topado al total ({importe} = {cubre})")
                    verifica(Convert.ToString(filaCobro.Cells("referencia").Value).StartsWith("Vale ", StringComparison.Ordinal),
                             "  y la referencia dice el folio del vale: " & Convert.ToString(filaCobro.Cells("referencia").Value))
                    GuardarImagen(pagoFrm, "cobro-con-vale")
                    If video Then Bombear(2500)
                    ' Aceptar is tried only when the voucher covers the whole total, so a single
                    ' payment line is enough.
                    If valeDisponible >= totalCobro Then
                        fs.GetMethod("Aceptar", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(pagoFrm, New Object() {Nothing, EventArgs.Empty})
                        Bombear(500)
                        Dim pagos As List(Of PagoDTO) = pagoFrm.Pagos
                        verifica(pagos.Count = 1 AndAlso pagos(0).DocumentoValeId IsNot Nothing,
                                 "Aceptar entrega el pago con el vale a la venta")
                    End If
                End If
            End If
            ' Any exception from Close is swallowed so the timer is still stopped and the count
            ' returned.
            Try
                pagoFrm.Close()
            Catch
            End Try
        End If

        ' Stopped here; otherwise it would keep answering modal dialogs after this function
        ' returns.
        contestador.Stop()

        Return fallas
    End Function

    ''' <summary>
    ''' Los proveedores de un articulo: el dialogo muestra los que tiene
    ''' el servidor, marca uno como principal y lo guarda.
    ''' </summary>
    Private Function ProbarProveedoresArticulo(args() As String) As Integer
        Dim fallas As Integer = 0
        Dim verifica = Sub(ok As Boolean, texto As String)
                           Escribir(If(ok, "  [OK]    ", "  [FALLA] ") & texto)
                           If Not ok Then fallas += 1
                       End Sub

        Dim articuloId As Integer = Val(Argumento(args, "--articulo", "0"))
        ' Saved first so the Finally can put the article's suppliers back as they were.
        Dim proveedoresOriginales As List(Of ArticuloProveedorDTO) = ClienteApi.ObtenerProveedoresDeArticulo(articuloId)
        ' Takes the first three catalog ids; with fewer, this check fails and the indexing below
        ' throws, but the Finally still restores the originals.
        Dim idsProveedores As List(Of Integer) = ClienteApi.ObtenerCatalogoGenerico("cat_proveedores", True).Rows.Cast(Of DataRow)().
            Select(Function(r) Convert.ToInt32(r("id"))).Take(3).ToList()
        verifica(idsProveedores.Count = 3, "hay al menos 3 proveedores para probar")
        Try
            ' Seeds a known set in which the first supplier is principal and carries key A-100,
            ' which the dialog checks below expect.
            ClienteApi.GuardarProveedoresDeArticulo(articuloId,
                New List(Of ArticuloProveedorDTO) From {
                    New ArticuloProveedorDTO With {.ProveedorId = idsProveedores(0), .EsPrincipal = True,
                        .ClaveProveedor = "A-100", .CostoPactado = 116, .Activo = True},
                    New ArticuloProveedorDTO With {.ProveedorId = idsProveedores(1), .ClaveProveedor = "B-7",
                        .Activo = True},
                    New ArticuloProveedorDTO With {.ProveedorId = idsProveedores(2), .Notas = "Solo si falta",
                        .Activo = True}})

            Dim dlg As New ArticuloProveedoresForm(articuloId, "QA", "Articulo de prueba")
            conocidas.Add(dlg)
            dlg.Show()
            Bombear(1200)

            ' The first DataGridView among the dialog's direct children is taken as the supplier
            ' list.
            Dim grid As DataGridView = dlg.Controls.OfType(Of DataGridView)().First()
            ' The placeholder new row is left out so only saved suppliers are counted.
            Dim filas As List(Of DataGridViewRow) = grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).ToList()
            verifica(filas.Count = 3, $"el dialogo muestra los 3 proveedores ({filas.Count})")
            ' Assumes the dialog lists suppliers in the order they were saved, principal first.
            verifica(Convert.ToBoolean(filas(0).Cells("principal").Value) AndAlso
                     Not Convert.ToBoolean(filas(1).Cells("principal").Value), "el primero es el principal")
            verifica(Convert.ToString(filas(0).Cells("clave").Value) = "A-100", "la clave del proveedor viaja al dialogo")
            GuardarPantalla(dlg, "01_proveedores_articulo")

            ' Se cambia el principal marcando otro renglon y se guarda.
            filas(1).Cells("principal").Value = True
            Bombear(300)
            verifica(Not Convert.ToBoolean(filas(0).Cells("principal").Value), "marcar otro principal desmarca al anterior")
            ' First throws if no button with the exact text "Guardar" is found.
            BotonesDentro(dlg).First(Function(b) b.Text = "Guardar").PerformClick()
            Bombear(1500)
            verifica(dlg.IsDisposed OrElse Not dlg.Visible, "Guardar cierra el dialogo (un gesto)")
            Dim recargo As List(Of ArticuloProveedorDTO) = ClienteApi.ObtenerProveedoresDeArticulo(articuloId)
            ' Reloaded from the server, so the check proves the save reached it; First throws if
            ' no supplier is principal.
            verifica(recargo.Count = 3 AndAlso recargo.First(Function(p) p.EsPrincipal).ProveedorId = idsProveedores(1),
                     "el servidor quedo con el principal elegido en el dialogo")
        Finally
            ' Runs even when a check above throws, restoring the saved list.
            ClienteApi.GuardarProveedoresDeArticulo(articuloId, proveedoresOriginales)
        End Try
        ' Only the number of suppliers is compared, not their fields.
        verifica(ClienteApi.ObtenerProveedoresDeArticulo(articuloId).Count = proveedoresOriginales.Count,
                 "el articulo quedo como estaba")

        Return fallas
    End Function

End Module

' Drives the cashier application through scripted screen runs, clicking buttons, reading private
' form state by reflection and writing "ok" or "*** FALLA" lines. ProbarVentaDetalle opens the
' cashier shell and waits for the classic or compact sale form. With the classic form it runs a
' fixed sequence of row-mode cases, then photographs the dialogs both forms share and round-trips
' one client's quick credit. RecorrerBarraDeCaja and RecorrerMosaicosSupervisor click every
' eligible button one at a time, writing the index to a progress file before each click so a later
' run can resume from that position. The step lists erroresDelPaso and eventosDelPaso are cleared
' before a step and printed after it, and totalErrores accumulates across runs.
Imports System.Globalization
Imports System.Reflection

Partial Public Module QaRecorrido

    ''' <summary>
    ''' Created once the sale form is up and ticks every 250 ms into VigilarVentanas. Every return
    ''' path of ProbarVentaDetalle taken after it starts stops it first, so it never keeps firing
    ''' after the test ends.
    ''' </summary>
    Private vigilante As Timer
    ''' <summary>Lo que cada ventana registra mientras se fotografia.</summary>
    Private ReadOnly erroresDelPaso As List(Of String)
    ''' <summary>Lo que el usuario haria en cada paso y el sistema responde.</summary>
    Private ReadOnly eventosDelPaso As List(Of String)
    ''' <summary>
    ''' Set to True at the start of ProbarVentaDetalle and not cleared by any method in this module.
    ''' </summary>
    Private capturarTodo As Boolean
    ''' <summary>
    ''' Counts steps, not messages: a clicked button whose step logged three errors adds one. A
    ''' supervisor desktop showing a sale button adds one more. ProbarVentaDetalle never touches it
    ''' and reports its own count instead.
    ''' </summary>
    Private totalErrores As Integer

    ''' <summary>
    ''' Returns the number of failed checks. It returns 1 if neither sale form opens, and one extra
    ''' failure if no row could be added. The options --articulo, --precio1, --precioescala and
    ''' --botones come through Argumento. Val reads only a leading number with a period as decimal
    ''' separator, so "--precio1 12.5" gives 12.5 and a non-numeric value gives 0.
    ''' </summary>
    Private Function ProbarVentaDetalle(args() As String) As Integer
        Dim falla As Integer = 0
        ' Holds the result of the last BuscarRenglon. While it is False, renglones returns an
        ' empty list and mensaje says the article is missing, so no check reads detalle for an
        ' article the sale never found.
        Dim yaBuscado As Boolean

        TicketPos.SinImprimir = True

        ' The lambda captures falla by reference, so each failed check raises the count that the
        ' function finally returns.
        Dim verificado = Sub(paso As Boolean, nombre As String)
                             If Not paso Then
                                 falla += 1
                                 Escribir("   *** FALLA: " & nombre)
                             Else
                                 Escribir("    ok: " & nombre)
                             End If
                         End Sub

        Dim articulo = CInt(Val(Argumento(args, "--articulo", "0")))
        Dim precio1 = CDec(Val(Argumento(args, "--precio1", "0")))
        Dim precioEscala = CDec(Val(Argumento(args, "--precioescala", "0")))

        capturarTodo = True
        Dim shell = New CajeroShellForm()
        conocidas.Add(shell)
        shell.Show()

        ' La compacta (pantalla de hasta 1400 de ancho) tambien tiene boton de
        ' venta, asi que la misma corrida se prueba en las dos.
        Dim ventaClasica As VentaForm = Nothing
        Dim ventaCompacta As Form = Nothing
        ' Polls for up to 60 rounds of Bombear(250) and stops as soon as either sale form is among
        ' the open forms.
        For Intento As Integer = 1 To 60
            Bombear(250)
            ventaClasica = Application.OpenForms.OfType(Of VentaForm)().FirstOrDefault()
            ventaCompacta = Application.OpenForms.OfType(Of VentaTactilForm)().FirstOrDefault()
            If ventaClasica IsNot Nothing OrElse ventaCompacta IsNot Nothing Then Exit For
        Next
        If ventaClasica Is Nothing AndAlso ventaCompacta Is Nothing Then
            Escribir("   *** La caja no abrio ni la venta clasica ni la compacta (¿hay turno abierto?).")
            Return 1
        End If
        ' The two-argument If returns the first non-Nothing operand. The cast gives both operands
        ' the common type Form.
        conocidas.Add(If(CType(ventaClasica, Form), ventaCompacta))
        Bombear(1500)

        vigilante = New Timer() With {.Interval = 250}
        AddHandler vigilante.Tick, AddressOf VigilarVentanas
        vigilante.Start()

        Dim botones = Argumento(args, "--botones", "")
        Dim modoNoSupongas = Sub() VisitarModoCajeroNoSupongas(shell, Nothing)

        ' In the compact branch the row-mode cases are skipped and only the shared dialogs further
        ' down are tested. With --botones ocultos, the fixed-mode visit runs alone and the
        ' function returns.
        If ventaClasica Is Nothing Then
            Escribir("    la caja abrio la COMPACTA (pantalla de hasta 1400 de ancho): el paso a paso del modo detalle es de la clasica;")
            Escribir("    aqui se prueban los dialogos que comparten las dos cajas (precios, retiro, buscador y credito)")
            GuardarImagen(ventaCompacta, "compacta")

            ' Con --botones ocultos la caja tiene un solo modo de renglon: se
            ' prueba ese modo y no hay nada mas que verificar aqui.
            If botones = "ocultos" Then
                modoNoSupongas.Invoke()
                vigilante.Stop()
                Return falla
            End If
        Else
            ' --- La venta clasica abre en el mismo modo en el que quedo la caja ---
            ' Se lee del formulario mismo.
            Dim tipoVenta = GetType(VentaForm)
            ' These reads depend on the private field names of VentaForm. If a field is renamed,
            ' GetField returns Nothing and the resulting NullReferenceException leaves this
            ' function uncaught.
            Dim detalle = CType(tipoVenta.GetField("detalle", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ventaClasica), DataTable)
            Dim modoDetalle = CBool(tipoVenta.GetField("modoDetalleCaja", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ventaClasica))
            verificado.Invoke(modoDetalle, "la venta clasica leyo el modo detalle de la caja")

            ' An empty --botones skips this check. "visibles" expects both mode buttons shown and
            ' carries on. Any other value expects both hidden, runs the fixed-mode visit and
            ' returns early.
            If botones <> "" Then
                Dim btnModo = CType(tipoVenta.GetField("btnModoCaptura", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ventaClasica), Button)
                Dim btnRen = CType(tipoVenta.GetField("btnModoRenglones", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ventaClasica), Button)
                Dim debenSalir = botones = "visibles"
                verificado.Invoke(btnModo.Visible = debenSalir AndAlso btnRen.Visible = debenSalir,
                    $"botones de modo {If(debenSalir, "visibles (la caja permite los dos)", "ocultos (modo fijo)")}: captura={btnModo.Visible}, renglones={btnRen.Visible} '{btnRen.Text}'")
                GuardarImagen(ventaClasica, "venta-botones-" & botones)
                If Not debenSalir Then
                    modoNoSupongas.Invoke()
                    vigilante.Stop()
                    Return falla
                End If
            End If

            ' --- Casos limite del renglon unico por producto ---
            Dim capturar = Sub()
                               BipDeCodigoDeBarras(shell, Nothing)
                               CajearSi(shell, articulo)
                               Bombear(500)
                               Dim r = ventaClasica.Controls.Find("btnSumar", True)
                               If r.Length > 0 Then CType(r(0), Button).PerformClick()
                               Bombear(1300)
                               yaBuscado = BuscarRenglon(ventaClasica, articulo)
                           End Sub
            Dim renglones = Function() As List(Of DataRow)
                                ' Only rows in the Added state are returned, with no filter and no
                                ' sort. Rows.Clear before each case therefore gives every case an
                                ' empty starting list.
                                If yaBuscado Then Return detalle.Select("", "", DataViewRowState.Added).ToList()
                                Return New List(Of DataRow)()
                            End Function
            Dim mensaje = Function() As String
                              If yaBuscado Then Return String.Format("con {0}: {1}", detalle.Rows.Count, ExplicarAviso(ventaClasica))
                              Return "el articulo no esta en la caja"
                          End Function

            detalle.Rows.Clear()
            capturar()
            GuardarImagen(ventaClasica, "paso1-un-renglon")
            Escribir("    con 1: " & mensaje())
            capturar()
            capturar()
            GuardarImagen(ventaClasica, "paso2-tres-renglones")
            Escribir("    con 3: " & mensaje())
            capturar()
            GuardarImagen(ventaClasica, "paso3-cuatro-renglones-escala")
            Escribir("    renglones: " & renglones().Count & "  precios: " & mensaje())
            ' Hay que comprobar los cuatro: "todos en 1" con un solo renglon tambien
            ' da verdadero y no prueba que los renglones se acumulen, que es el caso.
            verificado.Invoke(renglones().Count = 4 AndAlso renglones().All(Function(r) Convert.ToDecimal(r("cantidad")) = 1D), "cuatro capturas de 1 = cuatro renglones de 1")
            ' Example: with four rows of 1, every row must carry precioEscala, the price for the
            ' combined quantity, not precio1.
            verificado.Invoke(renglones().Count = 4 AndAlso renglones().All(Function(r) EstaAlPrecio(r, precioEscala)), $"los cuatro al precio de la escala de la suma ({precioEscala}), no al de 1 ({precio1})")
            ' Hay que poder cobrar el conjunto, asi que se fotografia el cobro y se
            ' cierra sin cobrar.
            GuardarImagen(ventaClasica, "venta-detalle-4-renglones")
            Escribir("    abriendo el cobro (se fotografia y se cierra sin cobrar)")
            Try
                ' Calls the private Cobrar as if its button were clicked. Reflection wraps any
                ' error in TargetInvocationException, which is summarized and logged, and the run
                ' continues to the remaining checks.
                tipoVenta.GetMethod("Cobrar", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ventaClasica, {Nothing, EventArgs.Empty})
            Catch ex As Exception
                Escribir("    (el cobro dijo: " & Resumir(ex) & ")")
            End Try
            Bombear(1500)
            For Each lo In eventosDelPaso
                Escribir("        " & lo)
            Next
            eventosDelPaso.Clear()
            ' With zero rows the previous checks have already failed. This path closes the shell
            ' and ends the run, adding one more failure for the missing article.
            If renglones().Count = 0 Then
                Escribir("   *** No hay renglones: el articulo no se pudo agregar (¿existencia?).")
                vigilante.Stop()
                Try : shell.Close() : Catch : End Try
                Return falla + 1
            End If
            Dim primero = renglones()(0)
            ' El precio a mano, que gana a la tarifa y a la escala, se prueba con el
            ' primer renglon y lo toman los otros tres.
            primero("precio_unitario") = 1D
            ' Hands over the edited row and the column name, the same pair a grid edit would pass,
            ' so the price propagation runs as it does for a manual change.
            tipoVenta.GetMethod("AplicarCambioCantidadOPrecio", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ventaClasica, {primero, "precio_unitario"})
            Bombear(300)
            Escribir("    tras poner 1 a mano en el primero: " & mensaje())
            GuardarImagen(ventaClasica, "paso4-precio-a-mano")
            verificado.Invoke(renglones().Count = 4 AndAlso renglones().All(Function(r) Convert.ToDecimal(r("precio_unitario")) = 1D), "precio a mano en un renglon: los cuatro quedan en 1")
            capturar()
            Escribir("    tras agregar otro: " & mensaje())
            GuardarImagen(ventaClasica, "paso5-hereda-precio")
            ' Index 4 is the fifth row, the one just captured. It must take the manual price 1 and
            ' not the tariff or the scale.
            verificado.Invoke(renglones().Count = 5 AndAlso Convert.ToDecimal(renglones()(4)("precio_unitario")) = 1D, "el que se agrega despues hereda el precio a mano")
            detalle.Rows.Clear()
            ' Three captures, then the current cell is moved to the first visible cell of row 0,
            ' so QuitarRenglon removes that row. First throws if row 0 has no visible cell.
            For i = 1 To 3 : capturar() : Next
            Dim grid = CType(tipoVenta.GetField("grid", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ventaClasica), DataGridView)
            grid.CurrentCell = grid.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            GuardarImagen(ventaClasica, "paso6-tres-antes-de-quitar")
            tipoVenta.GetMethod("QuitarRenglon", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ventaClasica, {Nothing, EventArgs.Empty})
            Bombear(300)
            GuardarImagen(ventaClasica, "paso7-quitar-uno")
            Escribir("    tras quitar uno de tres: " & mensaje())
            ' With two rows left the scale no longer applies, so both must drop back to precio1.
            verificado.Invoke(renglones().Count = 2 AndAlso renglones().All(Function(r) EstaAlPrecio(r, precio1)), $"al quitar uno (quedan 2) vuelven al precio sin escala ({precio1})")
            detalle.Rows.Clear()
        End If

        ' --- Los dialogos que no se pueden apretar en la lista (precios) ---
        For Each al In New Func(Of Form)() {Function() abrirPrecios("Mas precios", 1),
                                            Function() abrirPrecios("Menos precios", 2)}
            ' Each price window is shown and given 2.5 s to load, then photographed under its type
            ' name, closed and disposed. A failure in one is only logged, so the other is still
            ' attempted.
            Try
                Dim ventana = al()
                conocidas.Add(ventana)
                ventana.Show()
                Bombear(2500)
                GuardarImagen(ventana, "precios-" & ventana.GetType().Name)
                ventana.Close()
                ventana.Dispose()
            Catch ex As Exception
                Escribir("    (no se pudo fotografiar la ventana de precios: " & Resumir(ex) & ")")
            End Try
        Next

        ' --- Depositos y Retiros ---
        Escribir("    abriendo depositos y retiros (se fotografia y se cierra)")
        Try
            ' Opens deposits and withdrawals through the shell's private handler. Whatever the
            ' watcher recorded meanwhile is printed, then the list is cleared so it does not leak
            ' into the client steps.
            GetType(CajeroShellForm).GetMethod("DepositoRetiro", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(shell, {Nothing, EventArgs.Empty})
        Catch ex As Exception
            Escribir("    (el retiro dijo: " & Resumir(ex) & ")")
        End Try
        Bombear(1500)
        For Each lo In eventosDelPaso
            Escribir("        " & lo)
        Next
        eventosDelPaso.Clear()

        ' --- El buscador avanzado: el credito de esa misma ventana ---
        ' Si la caja permite editar credito sale el boton [Credito] y las
        ' columnas de saldo autorizado, dias y bloqueado.
        Escribir("    abriendo el buscador avanzado de clientes")
        Dim dlgClientes As New BusquedaClienteForm(False)
        conocidas.Add(dlgClientes)
        dlgClientes.Show()
        Bombear(3000)
        Dim gridClientes = CType(GetType(BusquedaClienteForm).GetField("grid", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlgClientes), DataGridView)
        ' Both checks only look at column names in the client grid and open nothing.
        verificado.Invoke(gridClientes.Columns.Contains("credito"), "el buscador muestra el boton Credito (la caja concede editar credito)")
        verificado.Invoke({"limite_credito", "dias_credito", "bloqueado"}.All(Function(n) gridClientes.Columns.Contains(n)), "y las columnas de saldo autorizado, dias y bloqueado")
        GuardarImagen(dlgClientes, "buscador-clientes-avanzado")

        ' The credit round-trip needs a client, so it runs only when the search grid has at least
        ' one row, and always uses the first one.
        If gridClientes.Rows.Count > 0 Then
            Escribir("    abriendo el credito rapido del primer cliente (se fotografia y se cierra sin guardar)")
            Try
                GetType(BusquedaClienteForm).GetMethod("EditarCredito", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dlgClientes, {gridClientes.Rows(0)})
            Catch ex As Exception
                Escribir("    (el credito dijo: " & Resumir(ex) & ")")
            End Try
            Bombear(1500)
            For Each lo In eventosDelPaso
                Escribir("        " & lo)
            Next
            eventosDelPaso.Clear()

            Dim fila = gridClientes.Rows(0)
            Dim idCliente = CInt(fila.Cells("id").Value)
            ' The limit is read from ClienteApi, while days, minimum payment and the blocked flag
            ' come from the grid cells. These four values are what the restore at the end has to
            ' match.
            Dim info As ClienteInfoDocumentoDTO = ClienteApi.ObtenerClienteInfoParaDocumento(idCliente, 0)
            Dim limiteAntes = info.LimiteCredito
            Dim diasAntes = CInt(fila.Cells("dias_credito").Value)
            Dim abonoAntes = Convert.ToDecimal(fila.Cells("abono_minimo").Value)
            ' The invariant culture keeps a period as decimal separator when the original values
            ' are typed back, whatever the machine's regional settings.
            Dim inv = CultureInfo.InvariantCulture
            Dim bloqueadoAntes = CBool(fila.Cells("bloqueado").Value)
            Dim teclear = Function(limite As String, dias As String, abono As String, tocarEstado As Boolean, bloqueado As Boolean) As Boolean
                              Return TeclearCreditoRapido(fila, limite, dias, abono, tocarEstado, bloqueado)
                          End Function
            Dim leerCredito = Function() As (Integer, Decimal, Boolean)
                                  Return LeerCreditoRapido(idCliente)
                              End Function

            ' Se deja al cliente suspendido para que el boton de estado lo active.
            ClienteApi.GuardarCreditoRapido(idCliente, New ClientesPos.CreditoRapidoDTO With {.LimiteCredito = limiteAntes, .DiasCredito = diasAntes, .Bloqueado = True, .AbonoMinimo = abonoAntes})
            ' The previous line forces the client to blocked. Typing with tocarEstado True must
            ' then save limit 25000, 15 days and minimum payment 500, and also leave the client
            ' active.
            Dim guardado = teclear("25000", "15", "500", True, False)
            Dim limiteNuevo = ClienteApi.ObtenerClienteInfoParaDocumento(idCliente, 0).LimiteCredito
            Dim despues = leerCredito()
            verificado.Invoke(guardado AndAlso limiteNuevo = 25000D, $"credito rapido tactil: tecleado con su teclado y guardado (limite {FormatoPos.Moneda(limiteAntes)} -> {FormatoPos.Moneda(limiteNuevo)})")
            verificado.Invoke(despues.Item1 = 15 AndAlso despues.Item2 = 500D, $"y tambien los dias de credito ({diasAntes} -> {despues.Item1}) y el abono minimo ({FormatoPos.Moneda(abonoAntes)} -> {FormatoPos.Moneda(despues.Item2)})")
            verificado.Invoke(Not despues.Item3, "y el cliente suspendido quedo ACTIVO al tocar el boton de estado")

            ' Types the saved values back. For example, a limit of 1500.50 becomes "1500.5"
            ' through "0.##". The state button is left alone, and the original blocked flag is
            ' passed so the final check can require all four values as they were.
            Dim regresado = teclear(limiteAntes.ToString("0.##", inv), diasAntes.ToString(inv), abonoAntes.ToString("0.##", inv), False, bloqueadoAntes)
            Dim alFinal = leerCredito()
            verificado.Invoke(regresado AndAlso ClienteApi.ObtenerClienteInfoParaDocumento(idCliente, 0).LimiteCredito = limiteAntes AndAlso alFinal.Item1 = diasAntes AndAlso alFinal.Item2 = abonoAntes AndAlso alFinal.Item3 = bloqueadoAntes, "y regresado a como estaba")
        End If

        ' Each close is wrapped so an error in one does not stop the rest of the cleanup. The
        ' timer stops before the shell closes.
        Try : dlgClientes.Close() : Catch : End Try
        vigilante.Stop()
        Try : shell.Close() : Catch : End Try

        Return falla
    End Function


    ''' <summary>
    ''' Va apretando cada boton de la barra de la caja, uno por uno. Lo que cada
    ''' boton deja registrado se escribe en ese mismo paso, para que se sepa cual
    ''' boton fallo.
    ''' </summary>
    Private Sub RecorrerBarraDeCaja(shell As Form, inicio As Integer, progreso As String)
        ' Only ToolStrips directly on the shell are searched, excluding StatusStrip, which derives
        ' from ToolStrip. Hidden buttons and "Salir" and "Actualizar sistema" are never clicked.
        Dim barra = shell.Controls.OfType(Of ToolStrip)().Where(Function(t) TypeOf t IsNot StatusStrip) _
                                                         .SelectMany(Function(t) t.Items.OfType(Of ToolStripButton)()) _
                                                         .Where(Function(b) b.Visible AndAlso
                                                                            b.Text <> "Salir" AndAlso
                                                                            b.Text <> "Actualizar sistema").ToList()
        Escribir(String.Format("La barra de la caja tiene {0} botones que se aprietan.", barra.Count))
        ' Starting at inicio lets a run resume. The index is written to the progress file before
        ' each click, so after a crash it names the button that was being opened, and writing the
        ' count at the end marks the bar as finished. If inicio is at or past the count, nothing
        ' is clicked.
        For i = inicio To barra.Count - 1
            If progreso <> "" Then IO.File.WriteAllText(progreso, i.ToString())
            Escribir(String.Format("#{0:000} ABRIENDO  Caja > {1}", i, barra(i).Text))
            erroresDelPaso.Clear()
            eventosDelPaso.Clear()
            ' Un boton que tira una excepcion no debe partir la corrida por la
            ' mitad.
            Try : barra(i).PerformClick() : Catch ex As Exception : erroresDelPaso.Add("EXCEPCION AL ABRIR: " & Resumir(ex)) : End Try
            ' Each button gets 3 s for its window to open and for the watcher to record what
            ' happened before the step's lists are printed.
            Bombear(3000)
            For Each lo In eventosDelPaso
                Escribir("        " & lo)
            Next
            ' A step counts once, however many messages it left in erroresDelPaso.
            If erroresDelPaso.Count > 0 Then
                totalErrores += 1
                For Each e In erroresDelPaso
                    Escribir("   *** " & e)
                Next
            End If
        Next
        If progreso <> "" Then IO.File.WriteAllText(progreso, barra.Count.ToString())
    End Sub

    ''' <summary>
    ''' Va apretando cada boton del escritorio del supervisor, como la barra de
    ''' la caja. Ademas se vigila que el supervisor, que no es vendedor, no
    ''' tenga boton de venta.
    ''' </summary>
    Private Sub RecorrerMosaicosSupervisor(shell As Form, inicio As Integer, progreso As String)
        GuardarImagen(shell, "supervisor_00_shell")

        Dim botones = TodosLosControles(shell).OfType(Of Button)() _
            .Where(Function(b) b.Visible AndAlso b.Text <> "Salir" AndAlso b.Text <> "Actualizar sistema").ToList()
        Escribir(String.Format("El escritorio del supervisor tiene {0} botones que se aprietan: {1}", botones.Count, String.Join(", ", botones.Select(Function(b) b.Text))))

        ' El supervisor jamas vende: en su escritorio no debe haber boton de
        ' venta de ningun tipo.
        If TodosLosControles(shell).OfType(Of Button)().Any(Function(b) b.Text.StartsWith("Venta", StringComparison.OrdinalIgnoreCase) OrElse b.Text.IndexOf("Punto de venta", StringComparison.OrdinalIgnoreCase) >= 0) Then
            totalErrores += 1 : Escribir("   *** El supervisor NO vende y su escritorio trae un boton de venta")
        End If

        ' Same resume, progress-file and per-step error handling as the cashier bar, so the two
        ' runs can be compared step by step.
        For i = inicio To botones.Count - 1
            If progreso <> "" Then IO.File.WriteAllText(progreso, i.ToString())
            Escribir(String.Format("#{0:000} ABRIENDO  Supervisor > {1}", i, botones(i).Text))
            erroresDelPaso.Clear()
            eventosDelPaso.Clear()
            Try : botones(i).PerformClick() : Catch ex As Exception : erroresDelPaso.Add("EXCEPCION AL ABRIR: " & Resumir(ex)) : End Try
            Bombear(3000)
            For Each lo In eventosDelPaso
                Escribir("        " & lo)
            Next
            If erroresDelPaso.Count > 0 Then
                totalErrores += 1
                For Each e In erroresDelPaso
                    Escribir("   *** " & e)
                Next
            End If
        Next
        If progreso <> "" Then IO.File.WriteAllText(progreso, botones.Count.ToString())
    End Sub
End Module

Partial Public Module QaRecorrido

    ' ¿Qué formas ya conozco?


    ' Llega a la caja de venta por su propia puerta (abrir turno si hace
    ' falta) y prueba lo del botón Detalle que va antes del cobro. --detalle.
    Private Function ProbarVentaDetalle(args As String()) As Integer
        Dim fallos As Integer = 0
        ' Set before the register opens and never restored here, so it stays in force for the rest
        ' of the process.
        TicketPos.SinImprimir = True
        ' The lambda updates the captured fallos, which is the function's return value. Failures
        ' are counted, never thrown, so every later check still runs.
        Dim check As Action(Of Boolean, String) =
            Sub(estaBien, texto)
                Escribir((If(estaBien, "OK        ", "*** FALLA   ")) & texto)
                If Not estaBien Then fallos += 1
            End Sub
        ' Val yields 0 for a missing or unparseable argument. Without --precio1 or --precioescala,
        ' the price checks compare against 0.
        Dim idArticulo = CInt(Val(Argumento(args, "--articulo", "0")))
        Dim precio1 = CDec(Val(Argumento(args, "--precio1", "0")))
        Dim precioEscala = CDec(Val(Argumento(args, "--precioescala", "0")))

        capturarTodo = True

        Dim shell As CajeroShellForm = New CajeroShellForm
        conocidas.Add(shell)

        shell.Show()

        ' Se espera a que la caja abra la venta clásica o la compacta.
        Dim ventaClasica As VentaForm = Nothing
        Dim ventaCompacta As Form = Nothing
        Dim intento As Integer = 1
        ' Up to 60 tries of 250 ms, about 15 s, for the register to open either sale form.
        Do While intento <= 60
            Bombear(250)
            ventaClasica = System.Windows.Forms.Application.OpenForms.OfType(Of VentaForm)().FirstOrDefault
            ventaCompacta = System.Windows.Forms.Application.OpenForms.OfType(Of VentaTactilForm)().FirstOrDefault
            If ventaClasica IsNot Nothing OrElse ventaCompacta IsNot Nothing Then Exit Do
            intento += 1
        Loop

        ' Fails before any check has run, so 1 is the only failure reported.
        If ventaClasica Is Nothing AndAlso ventaCompacta Is Nothing Then
            Escribir("   *** La caja no abrio ni la venta clasica ni la compacta (¿hay turno abierto?).")
            Return 1
        End If

        ' If both forms are open, the classic one is the one registered.
        conocidas.Add(If(ventaClasica, ventaCompacta))
        Bombear(1500)

        ' A Windows Forms timer ticks on the UI thread, so VigilarVentanas only runs while Bombear
        ' pumps messages.
        vigilante = New Timer With {.Interval = 250}
        AddHandler vigilante.Tick, AddressOf VigilarVentanas
        vigilante.Start()

        ' Para la prueba del botón de modo:
        '   (sin --botones) sólo el del detalle: el paso a paso de renglones.
        '   --botones ocultos : cada modo permanente esconde su botón.
        '   --botones visibles: la caja permite los dos y se ven los dos botones.
        Dim modoBotones As String = Argumento(args, "--botones", "")
        ' Called before each early return, so no dialog is left open when the function exits.
        Dim sinDialogos As New Action(AddressOf FotografiarOCerrarDialogos)

        If ventaClasica Is Nothing Then
            Escribir("    la caja abrio la COMPACTA (pantalla de hasta 1400 de ancho): el paso a paso del modo detalle es de la clasica;")
            Escribir("    aqui se prueban los dialogos que comparten las dos cajas (precios, retiro, buscador y credito)")
            GuardarImagen(ventaCompacta, "compacta")
            If modoBotones = "ocultos" Then
                sinDialogos.Invoke()
                vigilante.Stop()
                Return fallos
            End If
        End If

        ' Le pido al forms los rincones que no son públicos: por la puerta de
        ' atrás, que para eso está el reflection. (Sólo si la caja es clásica.)
        If ventaClasica IsNot Nothing Then
        Dim tipoVc = GetType(VentaForm)
        ' Private members are found by name. If a field is renamed, GetField returns Nothing and
        ' the next GetValue throws.
        Dim pDetalle = CType(tipoVc.GetField("detalle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(ventaClasica), DataTable)
        Dim clasicaEstaEnDetalle As Boolean =
            CBool(tipoVc.GetField("modoDetalleCaja", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(ventaClasica))
        check.Invoke(clasicaEstaEnDetalle, "la venta clasica leyo el modo detalle de la caja")

        If modoBotones <> "" Then
            Dim btnCap = CType(tipoVc.GetField("btnModoCaptura", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(ventaClasica), Button)
            Dim btnRen = CType(tipoVc.GetField("btnModoRenglones", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(ventaClasica), Button)
            ' Any value other than "visibles", including a mistyped one, means both buttons are
            ' expected hidden.
            Dim deberianEstarVisibles As Boolean = (modoBotones = "visibles")
            check.Invoke((btnCap.Visible = deberianEstarVisibles) AndAlso (btnRen.Visible = deberianEstarVisibles),
                $"botones de modo {(If(deberianEstarVisibles, "visibles (la caja permite los dos)", "ocultos (modo fijo)"))}: captura={btnCap.Visible}, renglones={btnRen.Visible} '{btnRen.Text}'")
            GuardarImagen(ventaClasica, "venta-botones-" & modoBotones)
            If Not deberianEstarVisibles Then
                sinDialogos.Invoke()
                vigilante.Stop()
                Return fallos
            End If
        End If

        Dim hacerClick = New Action(AddressOf Clic)
        Dim leerRenglones = New Func(Of List(Of DataRow))(AddressOf Renglones)
        Dim leerTotales = New Func(Of String)(AddressOf TotalesTexto)
        ' Emptied so the row counts below start at zero.
        pDetalle.Rows.Clear()
        hacerClick.Invoke()                                  ' paso 1: 1 en el primer renglón
        GuardarImagen(ventaClasica, "paso1-un-renglon")
        Escribir("    con 1: " & leerTotales.Invoke())
        hacerClick.Invoke()                                  ' paso 2: dos más
        hacerClick.Invoke()
        GuardarImagen(ventaClasica, "paso2-tres-renglones")
        Escribir("    con 3: " & leerTotales.Invoke())
        ' Each click adds its own row of quantity 1. The fourth brings the sum to 4, and the tier
        ' price is expected on all four rows, not only the newest.
        hacerClick.Invoke()                                  ' paso 3: el cuarto entra a la escala
        GuardarImagen(ventaClasica, "paso3-cuatro-renglones-escala")
        Escribir("    renglones: " & leerRenglones.Invoke().Count & "  precios: " & leerTotales.Invoke())
        check.Invoke(leerRenglones.Invoke().Count = 4 AndAlso leerRenglones.Invoke().All(Function(r) CDec(r("cantidad")) = 1),
                     "cuatro capturas de 1 = cuatro renglones de 1")
        check.Invoke(leerRenglones.Invoke().Count = 4 AndAlso leerRenglones.Invoke().All(Function(r) CDec(r("precio_unitario")) = precioEscala),
                     $"los cuatro al precio de la escala de la suma ({precioEscala}), no al de 1 ({precio1})")

        GuardarImagen(ventaClasica, "venta-detalle-4-renglones")

        ' Y el cobro: se abre y se fotografía con los renglones reales antes de
        ' cambiarlos al precio a mano; se cierra sin cobrar.
        Escribir("    abriendo el cobro (se fotografia y se cierra sin cobrar)")
        Try
            ' Invoked with a null sender, as a click handler would be. Exceptions arrive wrapped
            ' by reflection and are only logged, not counted.
            tipoVc.GetMethod("Cobrar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ventaClasica, {Nothing, EventArgs.Empty})
        Catch ex As Exception
            Escribir("    (el cobro dijo: " & Resumir(ex) & ")")
        End Try
        Bombear(1500)
        ' Events raised while the payment window was up are echoed and then cleared, so they are
        ' not charged to the next step.
        For Each evento In eventosDelPaso
            Escribir("        " + evento)
        Next
        eventosDelPaso.Clear()

        ' Ahora pido un precio a mano en el primer renglón: todos se van a ese
        ' precio y el que se agrega después lo hereda.
        If leerRenglones.Invoke().Count = 0 Then
            Escribir("   *** No hay renglones: el articulo no se pudo agregar (¿existencia?).")
            sinDialogos.Invoke()
            vigilante.Stop()
            Return fallos + 1
        End If
        Dim primerRenglon = leerRenglones.Invoke()(0)
        ' The cell is written first, then the same handler a grid edit calls is run for the
        ' "precio_unitario" column.
        primerRenglon("precio_unitario") = 1D
        tipoVc.GetMethod("AplicarCambioCantidadOPrecio", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ventaClasica, {primerRenglon, "precio_unitario"})
        Bombear(300)
        Escribir("    tras poner 1 a mano en el primero: " & leerTotales.Invoke())
        GuardarImagen(ventaClasica, "paso4-precio-a-mano")
        check.Invoke(leerRenglones.Invoke().Count = 4 AndAlso leerRenglones.Invoke().All(Function(r) CDec(r("precio_unitario")) = 1D),
                     "precio a mano en un renglon: los cuatro quedan en 1")
        hacerClick.Invoke()                                  ' paso 4: agrega otro renglón
        Escribir("    tras agregar otro: " & leerTotales.Invoke())
        GuardarImagen(ventaClasica, "paso5-hereda-precio")
        ' Index 4 is the fifth row, the one added after the manual price.
        check.Invoke(leerRenglones.Invoke().Count = 5 AndAlso CDec(leerRenglones.Invoke()(4)("precio_unitario")) = 1D,
                     "el que se agrega despues hereda el precio a mano")

        pDetalle.Rows.Clear()
        For paso = 1 To 3                                   ' tres renglones de 1
            hacerClick.Invoke()
        Next
        Dim gridVenta = CType(tipoVc.GetField("grid", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(ventaClasica), DataGridView)
        ' QuitarRenglon is invoked after the current cell is moved to row 0. The first visible
        ' cell is used because a DataGridView refuses an invisible cell as CurrentCell.
        gridVenta.CurrentCell = gridVenta.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
        GuardarImagen(ventaClasica, "paso6-tres-antes-de-quitar")
        tipoVc.GetMethod("QuitarRenglon", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ventaClasica, {Nothing, EventArgs.Empty})
        Bombear(300)
        GuardarImagen(ventaClasica, "paso7-quitar-uno")
        Escribir("    tras quitar uno de tres: " & leerTotales.Invoke())
        ' Three rows minus one leaves two, below the tier, so both should fall back to precio1.
        check.Invoke(leerRenglones.Invoke().Count = 2 AndAlso leerRenglones.Invoke().All(
                         Function(r) CDec(r("precio_unitario")) = precio1),
                     $"al quitar uno (quedan 2) vuelven al precio sin escala ({precio1})")

        pDetalle.Rows.Clear()
        End If      ' fin del bloque: sólo se armó el detalle si la caja clásica abrió

        ' A failure in one dialog is logged, not counted, and the loop moves on to the next. Each
        ' dialog is disposed after its screenshot.
        For Each fabricar As Func(Of Form) In New Func(Of Form)() {Function() New PreciosProductoForm(), Function() New DepositoRetiroForm()}
            Try
                Dim dialogo = fabricar.Invoke()
                conocidas.Add(dialogo)
                dialogo.Show()
                Bombear(2500)
                GuardarImagen(dialogo, "precios-" & dialogo.GetType().Name)
                dialogo.Close()
                dialogo.Dispose()
            Catch ex As Exception
                Escribir("    (no se pudo fotografiar la ventana de precios: " & Resumir(ex) & ")")
            End Try
        Next

        Escribir("    abriendo depositos y retiros (se fotografia y se cierra)")
        Try
            GetType(CajeroShellForm).GetMethod("DepositoRetiro", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(shell, {Nothing, EventArgs.Empty})
        Catch ex As Exception
            Escribir("    (el retiro dijo: " & Resumir(ex) & ")")
        End Try
        Bombear(1500)
        For Each evento In eventosDelPaso
            Escribir("        " + evento)
        Next
        eventosDelPaso.Clear()

        ' El buscador avanzado de clientes. Se prueba igual que los de arriba:
        ' los rincones privados se sacan por reflection.
        Escribir("    abriendo el buscador avanzado de clientes")
        Dim buscador = New BusquedaClienteForm(False)
        conocidas.Add(buscador)
        buscador.Show()
        Bombear(3000)
        Dim gridBuscador = CType(GetType(BusquedaClienteForm).GetField("grid",
            Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(buscador), DataGridView)
        ' Crédito rápido desde el buscador.
        check.Invoke(gridBuscador.Columns.Contains("credito"), "el buscador muestra el boton Credito (la caja concede editar credito)")
        check.Invoke({"limite_credito", "dias_credito", "bloqueado"}.All(Function(nombre) (gridBuscador.Columns.Contains(nombre))), "y las columnas de saldo autorizado, dias y bloqueado")
        GuardarImagen(buscador, "buscador-clientes-avanzado")

        ' Y el credito rapido del primer cliente: se edita, se lee lo guardado
        ' y se regresa a como estaba.
        If gridBuscador.Rows.Count > 0 Then
            Escribir("    abriendo el credito rapido del primer cliente (se fotografia y se cierra sin guardar)")
            Try
                GetType(BusquedaClienteForm).GetMethod("EditarCredito",
                    Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(buscador, {gridBuscador.Rows(0)})
            Catch ex As Exception
                Escribir("    (el credito dijo: " & Resumir(ex) & ")")
            End Try
            Bombear(1500)
            For Each evento In eventosDelPaso
                Escribir("        " + evento)
            Next
            eventosDelPaso.Clear()
            Dim filaCliente = gridBuscador.Rows(0)
            Dim idCliente = CInt(filaCliente.Cells("id").Value)
            ' The starting limit is read through ClienteApi; days, minimum payment and blocked
            ' come from the grid row.
            Dim credito0 = ClienteApi.ObtenerClienteInfoParaDocumento(idCliente, 0).LimiteCredito
            Dim dias0 = CInt(filaCliente.Cells("dias_credito").Value)
            Dim abono0 = CDec(filaCliente.Cells("abono_minimo").Value)
            ' Invariant culture keeps "." as the decimal separator in the restore strings, e.g.
            ' 1500.5 becomes "1500.5" in any locale. "0.##" keeps at most two decimals, so the
            ' restore matches exactly only for values stored with two decimals or fewer.
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim bloq0 = CBool(filaCliente.Cells("bloqueado").Value)
            Dim guardarCredito As Func(Of String, String, String, Boolean, Boolean, Boolean) = AddressOf EditorCredito.GuardarSimulado
            Dim leerCredito As Func(Of (dias As Integer, abono As Decimal, bloqueado As Boolean)) = AddressOf CamposDelCredito
            ' Se deja suspendido para ver que el boton de estado lo activa.
            ClienteApi.GuardarCreditoRapido(idCliente, New ClientesPos.CreditoRapidoDTO With {.LimiteCredito = credito0, .DiasCredito = dias0, .Bloqueado = True, .AbonoMinimo = abono0})
            ' The checks below expect these strings back as limit 25000, 15 days and minimum
            ' payment 500.
            Dim guardado = guardarCredito.Invoke("25000", "15", "500", True, False)
            Dim credito1 = ClienteApi.ObtenerClienteInfoParaDocumento(idCliente, 0).LimiteCredito
            Dim creditoLeido = leerCredito.Invoke()
            check.Invoke(guardado AndAlso credito1 = 25000D, $"credito rapido tactil: tecleado con su teclado y guardado (limite {FormatoPos.Moneda(credito0)} -> {FormatoPos.Moneda(credito1)})")
            check.Invoke(creditoLeido.dias = 15 AndAlso creditoLeido.abono = 500D, $"y tambien los dias de credito ({dias0} -> {creditoLeido.dias}) y el abono minimo ({FormatoPos.Moneda(abono0)} -> {FormatoPos.Moneda(creditoLeido.abono)})")
            check.Invoke(Not creditoLeido.bloqueado, "y el cliente suspendido quedo ACTIVO al tocar el boton de estado")
            ' regresarlo a como estaba
            Dim regreso = guardarCredito.Invoke(
                credito0.ToString("0.##", inv),
                dias0.ToString(inv),
                abono0.ToString("0.##", inv),
                False, bloq0)
            Dim regresadoLeido = leerCredito.Invoke()
            ' The restore passes only if all four original values read back unchanged.
            check.Invoke(regreso AndAlso ClienteApi.ObtenerClienteInfoParaDocumento(idCliente, 0).LimiteCredito = credito0 AndAlso
                             regresadoLeido.dias = dias0 AndAlso regresadoLeido.abono = abono0 AndAlso regresadoLeido.bloqueado = bloq0,
                             "y regresado a como estaba")
        End If
        ' A failing close must not stop the timer or the shell from being shut.
        Try
            buscador.Close()
        Catch
        End Try

        ' Stopped before the shell closes.
        vigilante.Stop()

        Try
            shell.Close()
        Catch
        End Try

        Return fallos

    End Function


    Private Sub RecorrerBarraDeCaja(shell As Form, inicio As Integer, progreso As String)
        ' Para cualquier forma de caja: se recorren las barras.

        Dim botones = (From t As ToolStrip In shell.Controls.OfType(Of ToolStrip)()
                        Where TypeOf t IsNot StatusStrip
                      From b As ToolStripButton In t.Items.OfType(Of ToolStripButton)()
                      Where b.Visible AndAlso b.Text <> "Salir" AndAlso b.Text <> "Actualizar sistema"
                      Select b).ToList()

        Escribir($"La barra de la caja tiene {botones.Count} botones que se aprietan.")

        ' An inicio at or past the end clicks nothing, but the progress file is still set to the
        ' count.
        For i = inicio To botones.Count - 1
            ' Written before the click, so after a crash the file names the button that was in
            ' progress.
            If progreso <> "" Then System.IO.File.WriteAllText(progreso, i.ToString())
            Escribir($"#{i:000} ABRIENDO  Caja > {botones(i).Text}")
            erroresDelPaso.Clear()
            eventosDelPaso.Clear()
            Try
                botones(i).PerformClick()
            Catch ex As Exception
                erroresDelPaso.Add("EXCEPCION AL ABRIR: " + Resumir(ex))
            End Try
            Bombear(3000)
            For Each evento In eventosDelPaso
                Escribir("        " + evento)
            Next
            ' totalErrores grows by one per button with errors, not per error.
            If erroresDelPaso.Count > 0 Then
                totalErrores += 1
                For Each err In erroresDelPaso
                    Escribir("   *** " + err)
                Next
            End If
        Next

        ' Writing the count marks the walk as finished for a resumed run.
        If progreso <> "" Then System.IO.File.WriteAllText(progreso, botones.Count.ToString())

    End Sub

    Private Sub RecorrerMosaicosSupervisor(shell As Form, inicio As Integer, progreso As String)
        ' Antes de apretar nada, una foto del escritorio recién llegado: si el
        ' monitor pequeño le recorta un mosaico al escritorio, aquí se ve.
        GuardarImagen(shell, "supervisor_00_shell")
        ' The indices in the progress file only mean the same buttons if this list comes out in
        ' the same order on the next run.
        Dim botones = (From b As Button In TodosLosControles(shell).OfType(Of Button)()
                        Where b.Visible AndAlso b.Text <> "Salir" AndAlso b.Text <> "Actualizar sistema").ToList()

        Escribir($"El escritorio del supervisor tiene {botones.Count} botones que se aprietan: {String.Join(", ", botones.Select(Function(b) b.Text))}")

        ' Invariante estructural (no depende del textito del botón ni del orden
        ' del escritorio): ningún botón del escritorio del supervisor lleva a
        ' vender.
        If TodosLosControles(shell).OfType(Of Button)().Any(Function(b) b.Text.StartsWith("Venta", StringComparison.OrdinalIgnoreCase) OrElse b.Text.IndexOf("Punto de venta", StringComparison.OrdinalIgnoreCase) >= 0) Then
            totalErrores += 1
            Escribir("   *** El supervisor NO vende y su escritorio trae un boton de venta")
        End If

        For i = inicio To botones.Count - 1
            ' lleva el turno por donde va para reabrir sin volver a empezar
            If progreso <> "" Then System.IO.File.WriteAllText(progreso, i.ToString())
            Escribir($"#{i:000} ABRIENDO  Supervisor > {botones(i).Text}")
            ' Se le quita lo que hubiera pasado antes.
            erroresDelPaso.Clear()
            eventosDelPaso.Clear()
            Try
                botones(i).PerformClick()
            Catch ex As Exception
                erroresDelPaso.Add("EXCEPCION AL ABRIR: " + Resumir(ex))
            End Try
            ' La mayoría de los mosaicos abre una ventana que tarda en presentarse.
            Bombear(3000)
            For Each evento In eventosDelPaso
                Escribir("        " + evento)
            Next
            If erroresDelPaso.Count > 0 Then
                totalErrores += 1
                For Each err In erroresDelPaso
                    Escribir("   *** " + err)
                Next
            End If
        Next

        ' recorrimos todos los botones hasta el final
        If progreso <> "" Then System.IO.File.WriteAllText(progreso, botones.Count.ToString())

    End Sub


End Module

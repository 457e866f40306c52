' Runs the automated quality tour of the point-of-sale client and writes its findings to a text
' log. The log opens with a header, then the run logs in through the API, retrying a few times,
' and stores the session where every form reads it. After that, either one dedicated test runs or
' a full tour of the screens does. Each dedicated test opens the real forms, pauses so they can
' load, checks values or windows, takes photos with GuardarPantalla, and returns an exit code: 0
' means no failure, 1 means some check failed and 2 means login failed. Module-level state such as
' escritor, conocidas, erroresDelPaso and the mode flags is set here first, and the tour helpers
' read it later.
Imports System.Drawing
Imports System.Windows.Forms
Imports TELTAREL.Core

Partial Public Module QaRecorrido

    ''' <summary>
    ''' Hace el recorrido como un usuario nuevo y analiza cada pantalla: entra con
    ''' una sesion real, abre cada matriz y cada formulario del programa (capturas
    ''' o consultas) mediante el mismo camino de permisos de la aplicacion, le
    ''' detecta desbordes, regenera la pantalla, vuelve a detectar desbordes y
    ''' fotografia el &quot;antes&quot; y el &quot;despues&quot;. Al final entrega un reporte con los
    ''' errores y las sugerencias, y un archivo con el texto de cada pantalla para
    ''' comparar.
    ''' </summary>
    Public Function Ejecutar(args As String()) As Integer
        ' The saved-connections check runs before anything else, so it needs no login and no log
        ' writer. It gets --salida as typed, with an empty default, and not the temp-folder
        ' default used below.
        If args.Any(Function(a) a.Equals("--qa-conexiones", StringComparison.OrdinalIgnoreCase)) Then
            Return QaConexionesGuardadas.Ejecutar(Argumento(args, "--salida", ""))
        End If
        Dim usuario = Argumento(args, "--usuario", "admin")
        Dim clave = Argumento(args, "--clave", "admin")
        Dim salida = Argumento(args, "--salida", IO.Path.Combine(IO.Path.GetTempPath(), "qa-recorrido.log"))
        Dim servidorForzado = Argumento(args, "--servidor", "")
        ' The forced server is applied before the locality test. A --servidor that points off this
        ' machine is therefore redirected too, unless --permitir-remoto is given.
        If servidorForzado <> "" Then ClienteApi.AplicarUrlServidor(servidorForzado)
        'Un recorrido nunca corre contra un servidor real: prueba a escala, modifica
        'datos y deja avisos en la bandeja del dueno (un aviso leido ya no se vuelve
        'a mandar). Si cliente.json apunta a un servidor que no es el de esta misma
        'maquina, se avisa y se cambia el destino a localhost antes de entrar. El
        'unico que permite lo contrario es --permitir-remoto, con la frontera activada
        'a proposito.
        Dim urlActual = ClienteApi.UrlBase
        Dim esLocal = urlActual.IndexOf("://127.0.0.1", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            urlActual.IndexOf("://localhost", StringComparison.OrdinalIgnoreCase) >= 0
        ' This stays empty unless a redirect happened, and the header line uses it to decide
        ' whether to add the note about the original target.
        Dim servidorAntes = ""
        If Not esLocal AndAlso Not args.Any(Function(a) a.Equals("--permitir-remoto", StringComparison.OrdinalIgnoreCase)) Then
            servidorAntes = urlActual
            ClienteApi.AplicarUrlServidor("http://127.0.0.1:5080")
        End If
        Dim progreso = Argumento(args, "--progreso", "")
        ' Val gives 0 for text that is not numeric, so a bad --desde behaves like starting from
        ' the first item and overwrites the log instead of appending to it.
        Dim desdeItem = CInt(Val(Argumento(args, "--desde", "0")))
        Dim qaForms = args.Any(Function(a) a.Equals("--qa-forms", StringComparison.OrdinalIgnoreCase))
        Dim qaBuscador = args.Any(Function(a) a.Equals("--qa-buscador", StringComparison.OrdinalIgnoreCase))
        Dim qaCaja = args.Any(Function(a) a.Equals("--qa-caja", StringComparison.OrdinalIgnoreCase))
        Dim qaAlmacen = args.Any(Function(a) a.Equals("--qa-almacen", StringComparison.OrdinalIgnoreCase))
        Dim qaSupervisor = args.Any(Function(a) a.Equals("--qa-supervisor", StringComparison.OrdinalIgnoreCase))
        Dim qaChecador = args.Any(Function(a) a.Equals("--qa-checador", StringComparison.OrdinalIgnoreCase))
        ' Module-level flag read by the tour helpers. It is only set here, before any screen is
        ' opened.
        aceptarApertura = args.Any(Function(a) a.Equals("--aceptar-apertura", StringComparison.OrdinalIgnoreCase))
        ' --tactil prende el palpador del recorrido (medirTactil); en la caja y en el
        ' supervisor va siempre prendido.
        If Not qaSupervisor AndAlso Not qaCaja Then
            medirTactil = args.Any(Function(a) a.Equals("--tactil", StringComparison.OrdinalIgnoreCase))
        Else
            medirTactil = True
        End If
        ' Modo tactil: tambien se fuerza desde el recorrido con --tactil.
        TemaVisual.ForzarTactil = args.Any(Function(a) a.Equals("--tactil", StringComparison.OrdinalIgnoreCase))
        ' --imagenes carpeta: manda capturar cada pantalla abierta como imagen .png
        carpetaImagenes = Argumento(args, "--imagenes", "")
        ' --capturar-todo: ademas de visual y tactil, manda imagen hasta de las
        ' pantallas del SISTEMA.
        capturarTodo = args.Any(Function(a) a.Equals("--capturar-todo", StringComparison.OrdinalIgnoreCase))
        ' --solo ruta: analiza una ventana ya abierta (p. ej. VentaForm) sin tocar el
        ' menu, para un diagnostico enfocado.
        soloRuta = Argumento(args, "--solo", "")
        ' Al reanudar desde un item se abre en anexar: el archivo queda acumulativo.
        escritor = New System.IO.StreamWriter(salida, desdeItem > 0, New System.Text.UTF8Encoding(True))
        Escribir("")
        Escribir("============================================================")
        ' The label is chosen in this order: cash register, then employee search, then forms by
        ' reflection. The warehouse, supervisor and time-clock modes all fall through to the menu
        ' wording.
        Escribir($" RECORRIDO DE CALIDAD  ({If(qaCaja, "la caja dedicada, boton por boton", If(qaBuscador, "el buscador sigue al empleado", If(qaForms, "reflexion sobre Forms", "menu por menu")))})")
        Escribir($" {DateTime.Now.ToString(FormatoPos.FormatoFechaHoraSegundos)}   desde el item #{desdeItem}")
        Escribir("============================================================")
        ' Written after any redirect, so the logged URL is the one the run actually uses.
        Escribir("Servidor del recorrido: " & ClienteApi.UrlBase &
                 If(servidorAntes <> "", "  (cliente.json apuntaba a " & servidorAntes & "; un recorrido nunca corre contra un servidor remoto sin --permitir-remoto)", ""))
        ' Una excepcion no atrapada en el hilo de la interfaz no deberia tumbar todo
        ' el recorrido: se convierte en una pantalla con error y la corrida sigue.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException,
            Sub(remitente, e)
                erroresDelPaso.Add("EXCEPCION NO ATRAPADA: " & Resumir(e.Exception))
            End Sub
        Dim ctx As ContextoSesion = Nothing
        ' A login that returns Nothing is retried up to 8 times with a 12-second pause after each
        ' attempt, which adds up to 96 s of waiting in the worst case. A login that throws ends
        ' the run at once, because that means the server could not be reached rather than that a
        ' throttle refused it.
        For intento = 1 To 8
            Try
                ctx = ClienteApi.Login(usuario, clave, Argumento(args, "--empresa", ""))
            Catch ex As Exception
                Escribir("NO SE PUDO ENTRAR AL SERVIDOR: " & Resumir(ex))
                escritor.Dispose()
                Return 2
            End Try
            If ctx IsNot Nothing Then Exit For
            Escribir($"El login no paso (intento {intento}/8); se espera 12 s por si es el freno anti-fuerza-bruta.")
            Threading.Thread.Sleep(12000)
        Next
        ' Exit code 2 is kept for "could not get in", so callers can tell it apart from 1, which
        ' means checks failed.
        If ctx Is Nothing Then
            Escribir("NO SE PUDO ENTRAR: usuario o contrasena incorrectos.")
            escritor.Dispose()
            Return 2
        End If
        ' The session has to be installed before any form is created, because the permission path
        ' and the forms read the active company, branch and user from it.
        Sesion.Actual = ctx
        Escribir($"Sesion iniciada como '{usuario}' (empresa {Sesion.EmpresaActivaId}, sucursal {Sesion.SucursalPrincipalID}).")
        ' Every dedicated mode below uses the same frame: count failures, count an exception as
        ' one more, write the FIN line, close the log and return 1 or 0. The flags are tested in
        ' order and the first match wins, so when several are given only the earliest one runs.
        If args.Any(Function(a) a.Equals("--qa-venta-detalle", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallasDetalle = 0
            Try
                fallasDetalle = ProbarVentaDetalle(args)
            Catch exDetalle As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(exDetalle))
                fallasDetalle += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallasDetalle}")
            escritor.Dispose()
            Return If(fallasDetalle > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-reporte", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallasReporte = 0
            Try
                Dim codigoReporte = Argumento(args, "--codigo", "")
                ' The report is chosen by an exact match on its code. If --codigo is missing, the
                ' lookup uses an empty code and normally finds nothing, which counts as one
                ' failure.
                Dim reporte = ClienteApi.ObtenerReportesDisponibles().FirstOrDefault(Function(r) r.Codigo = codigoReporte)
                If reporte Is Nothing Then
                    Escribir("  FALLA el reporte " & codigoReporte & " no esta disponible")
                    fallasReporte += 1
                Else
                    Dim visor As New VisorReporteForm(reporte)
                    ' Forms added to conocidas are the ones the run opened itself; the dialog
                    ' watchers further down skip them.
                    conocidas.Add(visor)
                    visor.Show()
                    Bombear(600)
                    ' When there is no "Consultar" button, nothing is clicked. The grid is still
                    ' counted, so an empty result is reported as a failure rather than an error.
                    Dim btnConsultar = BotonesDentro(visor).FirstOrDefault(Function(b) b.Text = "Consultar")
                    If btnConsultar IsNot Nothing Then btnConsultar.PerformClick()
                    Bombear(2500)
                    ' Only the viewer's direct child controls are searched for the grid. A grid
                    ' nested inside a panel would be missed and read as zero rows.
                    Dim grilla = visor.Controls.OfType(Of DataGridView)().FirstOrDefault()
                    Dim filas = If(grilla Is Nothing, 0, grilla.Rows.Count)
                    Escribir($"  {If(filas > 0, "OK   ", "FALLA")} {reporte.Nombre}: {filas} renglones")
                    If filas = 0 Then fallasReporte += 1
                    GuardarPantalla(visor, Argumento(args, "--foto", "reporte"))
                End If
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallasReporte += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallasReporte}")
            escritor.Dispose()
            Return If(fallasReporte > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-tactil-hermana", StringComparison.OrdinalIgnoreCase)) Then
            ' Covencion a verificar: a cliente de OTRO giro (--cliente-id, una empresa
            ' hermana) la venta al mostrador sale AL COSTO con impuestos y el boton de
            ' cliente lo dice; a Publico en general el mismo articulo va a LISTA, y al
            ' quitarle el cliente regresa a LISTA. Se ve y se fotografia.
            Dim fallas = 0
            Try
                ' Ids and expected prices come from the command line. The prices are parsed with
                ' the invariant culture, so "--precio-lista 123.45" uses a dot, and a malformed
                ' value throws and counts as one failure.
                Dim clienteHermanaId = CInt(Val(Argumento(args, "--cliente-id", "0")))
                Dim articuloId = CInt(Val(Argumento(args, "--articulo-id", "0")))
                Dim costoEsperado = Decimal.Parse(Argumento(args, "--precio-costo", "0"),
                                                  Globalization.CultureInfo.InvariantCulture)
                Dim listaEsperado = Decimal.Parse(Argumento(args, "--precio-lista", "0"),
                                                  Globalization.CultureInfo.InvariantCulture)
                Dim tactil As New VentaTactilForm()
                conocidas.Add(tactil)
                tactil.Show()
                Bombear(2500)
                ' The warehouse is fixed before the item is added, so the line is priced against
                ' that stock. The quantity of 2 is only a sample amount.
                tactil.QaUsarAlmacen(CInt(Val(Argumento(args, "--almacen-id", "1"))))
                tactil.QaAgregar(articuloId, 2D)
                Bombear(1500)
                ' Each price is read back from the cart line whose first field is the article id,
                ' after a pause that lets the screen reprice it.
                Dim precioPublico = tactil.QaCarrito().
                    FirstOrDefault(Function(r) r.Item1 = articuloId).Item2
                ' A tolerance of one cent allows for rounding. For example, 99.995 against an
                ' expected 100.00 passes, and 99.98 fails.
                Dim okLista = Math.Abs(precioPublico - listaEsperado) < 0.01D
                Escribir($"  {If(okLista, "OK   ", "FALLA")} con Publico en general el renglon va a LISTA: {precioPublico} (esperado {listaEsperado})")
                If Not okLista Then fallas += 1
                GuardarPantalla(tactil, "tactil-publico")
                ' The order matters: general public first, then the sister-company customer, then
                ' no customer. That order checks both the change to cost and the return to list
                ' price on the same cart line.
                tactil.QaFijarCliente(clienteHermanaId, "Empresa hermana")
                Bombear(2000)
                Dim precioHermana = tactil.QaCarrito().
                    FirstOrDefault(Function(r) r.Item1 = articuloId).Item2
                Dim okCosto = Math.Abs(precioHermana - costoEsperado) < 0.01D
                Escribir($"  {If(okCosto, "OK   ", "FALLA")} con la hermana el renglon va AL COSTO con impuestos: {precioHermana} (esperado {costoEsperado})")
                If Not okCosto Then fallas += 1
                ' The check looks for the literal text "AL COSTO" on the customer button, so
                ' changing that caption breaks this check.
                Dim okTexto = tactil.QaTextoCliente.Contains("AL COSTO")
                Escribir($"  {If(okTexto, "OK   ", "FALLA")} el boton de cliente lo dice: '{tactil.QaTextoCliente}'")
                If Not okTexto Then fallas += 1
                GuardarPantalla(tactil, "tactil-hermana")
                tactil.QaFijarCliente(Nothing, "")
                Bombear(1500)
                Dim precioAlQuitar = tactil.QaCarrito().
                    FirstOrDefault(Function(r) r.Item1 = articuloId).Item2
                Dim okQuitar = Math.Abs(precioAlQuitar - listaEsperado) < 0.01D
                Escribir($"  {If(okQuitar, "OK   ", "FALLA")} al quitar el cliente regresa a LISTA: {precioAlQuitar} (esperado {listaEsperado})")
                If Not okQuitar Then fallas += 1
                GuardarPantalla(tactil, "tactil-sin-cliente")
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-venta-hermana", StringComparison.OrdinalIgnoreCase)) Then
            ' Covencion a verificar (POS clasico): al RETOMAR un ticket ajeno que se
            ' cobro a la hermana, el total mostrado cuadra con el esperado.
            Dim fallas = 0
            Try
                Dim culturaHermana = Globalization.CultureInfo.InvariantCulture
                Dim totalEsperado = Decimal.Parse(Argumento(args, "--total-esperado", "0"), culturaHermana)
                Dim clasica As New VentaForm()
                conocidas.Add(clasica)
                clasica.Show()
                Bombear(3000)
                ' The ticket is resumed through the API with the cash session, the current user
                ' and the warehouse from the arguments. The returned package is then loaded into
                ' the classic sale form, just as a resumed sale would be.
                Dim pkgRetomada = ClienteApi.RetomarTicketAbierto(
                    CLng(Val(Argumento(args, "--ticket-id", "0"))),
                    New RetomarTicketRequestDTO() With {
                        .CajaSesionId = CLng(Val(Argumento(args, "--caja-sesion-id", "0"))),
                        .UsuarioId = Sesion.UsuarioActualID,
                        .AlmacenId = CInt(Val(Argumento(args, "--almacen-id", "1")))})
                clasica.QaRetomar(pkgRetomada)
                Bombear(2500)
                ' Commas are stripped as thousands separators before the invariant parse, so
                ' "1,234.50" reads as 1234.50. A total shown with a comma as the decimal separator
                ' would be misread.
                Dim totalPantalla = Decimal.Parse(clasica.QaTotalTexto.Replace(",", ""), culturaHermana)
                ' Half a unit of tolerance is allowed. For example, a displayed 1234.60 against an
                ' expected 1234.50 passes.
                Dim okTotal = Math.Abs(totalPantalla - totalEsperado) <= 0.5D
                Escribir($"  {If(okTotal, "OK   ", "FALLA")} el POS clasico muestra {totalPantalla} con {clasica.QaRenglones} renglones (esperado {totalEsperado})")
                If Not okTotal Then fallas += 1
                ' This line only records the amounts for the log and never adds a failure.
                Escribir("  OK    renglones (precio/importe): " & clasica.QaImportes)
                GuardarPantalla(clasica, "venta-hermana-clasica")
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-estado-cuenta", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallas = 0
            Try
                Dim esProveedor = args.Any(Function(a) a.Equals("--proveedor", StringComparison.OrdinalIgnoreCase))
                Dim entidadId = CInt(Val(Argumento(args, "--entidad-id", "1")))
                Dim estado As New EstadoCuentaTerceroForm(esProveedor, entidadId)
                conocidas.Add(estado)
                estado.Show()
                Bombear(3000)
                ' The first visible grid anywhere in the control tree is kept. The same reference
                ' is read again after the filter, so both counts come from one grid.
                Dim grid = TodosLosControles(estado).OfType(Of DataGridView)().
                    Where(Function(g) g.Visible).FirstOrDefault()
                Dim filas = If(grid Is Nothing, 0, grid.Rows.Count)
                Escribir($"  {If(filas > 0, "OK   ", "FALLA")} el Historial trae {filas} renglones")
                If filas = 0 Then fallas += 1
                GuardarPantalla(estado, "historial")
                Dim chkSaldo = TodosLosControles(estado).OfType(Of CheckBox)().
                    FirstOrDefault(Function(c) c.Text.StartsWith("Solo con saldo", StringComparison.OrdinalIgnoreCase))
                If chkSaldo Is Nothing Then
                    Escribir("  FALLA no hay casilla Solo con saldo")
                    fallas += 1
                Else
                    ' Checking the box is expected to refresh the grid by itself. Its row count is
                    ' logged but never judged.
                    chkSaldo.Checked = True
                    Bombear(2500)
                    Dim filasSinSaldo = If(grid Is Nothing, 0, grid.Rows.Count)
                    Escribir($"  OK    con 'Solo con saldo' quedan {filasSinSaldo} renglones (antes {filas})")
                    GuardarPantalla(estado, "historial-solo-saldo")
                End If
                ' Regresar: abierto desde el menu de un clasico, el modulo debe cerrarse
                ' y volver al del clasico (como los catalogos), no apagar el boton a medias.
                Using matriz As New Form() With {.IsMdiContainer = True, .Text = "QA principal",
                                                  .Size = New Size(1300, 800)}
                    Dim barraQa As New MenuStrip()
                    Dim botonCancelar = Navegacion.CrearBoton(matriz)
                    barraQa.Items.Add(botonCancelar)
                    matriz.MainMenuStrip = barraQa
                    matriz.Controls.Add(barraQa)
                    matriz.Show()
                    Dim clientes As New CatalogoClientesForm()
                    SesionUI.AbrirFormularioConPermiso("posCatalogoClientes", clientes, matriz)
                    Bombear(1500)
                    Dim estadoClasico As New EstadoCuentaClienteForm(entidadId)
                    SesionUI.AbrirFormularioConPermiso("cxcEstadoCuenta", estadoClasico, matriz)
                    Bombear(2000)
                    ' The button must be visible and its caption must name the catalog window,
                    ' which shows that it offers a way back to the screen that opened it.
                    Dim ofreceVolver = botonCancelar.Visible AndAlso
                        botonCancelar.Text.Contains(clientes.Text)
                    Escribir($"  {If(ofreceVolver, "OK   ", "FALLA")} desde el estado de cuenta se ofrece '{botonCancelar.Text}'")
                    If Not ofreceVolver Then fallas += 1
                    GuardarPantalla(matriz, "regresar")
                    botonCancelar.PerformClick()
                    Bombear(1000)
                    ' Going back passes only if the statement form was disposed and the catalog is
                    ' the active MDI child again.
                    Dim salio = estadoClasico.IsDisposed AndAlso matriz.ActiveMdiChild Is clientes
                    Escribir($"  {If(salio, "OK   ", "FALLA")} Regresar cierra el estado de cuenta y deja activo el catalogo de clientes")
                    If Not salio Then fallas += 1
                    ' Once back in a catalog opened from the menu, the button is expected to hide,
                    ' because there is no earlier screen left.
                    Dim botonFuera As Boolean = Not botonCancelar.Visible
                    Escribir($"  {If(botonFuera, "OK   ", "FALLA")} en el catalogo (abierto desde el menu) ya no hay a donde regresar")
                    If Not botonFuera Then fallas += 1
                    ' The children are closed before the Using block disposes the container, so
                    ' each one closes on its own.
                    For Each hija In matriz.MdiChildren
                        hija.Close()
                    Next
                End Using
                ' The cash-route and repository-ledger screens are optional. They open only when a
                ' positive id is given, and they are photographed but never checked.
                Dim cajaId = CInt(Val(Argumento(args, "--caja-id", "0")))
                If cajaId > 0 Then
                    Dim ruta As New RutaCajaDetalleForm(cajaId, "caja " & cajaId)
                    conocidas.Add(ruta)
                    ruta.Show()
                    Bombear(2500)
                    GuardarPantalla(ruta, "ruta-caja")
                End If
                Dim repoId = CInt(Val(Argumento(args, "--repo-id", "0")))
                If repoId > 0 Then
                    Dim libro As New LibroRepositorioForm(repoId, "repositorio")
                    conocidas.Add(libro)
                    libro.Show()
                    Bombear(2500)
                    GuardarPantalla(libro, "libro-filtros")
                End If
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-libro-salida", StringComparison.OrdinalIgnoreCase)) Then
            Dim errores = 0
            Try
                Dim famRepo = CInt(Val(Argumento(args, "--repo-id", "2")))
                Dim libroQa As New LibroRepositorioForm(famRepo, "repositorio")
                conocidas.Add(libroQa)
                libroQa.Show()
                Bombear(2500)
                GuardarPantalla(libroQa, "libro")
                ' The printing branch returns early, so the Salida dialog check below does not run
                ' in the same call.
                If args.Any(Function(a) a.Equals("--imprimir", StringComparison.OrdinalIgnoreCase)) Then
                    ' --imprimir: filtra por TIPO DE MOVIMIENTO y le manda imprimir.
                    Dim comboTipo = TodosLosControles(libroQa).OfType(Of ComboBox)().
                        FirstOrDefault(Function(c) c.Items.Contains("Pago a proveedor"))
                    If comboTipo IsNot Nothing Then comboTipo.SelectedItem = "Pago a proveedor"
                    Bombear(800)
                    GuardarPantalla(libroQa, "libro-filtrado")
                    Dim huboVistaPrevia = False
                    ' This is a Windows Forms timer, so it ticks on the UI thread and only while
                    ' messages are being processed. That includes a modal loop started by the
                    ' Imprimir click, which lets it photograph and close the preview while the
                    ' click is still blocked.
                    Dim mirarVistaPrevia As New Timer() With {.Interval = 2500}
                    AddHandler mirarVistaPrevia.Tick,
                        Sub(remitente, e)
                            ' The flag stops further work after the first preview, so only one
                            ' photo is taken even if the timer ticks again before it is stopped.
                            If huboVistaPrevia Then Exit Sub
                            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                If Not TypeOf f Is PrintPreviewDialog Then Continue For
                                huboVistaPrevia = True
                                GuardarPantalla(f, "vista-previa")
                                f.Close()
                                Exit For
                            Next
                        End Sub
                    mirarVistaPrevia.Start()
                    Dim botonImprimir = BotonesDentro(libroQa).FirstOrDefault(Function(b) b.Text = "Imprimir")
                    Dim trazaBot = "  (traza) boton Imprimir: {0}; filas={1}"
                    Dim trazaEst = If(botonImprimir Is Nothing, "no esta", "enabled=" & botonImprimir.Enabled & " visible=" & botonImprimir.Visible)
                    ' The trace line records whether the button exists and can be used, and the
                    ' total rows across all grids. This helps when no preview shows up.
                    Escribir(String.Format(trazaBot, trazaEst, TodosLosControles(libroQa).OfType(Of DataGridView)().Sum(Function(d) d.Rows.Count)))
                    If botonImprimir Is Nothing Then
                        Escribir("  FALLA el libro no trae el boton Imprimir")
                        errores += 1
                    Else
                        botonImprimir.PerformClick()
                    End If
                    ' The timer is stopped right after the click returns, so a preview that opens
                    ' later is not seen and the check fails.
                    mirarVistaPrevia.Stop()
                    Escribir($"  {If(huboVistaPrevia, "OK   ", "FALLA")} la vista previa de impresion se abrio y se fotografio")
                    If Not huboVistaPrevia Then errores += 1
                    Escribir($" FIN. Comprobaciones que fallaron: {errores}")
                    escritor.Dispose()
                    Return If(errores > 0, 1, 0)
                End If
                ' El dialogo de salida se fotografia mientras esta abierto.
                Dim fotoDialogo = 0
                Dim huboDialogo = False
                ' Here any open form that is neither the ledger nor in conocidas is taken as the
                ' output dialog. A stray window opened by something else would also count.
                Dim mirarDialogo As New Timer() With {.Interval = 800}
                AddHandler mirarDialogo.Tick,
                    Sub(remitente, e)
                        If huboDialogo Then Exit Sub
                        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                            If f Is libroQa OrElse conocidas.Contains(f) Then Continue For
                            huboDialogo = True
                            fotoDialogo += 1
                            ' Photos are numbered with two digits, for example dialogo-01. The
                            ' guard above keeps it to the first dialog found.
                            GuardarPantalla(f, "dialogo-" & fotoDialogo.ToString("00"))
                            f.Close()
                            Exit For
                        Next
                    End Sub
                mirarDialogo.Start()
                Dim botonSalida = BotonesDentro(libroQa).FirstOrDefault(Function(b) b.Text = "Salida")
                If botonSalida Is Nothing Then
                    Escribir("  FALLA el libro no trae el boton Salida")
                    errores += 1
                Else
                    botonSalida.PerformClick()
                End If
                mirarDialogo.Stop()
                Escribir($"  {If(huboDialogo, "OK   ", "FALLA")} el dialogo de Salida se abrio y se fotografio")
                If Not huboDialogo Then errores += 1
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                errores += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {errores}")
            escritor.Dispose()
            Return If(errores > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-cierre-fondo", StringComparison.OrdinalIgnoreCase)) Then
            Dim errores = 0
            Try
                Dim sesionQa = CLng(Val(Argumento(args, "--sesion-id", "0")))
                Dim sesionDto = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID).
                    FirstOrDefault(Function(s) s.Id = sesionQa)
                If sesionDto Is Nothing Then
                    Escribir($"  FALLA no hay turno abierto {sesionQa} en la sucursal del usuario")
                    errores += 1
                Else
                    Dim fotosTomadas = 0
                    Dim ventanasVistas As New HashSet(Of String)()
                    ' Every visible window is photographed once, keyed by type name plus handle. A
                    ' new instance of the same form has a new handle, so it gets its own photo,
                    ' and the closing form itself also counts.
                    Dim temporizador As New Timer() With {.Interval = 900}
                    AddHandler temporizador.Tick,
                        Sub(remitente, e)
                            For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                If Not f.Visible Then Continue For
                                If ventanasVistas.Add(f.GetType().Name & "#" & f.Handle.ToString()) Then
                                    fotosTomadas += 1
                                    GuardarPantalla(f, "cierre-" & fotosTomadas.ToString("00"))
                                End If
                            Next
                        End Sub
                    temporizador.Start()
                    Using cierre As New CajaCierreForm(sesionDto, False)
                        conocidas.Add(cierre)
                        cierre.Show()
                        ' Six seconds allows the closing flow to open its windows while the
                        ' watcher keeps ticking. The form is closed only if it is still showing,
                        ' and Using then disposes it.
                        Bombear(6000)
                        If cierre.Visible Then cierre.Close()
                    End Using
                    temporizador.Stop()
                    ' The count covers only the windows photographed in this test. Three or
                    ' more passes.
                    Dim fotos = fotosTomadas
                    Escribir($"  {If(fotos >= 3, "OK   ", "FALLA")} se fotografiaron {fotos} pantallas")
                    If fotos < 3 Then errores += 1
                End If
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                errores += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {errores}")
            escritor.Dispose()
            Return If(errores > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-proveedores-articulo", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallas = 0
            Try
                fallas = ProbarProveedoresArticulo(args)
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-hojas-servidor", StringComparison.OrdinalIgnoreCase)) Then
            ' The custom print controller replaces the normal one, so the document is rendered by
            ' ImpresionHojas instead of going to a local printer. Avisar is turned off so the run
            ' does not stop on a message.
            Dim fotoReporte As New ImpresionHojas.ControladorHojasServidor() With {.Avisar = False}
            Dim reporte = New Printing.PrintDocument() With {
                .DocumentName = "QA reporte de dos paginas"
            }
            ' PaperSize is measured in hundredths of an inch, so 850 by 1100 is a letter sheet of
            ' 8.5 by 11 inches.
            reporte.DefaultPageSettings.PaperSize = New Printing.PaperSize("Carta", 850, 1100)
            reporte.PrintController = fotoReporte
            Dim hojas = 0
            AddHandler reporte.PrintPage,
                Sub(remitente, e)
                    hojas += 1
                    Dim hoja = e.Graphics
                    hoja.PageUnit = GraphicsUnit.Pixel
                    hoja.Clear(Color.White)
                    Using letra As New Font("Consolas", 20, FontStyle.Bold)
                        hoja.DrawString("QA impresion en servidor - pagina " & hojas, letra, Brushes.Black, 60, 60)
                    End Using
                    ' HasMorePages is true only after the first page, so exactly two pages print:
                    ' page 1 asks for another and page 2 ends the job.
                    e.HasMorePages = hojas = 1
                End Sub
            reporte.Print()
            Escribir($" resultado: {fotoReporte.UltimoResultado}")
            Dim sinHojas = ImpresionHojas.SinImpresoraDeHojas()
            Escribir($" SinImpresoraDeHojas en esta maquina: {sinHojas}")
            ' The result must equal the text "OK 2" exactly. Any other wording or page count is
            ' one failure.
            Dim resultadoFallas = If(fotoReporte.UltimoResultado <> "OK 2", 1, 0)
            Escribir($" FIN. Comprobaciones que fallaron: {resultadoFallas}")
            escritor.Dispose()
            Return resultadoFallas
        End If
        If args.Any(Function(a) a.Equals("--qa-impresoras-servidor", StringComparison.OrdinalIgnoreCase)) Then
            ' This mode only opens the server-printer dialog, photographs it and logs its size. It
            ' always returns 0.
            Using fotoDialogo As New ImpresorasServidorDialogo()
                fotoDialogo.StartPosition = FormStartPosition.CenterScreen
                fotoDialogo.TopMost = True
                fotoDialogo.Show()
                Bombear(1500)
                GuardarImagen(fotoDialogo, "ImpresorasServidorDialogo")
                Escribir($" dialogo abierto: {fotoDialogo.Width}x{fotoDialogo.Height}")
            End Using
            Escribir(" FIN. Comprobaciones que fallaron: 0")
            escritor.Dispose()
            Return 0
        End If
        If args.Any(Function(a) a.Equals("--qa-actualizacion", StringComparison.OrdinalIgnoreCase)) Then
            ' Pide los numeros de version al servidor. Si el servidor es mas nuevo,
            ' puede arrancar el instalador y el programa se cierra.
            Dim v = ClienteApi.VersionesDelServidor()
            Escribir($" programa {"3.637"}  servidor {v.Item1}  obligatoria desde '{v.Item2}'")
            ' The log is flushed before the update check, so the version line is already on disk
            ' if launching the installer ends the process.
            escritor.Flush()
            If ActualizacionDisponibleForm.AvisarSiElServidorEsMasNuevo(Nothing) Then
                Escribir(" FIN: arranco el instalador; el programa se cierra")
            Else
                Escribir(" FIN sin actualizar (no hacia falta, o no se pudo: ver el aviso)")
            End If
            escritor.Dispose()
            Return 0
        End If
        If args.Any(Function(a) a.Equals("--qa-vigilancia", StringComparison.OrdinalIgnoreCase)) Then
            ' Un formulario sostiene la maquina y el vigilante pide la version al
            ' servidor cada poco; si en 6 minutos no actualiza, la corrida termina
            ' sin actualizar.
            Dim v = ClienteApi.VersionesDelServidor()
            Escribir($" programa {"3.637"}  servidor {v.Item1}  obligatoria desde '{v.Item2}'  (vigilando)")
            escritor.Flush()
            Dim ventanaVigilada As New Form() With {.Text = "QA vigilancia de version", .Width = 400, .Height = 200}
            ventanaVigilada.Show()
            ' The watcher is attached to the open window. The loop keeps messages moving with
            ' DoEvents so the watcher can run, and it stops after six minutes or when the window
            ' has been disposed.
            ActualizacionDisponibleForm.VigilarVersion(ventanaVigilada, 5000)
            Dim cronometro = Stopwatch.StartNew()
            Do While cronometro.Elapsed.TotalMinutes < 6 AndAlso Not ventanaVigilada.IsDisposed
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Loop
            ' Getting here means the process was not replaced by an update, so the mode returns 1
            ' either way.
            Escribir(" FIN sin actualizar en 6 minutos")
            escritor.Dispose()
            Return 1
        End If
        If args.Any(Function(a) a.Equals("--qa-sin-servidor", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallas = 0
            Try
                fallas = ProbarVentaSinServidor(args)
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-video-catalogo", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallas = 0
            Try
                fallas = ProbarVideoCatalogo(args)
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-video-caja", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallas = 0
            Try
                fallas = ProbarVideoCaja(args)
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-devolucion-formas", StringComparison.OrdinalIgnoreCase)) Then
            Dim fallas = 0
            Try
                fallas = ProbarDevolucionFormas(args)
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        If args.Any(Function(a) a.Equals("--qa-escritorio-dentro", StringComparison.OrdinalIgnoreCase)) Then
            ' Una ficha que sale desde el escritorio debe ser dueno del escritorio y
            ' nacer dentro de el: maximizada y sin salirse por la orilla derecha.
            ' Se prueba con la ficha del cliente.
            Dim fallas = 0
            Try
                ' The supervisor desktop is opened first, so it is the active shell when the
                ' customer card is opened with no owner given.
                Dim escritorioQa As New SupervisorShellForm()
                conocidas.Add(escritorioQa)
                escritorioQa.Show()
                Bombear(1500)
                Dim fichaQa As New ClientesForm(Nothing)
                conocidas.Add(fichaQa)
                SesionUI.AbrirFormularioConPermiso("posClientes", fichaQa, Nothing)
                Bombear(2500)
                ' A diagnostic line with the permission, visibility, owner and window state. It
                ' explains a failure but is never counted itself.
                Escribir($"  .     permiso posClientes={Sesion.TienePermiso("posClientes")} visible={fichaQa.Visible} dueno={If(fichaQa.Owner Is Nothing, "ninguno", fichaQa.Owner.GetType().Name)} estado={fichaQa.WindowState}")
                Dim esDueno = fichaQa.Owner Is escritorioQa
                Escribir($"  {If(esDueno, "OK   ", "FALLA")} la ficha de cliente tiene al escritorio como dueno")
                If Not esDueno Then fallas += 1
                Dim maximizada = fichaQa.WindowState = FormWindowState.Maximized
                Escribir($"  {If(maximizada, "OK   ", "FALLA")} nace maximizada")
                If Not maximizada Then fallas += 1
                Dim areaDeTrabajo = Screen.FromControl(escritorioQa).WorkingArea
                ' A margin of 10 pixels allows for window borders. For example, a card whose left
                ' edge is 8 pixels to the left of the desktop still passes. The bottom edge is
                ' compared with the screen's working area, not with the desktop window.
                Dim dentroDelEscritorio = fichaQa.Bounds.Left >= escritorioQa.Bounds.Left - 10 AndAlso
                    fichaQa.Bounds.Right <= escritorioQa.Bounds.Right + 10 AndAlso
                    fichaQa.Bounds.Bottom <= areaDeTrabajo.Bottom + 10
                Escribir($"  {If(dentroDelEscritorio, "OK   ", "FALLA")} queda dentro del escritorio: ficha {fichaQa.Bounds} escritorio {escritorioQa.Bounds}")
                If Not dentroDelEscritorio Then fallas += 1
                GuardarPantalla(fichaQa, "escritorio-dentro")
            Catch ex As Exception
                Escribir("   *** LA PRUEBA SE INTERRUMPIO: " & Resumir(ex))
                fallas += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {fallas}")
            escritor.Dispose()
            Return If(fallas > 0, 1, 0)
        End If
        ' The 250 ms window watcher runs only during the general tour. Every dedicated mode has
        ' already returned by this point.
        vigilante = New Timer() With {.Interval = 250}
        AddHandler vigilante.Tick, AddressOf VigilarVentanas
        vigilante.Start()
        ' The shell is chosen in this order: cash register, warehouse, supervisor, main window.
        ' The employee-search and time-clock modes therefore start from the main window unless a
        ' shell flag is also given.
        Dim x As Form =
                If(qaCaja, DirectCast(New CajeroShellForm(), Form),
                If(qaAlmacen, DirectCast(New AlmacenShellForm(), Form),
                If(qaSupervisor, DirectCast(New SupervisorShellForm(), Form),
                New PrincipalForm())))
        conocidas.Add(x)
        ' Both lists are cleared just before the shell opens, so the step reports only what
        ' happened while it was opening.
        erroresDelPaso.Clear()
        eventosDelPaso.Clear()
        Escribir("#--- ABRIENDO  " & x.GetType().Name & " (lo que se ve al entrar)")
        x.Show()
        ' The cash-register shell gets five seconds to load, against half a second for the others.
        Bombear(If(qaCaja, 5000, 500))
        For Each ev In eventosDelPaso
            Escribir("        " & ev)
        Next
        If erroresDelPaso.Count > 0 Then
            ' totalErrores counts screens with errors, not messages, so one shell that raises
            ' three errors adds one.
            totalErrores += 1
            For Each er In erroresDelPaso
                Escribir("   *** " & er)
            Next
        End If
        Dim fallasCaja = 0
        Try
            ' The checks are tested in the same order as the header label, but employee search
            ' comes first. With both --qa-caja and --qa-buscador, the cash-register shell opens
            ' but the search test runs.
            If qaBuscador Then
                fallasCaja = ProbarSeguirAlEmpleado()
            ElseIf qaAlmacen Then
                fallasCaja = ProbarAlmacen(x)
            ElseIf qaChecador Then
                fallasCaja = ProbarChecador(x)
            ElseIf qaSupervisor Then
                RecorrerMosaicosSupervisor(x, desdeItem, progreso)
            ElseIf qaCaja Then
                RecorrerBarraDeCaja(x, desdeItem, progreso)
            ElseIf qaForms Then
                RecorrerFormsPorReflexion(desdeItem, progreso)
            Else
                RecorrerMenu(x, desdeItem, progreso)
            End If
        Catch ex As Exception
            Escribir("EL RECORRIDO SE INTERRUMPIO: " & Resumir(ex))
            ' Only the employee-search, warehouse and time-clock tests set fallasCaja. For the
            ' tours it is raised only when they are interrupted, so their screen and layout counts
            ' do not change the exit code.
            fallasCaja += 1
        End Try
        vigilante.Stop()
        Escribir("")
        Escribir("============================================================")
        ' The tours report screens with errors and layout findings, while the check-based modes
        ' report failed checks, which matches where their results are counted.
        If qaBuscador OrElse qaAlmacen OrElse qaChecador Then
            Escribir($" FIN. Comprobaciones que fallaron: {fallasCaja}")
        Else
            Escribir($" FIN. Pantallas con error: {totalErrores}   hallazgos de layout: {totalHallazgos}")
        End If
        Escribir("============================================================")
        ' The log is closed before the shell, so lines written while the shell closes are not in
        ' the file, and any error from Close is ignored.
        escritor.Dispose()
        Try
            x.Close()
        Catch
        End Try
        Return If(fallasCaja > 0, 1, 0)
    End Function

End Module

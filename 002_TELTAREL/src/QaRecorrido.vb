' Runs the client's command-line quality walks. Ejecutar reads flags from args, keeps the run on
' the local test server unless --permitir-remoto is given, opens the log writer, logs in, and then
' runs the one scenario chosen by the first matching flag in the order below. Most scenarios count
' failed checks in a local evaluaciones, write a FIN line, dispose escritor, and return 1 when a
' check failed or 0 otherwise; a login that cannot be made returns 2. With no scenario flag, a
' shell form opens and a menu, caja, supervisor, reflection or targeted walk runs while the window
' watcher ticks. Forms a scenario creates go into conocidas so the dialog watchers skip them.
Partial Public Module QaRecorrido

    ''' <summary>
    ''' Receives the raw command-line tokens. A flag counts when a token equals it, ignoring case,
    ''' and flag values come from Argumento with a default. Exit codes are 0 for a clean run, 1 when
    ''' a check failed or a scenario was interrupted, and 2 when login was impossible.
    ''' --qa-conexiones returns whatever its own walk returns, and a few informational scenarios
    ''' return fixed values.
    ''' </summary>
    Public Function Ejecutar(args() As String) As Integer
        ' --qa-conexiones: el recorrido de "Importar conexiones guardadas"
        ' se corre antes de iniciar sesion.
        If args.Any(Function(a) a.Equals("--qa-conexiones", StringComparison.OrdinalIgnoreCase)) Then
            ' --qa-conexiones is handled here, before the local-server redirection, the log writer
            ' and the login set up below. Its --salida default is an empty string rather than the
            ' temp log used by every other mode.
            Return QaConexionesGuardadas.Ejecutar(Argumento(args, "--salida", ""))
        End If

        ' Without --usuario or --clave the run logs in as admin/admin. The same two values are
        ' reused later by the contingency scenarios, which hand them to
        ' ContingenciaCliente.RecordarUsuario and to LoginForm.Intentar.
        Dim usuario = Argumento(args, "--usuario", "admin")
        Dim clave = Argumento(args, "--clave", "admin")
        ' The log goes to qa-recorrido.log in the user's temp folder unless --salida names another
        ' file. With --desde above zero that file is appended to instead of replaced.
        Dim salida = Argumento(args, "--salida", System.IO.Path.Combine(System.IO.Path.GetTempPath(), "qa-recorrido.log"))
        Dim servidor = Argumento(args, "--servidor", "")

        ' --servidor replaces the base URL before the locality test. A non-local --servidor is
        ' therefore itself redirected to the local address on port 5080 unless --permitir-remoto
        ' is also passed. An empty value leaves UrlBase as it was.
        If servidor <> "" Then ClienteApi.AplicarUrlServidor(servidor)
        Dim propio = ClienteApi.UrlBase
        ' El banco de pruebas es el servidor local (127.0.0.1:5080);
        ' cualquier otro destino -el ultimo servidor conectado que
        ' cliente.json conserve, por ejemplo- se ignora salvo que se pida
        ' de manera expresa.
        Dim esLocal = propio.IndexOf("://127.0.0.1", StringComparison.OrdinalIgnoreCase) >= 0 _
                      OrElse propio.IndexOf("://localhost", StringComparison.OrdinalIgnoreCase) >= 0
        ' apuntabaA stays empty when no redirection happens. Otherwise it keeps the discarded URL,
        ' so the server line of the header can report where the client had been pointing.
        Dim apuntabaA = ""
        ' Redirection needs both conditions: the current URL is not local, and no token equals
        ' --permitir-remoto. The target always uses port 5080, whatever port the discarded URL
        ' had.
        If Not esLocal AndAlso Not args.Any(Function(a) a.Equals("--permitir-remoto", StringComparison.OrdinalIgnoreCase)) Then
            apuntabaA = propio
            ClienteApi.AplicarUrlServidor("http://127.0.0.1:5080")
        End If
        ' Un recorrido largo se puede retomar: --progreso dice a que
        ' archivo se apunta el punto donde se quedo y --desde en que item
        ' reanudar.
        Dim progreso = Argumento(args, "--progreso", "")
        ' Val reads the leading number and ignores the rest. So --desde 12abc resumes at item 12,
        ' and a missing or non-numeric value gives 0, which means a fresh run. The same
        ' Val-then-convert pattern reads most numeric id flags below.
        Dim desde = CInt(Val(Argumento(args, "--desde", "0")))
        ' These six flags are plain presence tests, and several may be passed together. The
        ' precedence chains at the shell choice and at the walk choice further down decide which
        ' one wins.
        Dim qaForms = args.Any(Function(a) a.Equals("--qa-forms", StringComparison.OrdinalIgnoreCase))
        Dim qaBuscador = args.Any(Function(a) a.Equals("--qa-buscador", StringComparison.OrdinalIgnoreCase))
        Dim qaCaja = args.Any(Function(a) a.Equals("--qa-caja", StringComparison.OrdinalIgnoreCase))
        Dim qaAlmacen = args.Any(Function(a) a.Equals("--qa-almacen", StringComparison.OrdinalIgnoreCase))
        Dim qaSupervisor = args.Any(Function(a) a.Equals("--qa-supervisor", StringComparison.OrdinalIgnoreCase))
        Dim qaChecador = args.Any(Function(a) a.Equals("--qa-checador", StringComparison.OrdinalIgnoreCase))
        ' aceptarApertura, medirTactil, carpetaImagenes, capturarTodo and soloRuta are module
        ' fields, not locals; this method only assigns them. Measuring as touch follows --qa-caja
        ' or --qa-supervisor even without --tactil, while forcing the touch theme needs --tactil
        ' itself. Missing text flags leave empty strings.
        aceptarApertura = args.Any(Function(a) a.Equals("--aceptar-apertura", StringComparison.OrdinalIgnoreCase))
        ' Las pantallas de caja y de supervisor se miden como tactiles.
        medirTactil = (qaSupervisor OrElse qaCaja) OrElse args.Any(Function(a) a.Equals("--tactil", StringComparison.OrdinalIgnoreCase))
        ' El tema tactil se fuerza solo con --tactil.
        TemaVisual.ForzarTactil = args.Any(Function(a) a.Equals("--tactil", StringComparison.OrdinalIgnoreCase))
        ' Adonde se guardan las imagenes que se ven al estar parado en cada
        ' pantalla: la revision de calidad se hace mirando ese mosaico.
        carpetaImagenes = Argumento(args, "--imagenes", "")

        capturarTodo = args.Any(Function(a) a.Equals("--capturar-todo", StringComparison.OrdinalIgnoreCase))
        soloRuta = Argumento(args, "--solo", "")

        ' The writer is opened with append set to desde > 0: a resumed run keeps the earlier log
        ' and adds a new banner, while a fresh run truncates it. Every return after this point
        ' disposes escritor first.
        escritor = New System.IO.StreamWriter(salida, desde > 0, System.Text.Encoding.UTF8)
        Escribir("")
        Escribir("============================================================")
        ' The banner names the mode with the precedence caja, buscador, forms. Every other mode,
        ' scenario flags included, is labelled menu por menu.
        Escribir($" RECORRIDO DE CALIDAD  ({If(qaCaja, "la caja dedicada, boton por boton", If(qaBuscador, "el buscador sigue al empleado", If(qaForms, "reflexion sobre Forms", "menu por menu")))})")
        Escribir($" {DateTime.Now.ToString(FormatoPos.FormatoFechaHoraSegundos)}   desde el item #{desde}")
        Escribir("============================================================")
        ' The server line shows the URL actually in use. When a redirection happened, it appends
        ' the discarded URL kept in apuntabaA.
        Escribir($"Servidor del recorrido: {ClienteApi.UrlBase}{If(apuntabaA <> "", $"  (cliente.json apuntaba a {apuntabaA}; un recorrido nunca corre contra un servidor remoto sin --permitir-remoto)", "")}")

        ' Las excepciones que llegan desde el bombeo de mensajes se anotan
        ' como error del paso en lugar de terminar el programa.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        ' SetUnhandledExceptionMode must run before any window exists or WinForms throws, which is
        ' why it comes ahead of the login and every form. The handler only adds a line to
        ' erroresDelPaso; the shell opening and the constancia scenario below clear or read that
        ' list around their own steps.
        AddHandler Application.ThreadException, Sub(remitente, e)
                                                    erroresDelPaso.Add($"EXCEPCION NO ATRAPADA: {Resumir(e.Exception)}")
                                                End Sub

        Dim s As ContextoSesion = Nothing
        ' Login gets up to eight attempts. A thrown exception ends the run at once with code 2. A
        ' Nothing result is treated as a refused login and retried after 12 seconds. Eight
        ' refusals each sleep once, so giving up takes about 96 seconds.
        For intento As Integer = 1 To 8
            Try
                ' --empresa defaults to empty. The same flag later feeds the contingency start and
                ' the schema comparisons in the LoginForm scenario.
                s = ClienteApi.Login(usuario, clave, Argumento(args, "--empresa", ""))
            Catch ex As Exception
                Escribir($"NO SE PUDO ENTRAR AL SERVIDOR: {Resumir(ex)}")
                escritor.Dispose()
                Return 2
            End Try
            If s IsNot Nothing Then Exit For
            Escribir($"El login no paso (intento {intento}/8); se espera 12 s por si es el freno anti-fuerza-bruta.")
            Threading.Thread.Sleep(12000)
        Next
        ' Code 2 keeps an impossible login apart from failed checks, which return 1.
        If s Is Nothing Then
            Escribir("NO SE PUDO ENTRAR: usuario o contrasena incorrectos.")
            escritor.Dispose()
            Return 2
        End If
        ' Every scenario below runs under this session. The log line reads the active company and
        ' main branch from Sesion after the assignment.
        Sesion.Actual = s
        Escribir($"Sesion iniciada como '{usuario}' (empresa {Sesion.EmpresaActivaId}, sucursal {Sesion.SucursalPrincipalID}).")

        ' --qa-carta-porte opens the detail form of the carta porte given by --id, photographs
        ' each tab, then tests the detail and the list at three window sizes. evaluaciones counts
        ' only size misfits and an interruption.
        If args.Any(Function(a) a.Equals("--qa-carta-porte", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                Dim cid As Long = CLng(Val(Argumento(args, "--id", "0")))
                Dim detalle = ClienteApi.CartaPorteDetalle(cid)
                Dim ficha = CartaPorteFichaForm.CrearParaQa(detalle)
                ' Adding the form to conocidas marks it as the scenario's own window. The dialog
                ' watchers below skip any Form.ActiveForm found there, so they never fill or close
                ' it.
                conocidas.Add(ficha)
                ficha.Show()
                Bombear(1200)

                ' Cada pestana se selecciona y se fotografia.
                Dim tabs = TodosLosControles(ficha).OfType(Of TabControl)().First()
                For i = 0 To tabs.TabCount - 1
                    tabs.SelectedIndex = i
                    Bombear(500)
                    ' The picture name joins the tab index and the tab text, with '• ' removed and
                    ' spaces turned into underscores. Tab 1 titled '• Datos del viaje' is saved as
                    ' ficha-1-Datos_del_viaje.
                    GuardarPantalla(ficha, "ficha-" & i & "-" & tabs.TabPages(i).Text.Replace("• ", "").Replace(" ", "_"))
                Next
                ' This line is always OK. It only reports counts taken from the detail DTO,
                ' including how many entries are listed as missing.
                Escribir($"  OK    ficha de la carta {cid}: {tabs.TabCount} pestanas, {detalle.Ubicaciones.Count} ubicaciones, {detalle.Mercancias.Count} mercancias, faltan {detalle.Faltantes.Count}")

                ' La lista y la ficha se prueban en tres tamanos de pantalla.
                Dim lista = New CartaPorteForm("")
                conocidas.Add(lista)
                lista.Show()
                Bombear(1500)
                ' The detail goes back to its first tab, so every resized screenshot shows the
                ' same page.
                tabs.SelectedIndex = 0
                ' Three target sizes times two windows give six checks, each able to add one
                ' failure. A window fits when its resulting size is not larger than requested on
                ' either axis. If a minimum size keeps a form at 1024 wide when 800x600 is asked,
                ' then 1024 > 800 and the line reads FALLA.
                For Each medida In {New Size(1366, 768), New Size(1024, 768), New Size(800, 600)}
                    For Each ventana In {CType(ficha, Form), CType(lista, Form)}
                        ' The window is restored first, so the new Size applies to a normal window
                        ' rather than to a maximized one.
                        ventana.WindowState = FormWindowState.Normal
                        ventana.Size = medida
                        Bombear(600)
                        Dim quepa = ventana.Width <= medida.Width AndAlso Not ventana.Height > medida.Height
                        Escribir($"  {If(quepa, "OK   ", "FALLA")} {If(ventana Is ficha, "ficha", "lista")} a {medida.Width}x{medida.Height}: mide {ventana.Width}x{ventana.Height}")
                        If Not quepa Then evaluaciones += 1
                        GuardarPantalla(ventana, $"{If(ventana Is ficha, "ficha", "lista")}-{medida.Width}x{medida.Height}")
                    Next
                Next
                lista.Close()
                ficha.Close()
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            ' Each scenario ends the same way: the FIN line with its failure count, the writer
            ' disposed, and 1 returned when any check failed.
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-carta-porte-altas", StringComparison.OrdinalIgnoreCase)) Then
            ' Las altas de remolque, mercancia, destino y receptor se capturan
            ' por sus dialogos y se comprueba que el catalogo quede con un
            ' solo renglon por alta.
            Dim evaluaciones = 0
            ' AVer writes one OK or FALLA line per check and adds to the block's evaluaciones on
            ' failure. The lambda captures that local, so the FIN count includes every call.
            Dim AVer = Sub(ok As Boolean, frase As String)
                           If ok Then
                               Escribir($"  OK    {frase}")
                           Else
                               evaluaciones += 1
                               Escribir($"  FALLA {frase}")
                           End If
                       End Sub
            ' Cuando aparezca el siguiente dialogo, se le aplica la accion.
            Dim AlAbrirDialogo = Sub(accion As Action(Of Form))
                                     ' The helper must be armed before the step that opens the
                                     ' dialog. The 500 ms WinForms timer ticks on the UI thread
                                     ' while that step is still processing messages, and each tick
                                     ' inspects the active form.
                                     Dim espera As New System.Windows.Forms.Timer With {.Interval = 500}
                                     AddHandler espera.Tick, Sub(remitente, e)
                                                                 Dim dialogo = Form.ActiveForm
                                                                 ' A tick does nothing while no form is active or the
                                                                 ' active one is in conocidas, so polling continues
                                                                 ' until a new dialog takes focus.
                                                                 If dialogo Is Nothing OrElse conocidas.Contains(dialogo) Then Return
                                                                 ' The timer is stopped and disposed before the
                                                                 ' action runs. Each armed helper therefore acts on
                                                                 ' exactly one dialog, even if the action opens
                                                                 ' further windows.
                                                                 espera.Stop()
                                                                 espera.Dispose()
                                                                 accion(dialogo)
                                                             End Sub
                                     espera.Start()
                                 End Sub
            ' Caja finds a TextBox by exact Name anywhere in the dialog's control tree, and
            ' Guardar clicks the button named bGuardar. Both use First, so a renamed control
            ' throws and interrupts the block.
            Dim Caja = Function(d As Form, nombre As String) TodosLosControles(d).OfType(Of TextBox)().First(Function(t) t.Name = nombre)
            Dim Guardar = Sub(d As Form)
                              TodosLosControles(d).OfType(Of Button)().First(Function(b) b.Name = "bGuardar").PerformClick()
                          End Sub
            Try
                ' The RFC, postal code and receiver RFC can be overridden on the command line. The
                ' defaults are fixed test values.
                Dim rfc As String = Argumento(args, "--rfc", "AAA010101AAA")
                Dim cp As String = Argumento(args, "--cp", "59300")
                Dim rfcReceptor As String = Argumento(args, "--rfc-receptor", "PRU010101AB1")
                Dim lista = New CartaPorteForm("")
                conocidas.Add(lista)
                lista.Show()
                Bombear(1500)
                ' The first armed action only photographs the catalogs dialog opened by
                ' lista.Catalogos() and then closes it.
                AlAbrirDialogo(Sub(d As Form)
                                   GuardarPantalla(d, "altas-catalogos")
                                   d.Close()
                               End Sub)
                lista.Catalogos()
                AlAbrirDialogo(Sub(d As Form)
                                   Caja(d, "tPlaca").Text = "ZZ381G"
                                   Caja(d, "tSubtipo").Text = "CTR004"
                                   Guardar(d)
                               End Sub)
                ' Each capture follows the same order. First arm the action that fills and saves
                ' the next dialog, then call the Capturar method that opens it and check its
                ' Boolean result. Finally, re-read that catalog from the server and require
                ' exactly one matching row.
                AVer(CartaPorteForm.CapturarRemolque(lista, "", "", 0), "Nuevo remolque: se guardo y el dialogo cerro")
                AVer(ClienteApi.CartaPorteCatalogo("remolques").Select("placa = 'ZZ381G' AND subtipo = 'CTR004'").Length = 1, "el remolque ZZ381G quedo con su subtipo")
                AlAbrirDialogo(Sub(d As Form)
                                   Caja(d, "tDescripcion").Text = "MERCANCIA GUI 381"
                                   Caja(d, "tArticulos").Text = "ZZ381G-1"
                                   Guardar(d)
                               End Sub)
                AVer(CartaPorteForm.CapturarMercancia(lista, Nothing), "Nueva mercancia: se guardo y el dialogo cerro")
                AVer(ClienteApi.CartaPorteCatalogo("mercancias").Select("descripcion = 'MERCANCIA GUI 381' AND articulos = 'ZZ381G-1'").Length = 1, "la mercancia quedo con su articulo")
                AlAbrirDialogo(Sub(d As Form)
                                   Caja(d, "tRfc").Text = rfc
                                   Caja(d, "tCp").Text = cp
                                   Guardar(d)
                               End Sub)
                AVer(CartaPorteForm.CapturarUbicacion(lista, 0), "Nuevo destino: se guardo y el dialogo cerro")
                Dim ubicaciones = ClienteApi.CartaPorteCatalogo("ubicaciones")
                ' Single quotes are doubled inside the DataTable.Select filter, which is how that
                ' expression syntax escapes them: an RFC typed as A'B becomes 'A''B' in the
                ' filter.
                Dim destinos = ubicaciones.Select("rfc = '" & rfc.Replace("'", "''") & "' AND cp = '" & cp.Replace("'", "''") & "'")
                AVer(destinos.Length = 1, $"el destino {rfc} CP {cp} quedo UNA vez en el catalogo ({destinos.Length})")
                ' The edit test needs the id of the row just created, so it runs only when exactly
                ' one destination matched.
                If destinos.Length = 1 Then
                    Dim destinoId As Integer = Convert.ToInt32(destinos(0)("id"))
                    AVer(Convert.ToString(destinos(0)("estado")) <> "" AndAlso Convert.ToString(destinos(0)("municipio")) <> "", $"estado y municipio salieron del codigo postal: {destinos(0)("estado")}, {destinos(0)("municipio")}")
                    ' antes is the catalog's row count before editing. The edit passes only when
                    ' the count is unchanged, the row with the same id still exists, and its
                    ' street holds the new text, so an edit that lands as an extra row fails.
                    Dim antes = ubicaciones.Rows.Count
                    AlAbrirDialogo(Sub(d As Form)
                                       Caja(d, "tCalle").Text = "CALLE GUI CORREGIDA"
                                       Guardar(d)
                                   End Sub)
                    AVer(CartaPorteForm.CapturarUbicacion(lista, destinoId), "Editar destino: se guardo y el dialogo cerro")
                    ubicaciones = ClienteApi.CartaPorteCatalogo("ubicaciones")
                    Dim corregido = ubicaciones.Select("id = " & destinoId)
                    AVer(ubicaciones.Rows.Count = antes AndAlso corregido.Length = 1 AndAlso Convert.ToString(corregido(0)("calle")) = "CALLE GUI CORREGIDA", $"corregir no creo otro renglon ({antes} -> {ubicaciones.Rows.Count}) y quedo la calle corregida")
                End If
                AlAbrirDialogo(Sub(d As Form)
                                   Caja(d, "tRfc").Text = rfcReceptor
                                   Caja(d, "tNombre").Text = "RECEPTOR DE PRUEBA GUI"
                                   Caja(d, "tCp").Text = "38000"
                                   Guardar(d)
                               End Sub)
                AVer(CartaPorteForm.CapturarReceptor(lista, Nothing), "Nuevo receptor: se guardo y el dialogo cerro")
                Dim receptores = ClienteApi.CartaPorteCatalogo("receptores").Select("rfc = '" & rfcReceptor.Replace("'", "''") & "'")
                ' The receiver check joins four conditions in one line. It logs the first row's
                ' full ItemArray joined by '|', so a failure shows every stored value.
                AVer(receptores.Length = 1 AndAlso Convert.ToString(receptores(0)("regimen")).StartsWith("601") AndAlso Convert.ToString(receptores(0)("cp")) = "38000" AndAlso Convert.ToString(receptores(0)("uso")) = "G03", $"el receptor quedo en el catalogo con regimen 601, CP 38000 y uso G03 ({receptores.Length}: {If(receptores.Length > 0, String.Join("|", receptores(0).ItemArray), "")})")
                If receptores.Length = 1 Then
                    AlAbrirDialogo(Sub(d As Form)
                                       Caja(d, "tNombre").Text = "RECEPTOR DE PRUEBA GUI CORREGIDO"
                                       Guardar(d)
                                   End Sub)
                    ' The edit DTO is rebuilt from the catalog row. Split on '.' keeps the text
                    ' before the first period: a value stored as 38000.0 is passed as 38000, and a
                    ' value without a period is passed whole.
                    AVer(CartaPorteForm.CapturarReceptor(lista, New ReceptorCartaPorteDTO With {
                        .Rfc = rfcReceptor,
                        .Nombre = Convert.ToString(receptores(0)("nombre")),
                        .Regimen = Convert.ToString(receptores(0)("regimen")).Split("."c)(0),
                        .CodigoPostal = Convert.ToString(receptores(0)("cp")).Split("."c)(0),
                        .UsoCfdi = Convert.ToString(receptores(0)("uso"))}), "Editar receptor: se guardo y el dialogo cerro")
                    receptores = ClienteApi.CartaPorteCatalogo("receptores").Select("rfc = '" & rfcReceptor.Replace("'", "''") & "'")
                    ' After renaming, the receiver must still be a single row that keeps its
                    ' regimen prefix and its uso. This shows the edit left untouched the fields
                    ' the dialog was not asked to change.
                    AVer(receptores.Length = 1 AndAlso Convert.ToString(receptores(0)("nombre")) = "RECEPTOR DE PRUEBA GUI CORREGIDO" AndAlso Convert.ToString(receptores(0)("regimen")).StartsWith("601") AndAlso Convert.ToString(receptores(0)("uso")) = "G03", "corregir el nombre conservo su regimen y su uso, en una sola fila")
                End If
                lista.Close()
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        ' --qa-carta-porte-config photographs the configuration dialog opened from the list. With
        ' --id, it also checks the detail's article combo and tax labels.
        If args.Any(Function(a) a.Equals("--qa-carta-porte-config", StringComparison.OrdinalIgnoreCase)) Then
            ' La configuracion de la carta porte se abre desde la lista; el
            ' dialogo se fotografia y se cierra solo.
            Dim evaluaciones = 0
            Try
                Dim cuenta = ClienteApi.CartaPorteConfiguracion()
                Dim lista = New CartaPorteForm("")
                conocidas.Add(lista)
                lista.Show()
                Bombear(1500)
                ' This watcher polls every 2.5 seconds and acts once. It stops itself, photographs
                ' the first active form outside conocidas, and closes it.
                Dim modales = New System.Windows.Forms.Timer() With {.Interval = 2500}
                AddHandler modales.Tick, Sub(remitente, e)
                                             Dim dialogo = Form.ActiveForm
                                             If dialogo Is Nothing OrElse conocidas.Contains(dialogo) Then Return
                                             modales.Stop()
                                             GuardarPantalla(dialogo, "configuracion")
                                             dialogo.Close()
                                         End Sub
                modales.Start()
                lista.Configuracion()
                lista.Close()

                ' Con --id se revisa la ficha de una carta real: el articulo
                ' y los impuestos.
                Dim cid As Long = CLng(Val(Argumento(args, "--id", "0")))
                If cid > 0 Then
                    Dim detalle = ClienteApi.CartaPorteDetalle(cid)
                    Dim ficha = CartaPorteFichaForm.CrearParaQa(detalle)
                    conocidas.Add(ficha)
                    ficha.Show()
                    Bombear(1500)
                    Dim articulo = TodosLosControles(ficha).OfType(Of ComboBox)() _
                        .FirstOrDefault(Function(c) c.Name = "cArticulo")
                    Dim partidas = TodosLosControles(ficha).OfType(Of Label)().Select(Function(l) l.Text).ToList()
                    ' The detail passes only when three things hold: the cArticulo combo has
                    ' exactly three entries, some label reads exactly 'IVA 16%', and another label
                    ' begins with 'Retención IVA', accent included.
                    Dim correcto = articulo IsNot Nothing AndAlso articulo.Items.Count = 3 AndAlso partidas.Contains("IVA 16%") AndAlso partidas.Any(Function(t) t.StartsWith("Retención IVA"))
                    ' articulo?. keeps the log line valid when the combo is missing. The amounts
                    ' shown come from the detail DTO, not from the screen.
                    Escribir($"  {If(correcto, "OK   ", "FALLA")} ficha {cid} ({detalle.Estatus}, receptor {detalle.ReceptorRfc}): articulo '{articulo?.Text}' ({articulo?.Items.Count} opciones), IVA {detalle.Iva}, retencion {detalle.IvaRetenido}, total {detalle.Total}")
                    If Not correcto Then evaluaciones += 1
                    GuardarPantalla(ficha, "ficha")
                    ficha.Close()
                End If
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-venta-detalle", StringComparison.OrdinalIgnoreCase)) Then
            ' Las pantallas del detalle de venta.
            Dim evaluaciones = 0
            Try
                ' ProbarVentaDetalle returns its own failure count, and an exception from it adds
                ' one more. The later blocks that call a Probar or Correr routine follow the same
                ' shape.
                evaluaciones = ProbarVentaDetalle(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-facturar-capturados", StringComparison.OrdinalIgnoreCase)) Then
            ' El panel de documentos capturados: se busca por fecha y se
            ' comprueba el combo de metodo por renglon, el aviso del
            ' efectivo de mas del tope y el boton "Cambiar cliente" (F8).
            Dim evaluaciones = 0
            Dim AVer = Sub(ok As Boolean, frase As String)
                           If ok Then
                               Escribir($"  OK    {frase}")
                           Else
                               evaluaciones += 1
                               Escribir($"  FALLA {frase}")
                           End If
                       End Sub
            ' docCid is declared outside the Try so the Finally can undo the server change even
            ' when a later step throws.
            Dim docCid As Long = 0
            Try
                Dim di As Integer = Array.FindIndex(args, Function(a) a.Equals("--documento", StringComparison.OrdinalIgnoreCase))
                ' The value after --documento goes through CLng, not Val, so a non-numeric id
                ' throws inside the Try. A flag that is missing, or last on the line, leaves
                ' docCid at 0, which also skips the cleanup.
                docCid = If(di >= 0 AndAlso di + 1 < args.Length, CLng(args(di + 1)), 0L)
                Dim fi As Integer = Array.FindIndex(args, Function(a) a.Equals("--fecha", StringComparison.OrdinalIgnoreCase))
                ' --fecha must be followed by a date in yyyy-MM-dd form. ParseExact with the
                ' invariant culture rejects any other shape.
                Dim fechaCap As DateTime = DateTime.ParseExact(args(fi + 1), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim doc As New FacturarDocumentosCapturadosForm()
                conocidas.Add(doc)
                doc.StartPosition = FormStartPosition.Manual
                doc.Location = New Point(0, 0)
                doc.Show()
                Bombear(1000)
                Dim controles = TodosLosControles(doc).ToList()
                ' The date pickers are ordered by their Left edge, leftmost first, and both get
                ' the same date, so the search covers that single day. At least two pickers must
                ' exist.
                Dim orden = controles.OfType(Of DateTimePicker)().OrderBy(Function(d) d.Left).ToList()
                orden(0).Value = fechaCap
                orden(1).Value = fechaCap
                controles.OfType(Of Button)().First(Function(b) b.Text = "Buscar").PerformClick()
                Bombear(2500)
                Dim dtp = controles.OfType(Of DataGridView)().First()
                AVer(dtp.Columns.Contains("metodo_pago") AndAlso dtp.Columns.Contains("forma_pago"), "el grid trae las columnas Metodo y Forma de pago")
                AVer(controles.OfType(Of Button)().Any(Function(b) b.Text = "Cambiar cliente (F8)" AndAlso b.Visible), "tiene el boton Cambiar cliente (F8)")
                ' The fiscal panel is only constructed, never shown. Its control tree is inspected
                ' for the F8 button, and Using disposes it right after.
                Using panelFiscal As New ConsultaCfdiForm(Nothing)
                    AVer(TodosLosControles(panelFiscal).OfType(Of Button)().Any(Function(b) b.Text = "Cambiar cliente (F8)"), "Fiscal > Panel de facturas tiene Cambiar cliente (F8)")
                End Using
                ' La fila del documento a tocar va por su id, no por su
                ' posicion: tras salvar lo hecho la lista se reordena y la
                ' primera fila ya no seria esa.
                Dim emp As DataGridViewRow = Nothing
                ' Only rows bound to a DataRowView are examined. The first whose id column equals
                ' docCid is kept.
                For Each fila As DataGridViewRow In dtp.Rows
                    Dim dv = TryCast(fila.DataBoundItem, System.Data.DataRowView)
                    If dv IsNot Nothing AndAlso Convert.ToInt64(dv.Row("id")) = docCid Then
                        emp = fila : Exit For
                    End If
                Next
                AVer(emp IsNot Nothing, $"el documento {docCid} aparece en la lista")
                ' Scrolling brings that row into view so the screenshot shows it.
                dtp.FirstDisplayedScrollingRowIndex = emp.Index
                Escribir($"  INFO  antes: metodo {emp.Cells("metodo_pago").Value} · forma '{emp.Cells("forma_pago").Value}' · {emp.Cells("cliente").Value} · {emp.Cells("total").Value}")
                AVer(Not emp.Cells("metodo_pago").ReadOnly, "el combo de metodo del renglon se puede cambiar")
                GuardarPantalla(doc, "capturados-1-lista")
                ' Prueba el cambio a PUE que deja la forma por capturar.
                emp.Cells("metodo_pago").Value = "PUE"
                Bombear(800)
                AVer(Not emp.Cells("forma_pago").ReadOnly, "con PUE el combo de forma se puede cambiar")
                emp.Cells("forma_pago").Value = "01"
                Bombear(1200)
                ' Lo elegido llego al servidor.
                Dim esc = ClienteApi.ObtenerResumenTimbrado(docCid)
                AVer(esc.MetodoPago = "PUE" AndAlso esc.FormaPago = "01", $"lo elegido quedo en el servidor ({esc.MetodoPago} / {esc.FormaPago})")
                ' Se marca el renglón y, con 01, hay efectivo de más del tope
                ' y el botón lo cambia a "Facturar en partes".
                emp.Cells("seleccionado").Value = True
                dtp.CurrentCell = emp.Cells("cliente")
                Bombear(800)
                ' The button is located once by its Facturar prefix. The same instance is read
                ' again after the switch to 03, so the check follows its changing text rather than
                ' searching anew.
                Dim btn = controles.OfType(Of Button)().First(Function(b) b.Text.StartsWith("Facturar"))
                AVer(btn.Text.StartsWith("Facturar en partes"), $"con efectivo de mas del tope el boton dice '{btn.Text}'")
                GuardarPantalla(doc, "capturados-2-efectivo-partes")
                emp.Cells("forma_pago").Value = "03"
                Bombear(1200)
                AVer(btn.Text = "Facturar seleccionado", $"con 03 regresa a '{btn.Text}'")
                GuardarPantalla(doc, "capturados-3-transferencia")
                doc.Close()
            Catch excepcion As Exception
                ' This block logs the full exception text, stack included, instead of the Resumir
                ' summary most others use.
                Escribir($"  FALLA {excepcion.ToString()}")
                evaluaciones += 1
            Finally
                ' The reset sends an empty metodo and forma for docCid, and it runs whether the
                ' block passed, failed or threw. Any error during the reset is swallowed so it
                ' cannot replace the block's result.
                Try
                    ' Se regresa el documento tal como estaba para no
                    ' contaminar al catálogo de QA.
                    If docCid > 0 Then ClienteApi.CambiarFormaPagoCfdi(docCid, "", "")
                Catch
                End Try
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-resumen-timbrado", StringComparison.OrdinalIgnoreCase)) Then
            ' El resumen del CFDI cabe en 800x600 y el boton Timbrar sigue
            ' al metodo y a la forma de pago elegidos.
            Dim evaluaciones = 0
            Dim AVer = Sub(ok As Boolean, frase As String)
                           If ok Then
                               Escribir($"  OK    {frase}")
                           Else
                               evaluaciones += 1
                               Escribir($"  FALLA {frase}")
                           End If
                       End Sub
            Try
                Dim di As Integer = Array.FindIndex(args, Function(a) a.Equals("--documento", StringComparison.OrdinalIgnoreCase))
                ' docCid is not required to be positive. The check below only logs a failure, and
                ' the block still requests the summary for that id.
                Dim docCid As Long = If(di >= 0 AndAlso di + 1 < args.Length, CLng(args(di + 1)), 0L)
                AVer(docCid > 0, $"documento a revisar: {docCid}")
                Dim resumen = ClienteApi.ObtenerResumenTimbrado(docCid)
                Escribir($"  INFO  {resumen.TipoDocumento} {resumen.Folio} · {resumen.Cliente} {resumen.Rfc} · total {resumen.Total} · metodo {resumen.MetodoPago} · forma '{resumen.FormaPago}' ({resumen.FormaPagoOrigen})")
                Dim rt As New ResumenTimbradoForm(resumen)
                conocidas.Add(rt)
                rt.StartPosition = FormStartPosition.Manual
                rt.Location = New Point(0, 0)
                rt.Show()
                Bombear(1500)
                ' The form is placed at the screen origin. After layout it must be no wider than
                ' 800 and no taller than 600.
                AVer(rt.Width <= 800 AndAlso Not rt.Height > 600, $"cabe en 800x600 (mide {rt.Width}x{rt.Height})")

                Dim ctrls = TodosLosControles(rt).ToList()
                Dim btnTimbrar = ctrls.OfType(Of Button)().First(Function(b) b.Text.StartsWith("Timbrar"))
                ' The combos are told apart only by horizontal order: the leftmost is treated as
                ' the payment method and the next as the form of payment. A layout that swaps them
                ' breaks every later check.
                Dim cmbs = ctrls.OfType(Of ComboBox)().OrderBy(Function(c) c.Left).ToList()
                Dim cmbMetodo = cmbs(0), cmbForma = cmbs(1)

                ' 1) sin forma de pago no hay forma de timbrar.
                AVer(Not btnTimbrar.Enabled, "sin forma de pago, Timbrar esta apagado")
                GuardarPantalla(rt, "resumen-1-sin-forma")

                ' 2) con la forma elegida el boton dice "Timbrar PUE · 03".
                cmbForma.SelectedValue = "03"
                Bombear(400)
                AVer(btnTimbrar.Enabled AndAlso btnTimbrar.Text = "Timbrar PUE · 03", $"con 03 Timbrar se prende y dice '{btnTimbrar.Text}'")
                GuardarPantalla(rt, "resumen-2-transferencia")

                ' 3) PPD: la forma se apaga y el boton sigue disponible.
                cmbMetodo.SelectedIndex = 1
                Bombear(400)
                AVer(Not cmbForma.Enabled AndAlso btnTimbrar.Enabled AndAlso btnTimbrar.Text = "Timbrar PPD", $"con PPD la forma se apaga y Timbrar dice '{btnTimbrar.Text}'")
                GuardarPantalla(rt, "resumen-3-ppd")
                rt.Close()
            Catch excepcion As Exception
                Escribir($"  FALLA {excepcion.ToString()}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-reporte", StringComparison.OrdinalIgnoreCase)) Then
            ' El visor de reportes, modo QA: corre el reporte, lo fotografia
            ' y verifica que su grid traiga renglones; con --papel pulsa el
            ' boton Imprimir y comprueba que se generen las hojas en la
            ' carpeta de pruebas.
            Dim evaluaciones = 0
            Try
                ' Los avisos ("No hay nada que imprimir") se contestan como en los demas recorridos.
                vigilante = New System.Windows.Forms.Timer With {.Interval = 250}
                AddHandler vigilante.Tick, AddressOf VigilarVentanas
                vigilante.Start()
                Dim codigo = Argumento(args, "--codigo", "")
                ' Se escoge entre los reportes que el servidor tiene
                ' publicados, igual que hace el menu.
                Dim reporte = ClienteApi.ObtenerReportesDisponibles().FirstOrDefault(Function(r) r.Codigo = codigo)
                If reporte Is Nothing Then
                    Escribir($"  FALLA el reporte {codigo} no esta disponible")
                    evaluaciones += 1
                Else
                    Dim visor = New VisorReporteForm(reporte)
                    conocidas.Add(visor)
                    visor.Show()
                    Bombear(600)
                    Dim botones = BotonesDentro(visor)
                    Dim consultar = botones.FirstOrDefault(Function(b) b.Text = "Consultar")
                    If consultar IsNot Nothing Then consultar.PerformClick()
                    Bombear(2500)

                    Dim grid = TodosLosControles(visor).OfType(Of DataGridView)().FirstOrDefault()
                    ' A report with no grid counts as zero rows, and zero rows counts as one
                    ' failure.
                    Dim renglones As Integer = If(grid Is Nothing, 0, grid.Rows.Count)
                    Escribir($"  {If(renglones > 0, "OK   ", "FALLA")} {reporte.Nombre}: {renglones} renglones")
                    If renglones = 0 Then evaluaciones += 1
                    GuardarPantalla(visor, Argumento(args, "--foto", "reporte"))

                    If args.Any(Function(a) a.Equals("--papel", StringComparison.OrdinalIgnoreCase)) Then
                        ' QaPapelCarpeta sends the printed sheets to --imagenes, or to the temp
                        ' folder. The Finally clears it, so later printing in the same process is
                        ' not diverted.
                        modImpresionGrid.QaPapelCarpeta = Argumento(args, "--imagenes", System.IO.Path.GetTempPath())
                        Try
                            Dim imprimir = BotonesDentro(visor).FirstOrDefault(Function(x) x.Text = "Imprimir")
                            If imprimir Is Nothing Then
                                Escribir("  FALLA el visor no tiene boton Imprimir")
                                evaluaciones += 1
                            Else
                                ' The start time is taken just before the click. With papel-1.png
                                ' already in the folder from an earlier run and two sheets written
                                ' now, the count is 2.
                                Dim inicioPapel As DateTime = DateTime.Now
                                imprimir.PerformClick()
                                Bombear(1500)
                                ' This counts only the papel-*.png files in the folder written
                                ' since this print started.
                                Dim papeles As Integer = System.IO.Directory.GetFiles(modImpresionGrid.QaPapelCarpeta, "papel-*.png").Count(Function(f) System.IO.File.GetLastWriteTime(f) >= inicioPapel)
                                Escribir($"  {If(papeles > 0, "OK   ", "FALLA")} papel: {papeles} hojas en {modImpresionGrid.QaPapelCarpeta}")
                                If papeles = 0 Then evaluaciones += 1
                            End If
                        Finally
                            modImpresionGrid.QaPapelCarpeta = ""
                        End Try
                    End If

                    ' --mdi ANCHOxALTO: el reporte como hija de una ventana
                    ' MDI de ese tamano.
                    Dim mdi = Argumento(args, "--mdi", "")
                    If mdi <> "" Then
                        visor.Close()
                        ' --mdi 1024x768 splits on x into 1024 and 768 for the container size. A
                        ' malformed value makes CInt throw, which interrupts the block.
                        Dim medidaMosaico = mdi.Split("x"c)
                        Dim principal As New Form With {.IsMdiContainer = True, .Text = "QA principal",
                            .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0),
                            .Size = New Size(CInt(medidaMosaico(0)), CInt(medidaMosaico(1)))}
                        Using principal
                            ' The menu and a maximized Panel child put the container in a state
                            ' where a maximized child already exists before the report opens.
                            Dim menu As New MenuStrip
                            menu.Items.Add("Archivo")
                            principal.MainMenuStrip = menu
                            principal.Controls.Add(menu)
                            principal.Show()
                            Dim panel As New Form With {.Text = "Panel", .MdiParent = principal}
                            panel.Show()
                            panel.WindowState = FormWindowState.Maximized
                            Bombear(500)
                            ' Clearing TemaVisual.Traza here leaves only the entries produced
                            ' while opening and consulting the child, and those are logged below.
                            TemaVisual.Traza.Clear()
                            ' Se abre por donde la abre el menu, con sus pasadas por formulario.
                            Dim hija = New VisorReporteForm(reporte)
                            SesionUI.AbrirFormularioConPermiso(reporte.Permiso, hija, principal)
                            Bombear(800)
                            Dim consultarM = BotonesDentro(hija).FirstOrDefault(Function(b) b.Text = "Consultar")
                            If consultarM IsNot Nothing Then consultarM.PerformClick()
                            Bombear(2500)
                            For Each t In TemaVisual.Traza
                                Escribir($"   traza {t}")
                            Next
                            ' The child's window state, client size and scroll canvas are logged,
                            ' along with the bounds, anchor, dock and visibility of each direct
                            ' control, to explain a misplaced button.
                            Escribir($"   hija {hija.WindowState} cliente={hija.ClientSize} autoscroll={hija.AutoScroll} lienzo={hija.AutoScrollMinSize}")
                            For Each c As Control In hija.Controls
                                Escribir($"   control {c.GetType().Name} '{c.Text}' {c.Bounds} anchor={c.Anchor} dock={c.Dock} visible={c.Visible}")
                            Next
                            ' Que los tres botones finales sigan a la vista
                            ' dentro del cliente MDI.
                            For Each rotulo In New String() {"Imprimir", "Excel", "PDF"}
                                Dim nombre = rotulo
                                Dim boton = BotonesDentro(hija).FirstOrDefault(Function(x) x.Text = nombre)
                                Dim clienteMdi = principal.Controls.OfType(Of MdiClient)().First()
                                ' A button is in view only when its whole screen rectangle lies
                                ' inside the MdiClient's screen client area, so a button cut off
                                ' by one pixel fails. The log also gives its position in the
                                ' child's client coordinates.
                                Dim alVer = boton IsNot Nothing AndAlso clienteMdi.RectangleToScreen(clienteMdi.ClientRectangle).Contains(boton.RectangleToScreen(boton.ClientRectangle))
                                Escribir($"  {If(alVer, "OK   ", "FALLA")} {nombre} {If(boton Is Nothing, "no existe", "a la vista: " & alVer.ToString() & " en " & hija.RectangleToClient(boton.RectangleToScreen(boton.ClientRectangle)).ToString())} en {mdi}")
                                If Not alVer Then evaluaciones += 1
                            Next
                            GuardarPantalla(principal, Argumento(args, "--foto", "reporte") & "-mdi-" & mdi)
                            ' The MDI children are closed before Using disposes the container.
                            For Each ventana In principal.MdiChildren
                                ventana.Close()
                            Next
                        End Using
                    End If
                End If
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-cliente-caja", StringComparison.OrdinalIgnoreCase)) Then
            ' El alta rapida del cliente y su cedula fiscal.
            Dim evaluaciones = 0
            Dim AVer = Sub(ok As Boolean, frase As String)
                           If ok Then
                               Escribir($"  OK    {frase}")
                           Else
                               evaluaciones += 1
                               Escribir($"  FALLA {frase}")
                           End If
                       End Sub
            Try
                ' El alta rapida del cliente: la lista de precios se escoge
                ' con botones solo si el usuario tiene el permiso.
                Dim alta = New AltaClienteTactilForm()
                conocidas.Add(alta)
                alta.Show()
                Bombear(1200)
                ' Only RadioButtons inside FlowLayoutPanels placed directly on the form are
                ' counted.
                Dim botonesLista = alta.Controls.OfType(Of FlowLayoutPanel)() _
                    .SelectMany(Function(p) p.Controls.OfType(Of RadioButton)()).Count()
                ' The count and the permission are compared as Booleans, (botonesLista > 0) =
                ' permission. No buttons without the permission passes just as buttons with it do,
                ' and any mismatch fails.
                AVer(botonesLista > 0 = Sesion.TienePermiso("posClienteListaPrecio"), $"alta rapida: {botonesLista} botones de lista (permiso de lista: {Sesion.TienePermiso("posClienteListaPrecio")})")
                GuardarImagen(alta, "cliente_alta")
                alta.Close()

                ' La cedula fiscal abre con el RFC guardado; al tocar una
                ' lista se asigna en el servidor y al final se le regresa al
                ' cliente su lista original.
                Dim cid As Integer = CInt(Val(Argumento(args, "--cliente-id", "0")))
                Dim datos = ClienteApi.ObtenerClienteDetalle(cid)
                AVer(datos.Rows.Count = 1, $"cliente {cid} existe")
                If datos.Rows.Count = 1 Then
                    ' A null lista_precio_id is kept as 0, which later means there is no list to
                    ' restore.
                    Dim listaOriginal As Integer = If(IsDBNull(datos.Rows(0)("lista_precio_id")), 0, Convert.ToInt32(datos.Rows(0)("lista_precio_id")))
                    Dim cedula = New CedulaFiscalClienteForm(cid, datos.Rows(0)("nombre").ToString())
                    conocidas.Add(cedula)
                    cedula.Show()
                    Bombear(1500)
                    ' The first TextBox placed directly on the cedula is taken as the RFC box.
                    Dim rfc = cedula.Controls.OfType(Of TextBox)().FirstOrDefault()
                    AVer(rfc IsNot Nothing AndAlso rfc.Text = datos.Rows(0)("rfc").ToString(), $"la cedula abre con el RFC guardado: {rfc?.Text}")
                    ' El boton Validar en el SAT depende del permiso.
                    AVer(BotonesDentro(cedula).Any(Function(b) b.Text.StartsWith("Validar en el SAT") AndAlso b.Visible) = (Sesion.TienePermiso("posClienteValidarSat") OrElse Sesion.TienePermiso("posClientes")), "boton Validar en el SAT segun el permiso")
                    Dim botonesListas = cedula.Controls.OfType(Of FlowLayoutPanel)() _
                        .SelectMany(Function(p) p.Controls.OfType(Of Button)()).ToList()
                    AVer(botonesListas.Count > 0, $"cedula: {botonesListas.Count} botones de lista")
                    GuardarPantalla(cedula, "cliente_cedula")
                    ' The click uses the first list button whose Tag differs from the client's
                    ' current list, so it always makes a real change. Each Tag must convert with
                    ' CInt.
                    Dim boton = botonesListas.FirstOrDefault(Function(b) CInt(b.Tag) <> listaOriginal)
                    If boton IsNot Nothing Then
                        Dim indice As Integer = CInt(boton.Tag)
                        boton.PerformClick()
                        Bombear(1200)
                        ' La lista se asigna al instante en el servidor.
                        Dim enServidor = ClienteApi.ObtenerClienteDetalle(cid).Rows(0)("lista_precio_id")
                        AVer(Not IsDBNull(enServidor) AndAlso Convert.ToInt32(enServidor) = indice, $"tocar '{boton.Text}' asigna la lista en el servidor")
                        AVer(cedula.ListaCambiada, "la cedula avisa a la venta que la lista cambio")
                        GuardarImagen(cedula, "cliente_cedula_lista")
                        ' Se le devuelve la lista que tenia el cliente.
                        If listaOriginal > 0 Then ClienteApi.AsignarListaPrecioCliente(cid, listaOriginal)
                        AVer(Convert.ToInt32(ClienteApi.ObtenerClienteDetalle(cid).Rows(0)("lista_precio_id")) = listaOriginal OrElse listaOriginal = 0, "la lista original quedo de vuelta")
                    End If
                    cedula.Close()
                End If
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-prestamos-ajustar", StringComparison.OrdinalIgnoreCase)) Then
            ' El aviso de prestamos por ajustar: sale al entrar y se recorren sus botones.
            Dim evaluaciones = 0
            Try
                evaluaciones = CorrerAvisosPorAjustar()
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-corte-reabierto", StringComparison.OrdinalIgnoreCase)) Then
            ' El aviso del corte de caja reabierto y las pantallas de aviso del corte.
            Dim evaluaciones = 0
            Try
                evaluaciones = CorrerPantallasDeAviso()
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-traspaso", StringComparison.OrdinalIgnoreCase)) Then
            ' Los traspasos: las pantallas de enviar y recibir, los paneles
            ' por origen y el menu en tres grupos.
            Dim evaluaciones = 0
            Try
                ' Cada pantalla de traspaso se abre, se comprueba que muestre
                ' sus frases y se fotografia.
                Dim palabras = Sub(origen As Form, nombreFoto As String, frases As String())
                                   origen.Show()
                                   Bombear(2000)
                                   Dim textos = TodosLosControles(origen).Select(Function(c) c.Text).ToList()
                                   For Each frase In frases
                                       Dim buscada = frase
                                       Dim aparece = textos.Any(Function(t) t.Contains(buscada))
                                       Escribir($"  {If(aparece, "OK   ", "FALLA")} {nombreFoto}: se lee '{buscada}'")
                                       If Not aparece Then evaluaciones += 1
                                   Next
                                   GuardarPantalla(origen, nombreFoto)
                               End Sub

                ' Each traspaso form runs only when its id flag is above zero, so a run without
                ' --solicitud or --surtido checks just the panels and the menu.
                Dim solSolicitud As Long = CLng(Val(Argumento(args, "--solicitud", "0")))
                If solSolicitud > 0 Then
                    Dim surtir = New SurtirTraspasoForm(True, solSolicitud, Argumento(args, "--etiqueta", ""))
                    conocidas.Add(surtir)
                    palabras.Invoke(surtir, "traspaso-enviar", {"Tenemos todo", "No tenemos todo", "Vas a enviar"})
                End If
                Dim solEnvio As Long = CLng(Val(Argumento(args, "--surtido", "0")))
                If solEnvio > 0 Then
                    Dim recibir = New RecepcionTraspasoForm(True, solEnvio, Argumento(args, "--etiqueta-envio", ""))
                    conocidas.Add(recibir)
                    palabras.Invoke(recibir, "traspaso-recibir", {"Te enviaron todo", "No te enviaron todo"})
                End If

                ' Un panel por cada origen.
                For Each origen In {"SOLICITUD", "ENVIO"}
                    Dim panel = New TraspasosPanelForm(origen)
                    conocidas.Add(panel)
                    panel.Show()
                    Bombear(2000)
                    Dim grid = panel.Controls.OfType(Of DataGridView)().FirstOrDefault()
                    ' Every row must have an estado cell; a grid without that column throws and
                    ' interrupts the block.
                    Dim estados As List(Of String) = If(grid Is Nothing, New List(Of String)(), grid.Rows.Cast(Of DataGridViewRow)().Select(Function(rw) Convert.ToString(rw.Cells("estado").Value)).ToList())
                    ' A panel passes only with at least one row and a non-empty estado on every
                    ' row. The log shows at most five distinct states.
                    Dim llena As Boolean = estados.Count > 0 AndAlso estados.All(Function(e) e <> "")
                    Escribir($"  {If(llena, "OK   ", "FALLA")} panel {origen}: {estados.Count} renglones; estados: {String.Join(", ", estados.Distinct().Take(5))}")
                    If Not llena Then evaluaciones += 1
                    GuardarPantalla(panel, "traspaso-panel-" & origen.ToLower())
                Next

                ' El menu de traspasos se reparte en tres grupos.
                Dim menu = New TraspasosCajaForm(New List(Of String) From {"PANEL", "PEDIR", "ENVIAR", "RECIBIR", "DEVOLVER", "CONSULTA"})
                conocidas.Add(menu)
                menu.Show()
                Bombear(800)
                Dim letreros = menu.Controls.OfType(Of Label)().Select(Function(l) l.Text).ToList()
                Dim quepa = letreros.Any(Function(t) t.StartsWith("SOLICITUD")) AndAlso letreros.Any(Function(t) t.StartsWith("PEDIDOS")) AndAlso letreros.Any(Function(t) t.StartsWith("ENVIOS"))
                Escribir($"  {If(quepa, "OK   ", "FALLA")} menu de traspasos en tres grupos: {String.Join(" | ", letreros)}")
                If Not quepa Then evaluaciones += 1
                GuardarPantalla(menu, "traspaso-menu")
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        ' BeginInvoke queues the click so it runs once Application.Run has started the form's
        ' message loop. Run then blocks until the form is closed by hand, and the block returns 0
        ' without checks.
        If args.Any(Function(a) a.Equals("--abrir-cliente-sat", StringComparison.OrdinalIgnoreCase)) Then
            ' Escenario de desarrollo: la ficha de cliente se abre y se pulsa
            ' "Validar en el SAT".
            Dim ficha = New ClientesForm(Nothing)
            ficha.Show()
            ficha.BeginInvoke(New Action(Sub()
                                             Dim validar = BotonesDentro(ficha).FirstOrDefault(Function(b) b.Text.StartsWith("Validar en el SAT"))
                                             If validar IsNot Nothing Then validar.PerformClick()
                                         End Sub))
            Application.Run(ficha)
            escritor.Dispose()
            Return 0
        End If

        If args.Any(Function(a) a.Equals("--qa-constancia", StringComparison.OrdinalIgnoreCase)) Then
            ' La validacion en el SAT con el vigilante de ventanas prendido
            ' (con --contestar-si responde "Si" a los modales): se anota lo
            ' que paso y se fotografia la ultima ventana.
            Dim evaluaciones = 0
            Try
                ' contestarSi is a module field. With it set, the wait after queuing the step
                ' grows from 8 to 22 seconds.
                contestarSi = args.Any(Function(a) a.Equals("--contestar-si", StringComparison.OrdinalIgnoreCase))
                vigilante = New System.Windows.Forms.Timer With {.Interval = 250}
                AddHandler vigilante.Tick, AddressOf VigilarVentanas
                vigilante.Start()
                Dim ficha = New ClientesForm(Nothing)
                conocidas.Add(ficha)
                ficha.Show()
                Bombear(1500)
                ' Con --pdf se lee esa constancia; si no, se capturan --rfc, --razon, --direccion,
                ' --colonia y --cp y se valida en el SAT.
                ficha.BeginInvoke(If(Argumento(args, "--pdf", "") <> "", LecturaDeConstancia(ficha, args), CapturaDeCliente(ficha, args)))
                Bombear(If(contestarSi, 22000, 8000))
                Escribir($"  Estado: {ficha.QaEstado()}")
                For Each li In eventosDelPaso
                    Escribir($"  evento: {li}")
                Next
                For Each li In erroresDelPaso
                    Escribir($"  error: {li}")
                Next
                Dim aquiYAhora = Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).Select(Function(x) x.GetType().Name).ToList()
                Escribir($"  Ventanas abiertas al final: {String.Join(", ", aquiYAhora)}")
                ' A result is required only with --contestar-si. Then the captcha form must either
                ' be open at the end or be recorded among the step's events as opened.
                If contestarSi AndAlso Not aquiYAhora.Contains("ValidarSatCaptchaForm") AndAlso Not eventosDelPaso.Any(Function(x) x.Contains("abrio ValidarSatCaptchaForm")) Then
                    Escribir("  FALLA no se abrio la validacion del SAT")
                    evaluaciones += 1
                End If
                ' The last visible open form, whichever it is, is photographed under the --foto
                ' name.
                Dim constancia = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Visible)
                If constancia IsNot Nothing Then GuardarPantalla(constancia, Argumento(args, "--foto", "constancia"))
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-tactil-hermana", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                Dim clienteHermanaId As Integer = CInt(Val(Argumento(args, "--cliente-id", "0")))
                Dim articuloId As Integer = CInt(Val(Argumento(args, "--articulo-id", "0")))
                ' Prices are parsed with the invariant culture. --precio-costo 12.50 gives 12.50,
                ' while 12,50 reads the comma as a group separator and gives 1250.
                Dim costoEsperado As Decimal = Decimal.Parse(Argumento(args, "--precio-costo", "0"), System.Globalization.CultureInfo.InvariantCulture)
                Dim precioVentaEsperado As Decimal = Decimal.Parse(Argumento(args, "--precio-lista", "0"), System.Globalization.CultureInfo.InvariantCulture)
                Dim venta As New VentaTactilForm
                conocidas.Add(venta)
                venta.Show()
                Bombear(2500)
                ' The warehouse from --almacen-id, default 1, is chosen before the article is
                ' added with quantity 2.
                venta.QaUsarAlmacen(CInt(Val(Argumento(args, "--almacen-id", "1"))))
                venta.QaAgregar(articuloId, 2D)
                Bombear(1500)
                ' QaCarrito pairs an article id (Item1) with its line price (Item2). The first
                ' pair for articuloId is read again after each client change.
                Dim renglonPublico = venta.QaCarrito().FirstOrDefault(Function(r) r.Item1 = articuloId).Item2
                ' Prices are compared with a 0.01 tolerance: 99.995 against an expected 100.00
                ' differs by 0.005 and passes.
                Dim sePuso = Math.Abs(renglonPublico - precioVentaEsperado) < 0.01D
                Escribir($"  {If(sePuso, "OK   ", "FALLA")} con Publico en general el renglon va a LISTA: {renglonPublico} (esperado {precioVentaEsperado})")
                If Not sePuso Then evaluaciones += 1
                GuardarPantalla(venta, "tactil-publico")
                ' Setting the sister-company client should move the line to cost, and clearing it
                ' with Nothing later should restore the list price. That gives three price checks
                ' and one caption check.
                venta.QaFijarCliente(clienteHermanaId, "Empresa hermana")
                Bombear(2000)
                Dim renglonHermana = venta.QaCarrito().FirstOrDefault(Function(r) r.Item1 = articuloId).Item2
                Dim seCobro = Math.Abs(renglonHermana - costoEsperado) < 0.01D
                Escribir($"  {If(seCobro, "OK   ", "FALLA")} con la hermana el renglon va AL COSTO con impuestos: {renglonHermana} (esperado {costoEsperado})")
                If Not seCobro Then evaluaciones += 1
                Dim seNombro = venta.QaTextoCliente.Contains("AL COSTO")
                Escribir($"  {If(seNombro, "OK   ", "FALLA")} el boton de cliente lo dice: '{venta.QaTextoCliente}'")
                If Not seNombro Then evaluaciones += 1
                GuardarPantalla(venta, "tactil-hermana")
                venta.QaFijarCliente(Nothing, "")
                Bombear(1500)
                Dim renglonPublicoDeVuelta = venta.QaCarrito().FirstOrDefault(Function(r) r.Item1 = articuloId).Item2
                Dim quitoHermana = Math.Abs(renglonPublicoDeVuelta - precioVentaEsperado) < 0.01D
                Escribir($"  {If(quitoHermana, "OK   ", "FALLA")} al quitar el cliente regresa a LISTA: {renglonPublicoDeVuelta} (esperado {precioVentaEsperado})")
                If Not quitoHermana Then evaluaciones += 1
                GuardarPantalla(venta, "tactil-sin-cliente")
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-venta-hermana", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                Dim formatoQa As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
                Dim ventaHermana As Decimal = Decimal.Parse(Argumento(args, "--total-esperado", "0"), formatoQa)
                Dim ventaClasica As New VentaForm
                conocidas.Add(ventaClasica)
                ventaClasica.Show()
                Bombear(3000)
                ' The ticket is reopened on the server with the session user and the
                ' --caja-sesion-id and --almacen-id values, and the returned data is loaded into
                ' the classic form.
                Dim retomado = ClienteApi.RetomarTicketAbierto(CLng(Val(Argumento(args, "--ticket-id", "0"))), New RetomarTicketRequestDTO With {
                    .CajaSesionId = CLng(Val(Argumento(args, "--caja-sesion-id", "0"))), .UsuarioId = Sesion.UsuarioActualID, .AlmacenId = CInt(Val(Argumento(args, "--almacen-id", "1")))})
                ventaClasica.QaRetomar(retomado)
                Bombear(2500)
                ' The total text loses its commas and is parsed with the invariant culture, so
                ' 1,234.50 becomes 1234.50. The tolerance against --total-esperado is 0.5.
                Dim ventaDetalleHermana = Decimal.Parse(ventaClasica.QaTotalTexto.Replace(",", ""), formatoQa)
                Dim seRetoma = Math.Abs(ventaDetalleHermana - ventaHermana) <= 0.5D
                Escribir($"  {If(seRetoma, "OK   ", "FALLA")} el POS clasico muestra {ventaDetalleHermana} con {ventaClasica.QaRenglones} renglones (esperado {ventaHermana})")
                If Not seRetoma Then evaluaciones += 1
                ' This line is informative and always OK.
                Escribir($"  OK    renglones (precio/importe): {ventaClasica.QaImportes}")
                GuardarPantalla(ventaClasica, "venta-hermana-clasica")
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-estado-cuenta", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                ' evento is true with --proveedor and selects the supplier variant of each form
                ' below; otherwise the client variants are used.
                Dim evento = args.Any(Function(a) a.Equals("--proveedor", StringComparison.OrdinalIgnoreCase))
                Dim entidadId As Integer = CInt(Val(Argumento(args, "--entidad-id", "1")))
                Dim estadoCuenta As New EstadoCuentaTerceroForm(evento, entidadId)
                conocidas.Add(estadoCuenta)
                estadoCuenta.Show()
                Bombear(3000)
                ' The first visible grid in the tree is taken as the history. Without one, every
                ' count reads zero.
                Dim historial = TodosLosControles(estadoCuenta).OfType(Of DataGridView)().FirstOrDefault(Function(g) g.Visible)
                Dim hayRenglones As Integer = If(historial Is Nothing, 0, historial.Rows.Count)
                Escribir($"  {If(hayRenglones > 0, "OK   ", "FALLA")} el Historial trae {hayRenglones} renglones")
                If hayRenglones = 0 Then evaluaciones += 1
                GuardarPantalla(estadoCuenta, "historial")
                Dim soloConSaldo = TodosLosControles(estadoCuenta).OfType(Of CheckBox)().FirstOrDefault(Function(c) c.Text.StartsWith("Solo con saldo", StringComparison.OrdinalIgnoreCase))
                If soloConSaldo Is Nothing Then
                    Escribir("  FALLA no hay casilla Solo con saldo")
                    evaluaciones += 1
                Else
                    ' The count after filtering is only logged; it is not compared with the
                    ' earlier one.
                    soloConSaldo.Checked = True
                    Bombear(2500)
                    Dim todas As Integer = If(historial Is Nothing, 0, historial.Rows.Count)
                    Escribir($"  OK    con 'Solo con saldo' quedan {todas} renglones (antes {hayRenglones})")
                    GuardarPantalla(estadoCuenta, "historial-solo-saldo")
                End If
                ' Reimprimir: sin renglon elegido los botones estan apagados;
                ' al elegir uno, Imprimir carta se prende y el ticket solo se
                ' ve si el renglon no es un DOCUMENTO.
                If historial IsNot Nothing AndAlso historial.Rows.Count > 0 Then
                    Dim reimprimir = TodosLosControles(estadoCuenta).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "Imprimir carta")
                    Dim reimprimirTicket = TodosLosControles(estadoCuenta).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "Reimprimir ticket")
                    ' With no row selected, both buttons must exist and Imprimir carta must be
                    ' disabled. The ticket button's state is not part of this check.
                    Dim nombraPapel = reimprimir IsNot Nothing AndAlso reimprimirTicket IsNot Nothing AndAlso Not reimprimir.Enabled
                    Escribir($"  {If(nombraPapel, "OK   ", "FALLA")} sin renglon elegido, Reimprimir/Imprimir carta existen y estan apagados")
                    If Not nombraPapel Then evaluaciones += 1
                    historial.ClearSelection()
                    historial.Rows(0).Selected = True
                    Bombear(300)
                    Dim elegido As String = Convert.ToString(historial.Rows(0).Cells("papel").Value)
                    ' After the first row is selected, Imprimir carta must be enabled. The ticket
                    ' button must be visible exactly when the papel cell is not DOCUMENTO.
                    Dim eligeBien = reimprimir IsNot Nothing AndAlso reimprimir.Enabled AndAlso reimprimirTicket IsNot Nothing AndAlso reimprimirTicket.Visible = (elegido <> "DOCUMENTO")
                    Escribir($"  {If(eligeBien, "OK   ", "FALLA")} con el renglon {historial.Rows(0).Cells("folio").Value} ({elegido}) Imprimir carta prendido, ticket visible={reimprimirTicket?.Visible}")
                    If Not eligeBien Then evaluaciones += 1
                    GuardarPantalla(estadoCuenta, "historial-reimprimir")
                End If
                ' El cargo y el cobro (o el pago al proveedor): el boton
                ' "← Regresar" debe verse sin encimarse con otro control y
                ' cerrar la ventana.
                For Each planta In {CType(New CargoForm(If(evento, FamiliaCobranza.Proveedor, FamiliaCobranza.Cliente), entidadId), Form),
                                    If(evento, CType(New PagoProveedorForm(entidadId, Nothing), Form), CType(New CobranzaForm(entidadId, Nothing), Form))}
                    ' Two forms are checked in turn: first the charge form for the family chosen
                    ' by evento, then the supplier payment form or the client collection form.
                    Dim boton As Button = Nothing
                    conocidas.Add(planta)
                    planta.Show()
                    Bombear(2000)
                    boton = TodosLosControles(planta).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "← Regresar")
                    ' Overlap counts only visible siblings under the same parent whose bounds
                    ' intersect the button's. A control elsewhere in the tree cannot fail it.
                    Dim seEncima = boton IsNot Nothing AndAlso TodosLosControles(planta).Any(Function(c) c IsNot boton AndAlso c.Visible AndAlso c.Parent Is boton.Parent AndAlso c.Bounds.IntersectsWith(boton.Bounds))
                    Dim vivenArriba = boton IsNot Nothing AndAlso boton.Visible AndAlso Not seEncima
                    Escribir($"  {If(vivenArriba, "OK   ", "FALLA")} {planta.Text}: '← Regresar' visible fuera del MDI y sin encimarse")
                    If Not vivenArriba Then evaluaciones += 1
                    ' En el cargo, Imprimir carta se prende solo al elegir un
                    ' renglon de la deuda.
                    If TypeOf planta Is CargoForm Then
                        ' Only the charge form has this extra check, and it needs at least one
                        ' debt row. With none, papelListo stays False and the check fails.
                        Dim detalle = TodosLosControles(planta).OfType(Of DataGridView)().FirstOrDefault()
                        Dim botonPapel = TodosLosControles(planta).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = "Imprimir carta")
                        Dim sinPapelSinRenglon = botonPapel IsNot Nothing AndAlso Not botonPapel.Enabled
                        Dim papelListo As Boolean = False
                        If detalle IsNot Nothing AndAlso detalle.Rows.Count > 0 Then
                            detalle.Rows(0).Selected = True
                            Bombear(300)
                            papelListo = botonPapel IsNot Nothing AndAlso botonPapel.Enabled
                        End If
                        Dim bienEnPapel = sinPapelSinRenglon AndAlso papelListo
                        Escribir($"  {If(bienEnPapel, "OK   ", "FALLA")} Agregar cargo: Imprimir carta apagado sin renglon y prendido al elegir uno ({detalle?.Rows.Count} en la deuda)")
                        If Not bienEnPapel Then evaluaciones += 1
                    End If
                    GuardarPantalla(planta, "regresar-" & planta.GetType().Name)
                    If boton IsNot Nothing Then boton.PerformClick()
                    Bombear(500)
                    ' A form counts as closed when it is disposed or merely hidden after the
                    ' click.
                    Escribir($"  {If(planta.IsDisposed OrElse Not planta.Visible, "OK   ", "FALLA")} {planta.GetType().Name}: '← Regresar' la cierra")
                    If Not planta.IsDisposed AndAlso planta.Visible Then evaluaciones += 1
                Next
                ' Regresar en una ventana MDI: desde el estado de cuenta se
                ' regresa al catalogo de clientes, y en el catalogo ya no hay
                ' a donde regresar.
                Dim maqueta = New Form With {.IsMdiContainer = True, .Text = "QA principal", .Size = New Size(1300, 800)}
                Using maqueta
                    Dim menu = New MenuStrip
                    Dim flecha = Navegacion.CrearBoton(maqueta)
                    menu.Items.Add(flecha)
                    maqueta.MainMenuStrip = menu
                    maqueta.Controls.Add(menu)
                    maqueta.Show()
                    Dim catalogo = New CatalogoClientesForm
                    SesionUI.AbrirFormularioConPermiso("posCatalogoClientes", catalogo, maqueta)
                    Bombear(1500)
                    Dim estado = New EstadoCuentaClienteForm(entidadId)
                    SesionUI.AbrirFormularioConPermiso("cxcEstadoCuenta", estado, maqueta)
                    Bombear(2000)
                    ' The arrow must be visible and its text must contain the catalog's title.
                    Dim ofreceRegresar = flecha.Visible AndAlso flecha.Text.Contains(catalogo.Text)
                    Escribir($"  {If(ofreceRegresar, "OK   ", "FALLA")} desde el estado de cuenta se ofrece '{flecha.Text}'")
                    If Not ofreceRegresar Then evaluaciones += 1
                    GuardarPantalla(maqueta, "regresar")
                    flecha.PerformClick()
                    Bombear(1000)
                    ' After the click, the statement must be disposed and the catalog must be the
                    ' active child. The arrow must then be hidden.
                    Dim cerroEstado = estado.IsDisposed AndAlso maqueta.ActiveMdiChild Is catalogo
                    Escribir($"  {If(cerroEstado, "OK   ", "FALLA")} Regresar cierra el estado de cuenta y deja activo el catalogo de clientes")
                    If Not cerroEstado Then evaluaciones += 1
                    Dim yaSinRegreso = Not flecha.Visible
                    Escribir($"  {If(yaSinRegreso, "OK   ", "FALLA")} en el catalogo (abierto desde el menu) ya no hay a donde regresar")
                    If Not yaSinRegreso Then evaluaciones += 1
                    For Each ventana In maqueta.MdiChildren
                        ventana.Close()
                    Next
                End Using
                ' Con --caja-id se fotografia el detalle de la caja.
                Dim cajaId As Integer = CInt(Val(Argumento(args, "--caja-id", "0")))
                If cajaId > 0 Then
                    Dim turno = New RutaCajaDetalleForm(cajaId, "caja " & cajaId)
                    conocidas.Add(turno)
                    turno.Show()
                    Bombear(2500)
                    GuardarPantalla(turno, "ruta-caja")
                End If
                ' Con --repo-id se fotografia el libro del repositorio con
                ' su barra de filtros.
                Dim repoId As Integer = CInt(Val(Argumento(args, "--repo-id", "0")))
                If repoId > 0 Then
                    Dim libro = New LibroRepositorioForm(repoId, "repositorio")
                    conocidas.Add(libro)
                    libro.Show()
                    Bombear(2500)
                    GuardarPantalla(libro, "libro-filtros")
                End If
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-libro-salida", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                ' --repo-id defaults to 2 here, whereas in the estado-cuenta block a 0 skips the
                ' book.
                Dim repoId As Integer = CInt(Val(Argumento(args, "--repo-id", "2")))
                Dim libro = New LibroRepositorioForm(repoId, "repositorio")
                conocidas.Add(libro)
                libro.Show()
                Bombear(2500)
                GuardarPantalla(libro, "libro")
                If args.Any(Function(a) a.Equals("--imprimir", StringComparison.OrdinalIgnoreCase)) Then
                    Dim imprimio As Boolean
                    ' The concept filter is the first ComboBox whose items include Pago a
                    ' proveedor. When none exists, the filtered screenshot shows the unfiltered
                    ' book.
                    Dim concepto = TodosLosControles(libro).OfType(Of ComboBox)().FirstOrDefault(Function(c) c.Items.Contains("Pago a proveedor"))
                    If concepto IsNot Nothing Then concepto.SelectedItem = "Pago a proveedor"
                    Bombear(800)
                    GuardarPantalla(libro, "libro-filtrado")
                    imprimio = False
                    ' This local timer shadows the module's vigilante and only looks for an open
                    ' PrintPreviewDialog. It photographs the preview, sets imprimio and closes it.
                    Dim vigilante As New System.Windows.Forms.Timer With {.Interval = 2500}
                    AddHandler vigilante.Tick, Sub(remitente, e)
                                                   Dim vista = Application.OpenForms.OfType(Of PrintPreviewDialog)().FirstOrDefault()
                                                   If vista Is Nothing Then Return
                                                   GuardarPantalla(vista, "libro-vista-previa")
                                                   imprimio = True
                                                   vista.Close()
                                               End Sub
                    vigilante.Start()
                    Dim imprimir = BotonesDentro(libro).FirstOrDefault(Function(b) b.Text = "Imprimir")
                    Dim pista As String = If(imprimir Is Nothing, "no esta", $"enabled={imprimir.Enabled} visible={imprimir.Visible}")
                    Escribir($"  (traza) boton Imprimir: {pista}; filas={TodosLosControles(libro).OfType(Of DataGridView)().Sum(Function(d) d.Rows.Count)}")
                    If imprimir Is Nothing Then
                        Escribir("  FALLA el libro no trae el boton Imprimir")
                        evaluaciones += 1
                    Else
                        imprimir.PerformClick()
                    End If
                    ' The timer can tick only while the click is still processing messages, for
                    ' example inside a modal preview. imprimio is read as soon as PerformClick
                    ' returns.
                    vigilante.Stop()
                    Escribir($"  {If(imprimio, "OK   ", "FALLA")} la vista previa de impresion se abrio y se fotografio")
                    If Not imprimio Then evaluaciones += 1
                    Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
                    ' The --imprimir branch writes its own footer and returns here, so the common
                    ' footer after the Try is skipped.
                    escritor.Dispose()
                    Return If(evaluaciones > 0, 1, 0)
                Else
                    Dim intentos = 0
                    Dim seMostro = False
                    Dim seguro As New System.Windows.Forms.Timer With {.Interval = 800}
                    AddHandler seguro.Tick, Sub(remitente, e)
                                                ' Without a new dialog, the timer stops itself on
                                                ' its eleventh tick, about 8.8 seconds at 800 ms. A
                                                ' dialog found earlier is photographed and closed.
                                                intentos += 1
                                                Dim dialogo = Form.ActiveForm
                                                If dialogo IsNot Nothing AndAlso Not conocidas.Contains(dialogo) Then
                                                    GuardarPantalla(dialogo, "libro-salida")
                                                    seMostro = True
                                                    dialogo.Close()
                                                ElseIf intentos > 10 Then
                                                    seguro.Stop()
                                                End If
                                            End Sub
                    seguro.Start()
                    Dim imprimir = BotonesDentro(libro).FirstOrDefault(Function(b) b.Text = "Salida")
                    If imprimir Is Nothing Then
                        Escribir("  FALLA el libro no trae el boton Salida")
                        evaluaciones += 1
                    Else
                        imprimir.PerformClick()
                    End If
                    seguro.Stop()
                    Escribir($"  {If(seMostro, "OK   ", "FALLA")} el dialogo de Salida se abrio y se fotografio")
                    If Not seMostro Then evaluaciones += 1
                End If
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-cierre-fondo", StringComparison.OrdinalIgnoreCase)) Then
            ' El corte de caja de un turno abierto: cada ventana que aparece
            ' se fotografia una vez.
            Dim evaluaciones = 0
            Try
                Dim sesionId As Long = CLng(Val(Argumento(args, "--sesion-id", "0")))
                ' The turno must be open in the user's main branch with the exact --sesion-id.
                ' Otherwise one failure is logged and no cut form opens.
                Dim turno = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID).FirstOrDefault(Function(p) p.Id = sesionId)
                If turno Is Nothing Then
                    Escribir($"  FALLA no hay turno abierto {sesionId} en la sucursal del usuario")
                    evaluaciones += 1
                Else
                    Dim capturas = 0
                    Dim tomadas As New HashSet(Of String)
                    Dim vigilante As New System.Windows.Forms.Timer With {.Interval = 900}
                    AddHandler vigilante.Tick, Sub(remitente, e)
                                                   For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                                                       ' The key is type name plus title, so a window is
                                                       ' photographed once per distinct title. The same
                                                       ' dialog type reopened with another title gets a new
                                                       ' corte-N picture.
                                                       If tomadas.Add(ventana.GetType().Name & "|" & ventana.Text) Then
                                                           capturas += 1
                                                           GuardarPantalla(ventana, "corte-" & capturas)
                                                       End If
                                                   Next
                                                   ' Then its questions ("Fondo del turno") are answered as in the other walks.
                                                   VigilarVentanas(remitente, e)
                                               End Sub
                    vigilante.Start()
                    ' The cut form is shown and given six seconds, closed if still visible, and
                    ' disposed by Using. The number of pictures then decides the check.
                    Using corte As New CajaCierreForm(turno, False)
                        conocidas.Add(corte)
                        corte.Show()
                        Bombear(6000)
                        If corte.Visible Then corte.Close()
                    End Using
                    vigilante.Stop()
                    ' The windows this walk saw (each photographed once with --imagenes); at least 3.
                    Dim cuantas = capturas
                    Escribir($"  {If(cuantas >= 3, "OK   ", "FALLA")} se fotografiaron {cuantas} pantallas")
                    If cuantas < 3 Then evaluaciones += 1
                End If
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-modificar-documento", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarModificarYJalar(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-pagar-nomina-caja", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarPagarNominaCaja(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-proveedores-articulo", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarProveedoresArticulo(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-tickets-cliente", StringComparison.OrdinalIgnoreCase)) Then
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarTicketsCliente(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-hojas-servidor", StringComparison.OrdinalIgnoreCase)) Then
            ' Un reporte de dos paginas impreso por el controlador de hojas
            ' del servidor.
            Dim controlador As New ImpresionHojas.ControladorHojasServidor() With {.Avisar = False}
            Dim documento As New System.Drawing.Printing.PrintDocument() With {
                .DocumentName = "QA reporte de dos paginas",
                .PrintController = controlador}
            ' PaperSize dimensions are in hundredths of an inch, so 850 by 1100 is an 8.5 by 11
            ' inch sheet.
            documento.DefaultPageSettings.PaperSize = New System.Drawing.Printing.PaperSize("Carta", 850, 1100)
            Dim pagina = 0
            AddHandler documento.PrintPage, Sub(remitente, e)
                                                pagina += 1
                                                e.Graphics.DrawString($"QA pagina {pagina}", SystemFonts.DefaultFont, Brushes.Black, 100, 100)
                                                ' HasMorePages is true after page 1 and false after
                                                ' page 2, so exactly two pages print and the
                                                ' expected result is OK 2. This block returns 0 or 1
                                                ' directly.
                                                e.HasMorePages = pagina < 2
                                            End Sub
            documento.Print()
            Escribir($" resultado: {controlador.UltimoResultado}")
            ' SinImpresoraDeHojas is only logged for diagnosis.
            Dim sinHojas = ImpresionHojas.SinImpresoraDeHojas()
            Escribir($" SinImpresoraDeHojas en esta maquina: {sinHojas}")
            Dim evaluaciones = If(controlador.UltimoResultado <> "OK 2", 1, 0)
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return evaluaciones
        End If

        If args.Any(Function(a) a.Equals("--qa-impresoras-servidor", StringComparison.OrdinalIgnoreCase)) Then
            ' El dialogo de las impresoras del servidor se abre y se
            ' fotografia.
            Using dialogo As New ImpresorasServidorDialogo()
                ' The dialog is centered and TopMost so other windows do not hide it in the
                ' picture. No check runs, and the block always returns 0.
                dialogo.StartPosition = FormStartPosition.CenterScreen
                dialogo.TopMost = True
                dialogo.Show()
                Bombear(1500)
                GuardarImagen(dialogo, "ImpresorasServidorDialogo")
                Escribir($" dialogo abierto: {dialogo.Width}x{dialogo.Height}")
            End Using
            Escribir(" FIN. Comprobaciones que fallaron: 0")
            escritor.Dispose()
            Return 0
        End If

        If args.Any(Function(a) a.Equals("--qa-actualizacion", StringComparison.OrdinalIgnoreCase)) Then
            ' La actualizacion: si el servidor trae una version mas nueva,
            ' se avisa y se arranca el instalador.
            Dim regreso = ClienteApi.VersionesDelServidor()
            Escribir($" programa {"3.760"}  servidor {regreso.Item1}  obligatoria desde '{regreso.Item2}'")
            ' Flushing first keeps the version line on disk even if the installer started by the
            ' next call ends the program.
            escritor.Flush()
            ActualizacionDisponibleForm.AvisarSiElServidorEsMasNuevo(Nothing) : Bombear(5000)
            ' Whether the notice form is open after five seconds only changes the final message;
            ' the exit code is 0 either way.
            Dim seAbrio = Application.OpenForms.OfType(Of ActualizacionDisponibleForm)().Any()
            Escribir(If(seAbrio, " FIN: arranco el instalador; el programa se cierra",
                                 " FIN sin actualizar (no hacia falta, o no se pudo: ver el aviso)"))
            escritor.Dispose()
            Return 0
        End If

        If args.Any(Function(a) a.Equals("--qa-vigilancia", StringComparison.OrdinalIgnoreCase)) Then
            ' La vigilancia de version sobre una ventana de prueba, durante
            ' seis minutos a lo mas.
            Dim regreso = ClienteApi.VersionesDelServidor()
            Escribir($" programa {"3.760"}  servidor {regreso.Item1}  obligatoria desde '{regreso.Item2}'  (vigilando)")
            escritor.Flush()
            Dim ventanaPrueba As New Form With {.Text = "QA vigilancia de version", .Width = 400, .Height = 200}
            ventanaPrueba.Show()
            ActualizacionDisponibleForm.VigilarVersion(ventanaPrueba, 5000)
            ' The loop processes messages with DoEvents and 50 ms sleeps until six minutes pass or
            ' the test window is disposed. Reaching the end always returns 1.
            Dim cronometro As Stopwatch = Stopwatch.StartNew()
            While cronometro.Elapsed.TotalMinutes < 6 AndAlso Not ventanaPrueba.IsDisposed
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
            Escribir(" FIN sin actualizar en 6 minutos")
            escritor.Dispose()
            Return 1
        End If

        If args.Any(Function(a) a.Equals("--qa-apertura-choco", StringComparison.OrdinalIgnoreCase)) Then
            ' La apertura de caja en contingencia, y despues el login con y
            ' sin respuesta del servidor.
            Dim evaluaciones = 0
            Try
                ' La contingencia de la terminal arranca como al entrar por LoginForm.
                Offline.ContingenciaCliente.Iniciar(ClienteApi.UrlBase, Argumento(args, "--empresa", ""), ConfigCliente.TerminalId())
                Offline.ContingenciaCliente.RecordarUsuario(usuario, clave, System.Text.Json.JsonSerializer.Serialize(Sesion.Actual))
                ' ProbarAperturaQueChoco writes through the Escribir delegate and returns its
                ' failure count. --caja and --bandera are passed through unchanged.
                evaluaciones = Offline.ContingenciaCliente.ProbarAperturaQueChoco(
                    New Action(Of String)(AddressOf Escribir),
                    CInt(Val(Argumento(args, "--caja", "0"))),
                    Sesion.SucursalPrincipalID, Sesion.UsuarioActualID,
                    Argumento(args, "--bandera", ""))
                ' Sin respuesta del servidor se entra a la empresa del
                ' ultimo acceso; con el combo, a la empresa elegida.
                Dim esquemaQa As String = Argumento(args, "--empresa", "")
                Using qaFormulario As New LoginForm()
                    Dim tipoLogin As Type = GetType(LoginForm)
                    ' The login checks reach LoginForm's private members by reflection. _ultimo
                    ' gets a CAJA last access for this user and schema, and _servidorNoRespondio
                    ' marks the server as silent. A renamed field or method makes GetField or
                    ' GetMethod return Nothing, and the call throws, which the catch records.
                    tipoLogin.GetField("_ultimo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(qaFormulario, New ConfigCliente.UltimoAccesoTerminal With {.Modo = "CAJA", .Usuario = usuario, .Esquema = esquemaQa})
                    tipoLogin.GetField("_servidorNoRespondio", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(qaFormulario, True)
                    ' Intentar returns an error text that is empty on success. With no schema
                    ' passed, _esquemaAutenticado must still end equal to --empresa, compared
                    ' ignoring case.
                    Dim error1 As String = CStr(tipoLogin.GetMethod("Intentar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
                        .Invoke(qaFormulario, New Object() {usuario, clave, ""}))
                    Dim esquema1 As String = CStr(tipoLogin.GetField("_esquemaAutenticado", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
                        .GetValue(qaFormulario))
                    Dim pasoSinServidor As Boolean = error1 = "" AndAlso String.Equals(esquema1, esquemaQa, StringComparison.OrdinalIgnoreCase)
                    Escribir($"  {If(pasoSinServidor, "OK    ", "FALLA ")}sin combo de empresas (servidor sin contestar) se entra a la empresa del ultimo acceso ('{esquema1}'{If(error1 = "", "", "; " & error1)})")
                    If Not pasoSinServidor Then evaluaciones += 1
                    ' With the server marked as answering, the schema is passed explicitly and
                    ' must be the one authenticated.
                    tipoLogin.GetField("_servidorNoRespondio", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(qaFormulario, False)
                    Dim error2 As String = CStr(tipoLogin.GetMethod("Intentar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
                        .Invoke(qaFormulario, New Object() {usuario, clave, esquemaQa}))
                    Dim esquema2 As String = CStr(tipoLogin.GetField("_esquemaAutenticado", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
                        .GetValue(qaFormulario))
                    Dim pasoConCombo As Boolean = error2 = "" AndAlso String.Equals(esquema2, esquemaQa, StringComparison.OrdinalIgnoreCase)
                    Escribir($"  {If(pasoConCombo, "OK    ", "FALLA ")}con el combo, la empresa elegida se respeta ('{esquema2}')")
                    If Not pasoConCombo Then evaluaciones += 1
                End Using
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-ticket-credito", StringComparison.OrdinalIgnoreCase)) Then
            ' Cobrar a credito (o de contado con --contado) con el servidor
            ' caido.
            Dim evaluaciones = 0
            Try
                ' La contingencia de la terminal arranca como al entrar por LoginForm.
                Offline.ContingenciaCliente.Iniciar(ClienteApi.UrlBase, Argumento(args, "--empresa", ""), ConfigCliente.TerminalId())
                Offline.ContingenciaCliente.RecordarUsuario(usuario, clave, System.Text.Json.JsonSerializer.Serialize(Sesion.Actual))
                ' Besides the caja, branch and user, the credit ticket test receives --cliente,
                ' --articulo, the screenshots folder and whether --contado was given.
                evaluaciones = Offline.ContingenciaCliente.ProbarTicketCredito(
                    New Action(Of String)(AddressOf Escribir),
                    CInt(Val(Argumento(args, "--caja", "0"))), Sesion.SucursalPrincipalID,
                    Sesion.UsuarioActualID,
                    CInt(Val(Argumento(args, "--cliente", "0"))),
                    CInt(Val(Argumento(args, "--articulo", "0"))),
                    carpetaImagenes, args.Any(Function(a) a.Equals("--contado", StringComparison.OrdinalIgnoreCase)))
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-sin-servidor", StringComparison.OrdinalIgnoreCase)) Then
            ' La venta sin servidor, en contingencia.
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarVentaSinServidor(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-video-catalogo", StringComparison.OrdinalIgnoreCase)) Then
            ' Alta y consulta de videos desde el catalogo.
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarVideoCatalogo(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-bonificacion-compra", StringComparison.OrdinalIgnoreCase)) Then
            ' La bonificacion en la compra.
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarBonificacionCompra(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-video-caja", StringComparison.OrdinalIgnoreCase)) Then
            ' Los videos de la caja.
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarVideoCaja(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-devolucion-formas", StringComparison.OrdinalIgnoreCase)) Then
            ' La devolucion con varias formas de pago.
            Dim evaluaciones = 0
            Try
                evaluaciones = ProbarDevolucionFormas(args)
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        If args.Any(Function(a) a.Equals("--qa-escritorio-dentro", StringComparison.OrdinalIgnoreCase)) Then
            ' La ficha de cliente se abre con el escritorio del supervisor
            ' como dueno, maximizada y dentro de su area.
            Dim evaluaciones = 0
            Try
                ' The supervisor shell is shown first; the client form is then opened with Nothing
                ' as parent, so any owner it ends up with comes from the permission call.
                Dim principal = New SupervisorShellForm
                conocidas.Add(principal)
                principal.Show()
                Bombear(1500)
                Dim ficha = New ClientesForm(Nothing)
                conocidas.Add(ficha)
                SesionUI.AbrirFormularioConPermiso("posClientes", ficha, Nothing)
                Bombear(2500)
                Escribir($"  .     permiso posClientes={Sesion.TienePermiso("posClientes")} visible={ficha.Visible} dueno={If(ficha.Owner Is Nothing, "ninguno", ficha.Owner.GetType().Name)} estado={ficha.WindowState}")
                ' The owner must be that exact shell instance.
                Dim seAbreEnElEscritorio As Boolean = ficha.Owner Is principal
                Escribir($"  {If(seAbreEnElEscritorio, "OK   ", "FALLA")} la ficha de cliente tiene al escritorio como dueno")
                If Not seAbreEnElEscritorio Then evaluaciones += 1
                Dim nacioMaximizada As Boolean = ficha.WindowState = FormWindowState.Maximized
                Escribir($"  {If(nacioMaximizada, "OK   ", "FALLA")} nace maximizada")
                If Not nacioMaximizada Then evaluaciones += 1
                Dim areaDeTrabajo = Screen.FromControl(principal).WorkingArea
                ' Containment allows 10 pixels of slack. Left and right are measured against the
                ' shell's bounds and the bottom against the screen's working area, so a window 8
                ' pixels past an edge still passes. The top edge is not checked.
                Dim quedaDentro As Boolean =
                    ficha.Bounds.Left >= principal.Bounds.Left - 10 AndAlso
                    ficha.Bounds.Right <= principal.Bounds.Right + 10 AndAlso
                    ficha.Bounds.Bottom <= areaDeTrabajo.Bottom + 10
                Escribir($"  {If(quedaDentro, "OK   ", "FALLA")} queda dentro del escritorio: ficha {ficha.Bounds} escritorio {principal.Bounds}")
                If Not quedaDentro Then evaluaciones += 1
                GuardarPantalla(ficha, "escritorio-dentro")
            Catch excepcion As Exception
                Escribir($"   *** LA PRUEBA SE INTERRUMPIO: {Resumir(excepcion)}")
                evaluaciones += 1
            End Try
            Escribir($" FIN. Comprobaciones que fallaron: {evaluaciones}")
            escritor.Dispose()
            Return If(evaluaciones > 0, 1, 0)
        End If

        ' The module watcher is already ticking every 250 ms into VigilarVentanas before the shell
        ' opens, and it runs until the walk ends.
        vigilante = New System.Windows.Forms.Timer With {.Interval = 250}
        AddHandler vigilante.Tick, AddressOf VigilarVentanas
        vigilante.Start()

        Dim pantalla As Form
        ' Shell precedence is caja, almacen, supervisor, then PrincipalForm for every other mode,
        ' including buscador, checador and forms.
        If qaCaja Then
            pantalla = New CajeroShellForm()
        ElseIf qaAlmacen Then
            pantalla = New AlmacenShellForm()
        ElseIf qaSupervisor Then
            pantalla = New SupervisorShellForm()
        Else
            pantalla = New PrincipalForm()
        End If
        conocidas.Add(pantalla)
        ' Both step lists are cleared before the shell opens, so what is logged next belongs only
        ' to opening it.
        erroresDelPaso.Clear()
        eventosDelPaso.Clear()
        Escribir($"#--- ABRIENDO  {pantalla.GetType().Name} (lo que se ve al entrar)")
        pantalla.Show()
        ' La barra de la caja entra animada: se le espera antes de
        ' fotografiarla.
        Bombear(If(qaCaja, 5000, 500))
        For Each li In eventosDelPaso
            Escribir($"        {li}")
        Next
        ' totalErrores grows by one for each screen that produced errors, not for each error line.
        If erroresDelPaso.Count > 0 Then
            totalErrores += 1
            For Each li In erroresDelPaso
                Escribir($"   *** {li}")
            Next
        End If

        Dim evaluacion As Integer = 0
        Try
            ' Walk precedence differs from the shell's: buscador comes first, so --qa-caja with
            ' --qa-buscador opens the cashier shell but runs the employee search. The three Probar
            ' walks return failure counts. The four Recorrer walks receive desde and progreso and
            ' report through totalErrores and totalHallazgos.
            If qaBuscador Then
                evaluacion = ProbarSeguirAlEmpleado()
            ElseIf qaAlmacen Then
                evaluacion = ProbarAlmacen(pantalla)
            ElseIf qaChecador Then
                evaluacion = ProbarChecador(pantalla)
            ElseIf qaSupervisor Then
                RecorrerMosaicosSupervisor(pantalla, desde, progreso)
            ElseIf qaCaja Then
                RecorrerBarraDeCaja(pantalla, desde, progreso)
            ElseIf qaForms Then
                RecorrerFormsPorReflexion(desde, progreso)
            Else
                RecorrerMenu(pantalla, desde, progreso)
            End If
        Catch excepcion As Exception
            Escribir($"EL RECORRIDO SE INTERRUMPIO: {Resumir(excepcion)}")
            ' An exception from any walk adds one to evaluacion.
            evaluacion += 1
        End Try
        vigilante.Stop()

        Escribir("")
        Escribir("============================================================")
        ' Counted modes print their failure count. The walks instead print screens with errors and
        ' layout findings, which do not feed the exit code.
        If qaBuscador OrElse qaAlmacen OrElse qaChecador Then
            Escribir($" FIN. Comprobaciones que fallaron: {evaluacion}")
        Else
            Escribir($" FIN. Pantallas con error: {totalErrores}   hallazgos de layout: {totalHallazgos}")
        End If
        Escribir("============================================================")
        escritor.Dispose()
        ' Closing the shell is best effort, and any error is ignored because the log is already
        ' closed.
        Try
            pantalla.Close()
        Catch
        End Try
        ' Application.Exit closes the remaining open forms before the code is returned.
        Application.Exit()
        ' The exit code depends only on evaluacion, so for the menu, caja, supervisor and forms
        ' walks it is 1 only when the walk threw.
        Return If(evaluacion > 0, 1, 0)
    End Function

End Module

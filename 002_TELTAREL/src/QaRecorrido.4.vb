' Drives the application's own windows as a scripted check run, picking one of three flows by the
' --proceso option: "kits" builds a package with components, price and activation, "gastos"
' registers expense families and concepts, and any other value registers sack articles with their
' presentations, activation and a purchase. Private controls are reached with CampoQa and private
' methods with the invocar lambda, and esperar pumps messages between steps so the forms update. A
' timer started before the flows answers confirmation dialogs and closes any window that is
' neither in conocidas nor just answered, so every window a flow opens must be added to conocidas
' first. Each failed check adds one to falla, which every flow returns.
Imports System.Reflection

Partial Public Module QaRecorrido

    ''' <summary>
    ''' recorrido de las presentaciones: alta de los bultos, sus presentaciones, la activacion
    ''' y la compra. con --proceso kits hace el recorrido de armar un kit (paquetes con
    ''' componentes), y con --proceso gastos el de las familias y conceptos de gasto
    ''' </summary>
    Private Function ProbarVideoCatalogo(args() As String) As Integer
        ' Failed-check counter; the lambdas capture it by reference, so increments made inside
        ' revisar are what the Return statements give back.
        Dim falla As Integer = 0
        ' Logs each check as ok or FALLA and counts only the false ones; it never stops the run,
        ' so later steps go on after a failure.
        Dim revisar = Sub(ok As Boolean, texto As String)
                          Escribir(If(ok, "    ok ", "    FALLA ") & texto)
                          If Not ok Then falla += 1
                      End Sub
        ' contestarSi must be True before the timer starts, because each tick only looks for
        ' dialogs to answer while it is set.
        TicketPos.SinImprimir = True
        contestarSi = True

        ' Passes the form and a label to GuardarImagen, then logs the label, so the log shows
        ' where each mark was taken.
        Dim marcar = Sub(f As Form, nombre As String)
                         GuardarImagen(f, nombre)
                         Escribir($"    marca {nombre}")
                     End Sub
        ' Waits by pumping the message queue every 15 ms instead of a single Sleep: shown forms
        ' keep painting, BeginInvoke callbacks run and the vigilar timer ticks only while this
        ' loop calls DoEvents.
        Dim esperar = Sub(ms As Integer)
                          Dim sw As Stopwatch = Stopwatch.StartNew()
                          Do While sw.ElapsedMilliseconds < ms
                              Application.DoEvents()
                              System.Threading.Thread.Sleep(15)
                          Loop
                      End Sub
        ' finds the public or non-public instance method with that name and that many parameters;
        ' First throws when there is none
        Dim invocar = Function(o As Object, metodo As String, parametros As Object()) As Object
                          ' A target that throws is reported wrapped in TargetInvocationException
                          ' by Invoke, and a name with no match of that parameter count makes
                          ' First throw.
                          Return o.GetType().GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = parametros.Length).Invoke(o, parametros)
                      End Function
        ' a Guardar that is also a click handler takes (sender, e)
        Dim guardar = Sub(o As Object, metodo As String) invocar(o, metodo, If(o.GetType().GetMethod(metodo, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance).GetParameters().Length = 2, {o, EventArgs.Empty}, New Object() {}))
        ' Selects the first item whose displayed text contains texto, ignoring case, and returns
        ' True; with no match it returns False and leaves the current selection as it was.
        Dim eligeTexto = Function(cbo As ComboBox, texto As String) As Boolean
                             For i As Integer = 0 To cbo.Items.Count - 1
                                 If cbo.GetItemText(cbo.Items(i)).IndexOf(texto, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                     cbo.SelectedIndex = i
                                     Return True
                                 End If
                             Next
                             Return False
                         End Function

        ' Command-line options with their defaults; Val turns a non-numeric --proveedor-id into 0
        ' instead of throwing.
        Dim principal As String = Argumento(args, "--principal", "D-FRIJOL")
        Dim idProveedor As Integer = CInt(Val(Argumento(args, "--proveedor-id", "0")))
        Dim linea As String = Argumento(args, "--linea", "Semillas")
        Dim impuesto As String = Argumento(args, "--impuesto", "IVA 0")
        Dim compra As String = Argumento(args, "--compra", "CE0104")

        ' Label for the next auto-answered dialog's mark; the timer uses "dialogo" when it is
        ' empty and clears it after one use, so it is set just before the action that raises the
        ' dialog.
        Dim ultimoDialogo As String = ""
        ' Ticks seen per unregistered window: 0 on first sight, then one more per tick, so at 18
        ' ticks of 250 ms a window is closed about 4.5 s after it first appeared.
        Dim paso = New Dictionary(Of Form, Integer)()
        ' The Tick handler runs on the UI thread and only while messages are pumped, which in this
        ' function means inside esperar.
        Dim vigilar As New Timer()
        vigilar.Interval = 250
        AddHandler vigilar.Tick,
            Sub()
                Dim dialogo As Form = Nothing
                If contestarSi Then
                    ' los dialogos que salen solos: el de confirmar y el de autorizacion
                    dialogo = Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(d) d.GetType().Name = "DialogoConfirmar" OrElse d.GetType().Name = "AutorizacionAdminForm")
                    If dialogo IsNot Nothing Then
                        ' Marked before answering so the image still shows the dialog open.
                        marcar(dialogo, If(ultimoDialogo = "", "dialogo", ultimoDialogo))
                        ultimoDialogo = ""
                        Escribir("    contesto si al dialogo")
                        invocar(dialogo, "BtnSi_Click", {dialogo, EventArgs.Empty})
                    End If
                End If
                ' ToList takes a snapshot because Close removes forms from OpenForms while the
                ' loop runs.
                For Each ventana As Form In Application.OpenForms.OfType(Of Form)().ToList()
                    ' Registered windows and the dialog answered on this same tick are never
                    ' counted or closed.
                    If conocidas.Contains(ventana) OrElse ventana Is dialogo Then
                        Continue For
                    End If
                    If Not paso.ContainsKey(ventana) Then
                        paso(ventana) = 0
                    Else
                        paso(ventana) += 1
                        If paso(ventana) = 18 Then
                            ' Only an ArticulosForm whose private EsCatalogo returns True gets the
                            ' "catalogo" mark before it is closed.
                            If TypeOf ventana Is ArticulosForm AndAlso CType(invocar(ventana, "EsCatalogo", {}), Boolean) Then
                                marcar(ventana, "catalogo")
                            End If
                            ventana.Close()
                        End If
                    End If
                Next
            End Sub
        ' Started outside the Try, and the Finally stops it on every exit, including the early
        ' Returns inside the flows.
        vigilar.Start()

        Try

        ' Compared in lower case, so "KITS" also selects this flow; the option is read again below
        ' for "gastos".
        If Argumento(args, "--proceso", "presentaciones").ToLowerInvariant() = "kits" Then
            ' kits: arma un paquete en la pantalla de kits, con varios componentes
            Dim kit As String = Argumento(args, "--kit", "D-PAQ-AF")
            Dim ventanaKit As New ArticulosForm(Nothing)
            ' Registering it keeps the timer from closing it after about 4.5 s.
            conocidas.Add(ventanaKit)
            ventanaKit.StartPosition = FormStartPosition.CenterScreen
            ventanaKit.Show()
            esperar(2500)
            invocar(ventanaKit, "Limpiar", {})
            esperar(800)

            ' Each name must match a private field exactly, or GetField returns Nothing and the
            ' GetValue call in CampoQa fails.
            CType(CampoQa(Of TextBox)(ventanaKit, "txtCodigo"), TextBox).Text = kit
            CType(CampoQa(Of TextBox)(ventanaKit, "txtDescripcion"), TextBox).Text = "PAQUETE ARROZ Y FRIJOL"
            CType(CampoQa(Of TextBox)(ventanaKit, "txtCorto"), TextBox).Text = "paq arroz frijol"
            revisar(eligeTexto(CampoQa(Of ComboBox)(ventanaKit, "cboLinea"), linea), $"familia {linea}")
            revisar(eligeTexto(CampoQa(Of ComboBox)(ventanaKit, "cboUnidadBase"), "Pieza"), "unidad base Pieza")
            ' The tax choice is not checked, so a missing impuesto text leaves the previous
            ' selection without counting a failure.
            eligeTexto(CampoQa(Of ComboBox)(ventanaKit, "cboImpuesto"), impuesto)
            ' Tries "Paquete" first and falls back to "KIT" only when that finds nothing, because
            ' OrElse stops at the first True.
            revisar(eligeTexto(CampoQa(Of ComboBox)(ventanaKit, "cboTipoProducto"), "Paquete") OrElse eligeTexto(CType(CampoQa(Of ComboBox)(ventanaKit, "cboTipoProducto"), ComboBox), "KIT"), "tipo Paquete")
            ' Saved inactive here and activated at the end of this flow, after its price and
            ' components are in place.
            CampoQa(Of CheckBox)(ventanaKit, "chkActivo").Checked = False
            esperar(1500)
            marcar(ventanaKit, "kit-alta")
            guardar(ventanaKit, "Guardar")
            esperar(2500)

            ' The id comes from txtId after saving; an empty or non-numeric text gives 0, which
            ' ends the flow with the failures counted so far.
            Dim idKit As Integer = CInt(Val(CampoQa(Of TextBox)(ventanaKit, "txtId").Text))
            revisar(idKit > 0, $"alta del paquete {kit}")
            If idKit <= 0 Then
                Return falla
            End If

            ' el precio del paquete, editado a pelo en el grid
            Dim ventanaPrecio As New ArticuloPreciosRangoForm(idKit, kit, "PAQUETE ARROZ Y FRIJOL")
            conocidas.Add(ventanaPrecio)
            ventanaPrecio.StartPosition = FormStartPosition.CenterScreen
            ventanaPrecio.Show()
            esperar(2000)
            Dim gridPrecio As DataGridView = CampoQa(Of DataGridView)(ventanaPrecio, "grid")
            For Each fila As DataGridViewRow In gridPrecio.Rows
                ' Sets 170 on every row whose lista contains "Publico"; if no row matches, nothing
                ' changes and no check fails.
                If Not fila.IsNewRow AndAlso Convert.ToString(fila.Cells("lista").Value).IndexOf("Publico", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    fila.Cells("precio").Value = 170D
                End If
            Next
            ' Makes a cell currently in edit mode show the value just written to it.
            gridPrecio.RefreshEdit()
            esperar(1500)
            marcar(ventanaPrecio, "kit-precio")
            guardar(ventanaPrecio, "Guardar")
            esperar(1500)

            ' los componentes del paquete, varios en una sola pestaña
            Dim ventanaKitForm As New ArticuloKitForm(idKit, kit, "PAQUETE ARROZ Y FRIJOL")
            conocidas.Add(ventanaKitForm)
            ventanaKitForm.StartPosition = FormStartPosition.CenterScreen
            ventanaKitForm.Show()
            esperar(2500)
            marcar(ventanaKitForm, "kit-componentes-ventana")
            ' Code and quantity pairs; ToString("0") writes 2D as "2" in the quantity box.
            For Each componenteCantidad In {("D-ARROZ", 2D), ("D-FRIJOL", 3D)}
                Dim idComp As Integer? = ClienteApi.BuscarArticuloExacto(componenteCantidad.Item1, False)
                ' A component missing from the catalog counts one failure and is skipped, so the
                ' kit may be saved with fewer components.
                If Not idComp.HasValue Then
                    revisar(False, $"existe {componenteCantidad.Item1}")
                    Continue For
                End If
                CType(CampoQa(Of TextBox)(ventanaKitForm, "txtComponente"), TextBox).Text = componenteCantidad.Item1
                ' The id is applied after the code text is filled, and the quantity only after
                ' that, before each save.
                invocar(ventanaKitForm, "AplicarComponente", {idComp.Value})
                CType(CampoQa(Of TextBox)(ventanaKitForm, "txtCantidad"), TextBox).Text = componenteCantidad.Item2.ToString("0")
                esperar(1500)
                marcar(ventanaKitForm, "kit-" & componenteCantidad.Item1.ToLowerInvariant())
                guardar(ventanaKitForm, "Guardar")
                esperar(2500)
            Next
            eligeTexto(CampoQa(Of ComboBox)(ventanaKitForm, "cboLista"), "Publico")
            ' Previews with the "Publico" list chosen just before, if that list is found.
            invocar(ventanaKitForm, "Previsualizar", {False})
            esperar(2500)
            marcar(ventanaKitForm, "kit-reparto")
            esperar(1500)
            ventanaKitForm.Close()

            ' el candado: el paquete recien dado de alta sale inactivo y en el form principal
            ' se activa
            invocar(ventanaKit, "CargarArticulo", {idKit})
            esperar(1500)
            CampoQa(Of CheckBox)(ventanaKit, "chkActivo").Checked = True
            marcar(ventanaKit, "kit-activar")
            guardar(ventanaKit, "Guardar")
            esperar(2500)
            marcar(ventanaKit, "kit-activo")
            ventanaKit.Close()
            ' The final check only tests that looking up the kit code returns an id.
            revisar(ClienteApi.BuscarArticuloExacto(kit, False).HasValue, "el paquete quedo activo")
            Return falla
        End If

        If Argumento(args, "--proceso", "presentaciones").ToLowerInvariant() = "gastos" Then
            ' gastos: tres familias de gasto y los conceptos con cuenta de las dos primeras
            Dim familiaA As String = Argumento(args, "--familia-a", "Gastos Rancho")
            Dim familiaB As String = Argumento(args, "--familia-b", "Gastos Bodega")
            Dim familiaC As String = Argumento(args, "--familia-c", "Prestamos del dueno")

            Dim ventanaFamilias As New FamiliasGastoForm()
            conocidas.Add(ventanaFamilias)
            ventanaFamilias.StartPosition = FormStartPosition.CenterScreen
            ventanaFamilias.Show()
            esperar(2500)
            marcar(ventanaFamilias, "gasto-familias")
            Dim familiaId As New Dictionary(Of String, Integer)()
            ' Name and the chkCuentaEnUtilidad value per family; the third one is saved with the
            ' box cleared.
            For Each fam In {(familiaA, True), (familiaB, True), (familiaC, False)}
                invocar(ventanaFamilias, "Limpiar", {})
                esperar(800)
                CampoQa(Of TextBox)(ventanaFamilias, "txtNombre").Text = fam.Item1
                CampoQa(Of CheckBox)(ventanaFamilias, "chkCuentaEnUtilidad").Checked = fam.Item2
                esperar(1500)
                ' Mark numbers come from familiaId.Count before the save (gasto-alta-0, 1, 2) and
                ' after it (gasto-guardada-0, 1, 2); if two option names are equal the dictionary
                ' entry is overwritten, Count does not grow and the numbers repeat.
                marcar(ventanaFamilias, "gasto-alta-" & familiaId.Count)
                guardar(ventanaFamilias, "Guardar")
                esperar(2000)
                ' idActual is a private Integer field, unboxed by CampoQa; 0 fails the check but
                ' is still stored and passed on to FijarFamilia.
                familiaId(fam.Item1) = CampoQa(Of Integer)(ventanaFamilias, "idActual")
                revisar(familiaId(fam.Item1) > 0, $"familia {fam.Item1} guardada")
                marcar(ventanaFamilias, "gasto-guardada-" & (familiaId.Count - 1))
            Next
            ventanaFamilias.Close()

            Dim ventanaConceptos As New ConceptosGastoForm()
            conocidas.Add(ventanaConceptos)
            ventanaConceptos.StartPosition = FormStartPosition.CenterScreen
            ventanaConceptos.Show()
            esperar(2500)
            marcar(ventanaConceptos, "gasto-conceptos-ventana")
            ' Read once; the same combo instance is reused across every Limpiar.
            Dim cboCuenta As ComboBox = CampoQa(Of ComboBox)(ventanaConceptos, "cboCuenta")
            ' 5 conceptos con cuenta en la primera familia y 2 en la segunda
            Dim ConceptosConCuenta() = {
                (familiaA, "Luz"), (familiaA, "Agua"), (familiaA, "Nomina"), (familiaA, "Gas"),
                (familiaA, "Combustible"), (familiaB, "Luz"), (familiaB, "Agua")}
            ' Position in ConceptosConCuenta: 0 is familiaA's "Luz" and 5 is familiaB's "Luz", the
            ' two concepts that get a mark before saving.
            Dim contador As Integer = 0
            For Each c In ConceptosConCuenta
                invocar(ventanaConceptos, "Limpiar", {})
                esperar(600)
                CampoQa(Of TextBox)(ventanaConceptos, "txtNombre").Text = c.Item2
                invocar(ventanaConceptos, "FijarFamilia", {familiaId(c.Item1)})
                ' la cuenta se elige con el combobox en el primer concepto
                If contador = 0 AndAlso cboCuenta.Items.Count > 1 Then
                    cboCuenta.SelectedIndex = 1
                End If
                esperar(1200)
                If contador = 0 OrElse contador = 5 Then
                    marcar(ventanaConceptos, "gasto-concepto-" & contador)
                End If
                guardar(ventanaConceptos, "Guardar")
                esperar(1800)
                If contador = 0 Then
                    marcar(ventanaConceptos, "gasto-concepto-guardado")
                End If
                contador += 1
            Next
            marcar(ventanaConceptos, "gasto-conceptos-todos")
            esperar(1500)
            ventanaConceptos.Close()
            Return falla
        End If

        Dim idArticulo As Integer? = ClienteApi.BuscarArticuloExacto(principal, False)
        revisar(idArticulo.HasValue, $"el principal {principal} existe")
        If Not idArticulo.HasValue Then
            Return falla
        End If

        ' pantalla principal en el articulo principal
        Dim ventanaPrincipal As New ArticulosForm(idArticulo.Value)
        conocidas.Add(ventanaPrincipal)
        ventanaPrincipal.StartPosition = FormStartPosition.CenterScreen
        ventanaPrincipal.Show()
        esperar(2500)
        marcar(ventanaPrincipal, "kilo-ficha")

        ' escalera del frijol en kilo
        ultimoDialogo = "kilo-escalas"
        ventanaPrincipal.BeginInvoke(New Action(AddressOf EscribirBuscar))
        esperar(6500)

        ' alta de los bultos de 25, 30 y 50 kilos, un artículo comprado
        Dim bultos As New List(Of (String, Integer, Integer))()
        ' With the default principal the codes are D-FRIJOL-B25, D-FRIJOL-B30 and D-FRIJOL-B50.
        For Each alta In {($"{principal}-B25", 25), ($"{principal}-B30", 30), ($"{principal}-B50", 50)}
            invocar(ventanaPrincipal, "Limpiar", {})
            esperar(800)
            CType(CampoQa(Of TextBox)(ventanaPrincipal, "txtCodigo"), TextBox).Text = alta.Item1
            CType(CampoQa(Of TextBox)(ventanaPrincipal, "txtDescripcion"), TextBox).Text = $"FRIJOL PINTO BULTO {alta.Item2} KG"
            CType(CampoQa(Of TextBox)(ventanaPrincipal, "txtCorto"), TextBox).Text = $"bulto {alta.Item2}"
            revisar(eligeTexto(CampoQa(Of ComboBox)(ventanaPrincipal, "cboLinea"), linea), $"familia {linea}")
            revisar(eligeTexto(CampoQa(Of ComboBox)(ventanaPrincipal, "cboUnidadBase"), "Pieza"), "unidad base Pieza (el bulto se cuenta por pieza)")
            eligeTexto(CampoQa(Of ComboBox)(ventanaPrincipal, "cboImpuesto"), impuesto)
            eligeTexto(CampoQa(Of ComboBox)(ventanaPrincipal, "cboTipoProducto"), "Compra")
            ' el costo del bulto, 29 por kilo, para que el documento de compra traiga la
            ' linea con precio
            Dim txtCosto As TextBox = CampoQa(Of TextBox)(ventanaPrincipal, "txtCosto")
            ' Cost is 29 per kilo times the sack size: 25 → 725, 30 → 870, 50 → 1450.
            txtCosto.Text = (29 * alta.Item2).ToString()
            ' el bulto nace inactivo, en el form principal se activa
            CampoQa(Of CheckBox)(ventanaPrincipal, "chkActivo").Checked = False
            esperar(1200)
            marcar(ventanaPrincipal, "alta-b" & alta.Item2)
            guardar(ventanaPrincipal, "Guardar")
            esperar(2500)
            ' el id del alta sale del formulario, o si no se busca por el codigo
            Dim idEnTxt As String = CampoQa(Of TextBox)(ventanaPrincipal, "txtId").Text
            ' Uses txtId when it holds a positive number, otherwise looks the code up; when both
            ' fail the sack is left out of bultos, so every later loop runs over fewer sacks.
            Dim idNuevo As Integer? = If(Val(idEnTxt) > 0, CInt(Val(idEnTxt)), ClienteApi.BuscarArticuloExacto(alta.Item1, False))
            revisar(idNuevo.HasValue, $"alta del bulto de {alta.Item2} kg ({alta.Item1})")
            If idNuevo.HasValue Then
                bultos.Add((alta.Item1, alta.Item2, idNuevo.Value))
            End If
        Next
        marcar(ventanaPrincipal, "alta-guardado")

        ' las presentaciones del frijol pinto, una por bulto
        Dim ventanaPres As New ArticuloPresentacionesForm(idArticulo.Value, principal, "FRIJOL PINTO")
        conocidas.Add(ventanaPres)
        ventanaPres.StartPosition = FormStartPosition.CenterScreen
        ventanaPres.Show()
        esperar(2500)
        marcar(ventanaPres, "pres-ventana")
        ' Display order 1, 2, 3 follows the order of bultos and stays consecutive even when a sack
        ' is missing.
        Dim orden As Integer = 1
        For Each bulto In bultos
            CType(CampoQa(Of TextBox)(ventanaPres, "txtFuente"), TextBox).Text = bulto.Item1
            invocar(ventanaPres, "AplicarFuente", {bulto.Item3})
            CType(CampoQa(Of TextBox)(ventanaPres, "txtFactor"), TextBox).Text = bulto.Item2.ToString()
            CType(CampoQa(Of TextBox)(ventanaPres, "txtOrden"), TextBox).Text = orden.ToString()
            esperar(1500)
            marcar(ventanaPres, "pres-b" & bulto.Item2)
            guardar(ventanaPres, "Guardar")
            esperar(2500)
            orden += 1
        Next
        marcar(ventanaPres, "pres-lista")
        ' Passes with three or more conversion rows, so rows left from earlier runs also count.
        revisar(ClienteApi.ObtenerPaqueteConversion(idArticulo.Value).Rows.Count >= 3, "el frijol tiene sus tres presentaciones")
        esperar(1500)
        ventanaPres.Close()

        ' el candado: los bultos recien dados de alta salen inactivos y en la pantalla
        ' principal del articulo se activan. al activar el de 25 vuelve a salir la escalera
        For Each b In bultos
            invocar(ventanaPrincipal, "CargarArticulo", {b.Item3})
            esperar(1500)
            CampoQa(Of CheckBox)(ventanaPrincipal, "chkActivo").Checked = True
            ' Only the 25 kg sack raises the search again, with its dialog marked "b25-escalas",
            ' before its save.
            If b.Item2 = 25 Then
                marcar(ventanaPrincipal, "activar-b25")
                ultimoDialogo = "b25-escalas"
                ventanaPrincipal.BeginInvoke(New Action(AddressOf EscribirBuscar))
                esperar(6500)
            End If
            guardar(ventanaPrincipal, "Guardar")
            esperar(2000)
        Next
        marcar(ventanaPrincipal, "bultos-activos")
        ventanaPrincipal.Close()

        ' la compra de los bultos de 25 y 30, cada uno con su cantidad
        Dim ventanaCompra As New DocumentoCompraForm(compra)
        conocidas.Add(ventanaCompra)
        ventanaCompra.StartPosition = FormStartPosition.CenterScreen
        ventanaCompra.Show()
        esperar(2500)
        marcar(ventanaCompra, "compra-ventana")
        ' With the default --proveedor-id of 0 the selection depends on whether the combo has a
        ' value 0.
        CType(CampoQa(Of ComboBox)(ventanaCompra, "cboProveedor"), ComboBox).SelectedValue = idProveedor
        esperar(1200)

        ' Quantities by sack size: 25 kg → 20, 30 kg → 10; the 50 kg sack has no entry and the
        ' Where skips it.
        Dim cantidadPorFactor As New Dictionary(Of Integer, Integer) From {{25, 20}, {30, 10}}
        For Each bulto In bultos.Where(Function(b) cantidadPorFactor.ContainsKey(b.Item2))
            ' Adds the line with quantity 1; the next lines need the grid's DataSource to be a
            ' DataTable and the new line to be its last row, which is then overwritten.
            invocar(ventanaCompra, "AgregarArticuloPorId", {bulto.Item3, Nothing, 1D})
            esperar(800)
            Dim tabla As DataTable = TryCast(CampoQa(Of DataGridView)(ventanaCompra, "grid").DataSource, DataTable)
            tabla.Rows(tabla.Rows.Count - 1)("Cantidad") = CDec(cantidadPorFactor(bulto.Item2))
            ' Recomputes the total because the quantity was written to the table directly, not
            ' through the grid.
            invocar(ventanaCompra, "ActualizarTotal", {})
            esperar(1200)
        Next
        marcar(ventanaCompra, "compra-captura")
        guardar(ventanaCompra, "Guardar")
        esperar(4000)
        marcar(ventanaCompra, "compra-guardada")
        ' Checked after the purchase is saved, so a missing sack fails here as well as in its own
        ' save check.
        revisar(bultos.Count = 3, "los tres bultos se dieron de alta")
        ventanaCompra.Close()
        esperar(1000)

        Finally
            vigilar.Stop()
        End Try

        Return falla
    End Function

    ''' <summary>
    ''' el valor de un campo privado de una ventana, por su nombre
    ''' </summary>
    Private Function CampoQa(Of T)(o As Object, nombre As String) As T
        ' Finds only non-public instance fields of the runtime type, so private fields declared in
        ' a base class are not found; CType unboxes value fields such as idActual.
        Return CType(o.GetType().GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o), T)
    End Function

End Module

' Drives the program's own Windows Forms through a scripted QA walk-through: it opens catalog,
' price, bundle, expense and purchase forms, fills their private controls and calls their private
' methods by reflection, records a named mark of each step through GuardarImagen, and counts
' failed checks. The `--proceso` argument picks the path. "kits" builds a bundle article with a
' price and components and then activates it. "gastos" creates expense families and their
' concepts. Any other value adds three bag articles for the principal article, links them as
' presentations, activates them and records a purchase. Steps are paced by a wait that keeps
' pumping window messages, and a timer logs each registered form once it is visible.
Partial Public Module QaRecorrido

    ''' <summary>
    ''' Holds every form the walk-through creates, at module level so the census timer can read it;
    ''' entries are added but never removed here.
    ''' </summary>
    Private ReadOnly conocidas As New HashSet(Of Form)

    Private Function ProbarVideoCatalogo(args As String()) As Integer
        ' Captured by the `ok` lambda and returned; zero means every check passed.
        Dim fallas As Integer = 0

        ' A failed check only logs and increments the counter; it does not stop the run, so later
        ' steps still execute.
        Dim ok = Sub(condicion As Boolean, texto As String)
                     If condicion Then
                         QaLog("OK    " & texto)
                     Else
                         fallas += 1
                         QaLog("FALLA " & texto)
                     End If
                 End Sub

        TicketPos.SinImprimir = True
        contestarSi = True

        Dim marcar = Sub(f As Form, nombre As String)
                         GuardarImagen(f, nombre)
                         Escribir("    marca " & nombre)
                     End Sub

        ' Busy-waits while calling DoEvents every 15 ms, so the UI thread keeps handling paints,
        ' timer ticks and BeginInvoke callbacks during the pause; esperar(2500) loops about 166
        ' times.
        Dim esperar = Sub(ms As Integer)
                          Dim dtp As Stopwatch = Stopwatch.StartNew()
                          While dtp.ElapsedMilliseconds < ms
                              Application.DoEvents()
                              System.Threading.Thread.Sleep(15)
                          End While
                      End Sub

        ' Only non-public instance methods are searched, matched by name and argument count; First
        ' throws if none match, so renaming a form method or changing its parameter count breaks
        ' the script at that step.
        Dim llamar = Function(o As Object, metodo As String, parametros As Object()) As Object
                         Dim m As Reflection.MethodInfo = o.GetType().
                                  GetMethods(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
                                  First(Function(q) q.Name = metodo AndAlso q.GetParameters().Length = parametros.Length)
                         Return m.Invoke(o, parametros)
                     End Function

        Dim ejecutar = Sub(o As Object, metodo As String)
                           llamar(o, metodo, Array.Empty(Of Object)())
                       End Sub

        ' Selects the first item whose display text contains `texto`, ignoring case, so "Pieza"
        ' also matches a longer label; returns False and leaves the selection untouched when
        ' nothing matches.
        Dim fijarControl = Function(cbo As ComboBox, texto As String) As Boolean
                               For i As Integer = 0 To cbo.Items.Count - 1
                                   If cbo.GetItemText(cbo.Items(i)).IndexOf(texto, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                       cbo.SelectedIndex = i
                                       Return True
                                   End If
                               Next
                               Return False
                           End Function

        ' Each setting falls back to its default when the argument is absent; Val reads only a
        ' leading number, so a non-numeric proveedor id becomes 0.
        Dim principal As String = Argumento(args, "--principal", "D-FRIJOL")
        Dim proveedorId As Integer = CInt(Val(Argumento(args, "--proveedor-id", "0")))
        Dim linea As String = Argumento(args, "--linea", "Semillas")
        Dim impuesto As String = Argumento(args, "--impuesto", "IVA 0")
        Dim compraReferencia As String = Argumento(args, "--compra", "CE0104")

        ' The BeginInvoke closures read this variable when they run, not when they are queued, so
        ' it is assigned just before each BeginInvoke.
        Dim marcaPendiente As String = ""
        Dim numeros As New Dictionary(Of Form, Integer)
        ' A Windows Forms timer ticks on the UI thread, which here happens inside esperar's
        ' DoEvents; each tick walks a copy of the set, skips hidden or disposed forms, and numbers
        ' a form only the first time it is seen, e.g. the third distinct visible form logs as
        ' window 3.
        Dim censo As New Timer() With {.Interval = 250}
        AddHandler censo.Tick,
            Sub()
                For Each kv In conocidas.ToList()
                    If kv.IsDisposed OrElse Not kv.Visible Then Continue For
                    If Not numeros.ContainsKey(kv) Then
                        numeros(kv) = numeros.Count + 1
                        QaLog("ventana " & numeros(kv) & " abierta: " & kv.GetType().Name)
                    End If
                Next
            End Sub
        censo.Start()

        Try

            Dim catalogoArticulos As ArticulosForm
            Dim cantidadesCompra As Dictionary(Of Integer, Integer)

            ' The process name is lower-cased before comparing, so "KITS" also selects this path.
            If Argumento(args, "--proceso", "presentaciones").ToLowerInvariant() = "kits" Then
                Dim kitCodigo As String = Argumento(args, "--kit", "D-PAQ-AF")

                ' Opens the catalog with no article loaded, unlike the default path, which passes
                ' the principal's id.
                Dim catalogoKit As New ArticulosForm(Nothing)
                conocidas.Add(catalogoKit)
                catalogoKit.StartPosition = FormStartPosition.CenterScreen
                catalogoKit.Show()
                esperar(2500)

                llamar(catalogoKit, "Limpiar", Array.Empty(Of Object)())
                esperar(800)
                CampoQa(Of TextBox)(catalogoKit, "txtCodigo").Text = kitCodigo
                CampoQa(Of TextBox)(catalogoKit, "txtDescripcion").Text = "PAQUETE ARROZ Y FRIJOL"
                CampoQa(Of TextBox)(catalogoKit, "txtCorto").Text = "paq arroz frijol"
                ok(fijarControl(CampoQa(Of ComboBox)(catalogoKit, "cboLinea"), linea), "familia " & linea)
                ok(fijarControl(CampoQa(Of ComboBox)(catalogoKit, "cboUnidadBase"), "Pieza"), "unidad base Pieza")
                fijarControl(CampoQa(Of ComboBox)(catalogoKit, "cboImpuesto"), impuesto)
                ' OrElse tries "Paquete" first and only falls back to "KIT" when no item contains
                ' "Paquete".
                ok(fijarControl(CampoQa(Of ComboBox)(catalogoKit, "cboTipoProducto"), "Paquete") _
                   OrElse fijarControl(CampoQa(Of ComboBox)(catalogoKit, "cboTipoProducto"), "KIT"), "tipo Paquete")
                ' The bundle is saved inactive and is only activated near the end, after its price
                ' and components exist.
                CampoQa(Of CheckBox)(catalogoKit, "chkActivo").Checked = False
                esperar(1500)
                marcar(catalogoKit, "kit-alta")
                ejecutar(catalogoKit, "Guardar")
                esperar(2500)

                ' The id is read from the form after saving; empty or non-numeric text gives 0,
                ' which fails the check and ends the run early.
                Dim kitId As Integer = CInt(Val(CampoQa(Of TextBox)(catalogoKit, "txtId").Text))
                ok(kitId > 0, "alta del paquete " & kitCodigo)
                If kitId <= 0 Then Return fallas

                Dim preciosKit As New ArticuloPreciosRangoForm(kitId, kitCodigo, "PAQUETE ARROZ Y FRIJOL")
                conocidas.Add(preciosKit)
                preciosKit.StartPosition = FormStartPosition.CenterScreen
                preciosKit.Show()
                esperar(2000)
                Dim griPre As DataGridView = CampoQa(Of DataGridView)(preciosKit, "grid")
                ' Only rows whose "lista" cell contains "Publico" get the price 170; the
                ' placeholder new row is skipped.
                For Each gf As DataGridViewRow In griPre.Rows
                    If gf.IsNewRow Then Continue For
                    If Convert.ToString(gf.Cells("lista").Value).IndexOf("Publico", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        gf.Cells("precio").Value = 170D
                    End If
                Next
                griPre.RefreshEdit()
                esperar(1500)
                marcar(preciosKit, "kit-precio")
                ejecutar(preciosKit, "Guardar")
                esperar(1500)

                Dim kitComponentes As New ArticuloKitForm(kitId, kitCodigo, "PAQUETE ARROZ Y FRIJOL")
                conocidas.Add(kitComponentes)
                kitComponentes.StartPosition = FormStartPosition.CenterScreen
                kitComponentes.Show()
                esperar(2500)
                marcar(kitComponentes, "kit-componentes-ventana")

                ' Each pair is a component code and the quantity of it inside the bundle.
                Dim componentes As (String, Decimal)() = {("D-ARROZ", 2D), ("D-FRIJOL", 3D)}
                For Each cmp In componentes
                    ' A component whose code is not found counts as a failure and is skipped; the
                    ' rest still get added.
                    Dim compId As Integer? = ClienteApi.BuscarArticuloExacto(cmp.Item1)
                    If compId Is Nothing Then
                        ok(False, "existe " & cmp.Item1)
                        Continue For
                    End If
                    CampoQa(Of TextBox)(kitComponentes, "txtComponente").Text = cmp.Item1
                    llamar(kitComponentes, "AplicarComponente", New Object() {compId.Value})
                    ' The "0" format drops decimals, so 2D becomes "2".
                    CampoQa(Of TextBox)(kitComponentes, "txtCantidad").Text = cmp.Item2.ToString("0")
                    esperar(1500)
                    marcar(kitComponentes, "kit-" & cmp.Item1.ToLowerInvariant())
                    ejecutar(kitComponentes, "Guardar")
                    esperar(2500)
                Next

                fijarControl(CampoQa(Of ComboBox)(kitComponentes, "cboLista"), "Publico")
                llamar(kitComponentes, "Previsualizar", New Object() {False})
                esperar(2500)
                marcar(kitComponentes, "kit-reparto")
                esperar(1500)
                kitComponentes.Close()

                ' Reloads the saved bundle into the first catalog form by id so that the active
                ' flag is saved on that same record.
                llamar(catalogoKit, "CargarArticulo", New Object() {kitId})
                esperar(1500)
                CampoQa(Of CheckBox)(catalogoKit, "chkActivo").Checked = True
                marcar(catalogoKit, "kit-activar")
                ejecutar(catalogoKit, "Guardar")
                esperar(2500)
                marcar(catalogoKit, "kit-activo")
                catalogoKit.Close()

                ' The closing check only confirms that the bundle code can be found by exact
                ' lookup.
                Dim kitFinal As Integer? = ClienteApi.BuscarArticuloExacto(kitCodigo)
                ok(kitFinal IsNot Nothing, "el paquete quedo activo")

                Return fallas
            End If

            If Argumento(args, "--proceso", "presentaciones").ToLowerInvariant() = "gastos" Then
                Dim familiaA As String = Argumento(args, "--familia-a", "Gastos Rancho")
                Dim familiaB As String = Argumento(args, "--familia-b", "Gastos Bodega")
                Dim familiaC As String = Argumento(args, "--familia-c", "Prestamos del dueno")

                Dim familias As New FamiliasGastoForm()
                conocidas.Add(familias)
                familias.StartPosition = FormStartPosition.CenterScreen
                familias.Show()
                esperar(2500)
                marcar(familias, "gasto-familias")

                Dim familiaIds As New Dictionary(Of String, Integer)
                ' The Boolean is written to chkCuentaEnUtilidad; the third family is saved with it
                ' unchecked.
                Dim familiasCapturar As (String, Boolean)() = {(familiaA, True), (familiaB, True), (familiaC, False)}
                For Each fc In familiasCapturar
                    llamar(familias, "Limpiar", Array.Empty(Of Object)())
                    esperar(800)
                    CampoQa(Of TextBox)(familias, "txtNombre").Text = fc.Item1
                    CampoQa(Of CheckBox)(familias, "chkCuentaEnUtilidad").Checked = fc.Item2
                    esperar(1500)
                    ' The mark index is the dictionary count before this family is stored, giving
                    ' 0, 1 and 2; after storing, Count - 1 yields the same index. Repeated family
                    ' names overwrite one entry, so the count stops growing and the marks repeat.
                    marcar(familias, "gasto-alta-" & familiaIds.Count)
                    ejecutar(familias, "Guardar")
                    esperar(2000)
                    ' Reads the form's private integer field, so the id comes from the form's own
                    ' state after saving rather than from a text box.
                    familiaIds(fc.Item1) = CampoQa(Of Integer)(familias, "idActual")
                    ok(familiaIds(fc.Item1) > 0, "familia " & fc.Item1 & " guardada")
                    marcar(familias, "gasto-guardada-" & (familiaIds.Count - 1))
                Next
                familias.Close()

                Dim conceptos As New ConceptosGastoForm()
                conocidas.Add(conceptos)
                conceptos.StartPosition = FormStartPosition.CenterScreen
                conceptos.Show()
                esperar(2500)
                marcar(conceptos, "gasto-conceptos-ventana")
                Dim cuentas As ComboBox = CampoQa(Of ComboBox)(conceptos, "cboCuenta")

                ' Seven concepts; "Luz" and "Agua" appear under both families, so each is saved
                ' once per family.
                Dim conceptosQueRehace As (String, String)() = {
                    (familiaA, "Luz"), (familiaA, "Agua"), (familiaA, "Nomina"),
                    (familiaA, "Gas"), (familiaA, "Combustible"),
                    (familiaB, "Luz"), (familiaB, "Agua")}
                Dim subRuta As Integer = 0
                For Each gc In conceptosQueRehace
                    llamar(conceptos, "Limpiar", Array.Empty(Of Object)())
                    esperar(600)
                    CampoQa(Of TextBox)(conceptos, "txtNombre").Text = gc.Item2
                    llamar(conceptos, "FijarFamilia", New Object() {familiaIds(gc.Item1)})
                    ' Only the first concept changes the account, choosing the second item, and
                    ' only when the combo holds at least two items.
                    If subRuta = 0 AndAlso cuentas.Items.Count > 1 Then
                        cuentas.SelectedIndex = 1
                    End If
                    esperar(1200)
                    ' Marks are taken for index 0, the first concept of family A, and index 5, the
                    ' first concept of family B ("Luz").
                    If subRuta = 0 OrElse subRuta = 5 Then
                        marcar(conceptos, "gasto-concepto-" & subRuta)
                    End If
                    ejecutar(conceptos, "Guardar")
                    esperar(1800)
                    If subRuta = 0 Then marcar(conceptos, "gasto-concepto-guardado")
                    subRuta += 1
                Next
                marcar(conceptos, "gasto-conceptos-todos")
                esperar(1500)
                conceptos.Close()

                Return fallas
            End If

            Dim principalId As Integer? = ClienteApi.BuscarArticuloExacto(principal)
            ok(principalId IsNot Nothing, "el principal " & principal & " existe")
            If principalId Is Nothing Then Return fallas

            catalogoArticulos = New ArticulosForm(CInt(principalId))
            conocidas.Add(catalogoArticulos)
            catalogoArticulos.StartPosition = FormStartPosition.CenterScreen
            catalogoArticulos.Show()

            esperar(2500)
            marcar(catalogoArticulos, "kilo-ficha")

            marcaPendiente = "kilo-escalas"
            ' The queued action runs on the form's thread during the following esperar; the 6500
            ' ms wait leaves room for the tab switch and the mark before the next step.
            catalogoArticulos.BeginInvoke(New Action(Sub()
                                                         ActivarPestana(catalogoArticulos)
                                                         marcar(catalogoArticulos, marcaPendiente)
                                                     End Sub))
            esperar(6500)

            Dim bultos As New List(Of (codigo As String, kg As Integer, ArtId As Integer))
            ' With the default principal these codes are D-FRIJOL-B25, D-FRIJOL-B30 and
            ' D-FRIJOL-B50.
            For Each la As (String, Integer) In {(principal & "-B25", 25), (principal & "-B30", 30), (principal & "-B50", 50)}
                llamar(catalogoArticulos, "Limpiar", Array.Empty(Of Object)())
                esperar(800)
                CampoQa(Of TextBox)(catalogoArticulos, "txtCodigo").Text = la.Item1
                CampoQa(Of TextBox)(catalogoArticulos, "txtDescripcion").Text = "FRIJOL PINTO BULTO " & la.Item2 & " KG"
                CampoQa(Of TextBox)(catalogoArticulos, "txtCorto").Text = "bulto " & la.Item2
                ok(fijarControl(CampoQa(Of ComboBox)(catalogoArticulos, "cboLinea"), linea), "familia " & linea)
                ok(fijarControl(CampoQa(Of ComboBox)(catalogoArticulos, "cboUnidadBase"), "Pieza"), "unidad base Pieza (el bulto se cuenta por pieza)")
                fijarControl(CampoQa(Of ComboBox)(catalogoArticulos, "cboImpuesto"), impuesto)
                fijarControl(CampoQa(Of ComboBox)(catalogoArticulos, "cboTipoProducto"), "Compra")
                ' The cost is 29 per kilo: 725 for 25 kg, 870 for 30 kg and 1450 for 50 kg.
                CampoQa(Of TextBox)(catalogoArticulos, "txtCosto").Text = (29 * la.Item2).ToString()
                CampoQa(Of CheckBox)(catalogoArticulos, "chkActivo").Checked = False
                esperar(1200)
                marcar(catalogoArticulos, "alta-b" & la.Item2)
                ejecutar(catalogoArticulos, "Guardar")
                esperar(2500)
                Dim bultoTexto As String = CampoQa(Of TextBox)(catalogoArticulos, "txtId").Text
                ' A positive id in the form is used directly; otherwise the code is looked up. A
                ' bag that cannot be found is left out of the list, so later steps see fewer bags.
                Dim bultoId As Integer? = If(Val(bultoTexto) > 0, CInt(Val(bultoTexto)), ClienteApi.BuscarArticuloExacto(la.Item1))
                ok(bultoId IsNot Nothing, "alta del bulto de " & la.Item2 & " kg (" & la.Item1 & ")")
                If bultoId IsNot Nothing Then bultos.Add((la.Item1, la.Item2, bultoId.Value))
            Next
            marcar(catalogoArticulos, "alta-guardado")

            Dim presentaciones As New ArticuloPresentacionesForm(principalId.Value, principal, "FRIJOL PINTO")
            conocidas.Add(presentaciones)
            presentaciones.StartPosition = FormStartPosition.CenterScreen
            presentaciones.Show()
            esperar(2500)
            marcar(presentaciones, "pres-ventana")

            ' The display order follows the bag list order: 1 for 25 kg, 2 for 30 kg, 3 for 50 kg;
            ' the conversion factor is the kilograms.
            Dim posicion As Integer = 1
            For Each lb In bultos
                CampoQa(Of TextBox)(presentaciones, "txtFuente").Text = lb.codigo
                llamar(presentaciones, "AplicarFuente", New Object() {lb.ArtId})
                CampoQa(Of TextBox)(presentaciones, "txtFactor").Text = lb.kg.ToString()
                CampoQa(Of TextBox)(presentaciones, "txtOrden").Text = posicion.ToString()
                esperar(1500)
                marcar(presentaciones, "pres-b" & lb.kg)
                ejecutar(presentaciones, "Guardar")
                esperar(2500)
                posicion += 1
            Next
            marcar(presentaciones, "pres-lista")
            ' Passes with three or more conversion rows, so rows that were already there also
            ' count.
            ok(ClienteApi.ObtenerPaqueteConversion(principalId.Value).Rows.Count >= 3, "el frijol tiene sus tres presentaciones")
            esperar(1500)
            presentaciones.Close()

            For Each lb In bultos
                llamar(catalogoArticulos, "CargarArticulo", New Object() {lb.ArtId})
                esperar(1500)
                CampoQa(Of CheckBox)(catalogoArticulos, "chkActivo").Checked = True
                ' Only the 25 kg bag gets the extra tab-switch mark before it is saved.
                If lb.kg = 25 Then
                    marcar(catalogoArticulos, "activar-b25")
                    marcaPendiente = "b25-escalas"
                    catalogoArticulos.BeginInvoke(New Action(Sub()
                                                                 ActivarPestana(catalogoArticulos)
                                                                 marcar(catalogoArticulos, marcaPendiente)
                                                             End Sub))
                    esperar(6500)
                End If
                ejecutar(catalogoArticulos, "Guardar")
                esperar(2000)
            Next
            marcar(catalogoArticulos, "bultos-activos")
            catalogoArticulos.Close()

            Dim compra As New DocumentoCompraForm(compraReferencia)
            conocidas.Add(compra)
            compra.StartPosition = FormStartPosition.CenterScreen
            compra.Show()
            esperar(2500)
            marcar(compra, "compra-ventana")
            ' With the default argument the supplier value is 0.
            CampoQa(Of ComboBox)(compra, "cboProveedor").SelectedValue = proveedorId
            esperar(1200)

            ' Maps kilograms to the quantity bought: 20 bags of 25 kg and 10 of 30 kg; the 50 kg
            ' bag is not bought.
            cantidadesCompra = New Dictionary(Of Integer, Integer) From {{25, 20}, {30, 10}}
            For Each arr In bultos.Where(Function(w) cantidadesCompra.ContainsKey(w.Item2))
                llamar(compra, "AgregarArticuloPorId", New Object() {arr.Item3, Nothing, 1D})
                esperar(800)
                Dim tablaLinea As DataTable = TryCast(CampoQa(Of DataGridView)(compra, "grid").DataSource, DataTable)
                ' Assumes the line just added is the last row of the grid's table and overwrites
                ' its quantity of 1 with the mapped amount.
                tablaLinea.Rows(tablaLinea.Rows.Count - 1)("Cantidad") = CDec(cantidadesCompra(arr.Item2))
                ' The total is recalculated because the quantity was written straight into the
                ' table.
                llamar(compra, "ActualizarTotal", Array.Empty(Of Object)())
                esperar(1200)
            Next
            marcar(compra, "compra-captura")
            ejecutar(compra, "Guardar")
            esperar(4000)
            marcar(compra, "compra-guardada")
            ' The bag count is checked only here, after the purchase is saved.
            ok(bultos.Count = 3, "los tres bultos se dieron de alta")
            compra.Close()
            esperar(1000)

        Finally

            ' Runs on normal completion, on each early Return and on exceptions, so the census
            ' timer stops ticking in every case.
            censo.Stop()

        End Try

        Return fallas
    End Function

    ''' <summary>
    ''' Reads a non-public instance field by name and converts it to T; an unknown name makes
    ''' GetField return Nothing, so the call fails.
    ''' </summary>
    Private Function CampoQa(Of T)(o As Object, nombre As String) As T
        Return CType(o.GetType().GetField(nombre,
                   Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).
            GetValue(o), T)
    End Function


End Module

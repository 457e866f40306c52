Imports System.Drawing.Imaging

' Lo que los recorridos de QA (QaRecorrido*.vb) llaman y ningun archivo traia: el estado del
' modulo, la bitacora, el bombeo de mensajes, las fotos y los recorridos generales.
Partial Public Module QaRecorrido

    ''' <summary>La bitacora del recorrido (--salida).</summary>
    Private escritor As IO.StreamWriter
    ''' <summary>--solo: solo los items del menu cuya ruta contiene este texto.</summary>
    Private soloRuta As String = ""
    Private medirTactil As Boolean
    Private aceptarApertura As Boolean
    Private totalHallazgos As Integer
    Private pagosPruebaGlobales As New List(Of String)

    Sub New()
        conocidas = New HashSet(Of Form)()
        erroresDelPaso = New List(Of String)()
        eventosDelPaso = New List(Of String)()
        yaCapturadas = New HashSet(Of String)()
    End Sub

    Private Sub Escribir(texto As String)
        Console.WriteLine(texto)
        If escritor Is Nothing Then Return
        escritor.WriteLine(texto)
        escritor.Flush()
    End Sub

    ''' <summary>El valor que sigue a <paramref name="nombre"/> en la linea de comandos.</summary>
    Private Function Argumento(args() As String, nombre As String, predeterminado As String) As String
        Dim i = Array.FindIndex(args, Function(a) a.Equals(nombre, StringComparison.OrdinalIgnoreCase))
        Return If(i >= 0 AndAlso i + 1 < args.Length, args(i + 1), predeterminado)
    End Function

    ''' <summary>Atiende los mensajes de la interfaz durante <paramref name="milisegundos"/>.</summary>
    Private Sub Bombear(milisegundos As Integer)
        Dim hasta = DateTime.UtcNow.AddMilliseconds(milisegundos)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While DateTime.UtcNow < hasta
    End Sub

    Private Function Resumir(ex As Exception) As String
        Dim texto = ex.GetType().Name & ": " & ex.Message
        If ex.InnerException IsNot Nothing Then Return texto & " <- " & Resumir(ex.InnerException)
        ' Donde salto: el primer renglon de la pila.
        Dim pila = If(ex.StackTrace, "").Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        If pila.Length > 0 Then texto &= " (" & pila(0).Trim() & ")"
        Return texto
    End Function

    Private Function TodosLosControles(raiz As Control) As IEnumerable(Of Control)
        Dim lista As New List(Of Control)
        For Each c As Control In raiz.Controls
            lista.Add(c)
            lista.AddRange(TodosLosControles(c))
        Next
        Return lista
    End Function

    Private Function BotonesDentro(raiz As Control) As List(Of Button)
        Return TodosLosControles(raiz).OfType(Of Button)().ToList()
    End Function

    ''' <summary>Fotografia lo que se ve de la ventana (Form.DrawToBitmap no pinta los controles en Mono).</summary>
    Private Sub GuardarImagen(ventana As Control, nombre As String)
        If String.IsNullOrEmpty(carpetaImagenes) OrElse ventana Is Nothing OrElse ventana.IsDisposed OrElse Not ventana.Visible Then Return
        Try
            Dim area = If(TypeOf ventana Is Form, ventana.Bounds, ventana.RectangleToScreen(ventana.ClientRectangle))
            area.Intersect(Screen.FromControl(ventana).Bounds)
            Using foto As New Bitmap(Math.Max(area.Width, 1), Math.Max(area.Height, 1))
                Using g = Graphics.FromImage(foto)
                    g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                End Using
                IO.Directory.CreateDirectory(carpetaImagenes)
                Dim archivo = String.Concat(nombre.Split(IO.Path.GetInvalidFileNameChars()))
                foto.Save(IO.Path.Combine(carpetaImagenes, archivo & ".png"), ImageFormat.Png)
            End Using
        Catch ex As Exception
            Escribir($"        (sin foto de {nombre}: {Resumir(ex)})")
        End Try
    End Sub

    Private Sub GuardarPantalla(ventana As Control, nombre As String)
        GuardarImagen(ventana, nombre)
    End Sub

    ''' <summary>
    ''' El vigilante: cada ventana que se abre sin que el recorrido la conozca se anota en los
    ''' eventos del paso y se fotografia; un modal (avisos, preguntas) se contesta para que el
    ''' recorrido siga: "Si"/Aceptar con --contestar-si, si no Cancelar.
    ''' </summary>
    Private Sub VigilarVentanas(remitente As Object, e As EventArgs)
        For Each ventana In Application.OpenForms.Cast(Of Form)().ToList()
            If Not ventana.Visible OrElse conocidas.Contains(ventana) Then Continue For
            conocidas.Add(ventana)
            Dim texto = TextoDelAviso(ventana)
            eventosDelPaso.Add($"abrio {ventana.GetType().Name} '{ventana.Text}'{If(texto <> "", ": " & texto.Replace(Environment.NewLine, " "), "")}")
            If ventana.GetType().Name = "MessageBoxForm" AndAlso (ventana.Text & texto).IndexOf("error", StringComparison.OrdinalIgnoreCase) >= 0 Then erroresDelPaso.Add($"{ventana.Text}: {texto}")
            GuardarImagen(ventana, "aviso-" & ventana.GetType().Name)
            ' --aceptar-apertura: la caja se abre (la pregunta del punto de venta se contesta que si y la apertura se acepta
            ' con su boton); si el servidor la rechaza, la ventana se cierra como las demas.
            If aceptarApertura AndAlso TypeOf ventana Is CajaAperturaForm Then
                ventana.BeginInvoke(New Action(Sub()
                                                   ventana.AcceptButton.PerformClick()
                                                   If ventana.Visible Then ventana.Close()
                                               End Sub))
                Continue For
            End If
            If ventana.Modal Then
                ventana.DialogResult = If(contestarSi OrElse (aceptarApertura AndAlso ventana.Text = "Punto de venta"), DialogResult.Yes, DialogResult.Cancel)
                If ventana.Visible Then ventana.Close()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Al terminar, las ventanas que quedaron (las del recorrido y los avisos que contesto) se desechan con la
    ''' interfaz viva: Mono las finalizaria al salir, con GDI+ ya cerrado, y el proceso caeria con otro codigo.
    ''' </summary>
    Public Sub DesecharVentanas()
        For Each ventana In conocidas.Concat(Application.OpenForms.Cast(Of Form)()).Distinct().ToList()
            Try
                If Not ventana.IsDisposed Then ventana.Dispose()
            Catch ex As Exception
                Console.WriteLine($"(al desechar {ventana.GetType().Name}: {Resumir(ex)})")
            End Try
        Next
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>El texto de un MessageBox de Mono (un Form que pinta su mensaje) o de las etiquetas de la ventana.</summary>
    Private Function TextoDelAviso(ventana As Form) As String
        Dim campo = ventana.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If campo IsNot Nothing Then Return Convert.ToString(campo.GetValue(ventana))
        Return String.Join(" | ", TodosLosControles(ventana).OfType(Of Label)().Select(Function(l) l.Text.Trim()).Where(Function(t) t <> "").Take(3))
    End Function

#Region "  Un paso: abrir, mirar, medir y cerrar"

    ''' <summary>
    ''' Abre una pantalla (<paramref name="abrir"/>), espera, anota lo que paso, la fotografia,
    ''' mide su layout y cierra lo que abrio. Devuelve True cuando el paso no dejo errores.
    ''' </summary>
    Private Function Paso(numero As Integer, nombre As String, abrir As Action) As Boolean
        erroresDelPaso.Clear()
        eventosDelPaso.Clear()
        Dim antes = Application.OpenForms.Cast(Of Form)().ToList()
        Escribir($"#{numero} {nombre}")
        Try
            abrir.Invoke()
        Catch ex As Exception
            erroresDelPaso.Add(Resumir(ex))
        End Try
        Bombear(700)
        Dim nuevas = Application.OpenForms.Cast(Of Form)().Where(Function(f) Not antes.Contains(f)).ToList()
        For Each ventana In nuevas.Where(Function(f) f.Visible)
            Dim medida = $"{ventana.Width}x{ventana.Height}"
            ' Un control que se sale del area de su contenedor (sin barra de desplazamiento) no se ve entero.
            Dim fuera = TodosLosControles(ventana).Where(Function(c) c.Visible AndAlso c.Parent IsNot Nothing AndAlso
                            Not (TypeOf c.Parent Is ScrollableControl AndAlso DirectCast(c.Parent, ScrollableControl).AutoScroll) AndAlso
                            (c.Right > c.Parent.ClientSize.Width + 2 OrElse c.Bottom > c.Parent.ClientSize.Height + 2)).ToList()
            Escribir($"  OK    abrio {ventana.GetType().Name} '{ventana.Text}' {medida}")
            For Each c In fuera.Take(5)
                totalHallazgos += 1
                Escribir($"  .     layout: {c.GetType().Name} '{c.Name}' se sale de {c.Parent.Name} ({c.Bounds} en {c.Parent.ClientSize})")
            Next
            If capturarTodo OrElse Not String.IsNullOrEmpty(carpetaImagenes) Then GuardarImagen(ventana, $"{numero:000}-{ventana.GetType().Name}")
        Next
        For Each li In eventosDelPaso
            Escribir($"        {li}")
        Next
        Dim sinErrores = erroresDelPaso.Count = 0
        If Not sinErrores Then
            totalErrores += 1
            For Each li In erroresDelPaso
                Escribir($"   *** {li}")
            Next
        End If
        For Each ventana In nuevas
            Try
                If Not ventana.IsDisposed Then ventana.Close() : ventana.Dispose()
            Catch ex As Exception
                Escribir($"   *** al cerrar {ventana.GetType().Name}: {Resumir(ex)}")
            End Try
        Next
        Bombear(100)
        ' Las pantallas que no terminaron de crearse se finalizan ahora, con la interfaz viva
        ' (al salir del programa, Mono ya no puede medir sus fuentes).
        conocidas.RemoveWhere(Function(f) f.IsDisposed)
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Return sinErrores
    End Function

    Private Sub Apuntar(progreso As String, numero As Integer)
        If progreso <> "" Then IO.File.WriteAllText(progreso, numero.ToString())
    End Sub

    ''' <summary>Las hojas del menu (las que abren algo), con su ruta "Menu > Submenu > Item".</summary>
    Private Function HojasDelMenu(items As ToolStripItemCollection, ruta As String) As List(Of Tuple(Of String, ToolStripMenuItem))
        Dim hojas As New List(Of Tuple(Of String, ToolStripMenuItem))
        For Each item In items.OfType(Of ToolStripMenuItem)()
            Dim rutaItem = If(ruta = "", "", ruta & " > ") & item.Text.Replace("&", "")
            If item.DropDownItems.Count > 0 Then
                hojas.AddRange(HojasDelMenu(item.DropDownItems, rutaItem))
            ElseIf item.Enabled Then
                hojas.Add(Tuple.Create(rutaItem, item))
            End If
        Next
        Return hojas
    End Function

    ''' <summary>Lo que cierra la sesion o el programa no se aprieta en un recorrido.</summary>
    Private Function SaleDelPrograma(texto As String) As Boolean
        Return {"salir", "cerrar sesi", "cambiar de usuario", "cambiar usuario", "reiniciar", "actualiza"}.Any(Function(p) texto.IndexOf(p, StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    ''' <summary>Menu por menu: aprieta cada hoja del menu de la pantalla y revisa lo que abre.</summary>
    Private Sub RecorrerMenu(pantalla As Form, desde As Integer, progreso As String)
        Dim menus = TodosLosControles(pantalla).OfType(Of MenuStrip)().ToList()
        Dim hojas = menus.SelectMany(Function(m) HojasDelMenu(m.Items, "")).
                    Where(Function(h) soloRuta = "" OrElse h.Item1.IndexOf(soloRuta, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        Escribir($"El menu de {pantalla.GetType().Name} tiene {hojas.Count} items que abren algo.")
        For i = desde To hojas.Count - 1
            Dim hoja = hojas(i)
            If SaleDelPrograma(hoja.Item1) Then
                Escribir($"#{i} {hoja.Item1}  (no se aprieta: sale del programa)")
            Else
                Paso(i, hoja.Item1, Sub() hoja.Item2.PerformClick())
            End If
            Apuntar(progreso, i + 1)
        Next
    End Sub

    ''' <summary>Reflexion sobre Forms: abre cada pantalla del programa que se crea sin argumentos.</summary>
    Private Sub RecorrerFormsPorReflexion(desde As Integer, progreso As String)
        Dim tipos = GetType(QaRecorridoAncla).Assembly.GetTypes().
                    Where(Function(t) GetType(Form).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso Not t.ContainsGenericParameters AndAlso
                                      t.GetConstructor(Type.EmptyTypes) IsNot Nothing AndAlso Not SaleDelPrograma(t.Name) AndAlso
                                      t IsNot GetType(LoginForm) AndAlso Not t.Name.EndsWith("ShellForm") AndAlso t IsNot GetType(PrincipalForm) AndAlso
                                      (soloRuta = "" OrElse t.Name.IndexOf(soloRuta, StringComparison.OrdinalIgnoreCase) >= 0)).
                    OrderBy(Function(t) t.Name, StringComparer.Ordinal).ToList()
        Escribir($"Pantallas que se abren sin argumentos: {tipos.Count}")
        For i = desde To tipos.Count - 1
            Dim tipo = tipos(i)
            Paso(i, tipo.Name, Sub()
                                   Dim ventana = DirectCast(Activator.CreateInstance(tipo), Form)
                                   ventana.Show()
                               End Sub)
            Apuntar(progreso, i + 1)
        Next
    End Sub

#End Region

#Region "  Los recorridos de almacen, checador y buscador"

    ''' <summary>El escritorio de almacen: cada uno de sus botones abre su pantalla sin error.</summary>
    Private Function ProbarAlmacen(pantalla As Form) As Integer
        Dim fallas = 0
        Dim botones = BotonesDentro(pantalla).Where(Function(b) b.Visible AndAlso b.Enabled AndAlso Not SaleDelPrograma(b.Text)).ToList()
        Escribir($"El escritorio de almacen tiene {botones.Count} botones.")
        If botones.Count = 0 Then fallas += 1
        For i = 0 To botones.Count - 1
            Dim boton = botones(i)
            Dim ok = Paso(i, $"boton '{boton.Text.Replace(Environment.NewLine, " ")}'", Sub() boton.PerformClick())
            Escribir($"  {If(ok, "OK   ", "FALLA")} el boton '{boton.Text.Replace(Environment.NewLine, " ")}' abre sin error")
            If Not ok Then fallas += 1
        Next
        Return fallas
    End Function

    ''' <summary>El checador: cada item del menu de checador y checadas abre su pantalla sin error.</summary>
    Private Function ProbarChecador(pantalla As Form) As Integer
        Dim fallas = 0
        Dim hojas = TodosLosControles(pantalla).OfType(Of MenuStrip)().SelectMany(Function(m) HojasDelMenu(m.Items, "")).
                    Where(Function(h) h.Item1.IndexOf("checad", StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        Escribir($"Items del checador en el menu: {hojas.Count}")
        If hojas.Count = 0 Then fallas += 1
        ' Sin la licencia del modulo el menu no trae el checador: se dice, y el recorrido sigue fallando.
        If hojas.Count = 0 AndAlso Not ModulosPorCategoria.CategoriaDisponible(ModulosPorCategoria.CatCheckadores) Then Escribir("  FALLA el menu Checadores no sale: este servidor no da licencia al modulo CHECADORES (limite de la licencia, no de las pantallas)")
        For i = 0 To hojas.Count - 1
            Dim hoja = hojas(i)
            Dim ok = Paso(i, hoja.Item1, Sub() hoja.Item2.PerformClick())
            Escribir($"  {If(ok, "OK   ", "FALLA")} {hoja.Item1} abre sin error")
            If Not ok Then fallas += 1
        Next
        Return fallas
    End Function

    ''' <summary>
    ''' El buscador sigue al empleado: con el combo de sucursal en otra sucursal, elegir a un
    ''' empleado (SeguirAlEmpleado) deja el combo en la sucursal del empleado.
    ''' </summary>
    Private Function ProbarSeguirAlEmpleado() As Integer
        Dim fallas = 0
        Dim sucursales = ClienteApi.ObtenerSucursalesCatalogo()
        Dim empleados = ClienteApi.NominaEmpleados()
        Dim empleado = empleados.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) empleados.Columns.Contains("sucursal_id") AndAlso Not IsDBNull(r("sucursal_id")))
        If empleado Is Nothing OrElse sucursales.Rows.Count < 2 Then
            Escribir($"  FALLA hace falta un empleado con sucursal y dos sucursales (empleados {empleados.Rows.Count}, sucursales {sucursales.Rows.Count})")
            Return 1
        End If
        Dim suya = Convert.ToInt32(empleado("sucursal_id"))
        Using ventana As New Form With {.Text = "QA buscador"}
            Dim combo As New ComboBox
            ventana.Controls.Add(combo)
            conocidas.Add(ventana)
            ventana.Show()
            modNominaUi.PoblarComboDe(combo, sucursales, "id", "nombre")
            Dim otra = sucursales.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToInt32(r("id"))).First(Function(id) id <> suya)
            modNominaUi.SeleccionarId(combo, otra)
            Dim siguio = modNominaUi.SeguirAlEmpleado(combo, Convert.ToInt32(empleado("id")))
            Dim quedo = modNominaUi.IdSeleccionado(combo)
            Escribir($"  {If(siguio AndAlso quedo = suya, "OK   ", "FALLA")} el combo paso de la sucursal {otra} a la del empleado ({suya}); quedo en {quedo}")
            If Not (siguio AndAlso quedo = suya) Then fallas += 1
            GuardarImagen(ventana, "buscador")
        End Using
        Return fallas
    End Function

    ''' <summary>
    ''' La venta sin servidor: con la contingencia preparada para la caja, las consultas que la
    ''' pantalla de venta hace al cobrar se contestan en la maquina cuando el servidor no esta.
    ''' </summary>
    Private Function ProbarVentaSinServidor(args() As String) As Integer
        Dim fallas = 0
        Dim cajaId = CInt(Val(Argumento(args, "--caja", "1")))
        Offline.ContingenciaCliente.Preparar(cajaId)
        For Each camino In {"/api/caja/turno-vigencia", "/api/promociones/evaluar", "/api/ventas/bajo-costo/evaluar", "/api/terminal/para-cobro"}
            Dim respuesta = Offline.ContingenciaCliente.RespuestaLocal(camino)
            Dim ok = respuesta IsNot Nothing AndAlso respuesta.IsSuccessStatusCode
            Escribir($"  {If(ok, "OK   ", "FALLA")} sin servidor se contesta {camino}{If(respuesta Is Nothing, " (sin respuesta local)", $" ({CInt(respuesta.StatusCode)})")}")
            If Not ok Then fallas += 1
        Next
        Return fallas
    End Function

#End Region

#Region "  Lo que llaman los recorridos de la caja, el catalogo y los avisos"

    ''' <summary>El ultimo articulo que se cobro en la caja (CajearSi): los dialogos de precios son los suyos.</summary>
    Private articuloEnCaja As Integer
    ''' <summary>La ventana de prueba que NuevoFormularioPruebas prepara y CorridaConResumen corre.</summary>
    Private ventanaDePrueba As Form

    Private Function VentaAbiertaEnCaja() As Form
        Return Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso (TypeOf f Is VentaForm OrElse TypeOf f Is VentaTactilForm))
    End Function

    Private Function CampoPrivado(o As Object, nombre As String) As Object
        Dim campo = o.GetType().GetField(nombre, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
        Return If(campo Is Nothing, Nothing, campo.GetValue(o))
    End Function

    ''' <summary>La pistola del codigo de barras: el foco va a la captura de la venta abierta.</summary>
    Private Sub BipDeCodigoDeBarras(shell As Form, codigo As String)
        Dim venta = VentaAbiertaEnCaja()
        Dim captura = If(venta Is Nothing, Nothing, TryCast(CampoPrivado(venta, "txtCodigo"), TextBox))
        If captura Is Nothing Then Return
        captura.Focus()
        If codigo IsNot Nothing Then captura.Text = codigo
    End Sub

    ''' <summary>Cobra en la caja el articulo, si hay una venta abierta: lo agrega como lo hace su captura.</summary>
    Private Sub CajearSi(shell As Form, articulo As Integer)
        articuloEnCaja = articulo
        Dim venta = VentaAbiertaEnCaja()
        If venta Is Nothing OrElse articulo <= 0 Then Return
        Dim agregar = venta.GetType().GetMethod("AgregarArticulo", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, {GetType(Integer)}, Nothing)
        If agregar Is Nothing Then
            eventosDelPaso.Add($"{venta.GetType().Name} no agrega articulos por id")
            Return
        End If
        agregar.Invoke(venta, New Object() {articulo})
    End Sub

    ''' <summary>True cuando el detalle de la venta tiene un renglon del articulo.</summary>
    Private Function BuscarRenglon(venta As Form, articulo As Integer) As Boolean
        Dim detalle = TryCast(CampoPrivado(venta, "detalle"), DataTable)
        Return detalle IsNot Nothing AndAlso detalle.Rows.Cast(Of DataRow)().Any(Function(r) r.RowState <> DataRowState.Deleted AndAlso Convert.ToInt32(r("articulo_id")) = articulo)
    End Function

    ''' <summary>Lo que la venta trae en sus renglones: cantidad por precio.</summary>
    Private Function ExplicarAviso(venta As Form) As String
        Dim detalle = TryCast(CampoPrivado(venta, "detalle"), DataTable)
        If detalle Is Nothing Then Return "(la venta no tiene detalle)"
        Return String.Join(", ", detalle.Rows.Cast(Of DataRow)().Where(Function(r) r.RowState <> DataRowState.Deleted).
                                 Select(Function(r) $"{Convert.ToDecimal(r("cantidad")):0.##} x {Convert.ToDecimal(r("precio_unitario")):0.00}"))
    End Function

    Private Function EstaAlPrecio(renglon As DataRow, precio As Decimal) As Boolean
        Return Math.Abs(Convert.ToDecimal(renglon("precio_unitario")) - precio) < 0.01D
    End Function

    ''' <summary>Los precios del articulo que se cobro (mas o menos precios a la vista).</summary>
    Private Function abrirPrecios(rotulo As String, vista As Integer) As Form
        Return New PreciosArticuloCajaForm(articuloEnCaja, Sesion.SucursalPrincipalID) With {.Text = $"{rotulo} ({vista})"}
    End Function

    ''' <summary>La caja sin suponer su modo: se anota con que venta abrio y sus botones de modo, y se fotografia.</summary>
    Private Sub VisitarModoCajeroNoSupongas(shell As Form, venta As Form)
        venta = If(venta, VentaAbiertaEnCaja())
        Dim botones = If(venta Is Nothing, New List(Of Button)(), BotonesDentro(venta).Where(Function(b) b.Visible AndAlso b.Name.StartsWith("btnModo")).ToList())
        Escribir($"    la caja abrio {If(venta Is Nothing, "sin venta", venta.GetType().Name)}; botones de modo: {String.Join(", ", botones.Select(Function(b) b.Text))}")
        GuardarImagen(If(venta, shell), "modo-cajero")
    End Sub

    ''' <summary>
    ''' El credito rapido del cliente de ese renglon, tecleado en su ventana: limite, dias, abono y,
    ''' con tocarEstado, el boton de estado (activo o suspendido). True cuando se guardo.
    ''' </summary>
    Private Function TeclearCreditoRapido(fila As DataGridViewRow, limite As String, dias As String, abono As String, tocarEstado As Boolean, bloqueado As Boolean) As Boolean
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim valor = Function(col As String) As Decimal
                        Return If(Not fila.DataGridView.Columns.Contains(col) OrElse IsDBNull(fila.Cells(col).Value), 0D, Convert.ToDecimal(fila.Cells(col).Value))
                    End Function
        Using ventana As New CreditoRapidoClienteForm(CInt(fila.Cells("id").Value), Convert.ToString(fila.Cells("nombre").Value), valor("saldo"),
                                                      valor("limite_credito"), CInt(valor("dias_credito")), valor("abono_minimo"), CBool(fila.Cells("bloqueado").Value))
            conocidas.Add(ventana)
            ventana.Show()
            Bombear(300)
            Dim numeros = TodosLosControles(ventana).OfType(Of NumericUpDown)().OrderBy(Function(n) n.Top).ToList()
            numeros(0).Value = Decimal.Parse(limite, inv)
            numeros(1).Value = Decimal.Parse(dias, inv)
            numeros(2).Value = Decimal.Parse(abono, inv)
            Dim estado = TodosLosControles(ventana).OfType(Of CheckBox)().First()
            If tocarEstado Then estado.Checked = Not estado.Checked Else estado.Checked = bloqueado
            BotonesDentro(ventana).First(Function(b) b.Text = "Guardar").PerformClick()
            Bombear(1000)
            Return ventana.DialogResult = DialogResult.OK
        End Using
    End Function

    ''' <summary>Dias de credito, abono minimo y bloqueo del cliente, como los tiene el servidor.</summary>
    Private Function LeerCreditoRapido(idCliente As Integer) As (Integer, Decimal, Boolean)
        Dim r = ClienteApi.ObtenerClienteDetalle(idCliente).Rows(0)
        Dim numero = Function(col As String) As Decimal
                         Return If(r.Table.Columns.Contains(col) AndAlso Not IsDBNull(r(col)), Convert.ToDecimal(r(col)), 0D)
                     End Function
        Return (CInt(numero("plazo_credito_dias")), numero("limite_pago_efectivo"),
                r.Table.Columns.Contains("bloquear_venta") AndAlso Not IsDBNull(r("bloquear_venta")) AndAlso CBool(r("bloquear_venta")))
    End Function

    ''' <summary>La busqueda de la ficha de articulos abierta, sobre lo que tenga escrito.</summary>
    Private Sub EscribirBuscar()
        Dim ficha = Application.OpenForms.OfType(Of ArticulosForm)().LastOrDefault()
        If ficha Is Nothing Then Return
        Dim buscar = GetType(ArticulosForm).GetMethod("Buscar", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If buscar IsNot Nothing Then buscar.Invoke(ficha, Nothing)
    End Sub

    ''' <summary>Mientras se registra un pago: anota y contesta los avisos que salen.</summary>
    Private Sub AtraparPagos(remitente As Object, e As EventArgs)
        For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.Modal AndAlso Not conocidas.Contains(f)).ToList()
            conocidas.Add(ventana)
            pagosPruebaGlobales.Add($"{ventana.Text}: {TextoDelAviso(ventana)}")
            ventana.DialogResult = DialogResult.OK
        Next
    End Sub

    Private Function UsuarioDeProbar(nombre As String) As String
        Return $"{nombre} ({Sesion.Actual?.NombreUsuarioActual})"
    End Function

    ''' <summary>Una ventana vacia a nombre de quien prueba; CorridaConResumen la abre.</summary>
    Private Function NuevoFormularioPruebas(titulo As String, usuario As String) As Form
        ventanaDePrueba = New Form With {.Text = $"{titulo} - {usuario}", .Width = 1300, .Height = 700, .StartPosition = FormStartPosition.CenterScreen}
        conocidas.Add(ventanaDePrueba)
        Return ventanaDePrueba
    End Function

    ''' <summary>Corre la ventana de prueba preparada (hasta que la prueba la cierra) y escribe el resumen.</summary>
    Private Sub CorridaConResumen(ByRef fallas As Integer)
        If ventanaDePrueba IsNot Nothing Then
            Dim ventana = ventanaDePrueba
            ventanaDePrueba = Nothing
            ventana.ShowDialog()
        End If
        Escribir($" Comprobaciones que fallaron: {fallas}")
    End Sub

#End Region

#Region "  Las llamadas de Windows, con los metodos de Control (Mono no trae user32)"

    Private Const BM_CLICK As Integer = &HF5

    Private Function GetCurrentThreadId() As Integer
        Return Threading.Thread.CurrentThread.ManagedThreadId
    End Function

    ''' <summary>Las ventanas visibles del programa (las del hilo de la interfaz).</summary>
    Private Function EnumThreadWindows(hilo As Integer, alVer As EnumWindowsProc, dato As IntPtr) As Boolean
        For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
            If Not alVer(ventana.Handle, dato) Then Return False
        Next
        Return True
    End Function

    Private Function HijosDe(ventana As IntPtr) As List(Of IntPtr)
        Dim elemento = Control.FromHandle(ventana)
        If elemento Is Nothing Then Return New List(Of IntPtr)()
        Return TodosLosControles(elemento).Select(Function(c) c.Handle).ToList()
    End Function

    Private Function TextoDe(ventana As IntPtr) As String
        Dim elemento = Control.FromHandle(ventana)
        If TypeOf elemento Is Form Then
            Dim aviso = TextoDelAviso(DirectCast(elemento, Form))
            If elemento.Controls.Count = 0 AndAlso aviso <> "" Then Return elemento.Text
        End If
        Return If(elemento Is Nothing, "", elemento.Text)
    End Function

    ''' <summary>La clase de ventana de Windows: Static para etiquetas, Button para botones.</summary>
    Private Function ClaseDe(ventana As IntPtr) As String
        Dim elemento = Control.FromHandle(ventana)
        If TypeOf elemento Is Label Then Return "Static"
        If TypeOf elemento Is ButtonBase Then Return "Button"
        Return If(elemento Is Nothing, "", elemento.GetType().Name)
    End Function

    Private Function SetForegroundWindow(ventana As IntPtr) As Boolean
        Dim forma = TryCast(Control.FromHandle(ventana), Form)
        If forma Is Nothing Then Return False
        forma.Activate()
        Return True
    End Function

    ''' <summary>Solo lo que pide el recorrido: HWND_TOPMOST.</summary>
    Private Function SetWindowPos(ventana As IntPtr, despuesDe As IntPtr, x As Integer, y As Integer, ancho As Integer, alto As Integer, banderas As Integer) As Boolean
        Dim forma = TryCast(Control.FromHandle(ventana), Form)
        If forma Is Nothing Then Return False
        forma.TopMost = (despuesDe = New IntPtr(-1))
        Return True
    End Function

    ''' <summary>Como en Windows: el rectangulo trae izquierda, arriba, derecha y abajo.</summary>
    Private Function GetWindowRect(ventana As IntPtr, ByRef rect As Rectangle) As Boolean
        Dim elemento = Control.FromHandle(ventana)
        If elemento Is Nothing Then Return False
        Dim area = If(TypeOf elemento Is Form, elemento.Bounds, elemento.RectangleToScreen(elemento.ClientRectangle))
        rect = New Rectangle(area.Left, area.Top, area.Right, area.Bottom)
        Return True
    End Function

    Private Function PostMessage(ventana As IntPtr, mensaje As Integer, w As IntPtr, l As IntPtr) As Boolean
        Dim boton = TryCast(Control.FromHandle(ventana), Button)
        If boton Is Nothing OrElse mensaje <> BM_CLICK Then Return False
        boton.BeginInvoke(New Action(AddressOf boton.PerformClick))
        Return True
    End Function

#End Region

End Module

''' <summary>
''' --qa-conexiones: el archivo de conexiones guardadas se lee, se guarda y se vuelve a leer
''' igual (la importacion lo lee asi), en una copia temporal para no tocar el del equipo.
''' </summary>
Friend Module QaConexionesGuardadas

    Public Function Ejecutar(salida As String) As Integer
        Dim lineas As New List(Of String)
        Dim fallas = 0
        Dim original = ConexionesGuardadas.RutaArchivo
        Dim prueba = IO.Path.Combine(IO.Path.GetTempPath(), $"qa-conexiones-{Guid.NewGuid():N}.json")
        Try
            Dim lista = ConexionesGuardadas.Cargar()
            lineas.Add($"Conexiones guardadas en {original}: {lista.Conexiones.Count}")
            For Each c In lista.Conexiones
                lineas.Add($"  {c.EtiquetaServidor}")
            Next
            ConexionesGuardadas.RutaArchivo = prueba
            Dim copia = ConexionesGuardadas.Deserializar(ConexionesGuardadas.Serializar(lista))
            copia.Conexiones.Add(New ConexionesGuardadas.ConexionGuardada With {.Nombre = "QA", .Url = "http://127.0.0.1:5080", .BaseDatos = "qa", .Esquema = "public"})
            ConexionesGuardadas.Guardar(copia)
            Dim leida = ConexionesGuardadas.Cargar()
            Dim qa = leida.Buscar("QA")
            Dim ok = leida.Conexiones.Count = lista.Conexiones.Count + 1 AndAlso qa IsNot Nothing AndAlso qa.Url = "http://127.0.0.1:5080" AndAlso qa.BaseDatos = "qa"
            lineas.Add($"  {If(ok, "OK   ", "FALLA")} una conexion guardada se lee de vuelta igual ({leida.Conexiones.Count} fichas)")
            If Not ok Then fallas += 1
        Catch ex As Exception
            lineas.Add($"   *** LA PRUEBA SE INTERRUMPIO: {ex.GetType().Name}: {ex.Message}")
            fallas += 1
        Finally
            ConexionesGuardadas.RutaArchivo = original
            If IO.File.Exists(prueba) Then IO.File.Delete(prueba)
        End Try
        lineas.Add($" FIN. Comprobaciones que fallaron: {fallas}")
        For Each li In lineas
            Console.WriteLine(li)
        Next
        If salida <> "" Then IO.File.WriteAllLines(salida, lineas)
        Return If(fallas > 0, 1, 0)
    End Function

End Module

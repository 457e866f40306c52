Option Strict On

''' <summary>
''' Pone bajo el cuadro principal de cada listado con filtro un letrero con
''' cuantos renglones se muestran, las sumas de las columnas de dinero y,
''' cuando el formulario no los trae, botones para imprimir y exportar a
''' Excel y PDF. El letrero se pone al dia cuando cambian los renglones.
''' </summary>
Public Module ConteoGrid
    Private Const AnchoMinimo As Integer = 300 ' cuadros mas angostos no cuentan como principales
    Private Const AltoMinimo As Integer = 100 ' ni los mas bajos
    Private Const AltoMinimoTrasEncoger As Integer = 70 ' alto que le debe quedar al cuadro tras ceder el sitio
    Private Const PrefijoEtiqueta As String = "lblConteoGrid" ' con este prefijo se reconocen los letreros propios
    ''' <summary>
    ''' A ConditionalWeakTable does not keep the grid alive; its state goes away together with the
    ''' grid.
    ''' </summary>
    Private ReadOnly estados As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, Estado)
    Private ReadOnly exentos As New Runtime.CompilerServices.ConditionalWeakTable(Of Form, Object)

    Private Class Estado
        Public Etiqueta As Label
        ''' <summary>
        ''' -1 means "not set"; the total then comes from the source, and the cap is off.
        ''' </summary>
        Public Total As Integer = -1
        Public Tope As Integer = -1
        Public Sustantivo As String = "registros"
        Public Extra As Integer = 0   ' renglones de mas que no cuentan
        Public SoloSumas As Boolean = False ' solo las sumas, sin el conteo
    End Class

    ''' <summary>
    ''' Las palabras que, en el texto de un boton, dicen que el formulario
    ''' trae filtro.
    ''' </summary>
    Public ReadOnly PalabrasDeFiltro() As String = {"buscar", "filtrar", "consultar", "actualizar", "aplicar", "refrescar"}

    ''' <summary>
    ''' Marca un formulario para que AplicarEnFormulario no le ponga letrero.
    ''' </summary>
    Public Sub NoAplica(frm As Form)
        If frm Is Nothing Then Exit Sub
        ' Add throws on a key that is already there, so the old entry is removed first and calling
        ' this twice is harmless.
        exentos.Remove(frm)
        exentos.Add(frm, New Object())
    End Sub

    Public Function EstaExento(frm As Form) As Boolean
        Dim dato As Object = Nothing
        Return frm IsNot Nothing AndAlso exentos.TryGetValue(frm, dato)
    End Function

    ''' <summary>
    ''' Pone a mano el total real de renglones del cuadro; -1 deja que se
    ''' tome del origen cuando se puede.
    ''' </summary>
    Public Sub FijarTotal(grid As DataGridView, total As Integer)
        If grid Is Nothing Then Exit Sub
        EstadoDe(grid).Total = total
        Refrescar(grid)
    End Sub

    ''' <summary>
    ''' Pone el tope de renglones que trae el catalogo; cuando se alcanza,
    ''' el letrero lo avisa. -1 lo quita.
    ''' </summary>
    Public Sub FijarTope(grid As DataGridView, tope As Integer)
        If grid Is Nothing Then Exit Sub
        EstadoDe(grid).Tope = tope
        Refrescar(grid)
    End Sub

    ''' <summary>
    ''' Cuantos renglones de mas no se cuentan en la cifra; mientras haya
    ''' alguno, el letrero no lleva sumas.
    ''' </summary>
    Public Sub FijarRenglonesExtra(grid As DataGridView, cuantos As Integer)
        If grid Is Nothing Then Exit Sub
        EstadoDe(grid).Extra = Math.Max(0, cuantos)
        Refrescar(grid)
    End Sub

    ''' <summary>
    ''' Pone el sustantivo que va con la cifra en el letrero; por defecto
    ''' es registros.
    ''' </summary>
    Public Sub FijarSustantivo(grid As DataGridView, sustantivo As String)
        If grid Is Nothing Then Exit Sub
        EstadoDe(grid).Sustantivo = sustantivo
        Refrescar(grid)
    End Sub

    Private Function EstadoDe(grid As DataGridView) As Estado
        ' The state is created on first use, so FijarTotal and the other setters can run before
        ' Mostrar, and their values are used once the label exists.
        Return estados.GetValue(grid, Function(g) New Estado())
    End Function

    '=========== La pasada por formulario ===========

    ''' <summary>
    ''' Si el formulario trae filtro y no esta exento, pone el letrero al
    ''' cuadro principal de cada contenedor. Si el formulario ya dice
    ''' cuantos renglones muestra, el letrero lleva solo las sumas.
    ''' </summary>
    Public Sub AplicarEnFormulario(frm As Form)
        If frm Is Nothing OrElse EstaExento(frm) OrElse Not TieneFiltro(frm) Then Exit Sub
        ' This is checked once for the whole form, before any label is added.
        Dim yaDice As Boolean = YaDiceCuantos(frm)
        For Each contenedor In ContenedoresDeListado(frm)
            Dim grid = RejillaPrincipal(contenedor)
            If grid IsNot Nothing Then Mostrar(grid, yaDice)
        Next
    End Sub

    ''' <summary>
    ''' Los contenedores donde podria vivir el listado: las hojas de las
    ''' pestañas y, si no las trae, el cuerpo completo del formulario.
    ''' </summary>
    Private Iterator Function ContenedoresDeListado(frm As Form) As IEnumerable(Of Control)
        Dim pestañas = TodosLosControles(frm).OfType(Of TabPage)().ToList()
        If pestañas.Count > 0 Then
            For Each p In pestañas
                Yield p
            Next
        Else
            Yield frm
        End If
    End Function

    ''' <summary>
    ''' El cuadro principal del contenedor: el de mayor area entre los que
    ''' tienen el ancho y el alto minimos.
    ''' </summary>
    Private Function RejillaPrincipal(contenedor As Control) As DataGridView
        ' The area is computed in Long so large sizes cannot overflow Integer. On equal area the
        ' first one in control order wins.
        Return ControlesPropios(contenedor).OfType(Of DataGridView)().
            Where(Function(g) g.Width >= AnchoMinimo AndAlso g.Height >= AltoMinimo).
            OrderByDescending(Function(g) CLng(g.Width) * CLng(g.Height)).
            ToList().
            FirstOrDefault()
    End Function

    ''' <summary>
    ''' Los controles del contenedor sin meterse en las pestañas: cada hoja
    ''' se procesa aparte.
    ''' </summary>
    Private Iterator Function ControlesPropios(contenedor As Control) As IEnumerable(Of Control)
        For Each c As Control In contenedor.Controls
            ' Tab pages are skipped and TabControls are not entered, because each page is searched
            ' as a container of its own. When the form has tabs, grids outside every page are not
            ' considered.
            If TypeOf c Is TabPage Then Continue For
            Yield c
            If TypeOf c IsNot TabControl AndAlso c.HasChildren Then
                For Each hijo In ControlesPropios(c)
                    Yield hijo
                Next
            End If
        Next
    End Function

    Private Iterator Function TodosLosControles(raiz As Control) As IEnumerable(Of Control)
        For Each c As Control In raiz.Controls
            Yield c
            If c.HasChildren Then
                For Each hijo In TodosLosControles(c)
                    Yield hijo
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' El formulario trae filtro si tiene un boton con alguna de las
    ''' PalabrasDeFiltro, una etiqueta "Buscar" o un control cboFiltro_.
    ''' </summary>
    ''' <param name="frm">El formulario</param>
    ''' <returns>True o False</returns>
    Private Function TieneFiltro(frm As Form) As Boolean
        Dim todos = TodosLosControles(frm).ToList()
        If todos.OfType(Of Button)().Any(
                Function(b) PalabrasDeFiltro.Any(
                    Function(p) If(b.Text, "").ToLowerInvariant().Contains(p))) Then Return True
        If todos.OfType(Of Label)().Any(Function(l) String.Equals(If(l.Text, "").Trim(), "Buscar", StringComparison.OrdinalIgnoreCase)) Then Return True
        Return todos.Any(Function(c) If(c.Name, "").StartsWith("cboFiltro_", StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Si el formulario ya tiene, fuera de los letreros propios, un control
    ''' que dice "Mostrando" o cuyo nombre lleva "conteo" o "mostrando".
    ''' </summary>
    Private Function YaDiceCuantos(frm As Form) As Boolean
        ' Own labels and strips share the prefix, so they never make the form count as already
        ' saying how many rows it shows.
        Return TodosLosControles(frm).Where(Function(c) Not EsNuestra(c)).Any(
            Function(c) If(c.Text, "").IndexOf("ostrando", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        If(c.Name, "").IndexOf("conteo", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                        If(c.Name, "").IndexOf("mostrando", StringComparison.OrdinalIgnoreCase) >= 0)
    End Function

    Private Function EsNuestra(c As Control) As Boolean
        Return If(c.Name, "").StartsWith(PrefijoEtiqueta, StringComparison.Ordinal)
    End Function


    ''' <summary>
    ''' Pone en el cuadro su letrero de conteo. Un cuadro sin acoplar se
    ''' encoge para dejar el letrero debajo, con los botones a su derecha;
    ''' uno acoplado recibe una franja abajo con el letrero y los botones.
    ''' El letrero se pone al dia cuando cambian los renglones.
    ''' </summary>
    ''' <param name="grid">El cuadro</param>
    ''' <param name="soloSumas">Si el letrero lleva solo las sumas</param>
    Public Sub Mostrar(grid As DataGridView, Optional soloSumas As Boolean = False)
        If grid Is Nothing OrElse grid.Parent Is Nothing Then Exit Sub
        Dim est = EstadoDe(grid)
        If est.Etiqueta Is Nothing Then est.SoloSumas = soloSumas
        ' A grid that already has its label only refreshes. This keeps the four handlers below
        ' from being attached twice, and soloSumas only counts on the first call.
        If est.Etiqueta IsNot Nothing Then
            Refrescar(grid)
            Exit Sub
        End If
        Dim lbl As New Label() With {
            .Name = PrefijoEtiqueta & grid.Name,
            .AutoSize = False,
            .Text = "Mostrando: 0 registros",
            .ForeColor = TemaVisual.TextoSuave,
            .Font = TemaVisual.FuenteBase,
            .TextAlign = ContentAlignment.MiddleLeft,
            .BackColor = Color.Transparent,
            .MinimumSize = New Size(180, 18),
            .AutoEllipsis = True
        }
        Dim alto As Integer = 18
        If grid.Dock = DockStyle.None Then
            Dim hueco = alto + 4
            ' The grid gives up 22 px. If that would leave it under 70 px it gets no label and no
            ' handlers. Grids chosen by RejillaPrincipal are at least 100 px tall, so this only
            ' affects direct calls.
            If grid.Height - hueco < AltoMinimoTrasEncoger Then Exit Sub
            grid.Height -= hueco
            Dim ancho = Math.Min(grid.Width, grid.Parent.ClientSize.Width - grid.Left - 4)
            ' The label is never narrower than 200 px, even if that runs past the parent's edge.
            lbl.SetBounds(grid.Left, grid.Bottom + 4, Math.Max(ancho, 200), alto)
            ' A label under a grid anchored to the bottom must also anchor to the bottom, or the
            ' grid would grow over it when resized.
            Dim pegadaAbajo = (grid.Anchor And AnchorStyles.Bottom) = AnchorStyles.Bottom
            lbl.Anchor = (If(pegadaAbajo, AnchorStyles.Bottom, AnchorStyles.Top)) Or AnchorStyles.Left
            If (grid.Anchor And AnchorStyles.Right) = AnchorStyles.Right Then lbl.Anchor = lbl.Anchor Or AnchorStyles.Right
            grid.Parent.Controls.Add(lbl)
            AgregarImprimir(grid, lbl, pegadaAbajo)
        Else
            Dim franja As New Panel() With {
                .Name = "lblConteoGridFranja" & grid.Name,
                .Height = alto + 8,
                .Dock = DockStyle.Bottom,
                .BackColor = Color.Transparent
            }
            lbl.Dock = DockStyle.Fill
            franja.Controls.Add(lbl)
            grid.Parent.Controls.Add(franja)
            ' Controls.Add leaves the strip at the back of the z-order, and WinForms docks that
            ' first, so it takes the bottom edge under a Fill or Bottom grid. For other dock
            ' styles it is moved to the front so it docks after the grid.
            If grid.Dock <> DockStyle.Fill AndAlso grid.Dock <> DockStyle.Bottom Then franja.BringToFront()
            For Each acc In AccionesDelListado(grid, lbl)
                Dim btn As New Button() With {
                    .Name = "btn" & acc.Item1 & "Listado" & grid.Name,
                    .Text = acc.Item1,
                    .Font = TemaVisual.FuenteBase,
                    .FlatStyle = FlatStyle.Flat,
                    .TabStop = False,
                    .Width = 80,
                    .Dock = DockStyle.Right
                }
                TemaVisual.EstilarBoton(btn)
                Dim click = acc.Item2
                ' Each handler closes over its own copy of the action, not the loop variable.
                AddHandler btn.Click, Sub(s, a) click()
                franja.Controls.Add(btn)
            Next
        End If
        est.Etiqueta = lbl
        AddHandler grid.DataBindingComplete, AddressOf AlCambiarDatos
        AddHandler grid.RowsAdded, AddressOf AlAgregarFilas
        AddHandler grid.RowsRemoved, AddressOf AlQuitarFilas
        AddHandler grid.VisibleChanged, AddressOf AlCambiarVisible
        Refrescar(grid)
    End Sub

    ''' <summary>
    ''' Pega a la derecha del letrero los botones de las acciones del
    ''' listado, quitandole al letrero el ancho de cada uno; si no caben
    ''' todos, se quedan los que caben.
    ''' </summary>
    ''' <param name="grid">El cuadro</param>
    ''' <param name="lbl">El letrero</param>
    ''' <param name="pegadaAbajo">Si el cuadro esta anclado abajo</param>
    Private Sub AgregarImprimir(grid As DataGridView, lbl As Label, pegadaAbajo As Boolean)
        Dim botones = AccionesDelListado(grid, lbl)
        If botones.Count = 0 Then Exit Sub
        Dim porLaDerecha = (grid.Anchor And AnchorStyles.Right) = AnchorStyles.Right
        ' Each button takes the label's current right end, so the last one placed ends up
        ' leftmost. Reversing keeps Imprimir, Excel and PDF in that order from left to right.
        botones.Reverse()
        ' Each button costs 86 px (80 wide plus a 6 px gap), and 180 px, the label's minimum
        ' width, stay for the text. For example, a 300 px label fits (300 - 180) \ 86 = 1 button,
        ' so only Imprimir is kept.
        If lbl.Width < 86 * botones.Count + 180 Then
            botones = botones.Skip(Math.Max(0, botones.Count - Math.Max(0, (lbl.Width - 180) \ 86))).ToList()
        End If
        For Each acc In botones
            Dim btn As New Button() With {
                .Name = "btn" & acc.Item1 & "Listado" & grid.Name,
                .Text = acc.Item1,
                .Font = TemaVisual.FuenteBase,
                .FlatStyle = FlatStyle.Flat,
                .TabStop = False
            }
            Dim derecha As Integer = lbl.Right
            ' The label gives up 86 px and the button sits in the last 80, leaving a 6 px gap.
            lbl.Width -= 86
            btn.SetBounds(derecha - 80, lbl.Top - 2, 80, lbl.Height + 4)
            btn.Anchor = If(pegadaAbajo, AnchorStyles.Bottom, AnchorStyles.Top) Or If(porLaDerecha, AnchorStyles.Right, AnchorStyles.Left)
            TemaVisual.EstilarBoton(btn)
            Dim click = acc.Item2
            AddHandler btn.Click, Sub(s, a) click()
            lbl.Parent.Controls.Add(btn)
        Next
        If porLaDerecha Then lbl.Anchor = lbl.Anchor Or AnchorStyles.Right
    End Sub

    ''' <summary>
    ''' Las acciones que le faltan al formulario: imprimir, Excel y PDF,
    ''' salvo las que ya tiene un boton suyo que no sea de un documento
    ''' suelto (ticket, factura, recibo...).
    ''' </summary>
    ''' <param name="grid">El cuadro</param>
    ''' <param name="lbl">El letrero, cuyo texto va como subtitulo</param>
    Private Function AccionesDelListado(grid As DataGridView, lbl As Label) As List(Of (String, Action))
        Dim frm = grid.FindForm()
        Dim botones As List(Of Button) = If(frm Is Nothing, New List(Of Button)(), TodosLosControles(frm).OfType(Of Button)().ToList())
        ' This local array shadows the module's exentos table inside this function. A button that
        ' also names a single document ("reimprimir ticket") does not count as the listing's own
        ' action.
        Dim exentos() As String = {"reimprim", "ticket", "vale", "hoja", "factura", "recibo", "pagare", "formato"}
        Dim existe = Function(palabra As String) botones.Any(Function(b)
                                                                 Dim txt = If(b.Text, "").ToLowerInvariant()
                                                                 Return txt.Contains(palabra) AndAlso Not exentos.Any(Function(d) txt.Contains(d))
                                                             End Function)
        Dim titulo = Function()
                         Dim ventana = grid.FindForm()
                         If ventana Is Nothing Then Return "Listado"
                         Return ventana.Text
                     End Function
        Dim sumar As New List(Of (String, Action))
        ' The title and lbl.Text are read when clicked, so the output carries the count as it
        ' stands then.
        If Not existe("imprim") Then sumar.Add(("Imprimir", Sub() ImprimirGrid(grid, titulo(), lbl.Text, Nothing, Nothing)))
        If Not existe("excel") Then sumar.Add(("Excel", Sub() ExportarGridExcel(grid, titulo(), lbl.Text, Nothing)))
        If Not existe("pdf") Then sumar.Add(("PDF", Sub() ExportarGridPdf(grid, titulo(), lbl.Text, Nothing)))
        Return sumar
    End Function

    Private Sub AlCambiarDatos(remitente As Object, e As DataGridViewBindingCompleteEventArgs)
        Refrescar(TryCast(remitente, DataGridView))
    End Sub

    Private Sub AlAgregarFilas(remitente As Object, e As DataGridViewRowsAddedEventArgs)
        Refrescar(TryCast(remitente, DataGridView))
    End Sub

    Private Sub AlQuitarFilas(remitente As Object, e As DataGridViewRowsRemovedEventArgs)
        Refrescar(TryCast(remitente, DataGridView))
    End Sub

    Private Sub AlCambiarVisible(remitente As Object, e As EventArgs)
        Refrescar(TryCast(remitente, DataGridView))
    End Sub

    ''' <summary>
    ''' Deja el letrero al dia con el cuadro; no hace nada si el cuadro no
    ''' tiene letrero.
    ''' </summary>
    Public Sub Refrescar(grid As DataGridView)
        If grid Is Nothing Then Exit Sub
        Dim est As Estado = Nothing
        If Not estados.TryGetValue(grid, est) OrElse est.Etiqueta Is Nothing Then Exit Sub
        est.Etiqueta.Text = TextoDelConteo(grid, est)
    End Sub

    Private Function TextoDelConteo(grid As DataGridView, est As Estado) As String
        If est.SoloSumas Then
            ' TextoSumas starts with the "   ·   " separator; without the count in front it is
            ' stripped.
            Return TextoSumas(grid).Trim().TrimStart("·"c).Trim()
        End If
        Dim visibles = 0
        For Each row As DataGridViewRow In grid.Rows
            If Not row.IsNewRow AndAlso row.Visible Then visibles += 1
        Next
        ' For example, 12 visible rows with Extra = 2 show 10; the result never drops below 0.
        visibles = Math.Max(0, visibles - est.Extra)
        Dim total = est.Total
        If total < 0 Then total = TotalDelOrigen(grid)
        Dim conteo As String
        ' The "de" form appears only when the total is known and differs. For example, 10 visible
        ' of 250 gives "Mostrando: 10 de 250 registros".
        If total >= 0 AndAlso total <> visibles Then
            conteo = String.Format("Mostrando: {0:N0} de {1:N0} {2}", visibles, total, est.Sustantivo)
        Else
            conteo = String.Format("Mostrando: {0:N0} {1}", visibles, est.Sustantivo)
        End If
        ' A tope of 0 or -1 never shows the notice.
        If est.Tope > 0 AndAlso visibles >= est.Tope Then
            conteo &= String.Format(" (tope: los {0:N0} mas recientes)", est.Tope)
        End If
        ' The sums run over every visible row, extra rows included, so they are left out while
        ' there are any.
        If est.Extra = 0 Then conteo &= TextoSumas(grid)
        Return conteo
    End Function

    ''' <summary>
    ''' Las sumas de hasta cuatro columnas de dinero visibles; si el cuadro
    ''' tiene la columna naturaleza, separadas en entradas y salidas.
    ''' </summary>
    Private Function TextoSumas(grid As DataGridView) As String
        Dim cols = grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible AndAlso EsDinero(c)).OrderBy(Function(c) c.DisplayIndex).Take(4).ToList()
        If cols.Count = 0 Then Return ""
        Dim naturaleza = grid.Columns.Cast(Of DataGridViewColumn)().FirstOrDefault(Function(c) String.Equals(c.Name, "naturaleza", StringComparison.OrdinalIgnoreCase))
        Dim partes As New List(Of String)()
        For Each col In cols
            Dim total As Decimal = 0D, entradas As Decimal = 0D, salidas As Decimal = 0D
            Dim hubo As Boolean = False, modal As Boolean = False
            For Each row As DataGridViewRow In grid.Rows
                If row.IsNewRow OrElse Not row.Visible Then Continue For
                Dim v = row.Cells(col.Index).Value
                If v Is Nothing OrElse IsDBNull(v) Then Continue For
                Dim n As Decimal
                ' Boxed numbers convert directly. Anything else is parsed with the invariant
                ' culture, and a value that does not parse is skipped.
                If TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Integer OrElse TypeOf v Is Long Then
                    n = Convert.ToDecimal(v)
                ElseIf Not Decimal.TryParse(Convert.ToString(v), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, n) Then
                    Continue For
                End If
                hubo = True
                total += n
                ' Every row adds to total, but once any row matches a naturaleza prefix only
                ' entradas and salidas are shown. Rows with another naturaleza are then left out
                ' of the text.
                If naturaleza IsNot Nothing Then
                    Dim nat = Convert.ToString(row.Cells(naturaleza.Index).Value).ToUpperInvariant()
                    If nat.StartsWith("INGRESO") OrElse nat.StartsWith("ENTRADA") Then
                        entradas += n : modal = True
                    End If
                    If nat.StartsWith("EGRESO") OrElse nat.StartsWith("SALIDA") Then
                        salidas += n : modal = True
                    End If
                End If
            Next
            ' A column with no numeric value in any visible row adds no part.
            If hubo Then
                Dim titulo = If(String.IsNullOrWhiteSpace(col.HeaderText), col.Name, col.HeaderText)
                If modal Then
                    partes.Add(titulo & " entradas: " & FormatoPos.Moneda(entradas) & "   ·   salidas: " & FormatoPos.Moneda(salidas))
                Else
                    partes.Add(titulo & ": " & FormatoPos.Moneda(total))
                End If
            End If
        Next
        Return If(partes.Count = 0, "", "   ·   " & String.Join("   ·   ", partes))
    End Function

    ''' <summary>
    ''' Las palabras que, en el titulo o nombre de la columna, dicen que es
    ''' de dinero, y las que lo desmienten aunque lo traiga.
    ''' </summary>
    Private ReadOnly PalabrasDinero() As String = {
        "importe", "total", "saldo", "monto", "cargo", "abono", "pago", "ingreso",
        "egreso", "subtotal", "impuesto", "iva", "neto", "efectivo", "diferencia",
        "faltante", "sobrante", "comision", "deposito", "retiro", "venta",
        "costo", "utilidad", "debe", "haber", "adeudo", "vencido", "por pagar",
        "por cobrar", "gasto"}
    Private ReadOnly PalabrasNoSumables() As String = {
        "precio", "unitario", "promedio", "%", "pct", "porcentaje", "tasa",
        "factor", "margen", "tipo de cambio", "tipo_cambio", "cantidad",
        "existencia", "dias", "días", "folio", "id", "numero", "número",
        "limite", "límite"}

    ''' <summary>
    ''' Una columna es de dinero si su tipo es decimal, doble, sencillo o no
    ''' se conoce, y su titulo, nombre o propiedad lleva una palabra de
    ''' dinero y ninguna de las que lo desmienten.
    ''' </summary>
    Private Function EsDinero(c As DataGridViewColumn) As Boolean
        Dim t = c.ValueType
        ' A column with no ValueType can still count; integer columns never do.
        If t IsNot Nothing AndAlso t IsNot GetType(Decimal) AndAlso t IsNot GetType(Double) AndAlso t IsNot GetType(Single) Then Return False
        ' The three names are joined with spaces, so a token match cannot run from the header into
        ' the name.
        Dim quien = (c.HeaderText & " " & c.Name & " " & c.DataPropertyName).ToLowerInvariant()
        ' Words of up to three characters ("%", "pct", "id") block the column only as a whole
        ' token, bounded by the start, the end, a space or an underscore. Longer words block it
        ' anywhere in the text. For example, "saldo liquido" stays a money column even though it
        ' contains "id", but "importe_id" is rejected.
        If PalabrasNoSumables.Any(Function(p) System.Text.RegularExpressions.Regex.IsMatch(quien, "(^|[\s_])" & System.Text.RegularExpressions.Regex.Escape(p) & "($|[\s_])") OrElse (p.Length > 3 AndAlso quien.Contains(p))) Then Return False
        Return PalabrasDinero.Any(Function(p) quien.Contains(p))
    End Function

    ''' <summary>
    ''' El total de renglones de la tabla de origen cuando el cuadro va
    ''' amarrado a un BindingSource con filtro; -1 significa no saber.
    ''' </summary>
    Private Function TotalDelOrigen(grid As DataGridView) As Integer
        Dim bs = TryCast(grid.DataSource, BindingSource)
        ' Without a filter this returns -1, so the label shows the visible count alone.
        If bs Is Nothing OrElse String.IsNullOrEmpty(bs.Filter) Then Return -1
        Dim t = TryCast(bs.DataSource, DataTable)
        If t Is Nothing Then
            Dim vista = TryCast(bs.DataSource, DataView)
            If vista IsNot Nothing Then t = vista.Table
        End If
        ' Rows.Count takes every row of the table, not only the ones the filter lets through.
        Return If(t Is Nothing, -1, t.Rows.Count)
    End Function
End Module

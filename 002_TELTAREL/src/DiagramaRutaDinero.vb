''' <summary>Diagrama de la ruta del dinero: cada cuadro es una caja, un repositorio
''' de efectivo, un banco o un acreedor, y las flechas muestran a donde se entrega
''' el dinero.</summary>
Public Class DiagramaRutaDinero
    Inherits Panel

    ''' <summary>
    ''' Holds one box of the diagram. Mostrar rebuilds every instance on each call, so Entra and
    ''' Rect never carry over between calls.
    ''' </summary>
    Private Class Nodo
        ''' <summary>
        ''' Unique key with a class prefix: "R" for repositories, "A" for creditors and "C" for cash
        ''' registers. Lookups in mapa and the saved positions use this key.
        ''' </summary>
        Public Llave As String
        Public Clase As String
        Public Icono As String
        Public Tipo As String
        Public Titulo As String
        Public Monto As String
        Public MontoNegativo As Boolean
        Public Quien As String
        Public Apagado As Boolean
        Public SinDueno As Boolean
        ''' <summary>
        ''' Llave of the node this one delivers money to, or Nothing. Each node has at most one
        ''' outgoing arrow.
        ''' </summary>
        Public Destino As String
        Public RepoTipo As String
        ''' <summary>
        ''' True only when Destino points to another repository. Used to decide which top-row
        ''' repository is relabelled as the main cash box.
        ''' </summary>
        Public TieneDestinoRepo As Boolean
        ''' <summary>
        ''' Incoming arrows. Filled only after all edges are built, and used for row levels,
        ''' horizontal averaging and arrow fan-out.
        ''' </summary>
        Public Entra As New List(Of Arista)
        ''' <summary>
        ''' Box position in unscaled content coordinates. OnPaint applies scroll and zoom, so hit
        ''' tests must convert mouse points back first.
        ''' </summary>
        Public Rect As Rectangle
    End Class

    ''' <summary>
    ''' One arrow from key De to key A. Tipo ("entrega", "sube", "pago", "deposito") selects its
    ''' colour in ColorDe and its caption in TextoDe.
    ''' </summary>
    Private Class Arista
        Public De As String
        Public A As String
        Public Tipo As String
    End Class

    ''' <summary>
    ''' Box width and height in content pixels. A width of 236 puts the horizontal centre at X +
    ''' 118.
    ''' </summary>
    Private Const NW As Integer = 236
    Private Const NH As Integer = 104
    ''' <summary>
    ''' Horizontal gap between neighbouring boxes in a row, so consecutive boxes in a row start 270
    ''' pixels apart.
    ''' </summary>
    Private Const GX As Integer = 34
    Private Const GY As Integer = 92
    ''' <summary>
    ''' Outer margin used as the starting x, the fallback x and the right and bottom padding.
    ''' </summary>
    Private Const M As Integer = 28
    Private Const Carril As Integer = 46

    Private nodos As New List(Of Nodo)
    Private aristas As New List(Of Arista)
    ''' <summary>
    ''' Key-to-node index that every later step uses to resolve the keys stored in Destino and
    ''' Arista.
    ''' </summary>
    Private mapa As New Dictionary(Of String, Nodo)
    ''' <summary>
    ''' Layout level per key. Cash registers are level 0 and each cash hop adds one. Banks and
    ''' creditors are added later in Mostrar.
    ''' </summary>
    Private filaDe As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' For each bank key, the register keys whose card or transfer collections go straight to it.
    ''' Drawn as the red strip under the diagram.
    ''' </summary>
    Private cobrosABanco As New List(Of (Banco As String, Cajas As List(Of String)))
    Private yCero As Integer
    Private hayTarjeta As Boolean
    Private ReadOnly tip As New ToolTip()
    Private sobre As Nodo
    Private contenido As Size
    ''' <summary>
    ''' Zoom factor chosen by Ajustar, kept between 0.45 and 1.
    ''' </summary>
    Private escala As Single = 1.0F

    Private Shared ReadOnly Info As Color = Color.FromArgb(37, 99, 235)
    Private Shared ReadOnly InfoSuave As Color = Color.FromArgb(232, 240, 254)
    Private Shared ReadOnly Ok As Color = Color.FromArgb(22, 163, 74)
    Private Shared ReadOnly OkSuave As Color = Color.FromArgb(232, 246, 237)
    Private Shared ReadOnly Warn As Color = Color.FromArgb(217, 119, 6)
    Private Shared ReadOnly WarnSuave As Color = Color.FromArgb(254, 243, 226)
    Private Shared ReadOnly Danger As Color = Color.FromArgb(220, 38, 38)
    Private Shared ReadOnly DangerSuave As Color = Color.FromArgb(254, 226, 226)
    Private Shared ReadOnly Acento As Color = Color.FromArgb(46, 125, 87)
    Public Property TotalEfectivo As Decimal
    Public Property TotalCajas As Decimal
    Public Property TotalBancos As Decimal
    Public Property TotalAcreedores As Decimal

    Public Sub New()
        DoubleBuffered = True
        AutoScroll = True
        BackColor = TemaVisual.FondoClaro
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
            Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        AddHandler MouseMove, AddressOf AlMover
        ' This handler runs only through the base OnMouseClick, which the override skips right
        ' after a drag. Releasing a dragged box therefore never raises NodoTocado. The flag passed
        ' says whether the node delivers to a creditor.
        AddHandler MouseClick, Sub(s, e)
                                   Dim n = NodoEn(e.Location)
                                   If n IsNot Nothing Then _
                                   RaiseEvent NodoTocado(Me, New NodoTocadoEventArgs(n.Llave, n.Clase, n.Titulo, n.Destino IsNot Nothing AndAlso n.Destino.StartsWith("A"), e.Location))
                               End Sub
    End Sub
    Public Event NodoTocado As EventHandler(Of NodoTocadoEventArgs)

    Private Function NodoEn(p As Point) As Nodo
        ' Undoes the scroll offset and then the zoom, giving a point in the same content
        ' coordinates as Nodo.Rect.
        Dim q = New Point((p.X - AutoScrollPosition.X) / escala, (p.Y - AutoScrollPosition.Y) / escala)
        ' Takes the last match because nodes are painted in list order, so the box drawn on top
        ' wins when boxes overlap after dragging.
        Return nodos.LastOrDefault(Function(n) n.Rect.Contains(q))
    End Function

    Private Shared Function T(f As DataRow, col As String) As String
        ' Returns an empty string, never Nothing, for a missing row, a missing column or DBNull.
        ' Callers can compare with "" directly.
        If f Is Nothing OrElse Not f.Table.Columns.Contains(col) OrElse IsDBNull(f(col)) Then Return ""
        Return Convert.ToString(f(col))
    End Function
    Private Shared Function Dec(f As DataRow, col As String) As Decimal
        Dim js = T(f, col)
        Dim v As Decimal
        ' Parses with the invariant culture first, with thousands separators disallowed so "1,5"
        ' is not read as 15. Otherwise it retries with the current culture and gives 0 if both
        ' fail. Example: "1234.50" parses to 1234.50 on the first try.
        If Decimal.TryParse(js, Globalization.NumberStyles.Any And Not Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, v) Then Return v
        Return If(Decimal.TryParse(js, v), v, 0)
    End Function

    Private Function Esp(n As Nodo) As Boolean
        ' Cash-holding nodes (registers and cash repositories). Only these take part in the level
        ' computation and row packing.
        Return n.Clase = "caja" OrElse n.Clase = "efectivo"
    End Function

    ''' <summary>
    ''' Rebuilds the whole diagram from the three tables: nodes, arrows, totals, levels, positions
    ''' and finally the content size. Any of the three totals is reset here, so the properties
    ''' reflect only the last call.
    ''' </summary>
    Public Sub Mostrar(ruta As DataTable, cajas As DataTable, terminales As DataTable)
        mapa = New Dictionary(Of String, Nodo)()
        nodos = New List(Of Nodo)()
        aristas = New List(Of Arista)()

        ' Adds a node only if its key is new, and otherwise returns the node already stored. The
        ' first instance wins, so later field values for the same key are dropped.
        Dim caj = Function(n As Nodo)
                      If mapa.ContainsKey(n.Llave) Then Return mapa(n.Llave)
                      mapa(n.Llave) = n
                      nodos.Add(n)
                      Return n
                  End Function
        TotalEfectivo = 0
        TotalCajas = 0
        TotalBancos = 0
        TotalAcreedores = 0
        ' Materialised once because the loop scans all rows again for each row when deciding
        ' Apagado.
        Dim filas = ruta.Rows.Cast(Of DataRow)().ToList()
        For Each f In filas
            Dim esBanco = T(f, "tipo") = "BANCO"
            Dim a = T(f, "responsable")
            ' Only cash repositories can be flagged as having no owner. Banks with an empty
            ' responsible show a neutral text instead.
            Dim s = Not esBanco AndAlso T(f, "responsable_usuario_id") = ""
            Dim saldo As Decimal = Dec(f, "saldo_actual")
            If esBanco Then TotalBancos += saldo Else TotalEfectivo += saldo
            caj(New Nodo With {.Llave = "R" & T(f, "id"), .Clase = If(Not esBanco, "efectivo", "banco"),
                .Titulo = T(f, "nombre"), .Tipo = If(Not esBanco, "EFECTIVO · " & T(f, "codigo"), "BANCO"),
                .Monto = FormatoPos.MonedaConSigno(saldo), .MontoNegativo = saldo < 0,
                .Quien = If(Not s, If(esBanco AndAlso a = "", "el banco lo resguarda", "a cargo de " & a), "SIN RESPONSABLE"),
                .SinDueno = s, .RepoTipo = T(f, "tipo"), .Icono = If(Not esBanco, "💵", "🏦"),
                .Apagado = saldo = 0 AndAlso T(f, "cajas_que_entregan") = "0" AndAlso Not filas.Any(Function(h) T(h, "entrega_a_repositorio_id") = T(f, "id"))})
        Next

        For Each f In filas
            Dim n = mapa("R" & T(f, "id"))
            Dim ent = T(f, "entrega_a_repositorio_id")
            ' A repository target wins over a creditor target, but only if that repository was
            ' loaded. An unknown repository id falls through to the creditor check.
            If ent <> "" AndAlso mapa.ContainsKey("R" & ent) Then
                n.Destino = "R" & ent
                n.TieneDestinoRepo = True
            ElseIf T(f, "entrega_a_proveedor_id") <> "" Then
                Dim deuda As Decimal = Dec(f, "acreedor_deuda")
                Dim favor As Decimal = Dec(f, "acreedor_a_favor")
                ' Checked before caj adds the creditor, so a creditor shared by several
                ' repositories adds its debt to TotalAcreedores once.
                Dim nuevo As Boolean = Not mapa.ContainsKey("A" & T(f, "entrega_a_proveedor_id"))
                n.Destino = caj(New Nodo With {.Llave = "A" & T(f, "entrega_a_proveedor_id"),
                    .Clase = "acreedor", .Icono = "🚚", .Tipo = "ACREEDOR · SE LE DEBE",
                    .Titulo = T(f, "entrega_a_proveedor"), .Monto = FormatoPos.MonedaConSigno(deuda),
                    .Quien = If(favor <= 0, "lo que llega se le paga, a lo mas viejo", "saldo a favor " & FormatoPos.MonedaConSigno(favor))}).Llave
                If nuevo Then TotalAcreedores += deuda
            End If
        Next

        If cajas IsNot Nothing Then
            For Each c As DataRow In cajas.Rows
                Dim tieneTurno As Boolean = T(c, "sesion_id") <> ""
                Dim efvEnCajon As Decimal = Dec(c, "efectivo")
                ' Drawer cash counts toward TotalCajas only when the register has an open session.
                ' Closed registers show "sin turno" and are dimmed.
                If tieneTurno Then TotalCajas += efvEnCajon
                Dim nc = caj(New Nodo With {.Llave = "C" & T(c, "id"), .Clase = "caja", .Icono = "🧾",
                    .Tipo = If(Not tieneTurno, "CAJA", "CAJA · EFECTIVO EN CAJÓN"), .Titulo = T(c, "codigo") & If(T(c, "descripcion") = "", "", " · " & T(c, "descripcion")),
                    .Monto = If(Not tieneTurno, "sin turno", FormatoPos.MonedaConSigno(efvEnCajon)),
                    .Quien = If(Not tieneTurno, "cerrada", "vendido " & FormatoPos.MonedaConSigno(Dec(c, "vendido")) & " · " & T(c, "cajero")),
                    .Apagado = Not tieneTurno})
                ' A register whose destination repository is not in the map gets no arrow.
                If mapa.ContainsKey("R" & T(c, "destino_id")) Then nc.Destino = "R" & T(c, "destino_id")
            Next
        End If
        cobrosABanco = New List(Of (Banco As String, Cajas As List(Of String)))()
        If terminales IsNot Nothing Then
            ' Groups terminals by target bank and skips banks or registers that are not on the
            ' diagram. Payment forms containing "tarjeta" collapse into one word. Example:
            ' "Tarjeta debito", "Tarjeta credito" and "Transferencia" give "de las cajas: tarjeta
            ' y transferencia", which replaces the bank's Quien text.
            For Each g In terminales.Rows.Cast(Of DataRow)().GroupBy(Function(x) T(x, "repositorio_id"))
                If Not mapa.ContainsKey("R" & g.Key) Then Continue For
                Dim cajasDelBanco = g.Select(Function(x) "C" & T(x, "caja_id")).Distinct().Where(Function(k) mapa.ContainsKey(k)).ToList()
                If cajasDelBanco.Count = 0 Then Continue For
                Dim fp = g.Select(Function(x) T(x, "forma").ToLowerInvariant()).Select(Function(f) If(f.Contains("tarjeta"), "tarjeta", f)).Distinct().ToList()
                mapa("R" & g.Key).Quien = "de las cajas: " & String.Join(" y ", fp)
                cobrosABanco.Add(("R" & g.Key, cajasDelBanco))
            Next
        End If

        For Each n In nodos
            If n.Destino Is Nothing Then Continue For
            Dim dest As Nodo = mapa(n.Destino)
            ' Chooses the arrow kind from the source class first and then the target class.
            ' Example: a cash repository that delivers into a bank gives "deposito", and one that
            ' delivers into another cash repository gives "sube".
            Dim tipo As String = If(n.Clase = "caja", "entrega",
                                    If(n.Clase = "terminal", "deposito",
                                    If(dest.Clase = "acreedor", "pago",
                                    If(dest.Clase = "banco", "deposito", "sube"))))
            aristas.Add(New Arista With {.De = n.Llave, .A = n.Destino, .Tipo = tipo})
        Next
        ' Incoming lists are built only after every arrow exists, because the level computation
        ' below reads Entra.
        For Each e In aristas
            mapa(e.A).Entra.Add(e)
        Next

        filaDe = New Dictionary(Of String, Integer)()
        Dim nivel As Func(Of String, HashSet(Of String), Integer) = Nothing
        ' Memoised recursion giving each cash node one level above the highest cash node that
        ' feeds it. Example: register, then repository A, then repository B gives levels 0, 1 and
        ' 2. The visited set cuts cycles by answering 1 for a key already on the current path.
        nivel = Function(k As String, vistos As HashSet(Of String)) As Integer
                    If filaDe.ContainsKey(k) Then Return filaDe(k)
                    Dim n = mapa(k)
                    If n.Clase = "caja" Then
                        filaDe(k) = 0
                        Return 0
                    End If
                    If Not vistos.Add(k) Then Return 1
                    Dim pre = n.Entra.Where(Function(a) Esp(mapa(a.De))).Select(Function(a) nivel(a.De, vistos)).ToList()
                    Dim f As Integer = If(pre.Count > 0, 1 + pre.Max(), 1)
                    filaDe(k) = f
                    Return f
                End Function
        ' Each start gets a fresh visited set, while the memo in filaDe is shared across starts.
        For Each x In nodos.Where(Function(z) Esp(z)).ToList() : nivel(x.Llave, New HashSet(Of String)()) : Next
        ' Highest cash level, i.e. the top row of the money path.
        Dim repoFila As Integer = If(filaDe.Count <> 0, filaDe.Values.Max(), 0)
        For Each n In nodos.Where(Function(z) z.Clase = "efectivo")
            ' A top-row cash repository that delivers to no other repository becomes the main cash
            ' box, with "EFECTIVO · " removed from its type label. Lower repositories fed directly
            ' by registers get a person icon instead.
            If filaDe(n.Llave) = repoFila AndAlso Not n.TieneDestinoRepo Then
                n.Icono = "💰"
                n.Tipo = "CAJA GENERAL · " & n.Tipo.Replace("EFECTIVO · ", "")
            ElseIf n.Entra.Any(Function(a) mapa(a.De).Clase = "caja") AndAlso filaDe(n.Llave) < repoFila Then
                n.Icono = "👤"
            End If
        Next

        Dim xLibre As New Dictionary(Of String, Integer)()
        ' Cash nodes at a given level, rebuilt from filaDe on each call.
        Dim porFila = Function(f As Integer) nodos.Where(Function(z) Esp(z) AndAlso filaDe(z.Llave) = f).ToList()
        For f = 0 To repoFila
            Dim fila = porFila(f)
            Dim xPromedio As New Dictionary(Of String, Double)()
            ' Each node's preferred x is the average x of the feeding nodes already placed.
            ' Example: registers at 28 and 298 give 163.
            For Each n In fila
                Dim centros = n.Entra.Where(Function(a) xLibre.ContainsKey(a.De)) _
                    .Select(Function(a) CDbl(xLibre(a.De))).ToList()
                xPromedio(n.Llave) = If(centros.Count > 0, centros.Average(), 0)
            Next
            ' Row 0 is grouped by destination so registers feeding the same repository sit
            ' together. Higher rows are ordered by preferred x.
            fila = If(f = 0, fila.OrderBy(Function(n) If(n.Destino, "")).ThenBy(Function(n) n.Titulo).ToList(),
                             fila.OrderBy(Function(n) xPromedio(n.Llave)).ToList())
            Dim x As Integer = M
            For Each n In fila
                ' Row 0 is packed tightly from the margin. Higher rows aim for their preferred x
                ' but never overlap the previous box.
                Dim xc As Integer = If(f = 0, x, Math.Max(x, CInt(xPromedio(n.Llave))))
                xLibre(n.Llave) = xc
                x = xc + NW + GX
            Next
        Next

        ' Arrows that skip at least one level, recorded as (source centre x, source level, target
        ' level). These vertical runs would cross boxes in the skipped rows.
        Dim guias = aristas.Where(Function(e) Esp(mapa(e.De)) AndAlso Esp(mapa(e.A)) AndAlso filaDe(e.A) - filaDe(e.De) > 1) _
            .Select(Function(e) (xLibre(e.De) + 118, filaDe(e.De), filaDe(e.A))).ToList()

        For f = 1 To repoFila - 1
            ' Very negative starting point so the first box in a row is not pushed by a previous
            ' one.
            Dim xc = -1073741824
            For Each n In porFila(f).OrderBy(Function(z) xLibre(z.Llave))
                Dim x = Math.Max(xLibre(n.Llave), xc + GX)
                ' Moves a box right past any vertical run through the rows it spans, with 14
                ' pixels of slack on each side. The search is capped at 40 shifts.
                For k = 1 To 40
                    Dim g = guias.FirstOrDefault(Function(p) p.Item2 < f AndAlso f < p.Item3 AndAlso p.Item1 > x - 14 AndAlso p.Item1 < x + NW + 14)
                    ' An empty value tuple is what FirstOrDefault returns when no run blocks this
                    ' box.
                    If g.Item3 = 0 AndAlso g.Item1 = 0 Then Exit For
                    x = g.Item1 + M
                Next
                xLibre(n.Llave) = x
                xc = x + NW
            Next
        Next

        ' Banks and creditors go to the right of the widest cash row, at least at x 264.
        Dim arriba As Integer = Math.Max(264, If(xLibre.Count <> 0, xLibre.Values.Max() + NW, 0))
        Dim filas2 As New Dictionary(Of String, HashSet(Of Integer))()
        Dim hayTar = nodos.Any(Function(z) z.Clase = "terminal")
        For Each n In nodos.Where(Function(z) Not Esp(z)).OrderBy(Function(z) If(z.Clase <> "terminal", 1, 0)).ThenBy(Function(z) z.Titulo).ToList()
            ' With terminal nodes present, non-terminals move to a second column 338 pixels
            ' further right.
            Dim f As Integer = If(n.Clase <> "terminal" AndAlso hayTar, 1, 0)
            Dim cabezas = n.Entra.Where(Function(a) filaDe.ContainsKey(a.De)).Select(Function(a) filaDe(a.De)).ToList()
            Dim baseFila = If(n.Clase = "terminal", 0, If(cabezas.Count > 0, cabezas.Max(), 0))
            If Not filas2.ContainsKey(f.ToString()) Then filas2(f.ToString()) = New HashSet(Of Integer)()
            ' Starts at the highest level among feeders and bumps up until the level is free in
            ' that column, so two boxes never share a slot.
            While Not filas2(f.ToString()).Add(baseFila) : baseFila += 1 : End While
            filaDe(n.Llave) = baseFila
            xLibre(n.Llave) = arriba + 102 + f * 338
        Next
        Dim arribaZona As Integer = If(filaDe.Count <> 0, filaDe.Values.Max(), 0)

        For Each n In nodos
            ' Converts levels to y so that higher levels are drawn higher, with the top level at y
            ' 58 and 196 pixels per level.
            n.Rect = New Rectangle(If(Not xLibre.ContainsKey(n.Llave), M, xLibre(n.Llave)), 58 + (arribaZona - If(Not filaDe.ContainsKey(n.Llave), 0, filaDe(n.Llave))) * 196, NW, NH)
        Next

        Dim yCol As New Dictionary(Of String, Integer)()
        For Each z In nodos
            ' Column index for the final layout: cash nodes use their level, and every other node
            ' shares the column after the top level.
            yCol(z.Llave) = If(Not Esp(z), repoFila + 1, If(filaDe.ContainsKey(z.Llave), filaDe(z.Llave), 0))
        Next
        Dim vias = nodos.GroupBy(Function(n) yCol(n.Llave)).OrderBy(Function(g) g.Key).ToList()
        Dim maxV As Integer = If(vias.Count <> 0, vias.Max(Function(g) g.Count()), 1)
        Dim xCur As Integer = M
        For Each via In vias
            Dim en As List(Of Nodo)
            en = If(via.Key <> 0, via.OrderBy(Function(n) n.Clase = "acreedor").ThenBy(Function(n) n.Apagado).ThenBy(Function(n) n.Titulo).ToList(), via.OrderBy(Function(n) If(n.Destino Is Nothing, "", n.Destino)).ThenBy(Function(n) n.Titulo).ToList())
            ' Centres each column vertically against the tallest one. Example: with 3 boxes in the
            ' tallest column, a column of 1 starts at 28 + (2*126)\2 = 154.
            Dim y0 As Integer = M + (maxV - en.Count) * 126 \ 2
            ' Assigns Rect again for every node, one column per level and 296 pixels per column,
            ' replacing the positions set above.
            For i = 0 To en.Count - 1 : en(i).Rect = New Rectangle(xCur, y0 + i * 126, NW, NH) : Next
            xCur += 296
        Next
        yCero = If(nodos.Count <> 0, nodos.Max(Function(n) n.Rect.Bottom), 132) - NH

        For Each n In nodos
            Dim p As Point
            ' A position the user dragged earlier overrides the computed one for the same key.
            If posiciones.TryGetValue(n.Llave, p) Then n.Rect.Location = p
        Next

        hayTarjeta = cobrosABanco.Count > 0

        MedirContenido()
    End Sub

    Private Sub MedirContenido()
        ' An empty diagram still calls Ajustar, which then returns early because the size is
        ' empty.
        If nodos.Count = 0 Then contenido = Size.Empty : Ajustar() : Return
        Dim derecha As Integer = nodos.Max(Function(n) n.Rect.Right) + M
        ' Extra room at the bottom for the card-collection strip and its caption.
        Dim abajo As Integer = nodos.Max(Function(n) n.Rect.Bottom) + If(hayTarjeta, 86, M)
        contenido = New Size(derecha, abajo)
        Ajustar()
    End Sub
    Public ReadOnly Property Arrastrando As Boolean
        Get
            Return arrastrado IsNot Nothing
        End Get
    End Property
    Private _claveVista As String = ""
    Public Property ClaveVista As String
        Get
            Return _claveVista
        End Get
        Set(v As String)
            ' A new key loads that key's saved positions. They take effect on the next Mostrar,
            ' because boxes already laid out are not moved here.
            If v <> _claveVista Then
                _claveVista = If(v, "")
                posiciones = LeerPosiciones()
            End If
        End Set
    End Property
    Private Function ArchivoPosiciones() As String
        ' One JSON file per view key under the local application data folder. Characters outside
        ' letters, digits, underscore and hyphen become underscores to keep a valid file name.
        Return IO.Path.Combine(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TELTAREL"), "ruta_dinero_" & System.Text.RegularExpressions.Regex.Replace(_claveVista, "[^A-Za-z0-9_-]", "_") & ".json")
    End Function
    Private Function LeerPosiciones() As Dictionary(Of String, Point)
        Try
            Dim ruta = ArchivoPosiciones()
            If Not IO.File.Exists(ruta) Then Return New Dictionary(Of String, Point)()
            Dim d = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, Integer()))(IO.File.ReadAllText(ruta))
            ' Entries without exactly two numbers are skipped. Any read or parse error yields an
            ' empty set, so layout falls back to the computed one.
            Return d.Where(Function(kv) kv.Value IsNot Nothing AndAlso kv.Value.Length = 2).ToDictionary(
                Function(kv) kv.Key, Function(kv) New Point(kv.Value(0), kv.Value(1)))
        Catch
            Return New Dictionary(Of String, Point)()
        End Try
    End Function
    Private Sub GuardarPosiciones()
        Try
            Dim ruta = ArchivoPosiciones()
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ruta))
            ' Stores each point as a two-element array, the shape LeerPosiciones expects. Write
            ' errors are ignored.
            IO.File.WriteAllText(ruta, System.Text.Json.JsonSerializer.Serialize(posiciones.ToDictionary(Function(kv) kv.Key, Function(kv) New Integer() {kv.Value.X, kv.Value.Y})))
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Forgets all dragged positions in memory and on disk. Boxes keep their current Rect until the
    ''' next Mostrar recomputes them.
    ''' </summary>
    Public Sub AcomodarSolo()
        posiciones.Clear()
        Try
            If IO.File.Exists(ArchivoPosiciones()) Then IO.File.Delete(ArchivoPosiciones())
        Catch
        End Try
    End Sub
    Private Function AContenido(p As Point) As Point
        Return New Point((p.X - AutoScrollPosition.X) / escala, (p.Y - AutoScrollPosition.Y) / escala)
    End Function
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        If e.Button <> MouseButtons.Left Then Return
        arrastrado = NodoEn(e.Location)
        If arrastrado Is Nothing Then Return
        ' Drag origin is kept in content coordinates so the offset stays correct at any zoom or
        ' scroll.
        desdeRaton = AContenido(e.Location)
        desdeRect = arrastrado.Rect.Location
        seMovio = False
        ' Mouse capture keeps move and up events coming even when the pointer leaves the control.
        Capture = True
    End Sub
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If arrastrado IsNot Nothing AndAlso e.Button = MouseButtons.Left Then
            Dim q = AContenido(e.Location)
            Dim dx = q.X - desdeRaton.X, dy = q.Y - desdeRaton.Y
            ' Nothing moves until the pointer travels 6 content pixels (x plus y), so a plain
            ' click is not turned into a drag. Boxes are kept at least 4 pixels from the top-left.
            If seMovio OrElse Math.Abs(dx) + Math.Abs(dy) >= 6 Then
                seMovio = True
                arrastrado.Rect.Location = New Point(Math.Max(4, desdeRect.X + dx), Math.Max(4, desdeRect.Y + dy))
                Cursor = Cursors.SizeAll
                Invalidate()
            End If
            ' Returning without calling the base skips the MouseMove handler, so hover tooltips
            ' pause while dragging.
            Return
        End If
        MyBase.OnMouseMove(e)
    End Sub
    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If arrastrado IsNot Nothing Then
            Capture = False
            If seMovio Then
                ' Saves only after a real move and re-measures because the content may have grown.
                posiciones(arrastrado.Llave) = arrastrado.Rect.Location
                GuardarPosiciones()
                MedirContenido()
            End If
            arrastrado = Nothing
        End If
    End Sub
    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        ' Swallows the click that follows a drag so NodoTocado is not raised, and clears the flag
        ' for the next click.
        If seMovio Then
            seMovio = False : Return
        End If
        MyBase.OnMouseClick(e)
    End Sub
    Private Sub Ajustar()
        If contenido.Width <= 0 OrElse contenido.Height <= 0 Then Return
        Dim v = ClientSize
        ' Fits the whole content into the client area without enlarging it, but never below 45%.
        ' Example: 1600 wide content in an 800 wide view gives 0.5. At 2400 it would be 0.33, so
        ' it stays at 0.45 and scrollbars appear through AutoScrollMinSize.
        escala = Math.Max(0.45F, Math.Min(1.0F, Math.Min(v.Width / CSng(contenido.Width), v.Height / CSng(contenido.Height))))
        AutoScrollMinSize = New Size(CInt(contenido.Width * escala), CInt(contenido.Height * escala))
        Invalidate()
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        Ajustar()
    End Sub

    Private Shared Function ColorDe(tipo As String) As Color
        Select Case tipo
            Case "sube" : Return Ok
            Case "pago" : Return Warn
            Case "tarjeta" : Return Danger
            Case Else : Return Info
        End Select
    End Function
    Private Shared Function TextoDe(tipo As String) As String
        Select Case tipo
            Case "entrega" : Return "Entrega de efectivo"
            Case "sube" : Return "Concentracion de dinero"
            Case "pago" : Return "Al cerrar cada corte: pago al acreedor"
            Case "deposito" : Return "Deposito al banco"
            Case Else : Return ""
        End Select
    End Function
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        ' Translates by the scroll offset and then scales, so everything below draws in content
        ' coordinates.
        g.TranslateTransform(AutoScrollPosition.X, AutoScrollPosition.Y)
        g.ScaleTransform(escala, escala)
        If nodos.Count = 0 Then
            TextRenderer.DrawText(g, "No hay repositorios en esta sucursal.", Font, New Point(M, M), TemaVisual.TextoSuave) : Return
        End If
        Using f = New Font("Segoe UI", 8.5F, FontStyle.Bold)
            Dim idx = 0
            For Each ar In aristas
                Dim nd = mapa(ar.De), na = mapa(ar.A)
                Using p = New Pen(ColorDe(ar.Tipo), 3.0F)
                    p.CustomEndCap = New Drawing2D.AdjustableArrowCap(4, 5)
                    p.LineJoin = Drawing2D.LineJoin.Round
                    If ar.Tipo = "tarjeta" Then
                        Dim y As Integer = Math.Max(nd.Rect.Bottom, na.Rect.Bottom) + 18 + (idx Mod 4) * 9 : idx += 1
                        Dim sx As Integer = nd.Rect.X + 177, dy As Integer = na.Rect.Y + 64 + (idx Mod 3) * 8
                        g.DrawLines(p, New Point() {New Point(sx, nd.Rect.Bottom), New Point(sx, y),
                            New Point(na.Rect.X - 18, y), New Point(na.Rect.X - 18, dy), New Point(na.Rect.X - 3, dy)})
                        Continue For
                    End If
                    ' Arrow into a cash node drawn fully above its source. It leaves the source's
                    ' top centre, runs sideways under the target and enters the target from below.
                    ' Entry points are spread evenly across the target's width, e.g. with two
                    ' feeders at X+78 and X+157, and each feeder's horizontal run sits 11 pixels
                    ' lower to keep them apart.
                    If Esp(na) AndAlso na.Rect.Bottom <= nd.Rect.Y Then
                        Dim reunidos = na.Entra.Where(Function(a) Esp(mapa(a.De))).OrderBy(Function(a) mapa(a.De).Rect.X).ToList()
                        Dim i As Integer = reunidos.IndexOf(ar), n As Integer = reunidos.Count
                        Dim sx As Integer = nd.Rect.X + NW \ 2
                        Dim sy As Integer = nd.Rect.Y
                        Dim dx As Integer = na.Rect.X + (NW * (i + 1)) \ (n + 1)
                        Dim dy As Integer = na.Rect.Bottom + 3
                        Dim y As Integer = dy + 16 + i * 11
                        g.DrawLines(p, New Point() {New Point(sx, sy), New Point(sx, y), New Point(dx, y), New Point(dx, dy)})
                        Etiqueta(g, f, TextoDe(ar.Tipo), sx + 8, sy - 20, False)
                        Continue For
                    End If
                    ' Any other arrow is an elbow from the source's right edge to the target's
                    ' left edge, both at y+52, the box's middle. The caption is centred on it.
                    Dim x1 As Integer = nd.Rect.Right, y1 = nd.Rect.Y + 52
                    Dim x2 As Integer = na.Rect.X - 3, y2 = na.Rect.Y + 52
                    Dim mx = x1 + (x2 - x1) \ 2
                    g.DrawLines(p, New Point() {New Point(x1, y1), New Point(mx, y1), New Point(mx, y2), New Point(x2, y2)})
                    Etiqueta(g, f, TextoDe(ar.Tipo), (x1 + x2) \ 2, Math.Min(y1, y2) - 20, True)
                End Using
            Next

            If hayTarjeta Then
                ' Card-collection strip: each register drops a line from x+177 to a common bus
                ' under all boxes. The bus spans all drop points, and each bank gets an arrow from
                ' the bus into its left side.
                Dim yTar As Integer = nodos.Max(Function(a) a.Rect.Bottom) + 18
                Dim terminales = cobrosABanco.SelectMany(Function(c) c.Cajas).Distinct().Select(Function(k) mapa(k)).ToList()
                Dim zonas = cobrosABanco.Select(Function(c) mapa(c.Banco)).OrderBy(Function(b) b.Rect.X).ThenBy(Function(b) b.Rect.Y).ToList()
                Using p = New Pen(Danger, 3.0F)
                    p.LineJoin = Drawing2D.LineJoin.Round
                    Dim subidas = New List(Of Integer)()
                    For Each term In terminales
                        Dim x = term.Rect.X + 177
                        g.DrawLine(p, x, term.Rect.Bottom, x, yTar)
                        subidas.Add(x)
                    Next
                    Dim idxB = 0
                    For Each b In zonas
                        ' Offsets rotate through 4 horizontal and 3 vertical steps so neighbouring
                        ' banks' red lines don't overlap.
                        Dim bx = b.Rect.X - 18 - (idxB Mod 4) * 8 : Dim yb = b.Rect.Y + 52 + (idxB Mod 3) * 6 - 6 : idxB += 1
                        subidas.Add(bx)
                        Using pb = New Pen(Danger, 3.0F)
                            pb.LineJoin = Drawing2D.LineJoin.Round
                            pb.CustomEndCap = New Drawing2D.AdjustableArrowCap(4, 5)
                            g.DrawLines(pb, New Point() {New Point(bx, yTar), New Point(bx, yb), New Point(b.Rect.X - 3, yb)})
                        End Using
                    Next
                    If subidas.Count > 1 Then g.DrawLine(p, subidas.Min(), yTar, subidas.Max(), yTar)
                End Using
                Etiqueta(g, f, "Cobros con tarjeta y transferencia: de la caja directo al banco", M, yTar + 8, False)
            End If
        End Using

        Using ic = New Font("Segoe UI Emoji", 22), nt = New Font("Segoe UI", 7.5F, FontStyle.Bold),
              ti = New Font("Segoe UI", 9.5F, FontStyle.Bold), mo = New Font("Segoe UI", 14, FontStyle.Bold),
              qu = New Font("Segoe UI", 8.25F)
            For Each n In nodos
                Dim bord As Color, fond As Color
                Select Case n.Clase
                    Case "banco" : bord = Ok : fond = OkSuave
                    Case "acreedor" : bord = Acento : fond = Color.White
                    Case "caja" : bord = Warn : fond = WarnSuave
                    Case "terminal" : bord = Danger : fond = Color.White
                    Case Else : bord = Info : fond = InfoSuave
                End Select
                ' A cash repository without an owner is drawn in danger colours regardless of its
                ' class.
                If n.SinDueno Then bord = Danger : fond = DangerSuave
                Dim r = n.Rect
                Using cam = Redondeado(r, 12)
                Using c = New SolidBrush(BackColor), b = New SolidBrush(If(n.Apagado, Color.FromArgb(140, fond), fond))
                Using lapiz = New Pen(bord, If(n Is sobre, 3.5F, 2.0F))
                    ' Fills with the background colour first so a dimmed (alpha 140) fill blends
                    ' with the background rather than with arrows passing behind. Hovered boxes
                    ' get a thicker border.
                    g.FillPath(c, cam) : g.FillPath(b, cam) : g.DrawPath(lapiz, cam)
                End Using : End Using : End Using
                Dim textoCol = If(n.Apagado, TemaVisual.TextoSuave, TemaVisual.TextoPrincipal)
                Using cen = New StringFormat With {.Trimming = StringTrimming.EllipsisCharacter, .FormatFlags = StringFormatFlags.NoWrap}
                Using bi = New SolidBrush(bord)
                    g.DrawString(n.Icono, ic, bi, New RectangleF(r.X + 6, r.Y + 30, 48, 44))
                End Using
                Dim tx = r.X + 58, tw = r.Width - 66
                Using bg = New SolidBrush(TemaVisual.TextoSuave), bt = New SolidBrush(textoCol)
                    g.DrawString(n.Tipo, nt, bg, New RectangleF(tx, r.Y + 10, tw, 14), cen)
                    g.DrawString(n.Titulo, ti, bt, New RectangleF(tx, r.Y + 25, tw, 18), cen)
                    If n.Monto IsNot Nothing Then
                        Dim sinTurno = n.Monto = "sin turno"
                        ' The main amount font is cloned so the Using block disposes the clone and
                        ' not the shared font. "sin turno" is shown in a smaller font.
                        Using bm = New SolidBrush(If(n.MontoNegativo, Danger, If(sinTurno, TemaVisual.TextoSuave, textoCol))), fm = If(sinTurno, New Font("Segoe UI", 9.5F, FontStyle.Bold), CType(mo.Clone(), Font))
                            g.DrawString(n.Monto, fm, bm, New RectangleF(tx, r.Y + 44, tw, 28), cen)
                        End Using
                    End If
                    Using bq = New SolidBrush(If(n.SinDueno, Danger, TemaVisual.TextoSuave))
                        g.DrawString(n.Quien, qu, bq, New RectangleF(tx, r.Bottom - 26, tw, 16), cen)
                    End Using
                End Using
                End Using
            Next
        End Using
    End Sub

    Private Sub Etiqueta(g As Graphics, f As Font, texto As String, x As Integer, y As Integer, centrado As Boolean)
        ' Empty captions are skipped. The background-coloured rectangle behind the text masks
        ' arrow lines crossing the label.
        If String.IsNullOrEmpty(texto) Then Return
        Dim medida = g.MeasureString(texto, f)
        Dim sx As Single = If(centrado, x - medida.Width / 2.0F, x)
        Using fo = New SolidBrush(BackColor), bt = New SolidBrush(TemaVisual.TextoPrincipal)
            g.FillRectangle(fo, sx - 2, y, medida.Width + 4, medida.Height)
            g.DrawString(texto, f, bt, sx, y)
        End Using
    End Sub

    Private Shared Function Redondeado(r As Rectangle, radio As Integer) As Drawing2D.GraphicsPath
        Dim p = New Drawing2D.GraphicsPath()
        Dim d = radio * 2
        ' Four quarter arcs of diameter twice the radius, clockwise from the top-left corner,
        ' joined into one closed outline.
        p.AddArc(r.X, r.Y, d, d, 180, 90)
        p.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        p.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        p.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        p.CloseFigure()
        Return p
    End Function

    Private Sub AlMover(sender As Object, e As MouseEventArgs)
        Dim n = NodoEn(e.Location)
        ' The hand cursor appears only over repositories. Tooltip and repaint update only when the
        ' hovered box changes, which avoids redrawing on every mouse move.
        Cursor = If(n IsNot Nothing AndAlso n.Llave.StartsWith("R"), Cursors.Hand, Cursors.Default)
        If n IsNot sobre Then
            sobre = n
            tip.SetToolTip(Me, If(n Is Nothing, "", n.Titulo & If(n.Monto IsNot Nothing, "  " & n.Monto, "") & vbCrLf & n.Quien))
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Dragged positions by node key, shared by Mostrar, the drag handlers and the JSON file.
    ''' </summary>
    Private posiciones As New Dictionary(Of String, Point)
    Private arrastrado As Nodo
    ''' <summary>
    ''' Pointer start in content coordinates and box start location, captured on mouse down for
    ''' offset-based dragging.
    ''' </summary>
    Private desdeRaton, desdeRect As Point
    ''' <summary>
    ''' Set once a drag passes the threshold. Read by OnMouseUp to save and by OnMouseClick to
    ''' suppress the click.
    ''' </summary>
    Private seMovio As Boolean
End Class

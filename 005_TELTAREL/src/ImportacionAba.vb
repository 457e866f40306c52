' Moves a legacy Access .mdb into the system through HTTP calls on a PanelApi. Analizar reads the
' file and the current base into an Analisis of articles, warehouses, price lists, totals and
' warnings, and DecisionesSugeridas proposes the choices. Aplicar then writes in numbered steps,
' each wrapped by Paso, so a failure only adds its step name to the returned list. The same
' Analisis must flow from Analizar to Aplicar and GuardarEjecucion, because it carries the
' filtered articles, the existing codes and the totals. Tables are read with OleDb on Windows
' under .NET Framework and otherwise through the mdbtools programs, whose CSV LeerCsv parses;
' progress leaves only through the AlEscribir, AlEstado and AlAvanzar callbacks.
Imports System.Text.Json

''' <summary>
''' Importador de ABA (la base Access .mdb del programa anterior), comun al Panel (ImportarAccessForm,
''' --fotos-aba, --existencias-aba) y al servidor (ImportacionAbaEndpoints). Lee el .mdb y escribe
''' todo a traves del API (PanelApi): almacenes, fusion de listas, articulos, existencias, cartera y
''' fotos. En Windows lee con OleDb (ACE); en otro sistema con mdb-export de mdbtools.
''' Tablas y columnas de ABA que lee:
'''   Productos (Codigo, Descripcion, IdUnico, Costo, Precio1..Precio5, Vendido, UltimoMovimiento, Imagen)
'''   INV_Almacenes (Codigo, Nombre); Existencias (Codigo, Almacen, Existencia), una fila por lote
'''   CXC_SaldoRemision (Cliente, Remision, Fecha, Saldo); CXP_PagosProveedores (Proveedor, Factura, Fecha, Saldo)
''' </summary>
Public Class ImportacionAba

    ''' <summary>
    ''' One row of INV_Almacenes, together with the total stock that the snapshot gives to that
    ''' warehouse code.
    ''' </summary>
    Public Class FilaAlmacen
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Existencias As Decimal
    End Class

    ''' <summary>
    ''' Output of Analizar and input of Aplicar. The Friend members hold data that the write steps
    ''' reuse, so an Analisis is complete only after Analizar has filled it.
    ''' </summary>
    Public Class Analisis
        Public Property FilasAlmacen As New List(Of FilaAlmacen)
        ''' <summary>
        ''' Set only when the base has exactly one warehouse and the file lacks its code; Aplicar
        ''' then merges the file's warehouses into it.
        ''' </summary>
        Public Property AlmacenExistente As ImportacionesServerPos.AlmacenExistenteDTO
        ''' <summary>
        ''' True when that substitution leaves more than one file warehouse to choose from as
        ''' principal.
        ''' </summary>
        Public Property PideAlmacen As Boolean
        ''' <summary>
        ''' True only when there are both orphan lists and empty official lists, so at least one
        ''' fusion is possible.
        ''' </summary>
        Public Property PideFusion As Boolean
        ''' <summary>
        ''' Non-official lists that still have price rows or client rows.
        ''' </summary>
        Public Property ListasHuerfanas As New List(Of ImportacionesServerPos.ListaPrecioExistenteDTO)
        ''' <summary>
        ''' Official lists with no price rows and no client rows, which are candidates to receive an
        ''' orphan.
        ''' </summary>
        Public Property ListasVacias As New List(Of ImportacionesServerPos.ListaPrecioExistenteDTO)
        ''' <summary>Carpeta de trabajo de la corrida: guarda el analisis (analisis.txt).</summary>
        Public Property CarpetaSql As String = ""
        Public Property Advertencias As New List(Of String)
        ''' <summary>
        ''' Articles that survived the junk rule. AltaArticulos creates only those whose code is not
        ''' in CodigosExistentes.
        ''' </summary>
        Friend Articulos As New List(Of Producto)
        ''' <summary>
        ''' Code to id of the company's articles, matched case-insensitively, as fetched by
        ''' CodigosArticulos.
        ''' </summary>
        Friend CodigosExistentes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Source figures keyed by name (articulos_activos, saldo_cxc and so on). Aplicar reads the
        ''' client and supplier counts to decide on the balance step, and GuardarEjecucion
        ''' serializes all of them.
        ''' </summary>
        Friend Totales As New Dictionary(Of String, Decimal)
    End Class

    Public Class Decisiones
        Public Property AlmacenPrincipal As String
        ''' <summary>
        ''' Pairs of (orphan list id, official list id); each pair becomes one fusion call in
        ''' Aplicar.
        ''' </summary>
        Public Property Fusiones As New List(Of (Integer, Integer))
    End Class

    ''' <summary>
    ''' One article after label merging; Analizar fills its Existencia from the snapshot.
    ''' </summary>
    Friend Class Producto
        Public Codigo As String = ""
        Public Descripcion As String = ""
        Public Costo As Decimal
        ''' <summary>
        ''' Five elements, indexes 0 to 4, holding Precio1 to Precio5 in the same order as Slots.
        ''' </summary>
        Public Precios(4) As Decimal
        Public Imagen As String = ""
        Public Existencia As Decimal
    End Class

    ''' <summary>Los cinco slots oficiales de listas de precio, en el orden de Precio1..Precio5.</summary>
    Private Shared ReadOnly Slots As String() = {"PUBLICO", "MEDIO", "MAYOREO", "ESPDIST", "RUTA"}

    ''' <summary>
    ''' Receives each log line; Correr points it at the console.
    ''' </summary>
    Public Property AlEscribir As Action(Of String)
    Public Property AlEstado As Action(Of String)
    ''' <summary>
    ''' Called with (done, total) after each item of the article and photo loops, whether that item
    ''' succeeded or not.
    ''' </summary>
    Public Property AlAvanzar As Action(Of Integer, Integer)
    Public ReadOnly Property CarpetaFotos As String
    ''' <summary>
    ''' Differences counted by the last CuadrarExistencias call; CuadrarSaldos sets the cartera
    ''' figure below.
    ''' </summary>
    Public ReadOnly Property DiferenciasUltimoCuadre As Integer
    Public ReadOnly Property DiferenciasUltimaCartera As Integer

    Private ReadOnly _api As PanelApi
    Private ReadOnly _empresaId As Integer
    Private ReadOnly _archivo As String
    Private ReadOnly _nombre As String
    ''' <summary>
    ''' Together with _meses, this sets the junk rule of Analizar: value under this amount and no
    ''' movement within that many months.
    ''' </summary>
    Private ReadOnly _valorMinimo As Decimal
    Private ReadOnly _meses As Integer
    ''' <summary>
    ''' When True, rows that share an IdUnico become a single article.
    ''' </summary>
    Private ReadOnly _unirEtiquetas As Boolean

    Public Sub New(api As PanelApi, empresaId As Integer, archivo As String, nombre As String, carpetaFotos As String,
                   valorMinimo As Decimal, meses As Integer, unirEtiquetas As Boolean)
        _api = api : _empresaId = empresaId : _archivo = archivo : _nombre = nombre
        ' A null folder becomes "", which Aplicar and CargarSoloFotos read as no photos.
        Me.CarpetaFotos = If(carpetaFotos, "")
        _valorMinimo = valorMinimo : _meses = meses : _unirEtiquetas = unirEtiquetas
    End Sub

#Region "Lectura del .mdb"

    ''' <summary>Las filas de una tabla (columna -> texto); una tabla que el archivo no trae da lista vacia.</summary>
    Private Function LeerTabla(tabla As String) As List(Of Dictionary(Of String, String))
        ' A missing table yields an empty list rather than an error, so a file without cartera or
        ' stock tables can still be analyzed.
        Dim filas As New List(Of Dictionary(Of String, String))
#If NETFRAMEWORK Then
        ' Both checks are needed: the OleDb path exists only in .NET Framework builds and runs
        ' only on Windows; every other case falls through to mdbtools.
        If Net48Compat.IsWindows() Then
            Using cn As New System.Data.OleDb.OleDbConnection($"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={_archivo};")
                cn.Open()
                ' The schema restrictions filter by table name and type TABLE; zero rows means the
                ' file does not have that table.
                If cn.GetSchema("Tables", {Nothing, Nothing, tabla, "TABLE"}).Rows.Count = 0 Then Return filas
                Dim dt As New DataTable()
                Using da As New System.Data.OleDb.OleDbDataAdapter($"SELECT * FROM [{tabla}]", cn) : da.Fill(dt) : End Using
                For Each r As DataRow In dt.Rows
                    Dim f As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    For Each c As DataColumn In dt.Columns
                        ' Dates are written as yyyy-MM-dd HH:mm:ss, the same shape that mdb-export
                        ' produces with -D below, so Fecha parses rows from either path alike.
                        ' Other values use the invariant culture, so decimals keep a dot.
                        f(c.ColumnName) = If(TypeOf r(c) Is Date, CDate(r(c)).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(r(c), CultureInfo.InvariantCulture))
                    Next
                    filas.Add(f)
                Next
            End Using
            Return filas
        End If
#End If
        ' mdb-tables -1 prints one table name per line; each name is trimmed and compared
        ' case-insensitively.
        If Not Mdbtools("mdb-tables", $"-1 ""{_archivo}""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).
            Any(Function(t) String.Equals(t.Trim(), tabla, StringComparison.OrdinalIgnoreCase)) Then Return filas
        ' Row 0 of the export is the header, which supplies the dictionary keys for every
        ' following row.
        Dim renglones = LeerCsv(Mdbtools("mdb-export", $"-D ""%Y-%m-%d %H:%M:%S"" ""{_archivo}"" ""{tabla}"""))
        For i = 1 To renglones.Count - 1
            Dim f As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' Uses the smaller of the header and row lengths, so a short or long row fills only
            ' the columns they share.
            For c = 0 To Math.Min(renglones(0).Count, renglones(i).Count) - 1
                f(renglones(0)(c)) = renglones(i)(c)
            Next
            filas.Add(f)
        Next
        Return filas
    End Function

    ''' <summary>
    ''' Runs an mdbtools program and returns its standard output decoded as UTF-8. A nonzero exit
    ''' code throws with the program's error text, which Paso or Correr then report.
    ''' </summary>
    Private Shared Function Mdbtools(programa As String, argumentos As String) As String
        Dim psi As New ProcessStartInfo(programa, argumentos) With {
            .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False,
            .StandardOutputEncoding = Encoding.UTF8}
        Using p = Process.Start(psi)
            Dim salida = p.StandardOutput.ReadToEnd()
            Dim errores = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException($"{programa} no pudo leer el archivo de ABA: {errores.Trim()}")
            Return salida
        End Using
    End Function

    ''' <summary>CSV de mdb-export: comas, comillas dobles (dobladas dentro del campo) y saltos de linea entre comillas.</summary>
    Private Shared Function LeerCsv(texto As String) As List(Of List(Of String))
        Dim renglones As New List(Of List(Of String))
        Dim actual As New List(Of String), campo As New StringBuilder(), entreComillas = False
        ' Character state machine. Inside quotes, commas and line feeds stay in the field;
        ' outside, a comma ends a field and a line feed ends a row. Example: a,"b,""c""" followed
        ' by a line feed gives one row with the fields a and b,"c".
        For i = 0 To texto.Length - 1
            Dim c = texto(i)
            If entreComillas Then
                ' A doubled quote inside quotes is one literal quote; i += 1 skips its partner.
                If c = """"c AndAlso i + 1 < texto.Length AndAlso texto(i + 1) = """"c Then
                    campo.Append(c) : i += 1
                ElseIf c = """"c Then
                    entreComillas = False
                Else
                    campo.Append(c)
                End If
            ElseIf c = """"c Then
                entreComillas = True
            ElseIf c = ","c Then
                actual.Add(campo.ToString()) : campo.Clear()
            ElseIf c = vbLf Then
                ' Drops a trailing carriage return, so CRLF line ends give the same fields as LF.
                actual.Add(campo.ToString().TrimEnd(ChrW(13))) : campo.Clear()
                renglones.Add(actual) : actual = New List(Of String)
            Else
                campo.Append(c)
            End If
        Next
        ' Keeps the last row when the text does not end with a line feed; empty text gives no
        ' rows.
        If campo.Length > 0 OrElse actual.Count > 0 Then actual.Add(campo.ToString()) : renglones.Add(actual)
        Return renglones
    End Function

    Private Shared Function Texto(f As Dictionary(Of String, String), columna As String) As String
        Dim v As String = Nothing
        ' An absent column or a null value gives ""; anything else is trimmed.
        Return If(f.TryGetValue(columna, v) AndAlso v IsNot Nothing, v.Trim(), "")
    End Function

    Private Shared Function Numero(f As Dictionary(Of String, String), columna As String) As Decimal
        Dim d As Decimal
        ' On failure TryParse leaves 0, so blank or unreadable numbers count as zero. The
        ' invariant culture without thousands separators reads 1234.5 as 1234.5 but reads 1,234 as
        ' 0.
        Decimal.TryParse(Texto(f, columna), NumberStyles.Float, CultureInfo.InvariantCulture, d)
        Return d
    End Function

    Private Shared Function Fecha(f As Dictionary(Of String, String), columna As String) As Date?
        Dim d As Date
        ' Unparsable or empty text gives Nothing. Analizar treats that as never moved, and
        ' FotoCartera replaces it with today.
        If Date.TryParse(Texto(f, columna), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' Los productos de ABA ya unidos: con UnirEtiquetas, las etiquetas de un mismo producto (IdUnico)
    ''' hacen un articulo con el codigo y los precios de la que mas se vende. Devuelve tambien el
    ''' mapa codigo de ABA -> codigo del articulo y la ultima fecha de movimiento de cada articulo.
    ''' </summary>
    Private Function LeerProductos(ByRef mapa As Dictionary(Of String, String), ByRef ultimo As Dictionary(Of String, Date?)) As List(Of Producto)
        mapa = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ultimo = New Dictionary(Of String, Date?)(StringComparer.OrdinalIgnoreCase)
        ' Rows with an empty Codigo are dropped. The U: or C: prefix keeps an IdUnico from
        ' colliding with a code of the same text; without merging, or with an empty IdUnico, each
        ' code forms its own group.
        Dim grupos = LeerTabla("Productos").Where(Function(f) Texto(f, "Codigo") <> "").
            GroupBy(Function(f) If(_unirEtiquetas AndAlso Texto(f, "IdUnico") <> "", "U:" & Texto(f, "IdUnico"), "C:" & Texto(f, "Codigo")), StringComparer.OrdinalIgnoreCase)
        Dim productos As New List(Of Producto)
        For Each g In grupos
            ' The representative is the label with the highest Vendido; on a tie the first in file
            ' order wins, because OrderByDescending is stable.
            Dim rep = g.OrderByDescending(Function(f) Numero(f, "Vendido")).First()
            Dim p As New Producto With {.Codigo = Texto(rep, "Codigo"), .Descripcion = Texto(rep, "Descripcion"),
                .Costo = Numero(rep, "Costo"), .Imagen = Texto(rep, "Imagen")}
            For i = 0 To 4 : p.Precios(i) = Numero(rep, "Precio" & (i + 1)) : Next
            ' If the representative has no image, the first label in the group that has one lends
            ' it.
            If p.Imagen = "" Then p.Imagen = g.Select(Function(f) Texto(f, "Imagen")).FirstOrDefault(Function(s) s <> "")
            ' A group whose representative code was already mapped by an earlier group is dropped
            ' whole, so no code produces two articles.
            If mapa.ContainsKey(p.Codigo) Then Continue For
            ' Every label code of the group maps to the representative code, so FotoExistencias
            ' adds the stock of all labels under one article.
            For Each f In g : mapa(Texto(f, "Codigo")) = p.Codigo : Next
            ' Max skips Nothing values; a group with no readable dates yields Nothing.
            ultimo(p.Codigo) = g.Select(Function(f) Fecha(f, "UltimoMovimiento")).Max()
            productos.Add(p)
        Next
        Return productos
    End Function

    ''' <summary>La foto de existencias de ABA por articulo (ya unido) y almacen.</summary>
    Private Function FotoExistencias(mapa As Dictionary(Of String, String)) As List(Of CuadreExistenciasAbaPos.FilaFotoExistenciaDTO)
        Dim foto As New Dictionary(Of (String, String), Decimal)
        For Each f In LeerTabla("Existencias")
            Dim codigo = Texto(f, "Codigo"), almacen = Texto(f, "Almacen")
            If codigo = "" OrElse almacen = "" Then Continue For
            If mapa.ContainsKey(codigo) Then codigo = mapa(codigo)
            ' Upper-cased keys make codes and warehouses that differ only in case, and the several
            ' lot rows of one article, add together. Example: rows (a1, alm1, 2) and (A1, ALM1, 3)
            ' become one row A1/ALM1 with 5.
            Dim llave = (codigo.ToUpperInvariant(), almacen.ToUpperInvariant())
            foto(llave) = If(foto.ContainsKey(llave), foto(llave), 0D) + Numero(f, "Existencia")
        Next
        Return foto.Select(Function(kv) New CuadreExistenciasAbaPos.FilaFotoExistenciaDTO With {
            .CodigoArticulo = kv.Key.Item1, .AlmacenCodigo = kv.Key.Item2, .Existencia = kv.Value}).ToList()
    End Function

    Private Function FotoCartera(tabla As String, tercero As String, documento As String) As List(Of CarteraAbaPos.FilaFotoCarteraDTO)
        ' Keeps only rows with a party code and a positive Saldo; a missing date becomes today.
        Return LeerTabla(tabla).Where(Function(f) Texto(f, tercero) <> "" AndAlso Numero(f, "Saldo") > 0).
            Select(Function(f) New CarteraAbaPos.FilaFotoCarteraDTO With {.Codigo = Texto(f, tercero), .Monto = Numero(f, "Saldo"),
                .Fecha = If(Fecha(f, "Fecha"), Date.Today), .Referencia = Texto(f, documento)}).ToList()
    End Function

#End Region

#Region "Analisis y decisiones"

    ''' <summary>Lee el archivo y la base: lo que se va a escribir, las advertencias y lo que hay que decidir.</summary>
    Public Function Analizar() As Analisis
        Dim a As New Analisis()
        Estado("Leyendo el archivo de ABA")
        Dim mapa As Dictionary(Of String, String) = Nothing, ultimo As Dictionary(Of String, Date?) = Nothing
        Dim productos = LeerProductos(mapa, ultimo)
        Dim foto = FotoExistencias(mapa)
        ' Total stock per article across all warehouses. The comparer ignores case because
        ' snapshot codes are upper-cased and article codes are not.
        Dim porCodigo = foto.GroupBy(Function(f) f.CodigoArticulo, StringComparer.OrdinalIgnoreCase).ToDictionary(Function(g) g.Key, Function(g) g.Sum(Function(f) f.Existencia), StringComparer.OrdinalIgnoreCase)

        ' La regla de basura: se tira lo que vale menos que el tope Y no se mueve desde hace los meses dados.
        Dim limite = Date.Today.AddMonths(-_meses)
        Dim tirados = 0
        For Each p In productos
            p.Existencia = If(porCodigo.ContainsKey(p.Codigo), porCodigo(p.Codigo), 0D)
            ' Dormant means no last movement, or a last movement before the limit. Example with
            ' _meses 6 and _valorMinimo 100: stock 4 at cost 20 (value 80), last moved eight
            ' months ago, is dropped; the same article moved last month stays.
            Dim dormido = Not ultimo(p.Codigo).HasValue OrElse ultimo(p.Codigo).Value < limite
            ' Dropped articles are only counted; nothing else about them reaches Aplicar.
            If dormido AndAlso p.Existencia * p.Costo < _valorMinimo Then tirados += 1 Else a.Articulos.Add(p)
        Next
        Escribir($"01 Analisis: {productos.Count:N0} articulos en ABA ({mapa.Count:N0} etiquetas), {a.Articulos.Count:N0} entran, {tirados:N0} se tiran por la regla de basura.")

        Dim almacenesAba = LeerTabla("INV_Almacenes").Where(Function(f) Texto(f, "Codigo") <> "").ToList()
        ' Each file warehouse gets the sum of snapshot stock under its code, which
        ' DecisionesSugeridas later uses to pick the principal.
        a.FilasAlmacen = almacenesAba.Select(Function(f) New FilaAlmacen With {.Codigo = Texto(f, "Codigo"), .Nombre = Texto(f, "Nombre"),
            .Existencias = foto.Where(Function(e) String.Equals(e.AlmacenCodigo, Texto(f, "Codigo"), StringComparison.OrdinalIgnoreCase)).Sum(Function(e) e.Existencia)}).ToList()
        ' Snapshot warehouse codes missing from INV_Almacenes only produce warnings; their rows
        ' stay in the snapshot.
        For Each sinAlmacen In foto.Select(Function(f) f.AlmacenCodigo).Distinct(StringComparer.OrdinalIgnoreCase).
                Where(Function(c) Not a.FilasAlmacen.Any(Function(f) String.Equals(f.Codigo, c, StringComparison.OrdinalIgnoreCase)))
            a.Advertencias.Add($"Existencias en el almacen '{sinAlmacen}', que no esta en INV_Almacenes.")
        Next

        ' La base: su almacen (si es uno solo y ABA no lo trae, uno de ABA lo sustituye) y sus listas.
        Estado("Leyendo la base")
        Dim almacenes = _api.Obtener(Of List(Of ImportacionesServerPos.AlmacenExistenteDTO))($"/api/importaciones/almacenes-empresa/{_empresaId}")
        ' Three cases. A single base warehouse that the file lacks is replaced by the file's
        ' warehouses; a single base warehouse that the file has needs nothing; any other count
        ' adds a warning for each file warehouse missing from the base.
        If almacenes.Count = 1 AndAlso a.FilasAlmacen.Count > 0 AndAlso
           Not a.FilasAlmacen.Any(Function(f) String.Equals(f.Codigo, almacenes(0).Codigo, StringComparison.OrdinalIgnoreCase)) Then
            a.AlmacenExistente = almacenes(0)
            ' A principal has to be chosen only when more than one file warehouse could take its
            ' place.
            a.PideAlmacen = a.FilasAlmacen.Count > 1
        ElseIf almacenes.Count <> 1 Then
            For Each f In a.FilasAlmacen.Where(Function(x) Not almacenes.Any(Function(b) String.Equals(b.Codigo, x.Codigo, StringComparison.OrdinalIgnoreCase)))
                a.Advertencias.Add($"El almacen {f.Codigo} ({f.Nombre}) de ABA no esta en TELTAREL: sus existencias no se cuadran.")
            Next
        End If
        Dim listas = _api.Obtener(Of List(Of ImportacionesServerPos.ListaPrecioExistenteDTO))($"/api/importaciones/listas-precio-empresa/{_empresaId}")
        a.ListasHuerfanas = listas.Where(Function(l) Not l.EsOficial AndAlso l.FilasPrecios + l.FilasClientes > 0).ToList()
        a.ListasVacias = listas.Where(Function(l) l.EsOficial AndAlso l.FilasPrecios + l.FilasClientes = 0).ToList()
        a.PideFusion = a.ListasHuerfanas.Count > 0 AndAlso a.ListasVacias.Count > 0
        ' The base codes are fetched here so that the warning below and AltaArticulos work from
        ' the same set.
        a.CodigosExistentes = CodigosArticulos()
        Dim yaEstan = a.Articulos.Where(Function(p) a.CodigosExistentes.ContainsKey(p.Codigo)).Count()
        If yaEstan > 0 Then a.Advertencias.Add($"{yaEstan:N0} articulo(s) de ABA ya existen en TELTAREL con el mismo codigo: se conservan, no se vuelven a dar de alta.")

        ' Las cifras del origen para el Acta de arranque.
        Dim cxc = FotoCartera("CXC_SaldoRemision", "Cliente", "Remision"), cxp = FotoCartera("CXP_PagosProveedores", "Proveedor", "Factura")
        a.Totales("articulos_activos") = a.Articulos.Count
        a.Totales("articulos_con_existencia") = a.Articulos.Where(Function(p) p.Existencia > 0).Count()
        ' Negative stock counts as zero in the valuation, and the result is rounded to cents.
        a.Totales("inventario_valorizado") = Math.Round(a.Articulos.Sum(Function(p) Math.Max(p.Existencia, 0D) * p.Costo), 2)
        ' Each party is counted once, however many documents it has.
        a.Totales("clientes_con_saldo") = cxc.Select(Function(f) f.Codigo).Distinct(StringComparer.OrdinalIgnoreCase).Count()
        a.Totales("saldo_cxc") = cxc.Sum(Function(f) f.Monto)
        a.Totales("proveedores_con_saldo") = cxp.Select(Function(f) f.Codigo).Distinct(StringComparer.OrdinalIgnoreCase).Count()
        a.Totales("saldo_cxp") = cxp.Sum(Function(f) f.Monto)

        ' Each run gets a new folder under the temp path with a random name; Aplicar deletes it at
        ' the end.
        a.CarpetaSql = Path.Combine(Path.GetTempPath(), "teltarel_aba_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(a.CarpetaSql)
        ' analisis.txt holds the warnings followed by one key=value line per total, with numbers
        ' in the invariant culture.
        File.WriteAllText(Path.Combine(a.CarpetaSql, "analisis.txt"), String.Join(Environment.NewLine,
            a.Advertencias.Concat(a.Totales.Select(Function(t) $"{t.Key}={t.Value.ToString(CultureInfo.InvariantCulture)}"))))
        Return a
    End Function

    Public Shared Function TextoAdvertencias(analisis As Analisis) As String
        ' Returns empty text when there is no analysis or no warning, so callers can show the
        ' result unconditionally.
        If analisis Is Nothing OrElse analisis.Advertencias.Count = 0 Then Return ""
        Return "ADVERTENCIAS:" & Environment.NewLine & String.Join(Environment.NewLine, analisis.Advertencias.Select(Function(s) "- " & s))
    End Function

    ''' <summary>El almacen de ABA con mas existencias sustituye al de la base; cada lista huerfana va al slot que sugiere su codigo.</summary>
    Public Shared Function DecisionesSugeridas(analisis As Analisis) As Decisiones
        ' The warehouse with the most stock becomes principal; the value is Nothing when the file
        ' has no warehouses.
        Dim d As New Decisiones With {.AlmacenPrincipal = analisis.FilasAlmacen.OrderByDescending(Function(f) f.Existencias).FirstOrDefault()?.Codigo}
        For Each h In analisis.ListasHuerfanas
            Dim slot = SlotSugerido(h.Codigo)
            ' An empty list receives at most one orphan. A list that is already a target is
            ' skipped, so a second orphan suggesting the same slot gets no fusion.
            Dim vacia = analisis.ListasVacias.FirstOrDefault(Function(v) v.Codigo = slot AndAlso Not d.Fusiones.Any(Function(f) f.Item2 = v.Id))
            If vacia IsNot Nothing Then d.Fusiones.Add((h.Id, vacia.Id))
        Next
        Return d
    End Function

    ''' <summary>El slot oficial que corresponde a una lista: el que su codigo nombra, o el de su numero (PRECIO3 -> MAYOREO).</summary>
    Public Shared Function SlotSugerido(codigo As String) As String
        ' Normalizes the code to trimmed upper case, with null treated as "".
        Dim c = If(codigo, "").Trim().ToUpperInvariant()
        ' The first slot whose name appears anywhere in the code wins, in Slots order.
        Dim porNombre = Slots.FirstOrDefault(Function(s) c.Contains(s))
        If porNombre IsNot Nothing Then Return porNombre
        ' Otherwise a final digit from 1 to 5 picks a slot by position. Example: PRECIO3 contains
        ' no slot name and ends in 3, giving Slots(2), MAYOREO; LISTA7 gives Nothing.
        If c <> "" AndAlso Char.IsDigit(c(c.Length - 1)) AndAlso c(c.Length - 1) >= "1"c AndAlso c(c.Length - 1) <= "5"c Then Return Slots(AscW(c(c.Length - 1)) - AscW("1"c))
        Return Nothing
    End Function

#End Region

#Region "Escritura"

    ''' <summary>Escribe en orden; cada paso que falla queda en la lista que se devuelve y los demas siguen.</summary>
    Public Function Aplicar(analisis As Analisis, decisiones As Decisiones) As List(Of String)
        Dim errores As New List(Of String)
        ' One run id for this apply, passed to the stock step.
        Dim sello = Corrida()
        ' The warehouse merge runs only when Analizar found a replaceable warehouse and a
        ' principal has been chosen.
        If analisis.AlmacenExistente IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(decisiones.AlmacenPrincipal) Then
            Paso("02 Almacenes", errores, Function() Veredicto(_api.Postear(Of ImportacionesServerPos.ResultadoImportacionDTO)("/api/importaciones/almacenes/merge", New With {
                .AlmacenExistenteId = analisis.AlmacenExistente.Id, .SucursalId = analisis.AlmacenExistente.SucursalId,
                .Filas = analisis.FilasAlmacen.Select(Function(f) New With {f.Codigo, f.Nombre}).ToList(),
                .CodigoPrincipal = decisiones.AlmacenPrincipal, .EmpresaId = _empresaId})))
        End If
        ' Every fusion logs under the same step name; Paso records that name only once, however
        ' many fusions fail.
        For Each fusion In decisiones.Fusiones
            Paso("03 Listas de precio", errores, Function() Veredicto(_api.Postear(Of ImportacionesServerPos.ResultadoImportacionDTO)("/api/importaciones/listas-precio/fusionar",
                New With {.IdHuerfana = fusion.Item1, .IdOficial = fusion.Item2, .EmpresaId = _empresaId})))
        Next
        ' Articles are created before stock and balances are matched, and the stock step runs with
        ' aplicar and ceroAusentes both True.
        Paso("04 Articulos", errores, Function() AltaArticulos(analisis))
        Paso("05 Existencias", errores, Function() CuadrarExistencias(True, True, sello))
        ' The balance step runs only when the totals found a client or supplier with a positive
        ' balance.
        If analisis.Totales("clientes_con_saldo") + analisis.Totales("proveedores_con_saldo") > 0 Then Paso("06 Cartera", errores, Function() CuadrarSaldos(True, sello))
        If CarpetaFotos <> "" Then Paso("21 Fotos", errores, AddressOf CargarSoloFotos)
        Try
            ' Removes the work folder; a failure to remove it is ignored and does not change the
            ' returned list.
            Directory.Delete(analisis.CarpetaSql, recursive:=True)
        Catch
        End Try
        Return errores
    End Function

    ''' <summary>
    ''' Runs one step and turns any exception into ERROR text, then logs the result with its elapsed
    ''' time. A result starting with ERROR adds the step name unless it is already listed.
    ''' </summary>
    Private Sub Paso(nombre As String, errores As List(Of String), trabajo As Func(Of String))
        Estado(nombre)
        Dim reloj = Stopwatch.StartNew()
        Dim resultado As String
        Try
            resultado = trabajo()
        Catch ex As Exception
            resultado = "ERROR - " & ex.GetBaseException().Message
        End Try
        Escribir($"{nombre}: {resultado} ({Tiempo(reloj.Elapsed)})")
        If resultado.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) AndAlso Not errores.Contains(nombre) Then errores.Add(nombre)
    End Sub

    Private Shared Function Veredicto(r As ImportacionesServerPos.ResultadoImportacionDTO) As String
        ' Converts a server result into the OK or ERROR prefix that Paso checks.
        Return If(r.Exitoso, "OK - ", "ERROR - ") & r.Mensaje
    End Function

    Private Function AltaArticulos(analisis As Analisis) As String
        ' Only articles whose code is not yet in the base are created; existing ones are counted,
        ' not updated.
        Dim nuevos = analisis.Articulos.Where(Function(p) Not analisis.CodigosExistentes.ContainsKey(p.Codigo)).ToList()
        Dim hechos = 0, fallidos As New List(Of String)
        For i = 0 To nuevos.Count - 1
            Dim p = nuevos(i)
            Try
                ' The cost fills both last and average cost, with conversion factor 1. Per-article
                ' failures are collected, so one bad article does not stop the rest.
                _api.Postear(Of Object)("/api/articulos/guardar", New ArticuloGuardarDTO With {
                    .EmpresaId = _empresaId, .Codigo = p.Codigo, .Descripcion = p.Descripcion, .CostoUltimo = p.Costo, .CostoPromedio = p.Costo,
                    .Precio1 = p.Precios(0), .Precio2 = p.Precios(1), .Precio3 = p.Precios(2), .Precio4 = p.Precios(3), .Precio5 = p.Precios(4),
                    .FactorConversion = 1, .Activo = True})
                hechos += 1
            Catch ex As Exception
                fallidos.Add(p.Codigo & ": " & ex.GetBaseException().Message)
            End Try
            AlAvanzar?.Invoke(i + 1, nuevos.Count)
        Next
        Dim texto = $"{hechos:N0} de {nuevos.Count:N0} dados de alta ({analisis.Articulos.Count - nuevos.Count:N0} ya estaban)"
        If fallidos.Count = 0 Then Return "OK - " & texto
        ' Any failure makes the result start with ERROR, so Paso lists the step; only the first
        ' failure's text is shown.
        Return $"ERROR - {texto}; {fallidos.Count:N0} con error, el primero {fallidos(0)}"
    End Function

    ''' <summary>Lleva las existencias de TELTAREL a la foto de ABA (aplicar = False: solo compara).</summary>
    Public Function CuadrarExistencias(aplicar As Boolean, ceroAusentes As Boolean, corridaId As String) As String
        Dim mapa As Dictionary(Of String, String) = Nothing, ultimo As Dictionary(Of String, Date?) = Nothing
        ' Products are read again only for the label-to-article map, so the snapshot uses the same
        ' merged codes as Analizar.
        LeerProductos(mapa, ultimo)
        Dim foto = FotoExistencias(mapa)
        ' An empty snapshot is reported as an error before any call to the server.
        If foto.Count = 0 Then Return "ERROR - el archivo no trae existencias (tabla Existencias)."
        Dim r = _api.Postear(Of CuadreExistenciasAbaPos.ResultadoCuadreExistenciasDTO)("/api/importaciones/aba/existencias/cuadrar",
            New With {.Filas = foto, .Aplicar = aplicar, .CeroAusentes = ceroAusentes, .CorridaId = If(corridaId, "")})
        ' Stored so callers can read the count after the call.
        _DiferenciasUltimoCuadre = r.Diferencias
        Return $"{If(r.Aplicado, "Aplicado", "Vista previa")}: {r.Articulos:N0} articulo(s) en {r.Almacenes:N0} almacen(es), {r.Diferencias:N0} diferencia(s) " &
               $"({r.Entradas:N0} entradas por {r.ValorEntradas:N2}, {r.Salidas:N0} salidas por {r.ValorSalidas:N2}). {r.Mensaje}" &
               String.Concat(r.AlmacenesEnFotoSinAlmacenTeltarel.Select(Function(s) Environment.NewLine & "  Sin almacen en TELTAREL: " & s)) &
               String.Concat(r.Advertencias.Select(Function(s) Environment.NewLine & "  " & s))
    End Function

    ''' <summary>Lleva la cartera (CxC y CxP) a la foto de ABA (aplicar = False: solo compara).</summary>
    Public Function CuadrarSaldos(aplicar As Boolean, corridaId As String) As String
        Dim cxc = FotoCartera("CXC_SaldoRemision", "Cliente", "Remision"), cxp = FotoCartera("CXP_PagosProveedores", "Proveedor", "Factura")
        If cxc.Count + cxp.Count = 0 Then Return "ERROR - el archivo no trae saldos de cartera (CXC_SaldoRemision, CXP_PagosProveedores)."
        Dim r = _api.Postear(Of CarteraAbaPos.ResultadoCarteraDTO)("/api/importaciones/aba/saldos/cuadrar", New With {.Cxc = cxc, .Cxp = cxp, .Aplicar = aplicar})
        ' Missing sides are left out; the difference count sums items to cancel and items to
        ' register over the sides present.
        Dim lados = {r.Cxc, r.Cxp}.Where(Function(l) l IsNot Nothing).ToList()
        _DiferenciasUltimaCartera = lados.Sum(Function(l) l.ACancelar + l.ARegistrar)
        Return $"{If(r.Aplicado, "Aplicado", "Vista previa")}: {_DiferenciasUltimaCartera:N0} diferencia(s). {r.Mensaje}" &
               String.Concat(lados.Select(Function(l) $"{Environment.NewLine}  {l.Lado}: {l.FilasFoto:N0} renglon(es) por {l.MontoFoto:N2}, " &
                   $"{l.ACancelar:N0} por cancelar, {l.ARegistrar:N0} por registrar, {l.SinTercero.Count:N0} sin tercero. {l.Mensaje}"))
    End Function

    ''' <summary>Pone a cada articulo la imagen que ABA le asigna, buscada en la carpeta de fotos y sus subcarpetas.</summary>
    Public Function CargarSoloFotos() As String
        If CarpetaFotos = "" OrElse Not Directory.Exists(CarpetaFotos) Then Return "ERROR - no hay carpeta de fotos."
        Dim mapa As Dictionary(Of String, String) = Nothing, ultimo As Dictionary(Of String, Date?) = Nothing
        Dim productos = LeerProductos(mapa, ultimo).Where(Function(p) p.Imagen <> "").ToList()
        Dim archivos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Searches the whole tree; the first file found with a given name wins and later
        ' duplicates are ignored.
        For Each a In Directory.GetFiles(CarpetaFotos, "*", SearchOption.AllDirectories)
            If Not archivos.ContainsKey(Path.GetFileName(a)) Then archivos(Path.GetFileName(a)) = a
        Next
        Dim ids = CodigosArticulos()
        Dim hechas = 0, sinArchivo = 0, sinArticulo = 0, errores As New List(Of String)
        For i = 0 To productos.Count - 1
            Dim p = productos(i), ruta As String = Nothing, id As Integer
            ' Backslashes become slashes before the file name is taken, so a Windows path stored
            ' in the .mdb reduces to its name on any system. Example: C:\Fotos\A1.jpg becomes
            ' A1.jpg, matched case-insensitively.
            If Not archivos.TryGetValue(Path.GetFileName(p.Imagen.Replace("\"c, "/"c)), ruta) Then
                sinArchivo += 1
            ElseIf Not ids.TryGetValue(p.Codigo, id) Then
                sinArticulo += 1
            Else
                Try
                    _api.Postear(Of Object)("/api/cache-imagenes/guardar", New With {.Tabla = "cat_articulos", .Id = id, .Contenido = File.ReadAllBytes(ruta)})
                    hechas += 1
                Catch ex As Exception
                    errores.Add(p.Codigo & ": " & ex.GetBaseException().Message)
                End Try
            End If
            AlAvanzar?.Invoke(i + 1, productos.Count)
        Next
        Dim texto = $"{hechas:N0} de {productos.Count:N0} fotos puestas, {sinArchivo:N0} sin archivo en la carpeta, {sinArticulo:N0} sin articulo en TELTAREL"
        If errores.Count > 0 Then Return $"ERROR - {texto}, {errores.Count:N0} con error (primero: {errores(0)})"
        ' OK only when nothing failed and at least one photo was placed, unless no product had an
        ' image at all.
        Return If(hechas = 0 AndAlso productos.Count > 0, "ERROR - ", "OK - ") & texto
    End Function

    ''' <summary>Deja el acuse de la corrida con las cifras del origen (insumo del Acta de arranque).</summary>
    Public Function GuardarEjecucion(analisis As Analisis, errores As List(Of String)) As String
        Try
            ' The run counts as successful only when no step failed; Resumen lists the failed step
            ' names, and the totals travel as JSON.
            Dim r = _api.Postear(Of JsonElement)("/api/importaciones/ejecucion", New ActaArranquePos.RegistrarEjecucionImportacionDTO With {
                .EmpresaId = _empresaId, .Origen = "ABA", .Archivo = _nombre, .Exitosa = errores.Count = 0,
                .Resumen = If(errores.Count = 0, "Sin errores.", "Con errores en: " & String.Join(", ", errores)),
                .TotalesOrigen = JsonSerializer.Serialize(analisis.Totales)})
            ' Reads the id property of the server's JSON reply. Any failure comes back as text
            ' instead of an exception.
            Return "Ejecucion guardada (id " & r.GetProperty("id").ToString() & ")."
        Catch ex As Exception
            Return "No se guardo la ejecucion: " & ex.GetBaseException().Message
        End Try
    End Function

    ''' <summary>Codigo -> id de los articulos de la empresa (tabla columnas/filas de /api/articulos/codigos).</summary>
    Private Function CodigosArticulos() As Dictionary(Of String, Integer)
        Dim tabla = _api.Obtener(Of JsonElement)("/api/articulos/codigos")
        ' The reply is columnar; column names are lower-cased to find the positions of id, codigo
        ' and empresa_id.
        Dim columnas = tabla.GetProperty("columnas").EnumerateArray().Select(Function(c) c.GetProperty("nombre").GetString().ToLowerInvariant()).ToList()
        Dim iId = columnas.IndexOf("id"), iCod = columnas.IndexOf("codigo"), iEmp = columnas.IndexOf("empresa_id")
        Dim r As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each fila In tabla.GetProperty("filas").EnumerateArray()
            Dim c = fila.EnumerateArray().ToList()
            ' When an empresa_id column exists, rows of other companies are skipped; without it,
            ' every row is kept.
            If iEmp >= 0 AndAlso c(iEmp).ValueKind = JsonValueKind.Number AndAlso c(iEmp).GetInt32() <> _empresaId Then Continue For
            ' Only string codes are kept, trimmed; a repeated code keeps the last id.
            If c(iCod).ValueKind = JsonValueKind.String Then r(c(iCod).GetString().Trim()) = c(iId).GetInt32()
        Next
        Return r
    End Function

    Private Sub Escribir(linea As String)
        AlEscribir?.Invoke(linea)
    End Sub

    Private Sub Estado(texto As String)
        AlEstado?.Invoke(texto)
    End Sub

#End Region

#Region "Utilerias y linea de comandos"

    ''' <summary>Ej.: 12.3 s, 3 min 05 s, 1 h 02 min.</summary>
    Public Shared Function Tiempo(t As TimeSpan) As String
        ' Examples: 3725 s gives "1 h 02 min", 185 s gives "3 min 05 s", and 12.34 s gives "12.3
        ' s".
        If t.TotalHours >= 1 Then Return $"{Math.Floor(t.TotalHours):0} h {t.Minutes:00} min"
        If t.TotalMinutes >= 1 Then Return $"{Math.Floor(t.TotalMinutes):0} min {t.Seconds:00} s"
        Return t.TotalSeconds.ToString("0.0", CultureInfo.InvariantCulture) & " s"
    End Function

    ''' <summary>La carpeta dada si existe; si no, la carpeta Imagen junto al .mdb; si no, "".</summary>
    Public Shared Function ResolverCarpetaFotos(archivo As String, carpeta As String) As String
        ' The given folder wins only if it exists; otherwise the Imagen subfolder next to the
        ' .mdb, matched case-insensitively, is used.
        If Not String.IsNullOrWhiteSpace(carpeta) AndAlso Directory.Exists(carpeta) Then Return carpeta
        Dim dir = If(String.IsNullOrWhiteSpace(archivo), "", Path.GetDirectoryName(archivo))
        If String.IsNullOrEmpty(dir) OrElse Not Directory.Exists(dir) Then Return ""
        Return If(Directory.GetDirectories(dir).FirstOrDefault(Function(d) String.Equals(Path.GetFileName(d), "Imagen", StringComparison.OrdinalIgnoreCase)), "")
    End Function

    ''' <summary>--fotos-aba ARCHIVO.mdb [CARPETA] [--puerto N] [--esquema E] [--empresa ID]</summary>
    Public Shared Function Linea(args As String()) As Integer
        ' Photo loading ignores the aplicar flag and always writes.
        Return Correr(args, Function(imp, aplicar) imp.CargarSoloFotos())
    End Function

    ''' <summary>--existencias-aba ARCHIVO.mdb [--aplicar] [--puerto N] [--esquema E] [--empresa ID]; sin --aplicar es vista previa.</summary>
    Public Shared Function LineaExistencias(args As String()) As Integer
        ' Stock runs with ceroAusentes True and a fresh run id; without --aplicar it is only a
        ' preview.
        Return Correr(args, Function(imp, aplicar) imp.CuadrarExistencias(aplicar, True, Corrida()))
    End Function

    ''' <summary>Id de una corrida: su hora y un sufijo, para que dos corridas del mismo segundo no se tomen por la misma.</summary>
    Private Shared Function Corrida() As String
        ' The run id is the local time as yyyyMMdd-HHmmss followed by the first six hex characters
        ' of a new Guid.
        Return Date.Now.ToString("yyyyMMdd-HHmmss") & "-" & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    Private Shared Function Correr(args As String(), trabajo As Func(Of ImportacionAba, Boolean, String)) As Integer
        Dim libres As New List(Of String), opciones As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Length - 1
            ' Any -- option other than --aplicar takes the next argument as its value. An option
            ' in last position has no value and is ignored, and --aplicar is looked up separately
            ' when the work runs.
            If args(i).StartsWith("--") AndAlso args(i) <> "--aplicar" AndAlso i + 1 < args.Length Then
                opciones(args(i)) = args(i + 1) : i += 1
            ElseIf Not args(i).StartsWith("--") Then
                libres.Add(args(i))
            End If
        Next
        ' The first free argument must be an existing file; otherwise the usage line is printed
        ' and the exit code is 2.
        If libres.Count = 0 OrElse Not File.Exists(libres(0)) Then
            Console.Error.WriteLine("Uso: ARCHIVO.mdb [CARPETA_FOTOS] [--aplicar] [--puerto N] [--esquema E] [--empresa ID]")
            Return 2
        End If
        Try
            ' Defaults are company 1, port 5083 and an empty schema. A non-numeric value throws
            ' and ends with exit code 1.
            Dim empresa = If(opciones.ContainsKey("--empresa"), Integer.Parse(opciones("--empresa")), 1)
            Dim api As New PanelApi(If(opciones.ContainsKey("--puerto"), Integer.Parse(opciones("--puerto")), 5083),
                                    If(opciones.ContainsKey("--esquema"), opciones("--esquema"), ""), empresa)
            ' The value minimum 0 and one month only feed the junk rule of Analizar, which no
            ' command-line path calls; label merging, set on here, still shapes the article map.
            Dim imp As New ImportacionAba(api, empresa, libres(0), Path.GetFileName(libres(0)),
                ResolverCarpetaFotos(libres(0), If(libres.Count > 1, libres(1), "")), 0D, 1, True) With {.AlEscribir = AddressOf Console.WriteLine}
            Dim resultado = trabajo(imp, args.Contains("--aplicar"))
            Console.WriteLine(resultado)
            ' Exit code 1 when the result starts with ERROR, 0 otherwise.
            Return If(resultado.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase), 1, 0)
        Catch ex As Exception
            Console.Error.WriteLine("ERROR - " & ex.GetBaseException().Message)
            Return 1
        End Try
    End Function

#End Region

End Class

' Reads supplier-meeting data from PostgreSQL and maps each result row into the DTOs of
' IFuenteJuntaProveedor. Most analysis queries begin with "WITH " & Docs, which keeps
' non-cancelled documents of the selected suppliers, clients and branches and labels each one with
' a family; they then filter it by the @d/@h date window. Params turns a FiltroJunta into flat
' name/value pairs, and Consultar binds those pairs and fills a DataTable that the readers T, Nm,
' Nq and Fe unpack. KgExpr and BuExpr use the aliases dd, a, ub, ua and ul, so any query that
' includes them must also append Lineas after "FROM docs d".
Imports Npgsql

''' <summary>
''' Proveedor real para Junta de negocios: lee de PostgreSQL (VEN_/CXP_/INV_/CAT_) con
''' consultas parametrizadas.
''' </summary>
Public Class ProveedorTeltarelFuente
    Implements IFuenteJuntaProveedor

    Private Const Docs As String = "docs AS (" &
        "SELECT d.id, s.codigo suc, s.nombre sucursal, t.codigo tipo, t.nombre documento, " &
        "COALESCE(d.serie,'') || d.folio::text folio, d.fecha::date fecha, " &
        " CASE WHEN d.proveedor_id IS NOT NULL THEN pv.nombre ELSE cl.nombre END nombre, d.total importe, d.saldo, d.estatus, " &
        "COALESCE(d.observaciones,'') concepto, " &
        " CASE WHEN t.genero='COMPRA' AND t.afecta_cxc_cxp THEN 'Compras' " &
        "      WHEN t.genero='COMPRA' THEN 'Ordenes' " &
        "      WHEN t.genero='DEVOLUCION' AND t.proceso_negocio IN ('DEVOLUCION_COMPRA','CARGOS_PROVEEDOR') THEN 'Devoluciones de compra' " &
        "      WHEN t.genero='PAGO' AND t.naturaleza='ABONO' AND t.proceso_negocio='PAGOS_PROVEEDOR' THEN 'Pagos' " &
        "      WHEN t.genero='VENTA' AND t.naturaleza='CARGO' AND d.cliente_id IS NOT NULL THEN 'Ventas al proveedor' " &
        "      WHEN t.genero='COBRANZA' AND t.naturaleza='ABONO' AND t.proceso_negocio='COBRANZA' THEN 'Cobros al proveedor' " &
        "ELSE 'Ajustes y otros' END familia, " &
        " d.id::text llave " &
        " FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" &
        " LEFT JOIN sis_sucursales s ON s.id=d.sucursal_id " &
        " LEFT JOIN cat_proveedores pv ON pv.id=d.proveedor_id LEFT JOIN cat_clientes cl ON cl.id=d.cliente_id " &
        " WHERE d.estatus<>'CANCELADO' AND t.genero<>'CANCELACION' " &
        "  AND ((d.proveedor_id IS NOT NULL AND pv.codigo = ANY(@prov)) " &
        "OR (d.proveedor_id IS NULL AND d.cliente_id IS NOT NULL AND cl.codigo = ANY(@cli) AND t.genero IN ('VENTA','COBRANZA'))) " &
        "  AND (@todasSuc OR s.codigo = ANY(@suc)))"

    ''' <summary>
    ''' Requires alias d. The inner joins drop documents that have no detail lines, and the three
    ''' unit joins supply the aliases the quantity expressions read.
    ''' </summary>
    Private Const Lineas As String =
        " JOIN ven_documentos_detalle dd ON dd.documento_id=d.id JOIN cat_articulos a ON a.id=dd.articulo_id " &
        " LEFT JOIN cat_unidades_medida ub ON ub.id=a.unidad_base_id LEFT JOIN cat_unidades_medida ua ON ua.id=a.unidad_alterna_id" &
        " LEFT JOIN cat_unidades_medida ul ON ul.id=dd.unidad_id "

    Private Const BaseExpr As String = "(dd.cantidad * COALESCE(dd.factor_conversion, CASE WHEN dd.unidad_id=a.unidad_alterna_id THEN a.factor_conversion ELSE 1 END))"
    ''' <summary>
    ''' Kilograms per line: if the article's base unit is KG, the quantity is converted to base
    ''' units using the line's factor, or the article's factor when the line is in the alternate
    ''' unit, or else 1; e.g. 3 alternate units with factor 25 give 75 kg. If only the line unit is
    ''' KG, the raw quantity is used; otherwise the result is NULL.
    ''' </summary>
    Private Const KgExpr As String = "CASE WHEN upper(ub.codigo)='KG' THEN (dd.cantidad * COALESCE(dd.factor_conversion, CASE WHEN dd.unidad_id=a.unidad_alterna_id THEN a.factor_conversion ELSE 1 END)) WHEN upper(ul.codigo)='KG' THEN dd.cantidad END"
    ''' <summary>
    ''' Bultos per line: the raw quantity when the line unit is BU; otherwise, when the alternate
    ''' unit is BU with a positive factor, the base quantity divided by that factor, e.g. 50 kg in
    ''' base unit with factor 25 gives 2. NULL in every other case.
    ''' </summary>
    Private Const BuExpr As String = "CASE WHEN upper(ul.codigo)='BU' THEN dd.cantidad WHEN upper(ua.codigo)='BU' AND a.factor_conversion>0 THEN (dd.cantidad * COALESCE(dd.factor_conversion, CASE WHEN dd.unidad_id=a.unidad_alterna_id THEN a.factor_conversion ELSE 1 END))/a.factor_conversion END"

    ''' <summary>
    ''' Continues the Docs CTE, so it must follow "WITH " &amp; Docs. Each payment row joins its CXP
    ''' application lines; the target is LEFT-joined against docs, so an application whose charge
    ''' document is filtered out still appears, with null destination fields and null dias. dias is
    ''' the difference between the two dates, in days.
    ''' </summary>
    Private Const Aplic As String =
        " SELECT p.llave pago_llave, p.fecha pago_fecha, p.documento pago_doc, p.folio pago_folio, p.importe pago_importe, p.sucursal, " &
        "  t.llave destino_llave, t.fecha destino_fecha, t.familia destino_familia, t.documento destino_doc, t.folio destino_folio, t.importe destino_importe, " &
        "  a.importe_aplicado aplicado, (p.fecha - t.fecha) dias, a.id linea " &
        " FROM docs p JOIN cxp_documentos_aplicaciones a ON a.documento_pago_id=p.id LEFT JOIN docs t ON t.id=a.documento_cargo_id "

    ''' <summary>
    ''' Fallback bounds used by Params when the filter leaves Desde or Hasta empty.
    ''' </summary>
    Private Shared ReadOnly Inicio As Date = New Date(1900, 1, 1)
    Private Shared ReadOnly Fin As Date = New Date(2999, 12, 31)

    ''' <summary>
    ''' Normalises a code list: Nothing gives an empty array, and blank entries are dropped, the
    ''' rest trimmed and duplicates removed with case-sensitive comparison. An empty array makes "=
    ''' ANY(...)" match no rows.
    ''' </summary>
    Private Shared Function Arr(l As List(Of String)) As String()
        If l Is Nothing Then Return Array.Empty(Of String)()
        Return l.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) x.Trim()).Distinct().ToArray()
    End Function

    ' Parámetros base a partir del filtro (rango/sucursales/proveedores/clientes), más extras.
    Private Shared Function Params(f As FiltroJunta, ParamArray mas() As Object) As Object()
        ' Computed once because both @todasSuc and @suc come from it: no branches selected means
        ' the branch filter is off.
        Dim suc = Arr(f.Sucursales)
        ' Pairs are laid out as name then value, which is the order Consultar reads them in.
        Dim p As New List(Of Object) From {
            "@prov", Arr(f.Proveedores),
            "@cli", Arr(f.Clientes),
            "@arts", Arr(f.Articulos),
            "@todasSuc", (suc.Length = 0),
            "@suc", suc,
            "@d", (If(f.Desde, Inicio)).Date
        }
        ' @h is an exclusive upper bound one day after Hasta, so "fecha < @h" includes the whole
        ' last day; Hasta of 31 March gives @h of 1 April.
        p.Add("@h") : p.Add((If(f.Hasta, Fin)).Date.AddDays(1))
        ' Extras must also be name/value pairs, so the pairing stays aligned.
        p.AddRange(mas)
        Return p.ToArray()
    End Function

    ''' <summary>
    ''' Opens a new connection for each query with a 120-second timeout. The loop reads pairs up to
    ''' Length-2, so a trailing unpaired element is ignored, and Nothing values are sent as DBNull.
    ''' String arrays go to PostgreSQL as arrays for ANY comparisons.
    ''' </summary>
    Private Shared Function Consultar(sql As String, ParamArray parametros() As Object) As DataTable
        Dim dt As New DataTable
        Using myconex As NpgsqlConnection = Conexion.ObtenerConexion()
            myconex.Open()
            Using cmd As New NpgsqlCommand(sql, myconex)
                cmd.CommandTimeout = 120
                For i As Integer = 0 To parametros.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(CStr(parametros(i)), If(parametros(i + 1), DBNull.Value))
                Next
                Using da As New NpgsqlDataAdapter(cmd) : da.Fill(dt) : End Using
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Text reader: DBNull becomes an empty string, other values are trimmed.
    ''' </summary>
    Private Shared Function T(r As DataRow, col As String) As String
        Dim v = r(col) : Return If(IsDBNull(v), "", CStr(v).Trim())
    End Function
    ''' <summary>
    ''' Numeric reader that turns DBNull into 0, so missing sums and counts read as zero.
    ''' </summary>
    Private Shared Function Nm(r As DataRow, col As String) As Decimal
        Dim v = r(col) : Return If(IsDBNull(v), 0D, Convert.ToDecimal(v))
    End Function
    ''' <summary>
    ''' Numeric reader that keeps DBNull as Nothing, so a missing value stays distinct from zero.
    ''' </summary>
    Private Shared Function Nq(r As DataRow, col As String) As Decimal?
        Dim v = r(col) : Return If(IsDBNull(v), New Decimal?, Convert.ToDecimal(v))
    End Function
    ''' <summary>
    ''' Date reader returning Nothing for DBNull.
    ''' </summary>
    Private Shared Function Fe(r As DataRow, col As String) As Date?
        Dim v = r(col) : Return If(IsDBNull(v), New Date?, CDate(v))
    End Function
    ''' <summary>
    ''' Wraps the search text in % for ILIKE; blank text yields "", which the Documentos query
    ''' treats as no text filter.
    ''' </summary>
    Private Shared Function Texto(f As FiltroJunta) As String
        Return If(Not String.IsNullOrWhiteSpace(f.Texto), "%" & f.Texto.Trim() & "%", "")
    End Function

    ' -------------------- maestros --------------------

    Public Function Proveedores() As List(Of ProveedorJuntaDTO) Implements IFuenteJuntaProveedor.Proveedores
        Dim l As New List(Of ProveedorJuntaDTO)
        ' Ignores the filter: it ranks suppliers by purchase total over the last 730 days (ORDER
        ' BY 4 is comprado) and keeps the top 300. ficha counts each supplier's active
        ' article-supplier links.
        Dim dt = Consultar("SELECT pv.codigo clave, MAX(pv.nombre) nombre, MAX(COALESCE(pv.rfc,'')) rfc, " &
            "SUM(d.total) comprado, COUNT(*) n, MAX(d.fecha)::date ultima, " &
            " (SELECT COUNT(*) FROM cat_articulo_proveedores x WHERE x.proveedor_id=pv.id AND x.activo) ficha " &
            " FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id JOIN cat_proveedores pv ON pv.id=d.proveedor_id " &
            " WHERE t.genero='COMPRA' AND t.afecta_cxc_cxp AND d.estatus<>'CANCELADO' AND d.fecha >= current_date - 730 " &
            " GROUP BY pv.id, pv.codigo ORDER BY 4 DESC LIMIT 300")
        For Each r As DataRow In dt.Rows
            l.Add(New ProveedorJuntaDTO() With {
                .Clave = T(r, "clave"), .Nombre = T(r, "nombre"), .Rfc = T(r, "rfc"),
                .Comprado = Nm(r, "comprado"), .Documentos = Convert.ToInt32(Nm(r, "n")),
                .UltimaCompra = Fe(r, "ultima"), .ArticulosEnFicha = Convert.ToInt32(Nm(r, "ficha"))})
        Next
        Return l
    End Function

    Public Function Sucursales() As List(Of SucursalJuntaDTO) Implements IFuenteJuntaProveedor.Sucursales
        Dim l As New List(Of SucursalJuntaDTO)
        ' Active branches only, ordered by code.
        For Each r As DataRow In Consultar("SELECT codigo, nombre FROM sis_sucursales WHERE activo ORDER BY codigo").Rows
            l.Add(New SucursalJuntaDTO() With {.Clave = T(r, "codigo"), .Nombre = T(r, "nombre")})
        Next
        Return l
    End Function

    ' -------------------- amplitud / arrastre --------------------

    Public Function ArticulosDe(proveedores As List(Of String)) As List(Of String) Implements IFuenteJuntaProveedor.ArticulosDe
        Dim l As New List(Of String)
        ' Unions three sources of article codes for the suppliers: purchased articles (any COMPRA
        ' type), active article-supplier links, and articles naming the supplier as principal or
        ' secondary. UNION and DISTINCT remove duplicates.
        Dim dt = Consultar("SELECT DISTINCT c FROM ( " &
            "SELECT a.codigo c FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id JOIN cat_proveedores pv ON pv.id=d.proveedor_id  " &
            " JOIN ven_documentos_detalle dd ON dd.documento_id=d.id JOIN cat_articulos a ON a.id=dd.articulo_id WHERE t.genero='COMPRA' AND pv.codigo = ANY(@prov) AND d.estatus<>'CANCELADO' " &
            " UNION SELECT a.codigo FROM cat_articulo_proveedores x JOIN cat_proveedores pv ON pv.id=x.proveedor_id JOIN cat_articulos a ON a.id=x.articulo_id WHERE x.activo AND pv.codigo = ANY(@prov) " &
            " UNION SELECT a.codigo FROM cat_articulos a JOIN cat_proveedores pv ON pv.id IN (a.proveedor_principal_id, a.proveedor_secundario_id) WHERE pv.codigo = ANY(@prov)) x ORDER BY 1",
            "@prov", Arr(proveedores))
        For Each r As DataRow In dt.Rows : l.Add(T(r, "c")) : Next
        Return l
    End Function

    Public Function ClientesDe(proveedores As List(Of String)) As List(Of String) Implements IFuenteJuntaProveedor.ClientesDe
        Dim l As New List(Of String)
        ' ClientesDe guesses which client records belong to the same businesses as the given
        ' suppliers, using supplier names and RFCs.
        Dim dtProveedores = Consultar("SELECT nombre, COALESCE(rfc,'') rfc FROM cat_proveedores WHERE codigo = ANY(@prov)", "@prov", Arr(proveedores))
        ' Coincidencia por RFC directo + primera palabra (5+ letras) de la razón social.
        Dim rfcs() As String = dtProveedores.Rows.Cast(Of DataRow)().Select(Function(x) T(x, "rfc")).Where(Function(s) s.Length >= 12).Distinct().ToArray()
        ' Takes the first word of each supplier name that has at least five characters, uppercased
        ' and wrapped for LIKE, so "ACEITES DEL NORTE" becomes "%ACEITES%". Names with no such
        ' word contribute nothing.
        Dim pals() As String = dtProveedores.Rows.Cast(Of DataRow)().Select(Function(x) T(x, "nombre").Split(" "c).FirstOrDefault(Function(w) w.Length >= 5)).Where(Function(s) Not String.IsNullOrEmpty(s)).Select(Function(s) "%" & s.ToUpperInvariant() & "%").Distinct().ToArray()
        ' A client matches on an equal uppercased RFC or on a name matching any pattern; an empty
        ' array on either side matches nothing for that side.
        Dim dt = Consultar("SELECT DISTINCT codigo FROM cat_clientes WHERE (upper(COALESCE(rfc,'')) = ANY(@rfc)) OR (upper(nombre) LIKE ANY(@pal)) ORDER BY 1",
            "@rfc", rfcs.Select(Function(s) s.ToUpperInvariant()).ToArray(), "@pal", pals)
        For Each r As DataRow In dt.Rows : l.Add(T(r, "codigo")) : Next
        Return l
    End Function

    ' -------------------- análisis --------------------

    Public Function SeriePorMes(f As FiltroJunta) As List(Of SerieMesJuntaDTO) Implements IFuenteJuntaProveedor.SeriePorMes
        Dim l As New List(Of SerieMesJuntaDTO)
        ' Counts and totals documents per calendar month ("YYYY-MM") and family within the date
        ' window.
        Dim dt = Consultar("WITH " & Docs & " SELECT to_char(date_trunc('month', d.fecha), 'YYYY-MM') periodo, d.familia, COUNT(*) n, SUM(d.importe) total " &
            " FROM docs d WHERE d.fecha >= @d AND d.fecha < @h GROUP BY 1,2 ORDER BY 1,2", Params(f))
        For Each r As DataRow In dt.Rows
            l.Add(New SerieMesJuntaDTO() With {.Periodo = T(r, "periodo"), .Familia = T(r, "familia"),
                                               .Documentos = Convert.ToInt32(Nm(r, "n")), .Total = Nm(r, "total")})
        Next
        Return l
    End Function

    Public Function VolumenComprasPorMes(f As FiltroJunta) As List(Of VolumenMesJuntaDTO) Implements IFuenteJuntaProveedor.VolumenComprasPorMes
        Dim l As New List(Of VolumenMesJuntaDTO)
        ' Purchases only. COALESCE turns unconvertible lines into 0 so they add nothing to kg or
        ' bu, and arts counts distinct articles per month.
        Dim dt = Consultar("WITH " & Docs & " SELECT to_char(date_trunc('month', d.fecha), 'YYYY-MM') periodo, " &
            "SUM(COALESCE(" & KgExpr & ",0)) kg, SUM(COALESCE(" & BuExpr & ",0)) bu, COUNT(DISTINCT a.id) arts " &
            " FROM docs d " & Lineas &
            " WHERE d.familia='Compras' AND d.fecha >= @d AND d.fecha < @h GROUP BY 1 ORDER BY 1", Params(f))
        For Each r As DataRow In dt.Rows
            l.Add(New VolumenMesJuntaDTO() With {.Periodo = T(r, "periodo"), .Kg = Nm(r, "kg"), .Bultos = Nm(r, "bu"), .Articulos = Convert.ToInt32(Nm(r, "arts"))})
        Next
        Return l
    End Function

    Public Function ComprasPorArticulo(f As FiltroJunta) As List(Of ArticuloCompraJuntaDTO) Implements IFuenteJuntaProveedor.ComprasPorArticulo
        Dim l As New List(Of ArticuloCompraJuntaDTO)
        ' p holds the purchase lines in the window. For each article, u keeps the newest line with
        ' kg > 0 (by date, then folio, then line number) and its importe per kg; a line of 1,250
        ' over 50 kg gives 25. u has one row per article, so MAX(u.p_kg) only collapses the join,
        ' and articles with no kg lines get a null last price. Results are ordered by importe,
        ' descending.
        Dim dt = Consultar("WITH " & Docs & ", p AS (" &
            "SELECT d.fecha, d.folio, dd.renglon linea, a.codigo articulo, a.descripcion, ub.codigo unidad, dd.cantidad, dd.precio_unitario precio, dd.importe_neto importe, " &
            "   COALESCE(" & KgExpr & ",0) kg, COALESCE(" & BuExpr & ",0) bu FROM docs d " & Lineas &
            " WHERE d.familia='Compras' AND d.fecha >= @d AND d.fecha < @h), " &
            " u AS (SELECT DISTINCT ON (articulo) articulo, importe/NULLIF(kg,0) p_kg, fecha FROM p WHERE kg > 0 ORDER BY articulo, fecha DESC, folio DESC, linea DESC) " &
            " SELECT p.articulo, MAX(p.descripcion) descripcion, MAX(p.unidad) unidad, SUM(p.cantidad) cantidad, SUM(p.importe) importe, " &
            "SUM(p.kg) kg, SUM(p.bu) bu, COUNT(*) renglones,   MIN(p.precio) pmin, MAX(p.precio) pmax, MAX(u.p_kg) p_kg_ult, MAX(p.fecha) ultima" &
            " FROM p LEFT JOIN u ON u.articulo=p.articulo GROUP BY p.articulo ORDER BY 5 DESC", Params(f))
        For Each r As DataRow In dt.Rows
            l.Add(New ArticuloCompraJuntaDTO() With {.Articulo = T(r, "articulo"), .Descripcion = T(r, "descripcion"), .Unidad = T(r, "unidad"),
                .Cantidad = Nm(r, "cantidad"), .Importe = Nm(r, "importe"), .Kg = Nm(r, "kg"), .Bultos = Nm(r, "bu"), .Renglones = Convert.ToInt32(Nm(r, "renglones")),
                .PrecioMin = Nm(r, "pmin"), .PrecioMax = Nm(r, "pmax"), .UltimoPrecioKg = Nq(r, "p_kg_ult"), .UltimaCompra = Fe(r, "ultima")})
        Next
        Return l
    End Function

    ''' <summary>
    ''' Lists the documents in the window, newest first. An empty family means all families, and the
    ''' text filter checks nombre, folio and concepto.
    ''' </summary>
    Public Function Documentos(f As FiltroJunta, familia As String, limite As Integer) As List(Of DocumentoJuntaDTO) Implements IFuenteJuntaProveedor.Documentos
        Dim l As New List(Of DocumentoJuntaDTO)
        ' The limit is clamped to 1–5000 before it is bound as @lim.
        Dim dt = Consultar("WITH " & Docs & " SELECT * FROM docs d " &
            "WHERE d.fecha >= @d AND d.fecha < @h AND (@fam='' OR d.familia=@fam) " &
            " AND (@txt='' OR d.nombre ILIKE @txt OR d.folio ILIKE @txt OR d.concepto ILIKE @txt) ORDER BY d.fecha DESC, d.id DESC LIMIT @lim",
            Params(f, "@fam", If(familia, ""), "@txt", Texto(f), "@lim", Math.Max(1, Math.Min(limite, 5000))))
        For Each r As DataRow In dt.Rows
            l.Add(New DocumentoJuntaDTO() With {.Llave = T(r, "llave"), .Fecha = Fe(r, "fecha").Value, .Familia = T(r, "familia"), .Documento = T(r, "documento"),
                .Folio = T(r, "folio"), .Sucursal = T(r, "sucursal"), .SucursalClave = T(r, "suc"), .Nombre = T(r, "nombre"),
                .Importe = Nm(r, "importe"), .Saldo = Nm(r, "saldo"), .Estatus = T(r, "estatus"), .Concepto = T(r, "concepto")})
        Next
        Return l
    End Function

    Public Function Documento(f As FiltroJunta, llave As String) As DocumentoJuntaDTO Implements IFuenteJuntaProveedor.Documento
        ' Uses a copy of the filter with the dates cleared, so the lookup by key is not limited by
        ' the date range; the supplier, client and branch rules of Docs still apply. If the key is
        ' outside them, the method returns Nothing.
        Dim f2 = f.Clonar() : f2.Desde = Nothing : f2.Hasta = Nothing
        Dim dt = Consultar("WITH " & Docs & " SELECT * FROM docs d WHERE d.llave=@k LIMIT 1", Params(f2, "@k", If(llave, "")))
        If dt.Rows.Count = 0 Then Return Nothing
        Dim r = dt.Rows(0)
        Return New DocumentoJuntaDTO() With {.Llave = T(r, "llave"), .Fecha = Fe(r, "fecha").Value, .Familia = T(r, "familia"), .Documento = T(r, "documento"),
            .Folio = T(r, "folio"), .Sucursal = T(r, "sucursal"), .SucursalClave = T(r, "suc"), .Nombre = T(r, "nombre"),
            .Importe = Nm(r, "importe"), .Saldo = Nm(r, "saldo"), .Estatus = T(r, "estatus"), .Concepto = T(r, "concepto")}
    End Function

    ''' <summary>
    ''' Detail lines of documents in the window, each optionally limited by family, article code or
    ''' document key, where an empty string disables that filter. Unlike the summaries, kg and bu
    ''' are not COALESCEd, so a null tells the caller the unit could not be converted.
    ''' </summary>
    Public Function Partidas(f As FiltroJunta, familia As String, articulo As String, llave As String, limite As Integer) As List(Of PartidaJuntaDTO) Implements IFuenteJuntaProveedor.Partidas
        Dim l As New List(Of PartidaJuntaDTO)
        Dim dt = Consultar("WITH " & Docs & " SELECT d.llave, d.fecha, d.familia, d.documento, d.folio, d.nombre, d.sucursal, " &
            "a.codigo articulo, a.descripcion, ul.codigo unidad, " &
            " dd.cantidad, dd.precio_unitario precio, dd.importe_neto importe, " &
            KgExpr & " kg, " & BuExpr & " bu" &
            " FROM docs d " & Lineas &
            " WHERE d.fecha >= @d AND d.fecha < @h AND (@fam='' OR d.familia=@fam) AND (@art='' OR a.codigo=@art) AND (@k='' OR d.llave=@k) " &
            " ORDER BY d.fecha DESC, d.id DESC, dd.renglon LIMIT @lim",
            Params(f, "@fam", If(familia, ""), "@art", (If(articulo, "")).Trim(), "@k", If(llave, ""), "@lim", Math.Max(1, Math.Min(limite, 5000))))
        For Each r As DataRow In dt.Rows
            l.Add(New PartidaJuntaDTO() With {.Llave = T(r, "llave"), .Fecha = Fe(r, "fecha").Value, .Familia = T(r, "familia"), .Documento = T(r, "documento"),
                .Folio = T(r, "folio"), .Sucursal = T(r, "sucursal"), .Nombre = T(r, "nombre"), .Articulo = T(r, "articulo"), .Descripcion = T(r, "descripcion"),
                .Unidad = T(r, "unidad"), .Cantidad = Nm(r, "cantidad"), .Precio = Nm(r, "precio"), .Importe = Nm(r, "importe"), .Kg = Nq(r, "kg"), .Bultos = Nq(r, "bu")})
        Next
        Return l
    End Function

    Public Function Aplicaciones(f As FiltroJunta) As List(Of AplicacionJuntaDTO) Implements IFuenteJuntaProveedor.Aplicaciones
        ' Payments ('Pagos' family) dated in the window, with one row per application line.
        Return LeerAplicaciones(Consultar("WITH " & Docs & Aplic & " WHERE p.familia='Pagos' AND p.fecha >= @d AND p.fecha < @h" &
            " ORDER BY p.fecha DESC, p.id DESC, a.id", Params(f)))
    End Function

    Public Function AplicacionesDe(f As FiltroJunta, llave As String) As List(Of AplicacionJuntaDTO) Implements IFuenteJuntaProveedor.AplicacionesDe
        Dim f2 = f.Clonar() : f2.Desde = Nothing : f2.Hasta = Nothing
        ' No date window. The key may name either the payment or the document it was applied to,
        ' so it returns both sides of a document's applications in chronological order.
        Return LeerAplicaciones(Consultar("WITH " & Docs & Aplic & " WHERE p.llave=@k OR t.llave=@k ORDER BY p.fecha, a.id", Params(f2, "@k", If(llave, ""))))
    End Function

    ''' <summary>
    ''' Shared mapper for both application queries; destination fields read as empty or zero when
    ''' the target row was not joined, and Dias stays Nothing in that case.
    ''' </summary>
    Private Shared Function LeerAplicaciones(dt As DataTable) As List(Of AplicacionJuntaDTO)
        Dim l As New List(Of AplicacionJuntaDTO)
        For Each r As DataRow In dt.Rows
            l.Add(New AplicacionJuntaDTO() With {.PagoLlave = T(r, "pago_llave"), .PagoFecha = Fe(r, "pago_fecha").Value,
                .PagoDocumento = T(r, "pago_doc"), .PagoFolio = T(r, "pago_folio"), .PagoImporte = Nm(r, "pago_importe"),
                .Sucursal = T(r, "sucursal"),
                .DestinoLlave = T(r, "destino_llave"), .DestinoFecha = Fe(r, "destino_fecha"), .DestinoFamilia = T(r, "destino_familia"),
                .DestinoDocumento = T(r, "destino_doc"), .DestinoFolio = T(r, "destino_folio"), .DestinoImporte = Nm(r, "destino_importe"),
                .Aplicado = Nm(r, "aplicado"), .Dias = If(IsDBNull(r("dias")), New Integer?, Convert.ToInt32(r("dias")))})
        Next
        Return l
    End Function

    Public Function Ventas(f As FiltroJunta) As List(Of VentaJuntaDTO) Implements IFuenteJuntaProveedor.Ventas
        Dim l As New List(Of VentaJuntaDTO)
        ' Ventas netas (remisiones + mostrador, menos devoluciones de venta) de los artículos del proveedor.
        Dim dt = Consultar("SELECT to_char(date_trunc('month', d.fecha), 'YYYY-MM') periodo, COALESCE(s.nombre,'') sucursal, " &
            " CASE WHEN t.genero='DEVOLUCION' THEN 'Devoluciones' WHEN t.proceso_negocio='VENTA_MOSTRADOR' THEN " &
            "   (CASE WHEN EXISTS (SELECT 1 FROM ven_documentos_pagos p JOIN cat_formas_pago fp ON fp.id=p.forma_pago_id WHERE p.documento_id=d.id AND fp.es_credito) THEN 'Mostrador credito' ELSE 'Mostrador contado' END) " &
            "   ELSE 'Remision (mayoreo)' END canal, " &
            " CASE WHEN dd.unidad_id=a.unidad_base_id AND a.unidad_alterna_id IS NOT NULL AND a.factor_conversion>1 THEN 'A granel (por kilo)' ELSE 'Bulto / pieza completa' END presentacion, " &
            " a.codigo articulo, MAX(a.descripcion) descripcion, COALESCE(cl.codigo,'') cliente, MAX(COALESCE(cl.nombre,'')) cliente_nombre, COUNT(*) renglones, " &
            " SUM(z.sg*dd.cantidad) cantidad, SUM(z.sg*COALESCE(" & KgExpr & ",0)) kg, SUM(z.sg*COALESCE(" & BuExpr & ",0)) bu, SUM(z.sg*dd.importe_neto) importe, SUM(z.sg*dd.cantidad*dd.costo_unitario) costo " &
            " FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id " &
            " JOIN ven_documentos_detalle dd ON dd.documento_id=d.id JOIN cat_articulos a ON a.id=dd.articulo_id " &
            " LEFT JOIN cat_unidades_medida ub ON ub.id=a.unidad_base_id LEFT JOIN cat_unidades_medida ua ON ua.id=a.unidad_alterna_id LEFT JOIN cat_unidades_medida ul ON ul.id=dd.unidad_id " &
            " LEFT JOIN sis_sucursales s ON s.id=d.sucursal_id LEFT JOIN cat_clientes cl ON cl.id=d.cliente_id " &
            " CROSS JOIN LATERAL (SELECT CASE WHEN t.genero='DEVOLUCION' THEN -1 ELSE 1 END sg) z " &
            " WHERE a.codigo = ANY(@arts) AND d.estatus<>'CANCELADO' " &
            "AND ((t.genero='VENTA' AND t.naturaleza='CARGO' AND t.afecta_inventario) OR (t.genero='DEVOLUCION' AND t.proceso_negocio='DEVOLUCION_VENTA')) " &
            "  AND (@todasSuc OR s.codigo = ANY(@suc)) AND d.fecha >= @d AND d.fecha < @h " &
            " GROUP BY 1,2,3,4,5,7 ORDER BY 1", Params(f))
        For Each r As DataRow In dt.Rows
            l.Add(New VentaJuntaDTO() With {.Periodo = T(r, "periodo"), .Sucursal = T(r, "sucursal"), .Canal = T(r, "canal"), .Presentacion = T(r, "presentacion"),
                .Articulo = T(r, "articulo"), .Descripcion = T(r, "descripcion"), .Cliente = T(r, "cliente"), .ClienteNombre = T(r, "cliente_nombre"), .Renglones = Convert.ToInt32(Nm(r, "renglones")),
                .Cantidad = Nm(r, "cantidad"), .Kg = Nm(r, "kg"), .Bultos = Nm(r, "bu"), .Importe = Nm(r, "importe"), .Costo = Nm(r, "costo")})
        Next
        Return l
    End Function

    Public Function Existencias(f As FiltroJunta) As List(Of ExistenciaJuntaDTO) Implements IFuenteJuntaProveedor.Existencias
        Dim l As New List(Of ExistenciaJuntaDTO)
        ' Existencias por almacén y sucursal (cat_existencias_articulo).
        Dim dt = Consultar("SELECT COALESCE(s.codigo,'') suc, COALESCE(s.nombre,'') sucursal, al.nombre almacen, a.codigo articulo, a.descripcion, " &
            "COALESCE(ub.codigo,'') unidad, e.existencia, " &
            " CASE WHEN upper(ub.codigo)='KG' THEN e.existencia END kg, " &
            " CASE WHEN upper(ub.codigo)='BU' THEN e.existencia WHEN upper(ua.codigo)='BU' AND a.factor_conversion>0 THEN e.existencia/a.factor_conversion END bu, " &
            " (SELECT MAX(m.fecha)::date FROM inv_movimientos_inventario m WHERE m.articulo_id=e.articulo_id AND m.almacen_id=e.almacen_id) ultimo_mov " &
            " FROM cat_existencias_articulo e JOIN cat_articulos a ON a.id=e.articulo_id JOIN cat_almacenes al ON al.id=e.almacen_id LEFT JOIN sis_sucursales s ON s.id=al.sucursal_id " &
            " LEFT JOIN cat_unidades_medida ub ON ub.id=a.unidad_base_id LEFT JOIN cat_unidades_medida ua ON ua.id=a.unidad_alterna_id " &
            " WHERE a.codigo = ANY(@arts) AND (@todasSuc OR s.codigo = ANY(@suc)) AND ABS(e.existencia) > 0.001 ORDER BY 1,3,4",
            Params(f))
        For Each r As DataRow In dt.Rows
            l.Add(New ExistenciaJuntaDTO() With {.SucursalClave = T(r, "suc"), .Sucursal = T(r, "sucursal"), .Almacen = T(r, "almacen"),
                .Articulo = T(r, "articulo"), .Descripcion = T(r, "descripcion"), .Unidad = T(r, "unidad"),
                .Existencia = Nm(r, "existencia"), .Kg = Nq(r, "kg"), .Bultos = Nq(r, "bu"), .UltimoMovimiento = Fe(r, "ultimo_mov")})
        Next
        Return l
    End Function

    Public Function PreciosPorMes(f As FiltroJunta, articulo As String) As List(Of PrecioMesJuntaDTO) Implements IFuenteJuntaProveedor.PreciosPorMes
        Dim l As New List(Of PrecioMesJuntaDTO)
        ' Monthly purchase totals for a single article code (trimmed; Nothing becomes "").
        ' Quantity, kg, bultos and importe are summed separately, so a per-kg or per-bulto price
        ' can be computed from them.
        Dim dt = Consultar("WITH " & Docs & " SELECT to_char(date_trunc('month', d.fecha), 'YYYY-MM') periodo, SUM(dd.cantidad) cantidad, " &
            "SUM(COALESCE(" & KgExpr & ",0)) kg, SUM(COALESCE(" & BuExpr & ",0)) bu, SUM(dd.importe_neto) importe " &
            " FROM docs d " & Lineas &
            " WHERE d.familia='Compras' AND a.codigo=@art AND d.fecha >= @d AND d.fecha < @h GROUP BY 1 ORDER BY 1",
            Params(f, "@art", (If(articulo, "")).Trim()))
        For Each r As DataRow In dt.Rows
            l.Add(New PrecioMesJuntaDTO() With {.Periodo = T(r, "periodo"), .Cantidad = Nm(r, "cantidad"),
                .Kg = Nm(r, "kg"), .Bultos = Nm(r, "bu"), .Importe = Nm(r, "importe")})
        Next
        Return l
    End Function
End Class

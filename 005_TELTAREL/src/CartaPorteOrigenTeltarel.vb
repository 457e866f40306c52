' Reads sales documents and logistics shipments from PostgreSQL and turns them into the models and
' tables the carta porte interface expects. Methods that receive no connection open their own with
' Abrir and dispose it. RemisionesDeEmbarque, EmbarqueQueLleva and LigarAEmbarque instead run on
' the caller's connection and transaction. Reads go through Tabla, and row values pass through T
' and N so that nulls become "" or 0. Requested remisions are reduced by IdsDe to numeric document
' ids under the "RP" prefix. Embarque first gets a shipment's document ids and then hands them to
' DeRemisiones, and every kilo figure uses the shared SqlKilos expression.
Imports Npgsql

''' <summary>
''' Conector de CARTAS PORTE para el sistema <b>TELTAREL</b>. Una "remisión"
''' de ahí es un documento de venta con tipo VS…
''' </summary>
Public Class CartaPorteOrigenTeltarel
    Implements ICartaPorteOrigen

    ''' <summary>
    ''' IdsDe accepts only this sucursal, and every remision returned by FotoRemisiones and
    ''' RemisionesDeEmbarque is stamped with it.
    ''' </summary>
    Public Const Prefijo As String = "RP"

    Public ReadOnly Property Nombre As String Implements ICartaPorteOrigen.Nombre
        Get
            Return "TELTAREL"
        End Get
    End Property

    Public Function SucursalLogistica() As String Implements ICartaPorteOrigen.SucursalLogistica
        Return Prefijo
    End Function

    ''' <summary>
    ''' Returns the connection already opened; each caller wraps it in Using so it is closed when
    ''' the method ends.
    ''' </summary>
    Private Shared Function Abrir() As NpgsqlConnection
        Dim cn = Conexion.ObtenerConexion()
        cn.Open()
        Return cn
    End Function

    Private Shared Function Tabla(cn As NpgsqlConnection, tx As NpgsqlTransaction, sql As String, ParamArray p() As Object) As DataTable
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            For i = 0 To p.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(p(i)), If(p(i + 1), DBNull.Value))
            Next
            Dim dt As New DataTable
            Using da As New NpgsqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Null becomes "", and any other value is converted to text and trimmed.
    ''' </summary>
    Private Shared Function T(r As DataRow, c As String) As String
        Return If(r.IsNull(c), "", Convert.ToString(r(c)).Trim())
    End Function
    ''' <summary>
    ''' Null becomes 0; any other value must convert to Decimal or the call throws.
    ''' </summary>
    Private Shared Function N(r As DataRow, c As String) As Decimal
        Return If(r.IsNull(c), 0D, Convert.ToDecimal(r(c)))
    End Function

    ' ===== AMBOS sentidos: remisiones => embarques y viceversa =====

    ' Conjunto pedido a resolver: un cajón de remisiones a detalle de los docs RP.
    Private Shared Function IdsDe(remisiones As IEnumerable(Of (Sucursal As String, Folio As String))) As Long()
        ' Example: ("rp","12"), ("RP","12"), ("XX","5"), ("RP","A1") yields [12]. The sucursal
        ' match ignores case, non-numeric folios are dropped, and duplicates collapse.
        Dim ids As New List(Of Long)
        For Each r In remisiones
            Dim id As Long
            If String.Equals(r.Sucursal, Prefijo, StringComparison.OrdinalIgnoreCase) AndAlso Long.TryParse(r.Folio, id) Then ids.Add(id)
        Next
        Return ids.Distinct().ToArray()
    End Function

    Public Function Embarque(folio As String) As EmbarqueCartaPorteLeido Implements ICartaPorteOrigen.Embarque
        Dim idEmb As Integer
        ' A null, blank or non-numeric folio returns Nothing without touching the database.
        If Not Integer.TryParse(If(folio, "").Trim(), idEmb) Then Return Nothing
        Using cn = Abrir()
            ' Misma logica de cajon que el resto: un embarque en TELTAREL-logistica
            ' trae TODO su contenido, sin importar de que sucursal de venta fue
            ' facturado cada documento; se arma un solo PDF con el embarque completo.
            Dim rems = RemisionesDeEmbarque(cn, Nothing, idEmb, 0)
            ' Tramo 0 asks for the documents of every tramo. A shipment with no linked documents
            ' gives Nothing rather than an empty model.
            If rems.Count = 0 Then Return Nothing
            Dim e = DeRemisiones(rems)
            ' DeRemisiones leaves Folio unset, so the shipment number is written here.
            e.Folio = idEmb.ToString()
            Return e
        End Using
    End Function

    ''' <summary>
    ''' Arma el embarque a partir de un conjunto pedido de remisiones leyendo
    ''' directamente las VS de TELTAREL. Reusa cliente DE CADA remisión; un
    ''' destino es "de logistica" cuando trae importe por línea a clave 781018.
    ''' </summary>
    Public Function DeRemisiones(remisiones As IList(Of (Sucursal As String, Folio As String))) As EmbarqueCartaPorteLeido Implements ICartaPorteOrigen.DeRemisiones
        ' Fecha starts as today and is replaced by the first document's date. With no valid ids,
        ' this empty model is returned as is.
        Dim modelo As New EmbarqueCartaPorteLeido With {.Fecha = Date.Today}
        Dim ids = IdsDe(remisiones)
        If ids.Length = 0 Then Return modelo
        Using cn = Abrir()
            ' Gives one row per found document, ordered by date and then id. Ids with no document
            ' produce no destination. The name falls back to nombre when razon_social is blank,
            ' and the postal code prefers cp_fiscal. flete sums the net amounts of lines whose
            ' article SAT key starts with 781018.
            For Each f As DataRow In Tabla(cn, Nothing,
                "SELECT d.id, d.fecha, c.codigo, " &
                "COALESCE(NULLIF(trim(c.razon_social),''), c.nombre) nombre, " &
                "upper(trim(COALESCE(c.rfc::text,''))) rfc, " &
                "COALESCE(NULLIF(trim(c.cp_fiscal),''), c.codigo_postal) cp, " &
                "c.calle_numero calle, " &
                "(SELECT COALESCE(sum(x.importe_neto),0) FROM ven_documentos_detalle x " &
                "JOIN cat_articulos a ON a.id=x.articulo_id WHERE x.documento_id=d.id AND a.clave_prod_serv_sat LIKE '781018%') flete " &
                "FROM ven_documentos d LEFT JOIN cat_clientes c ON c.id=d.cliente_id " &
                "WHERE d.id = ANY(@ids) ORDER BY d.fecha, d.id", "@ids", ids).Rows
                Dim remision = "RP-" & Convert.ToString(f("id"))
                ' Rows come ordered by date, so the model takes the earliest document's date.
                If modelo.Destinos.Count = 0 Then modelo.Fecha = CDate(f("fecha"))
                ' A destination counts as logistics only when its freight sum is above zero.
                modelo.Destinos.Add(New DestinoEmbarqueLeido With {
                    .Remision = remision, .EsDeLogistica = (N(f, "flete") > 0),
                    .ClienteClave = T(f, "codigo"), .Nombre = T(f, "nombre"), .Rfc = T(f, "rfc"),
                    .CodigoPostal = T(f, "cp"), .Calle = T(f, "calle"), .Flete = N(f, "flete")})
            Next

            ' Freight lines (SAT key 781018*) are excluded so that they never appear as
            ' merchandise. sinpeso is true when the article weight is 0 and the unit is not a
            ' kilogram code. Such lines get 0 kilos from SqlKilos and are flagged as estimated.
            For Each f As DataRow In Tabla(cn, Nothing,
                "SELECT x.documento_id, x.codigo_articulo, x.descripcion_articulo, x.cantidad, " &
                "COALESCE(u.codigo,'') unidad, " &
                SqlKilos & " kilos, " &
                "COALESCE(a.clave_prod_serv_sat,'') clave, COALESCE(x.importe_neto,0) valor, " &
                "(COALESCE(a.peso,0)=0 AND upper(COALESCE(u.codigo,'')) NOT IN ('KG','KGS','KGM','KILO','KILOS')) sinpeso " &
                "FROM ven_documentos_detalle x JOIN cat_articulos a ON a.id=x.articulo_id " &
                "LEFT JOIN cat_unidades_medida u ON u.id=x.unidad_id " &
                "WHERE x.documento_id = ANY(@ids) " &
                "AND COALESCE(a.clave_prod_serv_sat,'') NOT LIKE '781018%' " &
                "ORDER BY x.documento_id, x.renglon", "@ids", ids).Rows
                ' Kilos are rounded to three decimals per line, before the total is taken.
                modelo.Partidas.Add(New PartidaEmbarqueLeida With {
                    .Remision = "RP-" & Convert.ToString(f("documento_id")),
                    .Articulo = T(f, "codigo_articulo"), .Descripcion = T(f, "descripcion_articulo"),
                    .Cantidad = N(f, "cantidad"), .Unidad = T(f, "unidad"),
                    .Kilos = Math.Round(N(f, "kilos"), 3), .ClaveSat = T(f, "clave"),
                    .ValorMercancia = N(f, "valor"), .KilosEstimados = CBool(f("sinpeso"))})
            Next
            ' The header total is the sum of the already rounded line kilos.
            modelo.Kilos = modelo.Partidas.Sum(Function(p) p.Kilos)
            Return modelo
        End Using
    End Function

    ''' <summary>
    ''' Only non-cancelled documents of types VS* or IS0501 are returned. Valor is the document
    ''' total. Kilos add SqlKilos over all of the document's lines, freight lines included, rounded
    ''' to three decimals.
    ''' </summary>
    Public Function FotoRemisiones(remisiones As IList(Of (Sucursal As String, Folio As String))) As List(Of (Sucursal As String, Folio As String, Cliente As String, Nombre As String, Fecha As Date?, Valor As Decimal, Kilos As Decimal)) Implements ICartaPorteOrigen.FotoRemisiones
        Dim res As New List(Of (Sucursal As String, Folio As String, Cliente As String, Nombre As String, Fecha As Date?, Valor As Decimal, Kilos As Decimal))
        Dim ids = IdsDe(remisiones)
        If ids.Length = 0 Then Return res
        Using cn = Abrir()
            ' El flete vive en una remisión IS* y la carta porte se arma con la
            ' factura VS (ambas TELTAREL-logistica).
            For Each f As DataRow In Tabla(cn, Nothing,
                "SELECT d.id, c.codigo, COALESCE(NULLIF(trim(c.razon_social),''), c.nombre) nombre, d.fecha, d.total, " &
                "(SELECT COALESCE(sum(" & SqlKilos & "),0) FROM ven_documentos_detalle x JOIN cat_articulos a ON a.id=x.articulo_id " &
                "LEFT JOIN cat_unidades_medida u ON u.id=x.unidad_id WHERE x.documento_id=d.id) kilos " &
                "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id LEFT JOIN cat_clientes c ON c.id=d.cliente_id " &
                "WHERE d.id = ANY(@ids) AND d.estatus<>'CANCELADO' AND " & FiltroTipos, "@ids", ids).Rows
                ' Folio is the document id as text, and Sucursal is always the prefix.
                res.Add((Prefijo, Convert.ToString(f("id")), T(f, "codigo"), T(f, "nombre"),
                    CType(f("fecha"), Date?), N(f, "total"), Math.Round(N(f, "kilos"), 3)))
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Used by FotoRemisiones. RemisionesDisponibles writes the same condition inline, so both must
    ''' change together.
    ''' </summary>
    Private Const FiltroTipos As String = "(t.codigo LIKE 'VS%' OR t.codigo='IS0501')"
    ''' <summary>
    ''' Needs the aliases x (detail), a (article) and u (unit) in the surrounding query. For a
    ''' kilogram unit the quantity is already kilos. Otherwise it uses cantidad_equivalente_real, or
    ''' cantidad times factor_conversion (0 or null counts as 1), multiplied by the article weight.
    ''' Example: 10 units, factor 12, weight 0.5 gives 60 kg.
    ''' </summary>
    Private Const SqlKilos As String =
        "CASE WHEN upper(COALESCE(u.codigo,'')) IN ('KG','KGS','KGM','KILO','KILOS') " &
        "THEN x.cantidad ELSE COALESCE(NULLIF(x.cantidad_equivalente_real,0), " &
        "x.cantidad*COALESCE(NULLIF(x.factor_conversion,0),1))*COALESCE(a.peso,0) END"

    ''' <summary>
    ''' The window starts at least one day back, so dias of 0 or less still means yesterday. A blank
    ''' filtro matches everything. Otherwise it is matched as a substring of the folio, or without
    ''' case against client code, nombre or razon_social. soloPorEnviar drops documents already in a
    ''' non-cancelled shipment. embarque shows one such shipment id, or null. documento is
    ''' serie-folio, or just the folio when serie is blank. At most 200 rows are returned, newest
    ''' first.
    ''' </summary>
    Public Function RemisionesDisponibles(filtro As String, dias As Integer,
                                          Optional soloPorEnviar As Boolean = False) As DataTable Implements ICartaPorteOrigen.RemisionesDisponibles
        ' "Remisión" para la lista = la FACTURA VS (así se pidió). Trae
        ' no-facturadas y facturadas, sin el flete (para sumarlo a kilos hay que
        ' elegirlas), y marca "Embarque" si ya tiene carta porte. La IS histórica
        ' no se muestra; sigue disponible para conectar al traer kilos/flete.
        ' Cada documento trae su propia SERIE+FOLIO (documento): no hay
        ' campo folio propio.
        Using cn = Abrir()
            Return Tabla(cn, Nothing,
                "SELECT 'RP' sucursal, d.id::text folio, d.fecha, c.codigo cliente, " &
                "COALESCE(NULLIF(trim(c.razon_social),''), c.nombre) nombre, d.total, " &
                "(SELECT COALESCE(sum(" & SqlKilos & "),0) FROM ven_documentos_detalle x " &
                "JOIN cat_articulos a ON a.id=x.articulo_id LEFT JOIN cat_unidades_medida u ON u.id=x.unidad_id WHERE x.documento_id=d.id) kilos, " &
                "(SELECT ed.embarque_id::text FROM log_embarques_documentos ed JOIN log_embarques e " &
                "ON e.id=ed.embarque_id WHERE ed.documento_id=d.id AND e.estatus<>'CANCELADO' LIMIT 1) embarque, " &
                "COALESCE(NULLIF(trim(d.serie),''),'') || CASE WHEN COALESCE(trim(d.serie),'')<>'' THEN '-' ELSE '' END " &
                "|| d.folio::text documento, " &
                "t.nombre tipo FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id " &
                "LEFT JOIN cat_clientes c ON c.id=d.cliente_id " &
                "WHERE (t.codigo LIKE 'VS%' OR t.codigo='IS0501') AND d.estatus<>'CANCELADO' " &
                "AND d.fecha >= @d " &
                If(soloPorEnviar, "AND NOT EXISTS (SELECT 1 FROM log_embarques_documentos ed JOIN log_embarques e ON e.id=ed.embarque_id WHERE ed.documento_id=d.id AND e.estatus<>'CANCELADO') ", "") &
                "AND (@f='' OR d.folio::text LIKE '%'||@f||'%' " &
                "OR c.codigo ILIKE '%'||@f||'%' OR c.nombre ILIKE '%'||@f||'%' OR c.razon_social ILIKE '%'||@f||'%') " &
                "ORDER BY d.fecha DESC, d.id DESC LIMIT 200",
                "@d", Date.Today.AddDays(-Math.Max(1, dias)), "@f", If(filtro, "").Trim())
        End Using
    End Function

    ''' <summary>
    ''' hasta is inclusive because the query uses &lt; hasta plus one day; equal desde and hasta
    ''' cover that whole day. kilos add SqlKilos over every document in the shipment, and remisiones
    ''' counts its links. origen and destino are always empty.
    ''' </summary>
    Public Function Embarques(desde As Date, hasta As Date) As DataTable Implements ICartaPorteOrigen.Embarques
        Using cn = Abrir()
            Return Tabla(cn, Nothing,
                "SELECT e.id::text embarque, e.fecha, COALESCE(e.tipo_viaje,'') tipo, " &
                "COALESCE(v.numero_economico,'') unidad, upper(COALESCE(v.placa,'')) placa, " &
                "COALESCE(ch.nombre,'') chofer, '' origen, '' destino, " &
                "(SELECT COALESCE(sum(" & SqlKilos & "),0) FROM log_embarques_documentos ed" &
                " JOIN ven_documentos_detalle x ON x.documento_id=ed.documento_id JOIN cat_articulos a ON a.id=x.articulo_id" &
                " LEFT JOIN cat_unidades_medida u ON u.id=x.unidad_id WHERE ed.embarque_id=e.id) kilos, " &
                "(SELECT count(*) FROM log_embarques_documentos ed WHERE ed.embarque_id=e.id) remisiones " &
                "FROM log_embarques e LEFT JOIN log_vehiculos v ON v.id=e.vehiculo_id LEFT JOIN log_choferes ch ON ch.id=e.chofer_id " &
                "WHERE e.estatus<>'CANCELADO' AND e.fecha >= @d AND e.fecha < @h ORDER BY e.fecha DESC, e.id DESC",
                "@d", desde.Date, "@h", hasta.Date.AddDays(1))
        End Using
    End Function

    ' Datos viejos: chofer/unidad son CATÁLOGOS de logística; la carta porte sale
    ' con los códigos (numero_economico / placa / codigo), a prueba del catálogo
    Public Function UnidadesPorPlaca() As Dictionary(Of String, String) Implements ICartaPorteOrigen.UnidadesPorPlaca
        ' Maps the normalized plate to the economic number, or to the vehicle id when the number
        ' is blank. Keys ignore case. When two vehicles normalize to the same plate, the later row
        ' wins.
        Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cn = Abrir()
            For Each f As DataRow In Tabla(cn, Nothing, "SELECT COALESCE(NULLIF(trim(numero_economico),''), id::text) eco, upper(trim(placa)) placa FROM log_vehiculos WHERE trim(COALESCE(placa,''))<>''").Rows
                res(CartaPortePos.NormalizarPlaca(T(f, "placa"))) = T(f, "eco")
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Maps the upper-cased, trimmed RFC to the driver code, or to the id when the code is blank. A
    ''' repeated RFC keeps the last row read.
    ''' </summary>
    Public Function OperadoresPorRfc() As Dictionary(Of String, String) Implements ICartaPorteOrigen.OperadoresPorRfc
        Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cn = Abrir()
            For Each f As DataRow In Tabla(cn, Nothing, "SELECT COALESCE(NULLIF(trim(codigo),''), id::text) cve, upper(trim(rfc)) rfc FROM log_choferes WHERE trim(COALESCE(rfc,''))<>''").Rows
                res(T(f, "rfc")) = T(f, "cve")
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Covers only non-cancelled shipments that have a vehicle with a non-blank plate, over the
    ''' same inclusive date range as Embarques. Ids are returned as "RPN-" plus the shipment id.
    ''' </summary>
    Public Function EmbarquesPorPlaca(desde As Date, hasta As Date) As List(Of (Embarque As String, Fecha As Date, Placa As String)) Implements ICartaPorteOrigen.EmbarquesPorPlaca
        Using cn = Abrir()
            Return (From f As DataRow In Tabla(cn, Nothing,
                "SELECT e.id::text emb, e.fecha, upper(trim(v.placa)) placa FROM log_embarques e JOIN log_vehiculos v ON v.id=e.vehiculo_id " &
                "WHERE e.estatus<>'CANCELADO' AND e.fecha >= @d AND e.fecha < @h AND trim(COALESCE(v.placa,''))<>''",
                "@d", desde.Date, "@h", hasta.Date.AddDays(1)).Rows
                    Select (("RPN-" & T(f, "emb")), CDate(f("fecha")), CartaPortePos.NormalizarPlaca(T(f, "placa")))).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction. tramoId 0 returns every linked document,
    ''' and any other value returns only that tramo's documents, ordered by document id.
    ''' </summary>
    Public Function RemisionesDeEmbarque(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                         embarqueId As Integer, tramoId As Integer) As List(Of (Sucursal As String, Folio As String)) Implements ICartaPorteOrigen.RemisionesDeEmbarque
        Return (From f As DataRow In Tabla(cn, tx,
            "SELECT documento_id FROM log_embarques_documentos WHERE embarque_id=@id AND (@t = 0 OR tramo_id=@t) ORDER BY documento_id",
            "@id", embarqueId, "@t", tramoId).Rows
                Select (Prefijo, Convert.ToString(f("documento_id")))).ToList()
    End Function

    ' TELTAREL-logistica lleva TODO el embarque (aunque el documento sea de otra
    ' sucursal), así que su "cabecera ganadora" es cualquier embarque vivo que
    ' ya traiga ese documento.
    Public Function EmbarqueQueLleva(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                     sucursal As String, folio As String, exceptoEmbarqueId As Integer) As Object Implements ICartaPorteOrigen.EmbarqueQueLleva
        ' A non-numeric folio gives Nothing. Otherwise it returns the id of a non-cancelled
        ' shipment, other than exceptoEmbarqueId, that already holds the document. With several
        ' matches, LIMIT 1 without ORDER BY leaves the choice to the database.
        Dim doc As Long
        If Not Long.TryParse(folio, doc) Then Return Nothing
        Dim dt = Tabla(cn, tx,
            "SELECT e.id FROM log_embarques_documentos ed JOIN log_embarques e ON e.id=ed.embarque_id " &
            "WHERE ed.documento_id=@d AND e.estatus<>'CANCELADO' AND e.id<>@e LIMIT 1",
            "@d", doc, "@e", exceptoEmbarqueId)
        ' The id comes back as the raw database value boxed in Object, or Nothing when no row is
        ' found.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    Public Sub LigarAEmbarque(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                              embarqueId As Integer, r As (Sucursal As String, Folio As String, Cliente As String, Nombre As String, Fecha As Date?, Valor As Decimal, Kilos As Decimal), usuarioId As Integer) Implements ICartaPorteOrigen.LigarAEmbarque
        Dim doc As Long
        ' A non-numeric folio is skipped silently, and nothing is inserted.
        If Not Long.TryParse(r.Folio, doc) Then Return
        ' FLETE_INGRESO es real si la remisión trae importe por línea a clave
        ' 781018 (se calcula del detalle del documento, no de un flag).
        Using cmd = New NpgsqlCommand(
            "INSERT INTO log_embarques_documentos (embarque_id, documento_id, es_flete) " &
            "SELECT @e, @d, EXISTS (SELECT 1 FROM ven_documentos_detalle x JOIN cat_articulos a ON a.id=x.articulo_id " &
            "WHERE x.documento_id=@d AND a.clave_prod_serv_sat LIKE '781018%') " &
            "WHERE NOT EXISTS (SELECT 1 FROM log_embarques_documentos WHERE embarque_id=@e AND documento_id=@d)", cn, tx)
            ' The INSERT only happens when the shipment-document pair is missing, so repeated
            ' calls leave a single link. es_flete is computed at insert time from whether any
            ' detail line has a 781018* SAT key.
            cmd.Parameters.AddWithValue("@e", embarqueId)
            cmd.Parameters.AddWithValue("@d", doc)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class

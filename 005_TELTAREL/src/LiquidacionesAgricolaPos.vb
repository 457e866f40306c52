' Reads, recalculates and saves the settlements (liquidaciones) of agricultural remissions in
' PostgreSQL, limited to the active company in Sesion. Obtener builds a settlement from three
' queries: the header, the remission's detail rows and the saved settlement rows. It then hands
' the result to Calcular, which derives row totals, pro-rated freight and header sums.
' GuardarGastos, GuardarCaptura and CambiarEstatus each open a transaction, lock the settlement
' through Bloquear and check its status before writing. Each then reloads through Obtener inside
' that same transaction before committing, so the DTO they return already reflects the write. Only
' a PENDIENTE settlement takes expenses or captured rows, while Listar and MotivosMerma are
' read-only queries for grids and catalogs.
Imports Npgsql
Imports NpgsqlTypes

Public Module LiquidacionesAgricolaPos

    ''' <summary>Permiso que el admin concede a un puesto (md_permisos_puesto) para
    ''' ver y capturar liquidaciones. Sin él, el puesto no las ve.</summary>
    Public Const PermisoLiquidaciones As String = "agrLiquidaciones"

    ''' <summary>Motivos base de merma (se unen los ya usados). El motivo
    ''' de merma lo define el captador.</summary>
    Public ReadOnly MotivosMermaBase As String() =
        {"DAÑADO EN TRANSPORTE", "CALIDAD", "FALTANTE", "MADURO / SOBREMADURO", "TEMPERATURA", "OTRO"}

    ''' <summary>Renglón de la liquidación. Precarga del remisionador (lote, artículo,
    ''' presentación y LO REMITIDO — solo lectura) y se captura lo vendido.</summary>
    Public Class RenglonLiquidacionDTO
        ''' <summary>agr_remisiones_det del que sale.</summary>
        Public Property RemisionDetId As Integer?
        ''' <summary>
        ''' For a saved row it comes from the matched remission row, and stays empty when no
        ''' remission row matches.
        ''' </summary>
        Public Property LoteFolio As String = ""
        Public Property ArticuloId As Integer?
        Public Property Producto As String = ""
        ''' <summary>Unidad del renglón de la remisión.</summary>
        Public Property Presentacion As String = ""
        ''' <summary>Lo que salió del packing.</summary>
        Public Property CajasRemitidas As Decimal
        ''' <summary>Precio de la remisión (no editable).</summary>
        Public Property PrecioRemision As Decimal
        ''' <summary>Lo que se vendió de esa remisión (editable).</summary>
        Public Property Cajas As Decimal
        ''' <summary>
        ''' Forced to 0 by Calcular and by GuardarCaptura whenever Merma is set, so a waste row adds
        ''' nothing to the sale.
        ''' </summary>
        Public Property PrecioVenta As Decimal
        ''' <summary>
        ''' Drives the freight pro-rating in Calcular; a preloaded row takes the remission's
        ''' pallets, a saved row keeps its own stored value.
        ''' </summary>
        Public Property Tarimas As Decimal
        ''' <summary>
        ''' Recomputed by Calcular as Cajas × PrecioVenta rounded to 2 decimals, e.g. 3 × 10.333 =
        ''' 30.999 → 31.00.
        ''' </summary>
        Public Property Total As Decimal
        ''' <summary>Tarimas × costo de tarima (informativo).</summary>
        Public Property Freight As Decimal
        ''' <summary>
        ''' Total minus this row's freight share; informative only, since the header
        ''' TotalLiquidacion subtracts the header Freight instead.
        ''' </summary>
        Public Property Neto As Decimal
        ''' <summary>Freight del renglón ÷ las cajas que se venden (informativo; no se resta).</summary>
        Public Property CostoCaja As Decimal
        ''' <summary>Renglón de merma: no se vende.</summary>
        Public Property Merma As Boolean
        ''' <summary>
        ''' GuardarCaptura trims it, uppercases it and cuts it to 80 characters, and blanks it when
        ''' Merma is false.
        ''' </summary>
        Public Property MermaMotivo As String = ""
    End Class

    ''' <summary>
    ''' Complete settlement as Obtener returns it: stored header columns, identifying data of the
    ''' remission, the rows, and header totals filled in by Calcular.
    ''' </summary>
    Public Class LiquidacionAgricolaDTO
        Public Property Id As Integer
        Public Property RemisionId As Integer
        Public Property Folio As String = ""
        Public Property Cliente As String = ""
        ''' <summary>
        ''' Remission date; Nothing when the column is NULL.
        ''' </summary>
        Public Property Fecha As DateTime?
        Public Property Factura As String = ""
        ''' <summary>Moneda de facturación de la remisión.</summary>
        Public Property Moneda As String = ""
        ''' <summary>PENDIENTE (se captura) o LIQUIDADA.</summary>
        Public Property Estatus As String = "PENDIENTE"
        ''' <summary>Paridad (tipo de cambio) de la liquidación.</summary>
        Public Property TipoCambio As Decimal = 1
        ''' <summary>Costo de transporte.</summary>
        Public Property Freight As Decimal
        ''' <summary>Otros gastos que surjan; se capturan con el Freight y no ameritan campo.</summary>
        Public Property Ajuste As Decimal
        ''' <summary>Flete doméstico: factura/folio del gasto. Evita
        ''' duplicados y ubica la factura con el proveedor del flete.</summary>
        Public Property FleteFactura As String = ""
        ''' <summary>Flete doméstico: monto.</summary>
        Public Property FleteMonto As Decimal
        ''' <summary>
        ''' Normalized through MonedaValida when saved; a NULL column reads back as MXN.
        ''' </summary>
        Public Property FleteMoneda As String = "MXN"
        ''' <summary>Aduana: factura/folio del gasto aduanal.</summary>
        Public Property AduanaFactura As String = ""
        Public Property AduanaMonto As Decimal
        Public Property AduanaMoneda As String = "MXN"
        Public Property Comentarios As String = ""
        Public Property Usuario As String = ""
        ''' <summary>
        ''' Set to the database's now() when the status becomes LIQUIDADA and cleared to NULL when
        ''' reopened.
        ''' </summary>
        Public Property Liquidada As DateTime?
        ''' <summary>True si la liquidación arranca sin captura: los renglones salen
        ''' precargados de la remisión.</summary>
        Public Property RenglonesDeRemision As Boolean
        ''' <summary>
        ''' Either the saved rows or, when none are saved, a proposal copied from the remission.
        ''' </summary>
        Public Property Renglones As List(Of RenglonLiquidacionDTO) = New List(Of RenglonLiquidacionDTO)()

        ' Cabecera (vive de los renglones; se calcula — Calcular()).
        Public Property CajasRemitidas As Decimal
        ''' <summary>
        ''' Sum of each remission row's boxes × price rounded per row, e.g. 10 × 3.3333 = 33.333 →
        ''' 33.33, so it can differ by cents from rounding a single grand total.
        ''' </summary>
        Public Property TotalRemitido As Decimal
        ''' <summary>
        ''' Denominator of CostoTarima; when it is zero, CostoTarima becomes zero instead of
        ''' dividing.
        ''' </summary>
        Public Property TotalTarimas As Decimal
        ''' <summary>Freight ÷ tarimas totales — el driver del freight de cada renglón.</summary>
        Public Property CostoTarima As Decimal
        ''' <summary>
        ''' Sum of the row Totals; GuardarCaptura stores it as venta_reportada.
        ''' </summary>
        Public Property VentaTotal As Decimal
        ''' <summary>Venta total menos freight.</summary>
        Public Property TotalLiquidacion As Decimal
        ''' <summary>
        ''' Boxes on non-waste rows; CajasMerma holds the rest, split only by the Merma flag.
        ''' </summary>
        Public Property CajasVendidas As Decimal
        Public Property CajasMerma As Decimal
        ''' <summary>
        ''' Waste boxes over all boxes, one decimal, e.g. 5 waste and 95 sold → 5.0; zero when there
        ''' are no boxes.
        ''' </summary>
        Public Property PorcentajeMerma As Decimal
    End Class

    ''' <summary>Los gastos de la liquidación: freight, flete y aduana.</summary>
    Public Class GastosLiquidacionDTO
        ''' <summary>
        ''' Must be zero or more; this is the amount Calcular spreads across pallets.
        ''' </summary>
        Public Property Freight As Decimal
        ''' <summary>
        ''' GuardarGastos does not check its sign, and Calcular does not use it.
        ''' </summary>
        Public Property Ajuste As Decimal
        ''' <summary>Flete doméstico: factura/folio del gasto —
        ''' evita duplicados y ubica la factura con el proveedor del flete.</summary>
        Public Property FleteFactura As String = ""
        ''' <summary>
        ''' Rejected when negative, as is AduanaMonto.
        ''' </summary>
        Public Property FleteMonto As Decimal
        Public Property FleteMoneda As String = "MXN"
        Public Property AduanaFactura As String = ""
        Public Property AduanaMonto As Decimal
        Public Property AduanaMoneda As String = "MXN"
        ''' <summary>
        ''' Blank comments are stored as NULL and read back as an empty string.
        ''' </summary>
        Public Property Comentarios As String = ""
    End Class

    ''' <summary>Lo que se guarda al terminar de capturar: la tasa y lo vendido.</summary>
    Public Class CapturaLiquidacionDTO
        ''' <summary>Paridad (tipo de cambio) de la liquidación.</summary>
        Public Property TipoCambio As Decimal = 1
        ''' <summary>
        ''' Replaces every stored row; each one must carry a RemisionDetId belonging to the
        ''' settlement's remission.
        ''' </summary>
        Public Property Renglones As List(Of RenglonLiquidacionDTO) = New List(Of RenglonLiquidacionDTO)()
    End Class

    ''' <summary>Estatus de la liquidación: la LIQUIDADA se bloquea y la liquidación
    ''' arranca PENDIENTE — solo ella se captura.</summary>
    Public Class EstatusLiquidacionRequest
        ''' <summary>
        ''' CambiarEstatus accepts LIQUIDADA or PENDIENTE, ignoring case and surrounding spaces.
        ''' </summary>
        Public Property Estatus As String = ""
    End Class

    ''' <summary>
    ''' Opens its own connection without a transaction and delegates; throws
    ''' InvalidOperationException when the id does not exist or belongs to another company.
    ''' </summary>
    Public Function Obtener(id As Integer) As LiquidacionAgricolaDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Obtener(cn, Nothing, id)
        End Using
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction so the save methods can reload their own
    ''' uncommitted writes.
    ''' </summary>
    Private Function Obtener(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Integer) As LiquidacionAgricolaDTO
        Dim l As LiquidacionAgricolaDTO
        Using cmd As New NpgsqlCommand(
            "SELECT li.id, r.id, r.folio::text, COALESCE(c.nombre, c.razon_social, ''), r.fecha, COALESCE(r.factura, ''), r.moneda, li.estatus,
  COALESCE(li.tipo_cambio, 1), li.freight, li.ajuste, COALESCE(li.flete_nacional_factura, ''), li.flete_nacional, COALESCE(li.flete_nacional_moneda, 'MXN'),
  COALESCE(li.aduana_nacional_factura, ''), li.aduana_nacional, COALESCE(li.aduana_nacional_moneda, 'MXN'), COALESCE(li.comentarios, ''), COALESCE(li.usuario, ''), li.liquidada
FROM agr_liquidaciones li JOIN agr_remisiones r ON r.id = li.remision_id LEFT JOIN cat_clientes c ON c.id = r.cliente_id
WHERE li.id = @id AND r.empresa_id = @empresa", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            ' The company filter makes a settlement of another company look nonexistent.
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("No existe la liquidación " & id & ".")
                l = New LiquidacionAgricolaDTO With {
                    .Id = dr.GetInt32(0),
                    .RemisionId = dr.GetInt32(1),
                    .Folio = dr.GetString(2),
                    .Cliente = dr.GetString(3),
                    .Fecha = If(dr.IsDBNull(4), CType(Nothing, DateTime?), dr.GetDateTime(4)),
                    .Factura = dr.GetString(5),
                    .Moneda = dr.GetString(6),
                    .Estatus = dr.GetString(7),
                    .TipoCambio = dr.GetDecimal(8),
                    .Freight = dr.GetDecimal(9),
                    .Ajuste = dr.GetDecimal(10),
                    .FleteFactura = dr.GetString(11),
                    .FleteMonto = dr.GetDecimal(12),
                    .FleteMoneda = dr.GetString(13),
                    .AduanaFactura = dr.GetString(14),
                    .AduanaMonto = dr.GetDecimal(15),
                    .AduanaMoneda = dr.GetString(16),
                    .Comentarios = dr.GetString(17),
                    .Usuario = dr.GetString(18),
                    .Liquidada = If(dr.IsDBNull(19), CType(Nothing, DateTime?), dr.GetDateTime(19))
                }
            End Using
        End Using

        ' la remisión: lo que sale y lo que costó (info base del renglón)
        Dim remision As New Dictionary(Of Integer, RenglonLiquidacionDTO)()
        ' Keyed by detail id; needs no company filter because RemisionId comes from the
        ' company-filtered header.
        Using cmd As New NpgsqlCommand(
            "SELECT d.id, COALESCE(d.lote_folio, ''), d.articulo_id, COALESCE(a.nombre_corto, a.descripcion, ''), COALESCE(d.unidad, ''), d.cajas, d.precio, d.tarimas
FROM agr_remisiones_det d LEFT JOIN cat_articulos a ON a.id = d.articulo_id WHERE d.remision_id = @r ORDER BY d.renglon", cn, tx)
            cmd.Parameters.AddWithValue("@r", l.RemisionId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    remision(dr.GetInt32(0)) = New RenglonLiquidacionDTO With {
                        .RemisionDetId = dr.GetInt32(0), .LoteFolio = dr.GetString(1),
                        .ArticuloId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                        .Producto = dr.GetString(3), .Presentacion = dr.GetString(4),
                        .CajasRemitidas = dr.GetDecimal(5), .PrecioRemision = dr.GetDecimal(6),
                        .Tarimas = dr.GetDecimal(7)}
                End While
            End Using
        End Using
        ' Header remitted boxes come from the remission itself, not from the settlement rows.
        l.CajasRemitidas = remision.Values.Sum(Function(x) x.CajasRemitidas)
        l.TotalRemitido = remision.Values.Sum(Function(x) Math.Round(x.CajasRemitidas * x.PrecioRemision, 2))

        ' Ordered by renglon and then id, so rows sharing a number keep insertion order.
        Using cmd As New NpgsqlCommand(
            "SELECT d.remision_det_id, d.articulo_id, COALESCE(a.nombre_corto, a.descripcion, ''), COALESCE(d.unidad, ''), d.cajas, d.precio_venta, d.tarimas, d.total, d.merma, COALESCE(d.merma_motivo, '')
FROM agr_liquidaciones_det d LEFT JOIN cat_articulos a ON a.id = d.articulo_id WHERE d.liquidacion_id = @id ORDER BY d.renglon, d.id", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            ' Un renglón sin remision_det_id se empareja con la remisión por artículo y
            ' cajas, sin repetir un renglón de la remisión ya asignado.
            Dim asignados As New HashSet(Of Integer)()
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim rdi As Integer? = If(dr.IsDBNull(0), CType(Nothing, Integer?), dr.GetInt32(0))
                    Dim [rem] As RenglonLiquidacionDTO = Nothing
                    ' A stored reference is looked up directly; if that remission row is gone, rem
                    ' stays Nothing and the row keeps its id with zero remitted boxes and price.
                    If rdi.HasValue Then
                        remision.TryGetValue(rdi.Value, [rem])
                    Else
                        Dim art As Integer? = If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1))
                        ' Saved boxes are compared with remitted boxes so that an unedited
                        ' proposal finds its exact origin row first.
                        Dim cjr As Decimal = dr.GetDecimal(4)
                        ' Fallback chain: same article and boxes among free rows, then same
                        ' article among free rows, then same article even if taken. E.g. remission
                        ' rows of article 7 with 50 and 30 boxes: a saved row of 30 takes the
                        ' 30-box row, a row of 45 takes the free 50-box row, and a third finds
                        ' none free and reuses the first article-7 row found.
                        [rem] = remision.Values.FirstOrDefault(Function(x) Not asignados.Contains(x.RemisionDetId.Value) AndAlso Nullable.Equals(x.ArticuloId, art) AndAlso x.CajasRemitidas = cjr)
                        If [rem] Is Nothing Then [rem] = remision.Values.FirstOrDefault(Function(x) Not asignados.Contains(x.RemisionDetId.Value) AndAlso Nullable.Equals(x.ArticuloId, art))
                        If [rem] Is Nothing Then [rem] = remision.Values.FirstOrDefault(Function(x) Nullable.Equals(x.ArticuloId, art))
                        ' Filling rdi gives the DTO a RemisionDetId, which GuardarCaptura requires
                        ' when the rows come back.
                        If [rem] IsNot Nothing Then
                            rdi = [rem].RemisionDetId
                            asignados.Add(rdi.Value)
                        End If
                    End If
                    ' Product and unit come from the settlement row's own columns; the remission
                    ' supplies only lot, remitted boxes and remission price.
                    l.Renglones.Add(New RenglonLiquidacionDTO With {
                        .RemisionDetId = rdi,
                        .LoteFolio = If([rem] Is Nothing, "", [rem].LoteFolio),
                        .ArticuloId = If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1)),
                        .Producto = dr.GetString(2), .Presentacion = dr.GetString(3),
                        .CajasRemitidas = If([rem] Is Nothing, 0D, [rem].CajasRemitidas),
                        .PrecioRemision = If([rem] Is Nothing, 0D, [rem].PrecioRemision),
                        .Cajas = dr.GetDecimal(4), .PrecioVenta = dr.GetDecimal(5),
                        .Tarimas = dr.GetDecimal(6), .Total = dr.GetDecimal(7),
                        .Merma = dr.GetBoolean(8), .MermaMotivo = dr.GetString(9)})
                End While
            End Using
        End Using

        ' una liquidación sin captura propone los renglones precargados de la
        ' remisión con sus cajas; nada se guarda hasta que la capture
        If l.Renglones.Count = 0 Then
            ' Tells the caller these rows are a proposal that has not been stored.
            l.RenglonesDeRemision = True
            For Each r In remision.Values
                ' Boxes and sale price start at what was remitted, so before any edit the
                ' proposal's VentaTotal equals TotalRemitido.
                l.Renglones.Add(New RenglonLiquidacionDTO With {
                    .RemisionDetId = r.RemisionDetId, .LoteFolio = r.LoteFolio, .ArticuloId = r.ArticuloId,
                    .Producto = r.Producto, .Presentacion = r.Presentacion,
                    .CajasRemitidas = r.CajasRemitidas, .PrecioRemision = r.PrecioRemision,
                    .Cajas = r.CajasRemitidas, .PrecioVenta = r.PrecioRemision, .Tarimas = r.Tarimas})
            Next
        End If
        ' Runs after the rows are final so every total uses them and the stored header Freight.
        Calcular(l)
        Return l
    End Function

    ''' <summary>Los renglones son lo vendido de la remisión: cajas, total y freight
    ''' son por renglón — la venta total es la suma de los renglones.</summary>
    Public Sub Calcular(l As LiquidacionAgricolaDTO)
        ' Example: Freight 300 over rows of 2 and 4 pallets gives 6 total pallets and CostoTarima
        ' 50.
        l.TotalTarimas = l.Renglones.Sum(Function(x) x.Tarimas)
        l.CostoTarima = If(l.TotalTarimas > 0, l.Freight / l.TotalTarimas, 0D)
        For Each x In l.Renglones
            ' Mutates the DTO itself, so a caller's waste row loses its entered price.
            If x.Merma Then x.PrecioVenta = 0D ' una merma no se vende — no pesa en la venta
            x.Total = Math.Round(x.Cajas * x.PrecioVenta, 2)
            ' Each share is rounded separately, so shares can miss Freight by cents, e.g. 100 over
            ' three 1-pallet rows gives 33.33 each, 99.99 in all.
            x.Freight = Math.Round(x.Tarimas * l.CostoTarima, 2) ' prorrateo informativo
            x.Neto = x.Total - x.Freight
            ' Four decimals, e.g. a 100.00 share over 80 boxes → 1.25; a row with zero boxes gets
            ' 0.
            x.CostoCaja = If(x.Cajas > 0, Math.Round(x.Freight / x.Cajas, 4), 0D)
        Next
        l.VentaTotal = l.Renglones.Sum(Function(x) x.Total)
        l.CajasMerma = l.Renglones.Where(Function(x) x.Merma).Sum(Function(x) x.Cajas)
        l.CajasVendidas = l.Renglones.Where(Function(x) Not x.Merma).Sum(Function(x) x.Cajas)
        ' Divides by all boxes, waste included, guarding the zero case.
        l.PorcentajeMerma = If(l.CajasVendidas + l.CajasMerma > 0, Math.Round(l.CajasMerma * 100D / (l.CajasVendidas + l.CajasMerma), 1), 0D)
        ' Subtracts the header Freight, not the sum of rounded row shares; Ajuste, domestic
        ' freight, customs and TipoCambio play no part in these totals.
        l.TotalLiquidacion = l.VentaTotal - l.Freight
    End Sub

    ''' <summary>La moneda de un gasto: MXN si viene vacía; si no, una de las monedas
    ''' de las remisiones.</summary>
    Private Function MonedaValida(m As String) As String
        ' Normalizes input, e.g. " usd " → "USD", and Nothing or blank → MXN.
        Dim v As String = If(m, "").Trim().ToUpperInvariant()
        If v = "" Then v = "MXN"
        ' Membership is decided by RemisionesAgricolaPos.Monedas.
        If Not RemisionesAgricolaPos.Monedas.Contains(v) Then
            Throw New ArgumentException("La moneda es MXN, USD o CAD.")
        End If
        Return v
    End Function

    ''' <summary>El registro se bloquea (FOR UPDATE) para que nadie lo cambie a medias
    ''' mientras se captura.</summary>
    Private Function Bloquear(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Integer) As (Folio As String, Estatus As String, RemisionId As Integer)
        ' FOR UPDATE OF li locks only the settlement row until commit or rollback, so a second
        ' concurrent save on the same id waits and then sees the status the first one left.
        Using cmd As New NpgsqlCommand(
            "SELECT r.folio::text, li.estatus, r.id FROM agr_liquidaciones li JOIN agr_remisiones r ON r.id = li.remision_id
WHERE li.id = @id AND r.empresa_id = @empresa FOR UPDATE OF li", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Using dr = cmd.ExecuteReader()
                ' Same company filter as Obtener: another company's settlement reads as missing.
                If Not dr.Read() Then Throw New InvalidOperationException("No existe la liquidación " & id & ".")
                Return (dr.GetString(0), dr.GetString(1), dr.GetInt32(2))
            End Using
        End Using
    End Function

    ''' <summary>Motivos de merma para el catálogo del captador: los ya usados (los más
    ''' frecuentes primero) más los base.</summary>
    Public Function MotivosMerma() As List(Of String)
        Dim r As New List(Of String)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Counts motives across all settlements with no company filter, most frequent first,
            ' then alphabetically.
            Using cmd As New NpgsqlCommand(
                "SELECT merma_motivo FROM agr_liquidaciones_det WHERE merma AND COALESCE(merma_motivo, '') <> '' GROUP BY 1 ORDER BY count(*) DESC, 1", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        r.Add(dr.GetString(0))
                    End While
                End Using
            End Using
        End Using
        ' Base motives go after the used ones, in their declared order, skipping any already
        ' present with identical text.
        For Each b In MotivosMermaBase
            If Not r.Contains(b) Then r.Add(b)
        Next
        Return r
    End Function

#Region "Gastos"

    ''' <summary>Guarda los gastos de la liquidación (freight, flete y aduana).
    ''' Solo si la liquidación está PENDIENTE.</summary>
    Public Function GuardarGastos(id As Integer, g As GastosLiquidacionDTO, usuario As String) As LiquidacionAgricolaDTO
        ' Checks run before a connection opens, so invalid input never takes the lock.
        If g Is Nothing Then Throw New ArgumentException("Faltan los gastos.")
        If g.Freight < 0 OrElse g.FleteMonto < 0 OrElse g.AduanaMonto < 0 Then
            Throw New ArgumentException("Freight, flete y gasto aduanal no pueden ser negativos.")
        End If
        ' An invalid currency throws ArgumentException before any database work.
        Dim fleteMon As String = MonedaValida(g.FleteMoneda)
        Dim aduanaMon As String = MonedaValida(g.AduanaMoneda)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim info = Bloquear(cn, tx, id)
                ' Status is read under the lock, so it cannot change between the check and the
                ' update.
                If info.Estatus <> "PENDIENTE" Then
                    Throw New InvalidOperationException("La liquidación de " & info.Folio & " está " & info.Estatus & ": solo una pendiente se captura.")
                End If
                Using cmd As New NpgsqlCommand(
                    "UPDATE agr_liquidaciones SET freight = @fr, ajuste = @aj, flete_nacional_factura = @ff, flete_nacional = @fm, flete_nacional_moneda = @fmo,
  aduana_nacional_factura = @af, aduana_nacional = @am, aduana_nacional_moneda = @amo, comentarios = @com, usuario = @u WHERE id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@fr", g.Freight)
                    cmd.Parameters.AddWithValue("@aj", g.Ajuste)
                    ' Blank invoice folios are stored as NULL; Obtener reads them back as empty
                    ' strings.
                    cmd.Parameters.AddWithValue("@ff", If(Not String.IsNullOrWhiteSpace(g.FleteFactura), CObj(g.FleteFactura.Trim()), DBNull.Value))
                    cmd.Parameters.AddWithValue("@fm", g.FleteMonto)
                    cmd.Parameters.AddWithValue("@fmo", fleteMon)
                    cmd.Parameters.AddWithValue("@af", If(Not String.IsNullOrWhiteSpace(g.AduanaFactura), CObj(g.AduanaFactura.Trim()), DBNull.Value))
                    cmd.Parameters.AddWithValue("@am", g.AduanaMonto)
                    cmd.Parameters.AddWithValue("@amo", aduanaMon)
                    cmd.Parameters.AddWithValue("@com", If(Not String.IsNullOrWhiteSpace(g.Comentarios), CObj(g.Comentarios.Trim()), DBNull.Value))
                    ' The user column records whoever wrote last.
                    cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                    cmd.ExecuteNonQuery()
                End Using
                ' Reloading inside the transaction returns recalculated totals, e.g. a new
                ' CostoTarima from the new Freight.
                Dim l = Obtener(cn, tx, id)
                tx.Commit()
                Return l
            End Using
        End Using
    End Function

#End Region

#Region "Captura (renglones + tasa)"

    Public Function GuardarCaptura(id As Integer, c As CapturaLiquidacionDTO, usuario As String) As LiquidacionAgricolaDTO
        If c Is Nothing Then Throw New ArgumentException("Falta la liquidación.")
        ' Stored on the header, but the totals Calcular derives do not use it.
        If c.TipoCambio <= 0 Then Throw New ArgumentException("La paridad (TC) debe ser mayor que cero.")
        ' A Nothing list is treated as empty and so rejected.
        Dim renglones = If(c.Renglones, New List(Of RenglonLiquidacionDTO)())
        If renglones.Count = 0 Then Throw New ArgumentException("La liquidación lleva al menos un renglón.")
        For Each x In renglones
            If x.Cajas < 0 OrElse x.PrecioVenta < 0 OrElse x.Tarimas < 0 Then
                Throw New ArgumentException("Cantidad, precio de venta y tarimas no pueden ser negativos.")
            End If
            ' Every row must point at a remission row; the proposal from Obtener already does.
            If Not x.RemisionDetId.HasValue Then Throw New ArgumentException("Cada renglón sale de un renglón de la remisión.")
            ' Adjusts the caller's objects in place before saving.
            If x.Merma Then x.PrecioVenta = 0D ' una merma no se vende
            x.MermaMotivo = If(x.Merma, If(x.MermaMotivo, "").Trim().ToUpperInvariant(), "")
            If x.MermaMotivo.Length > 80 Then x.MermaMotivo = x.MermaMotivo.Substring(0, 80)
        Next

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' The lock also fixes which remission the row ids are checked against.
                Dim info = Bloquear(cn, tx, id)
                If info.Estatus <> "PENDIENTE" Then
                    Throw New InvalidOperationException("La liquidación de " & info.Folio & " está " & info.Estatus & ": solo una pendiente se captura.")
                End If
                ' artículo y unidad salen de la remisión — la captura solo aporta cajas, precio y merma
                Dim remision As New Dictionary(Of Integer, (Articulo As Object, Unidad As String))()
                ' The remission's rows are the only source of article and unit for the inserts.
                Using cmd As New NpgsqlCommand("SELECT id, articulo_id, COALESCE(unidad, '') FROM agr_remisiones_det WHERE remision_id = @r", cn, tx)
                    cmd.Parameters.AddWithValue("@r", info.RemisionId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            ' Article kept as Object so a NULL can go straight into the insert
                            ' parameter as DBNull.
                            remision(dr.GetInt32(0)) = (If(dr.IsDBNull(1), CObj(DBNull.Value), CObj(dr.GetInt32(1))), dr.GetString(2))
                        End While
                    End Using
                End Using
                For Each x In renglones
                    ' All rows are checked before any write; throwing here leaves the transaction
                    ' uncommitted, and disposing it rolls back.
                    If Not remision.ContainsKey(x.RemisionDetId.Value) Then
                        Throw New ArgumentException("El renglón " & x.RemisionDetId.Value & " no es de la remisión " & info.Folio & ".")
                    End If
                Next

                ' se reemplazan los renglones completos: la captura es el estado entero
                Using cmd As New NpgsqlCommand(
                    "UPDATE agr_liquidaciones SET tipo_cambio = @tc, usuario = @u WHERE id = @id; DELETE FROM agr_liquidaciones_det WHERE liquidacion_id = @id;", cn, tx)
                    ' Header update and deletion of the old rows run as one batch; the inserts
                    ' rebuild from scratch, so a row left out of the capture disappears.
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@tc", c.TipoCambio)
                    cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                    cmd.ExecuteNonQuery()
                End Using
                ' Row numbers run 0, 1, 2… in submission order, the order Obtener reads them back
                ' in.
                Dim n As Integer = 0
                For Each x In renglones
                    Dim r = remision(x.RemisionDetId.Value)
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO agr_liquidaciones_det (liquidacion_id, renglon, remision_det_id, articulo_id, unidad, cajas, precio_venta, tarimas, total, merma, merma_motivo)
VALUES (@l, @n, @rd, @a, @u, @c, @p, @t, @tot, @me, @mm)", cn, tx)
                        cmd.Parameters.AddWithValue("@l", id)
                        cmd.Parameters.AddWithValue("@n", n)
                        cmd.Parameters.AddWithValue("@rd", x.RemisionDetId.Value)
                        ' Article and unit come from the remission row, never from the submitted
                        ' DTO.
                        cmd.Parameters.AddWithValue("@a", r.Articulo)
                        cmd.Parameters.AddWithValue("@u", r.Unidad)
                        cmd.Parameters.AddWithValue("@c", x.Cajas)
                        cmd.Parameters.AddWithValue("@p", x.PrecioVenta)
                        cmd.Parameters.AddWithValue("@t", x.Tarimas)
                        ' Same rounding as Calcular, so the stored total matches the reloaded one.
                        cmd.Parameters.AddWithValue("@tot", Math.Round(x.Cajas * x.PrecioVenta, 2))
                        cmd.Parameters.AddWithValue("@me", x.Merma)
                        ' An empty motive is stored as NULL.
                        cmd.Parameters.AddWithValue("@mm", If(x.MermaMotivo <> "", CObj(x.MermaMotivo), DBNull.Value))
                        cmd.ExecuteNonQuery()
                    End Using
                    n += 1
                Next

                ' The reload recalculates VentaTotal from the rows just inserted.
                Dim l = Obtener(cn, tx, id)
                ' la venta total de los renglones queda como la venta reportada
                Using cmd As New NpgsqlCommand("UPDATE agr_liquidaciones SET venta_reportada = @v WHERE id = @id", cn, tx)
                    ' venta_reportada is written after the reload, inside the same transaction.
                    cmd.Parameters.AddWithValue("@v", l.VentaTotal)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                Return l
            End Using
        End Using
    End Function

#End Region

    ''' <summary>Liquida (bloquea la captura) o reabre.
    ''' PENDIENTE → LIQUIDADA → PENDIENTE. Liquidar exige capturar antes.</summary>
    Public Function CambiarEstatus(id As Integer, estatus As String, usuario As String) As LiquidacionAgricolaDTO
        ' Normalizes input, e.g. " liquidada " → LIQUIDADA.
        Dim s As String = If(estatus, "").Trim().ToUpperInvariant()
        If s <> "LIQUIDADA" AndAlso s <> "PENDIENTE" Then
            Throw New ArgumentException("Estatus no válido: " & estatus & ".")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim info = Bloquear(cn, tx, id)
                ' Allowed moves are only PENDIENTE → LIQUIDADA and LIQUIDADA → PENDIENTE.
                If s = "LIQUIDADA" Then
                    If info.Estatus <> "PENDIENTE" Then
                        Throw New InvalidOperationException("La liquidación de " & info.Folio & " está " & info.Estatus & ": solo una pendiente se liquida.")
                    End If
                    ' Only stored rows count; a proposal shown with RenglonesDeRemision has
                    ' nothing saved and blocks settling.
                    Using cmd As New NpgsqlCommand("SELECT count(*) FROM agr_liquidaciones_det WHERE liquidacion_id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        If CLng(cmd.ExecuteScalar()) = 0 Then
                            Throw New InvalidOperationException("Captura y guarda los precios de venta de " & info.Folio & " antes de liquidar.")
                        End If
                    End Using
                ElseIf info.Estatus <> "LIQUIDADA" Then
                    ' A PENDIENTE settlement cannot be reopened, so PENDIENTE → PENDIENTE is
                    ' rejected.
                    Throw New InvalidOperationException("Solo una liquidación LIQUIDADA se reabre (" & info.Folio & " está " & info.Estatus & ").")
                End If
                Using cmd As New NpgsqlCommand(
                    "UPDATE agr_liquidaciones SET estatus = @e, liquidada = CASE WHEN @e = 'LIQUIDADA' THEN now() END, usuario = @u WHERE id = @id", cn, tx)
                    ' The CASE has no ELSE branch, so reopening sets liquidada back to NULL.
                    cmd.Parameters.AddWithValue("@e", s)
                    cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                ' The reload returns the new status and timestamp before commit.
                Dim l = Obtener(cn, tx, id)
                tx.Commit()
                Return l
            End Using
        End Using
    End Function

    ''' <summary>Listado: una fila por liquidación con lo que sale de la remisión contra
    ''' lo que liquiden los renglones. Cajas y tarimas se calculan con las
    ''' remisiones.</summary>
    Public Function Listar(Optional desde As DateTime? = Nothing, Optional hasta As DateTime? = Nothing) As DataTable
        ' Remitted boxes and pallets come from the remission rows, waste and sales from the stored
        ' settlement rows, and reportado sums the stored row totals.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' pct_merma is NULL when nothing is stored (NULLIF). The liquidado columns hold sales
            ' minus freight only for LIQUIDADA settlements and only in the remission's currency
            ' column; the rest are NULL.
            Using cmd As New NpgsqlCommand(
                "SELECT li.id, r.folio::text AS remision, r.fecha, COALESCE(c.nombre, c.razon_social, '') AS cliente, r.moneda, COALESCE(r.factura, '') AS factura,
  COALESCE((SELECT sum(d.cajas) FROM agr_remisiones_det d WHERE d.remision_id = r.id), 0) AS cajas,
  COALESCE((SELECT sum(d.tarimas) FROM agr_remisiones_det d WHERE d.remision_id = r.id), 0) AS tarimas,
  COALESCE((SELECT sum(d.cajas) FROM agr_liquidaciones_det d WHERE d.liquidacion_id = li.id AND d.merma), 0) AS cajas_merma,
  round(100.0 * COALESCE((SELECT sum(d.cajas) FROM agr_liquidaciones_det d WHERE d.liquidacion_id = li.id AND d.merma), 0)
        / NULLIF((SELECT sum(d.cajas) FROM agr_liquidaciones_det d WHERE d.liquidacion_id = li.id), 0), 1) AS pct_merma,
  li.freight, x.reportado,
  CASE WHEN li.estatus = 'LIQUIDADA' AND r.moneda = 'USD' THEN x.reportado - li.freight END AS liquidado_usd,
  CASE WHEN li.estatus = 'LIQUIDADA' AND r.moneda = 'CAD' THEN x.reportado - li.freight END AS liquidado_cad,
  CASE WHEN li.estatus = 'LIQUIDADA' AND r.moneda = 'MXN' THEN x.reportado - li.freight END AS liquidado_mxn,
  li.estatus
FROM agr_liquidaciones li
JOIN agr_remisiones r ON r.id = li.remision_id
LEFT JOIN cat_clientes c ON c.id = r.cliente_id
CROSS JOIN LATERAL (SELECT COALESCE((SELECT sum(d.total) FROM agr_liquidaciones_det d WHERE d.liquidacion_id = li.id), 0) AS reportado) x
WHERE r.empresa_id = @empresa AND (@desde::date IS NULL OR r.fecha >= @desde) AND (@hasta::date IS NULL OR r.fecha <= @hasta)
ORDER BY r.fecha DESC, r.folio DESC", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                ' Typed Date parameters let a NULL bound skip its filter; only the date part is
                ' sent, and both bounds are inclusive on the remission date.
                cmd.Parameters.Add(New NpgsqlParameter("@desde", NpgsqlDbType.Date) With {.Value = If(desde.HasValue, CObj(desde.Value.Date), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@hasta", NpgsqlDbType.Date) With {.Value = If(hasta.HasValue, CObj(hasta.Value.Date), DBNull.Value)})
                Dim dt As New DataTable()
                ' Column names in the DataTable are the SQL aliases, e.g. remision, cajas_merma
                ' and liquidado_usd.
                Using da As New NpgsqlDataAdapter(cmd) : da.Fill(dt) : End Using
                Return dt
            End Using
        End Using
    End Function

End Module

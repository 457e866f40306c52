' Reads and writes sales remisiones of harvested lots in PostgreSQL through Npgsql, together with
' the settlement header (agr_liquidaciones) that hangs from each one. Listar, Obtener, Catalogos
' and LotesDisponibles feed the capture screens. Guardar validates a remisión, recomputes each
' line total from boxes and price, and writes the header and all its lines in one transaction.
' CambiarEstatus moves a remisión between ACTIVA, FINALIZADA and CANCELADA and creates, deletes or
' cancels its settlement to match. Kilos consumed per lot come from the SqlRemitido subquery,
' which skips cancelled remisiones, so cancelling gives the lot's kilos back to LotesDisponibles.
Imports Npgsql

Public Module RemisionesAgricolaPos

    ''' <summary>Permiso con el que se mueven las remisiones.</summary>
    Public Const PermisoRemisiones As String = "agrRemisiones"

    ''' <summary>Monedas en que se vende la cosecha.</summary>
    Public ReadOnly Monedas As String() = {"MXN", "USD", "CAD"}

    ''' <summary>Cosecha vendida. Una remisión puede contener varios lotes; cada
    ''' renglón lleva sus cajas, la presentación, el precio por caja y las
    ''' tarimas declaradas en la misma línea.</summary>
    Public Class RenglonRemisionDTO
        Public Property LoteId As Integer?
        ''' <summary>
        ''' Before validation this holds the caller's value and is used only in error messages;
        ''' Guardar then overwrites LoteFolio, ArticuloId and CodigoCultivo from the lot row, so
        ''' values sent for these three are never stored.
        ''' </summary>
        Public Property LoteFolio As String = ""
        Public Property CodigoCultivo As String = ""
        Public Property ArticuloId As Integer?
        Public Property Producto As String = ""
        ''' <summary>
        ''' Guardar stores it trimmed and upper-cased in the unidad column. Its digits are read as
        ''' kilos per box when remitted kilos are counted, so "C10" counts 10 kg per box and a code
        ''' with no digits counts 0.
        ''' </summary>
        Public Property Presentacion As String = ""
        Public Property Cajas As Decimal
        Public Property Precio As Decimal
        ''' <summary>
        ''' Guardar rejects negative pallets; Listar adds them up per remisión.
        ''' </summary>
        Public Property Tarimas As Decimal
        ''' <summary>
        ''' Recomputed by Guardar as Cajas * Precio rounded to 2 decimals with Math.Round's default
        ''' half-to-even rule: 3 boxes at 10.555 give 31.665, stored as 31.66. Any value sent in is
        ''' replaced.
        ''' </summary>
        Public Property Total As Decimal
    End Class

    ''' <summary>Cabecera de una venta: la cosecha (uno o varios lotes) que se
    ''' remite al cliente. Se liquida aparte.</summary>
    Public Class RemisionAgricolaDTO
        Public Property Id As Integer
        ''' <summary>
        ''' Left blank on a new remisión, Guardar assigns the next REM folio; it is trimmed and
        ''' upper-cased before the duplicate check.
        ''' </summary>
        Public Property Folio As String = ""
        Public Property ClienteId As Integer?
        Public Property Cliente As String = ""
        ''' <summary>
        ''' Null on insert becomes today's date; null on update keeps the stored date.
        ''' </summary>
        Public Property Fecha As Date?
        ''' <summary>
        ''' Guardar trims and upper-cases it and requires one of Monedas, so "usd " is saved as USD.
        ''' </summary>
        Public Property Moneda As String = "USD"
        ''' <summary>
        ''' Must be greater than zero; it is stored as sent and plays no part in the total.
        ''' </summary>
        Public Property TipoCambio As Decimal = 1D
        Public Property Factura As String = ""
        Public Property Adicional As String = ""
        Public Property Comentarios As String = ""
        ''' <summary>
        ''' Guardar always inserts a new remisión as ACTIVA whatever this property holds;
        ''' CambiarEstatus is the only path to FINALIZADA or CANCELADA.
        ''' </summary>
        Public Property Estatus As String = "ACTIVA"
        ''' <summary>
        ''' Set from the saving user on insert; on update it is filled only while the stored value
        ''' is empty.
        ''' </summary>
        Public Property Responsable As String = ""
        ''' <summary>
        ''' Sum of the line totals, in the remisión's own currency.
        ''' </summary>
        Public Property Total As Decimal
        ''' <summary>
        ''' Status of the linked settlement row, or empty when the remisión has none.
        ''' </summary>
        Public Property Liquidacion As String = ""
        Public Property Renglones As New List(Of RenglonRemisionDTO)
    End Class

    ''' <summary>Lote cerrado que se puede remitir. Las remisiones CANCELADAS
    ''' quedan afuera del consumo.</summary>
    Public Class LoteDisponibleDTO
        Public Property Id As Integer
        Public Property Folio As String = ""
        Public Property Fecha As Date?
        Public Property CodigoCultivo As String = ""
        Public Property ArticuloId As Integer?
        Public Property Producto As String = ""
        Public Property PesoNeto As Decimal
        ''' <summary>
        ''' Kilos already remitted from this lot, leaving out cancelled remisiones and the remisión
        ''' passed to LotesDisponibles.
        ''' </summary>
        Public Property Remitido As Decimal
        Public Property Ajustes As Decimal
        ''' <summary>
        ''' PesoNeto - Remitido + Ajustes: a lot of 1,000 kg with 400 kg remitted and +20 kg of
        ''' adjustments has 620 kg left.
        ''' </summary>
        Public Property PorRemitir As Decimal
    End Class

    ''' <summary>
    ''' Client option for the picker; Nombre falls back to the business name when the client has no
    ''' name.
    ''' </summary>
    Public Class OpcionRemisionDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
    End Class

    ''' <summary>
    ''' Everything the capture form needs in a single call.
    ''' </summary>
    Public Class CatalogosRemisionDTO
        Public Property Clientes As New List(Of OpcionRemisionDTO)
        ''' <summary>Presentaciones (C10, N25...) ya usadas: se ofrecen como sugerencia.</summary>
        Public Property Presentaciones As New List(Of String)
        ''' <summary>
        ''' A copy of the module's Monedas list.
        ''' </summary>
        Public Property Monedas As New List(Of String)
        ''' <summary>
        ''' Computed without the folio lock, so it is only a preview: if another remisión is saved
        ''' first, Guardar assigns a later folio.
        ''' </summary>
        Public Property SiguienteFolio As String = ""
    End Class

    Public Class EstatusRemisionRequest
        ''' <summary>
        ''' CambiarEstatus accepts FINALIZADA, ACTIVA or CANCELADA after trimming and upper-casing.
        ''' </summary>
        Public Property Estatus As String = ""
    End Class

    ''' <summary>Kilaje remitido por lote (renglones de remisiones no canceladas):
    ''' cajas por los kilos que indica la presentación.</summary>
    Public Const SqlRemitido As String =
        "COALESCE((SELECT sum(d.cajas * COALESCE(NULLIF(regexp_replace(d.unidad, '\D', '', 'g'), '')::numeric, 0))
  FROM agr_remisiones_det d JOIN agr_remisiones r ON r.id = d.remision_id WHERE d.lote_id = l.id AND r.estatus <> 'CANCELADA'{0}), 0)"

    ''' <summary>
    ''' Returns one row per remisión of the active company, newest first. The total is placed in
    ''' total_usd, total_cad or total_mxn by currency, with the other two NULL, so each column can
    ''' be summed without mixing currencies. A null bound turns off that side of the filter; both
    ''' bounds are inclusive and compare dates only.
    ''' </summary>
    Public Function Listar(Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT r.id, r.folio::text AS folio, r.fecha, COALESCE(c.nombre, c.razon_social, '') AS cliente, r.moneda, r.tipo_cambio,
  COALESCE(r.factura, '') AS factura, COALESCE((SELECT sum(d.cajas) FROM agr_remisiones_det d WHERE d.remision_id = r.id), 0) AS cajas,
  COALESCE((SELECT sum(d.tarimas) FROM agr_remisiones_det d WHERE d.remision_id = r.id), 0) AS tarimas,
  CASE WHEN r.moneda = 'USD' THEN r.total END AS total_usd, CASE WHEN r.moneda = 'CAD' THEN r.total END AS total_cad,
  CASE WHEN r.moneda = 'MXN' THEN r.total END AS total_mxn, r.estatus,
  COALESCE(li.estatus, '') AS liquidacion, COALESCE(r.responsable, '') AS responsable
FROM agr_remisiones r
LEFT JOIN cat_clientes c ON c.id = r.cliente_id
LEFT JOIN agr_liquidaciones li ON li.remision_id = r.id
WHERE r.empresa_id = @empresa AND (@desde::date IS NULL OR r.fecha >= @desde) AND (@hasta::date IS NULL OR r.fecha <= @hasta)
ORDER BY r.fecha DESC, r.folio DESC", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                ' The parameter is typed as Date so DBNull still carries a type for the
                ' @desde::date IS NULL test.
                cmd.Parameters.Add(New NpgsqlParameter("@desde", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(desde.HasValue, CType(desde.Value.Date, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@hasta", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(hasta.HasValue, CType(hasta.Value.Date, Object), DBNull.Value)})
                Dim dt As New DataTable
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Opens its own connection; throws InvalidOperationException when the id does not exist or
    ''' belongs to another company.
    ''' </summary>
    Public Function Obtener(id As Integer) As RemisionAgricolaDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Obtener(cn, Nothing, id)
        End Using
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and transaction, so Guardar and CambiarEstatus read back
    ''' their own uncommitted changes. The header reader is closed before the lines query runs,
    ''' because one Npgsql connection serves only one open reader at a time.
    ''' </summary>
    Private Function Obtener(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Integer) As RemisionAgricolaDTO
        Dim r As RemisionAgricolaDTO
        Using cmd As New NpgsqlCommand("SELECT r.id, r.folio::text, r.cliente_id, COALESCE(c.nombre, c.razon_social, ''), r.fecha, r.moneda, r.tipo_cambio, COALESCE(r.factura, ''),
  COALESCE(r.adicional, ''), COALESCE(r.comentarios, ''), r.estatus, COALESCE(r.responsable, ''), r.total, COALESCE(li.estatus, '')
FROM agr_remisiones r LEFT JOIN cat_clientes c ON c.id = r.cliente_id LEFT JOIN agr_liquidaciones li ON li.remision_id = r.id
WHERE r.id = @id AND r.empresa_id = @empresa", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Using rd = cmd.ExecuteReader
                ' Filtering by company as well as id makes a remisión from another company look
                ' missing.
                If Not rd.Read Then Throw New InvalidOperationException("No existe la remisión " & id & ".")
                r = New RemisionAgricolaDTO With {
                    .Id = rd.GetInt32(0),
                    .Folio = rd.GetString(1),
                    .ClienteId = If(rd.IsDBNull(2), CType(Nothing, Integer?), rd.GetInt32(2)),
                    .Cliente = rd.GetString(3),
                    .Fecha = If(rd.IsDBNull(4), CType(Nothing, Date?), rd.GetDateTime(4)),
                    .Moneda = rd.GetString(5),
                    .TipoCambio = rd.GetDecimal(6),
                    .Factura = rd.GetString(7),
                    .Adicional = rd.GetString(8),
                    .Comentarios = rd.GetString(9),
                    .Estatus = rd.GetString(10),
                    .Responsable = rd.GetString(11),
                    .Total = rd.GetDecimal(12),
                    .Liquidacion = rd.GetString(13)}
            End Using
        End Using
        ' Lot folio and crop code come from the current lot row when it still exists and otherwise
        ' from the copies saved on the line. Lines come back in the renglon order that Guardar
        ' numbers from 1.
        Using cmd As New NpgsqlCommand("SELECT d.lote_id, COALESCE(l.folio::text, d.lote_folio, ''), COALESCE(cc.codigo, d.lote_codigo, ''), d.articulo_id,
  COALESCE(a.nombre_corto, a.descripcion, ''), COALESCE(d.unidad, ''), d.cajas, d.precio, d.tarimas, d.total
FROM agr_remisiones_det d LEFT JOIN agr_lotes l ON l.id = d.lote_id LEFT JOIN agr_ciclos_cultivo cc ON cc.id = l.ciclo_id
LEFT JOIN cat_articulos a ON a.id = d.articulo_id WHERE d.remision_id = @id ORDER BY d.renglon", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            Using rd = cmd.ExecuteReader
                While rd.Read
                    r.Renglones.Add(New RenglonRemisionDTO With {
                        .LoteId = If(rd.IsDBNull(0), CType(Nothing, Integer?), rd.GetInt32(0)),
                        .LoteFolio = rd.GetString(1),
                        .CodigoCultivo = rd.GetString(2),
                        .ArticuloId = If(rd.IsDBNull(3), CType(Nothing, Integer?), rd.GetInt32(3)),
                        .Producto = rd.GetString(4),
                        .Presentacion = rd.GetString(5),
                        .Cajas = rd.GetDecimal(6),
                        .Precio = rd.GetDecimal(7),
                        .Tarimas = rd.GetDecimal(8),
                        .Total = rd.GetDecimal(9)})
                End While
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Combines active clients, the presentations this company has used and a folio preview. The
    ''' client query is not filtered by company.
    ''' </summary>
    Public Function Catalogos() As CatalogosRemisionDTO
        Dim r As New CatalogosRemisionDTO With {.Monedas = Monedas.ToList()}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, COALESCE(codigo, ''), COALESCE(nombre, razon_social, '') FROM cat_clientes WHERE activo ORDER BY 3", cn)
                Using rd = cmd.ExecuteReader
                    While rd.Read
                        r.Clientes.Add(New OpcionRemisionDTO With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2)})
                    End While
                End Using
            End Using
            ' Most-used presentation first, so the most common suggestion appears at the top.
            Using cmd As New NpgsqlCommand("SELECT d.unidad FROM agr_remisiones_det d JOIN agr_remisiones r ON r.id = d.remision_id WHERE r.empresa_id = @empresa AND COALESCE(d.unidad, '') <> ''
GROUP BY d.unidad ORDER BY count(*) DESC", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using rd = cmd.ExecuteReader
                    While rd.Read
                        r.Presentaciones.Add(rd.GetString(0))
                    End While
                End Using
            End Using
            ' No transaction and no lock are taken here, unlike in Guardar.
            r.SiguienteFolio = SiguienteFolio(cn, Nothing)
        End Using
        Return r
    End Function

    ''' <summary>El kilaje sale del lote cerrado; el precio se captura en la remisión.</summary>
    Public Function LotesDisponibles(Optional remisionId As Integer = 0, Optional todos As Boolean = False) As List(Of LoteDisponibleDTO)
        Dim r As New List(Of LoteDisponibleDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT * FROM (SELECT l.id, l.folio::text, l.fecha, COALESCE(cc.codigo, ''), l.articulo_id, COALESCE(a.nombre_corto, a.descripcion, ''), l.peso_neto,
  " & String.Format(SqlRemitido, " AND r.id <> @rem") & " AS remitido, " & String.Format("COALESCE((SELECT sum(aj.cantidad) FROM agr_ajustes_inventario aj WHERE aj.lote_id = l.id{0}), 0)", "") & " AS ajustes
FROM agr_lotes l LEFT JOIN agr_ciclos_cultivo cc ON cc.id = l.ciclo_id LEFT JOIN cat_articulos a ON a.id = l.articulo_id
WHERE l.empresa_id = @empresa AND l.estatus = 'CERRADA') x
WHERE @todos OR x.peso_neto - x.remitido + x.ajustes > 0
ORDER BY x.fecha DESC, 2 DESC", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                cmd.Parameters.AddWithValue("@rem", remisionId)
                cmd.Parameters.AddWithValue("@todos", todos)
                Using rd = cmd.ExecuteReader
                    While rd.Read
                        ' Remaining kilos are worked out again here from the three columns read,
                        ' by the same formula as the SQL filter.
                        Dim peso = rd.GetDecimal(6)
                        Dim remitido = rd.GetDecimal(7)
                        Dim ajustes = rd.GetDecimal(8)
                        r.Add(New LoteDisponibleDTO With {
                            .Id = rd.GetInt32(0),
                            .Folio = rd.GetString(1),
                            .Fecha = If(rd.IsDBNull(2), CType(Nothing, Date?), rd.GetDateTime(2)),
                            .CodigoCultivo = rd.GetString(3),
                            .ArticuloId = If(rd.IsDBNull(4), CType(Nothing, Integer?), rd.GetInt32(4)),
                            .Producto = rd.GetString(5),
                            .PesoNeto = peso,
                            .Remitido = remitido,
                            .Ajustes = ajustes,
                            .PorRemitir = peso - remitido + ajustes})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Looks only at folios made of REM followed by digits and takes the highest number plus one,
    ''' zero-padded to five digits: REM00041 gives REM00042, and no match gives REM00001. Hand-typed
    ''' folios such as "REM-7" do not take part.
    ''' </summary>
    Private Function SiguienteFolio(cn As NpgsqlConnection, tx As NpgsqlTransaction) As String
        Using cmd As New NpgsqlCommand("SELECT COALESCE(max(substring(folio::text FROM 4)::int), 0) + 1 FROM agr_remisiones WHERE empresa_id = @empresa AND folio::text ~ '^REM[0-9]+$'", cn, tx)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Return "REM" & CInt(cmd.ExecuteScalar).ToString("00000")
        End Using
    End Function

    ''' <summary>El total de la venta se calcula aquí, caja por precio.</summary>
    Public Function Guardar(r As RemisionAgricolaDTO, usuario As String) As RemisionAgricolaDTO
        ' All validation runs before any connection is opened.
        If r Is Nothing Then Throw New ArgumentException("Falta la remisión.")
        If r.ClienteId Is Nothing OrElse r.ClienteId <= 0 Then Throw New ArgumentException("Elige el cliente.")
        Dim moneda = If(r.Moneda, "").Trim().ToUpperInvariant()
        If Not Monedas.Contains(moneda) Then Throw New ArgumentException("La moneda es MXN, USD o CAD.")
        If r.TipoCambio <= 0 Then Throw New ArgumentException("El tipo de cambio debe ser mayor que cero.")
        ' A line with neither a lot nor boxes is an empty editor row and is dropped. A line with a
        ' lot but 0 boxes stays and fails the box check below.
        Dim renglones = If(r.Renglones, New List(Of RenglonRemisionDTO)).Where(Function(x) x.LoteId IsNot Nothing OrElse x.Cajas <> 0D).ToList()
        If renglones.Count = 0 Then Throw New ArgumentException("Agrega al menos una cosecha a la remisión.")
        For Each item In renglones
            If item.LoteId Is Nothing Then Throw New ArgumentException("Cada renglón lleva su cosecha (lote).")
            If item.Cajas <= 0 Then Throw New ArgumentException("La cosecha " & item.LoteFolio & " lleva cantidad de cajas mayor que cero.")
            If item.Precio < 0 OrElse item.Tarimas < 0 Then Throw New ArgumentException("Precio y tarimas no pueden ser negativos (" & item.LoteFolio & ").")
            If String.IsNullOrWhiteSpace(item.Presentacion) Then Throw New ArgumentException("Captura la presentación (C10, N25...) de " & item.LoteFolio & ".")
        Next
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Every later step shares this transaction, so any exception leaves the header and
            ' lines as they were.
            Using tx = cn.BeginTransaction
                ' El artículo lo trae cada lote.
                For Each item In renglones
                    ' Each lot is read again inside the transaction: it must belong to the active
                    ' company and be CERRADA at the moment of saving.
                    Using cmd As New NpgsqlCommand("SELECT l.folio::text, l.estatus, l.articulo_id, COALESCE(cc.codigo, '') FROM agr_lotes l LEFT JOIN agr_ciclos_cultivo cc ON cc.id = l.ciclo_id
WHERE l.id = @id AND l.empresa_id = @empresa", cn, tx)
                        cmd.Parameters.AddWithValue("@id", item.LoteId.Value)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        Using lote = cmd.ExecuteReader
                            If Not lote.Read Then Throw New ArgumentException("No existe la cosecha " & item.LoteId.Value & ".")
                            If lote.GetString(1) <> "CERRADA" Then Throw New ArgumentException("La cosecha " & lote.GetString(0) & " está " & lote.GetString(1) & ": solo se remite un lote cerrado (ciérralo primero).")
                            item.LoteFolio = lote.GetString(0)
                            item.ArticuloId = If(lote.IsDBNull(2), CType(Nothing, Integer?), lote.GetInt32(2))
                            item.CodigoCultivo = lote.GetString(3)
                        End Using
                    End Using
                    item.Presentacion = item.Presentacion.Trim().ToUpperInvariant()
                    item.Total = Math.Round(item.Cajas * item.Precio, 2)
                Next
                Dim total = renglones.Sum(Function(x) x.Total)
                Dim id = r.Id
                Dim folio = If(r.Folio, "").Trim().ToUpperInvariant()
                ' An Id of zero or less means a new remisión; anything else edits an existing one.
                If id <= 0 Then
                    ' A transaction-scoped advisory lock keyed by company makes concurrent new
                    ' saves wait for each other, so two users cannot both take the same next
                    ' folio. The lock is released at commit or rollback.
                    Using cmd As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext('agr_remisiones_folio_' || @empresa::text))", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        cmd.ExecuteNonQuery()
                    End Using
                    If folio = "" Then folio = SiguienteFolio(cn, tx)
                    ' Also catches a folio typed by hand; the error suggests the next free one.
                    Using cmd As New NpgsqlCommand("SELECT count(*) FROM agr_remisiones WHERE empresa_id = @empresa AND folio = @f", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        cmd.Parameters.AddWithValue("@f", folio)
                        If CLng(cmd.ExecuteScalar) > 0 Then Throw New ArgumentException("El folio " & folio & " ya existe; el siguiente libre es " & SiguienteFolio(cn, tx) & ".")
                    End Using
                    Using cmd As New NpgsqlCommand("INSERT INTO agr_remisiones (empresa_id, folio, cliente_id, fecha, moneda, tipo_cambio, total, factura, estatus, responsable, adicional, comentarios, origen)
VALUES (@empresa, @f, @cli, @fecha, @mon, @tc, @total, @fac, 'ACTIVA', @resp, @adi, @com, 'captura') RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        cmd.Parameters.AddWithValue("@f", folio)
                        cmd.Parameters.AddWithValue("@fecha", CType(If(r.Fecha, Date.Today).Date, Date))
                        ParametrosEncabezado(cmd, r, moneda, total, usuario)
                        id = CInt(cmd.ExecuteScalar)
                    End Using
                Else
                    ' FOR UPDATE locks the header against concurrent status changes, and only an
                    ' ACTIVA remisión may be edited.
                    Using cmd As New NpgsqlCommand("SELECT folio::text, estatus FROM agr_remisiones WHERE id = @id AND empresa_id = @empresa FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        Using rd = cmd.ExecuteReader
                            If Not rd.Read Then Throw New InvalidOperationException("No existe la remisión " & id & ".")
                            If rd.GetString(1) <> "ACTIVA" Then Throw New InvalidOperationException("La remisión " & rd.GetString(0) & " está " & rd.GetString(1) & ": solo una activa se edita.")
                        End Using
                    End Using
                    ' The folio is not changed on edit, even when the DTO carries a different one.
                    Using cmd As New NpgsqlCommand("UPDATE agr_remisiones SET cliente_id = @cli, fecha = COALESCE(@fecha, fecha), moneda = @mon, tipo_cambio = @tc, total = @total, factura = @fac,
  adicional = @adi, comentarios = @com, responsable = COALESCE(NULLIF(responsable, ''), @resp) WHERE id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.Parameters.Add(New NpgsqlParameter("@fecha", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(r.Fecha.HasValue, CType(r.Fecha.Value.Date, Object), DBNull.Value)})
                        ParametrosEncabezado(cmd, r, moneda, total, usuario)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Old lines are all deleted and rewritten from the list, so removed lines
                    ' disappear and renglon numbering starts again at 1.
                    Using cmd As New NpgsqlCommand("DELETE FROM agr_remisiones_det WHERE remision_id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' Renglon follows list order after blank rows were dropped, which is the order
                ' Obtener returns.
                Dim n = 0
                For Each item In renglones
                    n += 1
                    Using cmd As New NpgsqlCommand("INSERT INTO agr_remisiones_det (remision_id, renglon, lote_id, lote_folio, lote_codigo, articulo_id, unidad, cajas, precio, tarimas, total)
VALUES (@r, @n, @l, @lf, @lc, @a, @u, @c, @p, @t, @tot)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", id)
                        cmd.Parameters.AddWithValue("@n", n)
                        cmd.Parameters.AddWithValue("@l", item.LoteId.Value)
                        cmd.Parameters.AddWithValue("@lf", item.LoteFolio)
                        cmd.Parameters.AddWithValue("@lc", item.CodigoCultivo)
                        cmd.Parameters.AddWithValue("@a", If(item.ArticuloId Is Nothing, CType(DBNull.Value, Object), CType(item.ArticuloId.Value, Object)))
                        cmd.Parameters.AddWithValue("@u", item.Presentacion)
                        cmd.Parameters.AddWithValue("@c", item.Cajas)
                        cmd.Parameters.AddWithValue("@p", item.Precio)
                        cmd.Parameters.AddWithValue("@t", item.Tarimas)
                        cmd.Parameters.AddWithValue("@tot", item.Total)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' Reloaded before commit so the caller gets the saved state with the joined client
                ' name and settlement status.
                Dim res = Obtener(cn, tx, id)
                tx.Commit()
                Return res
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared by the insert and the update, which both use these parameter names. Blank Factura,
    ''' Adicional and Comentarios are stored as NULL and others are trimmed. ClienteId must have a
    ''' value, which Guardar checks first.
    ''' </summary>
    Private Sub ParametrosEncabezado(cmd As NpgsqlCommand, r As RemisionAgricolaDTO, moneda As String, total As Decimal, usuario As String)
        cmd.Parameters.AddWithValue("@cli", r.ClienteId.Value)
        cmd.Parameters.AddWithValue("@mon", moneda)
        cmd.Parameters.AddWithValue("@tc", r.TipoCambio)
        cmd.Parameters.AddWithValue("@total", total)
        cmd.Parameters.AddWithValue("@fac", If(Not String.IsNullOrWhiteSpace(r.Factura), CType(r.Factura.Trim(), Object), CType(DBNull.Value, Object)))
        cmd.Parameters.AddWithValue("@resp", If(usuario, ""))
        cmd.Parameters.AddWithValue("@adi", If(Not String.IsNullOrWhiteSpace(r.Adicional), CType(r.Adicional.Trim(), Object), CType(DBNull.Value, Object)))
        cmd.Parameters.AddWithValue("@com", If(Not String.IsNullOrWhiteSpace(r.Comentarios), CType(r.Comentarios.Trim(), Object), CType(DBNull.Value, Object)))
    End Sub

    ''' <summary>
    ''' Allowed moves: ACTIVA to FINALIZADA, which creates a PENDIENTE settlement; FINALIZADA back
    ''' to ACTIVA, only while that settlement is untouched, which deletes it; and anything not yet
    ''' cancelled to CANCELADA, unless the settlement is LIQUIDADA. No path leaves CANCELADA, and
    ''' asking for the current status is refused.
    ''' </summary>
    Public Function CambiarEstatus(id As Integer, estatus As String, usuario As String) As RemisionAgricolaDTO
        Dim e = If(estatus, "").Trim().ToUpperInvariant()
        If Not {"FINALIZADA", "ACTIVA", "CANCELADA"}.Contains(e) Then Throw New ArgumentException("Estatus no válido: " & estatus & ".")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction
                Dim folio = ""
                Dim estatusActual = ""
                Dim renglones = 0
                ' Locks the header row and counts its lines in the same query.
                Using cmd As New NpgsqlCommand("SELECT folio::text, estatus, (SELECT count(*) FROM agr_remisiones_det d WHERE d.remision_id = r.id)::int FROM agr_remisiones r WHERE id = @id AND empresa_id = @empresa FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    Using rd = cmd.ExecuteReader
                        If Not rd.Read Then Throw New InvalidOperationException("No existe la remisión " & id & ".")
                        folio = rd.GetString(0)
                        estatusActual = rd.GetString(1)
                        renglones = rd.GetInt32(2)
                    End Using
                End Using
                Dim liqId As Integer? = Nothing
                Dim liqEstatus = ""
                Dim movida = False
                ' The settlement row is locked too. The third column is true when any amount is
                ' non-zero or the settlement already has detail rows.
                Using cmd As New NpgsqlCommand("SELECT id, estatus, (venta_reportada <> 0 OR freight <> 0 OR ajuste <> 0 OR flete_nacional <> 0 OR aduana_nacional <> 0
  OR EXISTS (SELECT 1 FROM agr_liquidaciones_det d WHERE d.liquidacion_id = li.id)) FROM agr_liquidaciones li WHERE remision_id = @id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd = cmd.ExecuteReader
                        If rd.Read Then
                            liqId = rd.GetInt32(0)
                            liqEstatus = rd.GetString(1)
                            movida = rd.GetBoolean(2)
                        End If
                    End Using
                End Using
                Select Case e
                    Case "FINALIZADA"
                        ' Requiring ACTIVA means finalizing twice fails.
                        If estatusActual <> "ACTIVA" Then Throw New InvalidOperationException("La remisión " & folio & " está " & estatusActual & ": solo una activa se finaliza.")
                        If renglones = 0 Then Throw New InvalidOperationException("La remisión " & folio & " no tiene cosechas.")
                        ' Al finalizar nace la cabecera de su liquidación.
                        If liqId Is Nothing Then
                            Using cmd As New NpgsqlCommand("INSERT INTO agr_liquidaciones (remision_id, estatus, venta_reportada, freight, ajuste, flete_nacional, flete_nacional_moneda, aduana_nacional, aduana_nacional_moneda, origen)
VALUES (@id, 'PENDIENTE', 0, 0, 0, 0, 'MXN', 0, 'MXN', 'captura')", cn, tx)
                                cmd.Parameters.AddWithValue("@id", id)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    Case "ACTIVA"
                        ' A cancelled remisión cannot come back here.
                        If estatusActual <> "FINALIZADA" Then Throw New InvalidOperationException("Solo una remisión finalizada se reactiva (" & folio & " está " & estatusActual & ").")
                        If liqId IsNot Nothing Then
                            ' A PENDIENTE settlement with every amount at zero but a single detail
                            ' row still counts as used and blocks reactivation.
                            If liqEstatus <> "PENDIENTE" OrElse movida Then Throw New InvalidOperationException("La liquidación de " & folio & " ya tiene gastos o venta capturados (" & liqEstatus & "): no se reactiva.")
                        End If
                        If liqId IsNot Nothing Then
                            ' Deleted so the next finalize creates a fresh PENDIENTE settlement.
                            Using cmd As New NpgsqlCommand("DELETE FROM agr_liquidaciones WHERE id = @l", cn, tx)
                                cmd.Parameters.AddWithValue("@l", liqId.Value)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    Case "CANCELADA"
                        ' Cancelling works from both ACTIVA and FINALIZADA.
                        If estatusActual = "CANCELADA" Then Throw New InvalidOperationException("La remisión " & folio & " ya está cancelada.")
                        ' With no settlement liqEstatus is empty, so cancelling goes ahead.
                        If liqEstatus = "LIQUIDADA" Then Throw New InvalidOperationException("La remisión " & folio & " ya está LIQUIDADA: reabre primero su liquidación.")
                        If liqId IsNot Nothing Then
                            ' The settlement row is kept and marked CANCELADA instead of being
                            ' deleted.
                            Using cmd As New NpgsqlCommand("UPDATE agr_liquidaciones SET estatus = 'CANCELADA' WHERE id = @l", cn, tx)
                                cmd.Parameters.AddWithValue("@l", liqId.Value)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                End Select
                ' The status is written only after the branch checks pass; an exception before
                ' Commit leaves the transaction uncommitted, so nothing is stored.
                Using cmd As New NpgsqlCommand("UPDATE agr_remisiones SET estatus = @e WHERE id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@e", e)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                Dim r = Obtener(cn, tx, id)
                tx.Commit()
                Return r
            End Using
        End Using
    End Function

End Module

' Handles point-of-sale returns against a sale ticket. It looks up return vouchers and ticket
' lines, works out how much can still be refunded by each payment method, and records a return: a
' separate negative document, stock back in, cash out, credit applied and a posting entry. It can
' also cancel a return and undo each of those effects. It previews which cash drawer or treasury
' repository pays a cash refund, and lists tickets and returns for the screens.
' RegistrarDevolucion and CancelarDevolucion each run inside one transaction that locks the
' affected document rows, so one of them fails and rolls back whole.
Imports Npgsql

''' <summary>
''' Devoluciones de venta del punto de venta. Una devolucion es un documento aparte (VE0301)
''' que referencia al ticket original, con folio propio, regreso de inventario, poliza y,
''' segun la forma elegida, reembolso en efectivo, vale de devolucion, abono al saldo del
''' ticket o regreso al mismo medio con que se pago.
''' </summary>
Public Module DevolucionesPos

    ' Forma de pago con vale de devolucion.
    Public Const CodigoFormaVale As String = "VAL"

    ' Saldo vigente de un vale: su importe menos lo que ya se pago con el en documentos no cancelados.
    Private Const SqlDisponibleVale As String =
        "d.vale_importe - COALESCE((SELECT SUM(dp.importe) FROM ven_documentos_pagos dp " &
        "JOIN ven_documentos v ON v.id = dp.documento_id " &
        "WHERE dp.documento_vale_id = d.id AND v.estatus <> 'CANCELADO'), 0)"

    ' Tope del listado de vales disponibles cuando no se captura folio; los mas recientes primero.
    Public Const TopeValesDisponibles As Integer = 100

#Region "Vales, formas y renglones de devolucion"

    ''' <summary>
    ''' Busca los vales de devolucion por folio (con serie opcional antes del numero). Sin folio
    ''' devuelve los vales vigentes y con saldo, hasta un tope, los mas recientes primero.
    ''' </summary>
    Public Function BuscarVales(ByVal folio As String) As DataTable
        ' A null folio is treated as empty, then trimmed and upper-cased so the serie comparison
        ' below works regardless of case; an empty entry switches to the list of available
        ' vouchers.
        Dim cadena As String = (If(folio, "")).Trim.ToUpperInvariant
        If cadena = "" Then Return ValesDisponibles()
        Dim numero As Long
        ' Walks back from the end while the characters are digits, leaving sufijo at the first
        ' character of the trailing number. For example, "A-123" stops at index 2 and "B 45" stops
        ' at index 2.
        Dim sufijo As Integer = cadena.Length
        While sufijo > 0 AndAlso Char.IsDigit(cadena(sufijo - 1))
            sufijo -= 1
        End While
        Dim digitos As String = cadena.Substring(sufijo)
        ' The prefix before the number is the serie, with spaces and trailing hyphens removed:
        ' "A-123" gives serie "A" and number 123, "b 45" gives "B" and 45, and a bare "123" gives
        ' an empty serie that matches any serie.
        Dim serie As String = cadena.Substring(0, sufijo).Trim.TrimEnd("-"c).Trim
        ' Input with no trailing digits, such as "ABC", or a number too large for Long, returns a
        ' DataTable with no columns and no rows rather than an error, so callers must handle an
        ' empty schema.
        If digitos = "" OrElse Not Long.TryParse(digitos, numero) Then Return New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A search by folio returns every document that left a voucher (vale_importe > 0),
            ' including cancelled or expired ones, along with estatus and vence, so the caller can
            ' explain why a voucher cannot be used. The serie filter is skipped when the serie is
            ' empty and is otherwise compared upper-cased against the upper-cased column.
            Using cmd As New NpgsqlCommand("
SELECT d.id, COALESCE(d.serie,'') AS serie, d.folio, d.fecha, s.nombre AS sucursal, COALESCE(c.nombre,'') AS cliente,
       d.vale_importe AS importe, " & SqlDisponibleVale & " AS disponible, d.vale_vence AS vence, d.estatus
  FROM ven_documentos d
  JOIN sis_sucursales s ON s.id = d.sucursal_id
  LEFT JOIN cat_clientes c ON c.id = d.cliente_id
 WHERE d.folio = @n AND d.vale_importe > 0
   AND (@serie = '' OR upper(COALESCE(d.serie,'')) = @serie)
 ORDER BY d.fecha DESC", cn)
                cmd.Parameters.AddWithValue("@n", numero)
                cmd.Parameters.AddWithValue("@serie", serie)
                Dim tabla As New DataTable
                Using da As New NpgsqlDataAdapter(cmd) : da.Fill(tabla) : End Using
                Return tabla
            End Using
        End Using
    End Function

    ' Vales vigentes (no cancelados ni vencidos) y con saldo, hasta el tope.
    Private Function ValesDisponibles() As DataTable
        ' Runs when no folio is typed. It shows only usable vouchers: not cancelled, with no
        ' expiry date or an expiry of today or later, and with a positive remaining balance.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The inner query is wrapped so the computed disponible alias can be filtered in the
            ' outer WHERE. The 0.005 threshold drops rounding remainders; for example, a 500.00
            ' voucher with 499.998 already spent is left out. The row limit comes from
            ' TopeValesDisponibles.
            Using cmd As New NpgsqlCommand("
SELECT * FROM (
  SELECT d.id, COALESCE(d.serie,'') AS serie, d.folio, d.fecha, s.nombre AS sucursal, COALESCE(c.nombre,'') AS cliente,
         d.vale_importe AS importe, " & SqlDisponibleVale & " AS disponible, d.vale_vence AS vence, d.estatus
    FROM ven_documentos d
    JOIN sis_sucursales s ON s.id = d.sucursal_id
    LEFT JOIN cat_clientes c ON c.id = d.cliente_id
   WHERE d.vale_importe > 0 AND d.estatus <> 'CANCELADO'
     AND (d.vale_vence IS NULL OR d.vale_vence >= CURRENT_DATE)) x
 WHERE x.disponible > 0.005
 ORDER BY x.fecha DESC
 LIMIT " & TopeValesDisponibles, cn)
                Dim tabla As New DataTable
                Using da As New NpgsqlDataAdapter(cmd) : da.Fill(tabla) : End Using
                Return tabla
            End Using
        End Using
    End Function

    ''' <summary>Las formas con las que se puede devolver un ticket y sus topes: lo que aun
    ''' debe, el medio electronico con que mas se pago y cuanto queda por regresar por el,
    ''' y el maximo en efectivo.</summary>
    Public Function FormasParaTicket(ByVal documentoId As Long) As FormasDevolucionDTO
        ' MedioNombre starts empty so the caller can tell when no electronic payment method
        ' exists; in that case MedioMaximo keeps its default value.
        Dim dto As New FormasDevolucionDTO With {.MedioNombre = ""}
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Debe is the ticket's outstanding balance. A null saldo, or a missing ticket where
            ' ExecuteScalar returns Nothing, becomes 0.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(saldo,0) FROM ven_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                dto.Debe = Convert.ToDecimal(If(cmd.ExecuteScalar, 0D))
            End Using
            ' El medio con el que mas se pago (tarjeta o transferencia, no credito), menos lo
            ' que ya se regreso por ese medio en devoluciones no canceladas.
            Using cmd As New NpgsqlCommand("
SELECT fp.nombre, SUM(dp.importe) -
       COALESCE((SELECT -SUM(x.importe) FROM ven_documentos_pagos x JOIN ven_documentos dv ON dv.id=x.documento_id
                  WHERE dv.documento_referencia_id=@id AND dv.estatus<>'CANCELADO' AND dv.forma_devolucion='MEDIO'
                    AND x.forma_pago_id=dp.forma_pago_id),0)
  FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id
 WHERE dp.documento_id=@id AND fp.codigo NOT IN ('EFE','VAL') AND COALESCE(fp.es_credito,false)=false
 GROUP BY dp.forma_pago_id, fp.nombre ORDER BY 2 DESC LIMIT 1", cn)
                ' Finds the single electronic method with the largest remaining amount. Refunds by
                ' MEDIO are stored as negative payment rows, so -SUM turns them positive. For
                ' example, 700 paid by card with 100 already refunded to card gives 600. Cash,
                ' vouchers and credit methods are excluded.
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    ' No row means the ticket had no electronic payments. A negative remainder is
                    ' clamped to 0 so the screen never shows a negative cap.
                    If dr.Read Then
                        dto.MedioNombre = dr.GetString(0)
                        dto.MedioMaximo = Math.Max(0D, dr.GetDecimal(1))
                    End If
                End Using
            End Using
            ' Reuses the open connection with no transaction. A result of -1 means cash refunds
            ' have no cap for this ticket.
            dto.EfectivoMaximo = TopeEfectivo(cn, Nothing, documentoId)
        End Using
        Return dto
    End Function

    ''' <summary>Lo mas que se puede devolver en efectivo de un ticket: lo cobrado en efectivo
    ''' menos lo que ya se regreso en efectivo. Devuelve -1 (sin tope) si el ticket no se
    ''' cobro con tarjeta ni transferencia.</summary>
    Friend Function TopeEfectivo(cn As NpgsqlConnection, tx As NpgsqlTransaction, ByVal documentoId As Long) As Decimal
        ' Both sums start at 0 so a ticket with no payment rows counts as having no electronic
        ' payments and returns -1.
        Dim efectivoCobrado As Decimal = 0D, medioElectronico As Decimal = 0D
        ' One pass over the ticket's payments gives two totals: the cash total (code EFE) and the
        ' electronic total (anything other than cash, vouchers or credit).
        Using cmd As New NpgsqlCommand("
SELECT COALESCE(SUM(CASE WHEN fp.codigo='EFE' THEN dp.importe ELSE 0 END),0),
       COALESCE(SUM(CASE WHEN fp.codigo NOT IN ('EFE','VAL') AND COALESCE(fp.es_credito,false)=false THEN dp.importe ELSE 0 END),0)
  FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If dr.Read Then
                    efectivoCobrado = dr.GetDecimal(0)
                    medioElectronico = dr.GetDecimal(1)
                End If
            End Using
        End Using
        ' Without electronic payments, cash refunds are not limited, even by earlier cash returns.
        ' The 0.005 tolerance ignores sub-cent remainders.
        If medioElectronico <= 0.005D Then Return -1D
        Dim regresadoEnEfectivo As Decimal
        ' Return documents store a negative total, so -SUM gives the amount already paid back in
        ' cash. Only live returns whose forma_devolucion is EFECTIVO are counted; returns saved
        ' without a chosen form have a null forma_devolucion and are not subtracted.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(-SUM(total),0) FROM ven_documentos WHERE documento_referencia_id=@id AND estatus<>'CANCELADO' AND forma_devolucion='EFECTIVO'", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            regresadoEnEfectivo = Convert.ToDecimal(cmd.ExecuteScalar)
        End Using
        ' Example: 300 collected in cash and 100 already returned in cash gives a cap of 200. Any
        ' over-refund is clamped to 0 and the result is rounded to cents.
        Return Math.Max(0D, Math.Round(efectivoCobrado - regresadoEnEfectivo, 2))
    End Function

    ''' <summary>Bloquea el vale dentro de la transaccion y valida que exista, que no este
    ''' cancelado ni vencido y que su saldo alcance para el importe. Devuelve el folio del vale.</summary>
    Public Function ApartarVale(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                valeId As Long, ByVal importe As Decimal) As String
        ' The amount must be positive before any database work is done. Callers pass their own
        ' open transaction, and the lock taken below lasts until that transaction ends.
        If importe <= 0D Then Throw New InvalidOperationException("El pago con vale debe ser mayor a cero.")
        Dim folio As String, estatus As String, vence As Date?
        Dim importeOriginal As Decimal
        ' FOR UPDATE holds the voucher row, so a second transaction paying with the same voucher
        ' waits here until the first one commits or rolls back. Its balance check then includes
        ' the first payment.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(serie,''), folio, estatus, vale_importe, vale_vence FROM ven_documentos WHERE id=@id FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@id", valeId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read Then Throw New InvalidOperationException("Ese vale no existe.")
                ' The formatted serie and number go into every message below and are the value
                ' returned on success.
                folio = FolioDocumento.Formatear(dr.GetString(0), dr.GetInt64(1))
                estatus = dr.GetString(2)
                importeOriginal = dr.GetDecimal(3)
                vence = If(dr.IsDBNull(4), CType(Nothing, Date?), dr.GetDateTime(4))
            End Using
        End Using
        ' The checks run in this order: the document left no voucher, the voucher is cancelled,
        ' the voucher has expired. The first failing check ends the call with its message.
        If importeOriginal <= 0D Then Throw New InvalidOperationException($"La devolucion {folio} no dejo vale.")
        If estatus = "CANCELADO" Then Throw New InvalidOperationException($"El vale {folio} esta cancelado.")
        ' Only the date parts are compared, so a voucher whose expiry date is today can still be
        ' used; a null vence never expires.
        If vence.HasValue AndAlso vence.Value.Date < Date.Today Then Throw New InvalidOperationException($"El vale {folio} vencio el {vence.Value.ToString(FormatoPos.FormatoFecha)}.")

        Dim disponible As Decimal
        ' The remaining balance uses the same expression as the search lists: the voucher amount
        ' minus payments recorded with it in documents that are not cancelled.
        Using cmd As New NpgsqlCommand("SELECT " & SqlDisponibleVale &
            " FROM ven_documentos d WHERE d.id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", valeId)
            disponible = Convert.ToDecimal(cmd.ExecuteScalar)
        End Using
        ' A 0.005 tolerance absorbs rounding. With 100.00 available, 100.004 passes and 100.01 is
        ' rejected with both amounts in the message.
        If importe > disponible + 0.005D Then Throw New InvalidOperationException($"Al vale {folio} le quedan {disponible.ToString("N2")}; no alcanza para {importe.ToString("N2")}.")
        Return folio
    End Function

    ''' <summary>Renglones del ticket original con lo que aun se puede devolver de cada uno.</summary>
    Public Function ObtenerTicketParaDevolucion(ByVal documentoId As Long) As DataTable
        ' The disponible column (cantidad minus cantidad_devuelta) is the per-line maximum that
        ' RegistrarDevolucion enforces. Rows come in the ticket's line order, and each id is what
        ' LineaDevolucionDTO.DetalleId must carry.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim tabla As New DataTable
            Using da As New NpgsqlDataAdapter(
                "SELECT id, codigo_articulo, descripcion_articulo, cantidad, cantidad_devuelta, " &
                "(cantidad - cantidad_devuelta) disponible, precio_unitario, total_linea " &
                "FROM ven_documentos_detalle WHERE documento_id=@id ORDER BY renglon", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", documentoId)
                da.Fill(tabla)
            End Using
            Return tabla
        End Using
    End Function

    ''' <summary>
    ''' Devuelve los renglones elegidos del ticket original y genera la devolucion: un documento
    ''' VE0301 aparte, con folio propio, sus renglones en negativo, regreso de inventario,
    ''' salida de efectivo, abono al saldo del ticket si se pago a credito y su poliza.
    ''' </summary>
    Public Function RegistrarDevolucion(ByVal documentoOriginalId As Long,
                                        ByVal lineas As List(Of LineaDevolucionDTO),
                                        ByVal usuarioId As Integer,
                                        cajaSesionId As Long?,
                                        ByVal motivo As String,
                                        Optional forma As String = Nothing,
                                        Optional ByVal ordenRemotaUid As String = Nothing) As ResultadoDevolucionDTO
        ' Both preconditions are checked before a connection is opened; an empty line list or a
        ' blank reason is rejected at once.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("No hay renglones a devolver.")
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Captura el motivo de la devolucion.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Every step below shares this transaction. Any exception rolls back the whole return,
            ' including stock, cash and the folio taken for it.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' --- 1. Ticket original (bloqueado) ----------------------------------
                    Dim sucursalId As Integer, almacenId As Integer, clienteId As Integer?, monedaId As Integer
                    Dim totalOriginal As Decimal, estatusOriginal As String, folioOriginal As Long
                    Dim claseOriginalCodigo As String, cfdiUuid As String
                    Dim folioOriginalSerie As String
                    ' Locks the original ticket row so concurrent returns of the same ticket wait
                    ' for each other. A null warehouse reads as 0 and serves as the default for
                    ' lines that have none.
                    Using cmd As New NpgsqlCommand("SELECT d.sucursal_id, COALESCE(d.almacen_id,0), d.cliente_id, d.moneda_id, " &
                        "d.total, d.estatus, d.folio, td.codigo, d.cfdi_uuid, COALESCE(d.serie,'') " &
                        "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
                        "WHERE d.id=@id FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoOriginalId)
                        Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Ticket original no encontrado.")
                            sucursalId = dr.GetInt32(0) : almacenId = dr.GetInt32(1)
                            clienteId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2))
                            monedaId = dr.GetInt32(3) : totalOriginal = dr.GetDecimal(4)
                            estatusOriginal = dr.GetString(5) : folioOriginal = dr.GetInt64(6)
                            claseOriginalCodigo = dr.GetString(7)
                            cfdiUuid = If(dr.IsDBNull(8), Nothing, dr.GetString(8))
                            folioOriginalSerie = dr.GetString(9)
                        End Using
                    End Using
                    ' Cancelled tickets, and tickets with a zero or negative total, are refused. A
                    ' non-positive total would also break the proportional division by
                    ' totalOriginal further down.
                    If estatusOriginal = "CANCELADO" Then Throw New InvalidOperationException("El ticket ya esta cancelado, no se puede devolver.")
                    If totalOriginal <= 0 Then Throw New InvalidOperationException("El ticket no tiene un importe valido para devolver.")

                    ' El turno del reembolso, antes de sacar el folio.
                    cajaSesionId = TurnoDelReembolso(cn, tx, sucursalId, documentoOriginalId, usuarioId, cajaSesionId)

                    ' The formatted ticket folio appears in error messages, the return's
                    ' observations, the stock notes and the log.
                    Dim folioOriginalTexto = FolioDocumento.Formatear(folioOriginalSerie, folioOriginal)

                    ' The original document type decides the rules: returns against a global
                    ' invoice are refused, and its inventory flag decides whether stock moves.
                    Dim clase = MotorDocumentosPos.ObtenerTipoDocumento(cn, claseOriginalCodigo, tx)
                    If String.Equals(clase.Genero, "FACTURA_GLOBAL", StringComparison.OrdinalIgnoreCase) Then
                        Throw New InvalidOperationException("No se puede hacer una devolucion directa sobre una factura global -- haz la devolucion sobre el ticket original que la compone.")
                    End If
                    ' VE0301 is the document type given to the return. Its inventory effect is
                    ' checked before any write, and only when the original type affects stock.
                    Dim tipoNC = MotorDocumentosPos.ObtenerTipoDocumento(cn, "VE0301", tx)
                    If clase.AfectaInventario Then MotorDocumentosPos.ValidarEfectoInventario(tipoNC)

                    ' --- 2. Validar y calcular los renglones a devolver ------------------
                    Dim calculadas As New List(Of LineaCalculada)
                    ' Each requested line must have a positive quantity. Its detail row is locked
                    ' and must belong to this ticket, which stops a line from another document
                    ' from slipping in.
                    For Each l In lineas
                        If l.Cantidad <= 0 Then Throw New InvalidOperationException("La cantidad a devolver debe ser mayor a cero.")
                        Using cmd As New NpgsqlCommand(
                            "SELECT articulo_id, almacen_id, codigo_articulo, descripcion_articulo, cantidad, cantidad_devuelta, " &
                            "precio_unitario, costo_unitario, descuento_pct, impuesto_id, impuesto_importe, total_linea, unidad_id, " &
                            "impuesto2_id, impuesto2_importe, impuesto3_id, impuesto3_importe, impuesto4_id, impuesto4_importe, " &
                            "impuesto5_id, impuesto5_importe, impuesto_tasa, impuesto2_tasa, impuesto3_tasa, impuesto4_tasa, impuesto5_tasa, factor_conversion " &
                            "FROM ven_documentos_detalle WHERE id=@id AND documento_id=@doc FOR UPDATE", cn, tx)
                            cmd.Parameters.AddWithValue("@id", l.DetalleId)
                            cmd.Parameters.AddWithValue("@doc", documentoOriginalId)
                            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                                If Not dr.Read() Then Throw New InvalidOperationException($"El renglon {l.DetalleId} no pertenece a este ticket.")
                                ' The amount still available to return is the quantity sold minus
                                ' the quantity already returned. For example, with 10 sold and 4
                                ' returned, asking for 7 fails because only 6 are available.
                                Dim cantVendida = dr.GetDecimal(4), cantYa = dr.GetDecimal(5), disponible = cantVendida - cantYa
                                Dim desc As String = dr.GetString(3)
                                If l.Cantidad > disponible Then Throw New InvalidOperationException($"'{desc}' solo tiene {disponible.ToString("N3")} disponible para devolver (ya se devolvio {cantYa.ToString("N3")} de {cantVendida.ToString("N3")}).")
                                ' Amounts are scaled by the returned share of the quantity sold.
                                ' For example, returning 1 of 4 gives a factor of 0.25.
                                Dim factor As Decimal = l.Cantidad / cantVendida
                                Dim ivaVenta As Decimal = dr.GetDecimal(10) ' impuesto_importe
                                Dim i2v As Decimal = dr.GetDecimal(14), i3v As Decimal = dr.GetDecimal(16), i4v As Decimal = dr.GetDecimal(18), i5v As Decimal = dr.GetDecimal(20)
                                ' Each tax is scaled and rounded to 4 decimals. With factor 0.25,
                                ' a tax of 16.00 becomes 4.0000 and a line total of 116.00 becomes
                                ' 29.0000, so the net amount is 29 minus 4 = 25.
                                Dim ivaDev As Decimal = Math.Round(ivaVenta * factor, 4)
                                Dim i2d As Decimal = Math.Round(i2v * factor, 4), i3d As Decimal = Math.Round(i3v * factor, 4), i4d As Decimal = Math.Round(i4v * factor, 4), i5d As Decimal = Math.Round(i5v * factor, 4)
                                Dim impDev As Decimal = ivaDev + i2d + i3d + i4d + i5d
                                Dim totalDev As Decimal = Math.Round(dr.GetDecimal(11) * factor, 4) ' total_linea (con impuestos)
                                ' Importes e impuestos proporcionales a la cantidad devuelta.
                                calculadas.Add(New LineaCalculada With {
                            .DetalleOriginalId = l.DetalleId, .ArticuloId = dr.GetInt32(0),
                            .AlmacenId = If(dr.IsDBNull(1), almacenId, dr.GetInt32(1)), .CodigoArticulo = dr.GetString(2),
                            .DescripcionArticulo = desc, .CantidadDevuelta = l.Cantidad, .PrecioUnitario = dr.GetDecimal(6),
                            .CostoUnitario = dr.GetDecimal(7), .DescuentoPct = dr.GetDecimal(8),
                            .ImpuestoId = If(dr.IsDBNull(9), CType(Nothing, Integer?), dr.GetInt32(9)), .ImpuestoDevuelto = ivaDev,
                            .Impuesto2Id = If(dr.IsDBNull(13), CType(Nothing, Integer?), dr.GetInt32(13)), .Impuesto2Devuelto = i2d,
                            .Impuesto3Id = If(dr.IsDBNull(15), CType(Nothing, Integer?), dr.GetInt32(15)), .Impuesto3Devuelto = i3d,
                            .Impuesto4Id = If(dr.IsDBNull(17), CType(Nothing, Integer?), dr.GetInt32(17)), .Impuesto4Devuelto = i4d,
                            .Impuesto5Id = If(dr.IsDBNull(19), CType(Nothing, Integer?), dr.GetInt32(19)), .Impuesto5Devuelto = i5d,
                            .TotalLineaDevuelto = totalDev, .ImporteNetoDevuelto = totalDev - impDev, .UnidadId = If(dr.IsDBNull(12), CType(Nothing, Integer?), dr.GetInt32(12)),
                            .ImpuestoTasa = If(dr.IsDBNull(21), CType(Nothing, Decimal?), dr.GetDecimal(21)),
                            .Impuesto2Tasa = If(dr.IsDBNull(22), CType(Nothing, Decimal?), dr.GetDecimal(22)),
                            .Impuesto3Tasa = If(dr.IsDBNull(23), CType(Nothing, Decimal?), dr.GetDecimal(23)),
                            .Impuesto4Tasa = If(dr.IsDBNull(24), CType(Nothing, Decimal?), dr.GetDecimal(24)),
                            .Impuesto5Tasa = If(dr.IsDBNull(25), CType(Nothing, Decimal?), dr.GetDecimal(25)),
                            .FactorConversion = If(dr.IsDBNull(26), CType(Nothing, Decimal?), dr.GetDecimal(26))})
                            End Using
                        End Using
                    Next
                    ' The header totals are sums of the per-line returned amounts. The subtotal is
                    ' derived as total minus taxes, so the header stays consistent with the lines.
                    Dim total = calculadas.Sum(Function(c) c.TotalLineaDevuelto)
                    Dim impuestos = calculadas.Sum(Function(c) c.ImpuestoDevuelto + c.Impuesto2Devuelto + c.Impuesto3Devuelto + c.Impuesto4Devuelto + c.Impuesto5Devuelto)
                    Dim subtotal = total - impuestos

                    ' --- 3. Como se cobro el ticket original ------------------------------
                    ' Lo cobrado en efectivo y lo cobrado a credito; el resto son otros medios.
                    Dim pagosOriginalEfectivo As Decimal, pagosOriginalDiverso As Decimal  ' diverso = lo cobrado a credito
                    ' Sums the original ticket's cash payments (EFE) and credit payments
                    ' (es_credito). Any other method is worked out below as the remainder.
                    Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(CASE WHEN fp.codigo='EFE' THEN dp.importe ELSE 0 END),0), COALESCE(SUM(CASE WHEN fp.es_credito=true THEN dp.importe ELSE 0 END),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc", cn, tx)
                        cmd.Parameters.AddWithValue("@doc", documentoOriginalId)
                        Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                            If dr.Read() Then pagosOriginalEfectivo = dr.GetDecimal(0) : pagosOriginalDiverso = dr.GetDecimal(1)
                        End Using
                    End Using
                    ' Sin pagos registrados en un documento de credito que no pasa por caja: se vendio entero a credito.
                    If pagosOriginalEfectivo = 0D AndAlso pagosOriginalDiverso = 0D AndAlso clase.AfectaCxCCxP AndAlso Not clase.AfectaCaja Then
                        ' The whole ticket total is treated as credit so the proportional split
                        ' below sends the entire return to the credit balance.
                        pagosOriginalDiverso = totalOriginal
                    End If
                    ' Whatever was neither cash nor credit (cards, transfers, vouchers) is the
                    ' remainder, never below 0. Example: a total of 1000 with 600 in cash and 300
                    ' on credit leaves 100.
                    Dim diverso = Math.Max(0D, totalOriginal - pagosOriginalEfectivo - pagosOriginalDiverso)
                    ' The return total is split in the same proportions as the original payment.
                    ' With the example above and a return of 200: 120 in cash, 60 to credit and 20
                    ' to other methods.
                    Dim efectivoD = Math.Round(total * (pagosOriginalEfectivo / totalOriginal), 2)
                    Dim quedoEnCredito = Math.Round(total * (pagosOriginalDiverso / totalOriginal), 2)
                    Dim aCredito = Math.Round(total * (diverso / totalOriginal), 2)

                    ' La parte a credito se abona al saldo que aun debe el ticket original.
                    Dim saldoOriginal As Decimal = 0D
                    ' The outstanding balance is read only when part of the ticket was paid on
                    ' credit; otherwise it stays 0 and no credit is applied.
                    If pagosOriginalDiverso > 0 Then
                        Using cmd As New NpgsqlCommand("SELECT saldo FROM ven_documentos WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoOriginalId)
                            saldoOriginal = Convert.ToDecimal(cmd.ExecuteScalar)
                        End Using
                    End If
                    ' Credit can only reduce what the ticket still owes. With 60 due to credit and
                    ' a balance of 40, 40 is applied, 20 is left over, and the 20 from other
                    ' methods brings sinResolver to 40.
                    Dim aCreditoAplicado = Math.Min(quedoEnCredito, saldoOriginal)
                    Dim creditoSinAplicar = quedoEnCredito - aCreditoAplicado
                    Dim sinResolver = aCredito + creditoSinAplicar

                    ' --- 4. Forma elegida para regresar el dinero --------------------------
                    ' Con forma: primero se abona a lo que aun debe el ticket y el resto sale
                    ' en efectivo, en vale o al mismo medio con que se pago.
                    Dim bus = If(forma, "").Trim.ToUpperInvariant
                    ' These stay 0 when no form is chosen. The return then uses only the
                    ' proportional split above and reports any unrefunded part as sinResolver.
                    Dim montoVale As Decimal = 0D, montoMismoMedio As Decimal = 0D
                    Dim formaMedio As Integer = 0, topeMedio As Decimal = 0D
                    ' When a form is chosen, only EFECTIVO, VALE, SALDO and MEDIO are accepted;
                    ' anything else throws before any write.
                    If bus <> "" Then
                        If Not {"EFECTIVO", "VALE", "SALDO", "MEDIO"}.Contains(bus) Then Throw New InvalidOperationException($"Forma de devolucion desconocida: {bus}.")
                        ' The balance is read again, with null read as 0, because this path
                        ' applies to the balance no matter how the ticket was paid.
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(saldo,0) FROM ven_documentos WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoOriginalId)
                            saldoOriginal = Convert.ToDecimal(cmd.ExecuteScalar)
                        End Using
                        ' SALDO needs an outstanding balance above 0.005; otherwise the user is
                        ' sent to choose another form.
                        If bus = "SALDO" AndAlso saldoOriginal <= 0.005D Then Throw New InvalidOperationException($"El ticket {folioOriginalTexto} ya no debe nada: devuelve en efectivo, en vale o al mismo medio.")
                        ' The balance is always reduced first, up to the return total. For
                        ' example, a return of 200 against a balance of 50 applies 50 and leaves
                        ' 150 to be paid back in the chosen form.
                        aCreditoAplicado = Math.Round(Math.Min(total, Math.Max(0D, saldoOriginal)), 2)
                        Dim porOtraForma = Math.Round(total - aCreditoAplicado, 2)

                        ' The proportional results are discarded, so the chosen form takes the
                        ' whole remainder and nothing is left unresolved.
                        efectivoD = 0D : sinResolver = 0D

                        ' A cap of -1 means the ticket had no electronic payments, so any amount
                        ' may be paid in cash. Otherwise the remainder may not exceed cash
                        ' collected minus cash already returned.
                        If bus = "EFECTIVO" Then
                            ' En efectivo solo hasta lo que se cobro en efectivo, si tambien se pago con medio electronico.
                            Dim venta = TopeEfectivo(cn, tx, documentoOriginalId)
                            If venta >= 0D AndAlso porOtraForma > venta + 0.005D Then
                                Throw New InvalidOperationException($"El ticket {folioOriginalTexto} se cobro con tarjeta o transferencia: en efectivo solo se pueden devolver {venta.ToString("N2")}. Elige 'Al mismo medio' (se regresa en la terminal o el banco) o vale de cambio.")
                            End If
                            efectivoD = porOtraForma
                        ElseIf bus = "VALE" OrElse bus = "SALDO" Then
                            ' VALE and SALDO share this branch, so any part beyond the ticket's
                            ' balance becomes the voucher amount recorded on the return.
                            montoVale = porOtraForma
                        ElseIf bus = "MEDIO" Then
                            ' Uses the same calculation as FormasParaTicket but returns the
                            ' payment method id, so the refund goes back to the single electronic
                            ' method with the most left to refund.
                            Using cmd As New NpgsqlCommand("
SELECT dp.forma_pago_id, SUM(dp.importe) -
       COALESCE((SELECT -SUM(r.importe) FROM ven_documentos_pagos r JOIN ven_documentos dv ON dv.id=r.documento_id
                  WHERE dv.documento_referencia_id=@doc AND dv.estatus<>'CANCELADO' AND dv.forma_devolucion='MEDIO'
                    AND r.forma_pago_id=dp.forma_pago_id),0)
  FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id
 WHERE dp.documento_id=@doc AND fp.codigo NOT IN ('EFE','VAL') AND COALESCE(fp.es_credito,false)=false
 GROUP BY dp.forma_pago_id ORDER BY 2 DESC LIMIT 1", cn, tx)
                                cmd.Parameters.AddWithValue("@doc", documentoOriginalId)
                                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                                    If dr.Read Then
                                        formaMedio = dr.GetInt32(0) : topeMedio = dr.GetDecimal(1)
                                    End If
                                End Using
                            End Using
                            ' The check fails when no electronic method is found, when its
                            ' remainder is 0.005 or less, or when the amount to refund is larger
                            ' than that remainder.
                            If formaMedio = 0 OrElse topeMedio <= 0.005D Then Throw New InvalidOperationException($"El ticket {folioOriginalTexto} no se pago con tarjeta ni transferencia (o ya se regreso todo por ese medio): devuelve en efectivo o en vale.")
                            If porOtraForma > topeMedio + 0.005D Then Throw New InvalidOperationException($"Por tarjeta o transferencia solo se pueden regresar {topeMedio.ToString("N2")} de este ticket; devuelve menos o elige efectivo o vale.")
                            ' Stored as a positive amount here; it is written as a negative
                            ' payment row once the header exists.
                            montoMismoMedio = porOtraForma
                        End If
                    End If

                    ' --- 5. Encabezado de la devolucion -----------------------------------
                    Dim tipoDoc As Integer = tipoNC.Id
                    ' The turn chosen earlier is passed to the folio lookup; Item1 is written as
                    ' the serie and Item2 as the number.
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, tipoDoc, cajaSesionId)
                    Dim dev As Long
                    ' The return header holds the negated amounts, a saldo of 0 and estatus
                    ' LIQUIDADO, and points to the ticket through documento_referencia_id. The
                    ' chosen form and voucher fields are set in a separate update below.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, cliente_id," & _
                        " usuario_id, caja_sesion_id, moneda_id, documento_referencia_id, subtotal, descuento_total," & _
                        " impuesto_total, total, saldo, estatus, observaciones, orden_remota_uid)" & _
                        "VALUES (@tipo, @suc, @alm, @folio, @serie, @cli, @usr, @caja, @mon, @docRef, @sub, 0, @imp, @tot, 0, 'LIQUIDADO', @obs, CAST(@ou AS varchar))", cn, tx)
                        ' La orden remota que origino la devolucion, si la hay.
                        cmd.Parameters.AddWithValue("@ou", If(Not String.IsNullOrEmpty(ordenRemotaUid), DirectCast(ordenRemotaUid, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@tipo", tipoDoc) : cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenId) : cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1) : cmd.Parameters.AddWithValue("@cli", If(clienteId.HasValue, CType(clienteId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.Parameters.AddWithValue("@caja", If(cajaSesionId.HasValue, CType(cajaSesionId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@mon", monedaId) : cmd.Parameters.AddWithValue("@docRef", documentoOriginalId)
                        cmd.Parameters.AddWithValue("@sub", -subtotal) : cmd.Parameters.AddWithValue("@imp", -impuestos)
                        cmd.Parameters.AddWithValue("@tot", -total) : cmd.Parameters.AddWithValue("@obs", "Devolucion de " & folioOriginalTexto & ". Motivo: " & motivo)
                        ' The new document id is read from the same command and links every later
                        ' row: lines, payment, stock, cash, credit and posting.
                        cmd.ExecuteNonQuery() : dev = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Forma de devolucion, vale (con su vencimiento segun la sucursal) y pago al mismo medio.
                    If bus <> "" Then
                        ' A voucher expires after the branch's configured days counted from today.
                        ' With 0 days or a null setting, vale_vence stays NULL, and the voucher
                        ' queries treat that as never expiring.
                        Dim venceVale As Object = DBNull.Value
                        If montoVale > 0D Then
                            Using cmd As New NpgsqlCommand("SELECT COALESCE(vale_devolucion_dias,0) FROM sis_sucursales WHERE id=@s", cn, tx)
                                cmd.Parameters.AddWithValue("@s", sucursalId)
                                Dim diasVale As Integer = Convert.ToInt32(If(cmd.ExecuteScalar(), 0))
                                If diasVale > 0 Then
                                    venceVale = Date.Today.AddDays(diasVale)
                                End If
                            End Using
                        End If
                        ' The update runs only when a form was chosen. vale_importe is 0 unless
                        ' the voucher branch ran. The date parameter is typed explicitly because
                        ' its value may be DBNull.
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET forma_devolucion=@f, vale_importe=@v, vale_vence=@vence WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@f", bus)
                            cmd.Parameters.AddWithValue("@v", montoVale)
                            cmd.Parameters.Add(New NpgsqlParameter("@vence", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = venceVale})
                            cmd.Parameters.AddWithValue("@id", dev)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' The negative payment row records the refund to the electronic method;
                        ' the MEDIO queries subtract it later, which lowers the remaining amount
                        ' for the next return.
                        If montoMismoMedio > 0D Then
                            Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe, referencia) VALUES (@d,@f,@i,@r)", cn, tx)
                                cmd.Parameters.AddWithValue("@d", dev)
                                cmd.Parameters.AddWithValue("@f", formaMedio)
                                cmd.Parameters.AddWithValue("@i", -montoMismoMedio)
                                cmd.Parameters.AddWithValue("@r", "Devolucion de " & folioOriginalTexto)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    End If

                    ' --- 6. Renglones de la devolucion ------------------------------------
                    Dim numeroRenglon As Integer = 0
                    ' Return lines are numbered from 1. The quantity is stored positive while
                    ' amounts and taxes are negative, and detalle_referencia_id ties each line to
                    ' its source line so a cancellation can restore it.
                    For Each c In calculadas
                        numeroRenglon += 1
                        Using cmd As New NpgsqlCommand(
                            "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, descuento_pct, descuento_importe, impuesto_id, impuesto_importe, impuesto_tasa, impuesto2_id, impuesto2_importe, impuesto2_tasa, impuesto3_id, impuesto3_importe, impuesto3_tasa, impuesto4_id, impuesto4_importe, impuesto4_tasa, impuesto5_id, impuesto5_importe, impuesto5_tasa, importe_neto, total_linea, costo_unitario, detalle_referencia_id)" &
                            "VALUES (@doc,@ren,@art,@cod,@desc,@alm,@unidad,@factor,@cant,@precio,@dpct,0,@imp,@iimp,@itasa,@i2id,@i2imp,@i2tasa,@i3id,@i3imp,@i3tasa,@i4id,@i4imp,@i4tasa,@i5id,@i5imp,@i5tasa,@neto,@total,@costo,@ref)", cn, tx)
                            cmd.Parameters.AddWithValue("@doc", dev) : cmd.Parameters.AddWithValue("@ren", numeroRenglon)
                            cmd.Parameters.AddWithValue("@ref", c.DetalleOriginalId)
                            cmd.Parameters.AddWithValue("@art", c.ArticuloId) : cmd.Parameters.AddWithValue("@cod", c.CodigoArticulo)
                            cmd.Parameters.AddWithValue("@desc", c.DescripcionArticulo)
                            cmd.Parameters.AddWithValue("@alm", c.AlmacenId)
                            cmd.Parameters.AddWithValue("@unidad", If(c.UnidadId.HasValue, CType(c.UnidadId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@factor", If(c.FactorConversion.HasValue, CType(c.FactorConversion.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@cant", c.CantidadDevuelta)
                            cmd.Parameters.AddWithValue("@precio", c.PrecioUnitario) : cmd.Parameters.AddWithValue("@dpct", c.DescuentoPct)
                            cmd.Parameters.AddWithValue("@imp", If(c.ImpuestoId.HasValue, CType(c.ImpuestoId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@iimp", -c.ImpuestoDevuelto)
                            cmd.Parameters.AddWithValue("@itasa", If(c.ImpuestoTasa.HasValue, CType(c.ImpuestoTasa.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i2id", If(c.Impuesto2Id.HasValue, CType(c.Impuesto2Id.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i2imp", -c.Impuesto2Devuelto)
                            cmd.Parameters.AddWithValue("@i2tasa", If(c.Impuesto2Tasa.HasValue, CType(c.Impuesto2Tasa.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i3id", If(c.Impuesto3Id.HasValue, CType(c.Impuesto3Id.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i3imp", -c.Impuesto3Devuelto)
                            cmd.Parameters.AddWithValue("@i3tasa", If(c.Impuesto3Tasa.HasValue, CType(c.Impuesto3Tasa.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i4id", If(c.Impuesto4Id.HasValue, CType(c.Impuesto4Id.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i4imp", -c.Impuesto4Devuelto)
                            cmd.Parameters.AddWithValue("@i4tasa", If(c.Impuesto4Tasa.HasValue, CType(c.Impuesto4Tasa.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i5id", If(c.Impuesto5Id.HasValue, CType(c.Impuesto5Id.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@i5imp", -c.Impuesto5Devuelto)
                            cmd.Parameters.AddWithValue("@i5tasa", If(c.Impuesto5Tasa.HasValue, CType(c.Impuesto5Tasa.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@neto", -c.ImporteNetoDevuelto) : cmd.Parameters.AddWithValue("@total", -c.TotalLineaDevuelto)
                            ' El costo unitario del renglon original, en la unidad vendida.
                            cmd.Parameters.AddWithValue("@costo", c.CostoUnitario)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' The running returned quantity on the source line goes up. This is the
                        ' column both the availability check and ObtenerTicketParaDevolucion read.
                        Using cmd As New NpgsqlCommand(
                            "UPDATE ven_documentos_detalle SET cantidad_devuelta = cantidad_devuelta + @cant WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@cant", c.CantidadDevuelta) : cmd.Parameters.AddWithValue("@id", c.DetalleOriginalId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Inventario: entra la cantidad en unidad base con el costo del renglon original.
                        If clase.AfectaInventario Then
                            ' Stock moves in base units, so the quantity sold in the line's unit
                            ' is converted using the stored unit and conversion factor.
                            Dim qb = InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, c.ArticuloId, c.CantidadDevuelta, c.UnidadId, c.FactorConversion)

                            ' Costo por unidad base: el costo del renglon entre el factor de conversion.
                            Dim costoBase As Decimal = If(c.FactorConversion.GetValueOrDefault() > 0,
                        Math.Round(c.CostoUnitario / c.FactorConversion.Value, 4, MidpointRounding.AwayFromZero),
                        c.CostoUnitario)
                            ' Stock comes back in at the original line's cost per base unit. For
                            ' example, a box costing 120.00 with a factor of 12 enters at 10.0000
                            ' per unit; with no positive factor the line cost is used as is.
                            InventarioPos.RegistrarEntrada(cn, tx, c.ArticuloId, c.AlmacenId, qb, costoBase, "ENTRADA_DEVOLUCION", dev, Nothing, "Devolucion " & folioOriginalTexto & " - " & c.CodigoArticulo, usuarioId, c.UnidadId, c.CantidadDevuelta, False, Nothing)
                        End If
                    Next

                    ' --- 7. Efectivo, abono al credito y poliza -----------------------------
                    MotorDocumentosPos.AplicarEfectivoEnTurnoOCajaGerente(cn, tx, tipoNC, cajaSesionId, sucursalId, efectivoD,
                                                       dev, "DEVOLUCION_EFECTIVO", "EGRESO", "Devolucion " & folioOriginalTexto, usuarioId, "DEVOLUCION_EFECTIVO", 0)
                    ' Cash is paid out just before this through the turn or manager's cash box,
                    ' even when efectivoD is 0. Credit is applied only when some amount reduced
                    ' the ticket's balance.
                    If aCreditoAplicado > 0 Then
                        ' The return type must support receivables before the application row is
                        ' written.
                        MotorDocumentosPos.ValidarEfectoCxCCxP(tipoNC)
                        Using cmd As New NpgsqlCommand("INSERT INTO cxc_documentos_aplicaciones (documento_pago_id," &
                                                           " documento_cargo_id, importe_aplicado, usuario_id) VALUES (@pago,@cargo,@imp,@usr)", cn, tx)
                            ' The return is recorded as the payment and the ticket as the charge;
                            ' CancelarDevolucion looks the row up by this same pair.
                            cmd.Parameters.AddWithValue("@pago", dev) : cmd.Parameters.AddWithValue("@cargo", documentoOriginalId)
                            cmd.Parameters.AddWithValue("@imp", aCreditoAplicado) : cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Example: a balance of 50 with 50 applied gives 0, which is at most
                        ' 0.005, so the ticket becomes LIQUIDADO; a balance of 80 leaves 30 and
                        ' the ticket stays ABIERTO.
                        Dim saldoNuevo = saldoOriginal - aCreditoAplicado
                        Dim estOriginal = If(saldoNuevo <= 0.005D, "LIQUIDADO", "ABIERTO")
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo=@saldo, estatus=@est WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@saldo", Math.Max(0D, saldoNuevo))
                            cmd.Parameters.AddWithValue("@est", estOriginal)
                            cmd.Parameters.AddWithValue("@id", documentoOriginalId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' The accounting entry uses the negated return total under the VENTAS concept
                    ' in the DIARIO book.
                    MotorDocumentosPos.AplicarEfectoPoliza(cn, tx, tipoNC, dev, New Dictionary(Of String, Decimal) From {{"TOTAL", -total}}, "VENTAS", usuarioId, "DIARIO")
                    ' Both calls run inside the open transaction with the new return id, so a
                    ' failure in either one rolls back the whole return.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, dev)
                    HermanasCrucesPos.AlDevolver(cn, tx, dev, documentoOriginalId, False)
                    ' The cash source text is built only when cash was paid out, and before the
                    ' commit, so it reads the same turn the refund used.
                    Dim origenEfectivo As String =
                        If(efectivoD > 0D, DescribirOrigenEfectivo(cn, tx, sucursalId, documentoOriginalId, usuarioId, cajaSesionId), "")

                    ' Nothing is permanent until this commit. The log entry and the result below
                    ' come after it.
                    tx.Commit()

                    ' The return's own folio, formatted from the serie and number taken in step 5.
                    Dim folioNC = FolioDocumento.Formatear(folio.Item1, folio.Item2)
                    ' The log records each destination of the money; voucher, same-method and
                    ' unresolved amounts appear only when they are not zero.
                    Bitacora.RegistrarBitacora("DEVOLUCION", "documentos", dev,
                        "Devolucion de " & folioOriginalTexto & " (" & folioNC & "). Motivo: " & motivo &
                        ". Total " & total.ToString("N2") & ", efectivo " & efectivoD.ToString("N2") &
                        ", nota credito " & aCreditoAplicado.ToString("N2") &
                        If(montoVale > 0D, ", vale " & montoVale.ToString("N2"), "") &
                        If(montoMismoMedio > 0D, ", al mismo medio " & montoMismoMedio.ToString("N2"), "") &
                        If(sinResolver > 0.005D, ", sin resolver " & sinResolver.ToString("N2"), ""))
                    ' RequiereNotaCredito is true when the original ticket carries a CFDI UUID,
                    ' meaning a credit note has to be stamped separately.
                    Return New ResultadoDevolucionDTO With {.DocumentoDevolucionId = dev, .FolioTexto = folioNC,
                    .TotalDevuelto = total, .MontoEfectivoDevuelto = efectivoD, .DondeSalioElDinero = origenEfectivo,
                    .MontoNotaCredito = aCreditoAplicado, .MontoVale = montoVale,
                    .MontoMismoMedio = montoMismoMedio,
                    .Forma = bus, .MontoSinResolver = sinResolver,
                    .RequiereNotaCredito = Not String.IsNullOrWhiteSpace(cfdiUuid)}
                Catch
                    ' Any failure undoes everything written in this call, then the same exception
                    ' is passed to the caller.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Cancela una devolucion completa: genera su documento de cancelacion, saca del inventario
    ''' lo que habia entrado, regresa las cantidades devueltas al ticket original, reingresa el
    ''' efectivo y revierte el abono al saldo del original.
    ''' </summary>
    Public Function CancelarDevolucion(ByVal documentoDevolucionId As Long, ByVal usuarioId As Integer,
                                   ByVal motivo As String, cajaSesionId As Long?) As Long
        ' A blank reason is refused before a connection is opened.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Captura el motivo de la cancelacion.")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim estatus As String, claseCodigo As String, ventaId As Long?, sucursalId As Integer, almacenId As Integer
                    Dim folio As Long, serie As String, total As Decimal, cfdiUuid As String, cfdiEstatus As String,
                        turnoDevolucion As Long?
                    ' FOR UPDATE OF d locks only the return document row, not the joined type row,
                    ' so other returns of the same type are not blocked.
                    Using cmd As New NpgsqlCommand("SELECT d.estatus, td.codigo, d.documento_referencia_id, d.sucursal_id, " &
                        "COALESCE(d.almacen_id,0), d.folio, COALESCE(d.serie,''), d.total, d.cfdi_uuid, d.cfdi_estatus, d.caja_sesion_id " &
                        "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
                        "WHERE d.id=@id FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoDevolucionId)
                        Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Devolucion no encontrada.")
                            estatus = dr.GetString(0) : claseCodigo = dr.GetString(1)
                            ventaId = If(dr.IsDBNull(2), CType(Nothing, Long?), dr.GetInt64(2))
                            sucursalId = dr.GetInt32(3) : almacenId = dr.GetInt32(4) : folio = dr.GetInt64(5)
                            serie = dr.GetString(6) : total = dr.GetDecimal(7)
                            cfdiUuid = If(dr.IsDBNull(8), Nothing, dr.GetString(8))
                            cfdiEstatus = If(dr.IsDBNull(9), Nothing, dr.GetString(9))
                            ' The turn column is read through GetValue and Convert so it works
                            ' whether the column is int or bigint.
                            turnoDevolucion = If(dr.IsDBNull(10), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(10)))
                        End Using
                    End Using
                    Dim folioTexto = FolioDocumento.Formatear(serie, folio)
                    ' The checks run in this order: not a return, already cancelled, no source
                    ' sale, no permission, stamped credit note not cancelled. A stamped note must
                    ' be cancelled first.
                    If Not String.Equals(claseCodigo, "VE0301", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException($"El documento {folioTexto} no es una devolucion de venta.")
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException($"La devolucion {folioTexto} ya estaba cancelada.")
                    If Not ventaId.HasValue Then Throw New InvalidOperationException($"La devolucion {folioTexto} no dice de que venta salio.")
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "posCancelarDevolucion") Then Throw New InvalidOperationException("No tienes permiso para cancelar devoluciones.")
                    If Not String.IsNullOrWhiteSpace(cfdiUuid) AndAlso cfdiEstatus <> "CANCELADO" Then
                        Throw New InvalidOperationException($"La devolucion {folioTexto} tiene su nota de credito timbrada (UUID {cfdiUuid}): cancelala primero ante el SAT.")
                    End If

                    ' No se cancela mientras otros documentos vivos dependan de ella.
                    MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoDevolucionId)

                    ' El tipo del documento original (bloqueado).
                    Dim claseOriginalCodigo As String
                    ' Locks the source sale's row, since its line quantities and balance will
                    ' change. A sale that is gone ends the cancellation.
                    Using cmd As New NpgsqlCommand("SELECT td.codigo FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@v FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@v", ventaId.Value)
                        Dim co = cmd.ExecuteScalar()
                        If co Is Nothing OrElse IsDBNull(co) Then Throw New InvalidOperationException("La venta de la devolucion ya no existe.")
                        claseOriginalCodigo = co.ToString()
                    End Using
                    ' The original sale's type decides whether stock is reversed; VS0301 is the
                    ' type given to the cancellation document and governs its effects.
                    Dim clase = MotorDocumentosPos.ObtenerTipoDocumento(cn, claseOriginalCodigo, tx)
                    Dim tipoNC = MotorDocumentosPos.ObtenerTipoDocumento(cn, "VS0301", tx)

                    ' Lines are read before any change. The return's warehouse fills in lines that
                    ' have none.
                    Dim renglones = RenglonesDeDevolucion(cn, tx, documentoDevolucionId, almacenId)

                    ' Efectivo que salio de la caja por la devolucion.
                    Dim efectivoARegresar As Decimal
                    ' Cash paid out through a turn is found from the return's EGRESO movements of
                    ' type DEVOLUCION_EFECTIVO.
                    Using cmd As New NpgsqlCommand(
                        "SELECT COALESCE(SUM(importe),0) FROM ven_caja_movimientos " &
                        "WHERE documento_id=@dev AND naturaleza='EGRESO' AND tipo_movimiento='DEVOLUCION_EFECTIVO'", cn, tx)
                        cmd.Parameters.AddWithValue("@dev", documentoDevolucionId)
                        efectivoARegresar = Convert.ToDecimal(cmd.ExecuteScalar)
                    End Using
                    ' Efectivo que salio de un repositorio de tesoreria (sin turno) y el repositorio.
                    Dim movimientoTurnoAnterior As Integer = 0
                    Dim tesoreriaARegresar As Decimal = 0D
                    ' Cash paid from a treasury repository is summed the same way. MIN picks one
                    ' repository id to send the money back to, and 0 means none.
                    Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(importe),0), COALESCE(MIN(repositorio_id),0) FROM tes_movimientos_tesoreria " &
                                                   "WHERE documento_id=@dev AND naturaleza='EGRESO' AND tipo_movimiento='DEVOLUCION_EFECTIVO'", cn, tx)
                        cmd.Parameters.AddWithValue("@dev", documentoDevolucionId)
                        Using dr = cmd.ExecuteReader()
                            ' An aggregate query without GROUP BY always returns one row, so Read
                            ' is not checked.
                            dr.Read()
                            tesoreriaARegresar = Convert.ToDecimal(dr(0))
                            movimientoTurnoAnterior = Convert.ToInt32(dr(1))
                        End Using
                    End Using

                    ' El turno abierto al que regresa el efectivo de la caja.
                    Dim cajaCancelacion As Long? = Nothing
                    ' Cash can only go back into an open turn. The caller's turn is preferred,
                    ' then the return's own turn; if neither gives an open session, the
                    ' cancellation stops with an explanation.
                    If efectivoARegresar > 0D Then
                        cajaCancelacion = CajaPos.SesionAbiertaParaMovimiento(cn, tx, If(cajaSesionId, turnoDevolucion), sucursalId, usuarioId)
                        If Not cajaCancelacion.HasValue Then
                            Throw New InvalidOperationException($"La devolucion {folioTexto} reembolso ${efectivoARegresar.ToString("N2")} en efectivo: para cancelarla hace falta tener una caja abierta, que es a donde regresa ese dinero. Un turno cerrado ya no mueve dinero.")
                        End If
                    End If

                    ' El documento de cancelacion, con los importes de la devolucion en sentido contrario.
                    Dim folioC = DocumentosPos.ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, tipoNC.Id, cajaCancelacion)
                    Dim cancel As Long
                    ' The header is copied from the return itself and refers to the return, not
                    ' the sale. Negating the return's negative amounts makes the cancellation's
                    ' amounts positive.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, cliente_id, usuario_id, caja_sesion_id, moneda_id, documento_referencia_id, subtotal, descuento_total, impuesto_total, total, saldo, estatus, observaciones) " &
                        "SELECT @tipo, sucursal_id, almacen_id, @folio, @serie, cliente_id, @usr, @caja, moneda_id, id, -subtotal, -descuento_total, -impuesto_total, -total, 0, 'LIQUIDADO', @obs " &
                        "FROM ven_documentos WHERE id=@dev", cn, tx)
                        cmd.Parameters.AddWithValue("@tipo", tipoNC.Id) : cmd.Parameters.AddWithValue("@folio", folioC.Item2)
                        cmd.Parameters.AddWithValue("@serie", folioC.Item1) : cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@caja", If(cajaCancelacion.HasValue, CType(cajaCancelacion.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@obs", "Cancelacion de la devolucion " & folioTexto & ". Motivo: " & motivo)
                        cmd.Parameters.AddWithValue("@dev", documentoDevolucionId) : cmd.ExecuteNonQuery() : cancel = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Inventario: sale lo que habia entrado con la devolucion.
                    If clase.AfectaInventario AndAlso renglones.Count > 0 Then
                        ' Stock goes back out in base units only when the original sale's type
                        ' affects stock and the return has lines.
                        MotorDocumentosPos.ValidarEfectoInventario(tipoNC)
                        For Each ln In renglones
                            Dim qb = InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, ln.ArticuloId, ln.Cantidad, ln.UnidadId, ln.Factor)
                            ' Each line leaves the warehouse it entered, with the same unit and
                            ' quantity recorded on the return line.
                            InventarioPos.RegistrarSalida(cn, tx, ln.ArticuloId, ln.AlmacenId, qb, "CANCELACION_DEVOLUCION",
                                              cancel, Nothing, "Cancelacion devolucion " & folioTexto & " - " & ln.Codigo, usuarioId, ln.UnidadId, ln.Cantidad, False, Nothing, False)
                        Next
                    End If

                    ' Las cantidades devueltas se restan de los renglones del original.
                    For Each ln In renglones
                        ' Restores the returnable quantity on the sale, by the referenced line
                        ' when possible.
                        RestarDevueltoDelOriginal(cn, tx, ventaId.Value, ln)
                    Next
                    ' Puts the drawer cash back into the open turn found above. When no cash came
                    ' from a drawer, the amount is 0 and the turn may be Nothing.
                    MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tipoNC, cajaCancelacion, efectivoARegresar,
                                             cancel, "CANCELACION_DEVOLUCION", "INGRESO", "Cancelacion devolucion " & folioTexto, usuarioId, False, Nothing)
                    ' El efectivo que salio de tesoreria regresa a ese mismo repositorio.
                    If tesoreriaARegresar > 0D Then
                        ' Treasury cash is returned to the repository found earlier. The total is
                        ' added in so the log shows all the money that came back.
                        MotorDocumentosPos.AplicarEfectivoEnTurnoOCajaGerente(cn, tx, tipoNC, Nothing, sucursalId, tesoreriaARegresar,
                                                           cancel, "CANCELACION_DEVOLUCION", "INGRESO", "Cancelacion devolucion " & folioTexto, usuarioId,
                                                           "REVERSO_DEVOLUCION_EFECTIVO", movimientoTurnoAnterior)
                        efectivoARegresar += tesoreriaARegresar
                    End If

                    ' Se revierte el abono de la devolucion al saldo del original.
                    Dim pagoReversaTotal As Decimal = 0D
                    ' Locks and sums every application of this return against the sale, so the
                    ' whole reduction of the balance can be reversed.
                    Using cmd As New NpgsqlCommand("SELECT importe_aplicado FROM cxc_documentos_aplicaciones WHERE documento_pago_id=@dev AND documento_cargo_id=@v FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@dev", documentoDevolucionId) : cmd.Parameters.AddWithValue("@v", ventaId.Value)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read() : pagoReversaTotal += dr.GetDecimal(0) : End While
                        End Using
                    End Using
                    If pagoReversaTotal > 0 Then
                        ' The applications are deleted and the sale's balance goes back up by the
                        ' same amount. The sale is reopened as ABIERTO whatever its balance was
                        ' before.
                        Using cmd As New NpgsqlCommand("DELETE FROM cxc_documentos_aplicaciones WHERE documento_pago_id=@dev AND documento_cargo_id=@v", cn, tx)
                            cmd.Parameters.AddWithValue("@dev", documentoDevolucionId) : cmd.Parameters.AddWithValue("@v", ventaId.Value) : cmd.ExecuteNonQuery()
                        End Using
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo = saldo + @imp, estatus='ABIERTO' WHERE id=@v", cn, tx)
                            cmd.Parameters.AddWithValue("@imp", pagoReversaTotal) : cmd.Parameters.AddWithValue("@v", ventaId.Value) : cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' The return's total is negative, so -total posts a positive amount, the
                    ' reverse of the entry made when the return was recorded.
                    MotorDocumentosPos.AplicarEfectoPoliza(cn, tx, tipoNC, cancel, New Dictionary(Of String, Decimal) From {{"TOTAL", -total}}, "VENTAS", usuarioId, "DIARIO")
                    ' The status change is the last write and must affect exactly one row;
                    ' otherwise the cancellation throws and everything above is rolled back.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@dev AND estatus<>'CANCELADO'", cn, tx)
                        cmd.Parameters.AddWithValue("@dev", documentoDevolucionId)
                        If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException($"La devolucion {folioTexto} ya la cancelo alguien mas.")
                    End Using
                    ' The collection ledger is rebuilt for the sale, whose balance and
                    ' applications may have changed.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, ventaId.Value)
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR_DEVOLUCION", "documentos", documentoDevolucionId,
                        "Devolucion " & folioTexto & " cancelada. Efectivo regresado " & efectivoARegresar.ToString("N2") & ", nota de credito revertida " & pagoReversaTotal.ToString("N2") & ". Motivo: " & motivo)
                    ' Returns the id of the cancellation document; the log entry is written after
                    ' the commit.
                    Return cancel
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Holds each line's data between the validation in step 2 and the inserts in step 6. Returned
    ''' amounts are kept positive and negated when written; the ids, rates, unit and factor are
    ''' copied from the source line.
    ''' </summary>
    Private Class LineaCalculada
        Public Property DetalleOriginalId As Long
        Public Property ArticuloId As Integer
        Public Property AlmacenId As Integer
        Public Property CodigoArticulo As String
        Public Property DescripcionArticulo As String
        Public Property CantidadDevuelta As Decimal
        Public Property PrecioUnitario As Decimal
        Public Property CostoUnitario As Decimal
        Public Property ImpuestoId As Integer?
        Public Property Impuesto2Id As Integer?
        Public Property Impuesto3Id As Integer?
        Public Property Impuesto4Id As Integer?
        Public Property Impuesto5Id As Integer?
        Public Property DescuentoPct As Decimal
        Public Property ImporteNetoDevuelto As Decimal
        Public Property ImpuestoDevuelto As Decimal
        Public Property Impuesto2Devuelto As Decimal
        Public Property Impuesto3Devuelto As Decimal
        Public Property Impuesto4Devuelto As Decimal
        Public Property Impuesto5Devuelto As Decimal
        Public Property ImpuestoTasa As Decimal?
        Public Property Impuesto2Tasa As Decimal?
        Public Property Impuesto3Tasa As Decimal?
        Public Property Impuesto4Tasa As Decimal?
        Public Property Impuesto5Tasa As Decimal?
        Public Property TotalLineaDevuelto As Decimal
        Public Property UnidadId As Integer?
        Public Property FactorConversion As Decimal?
    End Class

    ''' <summary>Un renglon de una devolucion, para revertirlo al cancelarla.</summary>
    Friend Class RenglonDevuelto
        ''' <summary>
        ''' Holds the fields of a return line needed to reverse it: the stock exit, the unit
        ''' conversion and the restore of quantity on the sale.
        ''' </summary>
        Public Property ArticuloId As Integer
        Public Property AlmacenId As Integer
        Public Property Codigo As String
        Public Property Cantidad As Decimal
        Public Property CostoUnitario As Decimal
        Public Property UnidadId As Integer?
        Public Property Factor As Decimal?
        ' El renglon del documento original al que corresponde, si se guardo.
        Public Property DetalleReferenciaId As Long?
    End Class

    ''' <summary>Los renglones de un documento de devolucion, solo lectura.</summary>
    Friend Function RenglonesDeDevolucion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                   ByVal documentoDevolucionId As Long, ByVal almacenDefault As Integer) As List(Of RenglonDevuelto)
        ' Reads within the caller's transaction and changes nothing; lines come in the return's
        ' line order.
        Dim renglones As New List(Of RenglonDevuelto)
        Using cmd As New NpgsqlCommand(
            "SELECT articulo_id, almacen_id, codigo_articulo, cantidad, costo_unitario, unidad_id, factor_conversion, detalle_referencia_id " &
            "FROM ven_documentos_detalle WHERE documento_id=@dev ORDER BY renglon", cn, tx)
            cmd.Parameters.AddWithValue("@dev", documentoDevolucionId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    renglones.Add(New RenglonDevuelto With {
                        .ArticuloId = dr.GetInt32(0),
                        .AlmacenId = If(dr.IsDBNull(1), almacenDefault, dr.GetInt32(1)),
                        .Codigo = dr.GetString(2), .Cantidad = dr.GetDecimal(3),
                        .CostoUnitario = dr.GetDecimal(4),
                        .UnidadId = If(dr.IsDBNull(5), CType(Nothing, Integer?), dr.GetInt32(5)),
                        .Factor = If(dr.IsDBNull(6), CType(Nothing, Decimal?), dr.GetDecimal(6)),
                        .DetalleReferenciaId = If(dr.IsDBNull(7), CType(Nothing, Long?), dr.GetInt64(7))})
                End While
            End Using
        End Using
        Return renglones
    End Function

    ''' <summary>Resta la cantidad de un renglon de devolucion de lo devuelto en el ticket
    ''' original: por su renglon de referencia o, si no lo hay, por articulo y unidad.</summary>
    Friend Sub RestarDevueltoDelOriginal(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                  ByVal documentoOriginalId As Long, ByVal r As RenglonDevuelto)
        ' Directo al renglon original referenciado.
        If r.DetalleReferenciaId.HasValue Then
            ' Subtracts from the referenced line and never goes below 0. If no line with that id
            ' belongs to the sale, the code falls through to the match by article and unit.
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos_detalle SET cantidad_devuelta = " &
                "GREATEST(0, cantidad_devuelta - @c) WHERE id=@ref AND documento_id=@doc", cn, tx)
                cmd.Parameters.AddWithValue("@c", r.Cantidad)
                cmd.Parameters.AddWithValue("@ref", r.DetalleReferenciaId.Value)
                cmd.Parameters.AddWithValue("@doc", documentoOriginalId)
                If cmd.ExecuteNonQuery() = 1 Then Return
            End Using
        End If

        ' Sin referencia: se reparte entre los renglones del mismo articulo y unidad, en orden.
        Dim porRestar = r.Cantidad
        ' Only lines with the same article, the same unit (null matching null) and something
        ' already returned can take the subtraction; they are locked in line order.
        Dim candidatos As New List(Of (Id As Long, YaDevuelta As Decimal))
        Using cmd As New NpgsqlCommand("SELECT id, cantidad_devuelta FROM ven_documentos_detalle " &
            "WHERE documento_id=@doc AND articulo_id=@a AND unidad_id IS NOT DISTINCT FROM @u AND cantidad_devuelta > 0 ORDER BY renglon FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@doc", documentoOriginalId)
            cmd.Parameters.AddWithValue("@a", r.ArticuloId)
            ' The parameter is typed as Integer so IS NOT DISTINCT FROM works when the unit is
            ' DBNull.
            cmd.Parameters.Add("@u", NpgsqlTypes.NpgsqlDbType.Integer).Value =
                If(r.UnidadId.HasValue, CType(r.UnidadId.Value, Object), DBNull.Value)
            Using dr = cmd.ExecuteReader()
                While dr.Read() : candidatos.Add((dr.GetInt64(0), dr.GetDecimal(1))) : End While
            End Using
        End Using
        ' Spreads the quantity in line order. For example, 5 to remove over lines holding 3 and 4
        ' takes 3 from the first and 2 from the second.
        For Each c In candidatos
            If porRestar <= 0 Then Exit For
            Dim sacar = Math.Min(porRestar, c.YaDevuelta)
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos_detalle SET cantidad_devuelta = " &
                "cantidad_devuelta - @c WHERE id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@c", sacar)
                cmd.Parameters.AddWithValue("@id", c.Id)
                cmd.ExecuteNonQuery()
            End Using
            ' If the candidates run out, the rest of the quantity is dropped without error.
            porRestar -= sacar
        Next
    End Sub

    ''' <summary>Las devoluciones (VE0301) que referencian a un ticket.</summary>
    Public Function ObtenerDevolucionesDelTicket(ByVal documentoId As Long) As DataTable
        ' Limits the listing to documents of type VE0301 that point to the ticket.
        Return ListarDevoluciones(documentoId, "VE0301")
    End Function

    ''' <summary>Los documentos de un tipo que referencian a otro, con su folio ya formateado
    ''' en la columna folio_texto.</summary>
    Friend Function ListarDevoluciones(ByVal documentoId As Long, ByVal codigoTipo As String) As DataTable
        ' Shows importe as the negated total, so returns, which are stored negative, appear
        ' positive; rows are ordered by date, then id.
        Dim tabla As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT d.id, COALESCE(d.serie,'') serie, d.folio, d.fecha, -d.total importe, d.estatus, " &
                "COALESCE(d.observaciones,'') observaciones " &
                "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
                "WHERE d.documento_referencia_id=@id AND td.codigo=@cod ORDER BY d.fecha, d.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", documentoId)
                da.SelectCommand.Parameters.AddWithValue("@cod", codigoTipo)
                da.Fill(tabla)
            End Using
        End Using
        ' The serie and number are replaced by one formatted folio_texto column, moved to position
        ' 1, right after id.
        tabla.Columns.Add("folio_texto", GetType(String))
        For Each r As DataRow In tabla.Rows
            r("folio_texto") = FolioDocumento.Formatear(r("serie").ToString(), Convert.ToInt64(r("folio")))
        Next
        tabla.Columns.Remove("serie")
        tabla.Columns.Remove("folio")
        tabla.Columns("folio_texto").SetOrdinal(1)
        Return tabla
    End Function

#End Region

#Region "Turno (o caja) del reembolso en efectivo"

    ''' <summary>
    ''' El turno del reembolso en efectivo: el del operador si es suyo y acepta devoluciones;
    ''' si no tiene, el turno de la caja que cobro el ticket original.
    ''' </summary>
    Friend Function TurnoDelReembolso(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                 ByVal sucursalId As Integer, ByVal documentoOriginalId As Long,
                                       ByVal usuarioId As Integer, cajaSesionId As Long?) As Long?
        ' Un turno que no es del operador no se usa.
        If cajaSesionId.HasValue AndAlso Not MotorDocumentosPos.TurnoEsDe(cn, tx, cajaSesionId.Value, usuarioId) Then cajaSesionId = Nothing
        ' The check that the turn accepts returns runs on the operator's own turn, or on no turn,
        ' before the fallback below; the fallback turn is returned without that check.
        MotorDocumentosPos.ExigirCajaAceptaOperacion(cn, tx, cajaSesionId, "acepta_devoluciones", "devoluciones")
        ' With no usable operator turn, the turn of the cash box that collected the ticket is
        ' used; its result is returned as is.
        If Not cajaSesionId.HasValue Then cajaSesionId = CandadosPos.TurnoDeLaCajaQueCobro(cn, tx, sucursalId, documentoOriginalId)
        Return cajaSesionId
    End Function

    ''' <summary>Describe de donde sale el efectivo de una devolucion: del turno indicado o,
    ''' sin turno, del repositorio de tesoreria de quien la captura.</summary>
    Friend Function DescribirOrigenEfectivo(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                     ByVal sucursalId As Integer, ByVal documentoOriginalId As Long,
                                     ByVal usuarioId As Integer, ByVal turno As Long?) As String

        ' El turno en que se cobro el ticket original.
        Dim ventaSesion As Long? = Nothing
        ' The sale's turn is used only in the message, to say when the refund comes from a
        ' different turn.
        Using cmd As New NpgsqlCommand("SELECT caja_sesion_id FROM ven_documentos WHERE id=@d", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoOriginalId)
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then ventaSesion = Convert.ToInt64(v)
        End Using

        ' With a turn, the message names its cash box and opening user, and adds a note when the
        ' sale happened in another turn.
        If turno.HasValue Then
            Using cmd As New NpgsqlCommand("
SELECT COALESCE(NULLIF(c.descripcion,''), c.codigo, 'Caja'), COALESCE(NULLIF(u.nombre,''), u.usuario, '')
  FROM ven_caja_sesiones s
  LEFT JOIN cat_cajas c ON c.id=s.caja_id
  LEFT JOIN sis_usuarios u ON u.id=s.usuario_apertura_id
 WHERE s.id=@s", cn, tx)
                cmd.Parameters.AddWithValue("@s", turno.Value)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    If dr.Read Then
                        Dim msj = "Sale de " & dr.GetString(0) & ", turno #" & turno.Value &
                            If(dr.GetString(1) <> "", " de " & dr.GetString(1), "") & ": se descuenta de ese corte."
                        If ventaSesion.HasValue AndAlso ventaSesion.Value <> turno.Value Then
                            msj &= " (La venta fue en el turno #" & ventaSesion.Value & ", ya cortado.)"
                        End If
                        Return msj
                    End If
                End Using
            End Using
        End If

        ' Without a turn, or when the turn row is not found, the text names the capturing user's
        ' treasury repository; if its name is missing it falls back to "la caja general".
        Dim repositorio = TesoreriaPos.RepositorioSinTurno(cn, tx, sucursalId, usuarioId)
        Dim nombreRepo As String = "la caja general"
        Using cmd As New NpgsqlCommand("SELECT nombre FROM tes_repositorios_financieros WHERE id=@r", cn, tx)
            cmd.Parameters.AddWithValue("@r", repositorio)
            Dim n = cmd.ExecuteScalar()
            If n IsNot Nothing AndAlso Not IsDBNull(n) Then nombreRepo = Convert.ToString(n)
        End Using
        ' The ending explains why no turn was used: the selling cash box has no open turn, or the
        ' sale never went through a cash box.
        Return "Sale de " & nombreRepo & " (repositorio de quien la captura)" &
            If(ventaSesion.HasValue, ": la caja que cobro la venta (turno #" & ventaSesion.Value & ") no tiene turno abierto.", ": la venta no paso por una caja.")
    End Function

    ''' <summary>De donde saldria el efectivo de una devolucion del ticket, sin grabar nada.</summary>
    Public Function OrigenEfectivoDevolucion(ByVal documentoOriginalId As Long,
                                          ByVal usuarioId As Integer,
                                          ByVal cajaSesionId As Long?) As String
        ' Runs the same turn resolution as a real return but writes nothing; the transaction
        ' exists only so the shared helpers get one.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim sucursalId As Integer
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_documentos WHERE id=@d", cn, tx)
                        cmd.Parameters.AddWithValue("@d", documentoOriginalId)
                        Dim v = cmd.ExecuteScalar()
                        If v Is Nothing OrElse IsDBNull(v) Then Return "Ticket no encontrado."
                        sucursalId = Convert.ToInt32(v)
                    End Using
                    Dim turno = TurnoDelReembolso(cn, tx, sucursalId, documentoOriginalId, usuarioId, cajaSesionId)
                    Return DescribirOrigenEfectivo(cn, tx, sucursalId, documentoOriginalId, usuarioId, turno)
                Catch ex As InvalidOperationException
                    ' Validation failures come back as message text for the screen, while other
                    ' exceptions still reach the caller.
                    Return ex.Message
                Finally
                    ' The rollback always runs, including after a successful Return, so nothing
                    ' done by the helpers is kept.
                    tx.Rollback()
                End Try
            End Using
        End Using
    End Function

    ''' <summary>True si el ticket es de un dia anterior y la caja del turno no acepta
    ''' devoluciones de otro dia.</summary>
    Public Function EsDeOtroDiaSinPermisoDeCaja(ByVal documentoId As Long, ByVal cajaSesionId As Long) As Boolean
        ' Compares the ticket's date with today in the database, and reads the cash box setting
        ' through the turn.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Si el ticket no existe no se bloquea; una caja sin configurar no acepta otro dia.
            Using cmd As New NpgsqlCommand(
                "SELECT (SELECT d.fecha::date < CURRENT_DATE FROM ven_documentos d WHERE d.id=@d)," &
                "       COALESCE((SELECT c.acepta_devoluciones_otro_dia FROM ven_caja_sesiones s " &
                "JOIN cat_cajas c ON c.id=s.caja_id WHERE s.id=@s), FALSE)", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    ' A missing ticket gives NULL in the first column and returns False, so the
                    ' caller does not block it.
                    If Not dr.Read() OrElse dr.IsDBNull(0) Then Return False
                    ' True only when the ticket is from an earlier day and the cash box does not
                    ' accept returns from another day; an unconfigured cash box reads FALSE.
                    Return dr.GetBoolean(0) AndAlso Not dr.GetBoolean(1)
                End Using
            End Using
        End Using
    End Function

#End Region

    ''' <summary>
    ''' A que sucursal pertenece un ticket, para validar el turno de quien hace la devolucion.
    ''' </summary>
    Public Function SucursalDelTicket(ByVal documentoId As Long) As Integer
        ' A missing ticket throws instead of returning 0, so callers never check a turn against a
        ' made-up branch.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then Throw New InvalidOperationException("Ticket original no encontrado.")
                Return Convert.ToInt32(r)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Busca los tickets de venta (VS0201) con un numero de folio, en las sucursales y la
    ''' empresa permitidas al usuario.
    ''' </summary>
    Public Function BuscarTicketPorFolio(ByVal folio As Long) As DataTable
        ' Matches the number alone, so the same folio can return several tickets from different
        ' series or branches, newest first.
        Dim tabla As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String = "SELECT d.id, d.folio, d.fecha, s.nombre sucursal, d.sucursal_id, " &
                "COALESCE(c.nombre,'Publico en general') cliente, d.cliente_id, d.total, d.estatus, d.saldo " &
                "FROM ven_documentos d " &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id " &
                "WHERE td.codigo='VS0201' AND d.folio=@f"
            ' Sin serie: el mismo folio puede repetirse en varias series o sucursales.
            If Not Sesion.AccesoTodasSucursales Then
                ' A user with no allowed branches gets "1=0", which returns no rows instead of
                ' every branch.
                sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                    " AND d.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")",
                    " AND 1=0")
            End If
            ' The company filter fragment is appended on the branch's company column.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            sql &= " ORDER BY d.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@f", folio)
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Lista los tickets de venta de un rango de fechas, opcionalmente de una
    ''' sucursal y una caja, los mas recientes primero (hasta 300).</summary>
    Public Function BuscarTicketsPorFecha(ByVal sucursalId As Integer, ByVal desde As Date, ByVal hasta As Date,
                                          Optional cajaCodigo As String = "") As DataTable
        ' The end date is inclusive: with hasta set to day D, the filter is fecha < D + 1 day, so
        ' every time on D is included. At most 300 tickets come back, newest first.
        Dim tabla As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String = "SELECT d.id, d.folio, d.fecha, s.nombre sucursal, d.sucursal_id, " &
                "COALESCE(c.nombre,'Publico en general') cliente, d.cliente_id, d.total, d.estatus, d.saldo, " &
                "COALESCE(cj.codigo::text,'') caja " &
                "FROM ven_documentos d " &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id " &
                "LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id " &
                "LEFT JOIN cat_cajas cj ON cj.id = cs.caja_id " &
                "WHERE td.codigo='VS0201' AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' The cash box filter compares the box code as text, trimmed, and applies only when a
            ' code is given.
            If Not String.IsNullOrWhiteSpace(cajaCodigo) Then sql &= " AND cj.codigo::text = @caja"
            ' A specific branch replaces the permitted-branches filter; 0 or less means all
            ' branches the user may see.
            If sucursalId > 0 Then
                sql &= " AND d.sucursal_id=@s"
            ElseIf Not Sesion.AccesoTodasSucursales Then
                ' Sin sucursal dada: solo las sucursales permitidas al usuario.
                sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                    " AND d.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")",
                    " AND 1=0")
            End If
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            sql &= " ORDER BY d.fecha DESC LIMIT 300"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                If Not String.IsNullOrWhiteSpace(cajaCodigo) Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaCodigo.Trim())
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Consulta de devoluciones de venta (VE0301) en un rango de fechas: folio,
    ''' caja y cajero de la devolucion; el ticket origen; el cliente, lo devuelto, el
    ''' importe, la forma, el estatus y el motivo.</summary>
    Public Function ConsultarDevolucionesVenta(ByVal desde As Date, ByVal hasta As Date, ByVal sucursalId As Integer) As DataTable
        Dim tabla As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' For each return, the query builds the total quantity, a "quantity unit description"
            ' list joined by "; " in line order, a positive amount, and the reason taken from the
            ' text after "Motivo: " in the observations; when that text is not found, the whole
            ' observations are used.
            Dim sql As String = "SELECT d.id, COALESCE(d.serie,'') serie, d.folio, d.fecha, s.nombre sucursal, " &
                "COALESCE(cj.codigo::text,'') caja, " &
                "COALESCE(u.nombre,'') cajero, COALESCE(o.serie,'') serie_ticket, COALESCE(o.folio,0) folio_ticket, " &
                "COALESCE(c.nombre,'Publico en general') cliente, " &
                "COALESCE((SELECT ABS(SUM(x.cantidad)) FROM ven_documentos_detalle x WHERE x.documento_id=d.id),0) cantidad, " &
                "COALESCE((SELECT string_agg(trim(to_char(x.cantidad,'FM999999990.####')) || ' ' || COALESCE(um.codigo,'') || ' ' || COALESCE(x.descripcion_articulo,''), '; ' ORDER BY x.renglon) " &
                "           FROM ven_documentos_detalle x LEFT JOIN cat_unidades_medida um ON um.id=x.unidad_id WHERE x.documento_id=d.id),'') articulos, " &
                "-d.total importe, COALESCE(d.forma_devolucion,'') forma, d.estatus, " &
                "COALESCE(substring(d.observaciones from 'Motivo: (.*)$'), COALESCE(d.observaciones,'')) motivo " &
                "FROM ven_documentos d " &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                "LEFT JOIN ven_documentos o ON o.id = d.documento_referencia_id " &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id " &
                "LEFT JOIN sis_usuarios u ON u.id = d.usuario_id " &
                "LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id " &
                "LEFT JOIN cat_cajas cj ON cj.id = cs.caja_id " &
                "WHERE td.codigo=@cod AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' The branch filter works the same way as in BuscarTicketsPorFecha, and the end date
            ' is again inclusive.
            If sucursalId > 0 Then
                sql &= " AND d.sucursal_id=@s"
            ElseIf Not Sesion.AccesoTodasSucursales Then
                ' Sin sucursal dada: solo las sucursales permitidas al usuario.
                sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                    " AND d.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")",
                    " AND 1=0")
            End If
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            ' Limited to 1000 rows, newest first, with id breaking ties within the same timestamp.
            sql &= " ORDER BY d.fecha DESC, d.id DESC LIMIT 1000"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@cod", "VE0301")
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(tabla)
            End Using
        End Using
        ' Builds the formatted folios on the client: a return with no source ticket has
        ' folio_ticket 0 and gets an empty ticket value. The raw serie and folio columns are then
        ' removed.
        tabla.Columns.Add("folio_texto", GetType(String))
        tabla.Columns.Add("ticket", GetType(String))
        For Each r As DataRow In tabla.Rows
            r("folio_texto") = FolioDocumento.Formatear(r("serie").ToString(), Convert.ToInt64(r("folio")))
            r("ticket") = If(Convert.ToInt64(r("folio_ticket")) > 0,
                FolioDocumento.Formatear(r("serie_ticket").ToString(), Convert.ToInt64(r("folio_ticket"))), "")
        Next
        For Each c In {"serie", "folio", "serie_ticket", "folio_ticket"}
            tabla.Columns.Remove(c)
        Next
        Return tabla
    End Function

End Module

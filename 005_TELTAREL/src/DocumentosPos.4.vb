' Reads and writes sales documents in PostgreSQL through Npgsql, with each method opening its own
' connection from Conexion.ObtenerConexion and releasing it on exit. The list queries build their
' SQL text step by step. Each optional condition is appended under the same test that later adds
' its named parameter, so the two must always change together. Date ranges are half-open: from the
' start of desde up to, but not including, the day after hasta. LiquidarTicketPendiente runs all
' its work in one transaction: it locks the ticket and the cash session, takes stock out, inserts
' payments, applies cash and bank effects, marks the ticket liquidated and commits, and it rolls
' everything back on any exception.
Imports Npgsql
Partial Module DocumentosPos

    ''' <summary>
    ''' Maps an intent identifier to the document created for it. A null or empty id returns Nothing
    ''' without querying, and so do a missing row or a null id column. ExecuteScalar takes only the
    ''' first column of the first row, so if several documents shared an intent id, only one would
    ''' be returned, with no order guaranteed.
    ''' </summary>
    Public Function ObtenerDocumentoPorIntento(intentoId As String) As Long?
        If String.IsNullOrEmpty(intentoId) Then Return Nothing
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id FROM ven_documentos WHERE intento_id=@i", cn)
                cmd.Parameters.AddWithValue("@i", intentoId)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
                ' Convert.ToInt64 accepts whichever integer type the driver returns for id and
                ' widens it to Long.
                Return Convert.ToInt64(r)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lists documents in a date range with their type, formatted folio, branch, customer, user,
    ''' totals and CFDI status. A null or non-positive sucursalId or tipoId means no filter on that
    ''' field, and an empty filtro means no text search.
    ''' </summary>
    Public Function ObtenerDocumentos(sucursalId As Integer?, tipoId As Integer?, desde As Date, hasta As Date, filtro As String) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The customer falls back to the supplier name and then to a fixed label. autorizado
            ' is 'N/A' for types that need no confirmation before being referenced, and otherwise
            ' 'Si' or 'No' from the document flag. For desde on day 2 and hasta on day 5, rows
            ' from midnight of day 2 up to but excluding midnight of day 6 are returned, so all of
            ' the last day counts.
            Dim sql = "SELECT d.id, d.fecha, td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio, s.nombre sucursal, COALESCE(c.nombre, COALESCE(pr.nombre,'Publico en general')) cliente, u.nombre usuario, d.total, d.saldo, d.estatus,
CASE WHEN td.requiere_confirmacion_para_referenciar=true THEN CASE WHEN d.autorizado=true THEN 'Si' ELSE 'No' END ELSE 'N/A' END autorizado,
COALESCE(d.cfdi_estatus, 'Sin timbrar') cfdi, d.cfdi_uuid
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
INNER JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id
WHERE d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' An explicit branch always wins. Without one, a user lacking access to all branches
            ' sees only the permitted ones. A user with no permitted branches gets the
            ' always-false 1=0 and an empty table, not every branch.
            If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then
                sql &= " AND d.sucursal_id=@s"
            ElseIf Not Sesion.AccesoTodasSucursales Then
                sql &= If(Sesion.SucursalesPermitidas.Count > 0, " AND d.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")", " AND 1=0")
            End If
            ' The company condition is appended whatever branch choice was made, on the branch's
            ' empresa_id.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            If tipoId.HasValue AndAlso tipoId.Value > 0 Then sql &= " AND d.tipo_documento_id=@tipo"
            ' The folio, customer name and user name are compared accent-stripped and
            ' case-insensitive, but serie uses plain LIKE, so it matches case and accents exactly.
            ' Because the customer is a LEFT JOIN, documents without a customer can still match
            ' through folio, serie or user.
            If Not String.IsNullOrEmpty(filtro) Then sql &= " AND (sin_acentos(d.folio::text) ILIKE sin_acentos(@f) OR d.serie LIKE @f OR sin_acentos(c.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(u.nombre::text) ILIKE sin_acentos(@f))"
            sql &= " ORDER BY d.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' .Date drops the time of day, so both boundaries fall at midnight, in line with
                ' the one-day INTERVAL added in the query.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId.Value)
                If tipoId.HasValue AndAlso tipoId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@tipo", tipoId.Value)
                ' The text is wrapped in % so it matches anywhere in the field, and any % or _ the
                ' user types still acts as a wildcard.
                If Not String.IsNullOrEmpty(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Busca un documento por su número de folio para consultarlo (abrirlo) en la Mesa.
    ''' Es una consulta simple y recibe solo el folio exacto, sin restricción de sucursal. Excluye
    ''' los documentos de cancelación (VE0201).</summary>
    Public Function BuscarPorFolio(folio As Long) As DataTable
        ' Nothing limits the match to one row, so all documents carrying that folio come back,
        ' newest first, and an unknown folio yields an empty table.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Unlike the document list, the customer column has no supplier fallback, so documents
            ' with only a supplier show the fixed label.
            Dim sql = "SELECT d.id, td.nombre tipo, d.folio, d.fecha, s.nombre sucursal, COALESCE(c.nombre,'Publico en general') cliente, d.total, d.estatus
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
WHERE td.codigo <> 'VE0201' AND d.folio = @f
ORDER BY d.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@f", folio)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Lista documentos ya creados que tienen existencia disponible por referenciar a otro
    ''' documento en la cadena documental (por ejemplo, un pedido pendiente de facturar / remisionar).
    ''' El orden de proceso máximo permitido se configura en cada tipo de documento. La columna de tercero
    ''' a filtrar depende del proceso ('cliente_id' o 'proveedor_id').</summary>
    Public Function BuscarDocumentoCadena(procesoNegocio As String, ordenProcesoMaximo As Integer, columnaTercero As String, terceroId As Integer?, ordenProcesoExacto As Boolean, filtrarAlmacenPropio As Boolean, filtrarAlmacenViaReferencia As Boolean, restringirSucursalId As Integer?, filtro As String) As DataTable
        ' columnaTercero is concatenated into the SQL as a column name, so it is first checked,
        ' ignoring case, against the two allowed names. Any other value, including empty or null,
        ' leaves columnaValida as Nothing and drops the third-party filter even when terceroId has
        ' a value.
        Dim columnasValidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"cliente_id", "proveedor_id"}
        Dim columnaValida As String = If(Not String.IsNullOrEmpty(columnaTercero) AndAlso columnasValidas.Contains(columnaTercero), columnaTercero, Nothing)
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' disponible sums, over every detail line, the quantity minus what has already been
            ' referenced, and a document with no lines gets 0 through COALESCE. Lines of 10 with 4
            ' referenced and of 5 with 5 referenced give 6 + 0 = 6.
            Dim sql = "SELECT d.id, td.nombre tipo, d.folio, d.fecha, COALESCE(c.nombre, COALESCE(p.nombre,'')) tercero, d.total,
COALESCE(alm.nombre,'') almacen,
COALESCE((SELECT SUM(dd.cantidad - dd.cantidad_referenciada) FROM ven_documentos_detalle dd WHERE dd.documento_id=d.id),0) disponible
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_proveedores p ON p.id = d.proveedor_id
LEFT JOIN cat_almacenes alm ON alm.id = d.almacen_id"
            ' The join to the referenced document is inner, so in this mode documents without a
            ' documento_referencia_id are dropped before the warehouse condition on referida is
            ' even applied.
            If filtrarAlmacenViaReferencia Then
                sql &= " INNER JOIN ven_documentos referida ON referida.id = d.documento_referencia_id"
            End If
            ' ordenProcesoExacto switches between types at exactly the given process order and
            ' types at any lower order. With 3, the non-exact search returns orders below 3 but
            ' not 3 itself. Cancelled and settled documents are excluded, and for types that
            ' require confirmation only authorized documents pass.
            sql &= " WHERE td.proceso_negocio=@proc AND td.orden_proceso " & If(ordenProcesoExacto, "=", "<") & " @orden AND d.estatus NOT IN ('CANCELADO', @saldado)
  AND (td.requiere_confirmacion_para_referenciar=false OR d.autorizado=true)"
            If terceroId.HasValue AndAlso columnaValida IsNot Nothing Then sql &= " AND d." & columnaValida & "=@tercero"
            ' El filtro por los almacenes del usuario solo se aplica cuando se pide, para que los
            ' documentos ya creados en otro almacen puedan referenciarse y cargarse al documento nuevo.
            If filtrarAlmacenPropio Then
                sql &= Sesion.FragmentoFiltroAlmacenes("d.almacen_id")
            End If
            If filtrarAlmacenViaReferencia Then
                sql &= Sesion.FragmentoFiltroAlmacenes("referida.almacen_id")
            End If
            ' restringirSucursalId applies whenever it has a value, zero or negative included,
            ' unlike the branch filter of the document list, which ignores non-positive ids.
            If restringirSucursalId.HasValue Then sql &= " AND d.sucursal_id=@sucRestr"
            If Not String.IsNullOrEmpty(filtro) Then
                sql &= " AND (sin_acentos(d.folio::text) ILIKE sin_acentos(@f) OR sin_acentos(c.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(p.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(alm.nombre::text) ILIKE sin_acentos(@f))"
            End If
            ' The query is wrapped so the computed alias disponible can be filtered on. Documents
            ' with nothing left to reference are removed before LIMIT, so at most the 200 newest
            ' documents with availability are returned, and fully referenced ones never use up
            ' those slots.
            sql = "SELECT * FROM (" & sql & ") cadena WHERE disponible > 0 ORDER BY fecha DESC LIMIT 200"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@proc", procesoNegocio)
                da.SelectCommand.Parameters.AddWithValue("@orden", ordenProcesoMaximo)
                da.SelectCommand.Parameters.AddWithValue("@saldado", "SALDADO")
                If terceroId.HasValue AndAlso columnaValida IsNot Nothing Then da.SelectCommand.Parameters.AddWithValue("@tercero", terceroId.Value)
                If restringirSucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@sucRestr", restringirSucursalId.Value)
                If Not String.IsNullOrEmpty(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Historial de cancelaciones: los documentos VE0201 que anulan a un
    ''' original, uno por cancelación, filtrado por usuario/módulo/sucursal. El filtro de texto se
    ''' aplica sobre el nombre de usuario, el folio original o el motivo.</summary>
    Public Function ObtenerHistorialCancelaciones(desde As Date, hasta As Date, filtro As String,
                                                  Optional usuario As String = Nothing, Optional sucursalId As Integer? = Nothing,
                                                  Optional modulo As String = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only cancellation documents of type VE0201 get in, through the inner join condition.
            ' The original document and its type are left joins, so a cancellation without a
            ' reference still appears with folio_original 0, an empty tipo_original and the module
            ' of the cancellation's own type. monto_cancelado flips the sign of the stored total,
            ' so -150 shows as 150.
            Dim sql = "SELECT c.fecha, c.folio folio_cancelacion, COALESCE(o.folio, 0) folio_original, s.nombre sucursal, u.nombre usuario,
       COALESCE(tdo.genero, td.genero) modulo, COALESCE(tdo.nombre, '') tipo_original,
       -c.total monto_cancelado, c.observaciones motivo
FROM ven_documentos c
INNER JOIN ven_tipos_documento td ON td.id = c.tipo_documento_id AND td.codigo = 'VE0201'
LEFT JOIN ven_documentos o ON o.id = c.documento_referencia_id
LEFT JOIN ven_tipos_documento tdo ON tdo.id = o.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = c.sucursal_id
INNER JOIN sis_usuarios u ON u.id = c.usuario_id
WHERE c.fecha >= @desde AND c.fecha < (@hasta + INTERVAL '1 DAY')" &
                      If(Not String.IsNullOrEmpty(filtro), " AND (sin_acentos(u.nombre::text) ILIKE sin_acentos(@f) OR sin_acentos(o.folio::text) ILIKE sin_acentos(@f) OR sin_acentos(c.observaciones::text) ILIKE sin_acentos(@f))", "") &
                      If(Not String.IsNullOrEmpty(usuario), " AND u.nombre = @u", "") &
                      If(sucursalId.HasValue, " AND c.sucursal_id = @suc", "") &
                      If(Not String.IsNullOrEmpty(modulo), " AND COALESCE(tdo.genero, td.genero) = @m", "") & "
ORDER BY c.fecha DESC"
            ' Each parameter is added under the same condition that appended its placeholder.
            ' usuario matches the user name exactly rather than by pattern, sucursalId applies for
            ' any value including zero, and the module filter repeats the column's COALESCE, so it
            ' selects exactly what the modulo column shows.
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not String.IsNullOrEmpty(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                If Not String.IsNullOrEmpty(usuario) Then da.SelectCommand.Parameters.AddWithValue("@u", usuario)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                If Not String.IsNullOrEmpty(modulo) Then da.SelectCommand.Parameters.AddWithValue("@m", modulo)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Lee un Ticket de Punto de Venta pendiente de pago.</summary>
    Public Function ObtenerTicketPendiente(documentoId As Long) As TicketPendienteDTO
        ' Reads a document by id with no condition on its status, so the caller gets estatus and
        ' has to check it. A missing id returns Nothing, and a null serie comes back as an empty
        ' string.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT sucursal_id, total, estatus, folio, COALESCE(serie,'') FROM ven_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    ' Each typed Get call needs its column to be non-null. Only serie is covered
                    ' by COALESCE in the query.
                    Return New TicketPendienteDTO With {.SucursalId = rd.GetInt32(0), .Total = rd.GetDecimal(1),
                        .Estatus = rd.GetString(2), .Folio = rd.GetInt64(3), .Serie = rd.GetString(4)}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Devuelve el desglose de productos de un Ticket pendiente.</summary>
    Public Function ObtenerDetalleTicket(documentoId As Long) As DataTable
        ' Lines come back ordered by renglon, giving the ticket's line sequence. An id with no
        ' lines gives a table without rows.
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New Npgsql.NpgsqlDataAdapter("SELECT codigo_articulo, descripcion_articulo, cantidad, total_linea FROM ven_documentos_detalle WHERE documento_id=@id ORDER BY renglon", cn)
                cmd.SelectCommand.Parameters.AddWithValue("@id", documentoId)
                cmd.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Liquida un Ticket de Punto de Venta pendiente de pago (cobro en caja): descuenta los
    ''' artículos al mismo costeo por lotes que usaría un Remplazo, agrega los renglones de pago,
    ''' registra el efectivo en la caja y el efecto en bancos, y pasa el ticket a estatus LIQUIDADO.
    ''' La caja debe pertenecer a la misma sucursal del ticket.</summary>
    Public Sub LiquidarTicketPendiente(documentoId As Long, cajaSesionId As Long, pagos As List(Of PagoDTO), usuarioId As Integer)
        ' At least one payment is required, and this check runs before any connection is opened.
        If pagos Is Nothing OrElse pagos.Count = 0 Then
            Throw New InvalidOperationException("El ticket no tiene forma de pago.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Every command below joins this transaction. Stock exits, payment rows, cash and bank
            ' effects and the status change either commit together or are all rolled back.
            Using tx = cn.BeginTransaction()
                Dim ticketSucursalId As Integer, ticketTotal As Decimal
                Dim ticketEstatus As String, ticketFolio As Long, ticketSerie As String
                Try
                    ' FOR UPDATE locks the ticket row until commit or rollback. Two simultaneous
                    ' liquidations of the same ticket are therefore serialized, and the second one
                    ' stops at the status check because it then reads LIQUIDADO.
                    Using cmdT As New NpgsqlCommand("SELECT sucursal_id, total, estatus, folio, COALESCE(serie,'') FROM ven_documentos WHERE id=@id FOR UPDATE", cn)
                        cmdT.Transaction = tx
                        cmdT.Parameters.AddWithValue("@id", documentoId)
                        Using rd = cmdT.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("Ticket no encontrado.")
                            ticketSucursalId = rd.GetInt32(0)
                            ticketTotal = rd.GetDecimal(1)
                            ticketEstatus = rd.GetString(2)
                            ticketFolio = rd.GetInt64(3)
                            ticketSerie = rd.GetString(4)
                        End Using
                    End Using
                    ' Only PENDIENTE_PAGO proceeds. Any other status, an already liquidated ticket
                    ' included, raises an error that names the current status.
                    If ticketEstatus <> "PENDIENTE_PAGO" Then Throw New InvalidOperationException("Este ticket ya no esta pendiente de pago (estatus actual: " & ticketEstatus & ").")

                    ' The second column is true when the session is still open or was reopened by
                    ' this same user. IS NOT DISTINCT FROM makes a null reopener count as
                    ' different from the user instead of yielding null. If the register row is
                    ' missing, the session counts as collecting because cobra defaults to true.
                    ' FOR UPDATE OF s locks only the session row.
                    Using cmdC As New NpgsqlCommand("SELECT s.sucursal_id, (s.fecha_cierre IS NULL OR s.reabierta_por_usuario_id IS NOT DISTINCT FROM @u), COALESCE(c.cobra, true), COALESCE(c.codigo, '') FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@s FOR UPDATE OF s", cn)
                        cmdC.Transaction = tx
                        cmdC.Parameters.AddWithValue("@s", cajaSesionId)
                        cmdC.Parameters.AddWithValue("@u", usuarioId)
                        Using rd = cmdC.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("El turno de caja #" & cajaSesionId & " no existe.")
                            ' No se liquida el ticket sobre un turno ya cerrado, salvo que lo haya
                            ' reabierto el mismo usuario.
                            If Not rd.GetBoolean(1) Then Throw New InvalidOperationException("El turno de caja #" & cajaSesionId & " ya esta cerrado: un turno cerrado ya no mueve dinero.")
                            ' The session's branch is compared with the ticket branch that was
                            ' read under lock above.
                            If rd.GetInt32(0) <> ticketSucursalId Then Throw New InvalidOperationException("El ticket es de otra sucursal: se liquida en una caja de su sucursal.")
                            ' Una caja que no cobra no puede liquidar el ticket.
                            If Not rd.GetBoolean(2) Then Throw New InvalidOperationException("La caja " & rd.GetString(3) & " no cobra: el ticket se liquida en una caja que cobre.")
                        End Using
                    End Using

                    ' El ticket de mostrador no captura pagos hasta cobrar, por lo que el "recibido con cual
                    ' paga" se captura al liquidar: un pago en efectivo puede rebasar el total a
                    ' cobrar. En esta venta el cambio se da en efectivo desde la misma caja; el efectivo
                    ' recibido entra a caja por su importe neto abajo, asi la caja queda cuadrada.
                    ValidarYAjustarPagosPorCambio(cn, tx, pagos, ticketTotal, "ticket", cajaSesionId)

                    ' Stock and cash movements are labelled with the name of the VS0202 type, not
                    ' the ticket's own type, and that name prefixes every movement description
                    ' below.
                    Dim tpInfo As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "VS0202", tx)

                    ' El Ticket no desconto existencia de sus renglones; aqui se baja la existencia, al mismo
                    ' costeo por lotes que usaria un Remplazo.
                    Dim renglones As New List(Of (ArticuloId As Integer, AlmacenId As Integer, Cantidad As Decimal, UnidadId As Integer?, Codigo As String, Factor As Decimal?))
                    ' All lines are read into memory first, because the reader must be closed
                    ' before further commands can run on the same connection.
                    Using cmdD As New NpgsqlCommand("SELECT articulo_id, almacen_id, cantidad, unidad_id, codigo_articulo, factor_conversion FROM ven_documentos_detalle WHERE documento_id=@id", cn)
                        cmdD.Transaction = tx
                        cmdD.Parameters.AddWithValue("@id", documentoId)
                        Using rd = cmdD.ExecuteReader()
                            While rd.Read()
                                ' A null unit or factor becomes an empty Nullable. The remaining
                                ' columns are read without null checks.
                                renglones.Add((rd.GetInt32(0), rd.GetInt32(1), rd.GetDecimal(2), If(rd.IsDBNull(3), New Integer?(), New Integer?(rd.GetInt32(3))), rd.GetString(4), If(rd.IsDBNull(5), New Decimal?(), New Decimal?(rd.GetDecimal(5)))))
                            End While
                        End Using
                    End Using
                    ' For each line, the captured quantity is converted to the base unit once.
                    ' That same base quantity and warehouse then feed both Asegurar calls, and
                    ' after them the sale exit.
                    For Each ren In renglones
                        ' La unidad capturada se convierte a la unidad base con el factor
                        ' guardado al entrar el ticket (factor_conversion), no con el factor actual.
                        Dim cantidadBase = InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, ren.ArticuloId, ren.Cantidad, ren.UnidadId, ren.Factor)
                        ConversionPos.AsegurarExistenciaConvirtiendo(cn, tx, ren.ArticuloId, ren.AlmacenId, cantidadBase, usuarioId, documentoId)
                        ProduccionPos.AsegurarExistenciaProduciendo(cn, tx, ren.ArticuloId, ren.AlmacenId, cantidadBase, usuarioId, documentoId)
                        Try
                            ' Tambien se pasa la cantidad capturada en la unidad pedida, para que el
                            ' lote/kardex muestren la cantidad que se leyo en el ticket.
                            InventarioPos.RegistrarSalida(cn, tx, ren.ArticuloId, ren.AlmacenId, cantidadBase, "SALIDA_VENTA", documentoId, Nothing, tpInfo.Nombre & " " & ren.Codigo, usuarioId, ren.UnidadId, ren.Cantidad, False, Nothing, False)
                        Catch exLote As InvalidOperationException
                            ' Any InvalidOperationException from the exit is replaced by an
                            ' insufficient-stock message naming the line's code. The outer catch
                            ' then rolls back the whole liquidation, including lines already taken
                            ' out.
                            Throw New InvalidOperationException("Existencia insuficiente para: " & ren.Codigo)
                        End Try
                    Next

                    ' One row is inserted per payment. Blank or whitespace-only text fields and
                    ' absent ids are stored as NULL rather than as empty strings or zeros.
                    For Each pago In pagos
                        Using cmdP As New NpgsqlCommand("INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe, referencia, banco, banco_id, terminal, terminal_id, recibido) VALUES (@doc,@fp,@imp,@ref,@banco,@bancoId,@term,@terminalId,@recibido)", cn)
                            cmdP.Transaction = tx
                            cmdP.Parameters.AddWithValue("@doc", documentoId)
                            cmdP.Parameters.AddWithValue("@fp", pago.FormaPagoId)
                            cmdP.Parameters.AddWithValue("@imp", pago.Importe)
                            cmdP.Parameters.AddWithValue("@ref", If(String.IsNullOrWhiteSpace(pago.Referencia), CType(DBNull.Value, Object), pago.Referencia))
                            cmdP.Parameters.AddWithValue("@banco", If(String.IsNullOrWhiteSpace(pago.Banco), CType(DBNull.Value, Object), pago.Banco))
                            cmdP.Parameters.AddWithValue("@bancoId", If(pago.BancoId.HasValue, CType(pago.BancoId.Value, Object), DBNull.Value))
                            cmdP.Parameters.AddWithValue("@term", If(String.IsNullOrWhiteSpace(pago.Terminal), CType(DBNull.Value, Object), pago.Terminal))
                            cmdP.Parameters.AddWithValue("@terminalId", If(pago.TerminalId.HasValue, CType(pago.TerminalId.Value, Object), DBNull.Value))
                            cmdP.Parameters.AddWithValue("@recibido", pago.Recibido)
                            cmdP.ExecuteNonQuery()
                        End Using
                        ' A payment linked to a terminal charge binds that charge to this ticket
                        ' inside the same transaction, so a rollback undoes the binding too.
                        If pago.CobroTerminalId.HasValue Then CobroTerminalPos.AmarrarDocumento(cn, tx, pago.CobroTerminalId.Value, documentoId)
                    Next

                    ' Efectivo neto que entra a la caja de sesion (el cambio ya esta restado de cada pago
                    ' desde ValidarYAjustarPagosPorCambio).
                    Dim cambiosPorSesionT As Decimal
                    ' Cash is identified by the payment-form code EFE, and the sum reads back the
                    ' rows inserted above in this transaction. Cash 300 plus card 200 gives 300,
                    ' and a card-only ticket gives 0.
                    Using cmdEfe As New NpgsqlCommand("SELECT COALESCE(SUM(dp.importe),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc AND fp.codigo='EFE'", cn)
                        cmdEfe.Transaction = tx
                        cmdEfe.Parameters.AddWithValue("@doc", documentoId)
                        cambiosPorSesionT = Convert.ToDecimal(cmdEfe.ExecuteScalar())
                    End Using

                    ' Both money effects run only after every payment row exists. The cash amount
                    ' comes from those rows, and the bank step receives only the document id, not
                    ' the payment list.
                    MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tpInfo, cajaSesionId, cambiosPorSesionT, documentoId, "VENTA_EFECTIVO", "INGRESO", tpInfo.Nombre & " " & FolioDocumento.Formatear(ticketSerie, ticketFolio), usuarioId, False, Nothing)
                    ' El cargo a cuenta por banco elegido entra tambien al liquidar, ya
                    ' con el turno abierto.
                    BancosTerminalesPos.AplicarEfectoBanco(cn, tx, documentoId, ticketSucursalId, cajaSesionId, tpInfo.Nombre & " " & FolioDocumento.Formatear(ticketSerie, ticketFolio), usuarioId, 1D, 0L, 0)

                    ' saldo drops to 0 and the ticket is bound to the session that collected it.
                    ' This happens after stock and money have moved and before the collection
                    ' ledger is rebuilt for the document.
                    Using cmdU As New NpgsqlCommand("UPDATE ven_documentos SET estatus='LIQUIDADO', saldo=0, caja_sesion_id=@caja WHERE id=@id", cn)
                        cmdU.Transaction = tx
                        cmdU.Parameters.AddWithValue("@caja", cajaSesionId)
                        cmdU.Parameters.AddWithValue("@id", documentoId)
                        cmdU.ExecuteNonQuery()
                    End Using

                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, documentoId)

                    ' The audit entry is written only after commit, so a rolled-back liquidation
                    ' leaves none. It records the formatted folio and the total with two decimals.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("LIQUIDAR_TICKET_MOSTRADOR", "documentos", documentoId, "Folio " & FolioDocumento.Formatear(ticketSerie, ticketFolio) & " total " & ticketTotal.ToString("N2"))
                Catch
                    ' The bare Catch rolls back on any exception and rethrows it unchanged to the
                    ' caller.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>Registra una venta de contado (VS0201) con sus pagos. Devuelve el id del documento.</summary>
    Public Function RegistrarVenta(sucursalId As Integer, almacenId As Integer, clienteId As Integer?, usuarioId As Integer,
                                    cajaSesionId As Long?, monedaId As Integer, lineas As List(Of LineaVentaDTO),
                                    pagos As List(Of PagoDTO), observaciones As String) As Long
        ' Payment presence is checked here before delegating. Everything else goes to
        ' RegistrarDocumentoVenta with type VS0201 and fixed Nothing, False or zero defaults, and
        ' the id it returns is passed straight back.
        If pagos Is Nothing OrElse pagos.Count = 0 Then Throw New InvalidOperationException("La venta no tiene forma de pago.")
        Return RegistrarDocumentoVenta("VS0201", sucursalId, almacenId, clienteId, usuarioId, cajaSesionId,
                                       monedaId, lineas, pagos, observaciones, Nothing, Nothing, False, Nothing, Nothing,
                                       0D, False, Nothing, Nothing, Nothing, False, Nothing, Nothing, False, Nothing, Nothing,
                                       Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing)
    End Function

End Module

''' <summary>
''' Keeps a per-entity ledger table (cxc_movimientos for clients, cxp_movimientos for suppliers) in
''' step with ven_documentos and reads it back for statements and reports. Reconstruir deletes an
''' entity's rows and reinserts one row per qualifying document with a running balance, either
''' inside the caller's connection and transaction or in its own. Every write is bracketed by
''' MarcarOrigenLedger and RestaurarOrigen, which set the transaction-local setting teltarel.origen
''' to 'LEDGER' and then put the previous value back in a Finally. MoverDocumentoNeutro reassigns a
''' single near-zero row to another entity instead of rebuilding, ReconstruirPorDocumento and
''' ReconstruirTodo fan out to Reconstruir, and the shared ModoReconstruccionMasiva flag turns the
''' in-transaction rebuild and the move into no-ops. Verificar compares ledger balances with open
''' document balances, while ObtenerLedger and ObtenerAbonos only read.
''' </summary>
Public Module LedgerCobranzaPos
    Private Function Tabla(familia As FamiliaCobranza) As String
        ' The result is concatenated straight into SQL text, so only these two fixed table names
        ' can reach the queries. Any family other than Cliente maps to the supplier table.
        Return If(familia = FamiliaCobranza.Cliente, "cxc_movimientos", "cxp_movimientos")
    End Function

    ''' <summary>Marca el origen 'LEDGER' (reconstrucción/mirror, no un movimiento real) para que los
    ''' triggers de auditoría lo clasifiquen. Devuelve el origen previo para restaurarlo; con Is Nothing
    ''' no hubo valor previo.</summary>
    Private Function MarcarOrigenLedger(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction) As String
        ' current_setting with missing_ok true yields NULL when the setting is absent, so the
        ' COALESCE turns that into "". set_config with is_local true keeps 'LEDGER' only until the
        ' transaction ends. The result is "" when nothing was set before, and it is Nothing only
        ' when the command throws.
        Try
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT COALESCE(current_setting('teltarel.origen', true), ''), set_config('teltarel.origen', 'LEDGER', true)", cn)
                cmd.Transaction = tx
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub RestaurarOrigen(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, anterior As String)
        ' Only a failed mark (Nothing) is skipped. An empty previous value is written back as ""
        ' rather than ignored.
        If anterior Is Nothing Then Return
        Try
            ' The restore runs in the same transaction, so statements the caller issues later in
            ' tx are no longer tagged as 'LEDGER'.
            Using cmd As New Npgsql.NpgsqlCommand("SELECT set_config('teltarel.origen', @o, true)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@o", anterior)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    Private Function ColumnaEntidad(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Cliente, "cliente_id", "proveedor_id")
    End Function

    ''' <summary>Reconstruye el libro mayor (tabla de movimientos) de UNA entidad:
    ''' los documentos CANCELADO, los cargos negativos y las cancelaciones de documentos ya cancelados
    ''' no generan movimiento; lo liquidado fuera de crédito y las devoluciones se reflejan como abono
    ''' del cargo original. El saldo corrido se recalcula al insertar. Idempotente.</summary>
    Public Sub Reconstruir(familia As FamiliaCobranza, entidadId As Integer)
        ' The work runs in its own transaction, and any exception rolls it back before being
        ' rethrown, so a delete without its reinserts is never committed. When
        ' ModoReconstruccionMasiva is set, the inner overload returns at once and an empty
        ' transaction is committed.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Reconstruir(cn, tx, familia, entidadId)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>Con True, las llamadas a Reconstruir(cn,tx,familia,entidadId) son NO-OP y
    ''' MoverDocumentoNeutro devuelve True sin mover nada; se usa cuando la reconstrucción se hace
    ''' masivamente al final una sola vez.</summary>
    Public Property ModoReconstruccionMasiva As Boolean = False

    ''' <summary>
    ''' The caller owns cn and tx, and this overload never commits. It returns without touching
    ''' anything in mass mode or for ids of zero or below.
    ''' </summary>
    Public Sub Reconstruir(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                           familia As FamiliaCobranza, entidadId As Integer)
        If ModoReconstruccionMasiva Then Return
        If entidadId <= 0 Then Return
        Dim nombreTabla = Tabla(familia)
        Dim col = ColumnaEntidad(familia)
        ' The origin is marked before the DELETE so that both the delete and the inserts are
        ' tagged. The Finally restores it even when a statement throws.
        Dim origenPrevio = MarcarOrigenLedger(cn, tx)
        Try
            ' 1) limpiar el ledger de la entidad
            Using del As New Npgsql.NpgsqlCommand("DELETE FROM " & nombreTabla & " WHERE " & col & "=@e", cn)
                del.Transaction = tx
                del.Parameters.AddWithValue("@e", entidadId)
                del.ExecuteNonQuery()
            End Using

            ' 2) construir movimientos del origen canónico (documentos de la entidad, no cancelados)
            Dim docs As New List(Of (Id As Long, Fecha As Date, Folio As String, TipoCodigo As String, TipoNombre As String,
                                     Concepto As String, Importe As Decimal, Ajuste As (Abono As Decimal, Suc As Integer?, Usu As Integer?)))
            ' Columns by index: 0 id, 1 fecha, 2 folio, 3 codigo, 4 nombre, 5 naturaleza, 6
            ' importe, 7 concepto, 8 sucursal, 9 usuario, 10 pagado (non-credit payments), 11
            ' liquidado_fuera. For a CARGO, liquidado_fuera is its total less non-credit payments,
            ' remaining saldo, applications from non-cancelled payment documents and unapplied
            ' non-cancelled ABONO documents referencing it, floored at 0. Example: total 1000,
            ' cash 300, saldo 500 gives max(0, 1000-300-500) = 200. Ordering by fecha then id
            ' fixes the running-balance order.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT d.id, d.fecha,
       " & FolioDocumento.FragmentoSql("d") & " folio,
       t.codigo, t.nombre, t.naturaleza, ABS(d.total) importe, COALESCE(d.observaciones,'') concepto,
       d.sucursal_id, d.usuario_id,
       COALESCE((SELECT SUM(p.importe) FROM ven_documentos_pagos p
                   INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
                  WHERE p.documento_id = d.id AND fp.es_credito = false), 0) pagado,
       CASE WHEN t.naturaleza = 'CARGO' THEN GREATEST(0, ABS(d.total)
         - COALESCE((SELECT SUM(p.importe) FROM ven_documentos_pagos p INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
                      WHERE p.documento_id = d.id AND fp.es_credito = false), 0)
         - COALESCE(d.saldo, 0)
         - COALESCE((SELECT SUM(a.importe_aplicado) FROM " & If(familia = FamiliaCobranza.Cliente, "cxc_documentos_aplicaciones", "cxp_documentos_aplicaciones") & " a INNER JOIN ven_documentos x ON x.id = a.documento_pago_id
                      WHERE a.documento_cargo_id = d.id AND x.estatus <> 'CANCELADO'), 0)
         - COALESCE((SELECT SUM(ABS(x.total)) FROM ven_documentos x INNER JOIN ven_tipos_documento tx ON tx.id = x.tipo_documento_id
                      WHERE x.documento_referencia_id = d.id AND tx.naturaleza = 'ABONO' AND tx.afecta_cxc_cxp = true AND x.estatus <> 'CANCELADO'
                        AND NOT EXISTS (SELECT 1 FROM " & If(familia = FamiliaCobranza.Cliente, "cxc_documentos_aplicaciones", "cxp_documentos_aplicaciones") & " a2 WHERE a2.documento_pago_id = x.id)), 0))
       ELSE 0 END liquidado_fuera
FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE d." & col & "=@e AND t.afecta_cxc_cxp=true AND d.estatus <> 'CANCELADO'
  AND NOT (t.naturaleza='CARGO' AND d.total < 0)
  AND NOT (t.genero='CANCELACION' AND EXISTS (SELECT 1 FROM ven_documentos o WHERE o.id = d.documento_referencia_id AND o.estatus = 'CANCELADO'))
ORDER BY d.fecha, d.id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@e", entidadId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim naturaleza As String = rd.GetString(5)
                        Dim importe = rd.GetDecimal(6)
                        ' For a CARGO, the row's abono is the amount paid outside credit plus
                        ' liquidado_fuera. In the example that is 300 + 200 = 500, so the row nets
                        ' 1000 - 500 = 500, which matches the saldo still owed.
                        Dim devolucion = If(naturaleza = "CARGO", rd.GetDecimal(10) + rd.GetDecimal(11), 0D)
                        ' Cargo is filled only for CARGO documents. Abono takes the full importe
                        ' for ABONO documents and the devolucion for charges, so any other
                        ' naturaleza produces a zero row.
                        docs.Add((rd.GetInt64(0), rd.GetDateTime(1), rd.GetString(2), rd.GetString(3), rd.GetString(4), rd.GetString(7),
                                  If(naturaleza = "CARGO", importe, 0D),
                                  (If(naturaleza = "ABONO", importe, devolucion),
                                   If(rd.IsDBNull(8), CType(Nothing, Integer?), rd.GetInt32(8)),
                                   If(rd.IsDBNull(9), CType(Nothing, Integer?), rd.GetInt32(9)))))
                    End While
                End Using
            End Using

            ' 2b) devolución
            Dim reembDevolucion As New Dictionary(Of Long, Decimal)
            ' dv lists the entity's non-cancelled DEVOLUCION ABONO documents that reference
            ' another document, with reembolsable being the total less its saldo and its own
            ' applications. vt's excedente is how far payments, saldo, applications and all
            ' devolutions on the referenced document exceed its total. Each devolution then gets
            ' the smaller of its reembolsable and the excedente left after earlier devolutions
            ' with the same ref, taken in id order. Example: a reference of 1000 paid in cash,
            ' with devolutions of 200 and 150, gives excedente 350; the first gets 200 and the
            ' second min(150, 350-200) = 150.
            Using cmd As New Npgsql.NpgsqlCommand("
WITH dv AS (
  SELECT x.id, x.documento_referencia_id AS ref_id, ABS(x.total) importe,
         GREATEST(0, ABS(x.total) - COALESCE(x.saldo,0)
                   - COALESCE((SELECT SUM(a.importe_aplicado) FROM " & If(familia = FamiliaCobranza.Cliente, "cxc_documentos_aplicaciones", "cxp_documentos_aplicaciones") & " a WHERE a.documento_pago_id = x.id), 0)) reembolsable
  FROM ven_documentos x INNER JOIN ven_tipos_documento tx ON tx.id = x.tipo_documento_id
  WHERE x." & col & " = @e AND tx.genero = 'DEVOLUCION' AND tx.naturaleza = 'ABONO' AND tx.afecta_cxc_cxp = true
    AND x.estatus <> 'CANCELADO' AND x.documento_referencia_id IS NOT NULL),
vt AS (
  SELECT r.id, GREATEST(0,
           COALESCE((SELECT SUM(p.importe) FROM ven_documentos_pagos p INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
                      WHERE p.documento_id = r.id AND fp.es_credito = false), 0)
         + COALESCE(r.saldo, 0)
         + COALESCE((SELECT SUM(a.importe_aplicado) FROM " & If(familia = FamiliaCobranza.Cliente, "cxc_documentos_aplicaciones", "cxp_documentos_aplicaciones") & " a INNER JOIN ven_documentos y ON y.id = a.documento_pago_id
                      WHERE a.documento_cargo_id = r.id AND y.estatus <> 'CANCELADO'), 0)
         + COALESCE((SELECT SUM(d2.importe) FROM dv d2 WHERE d2.ref_id = r.id), 0)
         - ABS(r.total)) excedente
  FROM ven_documentos r WHERE r.id IN (SELECT ref_id FROM dv))
SELECT dv.id, LEAST(dv.reembolsable, GREATEST(0, vt.excedente
         - COALESCE(SUM(dv.reembolsable) OVER (PARTITION BY dv.ref_id ORDER BY dv.id ROWS BETWEEN UNBOUNDED PRECEDING AND 1 PRECEDING), 0)))
FROM dv INNER JOIN vt ON vt.id = dv.ref_id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@e", entidadId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' Only positive amounts are kept, so null or zero refunds leave the
                        ' devolution row unchanged.
                        If Not rd.IsDBNull(1) AndAlso rd.GetDecimal(1) > 0 Then reembDevolucion(rd.GetInt64(0)) = rd.GetDecimal(1)
                    End While
                End Using
            End Using
            ' A devolution row starts with cargo 0 and abono equal to its full total. Adding the
            ' refund as cargo makes a fully refunded 200 devolution net 200 - 200 = 0 instead of
            ' lowering the balance.
            If reembDevolucion.Count > 0 Then
                For i = 0 To docs.Count - 1
                    Dim r As Decimal
                    If reembDevolucion.TryGetValue(docs(i).Id, r) Then
                        ' The tuple is a value type, so it is copied, changed and written back
                        ' into the list; changing docs(i) in place would not compile.
                        Dim e = docs(i)
                        e.Importe = e.Importe + r
                        docs(i) = e
                    End If
                Next
            End If

            ' 3) insertar con saldo corrido
            Dim saldo As Decimal = 0D
            ' The running saldo adds cargo minus abono in the query's fecha and id order. The last
            ' row's saldo is the entity balance that Verificar and MoverDocumentoNeutro read.
            For Each st In docs
                saldo += st.Importe - st.Ajuste.Abono
                Using ins As New Npgsql.NpgsqlCommand(
                    "INSERT INTO " & nombreTabla & " (" & col & ", fecha, documento_id, documento_folio, tipo_codigo, tipo_nombre, concepto, cargo, abono, saldo, sucursal_id, usuario_id) " &
                    "VALUES (@e,@f,@doc,@folio,@tipo,@tipoNom,@con,@cargo,@abono,@saldo,@suc,@usr)", cn)
                    ins.Transaction = tx
                    ins.Parameters.AddWithValue("@e", entidadId)
                    ins.Parameters.AddWithValue("@f", st.Fecha)
                    ins.Parameters.AddWithValue("@doc", st.Id)
                    ins.Parameters.AddWithValue("@folio", st.Folio)
                    ins.Parameters.AddWithValue("@tipo", st.TipoCodigo)
                    ins.Parameters.AddWithValue("@tipoNom", st.TipoNombre)
                    ' An empty concept is stored as NULL, and ObtenerLedger turns it back into ""
                    ' with COALESCE.
                    ins.Parameters.AddWithValue("@con", If(String.IsNullOrEmpty(st.Concepto), CType(DBNull.Value, Object), st.Concepto))
                    ins.Parameters.AddWithValue("@cargo", st.Importe)
                    ins.Parameters.AddWithValue("@abono", st.Ajuste.Abono)
                    ins.Parameters.AddWithValue("@saldo", saldo)
                    ins.Parameters.AddWithValue("@suc", If(st.Ajuste.Suc.HasValue, CType(st.Ajuste.Suc.Value, Object), DBNull.Value))
                    ins.Parameters.AddWithValue("@usr", If(st.Ajuste.Usu.HasValue, CType(st.Ajuste.Usu.Value, Object), DBNull.Value))
                    ins.ExecuteNonQuery()
                End Using
            Next
        Finally
            RestaurarOrigen(cn, tx, origenPrevio)
        End Try
    End Sub

    ''' <summary>Mueve atómicamente el renglón de ledger generado por el alta de un documento neutro
    ''' (pago/cancelación/devolución) de la entidad residual a la entidad con movimiento posterior
    ''' existente. Solo actúa si es claramente de un movimiento (un renglón ≈0); si no, devuelve False.</summary>
    Public Function MoverDocumentoNeutro(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                         familia As FamiliaCobranza, documentoId As Long, anteriorId As Integer, nuevoId As Integer) As Boolean
        ' In mass mode the move reports success without doing anything, because the final bulk
        ' rebuild regenerates every row.
        If ModoReconstruccionMasiva Then Return True
        Dim nombreTabla = Tabla(familia)
        Dim col = ColumnaEntidad(familia)

        Dim filas As Long, neto As Decimal
        ' This counts the rows and sums the net of this document under the old entity only, and
        ' the count and sum feed the guard below.
        Using cmd As New Npgsql.NpgsqlCommand("SELECT COUNT(*), COALESCE(SUM(cargo - abono),0) FROM " & nombreTabla & " WHERE documento_id=@d AND " & col & "=@a", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@d", documentoId) : cmd.Parameters.AddWithValue("@a", anteriorId)
            Using rd = cmd.ExecuteReader() : rd.Read() : filas = rd.GetInt64(0) : neto = rd.GetDecimal(1) : End Using
        End Using

        ' Red de seguridad: si NO luce como un movimiento liviano, no arriesgues un UPDATE.
        If filas > 1 OrElse Math.Abs(neto) > 0.005D Then Return False
        ' A document with no row under the old entity counts as a successful move.
        If filas = 0 Then Return True ' nada que mover

        Dim origenPrevio = MarcarOrigenLedger(cn, tx)
        Try
            ' Atómico: reasigna la entidad y recalcula el saldo corrido del renglón en UN solo statement.
            Using upd As New Npgsql.NpgsqlCommand(
                "UPDATE " & nombreTabla & " m SET " & col & "=@n, " &
                "saldo = COALESCE((SELECT p.saldo FROM " & nombreTabla & " p WHERE p." & col & "=@n AND p.fecha <= m.fecha ORDER BY p.fecha DESC, p.id DESC LIMIT 1), 0) + (m.cargo - m.abono), " &
                "reconstruido_en = now() WHERE m.documento_id=@d AND m." & col & "=@a", cn)
                upd.Transaction = tx : upd.Parameters.AddWithValue("@n", nuevoId) : upd.Parameters.AddWithValue("@d", documentoId) : upd.Parameters.AddWithValue("@a", anteriorId)
                upd.ExecuteNonQuery()
            End Using
        Finally
            RestaurarOrigen(cn, tx, origenPrevio)
        End Try
        Return True
    End Function

    ''' <summary>Reconstruye la entidad del documento indicado dentro de una transacción.</summary>
    Public Sub ReconstruirPorDocumento(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, documentoId As Long)
        ' A document can carry both ids, in which case the client ledger and the supplier ledger
        ' are both rebuilt.
        Dim cli As Integer? = Nothing, pro As Integer? = Nothing
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT d.cliente_id, d.proveedor_id FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE d.id=@id AND t.afecta_cxc_cxp=true", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                ' When the document is missing or its type does not affect cxc or cxp, nothing is
                ' rebuilt. Returning inside the Using blocks still disposes the reader and the
                ' command.
                If Not rd.Read() Then Return
                If Not rd.IsDBNull(0) Then cli = rd.GetInt32(0)
                If Not rd.IsDBNull(1) Then pro = rd.GetInt32(1)
            End Using
        End Using
        If cli.HasValue Then Reconstruir(cn, tx, FamiliaCobranza.Cliente, cli.Value)
        If pro.HasValue Then Reconstruir(cn, tx, FamiliaCobranza.Proveedor, pro.Value)
    End Sub

    ''' <summary>Reconstruye el ledger de TODAS las entidades que tienen documentos de cobranza/pago o
    ''' movimientos en el ledger. Devuelve el número de entidades reconstruidas.</summary>
    Public Function ReconstruirTodo(familia As FamiliaCobranza) As Integer
        Dim col = ColumnaEntidad(familia)
        Dim ids As New List(Of Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The UNION also picks up entities that only have ledger rows, so the rebuild deletes
            ' rows left behind for entities with no qualifying documents.
            Using cmd As New Npgsql.NpgsqlCommand("SELECT DISTINCT ent FROM (
  SELECT d." & col & " ent FROM ven_documentos d
    INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
   WHERE d." & col & " IS NOT NULL AND t.afecta_cxc_cxp=true
  UNION
  SELECT m." & col & " ent FROM " & Tabla(familia) & " m WHERE m." & col & " IS NOT NULL
) x WHERE ent IS NOT NULL", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        If Not rd.IsDBNull(0) Then ids.Add(rd.GetInt32(0))
                    End While
                End Using
            End Using
        End Using
        ' Each entity is rebuilt in its own connection and transaction. An exception stops the
        ' loop, and entities already processed stay committed. The return value counts every id
        ' visited, including ids skipped in mass mode.
        For Each eid In ids
            Reconstruir(familia, eid)
        Next
        Return ids.Count
    End Function

    ''' <summary>Verifica el ledger contra los documentos: por entidad, saldo del movimiento más
    ''' reciente del ledger vs. saldo neto de los documentos. Devuelve las divergencias.</summary>
    Public Function Verificar(familia As FamiliaCobranza) As DataTable
        Dim col = ColumnaEntidad(familia)
        Dim nombreTabla = Tabla(familia)
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' For each client or supplier, the latest ledger saldo (by fecha desc, then id desc)
            ' is compared with the saldo of ABIERTO CARGO documents minus ABIERTO ABONO documents.
            ' Only gaps of at least 0.01 are returned, largest first, so entities with neither
            ' rows nor documents (0 vs 0) never appear.
            Dim sql As String =
                "SELECT * FROM (SELECT e.id entidad_id, e.nombre,
  COALESCE((SELECT m.saldo FROM " & nombreTabla & " m WHERE m." & col & "=e.id ORDER BY m.fecha DESC, m.id DESC LIMIT 1),0) saldo_ledger,
  COALESCE((SELECT SUM(d.saldo) FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id
           WHERE d." & col & "=e.id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d.estatus='ABIERTO'),0)
  - COALESCE((SELECT SUM(d.saldo) FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id
           WHERE d." & col & "=e.id AND t.afecta_cxc_cxp=true AND t.naturaleza='ABONO' AND d.estatus='ABIERTO'),0) saldo_documentos
FROM " & If(familia = FamiliaCobranza.Cliente, "cat_clientes", "cat_proveedores") & " e) v
WHERE ABS(v.saldo_ledger - v.saldo_documentos) >= 0.01
ORDER BY ABS(v.saldo_ledger - v.saldo_documentos) DESC"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Movimientos del ledger de una entidad (estado de cuenta) en el rango.</summary>
    Public Function ObtenerLedger(familia As FamiliaCobranza, entidadId As Integer,
                                  desde As Date?, hasta As Date?) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Both bounds are inclusive by calendar day. The upper bound uses "< hasta + 1 day" so
            ' entries timed later on the hasta day are still included.
            Dim sql As String = "SELECT fecha, documento_folio folio, tipo_nombre tipo, COALESCE(concepto,'') concepto, cargo, abono, saldo
FROM " & Tabla(familia) & " WHERE " & ColumnaEntidad(familia) & "=@e"
            If desde.HasValue Then sql &= " AND fecha >= @desde"
            If hasta.HasValue Then sql &= " AND fecha < (@hasta + INTERVAL '1 DAY')"
            sql &= " ORDER BY fecha, id"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@e", entidadId)
                If desde.HasValue Then da.SelectCommand.Parameters.AddWithValue("@desde", desde.Value.Date)
                If hasta.HasValue Then da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Value.Date)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Abonos de clientes/proveedores (y la sesión de caja donde se generaron) para el
    ''' reporte Estado de cuenta. Se filtra por entidad y/o rango.</summary>
    Public Function ObtenerAbonos(familia As FamiliaCobranza, entidadId As Integer?,
                                  desde As Date?, hasta As Date?, Optional usuarioId As Integer = 0,
                                  Optional cajaId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim col = ColumnaEntidad(familia)
            Dim tablaEnt = If(familia = FamiliaCobranza.Cliente, "cat_clientes", "cat_proveedores")
            ' The user's scope is only looked up when no entity is given. With an entity, alcance
            ' is Nothing and no user filter applies.
            Dim alcance = If(entidadId.HasValue, Nothing, TesoreriaPos.AlcanceConsulta(usuarioId, Sesion.SucursalPrincipalID))
            Dim filtrarUsuario = (alcance IsNot Nothing AndAlso Not alcance.VeTodo)
            Dim sql As String =
                "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & " folio, d.fecha, td.nombre tipo, d.total, d.estatus, COALESCE(x.nombre,'') contraparte, COALESCE(u.nombre, u.usuario::text, '') usuario, CASE WHEN d.caja_sesion_id IS NULL THEN '' ELSE 'Caja' END origen, COALESCE(cj.codigo::text,'') caja
FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
LEFT JOIN " & tablaEnt & " x ON x.id = d." & col & " LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id LEFT JOIN cat_cajas cj ON cj.id = s.caja_id
WHERE td.codigo = @t"
            If entidadId.HasValue Then
                sql &= " AND d." & col & "=@e"
            Else
                ' Sin entidad concreta: limitar a cobranza real (entidad definida) y, si el
                ' usuario está delimitado, a su ruta.
                sql &= " AND d." & col & " IS NOT NULL"
                If filtrarUsuario Then
                    ' With access to every cash register, the user sees their own documents plus
                    ' any document created in a cash session. Otherwise, only documents whose user
                    ' or session opener is in alcance.Ruta are shown.
                    sql &= If(alcance.TodasLasCajas,
                        " AND (d.usuario_id = @u OR d.caja_sesion_id IS NOT NULL)",
                        " AND (d.usuario_id = ANY(@ruta) OR s.usuario_apertura_id = ANY(@ruta))")
                End If
            End If
            ' s comes from a LEFT JOIN, so filtering on s.caja_id drops every document that has no
            ' cash session.
            If cajaId.HasValue Then sql &= " AND s.caja_id = @caja"
            If desde.HasValue Then sql &= " AND d.fecha >= @desde"
            If hasta.HasValue Then sql &= " AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' Results are newest first and capped at 200 rows whatever the filters.
            sql &= " ORDER BY d.fecha DESC, d.id DESC LIMIT 200"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                If entidadId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@e", entidadId.Value)
                If filtrarUsuario Then
                    If alcance.TodasLasCajas Then
                        da.SelectCommand.Parameters.AddWithValue("@u", usuarioId)
                    Else
                        da.SelectCommand.Parameters.AddWithValue("@ruta", alcance.Ruta)
                    End If
                End If
                If cajaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                ' The document type code depends only on the family, and @t is always bound
                ' because the base WHERE clause requires it.
                da.SelectCommand.Parameters.AddWithValue("@t", If(familia = FamiliaCobranza.Cliente, "DE0101", "AS0101"))
                If desde.HasValue Then da.SelectCommand.Parameters.AddWithValue("@desde", desde.Value.Date)
                If hasta.HasValue Then da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Value.Date)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function
End Module

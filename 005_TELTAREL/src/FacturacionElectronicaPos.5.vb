' Ticket search and invoicing queries for the point of sale, run against PostgreSQL through
' Npgsql. Each public function opens its own connection from Conexion.ObtenerConexion and builds
' SQL that splices in fragments from FolioDocumento, PanelFacturasPos, ImpresionesCfdiPos and
' Sesion. The search and listing functions add optional filters and bind only the parameters whose
' placeholders were written. The customer change locks the document row, checks every
' precondition, updates it, adjusts LedgerCobranzaPos and commits in one transaction, then logs
' afterwards. FormaPagoSatDeTicket opens nothing; it runs inside a connection and transaction the
' caller already holds.
Imports Npgsql
Imports NpgsqlTypes

Partial Public Module FacturacionElectronicaPos

    ''' <summary>
    ''' Busca tickets para facturar (o ya facturados) por folio, rango de fechas, turno, caja, cliente o monto.
    ''' </summary>
    Public Function BuscarTicketsParaFacturar(sucursalId As Integer, desde As DateTime, hasta As DateTime,
                                              folio As Long, soloTurnoId As Long,
                                              Optional soloFacturadas As Boolean = False,
                                              Optional cajaCodigo As String = "", Optional clienteId As Integer = 0,
                                              Optional monto As Decimal = 0, Optional pendientesCliente As Boolean = False) As DataTable
        ' Modo pendientes: trae todos los tickets del cliente que aun no estan facturados, sin filtro de fecha,
        ' para que pueda facturar un saldo pendiente aunque su ticket sea viejo.
        Dim modoPendientes As Boolean = pendientesCliente AndAlso clienteId > 0 AndAlso folio <= 0 AndAlso Not soloFacturadas
        ' Filled once by the adapter and returned as is; an empty table means no ticket matched.
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' The CASE for estado_fiscal is checked top to bottom and the first match wins, so a
            ' cancelled ticket that also has a UUID shows CANCELADO. Parts count as complete
            ' within 5 cents: with total 100.00, parts summing 99.96 give FACTURADO EN PARTES and
            ' 99.90 gives FACTURADO PARCIAL. The text ends in "WHERE ", so one of the two branches
            ' below must always add the first condition.
            Dim sql As String =
                "SELECT d.id, d.folio, " & FolioDocumento.FragmentoSql("d") & " folio_texto, d.fecha, s.nombre sucursal, d.sucursal_id," & vbCrLf &
                "  COALESCE(c.nombre,'Publico en general') cliente, d.cliente_id, (d.cliente_id IS NULL) es_mostrador, d.total, d.saldo, d.estatus, COALESCE(cj.codigo::text,'') caja," & vbCrLf &
                "  COALESCE(d.cfdi_uuid,'') cfdi_uuid, td.nombre tipo_documento, COALESCE(d.cfdi_ultimo_error,'') motivo," & vbCrLf &
                "  CASE WHEN d.estatus='CANCELADO' THEN 'CANCELADO'" & vbCrLf &
                "       WHEN d.cfdi_uuid IS NOT NULL AND COALESCE(d.cfdi_estatus,'')='CANCELADO' THEN 'FACTURA CANCELADA'" & vbCrLf &
                "       WHEN d.cfdi_uuid IS NOT NULL AND COALESCE(d.cfdi_estatus,'')='CANCELACION_PENDIENTE' THEN 'CANCELACION PENDIENTE'" & vbCrLf &
                "       WHEN d.cfdi_uuid IS NOT NULL THEN 'TIMBRADO'" & vbCrLf &
                "       WHEN EXISTS (SELECT 1 FROM ven_documentos_global_detalle g WHERE g.documento_id=d.id) THEN 'EN GLOBAL'" & vbCrLf &
                "       WHEN EXISTS (SELECT 1 FROM ven_factura_ticket_partes pt WHERE pt.ticket_id=d.id) THEN CASE WHEN (SELECT COALESCE(SUM(pt.total_linea),0) FROM ven_factura_ticket_partes pt WHERE pt.ticket_id=d.id) >= d.total - 0.05 THEN 'FACTURADO EN PARTES' ELSE 'FACTURADO PARCIAL' END" & vbCrLf &
                "       WHEN d.cfdi_ultimo_error IS NOT NULL THEN 'NO SE TIMBRO'" & vbCrLf &
                "       ELSE 'POR FACTURAR' END estado_fiscal," & vbCrLf &
                "  " & PanelFacturasPos.FormaPagoSql("d") & " forma_pago, " & PanelFacturasPos.MetodoSql("d") & " metodo, " & PanelFacturasPos.UsoSql("d", "c") & " uso_cfdi" &
                ImpresionesCfdiPos.ColumnasSql("d") & vbCrLf &
                "FROM ven_documentos d" & vbCrLf &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbCrLf &
                "LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id" & vbCrLf &
                "LEFT JOIN cat_cajas cj ON cj.id = cs.caja_id" & vbCrLf &
                "WHERE "

            ' Invoiced mode widens the accepted document type codes. It keeps only rows that were
            ' stamped, or whose stamping failed and that are not cancelled.
            If soloFacturadas Then
                sql &= "td.codigo IN ('VS0201','VS0104','VS0106','VN0501','VN0502') " &
                       "AND (d.cfdi_uuid IS NOT NULL OR (d.cfdi_ultimo_error IS NOT NULL AND d.estatus <> 'CANCELADO'))"
            Else
                sql &= "td.codigo='VS0201'"
            End If

            ' A folio wins over every other mode: with a folio, neither the date range nor the
            ' pending filter is written. modoPendientes already requires folio <= 0, so the ElseIf
            ' cannot hide a folio.
            If folio > 0 Then
                sql &= " AND d.folio=@f"
            ElseIf modoPendientes Then
                ' Tickets pendientes del cliente: no cancelados, no timbrados, ni en global ni facturados en partes.
                sql &= " AND d.estatus <> 'CANCELADO' AND d.cfdi_uuid IS NULL" &
                       " AND NOT EXISTS (SELECT 1 FROM ven_documentos_global_detalle g WHERE g.documento_id = d.id)" &
                       " AND NOT EXISTS (SELECT 1 FROM ven_factura_ticket_partes pt WHERE pt.ticket_id = d.id)"
            Else
                ' Adding a day and comparing with < keeps every time on the hasta day. When desde
                ' and hasta are the same date, the whole day is returned.
                sql &= " AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            End If
            ' Outside invoiced mode, a shift filters by its exact cash session. In invoiced mode
            ' the block below filters instead by the register that session belongs to, so any
            ' session of that register matches.
            If soloTurnoId > 0 AndAlso Not soloFacturadas Then sql &= " AND d.caja_sesion_id=@t"
            If soloTurnoId > 0 Then
                If soloFacturadas Then
                    ' This overwrites the caller's branch with the session's main branch, so the
                    ' branch filter below and @s use that value and not the argument.
                    sucursalId = Sesion.SucursalPrincipalID
                    sql &= " AND cs.caja_id = (SELECT caja_id FROM ven_caja_sesiones WHERE id=@t)"
                End If
            End If
            ' With no branch given, users without access to all branches are held to their
            ' permitted list. An empty list writes 1=0 and the query returns no rows.
            If sucursalId > 0 Then
                sql &= " AND d.sucursal_id=@s"
            ElseIf Not Sesion.AccesoTodasSucursales Then
                sql &= If(Sesion.SucursalesPermitidas.Count > 0, " AND d.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")", " AND 1=0")
            End If
            ' The company restriction always goes on the branch's company, whatever mode was
            ' chosen.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            Dim caja = Not String.IsNullOrWhiteSpace(cajaCodigo)
            ' The code is compared as text. The bound value is trimmed, so spaces around the typed
            ' register code do not affect the match.
            If caja Then sql &= " AND cj.codigo::text=@caja"
            If clienteId > 0 Then sql &= " AND d.cliente_id=@cli"
            ' Acota por monto con holgura: el cliente suele indicar un total redondo y el saldo real trae
            ' centavos; se traen los tickets cuyo total esta dentro de 5% del monto, con minimo 1 peso.
            Dim holgura = If(monto > 0, Math.Max(Math.Round(monto * 0.05D, 2), 1D), 0D)
            ' Worked tolerance: monto 100 gives 5.00, range 95 to 105; monto 10 gives 0.50, raised
            ' to 1, range 9 to 11. BETWEEN includes both ends.
            If monto > 0 Then sql &= " AND d.total BETWEEN @m1 AND @m2"
            ' Newest first, capped at 1000 rows in pending mode and 300 otherwise. Older matches
            ' past the cap are not returned.
            sql &= " ORDER BY d.fecha DESC LIMIT " & If(modoPendientes, "1000", "300")
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Each parameter is added under the same condition that wrote its placeholder
                ' above, so the text and the bindings stay paired.
                If caja Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaCodigo.Trim())
                If clienteId > 0 Then da.SelectCommand.Parameters.AddWithValue("@cli", clienteId)
                If monto > 0 Then
                    da.SelectCommand.Parameters.AddWithValue("@m1", monto - holgura)
                    da.SelectCommand.Parameters.AddWithValue("@m2", monto + holgura)
                End If
                ' This repeats the folio/pending/date choice made when building the text, so
                ' @desde and @hasta are bound only when the date clause exists.
                If folio > 0 Then
                    da.SelectCommand.Parameters.AddWithValue("@f", folio)
                ElseIf Not modoPendientes Then  ' Modo pendientes: sin filtro de fecha (todos los del cliente).
                    da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                    da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                End If
                ' @t serves both the session filter and the register subquery, whichever of the
                ' two was written.
                If soloTurnoId > 0 Then da.SelectCommand.Parameters.AddWithValue("@t", soloTurnoId)
                ' sucursalId may already hold Sesion.SucursalPrincipalID here if invoiced mode
                ' with a shift replaced it.
                If sucursalId > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function


    ''' <summary>
    ''' Cambia el cliente de un ticket de venta para volver a facturarlo.
    ''' Solo se permite si el ticket no esta timbrado, no esta cancelado, no tiene saldo y nunca paso
    ''' por la cuenta del cliente (credito o cobros aplicados). Todo en una transaccion; el ledger de
    ''' cobranza de ambos clientes se ajusta. Devuelve el nombre del cliente asignado.
    ''' </summary>
    Public Function CambiarClienteDocumento(documentoId As Long, clienteId As Integer, usuarioId As Integer) As String
        ' Validated before any connection is opened, so a missing customer costs no database work.
        If clienteId <= 0 Then Throw New InvalidOperationException("Elige el cliente al que se va a facturar.")
        Dim viejoNombre As String = ""
        Dim nuevoNombre As String = ""
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Every read and write below shares this transaction. The checks and the update
            ' therefore see one consistent state, and any exception leaves nothing committed.
            Using tx = cn.BeginTransaction
                Dim clienteAnt As Integer?, uuid As String, estatus As String, genero As String
                Dim saldo As Decimal, empresaDoc As Integer
                ' FOR UPDATE OF d locks only the document row, not the joined type, branch or
                ' customer rows. A concurrent stamp or cancel of this ticket waits until this
                ' transaction ends.
                Using cmd As New NpgsqlCommand("SELECT d.cliente_id, COALESCE(d.cfdi_uuid,''), d.estatus, td.genero, d.saldo, s.empresa_id," &
                        " COALESCE(c.nombre,'Publico en general') FROM ven_documentos d" &
                        " JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" &
                        " JOIN sis_sucursales s ON s.id = d.sucursal_id" &
                        " LEFT JOIN cat_clientes c ON c.id = d.cliente_id WHERE d.id=@id FOR UPDATE OF d", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Using rd = cmd.ExecuteReader()
                        If Not rd.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                        ' A null customer is a counter sale; clienteAnt stays Nothing and later
                        ' decides which ledger steps run.
                        clienteAnt = If(rd.IsDBNull(0), CType(Nothing, Integer?), rd.GetInt32(0))
                        uuid = rd.GetString(1)
                        estatus = rd.GetString(2)
                        genero = rd.GetString(3)
                        saldo = rd.GetDecimal(4)
                        empresaDoc = rd.GetInt32(5)
                        viejoNombre = rd.GetString(6)
                    End Using
                End Using
                ' Un ticket timbrado no se toca: su receptor ya quedo sellado en el CFDI.
                If uuid <> "" Then
                    Throw New InvalidOperationException("Este ticket ya esta timbrado (UUID " & uuid &
                        "): su receptor quedo sellado. Para corregirlo se cancela el CFDI y se vuelve a facturar.")
                End If
                If String.Equals(estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("El ticket esta cancelado.")
                If Not String.Equals(genero, "VENTA", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("Solo se cambia el cliente de una venta.")
                ' Returning here disposes the transaction without committing. Nothing was written,
                ' so the result is unchanged and no log entry is made.
                If clienteAnt.HasValue AndAlso clienteAnt.Value = clienteId Then
                    Return viejoNombre ' ya esta asignado a ese cliente
                End If
                ' Nunca mover un ticket con deuda a credito o liquidado desde la cuenta del cliente:
                ' ese saldo es del cliente original.
                If saldo <> 0D Then
                    Throw New InvalidOperationException("Este ticket tiene saldo pendiente (esta a credito): " &
                        "el cliente es el que debe, y cambiarlo moveria su deuda a otro.")
                End If
                ' One scalar combines both tests: any payment with a credit form of payment, or
                ' any receivable application where the ticket is either the charge or the payment.
                ' Either one blocks the change.
                Using cmdC As New NpgsqlCommand("SELECT EXISTS (" &
                        "SELECT 1 FROM ven_documentos_pagos p JOIN cat_formas_pago f ON f.id = p.forma_pago_id" &
                        " WHERE p.documento_id=@id AND f.es_credito)" &
                        " OR EXISTS (SELECT 1 FROM cxc_documentos_aplicaciones" &
                        " WHERE documento_cargo_id=@id OR documento_pago_id=@id)", cn)
                    cmdC.Transaction = tx
                    cmdC.Parameters.AddWithValue("@id", documentoId)
                    If Convert.ToBoolean(cmdC.ExecuteScalar()) Then
                        Throw New InvalidOperationException("Este ticket pasa por la cuenta del cliente (credito " &
                            "o cobros aplicados): su cliente no se puede cambiar.")
                    End If
                End Using
                ' Un ticket con documentos dependientes vivos no se mueve.
                MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoId)
                ' El cliente nuevo debe ser de la misma empresa y estar activo.
                Using cmdN As New NpgsqlCommand("SELECT nombre, empresa_id, activo FROM cat_clientes WHERE id=@c", cn)
                    cmdN.Transaction = tx
                    cmdN.Parameters.AddWithValue("@c", clienteId)
                    Using rd = cmdN.ExecuteReader()
                        If Not rd.Read() Then Throw New InvalidOperationException("Cliente no encontrado.")
                        ' The new customer's company is compared with the company of the
                        ' document's branch, read in the first query. Checks run in order: not
                        ' found, other company, inactive.
                        If rd.GetInt32(1) <> empresaDoc Then Throw New InvalidOperationException("Ese cliente es de otra empresa.")
                        If Not rd.GetBoolean(2) Then Throw New InvalidOperationException("Ese cliente esta inactivo.")
                        nuevoNombre = rd.GetString(0)
                    End Using
                End Using
                ' uso_cfdi = NULL: el uso guardado en el documento era del cliente anterior; se vuelve
                ' a tomar el default del receptor nuevo.
                Using cmdU As New NpgsqlCommand("UPDATE ven_documentos SET cliente_id=@c, uso_cfdi=NULL," &
                        " updated_at=CURRENT_TIMESTAMP" &
                        " WHERE id=@id AND cfdi_uuid IS NULL AND estatus<>'CANCELADO'", cn)
                    cmdU.Transaction = tx
                    cmdU.Parameters.AddWithValue("@c", clienteId)
                    cmdU.Parameters.AddWithValue("@id", documentoId)
                    ' The WHERE repeats the stamp and cancel conditions as a guard. If no row is
                    ' updated, the exception rolls back the transaction and the earlier checks
                    ' have no effect.
                    If cmdU.ExecuteNonQuery() <> 1 Then
                        Throw New InvalidOperationException("El ticket cambio mientras tanto (se timbro o se cancelo): su cliente ya no se puede cambiar.")
                    End If
                End Using
                ' Se intenta mover el documento de un cliente a otro en el ledger; si no se puede,
                ' se reconstruyen los agregados de ambos clientes.
                If Not (clienteAnt.HasValue AndAlso
                        LedgerCobranzaPos.MoverDocumentoNeutro(cn, tx, FamiliaCobranza.Cliente, documentoId, clienteAnt.Value, clienteId)) Then
                    ' MoverDocumentoNeutro runs only when there was a previous customer. If there
                    ' was none, or the move returns False, the aggregates are rebuilt: the
                    ' previous customer's when there is one, and the new customer's every time. A
                    ' counter ticket therefore rebuilds only the new customer.
                    If clienteAnt.HasValue Then LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Cliente, clienteAnt.Value)
                    LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Cliente, clienteId)
                End If
                ' Only reached after every check and the ledger step succeed; the log entry and
                ' the return happen after this point.
                tx.Commit()
            End Using
        End Using
        ' Bitacora fuera de la transaccion: un fallo al registrarla no debe reportar como error
        ' un cambio de cliente ya confirmado.
        Try
            ' Any exception from the log call is swallowed, so the caller still receives the new
            ' name. The text uses the names read inside the transaction.
            Bitacora.RegistrarBitacora("TICKET_CLIENTE_CAMBIADO", "ven_documentos", documentoId,
                "Cliente para facturar: " & viejoNombre & " -> " & nuevoNombre & " (usuario " & usuarioId & ")")
        Catch
        End Try
        Return nuevoNombre
    End Function

    ''' <summary>
    ''' Lists sales documents that are still open to invoicing: not stamped, not cancelled, not in a
    ''' global invoice and not fully covered by parts, within the day range. Each row carries the
    ''' CFDI use, method and form of payment to suggest, plus flags saying whether use and form may
    ''' be edited.
    ''' </summary>
    Public Function ObtenerDocumentosPorFacturar(sucursalId As Integer?, desde As DateTime, hasta As DateTime,
                                                 Optional cajaId As Integer? = Nothing) As DataTable
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Dim dt As New DataTable
            ' Use: a global invoice with no customer and a return get fixed codes; otherwise the
            ' document's own use, then the customer's default, then empty. Method: the stored one,
            ' else PUE for globals, PPD for open documents with a positive balance, PUE otherwise.
            ' When the resolved method is PPD the form is '99'. Otherwise the form is the stored
            ' one, then the first non-'99' payment, then the largest applied receipt, then empty.
            ' Parts use a half-cent margin: with total 100, parts of 99.996 drop the row and 99.99
            ' keeps it. Returns appear only if the document they reference is already stamped.
            Dim sql As String =
                "SELECT d.id, d.fecha, " & FolioDocumento.FragmentoSql("d") & " folio, td.nombre tipo, s.nombre sucursal, COALESCE(c.nombre,'Publico en general') cliente, d.total," & vbCrLf &
                "  d.cliente_id, td.genero, td.codigo codigo_tipo, (COALESCE(d.cfdi_intentos,0) > 0 OR d.cfdi_ultimo_error IS NOT NULL) factura_pedida," & vbCrLf &
                "  CASE WHEN td.genero='FACTURA_GLOBAL' AND d.cliente_id IS NULL THEN 'S01' WHEN td.genero='DEVOLUCION' THEN 'G02'" & vbCrLf &
                "       ELSE COALESCE(NULLIF(d.uso_cfdi,''), c.uso_cfdi_default::text, '') END uso_cfdi," & vbCrLf &
                "  (td.genero <> 'DEVOLUCION' AND d.cliente_id IS NOT NULL) uso_cambiable," & vbCrLf &
                "  COALESCE(NULLIF(d.cfdi_metodo_pago,''), CASE WHEN td.genero='FACTURA_GLOBAL' THEN 'PUE' WHEN d.estatus='ABIERTO' AND COALESCE(d.saldo,0) > 0 THEN 'PPD' ELSE 'PUE' END) metodo_pago," & vbCrLf &
                "  CASE WHEN COALESCE(NULLIF(d.cfdi_metodo_pago,''), CASE WHEN td.genero='FACTURA_GLOBAL' THEN 'PUE' WHEN d.estatus='ABIERTO' AND COALESCE(d.saldo,0) > 0 THEN 'PPD' ELSE 'PUE' END)='PPD' THEN '99'" & vbCrLf &
                "       ELSE COALESCE(NULLIF(d.cfdi_forma_pago,'')," & vbCrLf &
                "         (SELECT fp.clave_sat FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=d.id AND fp.clave_sat<>'99' ORDER BY dp.id LIMIT 1)," & vbCrLf &
                "         (SELECT fp.clave_sat FROM cxc_documentos_aplicaciones a JOIN ven_documentos_pagos dp ON dp.documento_id=a.documento_pago_id JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id" & vbCrLf &
                "            WHERE a.documento_cargo_id=d.id AND fp.clave_sat<>'99' ORDER BY a.importe_aplicado DESC, dp.id LIMIT 1), '') END forma_pago," & vbCrLf &
                "  (td.genero='VENTA' AND td.naturaleza='CARGO') forma_cambiable," & vbCrLf &
                "  COALESCE((SELECT SUM(pt.total_linea) FROM ven_factura_ticket_partes pt WHERE pt.ticket_id=d.id),0) facturado_partes" & vbCrLf &
                "FROM ven_documentos d" & vbCrLf &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbCrLf &
                "WHERE (td.modulo_codigo='VENTAS' OR td.modulo_codigo='VTA')" & vbCrLf &
                "AND (" & vbCrLf &
                "  td.genero='FACTURA_GLOBAL'" & vbCrLf &
                "  OR (td.genero='VENTA' AND (td.naturaleza='CARGO' OR td.requiere_documento_referencia=true))" & vbCrLf &
                "  OR (td.genero='DEVOLUCION' AND d.documento_referencia_id IS NOT NULL AND EXISTS (SELECT 1 FROM ven_documentos rf WHERE rf.id=d.documento_referencia_id AND rf.cfdi_uuid IS NOT NULL))" & vbCrLf &
                ")" & vbCrLf &
                "AND d.cfdi_uuid IS NULL AND d.estatus <> 'CANCELADO'" & vbCrLf &
                "AND NOT EXISTS (SELECT 1 FROM ven_documentos_global_detalle g WHERE g.documento_id = d.id)" & vbCrLf &
                "AND COALESCE((SELECT SUM(pt.total_linea) FROM ven_factura_ticket_partes pt WHERE pt.ticket_id=d.id),0) < d.total - 0.005" & vbCrLf &
                "AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then sql &= " AND d.sucursal_id=@s"
            ' A register filters through all of its cash sessions, not a single shift.
            If cajaId.HasValue AndAlso cajaId.Value > 0 Then sql &= " AND d.caja_sesion_id IN (SELECT id FROM ven_caja_sesiones WHERE caja_id=@caja)"
            ' Same company restriction as the ticket search, applied to the branch's company.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            sql &= " ORDER BY d.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date) ' inclusivo por dia
                If cajaId.HasValue AndAlso cajaId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId.Value)
                da.Fill(dt)
            End Using
            ' Returning inside the Using still closes the connection; the table was already
            ' filled.
            Return dt
        End Using
    End Function

    ' Limite de pago en efectivo por factura (sis_empresa_configuracion.limite_efectivo_factura).
    ' Un limite de cero o negativo significa sin limite.
    Public Function LimiteEfectivoFactura() As Decimal
        ' Used when the configuration row with id 1 is missing; a null column is covered by the
        ' COALESCE in the query.
        Const DEFAULT_LIMITE As Decimal = 2000D
        Dim limite As Decimal = DEFAULT_LIMITE
        Using cn = Conexion.ObtenerConexion, k As New NpgsqlCommand("SELECT COALESCE(limite_efectivo_factura,2000) FROM sis_empresa_configuracion WHERE id=1", cn)
            cn.Open()
            Dim o = k.ExecuteScalar()
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then limite = Convert.ToDecimal(o)
        End Using
        ' Zero or negative means no limit and becomes Decimal.MaxValue, so any comparison of a
        ' cash amount against it passes.
        Return If(limite > 0, limite, Decimal.MaxValue)
    End Function

    ' Forma de pago SAT de un ticket: la guardada en el documento (si no es PPD), la del primer pago,
    ' o la del cobro aplicado de mayor importe; si no hay ninguna, '99'.
    Private Function FormaPagoSatDeTicket(cn As NpgsqlConnection, tx As NpgsqlTransaction, ticketId As Long) As String
        ' When the stored method is PPD the stored form is turned into empty text, so the search
        ' moves on to payments. An empty stored form does the same.
        Using cmd As New NpgsqlCommand("SELECT CASE WHEN COALESCE(cfdi_metodo_pago,'')='PPD' THEN '' ELSE COALESCE(cfdi_forma_pago,'') END FROM ven_documentos WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", ticketId)
            Dim o = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso Not IsDBNull(o) AndAlso o.ToString() <> "" Then Return o.ToString()
        End Using
        Using cmdP As New NpgsqlCommand("SELECT fp.clave_sat FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id=@id ORDER BY dp.id LIMIT 1", cn, tx)
            cmdP.Parameters.AddWithValue("@id", ticketId)
            Dim o = cmdP.ExecuteScalar()
            ' Only the earliest payment by id is read. If its key is '99', the search goes to
            ' receivable applications rather than to later payments.
            If o IsNot Nothing AndAlso Not IsDBNull(o) AndAlso o.ToString() <> "99" Then Return o.ToString()
        End Using
        ' Ties among applications are broken by larger applied amount, then larger payment amount,
        ' then lowest payment id, so the result is repeatable.
        Using cmdA As New NpgsqlCommand("SELECT fp.clave_sat FROM cxc_documentos_aplicaciones a INNER JOIN ven_documentos_pagos dp ON dp.documento_id = a.documento_pago_id INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE a.documento_cargo_id=@id AND fp.clave_sat <> '99' ORDER BY a.importe_aplicado DESC, dp.importe DESC, dp.id LIMIT 1", cn, tx)
            cmdA.Parameters.AddWithValue("@id", ticketId)
            Dim o = cmdA.ExecuteScalar()
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then Return o.ToString()
        End Using
        ' Reached when there is no stored form, no usable first payment and no application with a
        ' key other than '99'.
        Return "99"
    End Function

End Module

' Turns point-of-sale sale tickets into invoice documents in three ways: one ticket split into
' several cash invoices, several tickets of one customer merged into one invoice, and
' general-public tickets grouped under a global parent document. Each function validates and
' inserts inside one transaction on a single connection and commits before any stamping happens.
' The two grouping functions lock every ticket row with FOR UPDATE while they check it. The split
' and merge functions then call TimbrarDocumento after the commit, and on failure open a fresh
' connection that deletes the link rows and marks the unstamped invoice CANCELADO, which frees the
' tickets to be invoiced again.
Imports Npgsql

Partial Public Module FacturacionElectronicaPos

    ''' <summary>Factura un ticket en partes: cada parte sale en su propia factura en efectivo (PUE) y se timbra por separado.</summary>
    Public Function FacturarTicketEnPartes(ticketId As Long, usuarioId As Integer) As ResultadoFacturaEnPartesDTO
        ' Ids of the inserted invoices, in the order of the proposal's parts; the stamping loop
        ' walks this list by index, and a failure at index i cleans up every entry from i to the
        ' end.
        Dim documentosTimbrados As New List(Of Long)
        Dim resultado As New ResultadoFacturaEnPartesDTO()
        ' Declared outside the connection block because the log entry after the commit still uses
        ' it.
        Dim folioTicket As String = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim totalTicket As Decimal
                    Dim clienteId As Integer
                    Dim sucursalId As Integer
                    Dim monedaId As Integer
                    ' Runs inside the transaction before anything is written, so a rejected ticket
                    ' throws into the Catch below and leaves no rows.
                    ValidarTicketParaPartes(cn, tx, ticketId, folioTicket, totalTicket, clienteId, sucursalId, monedaId)

                    ' Gets the transaction too, so the proposal is built from the same uncommitted
                    ' view; an empty proposal is reported as a ticket with nothing left to
                    ' invoice.
                    Dim propuesta = ProponerPartesTicketTx(cn, tx, ticketId, folioTicket, totalTicket)
                    If propuesta.Facturas.Count = 0 Then _
                        Throw New InvalidOperationException("El ticket " & folioTicket & " ya esta facturado completo.")

                    ' VN0502 is the invoice type code used both here and in FacturarTicketsJuntos;
                    ' the global document below uses VN0501.
                    Dim tipoFactura = MotorDocumentosPos.ObtenerTipoDocumento(cn, "VN0502", tx)

                    For Each parte In propuesta.Facturas
                        ' Item1 is stored as serie and Item2 as folio in the insert that follows.
                        Dim folioFact = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoFactura.Id)
                        Dim documentoId As Long
                        ' Every part is written already paid, with saldo 0, LIQUIDADO, forma de
                        ' pago 01 and metodo PUE fixed in the SQL, and the new id comes back
                        ' through RETURNING.
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, cliente_id, folio, serie, usuario_id, moneda_id, subtotal, descuento_total, impuesto_total, total, saldo, estatus, observaciones, cfdi_forma_pago, cfdi_metodo_pago)
VALUES (@tipo, @suc, @cli, @folio, @serie, @usr, @mon, @sub, @desc, @imp, @tot, 0, 'LIQUIDADO', @obs, '01', 'PUE') RETURNING id", cn, tx)
                            cmd.Parameters.AddWithValue("@tipo", tipoFactura.Id)
                            cmd.Parameters.AddWithValue("@suc", sucursalId)
                            cmd.Parameters.AddWithValue("@cli", clienteId)
                            cmd.Parameters.AddWithValue("@folio", folioFact.Item2)
                            cmd.Parameters.AddWithValue("@serie", folioFact.Item1)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            ' Header amounts are summed from the part's lines: lines with
                            ' ImporteNeto 100 and 50 give a subtotal of 150.
                            cmd.Parameters.AddWithValue("@sub", parte.Renglones.Sum(Function(x) x.ImporteNeto))
                            cmd.Parameters.AddWithValue("@desc", parte.Renglones.Sum(Function(x) x.Descuento))
                            ' Tax is the sum of all five tax columns per line; lines with
                            ' Impuesto1 16 and 8 and the rest 0 give 24.
                            cmd.Parameters.AddWithValue("@imp", parte.Renglones.Sum(Function(x) x.Impuesto1 + x.Impuesto2 + x.Impuesto3 + x.Impuesto4 + x.Impuesto5))
                            ' The total is taken from the part as the proposal computed it, not
                            ' recomputed from the sums above.
                            cmd.Parameters.AddWithValue("@tot", parte.Total)
                            ' For the second of three parts this reads "Factura 2 de 3 del ticket"
                            ' followed by the ticket folio.
                            cmd.Parameters.AddWithValue("@obs", "Factura " & parte.Numero & " de " & propuesta.Facturas.Count & " del ticket " & folioTicket & " (efectivo, en partes).")
                            documentoId = Convert.ToInt64(cmd.ExecuteScalar())
                        End Using
                        ' One link row per line carries the quantity and amounts billed on this
                        ' invoice; FacturarTicketsJuntos counts these rows to refuse a ticket that
                        ' already has parts invoiced.
                        For Each r In parte.Renglones
                            Using cmd As New NpgsqlCommand("INSERT INTO ven_factura_ticket_partes (factura_id, ticket_id, detalle_id, cantidad, importe_neto, descuento_importe, impuesto_importe, impuesto2_importe, impuesto3_importe, impuesto4_importe, impuesto5_importe, total_linea)
VALUES (@f,@t,@d,@c,@n,@ds,@i1,@i2,@i3,@i4,@i5,@tl)", cn, tx)
                                cmd.Parameters.AddWithValue("@f", documentoId)
                                cmd.Parameters.AddWithValue("@t", ticketId)
                                cmd.Parameters.AddWithValue("@d", r.DetalleId)
                                cmd.Parameters.AddWithValue("@c", r.Cantidad)
                                cmd.Parameters.AddWithValue("@n", r.ImporteNeto)
                                cmd.Parameters.AddWithValue("@ds", r.Descuento)
                                cmd.Parameters.AddWithValue("@i1", r.Impuesto1)
                                cmd.Parameters.AddWithValue("@i2", r.Impuesto2)
                                cmd.Parameters.AddWithValue("@i3", r.Impuesto3)
                                cmd.Parameters.AddWithValue("@i4", r.Impuesto4)
                                cmd.Parameters.AddWithValue("@i5", r.Impuesto5)
                                cmd.Parameters.AddWithValue("@tl", r.Total)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                        ' Added only after its lines are written, so the list holds only invoices
                        ' whose rows reached the transaction.
                        documentosTimbrados.Add(documentoId)
                    Next
                    ' All parts become visible together; an exception anywhere above rolls back
                    ' every part of the ticket.
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' Se timbra factura por factura, en orden, fuera de la transaccion.
        resultado.Total = documentosTimbrados.Count
        ' Logged before stamping, so the entry lists every invoice created, including any that are
        ' cancelled below.
        Bitacora.RegistrarBitacora("GENERAR_FACTURA_TICKET_PARTES", "ven_documentos", ticketId,
            "Ticket " & folioTicket & " en " & documentosTimbrados.Count & " factura(s): " & String.Join(",", documentosTimbrados))
        ' Stamps in order and stops at the first failure: with three invoices and the second
        ' rejected, the first stays in Facturas, the second and third are cancelled, and Total
        ' stays 3.
        For i As Integer = 0 To documentosTimbrados.Count - 1
            Dim idDoc As Long = documentosTimbrados(i)
            Dim timbrado As ResultadoTimbradoDTO
            Try
                ' An exception is turned into a failed result so it goes through the same cleanup
                ' as a rejection.
                timbrado = TimbrarDocumento(idDoc, usuarioId)
            Catch ex As Exception
                timbrado = New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = ex.Message}
            End Try
            ' Set after the call, so the id is present on both successful and failed results.
            timbrado.DocumentoId = idDoc
            If timbrado.Exitoso Then
                resultado.Facturas.Add(timbrado)
            Else
                ' Se detiene al primer rechazo: esta factura y las que siguen no se
                ' timbraron, asi que se borran sus partes y su documento queda CANCELADO.
                For j As Integer = i To documentosTimbrados.Count - 1
                    ' Each remaining invoice is cleaned up in its own connection and transaction,
                    ' committed separately.
                    Using cn2 = Conexion.ObtenerConexion()
                        cn2.Open()
                        Using tx2 = cn2.BeginTransaction()
                            ' The EXISTS guard deletes the link rows only while the invoice has no
                            ' cfdi_uuid, so an invoice that did get stamped keeps its lines.
                            Using c2 As New NpgsqlCommand("DELETE FROM ven_factura_ticket_partes WHERE factura_id=@id AND EXISTS (SELECT 1 FROM ven_documentos WHERE id=@id AND cfdi_uuid IS NULL)", cn2, tx2)
                                c2.Parameters.AddWithValue("@id", documentosTimbrados(j))
                                c2.ExecuteNonQuery()
                            End Using
                            ' The rejected invoice's message is appended to every later invoice as
                            ' well, since they are cancelled because of it.
                            Using c3 As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO', observaciones = COALESCE(observaciones,'') || ' No se timbro: ' || @m WHERE id=@id AND cfdi_uuid IS NULL", cn2, tx2)
                                c3.Parameters.AddWithValue("@id", documentosTimbrados(j))
                                ' A null message becomes an empty string and the text is cut to
                                ' 300 characters before it is appended.
                                c3.Parameters.AddWithValue("@m", Left(If(timbrado.MensajeError, ""), 300))
                                c3.ExecuteNonQuery()
                            End Using
                            tx2.Commit()
                        End Using
                    End Using
                Next
                ' Falls back to a fixed text when the rejection carried no message.
                resultado.MensajeError = If(timbrado.MensajeError, "No se pudo timbrar.")
                Exit For
            End If
        Next
        ' Facturas holds only the stamped invoices; MensajeError is set only when a stamp failed.
        Return resultado
    End Function

    ''' <summary>
    ''' Factura varios tickets JUNTOS en UNA sola factura.
    ''' - Todos los tickets deben ser de la MISMA sucursal, de la MISMA forma de pago (cada forma sale en su propia factura),
    '''   CON UN CLIENTE especifico (los de publico en general van en la factura global), estar ya LIQUIDADOS,
    '''   no facturados antes y no incluidos ya en otra factura.
    ''' - Si los tickets se pagaron con EFECTIVO, la factura no puede pasar del limite en pesos
    '''   (LimiteEfectivoFactura); se reparten en varias facturas.
    ''' </summary>
    Public Function FacturarTicketsJuntos(ticketIds As List(Of Long), usuarioId As Integer) As ResultadoTimbradoDTO
        ' An empty or null list is refused before any connection is opened.
        If ticketIds Is Nothing OrElse ticketIds.Count = 0 Then Throw New InvalidOperationException("No hay tickets que facturar.")
        ' Duplicates are dropped and ids are sorted, so each ticket is locked once and overlapping
        ' calls take their row locks in the same order: {7, 3, 7} becomes {3, 7}.
        Dim ids = ticketIds.Distinct().OrderBy(Function(i) i).ToList()

        Dim idFactura As Long
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Left empty until the first ticket sets them; each later ticket must match or
                    ' the whole call throws.
                    Dim sucId As Integer? = Nothing, monId As Integer? = Nothing, cliId As Integer? = Nothing
                    Dim subtotal As Decimal, descuento As Decimal, impuesto As Decimal, totalTickets As Decimal
                    For Each id In ids
                        Using cmd As New NpgsqlCommand("SELECT d.sucursal_id, d.subtotal, d.descuento_total, d.impuesto_total, d.total, d.cfdi_uuid, td.naturaleza, td.genero, d.cliente_id, d.moneda_id, d.estatus, COALESCE(d.saldo,0), " &
                                FolioDocumento.FragmentoSql("d") & " FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn, tx)
                            cmd.Parameters.AddWithValue("@id", id)
                            Using dr = cmd.ExecuteReader()
                                If Not dr.Read() Then Throw New InvalidOperationException("Documento " & id & " no encontrado.")
                                ' Messages use the folio when there is one and fall back to the
                                ' numeric id.
                                Dim folio As String = If(dr.IsDBNull(12), id.ToString(), dr.GetString(12))
                                ' A non-empty cfdi_uuid means the ticket is already stamped on its
                                ' own.
                                If Not dr.IsDBNull(5) AndAlso dr.GetString(5) <> "" Then Throw New InvalidOperationException("El ticket " & folio & " ya esta facturado.")
                                If dr.GetString(6) <> "CARGO" OrElse dr.GetString(7) <> "VENTA" Then Throw New InvalidOperationException("El documento " & folio & " no es una venta.")
                                If dr.IsDBNull(8) Then Throw New InvalidOperationException("El ticket " & folio & " es de publico en general: va en la factura global.")
                                ' Up to half a cent of saldo is treated as paid: 0.004 passes,
                                ' 0.01 is refused.
                                If dr.GetString(10) <> "LIQUIDADO" OrElse dr.GetDecimal(11) > 0.005D Then Throw New InvalidOperationException("El ticket " & folio & " todavia tiene saldo: se factura cuando se liquide.")
                                Dim c As Integer = dr.GetInt32(8)
                                If cliId.HasValue AndAlso cliId.Value <> c Then Throw New InvalidOperationException("Los tickets son de clientes distintos: una factura es de un solo cliente.")
                                cliId = c
                                If sucId.HasValue AndAlso sucId.Value <> dr.GetInt32(0) Then Throw New InvalidOperationException("Los tickets son de sucursales distintas.")
                                sucId = dr.GetInt32(0)
                                If monId.HasValue AndAlso monId.Value <> dr.GetInt32(9) Then Throw New InvalidOperationException("Los tickets estan en monedas distintas.")
                                monId = dr.GetInt32(9)
                                ' The new invoice's header is the sum of the ticket headers,
                                ' accumulated here while each row is read.
                                subtotal += dr.GetDecimal(1)
                                descuento += dr.GetDecimal(2)
                                impuesto += dr.GetDecimal(3)
                                totalTickets += dr.GetDecimal(4)
                            End Using
                        End Using
                        ' Refuses a ticket already linked to a merged or global document through
                        ' ven_documentos_global_detalle.
                        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_global_detalle WHERE documento_id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@id", id)
                            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("El documento " & id & " ya esta incluido en otra factura.")
                        End Using
                        ' A ticket with rows in ven_factura_ticket_partes was split before and is
                        ' refused here.
                        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_factura_ticket_partes WHERE ticket_id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@id", id)
                            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("El documento " & id & " ya tiene partes facturadas: lo que falta se factura desde Facturar en partes.")
                        End Using
                    Next

                    Dim limite As Decimal = LimiteEfectivoFactura()
                    ' ids is non-empty here, so formas holds at least one entry and formas(0)
                    ' below is always present.
                    Dim formas = ids.Select(Function(t) FormaPagoSatDeTicket(cn, tx, t)).Distinct().ToList()
                    If formas.Count > 1 Then Throw New InvalidOperationException("Los tickets se pagaron con formas de pago distintas: cada forma sale en su propia factura.")
                    ' The cap applies only to cash: with a limit of 2000, cash tickets of 1500 and
                    ' 800 total 2300 and the call throws, while the same amounts paid another way
                    ' pass.
                    If formas(0) = FormaEfectivoSat AndAlso totalTickets > limite Then Throw New InvalidOperationException("Pagados en efectivo suman $" & totalTickets.ToString("N2") & ": una factura en efectivo no pasa de $" & limite.ToString("N2") & ". Se reparten en varias facturas.")

                    Dim tipoFactura = MotorDocumentosPos.ObtenerTipoDocumento(cn, "VN0502", tx)
                    Dim folioFact = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucId.Value, tipoFactura.Id)
                    ' Unlike the split invoices, this insert does not set cfdi_forma_pago or
                    ' cfdi_metodo_pago.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, cliente_id, folio, serie, usuario_id, moneda_id, subtotal, descuento_total, impuesto_total, total, saldo, estatus, observaciones)
VALUES (@tipo, @suc, @cli, @folio, @serie, @usr, @mon, @sub, @desc, @imp, @tot, 0, 'LIQUIDADO', @obs) RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@tipo", tipoFactura.Id)
                        cmd.Parameters.AddWithValue("@suc", sucId.Value)
                        cmd.Parameters.AddWithValue("@cli", cliId.Value)
                        cmd.Parameters.AddWithValue("@folio", folioFact.Item2)
                        cmd.Parameters.AddWithValue("@serie", folioFact.Item1)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monId.Value)
                        cmd.Parameters.AddWithValue("@sub", subtotal)
                        cmd.Parameters.AddWithValue("@desc", descuento)
                        cmd.Parameters.AddWithValue("@imp", impuesto)
                        cmd.Parameters.AddWithValue("@tot", totalTickets)
                        cmd.Parameters.AddWithValue("@obs", "Factura de " & ids.Count & " ticket(s) liquidado(s).")
                        idFactura = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using

                    ' These link rows mark each ticket as taken, which is what the check above and
                    ' GenerarFacturaGlobal look for on later calls.
                    For Each id In ids
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_global_detalle (documento_global_id, documento_id) VALUES (@g,@d)", cn, tx)
                            cmd.Parameters.AddWithValue("@g", idFactura)
                            cmd.Parameters.AddWithValue("@d", id)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' Logged after the commit and before stamping, so the entry exists even when the invoice
        ' is cancelled below.
        Bitacora.RegistrarBitacora("GENERAR_FACTURA_TICKETS", "ven_documentos", idFactura, "Agrupa " & ids.Count & " ticket(s): " & String.Join(",", ids))
        ' Timbra a la salida de la transaccion; si el SAT la rechaza, se cancela el
        ' documento sin timbrar y se sueltan los tickets para facturarse de nuevo.
        Dim timbrado As ResultadoTimbradoDTO
        ' An exception from stamping becomes a failed result so the cleanup below still runs.
        Try
            timbrado = TimbrarDocumento(idFactura, usuarioId)
        Catch ex As Exception
            timbrado = New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = ex.Message}
        End Try
        ' Cleanup runs in a fresh connection because the original transaction is already
        ' committed.
        If Not timbrado.Exitoso Then
            Using cn2 = Conexion.ObtenerConexion()
                cn2.Open()
                Using tx3 = cn2.BeginTransaction()
                    ' Removing the link rows releases the tickets; the cfdi_uuid guard leaves the
                    ' links of a stamped invoice in place.
                    Using c2 As New NpgsqlCommand("DELETE FROM ven_documentos_global_detalle WHERE documento_global_id=@id AND EXISTS (SELECT 1 FROM ven_documentos WHERE id=@id AND cfdi_uuid IS NULL)", cn2, tx3)
                        c2.Parameters.AddWithValue("@id", idFactura)
                        c2.ExecuteNonQuery()
                    End Using
                    Using c3 As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO', observaciones = COALESCE(observaciones,'') || ' No se timbro: ' || @m WHERE id=@id AND cfdi_uuid IS NULL", cn2, tx3)
                        c3.Parameters.AddWithValue("@id", idFactura)
                        ' A null message becomes an empty string and the text is cut to 300
                        ' characters.
                        c3.Parameters.AddWithValue("@m", Left(If(timbrado.MensajeError, ""), 300))
                        c3.ExecuteNonQuery()
                    End Using
                    tx3.Commit()
                End Using
            End Using
        End If
        ' Set on both outcomes, so the caller gets the id of a cancelled invoice as well.
        timbrado.DocumentoId = idFactura
        Return timbrado
    End Function

    ''' <summary>Agrupa varios documentos como hijos de UN SOLO documento padre "global".</summary>
    Public Function GenerarFacturaGlobal(ticketIds As List(Of Long), usuarioId As Integer) As Long
        ' An empty or null selection is refused before any connection is opened.
        If ticketIds Is Nothing OrElse ticketIds.Count = 0 Then Throw New InvalidOperationException("Selecciona al menos un documento para la factura global.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim sucursalId As Integer? = Nothing, monedaId As Integer? = Nothing
                    Dim subtotal As Decimal, descuento As Decimal, impuesto As Decimal, total As Decimal
                    ' The list is used as given, without removing duplicates or sorting.
                    For Each tid In ticketIds
                        Using cmd As New NpgsqlCommand("SELECT d.sucursal_id, d.subtotal, d.descuento_total, d.impuesto_total, d.total, d.cfdi_uuid, td.naturaleza, td.genero, d.cliente_id, d.moneda_id, d.estatus, COALESCE(d.saldo,0)
FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id FOR UPDATE", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", tid)
                            Using rd = cmd.ExecuteReader()
                                If Not rd.Read() Then Throw New InvalidOperationException("Documento " & tid & " no encontrado.")
                                ' A null or blank cfdi_uuid counts as not stamped; anything else
                                ' refuses the document.
                                If Not String.IsNullOrWhiteSpace(If(rd.IsDBNull(5), Nothing, rd.GetString(5))) Then Throw New InvalidOperationException("El documento " & tid & " ya esta timbrado individualmente, no puede entrar a una factura global.")
                                If rd.GetString(6) <> "CARGO" OrElse rd.GetString(7) <> "VENTA" Then Throw New InvalidOperationException("El documento " & tid & " no es un ticket/factura de venta valido para agrupar.")
                                ' Same half-cent tolerance on saldo as FacturarTicketsJuntos.
                                If rd.GetString(10) <> "LIQUIDADO" OrElse rd.GetDecimal(11) > 0.005D Then Throw New InvalidOperationException("El documento " & tid & " no esta liquidado: no puede entrar a una factura global.")
                                ' The reverse of FacturarTicketsJuntos: any document with a
                                ' customer set is refused here.
                                If Not rd.IsDBNull(8) Then Throw New InvalidOperationException("El documento " & tid & " tiene un cliente especifico capturado -- facturalo individual, no puede entrar a una factura global (esa es solo para 'Publico en general').")
                                Dim sCur As Integer = rd.GetInt32(0)
                                ' The first document fixes the branch; every later one must match.
                                If Not sucursalId.HasValue Then
                                    sucursalId = sCur
                                ElseIf sucursalId.Value <> sCur Then
                                    Throw New InvalidOperationException("Todos los documentos seleccionados deben ser de la misma sucursal para una sola factura global.")
                                End If
                                Dim mCur As Integer = rd.GetInt32(9)
                                ' The first document fixes the currency; every later one must
                                ' match.
                                If Not monedaId.HasValue Then
                                    monedaId = mCur
                                ElseIf monedaId.Value <> mCur Then
                                    Throw New InvalidOperationException("Todos los documentos seleccionados deben estar en la misma moneda para una sola factura global.")
                                End If
                                subtotal += rd.GetDecimal(1)
                                descuento += rd.GetDecimal(2)
                                impuesto += rd.GetDecimal(3)
                                total += rd.GetDecimal(4)
                            End Using
                        End Using
                        ' Only links in ven_documentos_global_detalle are checked here; rows in
                        ' ven_factura_ticket_partes are not looked at.
                        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_global_detalle WHERE documento_id=@id", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", tid)
                            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("El documento " & tid & " ya esta incluido en otra factura global.")
                        End Using
                    Next

                    ' The global document uses type VN0501 and takes its folio from that type's
                    ' sequence in the first document's branch.
                    Dim tipoGlobal = MotorDocumentosPos.ObtenerTipoDocumento(cn, "VN0501", tx)
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId.Value, tipoGlobal.Id)
                    Dim globalId As Long

                    ' No cliente_id is written, so the global document gets none from this insert,
                    ' and its id is read through CompatibilidadPg instead of a RETURNING clause.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, usuario_id, moneda_id, subtotal, descuento_total, impuesto_total, total, saldo, estatus, observaciones)
VALUES (@tipo, @suc, @folio, @serie, @usr, @mon, @sub, @desc, @imp, @tot, 0, 'LIQUIDADO', @obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipoGlobal.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId.Value)
                        cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId.Value)
                        cmd.Parameters.AddWithValue("@sub", subtotal)
                        cmd.Parameters.AddWithValue("@desc", descuento)
                        cmd.Parameters.AddWithValue("@imp", impuesto)
                        cmd.Parameters.AddWithValue("@tot", total)
                        cmd.Parameters.AddWithValue("@obs", "Factura global de " & ticketIds.Count & " documento(s).")
                        cmd.ExecuteNonQuery()
                        ' Id de la fila recien insertada.
                        globalId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' One link row per selected id ties the document to the new global parent.
                    For Each tid In ticketIds
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_global_detalle (documento_global_id, documento_id) VALUES (@g,@d)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@g", globalId)
                            cmd.Parameters.AddWithValue("@d", tid)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next

                    ' Committed before logging, and no stamping happens here; the caller gets the
                    ' id of the unstamped global document.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("GENERAR_FACTURA_GLOBAL", "ven_documentos", globalId, "Agrupa " & ticketIds.Count & " documento(s): " & String.Join(",", ticketIds))
                    Return globalId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

End Module

' Cancels and substitutes the CFDI of POS sale documents stored in PostgreSQL, using the Facturama
' cancellation call and logging each cancellation as a fiscal movement. CancelarTicketYFactura
' runs CancelarCfdi first and cancels the sale ticket only after re-reading the stored status.
' SustituirCfdi uses PorQueSustituyeMismoFolio to choose between restamping on the same folio and
' handing off to SustituirConFolioNuevo. The helpers that correct line observations, repoint
' invoice lines to remissions and recompute referenced quantities all take the caller's connection
' and transaction, so their writes commit or roll back with the caller's work. The cfdi_estatus
' values TIMBRADO, CANCELACION_PENDIENTE and CANCELADO in ven_documentos drive every decision.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Module FacturacionElectronicaPos

    ' "Forma de pago en efectivo" para el SAT (catalogo formas de pago).

    ' Cancela el CFDI de la factura y el ticket en un solo paso. Primero se
    ' cancela el CFDI; el ticket se cancela SOLO si esa cancelacion quedo en
    ' firme -- si el SAT la deja PENDIENTE por aceptacion del cliente, la
    ' factura sigue viva y tocar el ticket dejaria una factura sin ticket.
    Public Function CancelarTicketYFactura(documentoId As Long, motivoSat As String,
                                            usuarioId As Integer,
                                            Optional uuidSustitucion As String = Nothing) _
    As CancelarTicketYFacturaResultadoDTO
        Dim res As New CancelarTicketYFacturaResultadoDTO()
        ' CancelarCfdi opens its own connection and transaction and commits or rolls back before
        ' it returns, so the status read below already reflects what it stored.
        Dim tim = CancelarCfdi(documentoId, motivoSat, usuarioId, uuidSustitucion)
        ' A failed cancellation leaves nothing written, because CancelarCfdi rolls back on
        ' failure, so returning here leaves both the invoice and the ticket unchanged.
        If Not tim.Exitoso Then
            res.Mensaje = "No se cancelo la factura: " & tim.MensajeError & ". El ticket no se toco."
            Return res
        End If
        Dim folio As String = ""
        ' The stored status is read again rather than taken from tim, because CancelarCfdi reports
        ' a pending cancellation only through MensajeError, while the column holds the final state
        ' in every case.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(cfdi_estatus,''), " & FolioDocumento.FragmentoSql("d") &
                " FROM ven_documentos d WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using rd = cmd.ExecuteReader()
                    ' If the row is missing, EstatusFactura keeps its initial value, so the
                    ' comparison below does not match CANCELADO and the ticket is left alone.
                    If rd.Read() Then
                        res.EstatusFactura = rd.GetString(0)
                        folio = Convert.ToString(rd.GetValue(1))
                    End If
                End Using
            End Using
        End Using
        ' Only the exact value CANCELADO counts. CANCELACION_PENDIENTE, which CancelarCfdi stores
        ' when Facturama answers "pending", takes the early return below.
        res.FacturaCancelada = (res.EstatusFactura = "CANCELADO")
        If Not res.FacturaCancelada Then
            res.Mensaje = "La cancelacion de la factura quedo PENDIENTE: el cliente tiene que aceptarla en el SAT. El ticket no se cancelo; se cancela con ""Cancelar ticket"" cuando la factura quede cancelada."
            Return res
        End If
        Try
            ' The ticket is cancelled after the CFDI cancellation has already committed, in
            ' separate work, so an exception here cannot undo the SAT cancellation. The catch
            ' reports that split state instead.
            res.CancelacionId = DocumentosPos.CancelarVenta(documentoId, usuarioId,
                "Se cancela con su factura (motivo SAT " & motivoSat & ")", Nothing, Nothing, False, False)
            res.TicketCancelado = True
            res.Mensaje = "Factura y ticket " & folio & " cancelados."
        Catch ex As Exception
            res.Mensaje = "La factura SI quedo cancelada ante el SAT, pero el ticket no se pudo cancelar: " & ex.Message &
                          " Cancela el ticket despues con ""Cancelar ticket""."
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Cancela, ante el SAT y via Facturama, una factura CFDI timbrada. El
    ''' motivo es un codigo SAT: 01 = comprobante con errores CON relacion
    ''' (exige uuidSustitucion, el UUID del CFDI que sustituye a esta factura);
    ''' 02 = sin relacion; 03 = operacion no realizada; 04 = nominativa en
    ''' factura global. La cancelacion se registra como movimiento fiscal. La
    ''' operacion puede quedar PENDIENTE de aceptacion del cliente en el SAT
    ''' (resultado.MensajeError = "pending").
    ''' </summary>
    Public Function CancelarCfdi(documentoId As Long, motivo As String, usuarioId As Integer,
                                  Optional uuidSustitucion As String = Nothing) As ResultadoTimbradoDTO

        ' The motive is accepted only if it equals FormaEfectivoSat, "02", "03" or "04". Any other
        ' value, including Nothing, is rejected before the database is touched.
        If New String() {FormaEfectivoSat, "02", "03", "04"}.Contains(motivo) = False Then
            Return New ResultadoTimbradoDTO With {.Exitoso = False,
                .MensajeError = "Motivo de cancelacion invalido (debe ser 01, 02, 03 o 04)."}
        End If
        ' 01 = comprobante con errores con relacion: exige el CFDI que lo sustituye.
        If motivo = FormaEfectivoSat AndAlso
           String.IsNullOrWhiteSpace(uuidSustitucion) Then
            ' A substitution UUID is required only when the motive equals FormaEfectivoSat. For
            ' the other motives it is passed through to Facturama and to the fiscal log exactly as
            ' given.
            Return New ResultadoTimbradoDTO With {.Exitoso = False,
                .MensajeError = "El motivo 01 (comprobante con errores CON relacion) exige el UUID del CFDI que lo sustituye."}
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' One transaction covers the row lock, the Facturama call, the status update, the
            ' global-invoice deletes, the fiscal log and the retention update. The stored state
            ' changes only if every step succeeds.
            Using tx = cn.BeginTransaction()
                Try
                    Dim uuid As String
                    Dim facturamaId As String
                    Dim estatus As String
                    Dim empresaId As Integer
                    Dim tipo As String
                    ' FOR UPDATE holds a lock on the document row until commit or rollback. Two
                    ' cancellations of the same document therefore run one after the other, and
                    ' the second reads whatever status the first committed.
                    Using cmd As New NpgsqlCommand(
                        "SELECT d.cfdi_uuid, d.cfdi_facturama_id, d.cfdi_estatus, s.empresa_id, td.genero " &
                        "FROM ven_documentos d " &
                        "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                        "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                        "WHERE d.id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmd.ExecuteReader()
                            ' The exceptions thrown in this block are caught at the end of the
                            ' method. There they roll back the transaction and become a failed
                            ' result that carries the exception text.
                            If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                            ' The nullable CFDI columns are read as Nothing. empresa_id and genero
                            ' are read without null checks, so a null in either one throws and
                            ' ends in the catch.
                            uuid = If(dr.IsDBNull(0), Nothing, dr.GetString(0))
                            facturamaId = If(dr.IsDBNull(1), Nothing, dr.GetString(1))
                            estatus = If(dr.IsDBNull(2), Nothing, dr.GetString(2))
                            empresaId = dr.GetInt32(3)
                            tipo = dr.GetString(4)
                        End Using
                    End Using
                    ' The checks run in this order: not stamped, already cancelled, no Facturama
                    ' id. A status of CANCELACION_PENDIENTE passes all three, so a pending
                    ' cancellation can be sent again.
                    If String.IsNullOrWhiteSpace(uuid) Then _
                        Throw New InvalidOperationException("Este documento no esta timbrado, no hay nada que cancelar.")
                    If estatus = "CANCELADO" Then _
                        Throw New InvalidOperationException("Este CFDI ya esta cancelado.")
                    If String.IsNullOrWhiteSpace(facturamaId) Then _
                        Throw New InvalidOperationException("Este CFDI no tiene el identificador interno de Facturama guardado (se timbro con una version anterior del sistema) -- no se puede cancelar via API, contacta a soporte.")

                    ' The emitter data and the Facturama credentials are loaded inside the same
                    ' transaction, from the company that owns the document's branch.
                    Dim emisor = ObtenerDatosEmisor(cn, tx, empresaId)
                    CompletarCredencialesFacturama(cn, tx, emisor)
                    ' The remote call is made while the row lock is held. If it throws, the catch
                    ' rolls back and nothing about this cancellation is stored.
                    Dim resultado = EnviarCancelacionAFacturama(emisor, facturamaId, motivo, uuidSustitucion)
                    If resultado.Exitoso Then
                        ' Success combined with MensajeError "pending" means the SAT is waiting
                        ' for the customer to accept; any other success counts as final. For
                        ' example, Exitoso=True with "pending" gives CANCELACION_PENDIENTE, and
                        ' Exitoso=True with "" gives CANCELADO.
                        Dim nuevoEstatus As String = If(resultado.MensajeError = "pending", "CANCELACION_PENDIENTE", "CANCELADO")
                        Using cmd2 As New NpgsqlCommand(
                            "UPDATE ven_documentos SET cfdi_estatus=@estatus WHERE id=@id", cn)
                            cmd2.Transaction = tx
                            cmd2.Parameters.AddWithValue("@estatus", nuevoEstatus)
                            cmd2.Parameters.AddWithValue("@id", documentoId)
                            cmd2.ExecuteNonQuery()
                        End Using
                        ' The detail rows and ticket parts of a global invoice are deleted only
                        ' when the cancellation is final. While it is pending, the invoice is
                        ' still valid and keeps the tickets it groups.
                        If String.Equals(tipo, "FACTURA_GLOBAL", StringComparison.OrdinalIgnoreCase) AndAlso
                           nuevoEstatus = "CANCELADO" Then
                            Using cmd3 As New NpgsqlCommand(
                                "DELETE FROM ven_documentos_global_detalle WHERE documento_global_id=@id", cn)
                                cmd3.Transaction = tx
                                cmd3.Parameters.AddWithValue("@id", documentoId)
                                cmd3.ExecuteNonQuery()
                            End Using
                            Using cmd3 As New NpgsqlCommand(
                                "DELETE FROM ven_factura_ticket_partes WHERE factura_id=@id", cn)
                                cmd3.Transaction = tx
                                cmd3.Parameters.AddWithValue("@id", documentoId)
                                cmd3.ExecuteNonQuery()
                            End Using
                        End If
                        ' The fiscal movement is written in the same transaction and records the
                        ' new status, the motive and the substitution UUID, so it exists only if
                        ' the cancellation commits.
                        IntegridadModulosPos.RegistrarMovimientoFiscal(cn, tx, documentoId, "CANCELADO",
                            uuid, facturamaId, Nothing, nuevoEstatus, Nothing,
                            motivo, uuidSustitucion, Nothing, usuarioId)
                        ' El CFDI de retencion muere con su factura: si llevaba abono
                        ' sobre un saldo, ese abono sigue aplicado hasta que se desaplique.
                        Using cmdRet As New NpgsqlCommand(
                            "SELECT to_regclass('fis_retenciones_cfdi') IS NOT NULL", cn, tx)
                            If CBool(cmdRet.ExecuteScalar()) Then
                                Using cmd4 As New NpgsqlCommand(
                                    "UPDATE fis_retenciones_cfdi SET vigente=false " &
                                    "WHERE documento_id=@id AND cfdi_uuid=@uuid AND vigente", cn, tx)
                                    cmd4.Parameters.AddWithValue("@id", documentoId)
                                    cmd4.Parameters.AddWithValue("@uuid", uuid)
                                    ' Only retention rows for this document and UUID that are
                                    ' still marked vigente are switched off. The warning is added
                                    ' only if some row changed and no substitution UUID was given.
                                    If cmd4.ExecuteNonQuery() > 0 AndAlso
                                       String.IsNullOrWhiteSpace(uuidSustitucion) Then _
                                        resultado.Avisos.Add("Este CFDI llevaba retencion y su abono sigue aplicado a la deuda del cliente: si no se va a volver a timbrar, desaplica el ajuste de saldo en cobranza.")
                                End Using
                            End If
                        End Using
                        ' The bitacora entry is written only after the commit, so a rolled-back
                        ' cancellation never appears in it.
                        tx.Commit()
                        Bitacora.RegistrarBitacora("CANCELAR_CFDI", "ven_documentos", documentoId,
                                                    "UUID " & uuid & " motivo " & motivo)
                    Else
                        ' When Facturama reports failure, the rollback releases the lock and the
                        ' Facturama result is returned unchanged.
                        tx.Rollback()
                    End If
                    Return resultado
                Catch ex As Exception
                    ' This catch handles the validation throws above, database errors and any
                    ' exception from the Facturama or credential helpers alike.
                    tx.Rollback()
                    Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = ex.Message}
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Sustituye ante el SAT una factura ya timbrada y vigente. Dos caminos:
    '''  - Si hay un motivo para conservar el folio (la configuracion de la
    '''    empresa no permite folio nuevo, es factura global, es el cargo de
    '''    cobranza, tiene aplicaciones de cobranza o agrupa tickets), se TIMBRA
    '''    CON EL MISMO FOLIO; ahi solo se corrigen las observaciones de las
    '''    partidas.
    '''  - Si no, CFDI nuevo con folio nuevo.
    ''' </summary>
    Public Function SustituirCfdi(documentoId As Long, usuarioId As Integer,
                                  Optional observacionesPartidas As List(Of ObservacionPartidaDTO) = Nothing,
                                  Optional correccion As CorreccionCfdiDTO = Nothing) As SustitucionCfdiResultadoDTO
        Dim res As New SustitucionCfdiResultadoDTO()
        Dim estatusAnterior As String = ""
        Dim folioPrevisto As String = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Both columns are coalesced to '', so an empty UUID below means the document was
            ' never stamped.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(cfdi_uuid,''), COALESCE(cfdi_estatus,'') FROM ven_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then
                        res.Mensaje = "Documento no encontrado."
                        Return res
                    End If
                    res.UuidAnterior = dr.GetString(0)
                    estatusAnterior = dr.GetString(1)
                End Using
            End Using
            ' Motivo por el que la factura conserva su folio (vacio si no hay).
            folioPrevisto = PorQueSustituyeMismoFolio(cn, Nothing, documentoId)
        End Using
        ' An unstamped document is turned away first. After that, any status other than TIMBRADO,
        ' such as CANCELADO or CANCELACION_PENDIENTE, stops the substitution.
        If res.UuidAnterior = "" Then
            res.Mensaje = "Este documento no esta timbrado: se timbra normal, no se sustituye."
            Return res
        End If
        If estatusAnterior <> "TIMBRADO" Then
            res.Mensaje = "El CFDI " & res.UuidAnterior & " esta " & estatusAnterior & ": solo se sustituye uno vigente."
            Return res
        End If

        ' Sin motivo para conservar el folio: se sustituye con folio nuevo.
        If folioPrevisto = "" Then _
            Return SustituirConFolioNuevo(documentoId, res.UuidAnterior, usuarioId, observacionesPartidas, correccion)

        ' Con el mismo folio solo se corrigen las observaciones de las partidas.
        If PideCopia(observacionesPartidas, correccion) Then
            ' folioPrevisto holds the reason text from PorQueSustituyeMismoFolio, not a folio.
            ' Requests that only the new-folio path supports are rejected as a whole rather than
            ' applied in part.
            res.Mensaje = "Cambiar la remision, la observacion del documento o conservar el total solo se hace con folio nuevo, y esta factura se retimbra sobre el mismo folio: " & folioPrevisto & "."
            Return res
        End If
        ' The corrected observations are committed in their own transaction before stamping. If
        ' the stamp then fails, the observations stay saved while the old CFDI remains valid.
        If observacionesPartidas IsNot Nothing AndAlso observacionesPartidas.Count > 0 Then
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using tx = cn.BeginTransaction()
                    AplicarObservacionesPartidas(cn, tx, documentoId, observacionesPartidas)
                    tx.Commit()
                End Using
            End Using
        End If

        ' The new CFDI is stamped on the same document, passing the previous UUID. Mail is not
        ' sent here; the automatic mail is attempted only after the old CFDI has been cancelled.
        Dim timbr = TimbrarDocumentoSinCorreo(documentoId, usuarioId, res.UuidAnterior, Nothing)
        ' The stamping result is recorded whenever there is a response, including a failed one.
        If timbr IsNot Nothing Then AnotarResultadoTimbrado(documentoId, timbr)
        If timbr Is Nothing OrElse Not timbr.Exitoso Then
            res.Mensaje = "No se timbro el CFDI nuevo: " & If(timbr Is Nothing, "sin respuesta", timbr.MensajeError) & ". El anterior sigue vigente y no se toco."
            Return res
        End If
        res.UuidNuevo = timbr.Uuid
        ' The old CFDI is cancelled only after the new one is stamped, so the document is never
        ' left without a valid CFDI. res.Exitoso reflects this cancellation, not the stamping.
        Dim canc = CancelarCfdiSustituido(documentoId, res.UuidAnterior, usuarioId)
        res.EstatusAnterior = canc.EstatusAnterior
        res.Exitoso = canc.Exitoso
        res.Mensaje = "CFDI nuevo " & res.UuidNuevo & ". " & canc.Mensaje
        ' Any exception from the automatic mail is swallowed, so a mail problem never changes the
        ' substitution result.
        Try
            CorreoSalidaPos.EnviarAutomatico(documentoId, usuarioId)
        Catch
        End Try
        Return res

    End Function

    ''' <summary>
    ''' Regresa por que la factura se sustituye con el mismo folio, o vacio si
    ''' puede sustituirse con folio nuevo.
    ''' </summary>
    Private Function PorQueSustituyeMismoFolio(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                documentoId As Long) As String
        ' A single query reads several values: the company flag from configuration row id 1 (false
        ' when that row is missing), the document type's naturaleza and genero, whether any cxc
        ' application uses the document as a charge or a payment, and whether the two link tables
        ' exist.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE((SELECT sustituir_con_folio_nuevo FROM sis_empresa_configuracion WHERE id=1), false), " &
            "       t.naturaleza, t.genero, " &
            "       EXISTS (SELECT 1 FROM cxc_documentos_aplicaciones a WHERE a.documento_cargo_id=d.id OR a.documento_pago_id=d.id), " &
            "       to_regclass('ven_factura_ticket_partes') IS NOT NULL, to_regclass('ven_documentos_global_detalle') IS NOT NULL " &
            "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id WHERE d.id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Dim conFolioNuevo As Boolean
            Dim naturaleza As String, genero As String
            Dim tieneAplicaciones As Boolean, hayPartes As Boolean, hayGlobal As Boolean
            Using rd = cmd.ExecuteReader()
                ' A missing document returns non-empty text, so callers treat it as a same-folio
                ' case rather than one with a new folio. tx may be Nothing, as it is when
                ' SustituirCfdi calls this.
                If Not rd.Read() Then Return "documento no encontrado"
                conFolioNuevo = rd.GetBoolean(0)
                naturaleza = rd.GetString(1)
                genero = rd.GetString(2)
                tieneAplicaciones = rd.GetBoolean(3)
                hayPartes = rd.GetBoolean(4)
                hayGlobal = rd.GetBoolean(5)
            End Using
            ' The reasons are checked in a fixed order and the first match is returned. For
            ' example, a global invoice whose company flag is off returns the configuration
            ' reason, not the global-invoice reason.
            If Not conFolioNuevo Then Return "la casilla 'timbrar con folio nuevo' esta apagada en la configuracion de la empresa"
            If String.Equals(genero, "FACTURA_GLOBAL", StringComparison.OrdinalIgnoreCase) Then Return "es una factura global"
            ' Any naturaleza other than NEUTRO is treated as the collection charge, including
            ' values that have no explicit case here.
            If naturaleza <> "NEUTRO" Then Return "la factura es el cargo de cobranza (lleva saldo y pagos)"
            If tieneAplicaciones Then Return "tiene aplicaciones de cobranza"
            ' Only the link tables that exist are queried, joined with UNION ALL, so EXISTS is
            ' true if either table has a row for the document. When neither table exists, no query
            ' runs and the result is empty.
            Dim consultas As New List(Of String)
            If hayPartes Then consultas.Add("SELECT 1 FROM ven_factura_ticket_partes WHERE factura_id=@id")
            If hayGlobal Then consultas.Add("SELECT 1 FROM ven_documentos_global_detalle WHERE documento_global_id=@id")
            If consultas.Count > 0 Then
                Using cmd2 As New NpgsqlCommand(
                    "SELECT EXISTS (" & String.Join(" UNION ALL ", consultas) & ")", cn, tx)
                    cmd2.Parameters.AddWithValue("@id", documentoId)
                    If CBool(cmd2.ExecuteScalar()) Then Return "agrupa tickets"
                End Using
            End If
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' El folio que tomaria el documento si se timbrara con folio nuevo: el
    ''' siguiente de su serie, sucursal y tipo de documento.
    ''' </summary>
    Private Function FolioNuevoPrevisto(cn As NpgsqlConnection, documentoId As Long) As String
        ' The next folio is ultimo_folio + 1, or 1 when there is no folio row. For example,
        ' ultimo_folio 57 gives 58, formatted with the series. A null serie matches no folio row
        ' and yields 1. The read neither locks nor increments the counter.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(d.serie::text,''), COALESCE((SELECT f.ultimo_folio FROM ven_documentos_folios f WHERE f.sucursal_id=d.sucursal_id AND f.tipo_documento_id=d.tipo_documento_id AND f.serie=d.serie),0) + 1 " &
            "FROM ven_documentos d WHERE d.id=@id", cn)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                ' A missing document gives an empty string rather than an exception.
                If Not rd.Read() Then Return ""
                Return FolioDocumento.Formatear(rd.GetString(0), rd.GetInt64(1))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Indica si la correccion pide algo que solo se hace con folio nuevo:
    ''' conservar el total, cambiar la observacion del documento o cambiar la
    ''' remision de alguna partida.
    ''' </summary>
    Private Function PideCopia(obs As List(Of ObservacionPartidaDTO), correccion As CorreccionCfdiDTO) As Boolean
        If correccion IsNot Nothing Then
            ' ObservacionesDocumento counts as a request as soon as it is not Nothing, even when
            ' it is an empty string.
            If correccion.ConservarTotal OrElse correccion.ObservacionesDocumento IsNot Nothing Then Return True
        End If
        ' A Nothing list never asks for a copy. Otherwise one entry with a non-blank RemisionFolio
        ' is enough.
        Return If(obs IsNot Nothing, obs.Any(Function(o) Not String.IsNullOrWhiteSpace(o.RemisionFolio)), False)
    End Function

    ''' <summary>
    ''' Aplica a las partidas del documento las observaciones corregidas, en la
    ''' transaccion que se le da. Un texto vacio borra la observacion; Nothing
    ''' la deja como esta.
    ''' </summary>
    Private Sub AplicarObservacionesPartidas(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                              documentoId As Long, obs As List(Of ObservacionPartidaDTO))
        If obs Is Nothing Then Return
        For Each o In obs
            ' Every listed line must exist. The exception leaves the caller's transaction
            ' uncommitted, so in SustituirCfdi disposing the transaction discards the updates
            ' already made in this loop.
            Using cmd As New NpgsqlCommand(
                "SELECT count(*) FROM ven_documentos_detalle WHERE documento_id=@id AND renglon=@r", cn, tx)
                cmd.Parameters.AddWithValue("@id", documentoId)
                cmd.Parameters.AddWithValue("@r", o.Renglon)
                If Convert.ToInt64(cmd.ExecuteScalar()) = 0 Then _
                    Throw New InvalidOperationException("La factura no tiene la partida " & o.Renglon & ".")
            End Using
            ' The text is trimmed, and NULLIF turns an empty result into NULL. For example, "  "
            ' clears the observation, while Nothing skips the line entirely.
            If o.Texto IsNot Nothing Then
                Using cmd As New NpgsqlCommand(
                    "UPDATE ven_documentos_detalle SET observaciones=NULLIF(@t,'') " &
                    "WHERE documento_id=@id AND renglon=@r", cn, tx)
                    cmd.Parameters.AddWithValue("@t", o.Texto.Trim())
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    cmd.Parameters.AddWithValue("@r", o.Renglon)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cambia la remision que ampara cada partida de la factura nueva por la
    ''' remision viva del mismo cliente con el folio indicado. Regresa los
    ''' detalles de remision que dejaron de estar referenciados y los que
    ''' quedaron referenciados, para recalcular lo facturado de cada uno.
    ''' </summary>
    Private Function AplicarRemisiones(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                        viejoId As Long, nuevoId As Long,
                                        obs As List(Of ObservacionPartidaDTO)) As List(Of Long)
        ' For each changed line, the returned list holds the old remission line id followed by the
        ' new one, so the caller can pass the list to RecalcularReferenciadas.
        Dim ids As New List(Of Long)
        If obs Is Nothing Then Return ids
        For Each o In obs.Where(Function(x) Not String.IsNullOrWhiteSpace(x.RemisionFolio))
            Dim folio As Long
            ' Every non-digit is removed before parsing. For example, "R-0123" becomes 123 and
            ' "A-12B3" becomes 123. Text with no digits, or a number too large for Long, throws.
            If Not Long.TryParse(Regex.Replace(o.RemisionFolio, "[^0-9]", ""), folio) Then _
                Throw New InvalidOperationException("Partida " & o.Renglon & ": '" & o.RemisionFolio & "' no es un folio de remision.")

            Dim detalleNuevo As Long, articulo As Long, cantidad As Decimal
            Dim detalleViejo As Long, tipoActual As Integer, clienteActual As Integer
            ' This reads the new invoice's line, its article and quantity, the remission line it
            ' currently references, that remission's document type, and the invoice's client. Each
            ' null column is read as zero.
            Using cmd As New NpgsqlCommand(
                "SELECT dd.id, COALESCE(dd.articulo_id,0)::bigint, dd.cantidad, COALESCE(dd.detalle_referencia_id,0)::bigint, " &
                "COALESCE(rr.tipo_documento_id,0), COALESCE(d.cliente_id,0) " &
                "FROM ven_documentos_detalle dd JOIN ven_documentos d ON d.id=dd.documento_id " &
                "LEFT JOIN ven_documentos_detalle rd ON rd.id=dd.detalle_referencia_id LEFT JOIN ven_documentos rr ON rr.id=rd.documento_id " &
                "WHERE dd.documento_id=@n AND dd.renglon=@r", cn, tx)
                cmd.Parameters.AddWithValue("@n", nuevoId)
                cmd.Parameters.AddWithValue("@r", o.Renglon)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then _
                        Throw New InvalidOperationException("La factura no tiene la partida " & o.Renglon & ".")
                    detalleNuevo = Convert.ToInt64(rd.GetValue(0))
                    articulo = rd.GetInt64(1)
                    cantidad = rd.GetDecimal(2)
                    detalleViejo = rd.GetInt64(3)
                    tipoActual = Convert.ToInt32(rd.GetValue(4))
                    clienteActual = Convert.ToInt32(rd.GetValue(5))
                End Using
            End Using
            ' The line must already reference a remission. That remission's document type is then
            ' used for the lookup, so the replacement must be a document of the same type for the
            ' same client.
            If detalleViejo = 0 OrElse tipoActual = 0 Then _
                Throw New InvalidOperationException("La partida " & o.Renglon & " no ampara ninguna remision: no se le puede cambiar.")

            Dim vivas As New List(Of Long)
            ' Documents are matched by type, client, numeric folio and a status other than
            ' CANCELADO. Exactly one match is required, because zero or several matches throw
            ' below.
            Using cmd As New NpgsqlCommand(
                "SELECT id FROM ven_documentos WHERE tipo_documento_id=@t AND cliente_id=@c AND folio=@f AND estatus<>'CANCELADO'", cn, tx)
                cmd.Parameters.AddWithValue("@t", tipoActual)
                cmd.Parameters.AddWithValue("@c", clienteActual)
                cmd.Parameters.AddWithValue("@f", folio)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        vivas.Add(Convert.ToInt64(rd.GetValue(0)))
                    End While
                End Using
            End Using
            If vivas.Count = 0 Then _
                Throw New InvalidOperationException("No hay remision " & folio & " viva de este cliente.")
            If vivas.Count > 1 Then _
                Throw New InvalidOperationException("Hay " & vivas.Count & " remisiones " & folio & " de este cliente (documentos " & String.Join(", ", vivas) & "): no se sabe cual.")

            Dim detalleRem As Long = 0
            Dim disponible As Decimal = 0
            ' Among the remission's lines with the same article (0 matches lines without an
            ' article), this picks the one with the most quantity left, breaking ties by renglon.
            ' Quantities from the old and new invoice are not subtracted, because those are the
            ' lines being replaced. Example: a line of 10 with 4 on another live invoice leaves 6.
            Using cmd As New NpgsqlCommand(
                "SELECT rd.id::bigint, rd.cantidad - COALESCE((SELECT SUM(x.cantidad) FROM ven_documentos_detalle x JOIN ven_documentos xd ON xd.id=x.documento_id " &
                "       WHERE x.detalle_referencia_id=rd.id AND xd.estatus<>'CANCELADO' AND xd.id NOT IN (@v,@n)),0) " &
                "FROM ven_documentos_detalle rd WHERE rd.documento_id=@rem AND COALESCE(rd.articulo_id,0)=@a " &
                "ORDER BY 2 DESC, rd.renglon LIMIT 1", cn, tx)
                cmd.Parameters.AddWithValue("@v", viejoId)
                cmd.Parameters.AddWithValue("@n", nuevoId)
                cmd.Parameters.AddWithValue("@rem", vivas(0))
                cmd.Parameters.AddWithValue("@a", articulo)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        detalleRem = rd.GetInt64(0)
                        disponible = rd.GetDecimal(1)
                    End If
                End Using
            End Using
            If detalleRem = 0 Then _
                Throw New InvalidOperationException("La remision " & folio & " no tiene el articulo de la partida " & o.Renglon & ".")
            ' There is a tolerance of 0.0005 for decimal rounding. For example, disponible 5.9996
            ' against cantidad 6 passes, while 5.999 throws.
            If disponible + 0.0005D < cantidad Then _
                Throw New InvalidOperationException("La remision " & folio & " ya esta facturada en otra factura viva (disponible " & disponible.ToString("0.####") & " de " & cantidad.ToString("0.####") & ").")

            Using cmd As New NpgsqlCommand(
                "UPDATE ven_documentos_detalle SET detalle_referencia_id=@ref WHERE id=@det", cn, tx)
                cmd.Parameters.AddWithValue("@ref", detalleRem)
                cmd.Parameters.AddWithValue("@det", detalleNuevo)
                cmd.ExecuteNonQuery()
            End Using
            ids.Add(detalleViejo)
            ids.Add(detalleRem)
        Next
        If ids.Count > 0 Then
            ' The header reference is set only when every referenced line of the new invoice
            ' points into a single remission document (n=1). When lines span several remissions,
            ' the header is left as it was.
            Using cmd As New NpgsqlCommand(
                "UPDATE ven_documentos d SET documento_referencia_id=s.rem " &
                "FROM (SELECT min(rd.documento_id) rem, count(DISTINCT rd.documento_id) n " &
                "FROM ven_documentos_detalle dd JOIN ven_documentos_detalle rd ON rd.id=dd.detalle_referencia_id " &
                "WHERE dd.documento_id=@n) s WHERE d.id=@n AND s.n=1", cn, tx)
                cmd.Parameters.AddWithValue("@n", nuevoId)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return ids
    End Function

    ''' <summary>
    ''' Recalcula la cantidad referenciada de cada detalle de remision: lo
    ''' facturado en documentos no cancelados, sin pasar de la cantidad de la
    ''' partida.
    ''' </summary>
    Private Sub RecalcularReferenciadas(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                         detalles As IEnumerable(Of Long))
        ' Distinct is applied because the same detail id can appear more than once in the list
        ' from AplicarRemisiones.
        For Each det In detalles.Distinct()
            ' The referenced quantity is the sum from non-cancelled documents, capped at the line
            ' quantity, and 0 when nothing references the line. For example, a line of 10
            ' referenced by live invoices of 6 and 7 gets 10.
            Using cmd As New NpgsqlCommand(
                "UPDATE ven_documentos_detalle rd SET cantidad_referenciada = LEAST(rd.cantidad, COALESCE((SELECT SUM(x.cantidad) FROM ven_documentos_detalle x " &
                "JOIN ven_documentos xd ON xd.id=x.documento_id WHERE x.detalle_referencia_id=rd.id AND xd.estatus<>'CANCELADO'),0)) WHERE rd.id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@id", det)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Module

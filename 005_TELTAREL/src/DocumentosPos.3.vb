' Registers a sales document in one database transaction and returns its id. The steps run in this
' order: a retry check by attempt id, the document-type lookup, pricing of each line through
' CalcularDetalle, the approval gates (below cost, manual price, stale tariff, credit), the choice
' of status and folio, writing the header, then the lines with their stock movements, the
' payments, and the cash, bank, accounting and ledger effects. When a contingencia object is
' passed, several failures that would otherwise abort the sale are collected in
' contingencia.Revisiones. Those are written as review rows once the document id exists. Any
' exception rolls back the whole transaction. Log entries and EvaluarDocumento run only after the
' commit.
Imports Npgsql
Imports NpgsqlTypes

Partial Public Module DocumentosPos

    ' ============================================================================
    ' RegistrarDocumentoVenta: mostrador, factura, factura sin inventario y cotizacion.
    ' La fecha la pone el servidor (CURRENT_TIMESTAMP); en contingencia viene la del
    ' equipo.
    ' ============================================================================
    Public Function RegistrarDocumentoVenta(
        tipoDocumentoCodigo As String, sucursalId As Integer, almacenId As Integer,
        clienteId As Integer?, usuarioId As Integer, cajaSesionId As Long?,
        monedaId As Integer, lineas As List(Of LineaVentaDTO), pagos As List(Of PagoDTO),
        observaciones As String,
        Optional documentoReferenciaId As Long? = Nothing, Optional fechaVencimiento As Date? = Nothing,
        Optional enviaDomicilio As Boolean = False, Optional direccionEntrega As String = Nothing,
        Optional fechaEnvio As Date? = Nothing, Optional pesoTotal As Decimal = 0,
        Optional dejarPendientePago As Boolean = False, Optional intentoId As String = Nothing,
        Optional cobrarDeContado As Boolean? = Nothing, Optional fichaBajoCosto As String = Nothing,
        Optional validarBajoCosto As Boolean = False, Optional ticketAbiertoId As Long? = Nothing,
        Optional fichaCambioPrecio As String = Nothing, Optional validarCambioPrecio As Boolean = False, Optional genPrecios As Long? = Nothing, Optional ordenHermanaId As Long? = Nothing,
        Optional apartar As Boolean? = Nothing, Optional surtidorId As Integer? = Nothing,
        Optional usoCfdi As String = Nothing,
        Optional contingencia As ContingenciaEntrada = Nothing, Optional fichaCredito As String = Nothing,
        Optional sinAfectarRepositorios As Boolean = False,
        Optional modificarDocumentoId As Long? = Nothing,
        Optional corrigeDocumentoId As Long? = Nothing) As Long

        ' A Nothing or empty list fails before any connection is opened, so a document with no
        ' lines never starts a transaction.
        If lineas Is Nothing OrElse lineas.Count = 0 Then
            Throw New InvalidOperationException("El documento no tiene renglones.")
        End If
        ' A modified document keeps its own serie, folio and id, so it cannot also come from the
        ' device or an open ticket, or settle a sister company's order. An empty payment list is
        ' allowed here; only a list with at least one payment is rejected.
        If modificarDocumentoId.HasValue AndAlso (contingencia IsNot Nothing OrElse
           ticketAbiertoId.HasValue OrElse ordenHermanaId.HasValue OrElse (pagos IsNot Nothing AndAlso pagos.Count > 0)) Then
            Throw New InvalidOperationException("Un documento que se modifica no lleva pagos, ticket abierto ni orden de otra empresa.")
        End If
        ' Every query and helper call below receives this same cn and tx, so all writes commit or
        ' roll back together.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Ya paso: devolver el mismo id (reintento por intento caido).
                    If Not String.IsNullOrEmpty(intentoId) AndAlso Not modificarDocumentoId.HasValue Then
                        ' Retry guard: if a row already carries this intentoId, the earlier
                        ' document's id is returned and nothing else runs. A resend with different
                        ' lines or payments therefore still gets the first document back
                        ' unchanged. The guard does not apply when modifying, because a modified
                        ' document keeps its own id.
                        Using cmdPre = New NpgsqlCommand("SELECT id FROM ven_documentos WHERE intento_id=@i", cn)
                            cmdPre.Transaction = tx
                            cmdPre.Parameters.AddWithValue("@i", intentoId)
                            Dim pre = cmdPre.ExecuteScalar()
                            If pre IsNot Nothing AndAlso Not IsDBNull(pre) Then
                                ' Only a SELECT has run at this point, so the commit just closes
                                ' the transaction before the early return.
                                tx.Commit()
                                Return Convert.ToInt64(pre)
                            End If
                        End Using
                    End If

                    ' tipoInfo drives most of the branches below: AfectaInventario, AfectaCaja,
                    ' AfectaCxCCxP, AfectaApartados, ProcesoNegocio,
                    ' RequiereConfirmacionParaReferenciar, Nombre and Id.
                    Dim tipoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, tipoDocumentoCodigo, tx)
                    Dim correccion As (Serie As String, Folio As Long)? = Nothing
                    If corrigeDocumentoId.HasValue Then
                        ' When set, this serie and folio take priority over every other folio
                        ' source later on, and the existing row of corrigeDocumentoId is updated
                        ' instead of a new row being inserted.
                        correccion = PrepararCorreccionSinTimbrar(cn, tx, corrigeDocumentoId.Value, tipoInfo)
                    End If
                    ' Sin servidor solo se vende de mostrador.
                    If contingencia IsNot Nothing AndAlso tipoInfo.ProcesoNegocio <> "VENTA_MOSTRADOR" Then
                        ' Any writes already made through tx before this point, such as those of
                        ' the correction step, are undone by the rollback in the outer Catch.
                        Throw New InvalidOperationException("Sin servidor solo se vende de mostrador; ese documento no se puede hacer asi.")
                    End If
                    ' Modificar un documento abierto: toma su serie/folio y su sucursal para
                    ' reexpedirlo (mas abajo se actualiza en sitio).
                    Dim docModificado As MotorDocumentosPos.DocumentoAModificar = Nothing
                    If modificarDocumentoId.HasValue Then
                        ' The branch is always overwritten from the document being modified. The
                        ' warehouse is overwritten only when the stored AlmacenId is greater than
                        ' 0; for example, a stored 0 keeps the almacenId the caller passed.
                        docModificado = MotorDocumentosPos.PrepararModificacion(cn, tx, modificarDocumentoId.Value, tipoInfo)
                        sucursalId = docModificado.SucursalId
                        If docModificado.AlmacenId > 0 Then almacenId = docModificado.AlmacenId
                    End If
                    ' This is true only when the type handles reservations. If apartar is Nothing,
                    ' the stored initial value of the form checkbox decides. For example,
                    ' AfectaApartados = False gives False even with apartar = True.
                    Dim apartaVenta As Boolean = (tipoInfo.AfectaApartados AndAlso If(apartar, CasillasInicialesPos.ValorInicial("DocumentoVentaForm.chkApartar")))

                    ' Called even when documentoReferenciaId is Nothing, so the type's own rules
                    ' about references are checked either way.
                    MotorDocumentosPos.ValidarDocumentoReferencia(tipoInfo, documentoReferenciaId)

                    Dim tipoCambio As Decimal
                    ' The exchange rate is read from the currency table at the moment of
                    ' registration and stored in the header. The line amounts are not converted
                    ' with it here.
                    Using cmdTc = New NpgsqlCommand("SELECT tipo_cambio FROM sis_monedas WHERE id=@m", cn)
                        cmdTc.Transaction = tx
                        cmdTc.Parameters.AddWithValue("@m", monedaId)
                        Dim tc = cmdTc.ExecuteScalar()
                        ' A missing currency row and a NULL rate both abort, so the header never
                        ' stores an empty exchange rate.
                        If tc Is Nothing OrElse IsDBNull(tc) Then Throw New InvalidOperationException("Moneda no encontrada.")
                        tipoCambio = Convert.ToDecimal(tc)
                    End Using
                    ' Empresa hermana que compra al costo: se repricean las lineas con el
                    ' costo. Solo en documentos que mueven inventario.
                    If tipoInfo.AfectaInventario AndAlso HermanasAlCostoPos.VendeAlCosto(cn, tx, clienteId) AndAlso
                       EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, tx, clienteId) Then
                        ' Repricing at cost changes the caller's lineas before CalcularDetalle
                        ' reads them, so every computed amount below already uses the cost prices.
                        ' It applies only when the type moves stock and both sister-company checks
                        ' are true.
                        HermanasAlCostoPos.AplicarAlCosto(cn, tx, clienteId, lineas, True)
                    End If
                    ' detalles keeps the order of lineas; the line numbers given to the detail
                    ' rows later follow this order.
                    Dim detalles As New List(Of DetalleVentaCalculado)
                    For Each l In lineas
                        ' Each line is computed inside the same transaction, so its amounts come
                        ' from the same database state the rest of the registration sees.
                        detalles.Add(CalcularDetalle(cn, tx, l))
                    Next

                    ' Bajo costo (Candados): vender por debajo del costo lo aprueba el admin.
                    ' Sin servidor se asienta como revision. Las empresas hermanas no
                    ' necesitan permiso.
                    Dim autorizacionBajoCosto As AutorizacionBajoCostoDTO = Nothing
                    ' Computed once and reused by the below-cost, cash-only-credit, register
                    ' credit, morosity, credit-limit and supervisor checks.
                    Dim clienteEsHermana As Boolean = EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, tx, clienteId)
                    ' The below-cost gate runs only when the caller asks for it, the type moves
                    ' stock, and the customer is not a sister company.
                    If validarBajoCosto AndAlso tipoInfo.AfectaInventario AndAlso Not clienteEsHermana Then
                        Try
                            ' If this throws InvalidOperationException without a contingencia, the
                            ' exception reaches the outer Catch and the whole sale rolls back.
                            ' With a contingencia, autorizacionBajoCosto stays Nothing and the
                            ' sale continues.
                            autorizacionBajoCosto = VentaBajoCostoPos.ExigirAutorizacion(
                                cn, tx, sucursalId, usuarioId, cajaSesionId, detalles, fichaBajoCosto)
                        Catch ex As InvalidOperationException When contingencia IsNot Nothing
                            ' The When filter catches only InvalidOperationException, and only in
                            ' contingency. Any other exception type still aborts.
                            contingencia.Revisiones.Add(("BAJO_COSTO", ex.Message))
                        End Try
                    End If

                    ' Cambio de precio manual (Candados): lo aprueba el admin. Sin servidor
                    ' se asienta como revision.
                    Dim autorizacionCambio As CambioPrecioPos.AutorizacionCambioPrecioDTO = Nothing
                    ' The manual price-change gate follows the same pattern as the below-cost
                    ' gate: it aborts online and is recorded as a review in contingency.
                    If validarCambioPrecio Then
                        Try
                            autorizacionCambio = CambioPrecioPos.ExigirAutorizacion(
                                cn, tx, usuarioId, cajaSesionId, detalles, fichaCambioPrecio)
                        Catch ex As InvalidOperationException When contingencia IsNot Nothing
                            ' The review carries the exception message, so the later review row
                            ' explains why the approval was missing.
                            contingencia.Revisiones.Add(("CAMBIO_PRECIO_MANUAL", ex.Message))
                        End Try
                    End If

                    ' Precio vencido (generador de precios): si la tarifa cambio despues de
                    ' la orden se exige refrescar; sin servidor solo se asienta como revision.
                    If validarCambioPrecio AndAlso genPrecios.HasValue Then
                        ' The stale-tariff check reuses the validarCambioPrecio flag and also
                        ' needs genPrecios. Passing genPrecios alone does not run it.
                        Try
                            ExigirPreciosVigentes(cn, tx, sucursalId, clienteId, genPrecios.Value, detalles)
                        Catch ex As InvalidOperationException When contingencia IsNot Nothing
                            contingencia.Revisiones.Add(("PRECIO_CAMBIO", ex.Message))
                        End Try
                    End If
                    ' A pending ticket skips the stock exit and ControlAuxiliarPos further down.
                    ' Articles that need a serial, lot, location or size/model/color breakdown are
                    ' therefore refused before anything is written.
                    If dejarPendientePago Then
                        ' Los articulos con serie/lote/ubicacion no se dejan en ticket pendiente.
                        For Each dPend In detalles
                            Using cmdPend = New NpgsqlCommand("SELECT controla_serie OR controla_lote OR controla_ubicacion OR controla_talla_modelo_color FROM cat_articulos WHERE id=@a", cn)
                                cmdPend.Transaction = tx
                                cmdPend.Parameters.AddWithValue("@a", dPend.Linea.ArticuloId)
                                ' The first article that has any of the four controls stops the
                                ' sale; the message names its code.
                                If Convert.ToBoolean(cmdPend.ExecuteScalar()) Then
                                    Throw New InvalidOperationException("'" & dPend.CodigoArticulo & "' requiere numero de serie/lote y no se puede vender desde una caja mostrador.")
                                End If
                            End Using
                        Next
                    End If

                    ' totalImp adds all five tax slots of every line. Slots a line does not use
                    ' contribute their stored amount, which CalcularDetalle sets.
                    Dim totalImp = detalles.Sum(Function(d) d.ImpuestoImporte + d.Impuesto2Importe + d.Impuesto3Importe + d.Impuesto4Importe + d.Impuesto5Importe)
                    Dim totalDescuento = detalles.Sum(Function(d) d.DescuentoImporte)
                    ' subtotal and totalImp are taken before the rounding step and total after it.
                    ' Example: lines with TotalLinea 116 and 58 and taxes 16 and 8 give subtotal
                    ' 150 and totalImp 24. Whatever AplicarARenglones then changes in TotalLinea
                    ' shows up in total and totalRedondeo, but not in subtotal.
                    Dim subtotal = detalles.Sum(Function(d) d.TotalLinea) - totalImp
                    ' Redondeo del ticket por renglon, solo en los tipos a los que aplica.
                    If RedondeoTicketPos.AplicaATipo(tipoDocumentoCodigo) Then
                        ' Whether rounding applies is decided by the document type code, and the
                        ' rounding settings come from the branch.
                        RedondeoTicketPos.AplicarARenglones(RedondeoTicketPos.Configuracion(cn, tx, sucursalId), detalles)
                    End If
                    ' totalRedondeo is what the header stores as the document's rounding; each
                    ' line also stores its own Redondeo.
                    Dim totalRedondeo = detalles.Sum(Function(d) d.Redondeo)
                    Dim total = detalles.Sum(Function(d) d.TotalLinea)

                    ' Sin servidor: si el total de la tableta no cuadra con el del servidor
                    ' se guarda la revision y no se registra.
                    If contingencia IsNot Nothing AndAlso Math.Abs(total - contingencia.TotalTableta) > 0.01D Then
                        ' The tolerance is one cent. Example: the tablet charged 100.00 and the
                        ' server computes 100.02, so the difference of 0.02 is over 0.01 and the
                        ' sale is refused. The review is saved with Nothing instead of cn/tx and
                        ' with no document id, since no document exists yet.
                        Dim msgTotal = "La tableta cobro " & contingencia.TotalTableta.ToString("N2") & " y el servidor calcula " & total.ToString("N2") & "."
                        ContingenciaVentaPos.GuardarRevision(Nothing, contingencia.Terminal, contingencia.Serie, contingencia.Folio, contingencia.IntentoId, "TOTAL_DIFERENTE", msgTotal, Nothing)
                        Throw New InvalidOperationException(msgTotal)
                    End If

                    ' Only types that touch receivables but not the register let the caller choose
                    ' between cash and credit.
                    Dim vaAfectarCxC = (tipoInfo.AfectaCxCCxP AndAlso Not tipoInfo.AfectaCaja)
                    ' esContado needs cobrarDeContado = True. Nothing counts as credit, which
                    ' later sends the whole total to the customer's account.
                    Dim esContado = (vaAfectarCxC AndAlso cobrarDeContado.HasValue AndAlso cobrarDeContado.Value)
                    If sinAfectarRepositorios Then
                        ' Skipping the repositories is allowed only for a receivables document
                        ' that does not move stock.
                        If tipoInfo.AfectaInventario OrElse Not vaAfectarCxC Then Throw New InvalidOperationException("Solo la factura sin inventario puede registrarse sin afectar repositorios.")
                    End If

                    ' Contado/credito solo se elige en la factura sin existencias.
                    If cobrarDeContado.HasValue AndAlso Not vaAfectarCxC Then
                        ' Passing cobrarDeContado for a type whose collection is fixed is an
                        ' error, even when the value matches what the type would do anyway.
                        Throw New InvalidOperationException("Este tipo de documento no permite elegir entre contado y credito: su forma de cobro la define el tipo.")
                    End If
                    ' Contado y credito son permisos distintos: se exige el del sentido elegido.
                    If vaAfectarCxC AndAlso cobrarDeContado.HasValue Then
                        ' When cobrarDeContado is Nothing, no permission is checked here at all.
                        Dim llaveSentido = If(esContado, "posVentaContado", "posVentaCredito")
                        ' A cash sale registered without affecting repositories skips the
                        ' permission check; a credit sale is always checked.
                        If Not (esContado AndAlso sinAfectarRepositorios) Then
                            If Not Sesion.UsuarioTienePermiso(cn, usuarioId, llaveSentido) Then
                                ' De contado se dice cuales formas se usaron.
                                Dim sentido = If(esContado, "CONTADO", "CREDITO")
                                If esContado AndAlso pagos IsNot Nothing AndAlso pagos.Count > 0 Then
                                    ' The names of the distinct payment forms used are joined in
                                    ' alphabetical order with " + ", so the refusal message can
                                    ' say which forms were involved.
                                    Using cmdF = New NpgsqlCommand("SELECT string_agg(nombre, ' + ' ORDER BY nombre) FROM cat_formas_pago WHERE id = ANY(@ids)", cn)
                                        cmdF.Transaction = tx
                                        cmdF.Parameters.AddWithValue("@ids", pagos.Select(Function(p) p.FormaPagoId).Distinct().ToArray())
                                        Dim formas = Convert.ToString(cmdF.ExecuteScalar())
                                        ' If none of the ids match, string_agg returns NULL and
                                        ' Convert.ToString turns it into "". The message then says
                                        ' only CONTADO.
                                        If formas <> "" Then sentido = "CONTADO (" & formas & ")"
                                    End Using
                                End If
                                Throw New InvalidOperationException("No tienes permiso para operar este documento de " & sentido & ".")
                            End If
                        End If
                    End If

                    ' La caja de la sesion dice si cobra (Catalogo de cajas).
                    Dim cajaIdVenta As Integer?
                    ' No register session means no register, and the register defaults below then
                    ' treat the sale as being made at a register that collects.
                    If Not cajaSesionId.HasValue Then
                        cajaIdVenta = Nothing
                    Else
                        cajaIdVenta = ObtenerCajaIdDeSesion(cn, tx, cajaSesionId.Value)
                    End If
                    ' The defaults also hold when the register row is missing: cajaCobra stays
                    ' True and the label stays "".
                    Dim cajaCobra As Boolean = True
                    Dim cajaVentaEtiqueta As String = ""
                    If cajaIdVenta.HasValue Then
                        ' A NULL cobra column counts as a register that collects.
                        Using cmdCj = New NpgsqlCommand("SELECT COALESCE(cobra, true), codigo FROM cat_cajas WHERE id=@c", cn) With {.Transaction = tx}
                            cmdCj.Parameters.AddWithValue("@c", cajaIdVenta.Value)
                            Using r = cmdCj.ExecuteReader(CommandBehavior.Default)
                                If r.Read() Then
                                    cajaCobra = r.GetBoolean(0)
                                    ' The label falls back to the register's numeric id when its
                                    ' code is NULL, so messages always name the register.
                                    cajaVentaEtiqueta = If(r.IsDBNull(1), cajaIdVenta.Value.ToString(), r.GetString(1))
                                End If
                            End Using
                        End Using
                    End If
                    ' A pending ticket can only come from a register that does not collect. Having
                    ' no register is refused as well.
                    If dejarPendientePago Then
                        ' El ticket pendiente solo lo deja una caja que no cobra.
                        If Not cajaIdVenta.HasValue OrElse cajaCobra Then
                            Throw New InvalidOperationException(
                                If(cajaIdVenta.HasValue, "La caja " & cajaVentaEtiqueta & " cobra",
                                   "Sin caja de mostrador") & ": no deja tickets pendientes. Cobra la venta aqui mismo.")
                        End If
                        ' Payment rows with an amount of 0 are tolerated on a pending ticket; any
                        ' nonzero amount is refused.
                        If pagos IsNot Nothing AndAlso pagos.Any(Function(p) p.Importe <> 0) Then
                            Throw New InvalidOperationException("Un ticket pendiente no lleva pagos: se cobra al liquidarlo en una caja que cobra.")
                        End If
                    ElseIf Not cajaCobra Then
                        ' A non-collecting register can still issue a credit receivables document.
                        ' Only register-affecting or cash documents are sent to the pending-ticket
                        ' route.
                        If tipoInfo.AfectaCaja OrElse esContado Then Throw New InvalidOperationException("La caja " & cajaVentaEtiqueta & " no cobra (Catalogo de cajas): genera el ticket pendiente y liquidalo en una caja que cobre.")
                    End If
                    ' montoCredito is the part charged to the customer's account. It decides the
                    ' status and is stored as the saldo of a non-pending document.
                    Dim montoCredito As Decimal = 0D
                    Dim cajaIdCambio As Integer? = Nothing

                    ' Lo que pide la clave de un supervisor para fiar se junta aqui.
                    Dim avisos As New List(Of String)
                    ' Empty reasons are dropped. The collected reasons are enforced together only
                    ' on the credit path further down, where one supervisor authorization covers
                    ' all of them.
                    Dim aplicaCxC = Sub(motivo As String)
                                        If String.IsNullOrEmpty(motivo) Then Return
                                        avisos.Add(motivo)
                                    End Sub

                    ' =========================================================================
                    '  VALIDACIONES DE CREDITO Y MOROSIDAD (Candados > Morosidad)
                    ' =========================================================================
                    If Not dejarPendientePago Then
                        ' Pending tickets skip this whole block, so their montoCredito stays 0 and
                        ' the credit checks never run for them.
                        If tipoInfo.AfectaCaja OrElse esContado Then
                            ' Register-affecting or cash documents need at least one payment.
                            If pagos Is Nothing OrElse pagos.Count = 0 Then Throw New InvalidOperationException("El documento no tiene forma de pago.")
                            ' The payment list itself is passed in, so whatever this call changes
                            ' in pagos is what gets inserted and summed further down.
                            ValidarYAjustarPagosPorCambio(cn, tx, pagos, total, "documento", cajaSesionId)
                            ' Lo cobrado con formas de credito va a cuenta del cliente.
                            Dim formasCredito As New HashSet(Of Integer)
                            ' The set of credit payment forms is reloaded on every registration,
                            ' so catalog changes apply immediately.
                            Using cmdFc = New NpgsqlCommand("SELECT id FROM cat_formas_pago WHERE es_credito=true", cn)
                                cmdFc.Transaction = tx
                                Using rFc = cmdFc.ExecuteReader(CommandBehavior.Default)
                                    While rFc.Read()
                                        formasCredito.Add(rFc.GetInt32(0))
                                    End While
                                End Using
                            End Using
                            ' Example: a total of 500 paid with 300 in cash and 200 in a credit
                            ' form gives montoCredito 200.
                            For Each pCredito In pagos
                                If formasCredito.Contains(pCredito.FormaPagoId) Then
                                    montoCredito += pCredito.Importe
                                End If
                            Next
                            ' montoCredito < total means some of the payment used non-credit
                            ' forms, which is refused for a sister company marked credit-only.
                            ' With a contingencia it is recorded as a review and the sale goes on.
                            If clienteEsHermana AndAlso tipoInfo.AfectaInventario AndAlso
                               montoCredito < total AndAlso HermanasAlCostoPos.SoloCredito(cn, tx, clienteId) Then
                                Dim mensajeHermana As String = "A esta empresa hermana todo se le surte a CREDITO (Sistema > Empresas hermanas): cobralo con Credito, no de contado."
                                If contingencia Is Nothing Then Throw New InvalidOperationException(mensajeHermana)
                                contingencia.Revisiones.Add(("HERMANA_CONTADO", mensajeHermana & " Se cobro de contado sin servidor."))
                            End If
                            ' The register's credit flag is checked only when some credit was
                            ' actually used, a session exists, and the customer is not a sister
                            ' company.
                            If montoCredito > 0 AndAlso cajaSesionId.HasValue AndAlso Not clienteEsHermana Then
                                Dim cajaIdCobro = ObtenerCajaIdDeSesion(cn, tx, cajaSesionId.Value)
                                If cajaIdCobro.HasValue Then
                                    ' A NULL vende_a_credito counts as allowed.
                                    Using cmdTope = New NpgsqlCommand("SELECT COALESCE(vende_a_credito,true), codigo FROM cat_cajas WHERE id=@c", cn) With {.Transaction = tx}
                                        cmdTope.Parameters.AddWithValue("@c", cajaIdCobro.Value)
                                        Using rTope = cmdTope.ExecuteReader(CommandBehavior.Default)
                                            If rTope.Read() AndAlso Not rTope.GetBoolean(0) Then
                                                Dim etqTope = If(rTope.IsDBNull(1), cajaIdCobro.Value.ToString(), rTope.GetString(1))
                                                ' This only adds a reason. The sale can still pass
                                                ' if the supervisor authorization further down
                                                ' succeeds.
                                                aplicaCxC("La caja " & etqTope & " no vende a credito (Catalogo de cajas).")
                                            End If
                                        End Using
                                    End Using
                                End If
                            End If
                        ElseIf tipoInfo.AfectaCxCCxP Then
                            ' A receivables document without a register and without a cash choice
                            ' puts its entire total on credit.
                            montoCredito = total
                        End If
                    End If

                    Dim estatus As String
                    ' The status has four outcomes: PENDIENTE_PAGO for a pending ticket, ABIERTO
                    ' for any credit, ABIERTO for a type that affects neither stock nor
                    ' receivables, and LIQUIDADO for everything else.
                    If dejarPendientePago Then
                        estatus = "PENDIENTE_PAGO"
                    ElseIf montoCredito > 0 Then
                        ' Called only when there is credit, so the type's receivables-effect check
                        ' runs just for credit documents.
                        Call MotorDocumentosPos.ValidarEfectoCxCCxP(tipoInfo)
                        ' Credit needs a customer because the limit, lock and balance below are
                        ' read by customer id.
                        If Not clienteId.HasValue Then Throw New InvalidOperationException("Un documento a credito requiere seleccionar un cliente.")

                        Dim bloqueoVenta As Boolean = False, limite As Decimal = 0D
                        ' FOR UPDATE locks the customer row until this transaction ends. Two
                        ' credit sales for the same customer therefore run their limit checks one
                        ' after the other instead of both reading the same balance.
                        Using cmdCli = New NpgsqlCommand("SELECT bloquear_venta, limite_credito FROM cat_clientes WHERE id=@c FOR UPDATE", cn)
                            cmdCli.Transaction = tx
                            cmdCli.Parameters.AddWithValue("@c", clienteId.Value)
                            Using r = cmdCli.ExecuteReader(CommandBehavior.Default)
                                ' A customer id with no row aborts the sale.
                                If Not r.Read() Then Throw New InvalidOperationException("Cliente no encontrado.")
                                bloqueoVenta = Convert.ToBoolean(r.GetValue(0))
                                limite = r.GetDecimal(1)
                            End Using
                        End Using

                        If bloqueoVenta Then
                            ' A blocked customer adds one reason, extended with the morosity
                            ' detail when MotivoDe returns a non-empty text.
                            Dim motivoMor = MorosidadPos.MotivoDe(cn, tx, clienteId.Value)
                            aplicaCxC("El cliente tiene bloqueada la venta a credito" & If(motivoMor <> "", " por moroso: " & motivoMor, "."))
                        ElseIf clienteEsHermana Then
                            ' A la empresa hermana no se le revisa la morosidad.
                        Else
                            ' Non-sister customers that are not blocked get the morosity warning
                            ' for the branch. An empty result adds nothing.
                            Dim avisoMor = MorosidadPos.MotivoAlVender(cn, tx, sucursalId, clienteId.Value)
                            If avisoMor <> "" Then aplicaCxC(avisoMor)
                        End If

                        ' Saldo actual + Credito Nuevo > Limite de Credito asignado
                        Dim saldoActualCli As Decimal
                        ' The customer's current net balance comes from the shared
                        ' SqlSaldoClienteNeto query, read under the row lock taken above.
                        Using cmdSaldo = New NpgsqlCommand(SqlSaldoClienteNeto, cn)
                            cmdSaldo.Transaction = tx
                            cmdSaldo.Parameters.AddWithValue("@c", clienteId.Value)
                            saldoActualCli = Convert.ToDecimal(cmdSaldo.ExecuteScalar())
                        End Using
                        ' Example: balance 8,000 plus new credit 3,000 is 11,000, which is over a
                        ' limit of 10,000, so a reason is added. With a limit of 0, any positive
                        ' credit adds it.
                        If (saldoActualCli + montoCredito) > limite AndAlso Not clienteEsHermana Then
                            aplicaCxC("El credito solicitado excede el limite disponible del cliente (limite: " & limite.ToString("N2") & ", saldo actual: " & saldoActualCli.ToString("N2") & ").")
                        End If

                        ' La sucursal puede pedir clave de supervisor en toda venta a credito.
                        If Not clienteEsHermana Then
                            ' Item1 of the branch's credit locks is the setting that requires a
                            ' supervisor key on every credit sale.
                            If CandadosPos.CandadosCreditoDe(cn, tx, sucursalId).Item1 Then
                                aplicaCxC("Esta sucursal pide la clave de un supervisor en TODA venta a credito.")
                            End If
                        End If
                        ' Se fia con la ficha del supervisor o con el permiso de fiar sin clave; sin
                        ' servidor se asienta como revision.
                        If avisos.Count > 0 Then
                            ' This runs only if some reason was collected. The authorization is
                            ' consumed for the customer, using either the supervisor's ficha or
                            ' the user's permission to extend credit without a key.
                            Try
                                FichasAutorizacionPos.ConsumirOPermiso(cn, tx, fichaCredito, usuarioId, FichasAutorizacionPos.OperacionCreditoFueraLimite,
                                    FichasAutorizacionPos.PermisoCreditoSinClave, "CLIENTE", clienteId.Value.ToString())
                            Catch ex As InvalidOperationException When contingencia IsNot Nothing
                                ' In contingency all reasons are joined into a single review under
                                ' the credit-exceeded motive, and the sale continues.
                                contingencia.Revisiones.Add((ContingenciaVentaPos.MotivoCreditoExcedido, String.Join(" ", avisos)))
                            Catch ex As InvalidOperationException
                                ' Online, the refusal message starts with every collected reason,
                                ' followed by the authorization's own message.
                                Throw New InvalidOperationException(String.Join(" ", avisos) & " " & ex.Message)
                            End Try
                        End If

                        ' A credit document stays ABIERTO, and its saldo is set to montoCredito
                        ' when the header is written.
                        estatus = "ABIERTO"
                    ElseIf Not tipoInfo.AfectaInventario AndAlso Not tipoInfo.AfectaCxCCxP Then
                        estatus = "ABIERTO"
                    Else
                        estatus = "LIQUIDADO"
                    End If
                    ' tipoDocId keys the folio sequence, the folio collision check and the header
                    ' row.
                    Dim tipoDocId = tipoInfo.Id
                    ' Sin servidor la serie y el folio los trae el equipo, si no chocan con
                    ' uno ya registrado; si no, el siguiente del servidor.
                    Dim serie As String = Nothing
                    Dim folio As Long = 0
                    Dim serieDadaPorEquipo As Boolean = False
                    If contingencia IsNot Nothing Then
                        ' A contingency sale requires a register session; cajaSesionId.Value
                        ' throws if it is Nothing.
                        CajaPos.ExigirEquipoDelTurno(cn, tx, cajaSesionId.Value)
                        ' The collision check uses branch, type, serie and folio, the same
                        ' combination a folio is unique on here.
                        Using cmdChoco = New NpgsqlCommand("SELECT 1 FROM ven_documentos WHERE sucursal_id=@s AND tipo_documento_id=@t AND serie=@r AND folio=@f", cn, tx)
                            cmdChoco.Parameters.AddWithValue("@s", sucursalId)
                            cmdChoco.Parameters.AddWithValue("@t", tipoDocId)
                            cmdChoco.Parameters.AddWithValue("@r", contingencia.Serie)
                            cmdChoco.Parameters.AddWithValue("@f", contingencia.Folio)
                            ' A free folio keeps the device's numbers. A taken one records
                            ' FOLIO_CHOCO and lets the server assign the next folio below.
                            If cmdChoco.ExecuteScalar() Is Nothing Then
                                serie = contingencia.Serie
                                folio = contingencia.Folio
                                serieDadaPorEquipo = True
                            Else
                                contingencia.Revisiones.Add(("FOLIO_CHOCO", "El folio " & contingencia.Serie & "-" & contingencia.Folio & " ya existia; se asigno el siguiente del servidor."))
                            End If
                        End Using
                    End If
                    ' Priority of folio sources: correction first, then the modified document,
                    ' then the device's folio, then the next folio of the session. A correction
                    ' therefore overrides even a device folio that was accepted.
                    If correccion.HasValue Then
                        serie = correccion.Value.Serie
                        folio = correccion.Value.Folio
                    ElseIf docModificado IsNot Nothing Then
                        serie = docModificado.Serie
                        folio = docModificado.Folio
                    ElseIf Not serieDadaPorEquipo Then
                        ' Item1 is the serie and Item2 the folio, both taken for this branch, type
                        ' and register session.
                        Dim sf = ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, tipoDocId, cajaSesionId)
                        serie = sf.Item1
                        folio = sf.Item2
                    End If
                    ' autorizado starts True unless the type needs a confirmation before it can be
                    ' referenced.
                    Dim autorizadoEnVenta As Boolean = Not tipoInfo.RequiereConfirmacionParaReferenciar
                    ' Documento ya en la base: se actualiza en sitio, misma serie y folio.
                    Dim docId As Long
                    ' An in-place update leaves type, branch, warehouse, serie, folio, user,
                    ' session, autorizado, surtidor, fecha and uso_cfdi as stored.
                    If docModificado IsNot Nothing Then
                        Using cmd = New NpgsqlCommand("UPDATE ven_documentos SET cliente_id=@cli, moneda_id=@mon, tipo_cambio=@tc, documento_referencia_id=@docRef, fecha_vencimiento=@venc, envia_domicilio=@enviaDom, direccion_entrega=@dirEntrega, fecha_envio=@fechaEnvio, peso_total=@peso, subtotal=@sub, descuento_total=@desc, impuesto_total=@imp, total=@tot, redondeo=@redondeo, saldo=@saldo, estatus=@est, observaciones=@obs, aparta=@aparta
 WHERE id=@id AND estatus='ABIERTO'", cn, tx)
                            ' The WHERE on estatus = 'ABIERTO', together with the row-count check
                            ' below, makes the update fail if the document stopped being open
                            ' after PrepararModificacion read it.
                            cmd.Parameters.AddWithValue("@id", modificarDocumentoId.Value)
                            cmd.Parameters.AddWithValue("@cli", If(clienteId.HasValue, CObj(clienteId.Value), DBNull.Value))
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            cmd.Parameters.AddWithValue("@tc", tipoCambio)
                            cmd.Parameters.AddWithValue("@docRef", If(documentoReferenciaId.HasValue, CObj(documentoReferenciaId.Value), DBNull.Value))
                            cmd.Parameters.AddWithValue("@venc", If(fechaVencimiento.HasValue, CObj(fechaVencimiento.Value.Date), DBNull.Value))
                            cmd.Parameters.AddWithValue("@enviaDom", enviaDomicilio)
                            cmd.Parameters.AddWithValue("@dirEntrega", If(Not String.IsNullOrWhiteSpace(direccionEntrega), CObj(direccionEntrega), DBNull.Value))
                            cmd.Parameters.AddWithValue("@fechaEnvio", If(fechaEnvio.HasValue, CObj(fechaEnvio.Value.Date), DBNull.Value))
                            cmd.Parameters.AddWithValue("@peso", pesoTotal)
                            cmd.Parameters.AddWithValue("@sub", subtotal)
                            cmd.Parameters.AddWithValue("@desc", totalDescuento)
                            cmd.Parameters.AddWithValue("@imp", totalImp)
                            cmd.Parameters.AddWithValue("@tot", total)
                            cmd.Parameters.AddWithValue("@redondeo", totalRedondeo)
                            ' A pending ticket owes its full total; any other document owes only
                            ' montoCredito. Example: total 500 with 200 on credit stores saldo
                            ' 200, and a fully paid cash sale stores 0.
                            cmd.Parameters.AddWithValue("@saldo", If(dejarPendientePago, total, montoCredito))
                            cmd.Parameters.AddWithValue("@est", estatus)
                            cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CObj(observaciones), DBNull.Value))
                            cmd.Parameters.AddWithValue("@aparta", apartaVenta)
                            ' Zero rows updated aborts the transaction, so the line, stock and
                            ' payment steps below never run against a stale document.
                            If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("No se pudo modificar el documento: ya no esta como se leyo.")
                        End Using
                        docId = modificarDocumentoId.Value
                    Else
                        ' Corregir antes de timbrar reusa el mismo renglon del documento.
                        Dim sqlDoc = If(correccion.HasValue,
                            "UPDATE ven_documentos SET tipo_documento_id=@tipo, sucursal_id=@suc, almacen_id=@alm, folio=@folio, intento_id=@intento, serie=@serie, cliente_id=@cli, usuario_id=@usr, caja_sesion_id=@caja, moneda_id=@mon, tipo_cambio=@tc, documento_referencia_id=@docRef, fecha_vencimiento=@venc, envia_domicilio=@enviaDom, direccion_entrega=@dirEntrega, fecha_envio=@fechaEnvio, peso_total=@peso, subtotal=@sub, descuento_total=@desc, impuesto_total=@imp, total=@tot, redondeo=@redondeo, saldo=@saldo, estatus=@est, autorizado=@autorizado, observaciones=@obs, aparta=@aparta, surtidor_id=@surtidor, fecha=COALESCE(@fecha, fecha), uso_cfdi=NULL WHERE id=@corrige",
                            "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, intento_id, serie, cliente_id, usuario_id, caja_sesion_id, moneda_id, tipo_cambio, documento_referencia_id, fecha_vencimiento, envia_domicilio, direccion_entrega, fecha_envio, peso_total, subtotal, descuento_total, impuesto_total, total, redondeo, saldo, estatus, autorizado, observaciones, aparta, surtidor_id, fecha)
VALUES (@tipo, @suc, @alm, @folio, @intento, @serie, @cli, @usr, @caja, @mon, @tc, @docRef, @venc, @enviaDom, @dirEntrega, @fechaEnvio, @peso, @sub, @desc, @imp, @tot, @redondeo, @saldo, @est, @autorizado, @obs, @aparta, @surtidor, COALESCE(@fecha, CURRENT_TIMESTAMP))")
                        ' The correction branch overwrites the same row. It keeps the stored fecha
                        ' unless a contingency date is given and clears uso_cfdi. The insert
                        ' branch dates the row with CURRENT_TIMESTAMP unless the device's date is
                        ' given.
                        Using cmd = New NpgsqlCommand(sqlDoc, cn)
                            ' @fecha is created with an explicit Timestamp type, so even DBNull
                            ' has a type inside COALESCE. The device date is sent with an
                            ' Unspecified kind, as plain wall-clock time.
                            cmd.Transaction = tx
                            ' Sin servidor se conserva la fecha del equipo.
                            cmd.Parameters.Add(New NpgsqlParameter("@fecha", NpgsqlDbType.Timestamp) With {.Value = If(contingencia IsNot Nothing, CObj(DateTime.SpecifyKind(contingencia.Fecha, DateTimeKind.Unspecified)), CObj(DBNull.Value))})
                            ' @aparta stores whether this sale reserves stock, the same flag that
                            ' drives the reservation step for each line.
                            cmd.Parameters.AddWithValue("@aparta", apartaVenta)
                            cmd.Parameters.AddWithValue("@surtidor", If(surtidorId.HasValue, CObj(surtidorId.Value), DBNull.Value))
                            cmd.Parameters.AddWithValue("@redondeo", totalRedondeo)
                            cmd.Parameters.AddWithValue("@tipo", tipoDocId)
                            ' An empty intentoId is stored as NULL, and a document stored that way
                            ' is never matched by the retry guard at the top.
                            cmd.Parameters.AddWithValue("@intento", If(Not String.IsNullOrEmpty(intentoId), CType(intentoId, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@suc", sucursalId)
                            cmd.Parameters.AddWithValue("@alm", almacenId)
                            cmd.Parameters.AddWithValue("@folio", folio)
                            cmd.Parameters.AddWithValue("@serie", serie)
                            cmd.Parameters.AddWithValue("@cli", If(clienteId.HasValue, CObj(clienteId.Value), DBNull.Value))
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@caja", If(cajaSesionId.HasValue, CObj(cajaSesionId.Value), DBNull.Value))
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            cmd.Parameters.AddWithValue("@tc", tipoCambio)
                            cmd.Parameters.AddWithValue("@docRef", If(documentoReferenciaId.HasValue, CObj(documentoReferenciaId.Value), DBNull.Value))
                            cmd.Parameters.AddWithValue("@venc", If(fechaVencimiento.HasValue, CObj(fechaVencimiento.Value.Date), DBNull.Value))
                            cmd.Parameters.AddWithValue("@enviaDom", enviaDomicilio)
                            cmd.Parameters.AddWithValue("@dirEntrega", If(Not String.IsNullOrWhiteSpace(direccionEntrega), CObj(direccionEntrega), DBNull.Value))
                            cmd.Parameters.AddWithValue("@fechaEnvio", If(fechaEnvio.HasValue, CObj(fechaEnvio.Value.Date), DBNull.Value))
                            cmd.Parameters.AddWithValue("@peso", pesoTotal)
                            cmd.Parameters.AddWithValue("@sub", subtotal)
                            cmd.Parameters.AddWithValue("@desc", totalDescuento)
                            cmd.Parameters.AddWithValue("@imp", totalImp)
                            cmd.Parameters.AddWithValue("@tot", total)
                            cmd.Parameters.AddWithValue("@saldo", If(dejarPendientePago, total, montoCredito))
                            cmd.Parameters.AddWithValue("@est", estatus)
                            cmd.Parameters.AddWithValue("@autorizado", autorizadoEnVenta)
                            cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CObj(observaciones), DBNull.Value))
                            ' @corrige is added only for the UPDATE text, because the INSERT text
                            ' has no such placeholder.
                            If correccion.HasValue Then cmd.Parameters.AddWithValue("@corrige", corrigeDocumentoId.Value)
                            cmd.ExecuteNonQuery()
                            ' A correction keeps the id of the document it corrects; an insert
                            ' reads the id of the new row.
                            docId = If(correccion.HasValue, corrigeDocumentoId.Value, CompatibilidadPg.LastInsertedId(cmd))
                        End Using
                    End If

                    ' uso_cfdi is written after the header exists, using the value ValidarUsoCfdi
                    ' returns for this customer. A blank usoCfdi leaves the column as the header
                    ' write left it.
                    If Not String.IsNullOrWhiteSpace(usoCfdi) Then
                        Dim usoValido = FacturacionElectronicaPos.ValidarUsoCfdi(cn, tx, usoCfdi, clienteId)
                        Using cmd = New NpgsqlCommand("UPDATE ven_documentos SET uso_cfdi=@u WHERE id=@id", cn) With {.Transaction = tx}
                            cmd.Parameters.AddWithValue("@u", usoValido)
                            cmd.Parameters.AddWithValue("@id", docId)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' Asienta la venta bajo costo y los cambios de precio aprobados en la auditoria.
                    VentaBajoCostoPos.RegistrarAuditoria(cn, tx, autorizacionBajoCosto, usuarioId, docId)
                    ' Both audit calls run even when their authorization is Nothing, which happens
                    ' when the gate was not requested or failed in contingency.
                    CambioPrecioPos.RegistrarAuditoria(cn, tx, autorizacionCambio, usuarioId, docId, tipoInfo.Id, tipoDocumentoCodigo)

                    ' =========================================================================
                    ' RENGLONES Y EXISTENCIAS
                    ' =========================================================================
                    If detalles.Count > 0 AndAlso tipoInfo.AfectaInventario AndAlso Not dejarPendientePago Then Call MotorDocumentosPos.ValidarEfectoInventario(tipoInfo)
                    ' Line numbers start at 1 and follow the order of detalles.
                    Dim renglon As Integer = 0
                    For Each d In detalles
                        renglon += 1
                        ' Costo de la linea en la unidad vendida: costo base por su factor.
                        Dim factor = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, d.Linea.ArticuloId, d.Linea.UnidadId)
                        ' detalleId is the new detail row's id, which ControlAuxiliarPos needs to
                        ' attach the serial, lot or location breakdown.
                        Dim detalleId As Long

                        ' Each detail row stores its own line warehouse, d.Linea.AlmacenId, which
                        ' can differ from the header's almacenId.
                        Using cmdRen = New NpgsqlCommand("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, precio_lista_base, descuento_pct, descuento_importe, impuesto_id, impuesto_importe, impuesto_tasa, impuesto2_id, impuesto2_importe, impuesto2_tasa, impuesto3_id, impuesto3_importe, impuesto3_tasa, impuesto4_id, impuesto4_importe, impuesto4_tasa, impuesto5_id, impuesto5_importe, impuesto5_tasa, importe_neto, total_linea, costo_unitario, detalle_referencia_id, kit_articulo_id, kit_grupo, promocion_id, promocion_tomado, redondeo, precio_origen, observaciones)
VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@factor,@cant,@precio,@preciolista,@dpct,@dimp,@imp,@iimp,@itasa,@i2id,@i2imp,@i2tasa,@i3id,@i3imp,@i3tasa,@i4id,@i4imp,@i4tasa,@i5id,@i5imp,@i5tasa,@neto,@total,@costo,@detref,@kitart,@kitgrp,@promo,@promotom,@redondeo,@origen,@obsren)", cn)
                            cmdRen.Transaction = tx
                            cmdRen.Parameters.AddWithValue("@origen", If(Not String.IsNullOrWhiteSpace(d.Linea.PrecioOrigen), CObj(d.Linea.PrecioOrigen), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@obsren", If(Not String.IsNullOrWhiteSpace(d.Linea.Observaciones), CObj(d.Linea.Observaciones.Trim()), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@doc", docId)
                            cmdRen.Parameters.AddWithValue("@ren", renglon)
                            cmdRen.Parameters.AddWithValue("@detref", If(d.Linea.DetalleReferenciaId.HasValue, CObj(d.Linea.DetalleReferenciaId.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@art", d.Linea.ArticuloId)
                            cmdRen.Parameters.AddWithValue("@cod", d.CodigoArticulo)
                            cmdRen.Parameters.AddWithValue("@desc", d.DescripcionArticulo)
                            cmdRen.Parameters.AddWithValue("@alm", d.Linea.AlmacenId)
                            cmdRen.Parameters.AddWithValue("@uni", If(d.Linea.UnidadId.HasValue, CObj(d.Linea.UnidadId.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@factor", factor)
                            cmdRen.Parameters.AddWithValue("@cant", d.Linea.Cantidad)
                            cmdRen.Parameters.AddWithValue("@precio", d.Linea.PrecioUnitario)
                            cmdRen.Parameters.AddWithValue("@preciolista", If(d.Linea.PrecioListaBase.HasValue, CObj(d.Linea.PrecioListaBase.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@dpct", d.Linea.DescuentoPct)
                            cmdRen.Parameters.AddWithValue("@dimp", d.DescuentoImporte)
                            cmdRen.Parameters.AddWithValue("@imp", If(d.ImpuestoId.HasValue, CObj(d.ImpuestoId.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@iimp", d.ImpuestoImporte)
                            cmdRen.Parameters.AddWithValue("@itasa", If(d.ImpuestoTasa.HasValue, CObj(d.ImpuestoTasa.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i2id", If(d.Impuesto2Id.HasValue, CObj(d.Impuesto2Id.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i2imp", d.Impuesto2Importe)
                            cmdRen.Parameters.AddWithValue("@i2tasa", If(d.Impuesto2Tasa.HasValue, CObj(d.Impuesto2Tasa.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i3id", If(d.Impuesto3Id.HasValue, CObj(d.Impuesto3Id.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i3imp", d.Impuesto3Importe)
                            cmdRen.Parameters.AddWithValue("@i3tasa", If(d.Impuesto3Tasa.HasValue, CObj(d.Impuesto3Tasa.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i4id", If(d.Impuesto4Id.HasValue, CObj(d.Impuesto4Id.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i4imp", d.Impuesto4Importe)
                            cmdRen.Parameters.AddWithValue("@i4tasa", If(d.Impuesto4Tasa.HasValue, CObj(d.Impuesto4Tasa.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i5id", If(d.Impuesto5Id.HasValue, CObj(d.Impuesto5Id.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@i5imp", d.Impuesto5Importe)
                            cmdRen.Parameters.AddWithValue("@i5tasa", If(d.Impuesto5Tasa.HasValue, CObj(d.Impuesto5Tasa.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@neto", d.ImporteNeto)
                            cmdRen.Parameters.AddWithValue("@total", d.TotalLinea)
                            ' The unit cost is converted to the sold unit. A factor of 0 or less
                            ' counts as 1, and the result is rounded to 4 places away from zero.
                            ' Example: a base cost of 12.345678 with factor 12 gives 148.148136,
                            ' stored as 148.1481.
                            cmdRen.Parameters.AddWithValue("@costo", Math.Round(d.CostoUnitario * If(factor > 0D, factor, 1D), 4, MidpointRounding.AwayFromZero))
                            cmdRen.Parameters.AddWithValue("@kitart", If(d.Linea.KitArticuloId.HasValue, CObj(d.Linea.KitArticuloId.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@kitgrp", If(d.Linea.KitGrupo.HasValue, CObj(d.Linea.KitGrupo.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@promo", If(d.Linea.PromocionId.HasValue, CObj(d.Linea.PromocionId.Value), DBNull.Value))
                            cmdRen.Parameters.AddWithValue("@promotom", d.Linea.PromocionTomado)
                            cmdRen.Parameters.AddWithValue("@redondeo", d.Redondeo)
                            cmdRen.ExecuteNonQuery()
                            ' The id is read right after the insert so the breakdown step below
                            ' can use it.
                            detalleId = CompatibilidadPg.LastInsertedId(cmdRen)
                        End Using

                        ' Renglon surtido de un documento de referencia: se descuenta lo surtido.
                        If d.Linea.DetalleReferenciaId.HasValue Then
                            ' Quantities delivered against a reference line are discounted even
                            ' for pending tickets and for types that do not move stock.
                            Call MotorDocumentosPos.ProcesarReferenciaLinea(cn, tx, d.Linea.DetalleReferenciaId.Value, d.Linea.Cantidad)
                        End If

                        If tipoInfo.AfectaInventario AndAlso Not dejarPendientePago Then
                            ' Stock moves in base units. Example: 3 boxes with a factor of 12 is
                            ' 36 units. Unlike the cost above, the factor is used here as read.
                            Dim cantBase = d.Linea.Cantidad * factor
                            ' Conversion and then production run before the exit, on the same base
                            ' quantity and warehouse, and with the document id.
                            ConversionPos.AsegurarExistenciaConvirtiendo(cn, tx, d.Linea.ArticuloId, d.Linea.AlmacenId, cantBase, usuarioId, docId)
                            ProduccionPos.AsegurarExistenciaProduciendo(cn, tx, d.Linea.ArticuloId, d.Linea.AlmacenId, cantBase, usuarioId, docId)
                            ' Sin servidor se permite salir a negativo y se asienta revision;
                            ' con servidor la falta de existencia detiene la venta.
                            Dim fechaMov = If(contingencia IsNot Nothing, CType(contingencia.Fecha, Date?), Nothing)
                            ' The first attempt passes False as the last argument. Online, a
                            ' refusal is replaced by an insufficient-stock message naming the
                            ' article, and the sale aborts.
                            Try
                                InventarioPos.RegistrarSalida(cn, tx, d.Linea.ArticuloId, d.Linea.AlmacenId, cantBase, "SALIDA_VENTA", docId, Nothing, tipoInfo.Nombre & " " & d.CodigoArticulo, usuarioId, d.Linea.UnidadId, d.Linea.Cantidad, False, fechaMov, False)
                            Catch exInv As InvalidOperationException
                                If contingencia Is Nothing Then Throw New InvalidOperationException("Existencia insuficiente para: " & d.CodigoArticulo & " - " & d.DescripcionArticulo)
                                contingencia.Revisiones.Add(("SIN_EXISTENCIA", "Sin existencia suficiente de " & d.CodigoArticulo & " - " & d.DescripcionArticulo & "; quedo en negativo."))
                                ' In contingency the same exit is repeated with True after
                                ' recording SIN_EXISTENCIA, so the sale still takes the stock out.
                                InventarioPos.RegistrarSalida(cn, tx, d.Linea.ArticuloId, d.Linea.AlmacenId, cantBase, "SALIDA_VENTA", docId, Nothing, tipoInfo.Nombre & " " & d.CodigoArticulo, usuarioId, d.Linea.UnidadId, d.Linea.Cantidad, False, fechaMov, True)
                            End Try

                            ' Control auxiliar (Serie / Lote / Ubicacion).
                            ControlAuxiliarPos.ValidarYAplicar(cn, tx, d.Linea.ArticuloId, d.Linea.AlmacenId, detalleId, cantBase, d.Linea.Desglose, False)
                        End If

                        ' Apartado: reduce la existencia libre del articulo.
                        If apartaVenta Then
                            ' Reservation does not depend on the stock flag or on pending status.
                            ' It is based only on apartaVenta and uses the same base quantity.
                            Try
                                InventarioPos.RegistrarApartado(cn, tx, d.Linea.ArticuloId, d.Linea.AlmacenId, d.Linea.Cantidad * factor)
                            Catch exApt As InvalidOperationException
                                ' Any InvalidOperationException from the reservation becomes this
                                ' message and rolls back the whole sale.
                                Throw New InvalidOperationException("Existencia libre insuficiente para apartar: " & d.CodigoArticulo & " - " & d.DescripcionArticulo)
                            End Try
                        End If
                    Next

                    ' ----- Promociones: registrar los usos en la transaccion actual -----
                    Call PromocionesPos.RegistrarUsos(cn, tx,
                        (From d In detalles Where d.Linea.PromocionId.HasValue Select d.Linea.PromocionId.Value))

                    ' ----- Documento de referencia: cerrarlo si ya se surtio todo -----
                    If documentoReferenciaId.HasValue Then
                        ' The reference document is checked for closing only after every line has
                        ' been processed, so it sees all the quantities just delivered.
                        Call MotorDocumentosPos.CerrarReferenciaSiYaNoFaltaNada(cn, tx, documentoReferenciaId.Value)
                    End If

                    ' ----- Pagos: forma, referencia, banco y terminal -----
                    Dim cambioRecibidoEfe As Decimal = 0D
                    ' With no payment list, cambioRecibidoEfe stays 0 and the register effect
                    ' receives no cash.
                    If pagos IsNot Nothing Then
                        For Each p In pagos
                            Dim codFp As String = ""
                            ' A payment form with no row or a NULL code gives "", so none of the
                            ' cash, voucher or card rules below apply to it.
                            Using cmdFp = New NpgsqlCommand("SELECT COALESCE(codigo,'') FROM cat_formas_pago WHERE id=@f", cn, tx)
                                cmdFp.Parameters.AddWithValue("@f", p.FormaPagoId)
                                codFp = Convert.ToString(cmdFp.ExecuteScalar())
                            End Using
                            ' El cobro de terminal da la autorizacion como referencia.
                            If p.CobroTerminalId.HasValue AndAlso String.IsNullOrWhiteSpace(p.Referencia) Then
                                ' Only a blank reference is filled in, and the caller's PagoDTO is
                                ' changed, so the stored row and the caller both see "Auth ...".
                                Using cmdAuto = New NpgsqlCommand("SELECT COALESCE(autorizacion,'') FROM ven_cobros_terminal WHERE id=@c", cn, tx)
                                    cmdAuto.Parameters.AddWithValue("@c", p.CobroTerminalId.Value)
                                    Dim auth = Convert.ToString(cmdAuto.ExecuteScalar())
                                    If auth <> "" Then p.Referencia = "Auth " & auth
                                End Using
                            End If

                            ' A voucher payment must name its voucher. ApartarVale takes the
                            ' amount from it and returns the voucher's folio, which becomes the
                            ' reference when none was given.
                            If codFp = "VAL" Then
                                If Not p.DocumentoValeId.HasValue Then
                                    Throw New InvalidOperationException("El pago con vale no dice que vale es: busca el folio del vale.")
                                End If
                                Dim folioVale = DevolucionesPos.ApartarVale(cn, tx, p.DocumentoValeId.Value, p.Importe)
                                If String.IsNullOrWhiteSpace(p.Referencia) Then p.Referencia = "Vale " & folioVale
                            ElseIf p.DocumentoValeId.HasValue Then
                                ' A voucher id on any other payment form is refused, so voucher
                                ' balances are only drawn through the voucher form.
                                Throw New InvalidOperationException("Solo la forma de pago Vale de devolucion lleva un vale.")
                            End If

                            ' Las tarjetas requieren autorizacion y banco para el cuadre contra la terminal.
                            If codFp = "TDC" OrElse codFp = "TDD" Then
                                ' Card checks are skipped only for cash sales made without
                                ' affecting repositories. Otherwise an authorization reference is
                                ' always required.
                                If Not (esContado AndAlso sinAfectarRepositorios) Then
                                    If String.IsNullOrWhiteSpace(p.Referencia) Then
                                        Throw New InvalidOperationException("El pago con tarjeta no trae el numero de autorizacion: capturalo, lo pide el cuadre contra la terminal.")
                                    End If
                                    ' The issuing bank is required only for cards not charged
                                    ' through a linked terminal; either BancoId or the bank's name
                                    ' is enough.
                                    If Not p.CobroTerminalId.HasValue Then
                                        If Not p.BancoId.HasValue AndAlso String.IsNullOrWhiteSpace(p.Banco) Then
                                            Throw New InvalidOperationException("El pago con tarjeta no trae el banco emisor: eligelo, lo pide la conciliacion de la terminal.")
                                        End If
                                    End If
                                End If
                            End If

                            ' Each payment is stored with the possibly adjusted amount and
                            ' reference, so the rows match what was validated above.
                            Using cmdPago = New NpgsqlCommand("INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe, referencia, banco, banco_id, terminal, terminal_id, recibido, documento_vale_id) VALUES (@doc,@fp,@imp,@ref,@banco,@bancoId,@term,@terminalId,@recibido,@vale)", cn)
                                cmdPago.Transaction = tx
                                cmdPago.Parameters.AddWithValue("@vale", If(p.DocumentoValeId.HasValue, CObj(p.DocumentoValeId.Value), DBNull.Value))
                                cmdPago.Parameters.AddWithValue("@doc", docId)
                                cmdPago.Parameters.AddWithValue("@fp", p.FormaPagoId)
                                cmdPago.Parameters.AddWithValue("@imp", p.Importe)
                                cmdPago.Parameters.AddWithValue("@ref", If(Not String.IsNullOrWhiteSpace(p.Referencia), CObj(p.Referencia), DBNull.Value))
                                cmdPago.Parameters.AddWithValue("@banco", If(Not String.IsNullOrWhiteSpace(p.Banco), CObj(p.Banco), DBNull.Value))
                                cmdPago.Parameters.AddWithValue("@bancoId", If(p.BancoId.HasValue, CObj(p.BancoId.Value), DBNull.Value))
                                cmdPago.Parameters.AddWithValue("@term", If(Not String.IsNullOrWhiteSpace(p.Terminal), CObj(p.Terminal), DBNull.Value))
                                cmdPago.Parameters.AddWithValue("@terminalId", If(p.TerminalId.HasValue, CObj(p.TerminalId.Value), DBNull.Value))
                                cmdPago.Parameters.AddWithValue("@recibido", p.Recibido)
                                cmdPago.ExecuteNonQuery()
                            End Using
                            ' The terminal charge is linked only after its payment row exists.
                            If p.CobroTerminalId.HasValue Then CobroTerminalPos.AmarrarDocumento(cn, tx, p.CobroTerminalId.Value, docId)
                        Next
                        ' Efectivo cobrado en este documento.
                        Using cmdCamb = New NpgsqlCommand("SELECT COALESCE(SUM(dp.importe),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc AND fp.codigo='EFE'", cn) With {.Transaction = tx}
                            ' Cash is summed from the rows just inserted for this document, not
                            ' from the DTOs. Example: two cash payments of 200 and 150 give 350,
                            ' which is what the register effect receives.
                            cmdCamb.Parameters.AddWithValue("@doc", docId)
                            cambioRecibidoEfe = Convert.ToDecimal(cmdCamb.ExecuteScalar())
                        End Using
                    End If

                    ' De contado sin afectar repositorios: solo se marca, sin efecto de caja ni banco.
                    If esContado AndAlso sinAfectarRepositorios Then
                        ' Only the flag is set. The cash, bank and treasury effects are skipped,
                        ' but the accounting entry and the ledger rebuild below still run.
                        Using cmdSin = New NpgsqlCommand("UPDATE ven_documentos SET sin_afectar_repositorios = true WHERE id=@id", cn, tx)
                            cmdSin.Parameters.AddWithValue("@id", docId)
                            cmdSin.ExecuteNonQuery()
                        End Using
                    Else
                        ' Efecto de caja con la sesion con la que se cobro.
                        MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tipoInfo, cajaSesionId, cambioRecibidoEfe, docId,
                                      "VENTA_EFECTIVO", "INGRESO",
                                      tipoInfo.Nombre & " " & FolioDocumento.Formatear(serie, folio), usuarioId,
                                      esContado, If(contingencia Is Nothing, Nothing, CType(contingencia.Fecha, Date?)))

                        ' Efecto en bancos y terminales de los pagos.
                        BancosTerminalesPos.AplicarEfectoBanco(cn, tx, docId, sucursalId, cajaSesionId,
                                                               tipoInfo.Nombre & " " & FolioDocumento.Formatear(serie:=serie, folio:=folio), usuarioId, 1D, 0L, 0)

                        ' Venta de contado sin sesion de caja: el efectivo va a tesoreria.
                        If esContado AndAlso Not cajaSesionId.HasValue Then
                            ' A cash sale with no register session sends its cash to treasury
                            ' instead. The bank and terminal effect above has already run for
                            ' every payment either way.
                            BancosTerminalesPos.AplicarEfectivoATesoreria(cn, tx, docId, sucursalId,
                                tipoInfo.Nombre & " " & FolioDocumento.Formatear(serie, folio), usuarioId)
                        End If
                    End If
                    ' Efecto contable.
                    MotorDocumentosPos.AplicarEfectoPoliza(cn, tx, tipoInfo, docId,
                        New Dictionary(Of String, Decimal) From {{"TOTAL", total}, {"SUBTOTAL", subtotal}, {"IMPUESTO", totalImp}, {"DESCUENTO", totalDescuento}},
                        "VENTAS", usuarioId, "DIARIO")
                    ' The ledger is rebuilt after the payments and accounting entry are written,
                    ' so it reads this document's final rows within the same transaction.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, docId)

                    ' ----- Cobro de un ticket abierto: la venta queda pegada a su ticket -----
                    If ticketAbiertoId.HasValue Then
                        ' The ticket is marked with the new document id and the session that
                        ' collected it.
                        TicketsAbiertosPos.MarcarCobrado(cn, tx, ticketAbiertoId.Value, docId, cajaSesionId)
                    End If

                    ' ----- Revisiones de la venta hecha sin servidor -----
                    If contingencia IsNot Nothing Then
                        ' The reviews are written only now because they need docId. They use the
                        ' final serie and folio, which differ from the device's after a folio
                        ' collision.
                        For Each rv In contingencia.Revisiones
                            ContingenciaVentaPos.InsertarRevision(cn, tx, docId, contingencia.Terminal, serie, folio, contingencia.IntentoId, rv.Item1, rv.Item2, Nothing)
                        Next
                    End If
                    ' Venta desde la orden de otra empresa: se registra como surtida.
                    If ordenHermanaId.HasValue Then
                        ' The sister company's order receives article, unit and quantity for each
                        ' computed line.
                        HermanasBandejaPos.RegistrarSurtido(cn, tx, ordenHermanaId.Value, docId, usuarioId,
                            detalles.Select(Function(d) (d.Linea.ArticuloId, d.Linea.UnidadId, d.Linea.Cantidad)))
                    End If
                    ' Everything after this point runs outside the transaction: the log entries
                    ' and EvaluarDocumento.
                    tx.Commit()
                    ' A correction returns right after its log entry, so it skips the ticket log
                    ' and EvaluarDocumento.
                    If correccion.HasValue Then
                        Bitacora.RegistrarBitacora("CORREGIR", "documentos", docId, "Folio " & FolioDocumento.Formatear(serie, folio) & " corregido antes de timbrar; total " & total.ToString("N2"))
                        Return docId
                    End If
                    If docModificado IsNot Nothing Then
                        ' A modification's log entry records the total before and after, taking
                        ' the old value from TotalAnterior.
                        Bitacora.RegistrarBitacora("MODIFICAR_" & tipoDocumentoCodigo, "documentos", docId, "Folio " & FolioDocumento.Formatear(serie, folio) & " modificado: total " & docModificado.TotalAnterior.ToString("N2") & " -> " & total.ToString("N2"))
                        Return docId
                    End If
                    Bitacora.RegistrarBitacora(tipoDocumentoCodigo, "documentos", docId, "Folio " & FolioDocumento.Formatear(serie, folio) & " total " & total.ToString("N2"))
                    ' The open-ticket log entry is written only on the normal path; modifications
                    ' never reach it.
                    If ticketAbiertoId.HasValue Then Bitacora.RegistrarBitacora("COBRAR_TICKET_ABIERTO", "ven_tickets_abiertos", ticketAbiertoId.Value, "Folio " & FolioDocumento.Formatear(serie, folio))
                    ' Only newly registered documents are evaluated here, and only after the
                    ' commit.
                    EnlacesEmpresaPos.EvaluarDocumento(docId, usuarioId)
                    Return docId
                Catch
                    ' The rollback undoes every write made through tx, and the bare Throw rethrows
                    ' the original exception with its stack trace.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function


End Module

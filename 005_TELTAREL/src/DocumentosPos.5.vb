Imports Npgsql

Partial Public Module DocumentosPos


    ' Aqui vive todo lo que pasa cuando se graba o se cancela un documento: 
    ' mueve el inventario, cobra, saca contenedores, genera los folios. 
    ' En resumen, la parte pesada del punto de venta.


    ''' <summary>
    ''' Prepara el sustituto de un CFDI ya timbrado: revalida los candados, reversa el
    ''' inventario base-histórico de las líneas (exactamente como ya hace la sustitución) y
    ''' BORRA las líneas para que el documento se pueda editar limpio. El encabezado (cliente,
    ''' serie/folio) se conserva. Devuelve el folio ORIGINAL (serie, folio) para reusarlo.
    ''' Solo aplica a documentos que NO movieron saldo/inventario/caja/apartados.
    ''' </summary>
    Private Function PrepararCorreccionSinTimbrar(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, tipoDoc As TipoDocumentoInfo) As (serie As String, folio As Long)
        ' Only document types with no inventory, balance, cash or layaway effect get here.
        ' Deleting lines of any other type would leave those effects behind.
        If tipoDoc.AfectaInventario OrElse tipoDoc.AfectaCxCCxP OrElse tipoDoc.AfectaCaja OrElse tipoDoc.AfectaApartados Then
            Throw New InvalidOperationException("Este tipo de documento mueve inventario, saldo o caja: no se corrige en su lugar; se cancela y se captura de nuevo.")
        End If
        Dim serie As String, folio As Long
        ' FOR UPDATE holds the header until the transaction ends, so the checks below cannot be
        ' overtaken by a concurrent cancel or stamp. COALESCE keeps GetString from failing on a
        ' null series.
        Using cmd As New NpgsqlCommand("SELECT tipo_documento_id, estatus, cfdi_uuid, COALESCE(serie,''), folio FROM ven_documentos WHERE id=@id FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("La factura " & documentoId & " no existe.")
                If rd.GetInt32(0) <> tipoDoc.Id Then Throw New InvalidOperationException("La correccion tiene que ser del mismo tipo de documento.")
                If rd.GetString(1) = "CANCELADO" Then Throw New InvalidOperationException("Esa factura esta cancelada: ya no se corrige.")
                ' A null or empty UUID counts as not stamped.
                If Not rd.IsDBNull(2) AndAlso rd.GetString(2) <> "" Then Throw New InvalidOperationException("Esa factura ya esta timbrada (UUID " & rd.GetString(2) & "): se corrige sustituyendola, no editandola.")
                serie = rd.GetString(3)
                folio = rd.GetInt64(4)
            End Using
        End Using

        ' Sin pagos: una factura cobrada no se borra en su lugar.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_pagos WHERE documento_id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            ' Any payment row blocks the correction, whatever its amount.
            If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("Esa factura tiene pagos registrados: no se corrige en su lugar.")
        End Using

        ' Reversa el inventario base-histórico (mismo patrón canónico de cancelación).
        Dim refs As New List(Of (refId As Long, cantidad As Decimal))
        ' Only lines that came from a reference have something to reverse. Lines without one are
        ' simply removed by the DELETE below.
        Using cmd As New NpgsqlCommand("SELECT detalle_referencia_id, cantidad FROM ven_documentos_detalle WHERE documento_id=@id AND detalle_referencia_id IS NOT NULL", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                While rd.Read() : refs.Add((rd.GetInt64(0), rd.GetDecimal(1))) : End While
            End Using
        End Using
        ' References are reversed before the lines are deleted, because the quantities only exist
        ' in those lines. Each one is reopened after its reversal so the reopen check sees the
        ' restored pending quantity.
        For Each r In refs
            MotorDocumentosPos.ReversarReferenciaLinea(cn, tx, r.refId, r.cantidad)
            MotorDocumentosPos.ReabrirReferenciaSiVolvioAFaltar(cn, tx, r.refId)
        Next
        ' This removes every line, with or without a reference. The header stays, and its totals
        ' are stale until the document is saved again.
        Using cmd As New NpgsqlCommand("DELETE FROM ven_documentos_detalle WHERE documento_id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using
        ' El encabezado NO se borra: guarda cliente/serie/folio. Los totales los recalcula el
        ' editor al regrabar; el documento sigue en PREPARADO (editable).
        Return (serie, folio)
    End Function

    ''' <summary>
    ''' Cancela una venta: genera el documento de cancelacion (VE0201), reversa inventario,
    ''' referencias y apartados, regresa el efectivo con un egreso de caja, reversa el efecto
    ''' bancario, la poliza y la cartera del cliente.
    ''' Si la venta se cobro en efectivo y el turno donde se cobro ya esta cerrado, exige una caja
    ''' abierta; con ajustarCorte, en su lugar se ajusta el corte de ese turno.
    ''' </summary>
    Public Function CancelarVenta(documentoId As Long, usuarioId As Integer, motivo As String, cajaSesionId As Long?, Optional ordenRemotaUid As String = Nothing, Optional ajustarCorte As Boolean = False, Optional comoCancelacionFiscal As Boolean = False) As Long
        Dim msgAjusteCorte As String = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim sucursalId As Integer, almacenId As Integer, total As Decimal, estatus As String
                    Dim usuarioOriginalId As Integer, folioOriginal As String, tipoCodigo As String
                    Dim cfdiUuid As String, cfdiEstatus As String  ' Estado fiscal del CFDI (si ya esta timbrado).
                    ' FOR UPDATE OF d locks only the document row, not the document type catalog.
                    Using cmd As New NpgsqlCommand("SELECT d.sucursal_id, COALESCE(d.almacen_id,0), d.total, d.estatus, d.tipo_documento_id, d.folio, td.codigo, d.cfdi_uuid, d.cfdi_estatus, COALESCE(d.serie,'') FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                            sucursalId = rd.GetInt32(0) : almacenId = rd.GetInt32(1) : total = rd.GetDecimal(2) : estatus = rd.GetString(3)
                            usuarioOriginalId = rd.GetInt32(4) : tipoCodigo = rd.GetString(6)
                            cfdiUuid = If(rd.IsDBNull(7), Nothing, rd.GetString(7))
                            cfdiEstatus = If(rd.IsDBNull(8), Nothing, rd.GetString(8))
                            folioOriginal = FolioDocumento.Formatear(rd.GetString(9), rd.GetInt64(5))
                        End Using
                    End Using

                    ' Si ya llego con un cancelado previo, es reintento idempotente.
                    If Not String.IsNullOrEmpty(ordenRemotaUid) Then
                        ' This runs before the CANCELADO check on purpose. A retry with the same
                        ' remote uid gets back the id already stored instead of the "ya estaba
                        ' cancelada" error. The rollback releases the row lock and writes nothing.
                        Using cmdOu As New NpgsqlCommand("SELECT id FROM ven_documentos WHERE orden_remota_uid=@ou", cn, tx)
                            cmdOu.Parameters.AddWithValue("@ou", ordenRemotaUid)
                            Dim dupOu = cmdOu.ExecuteScalar()
                            If dupOu IsNot Nothing AndAlso Not IsDBNull(dupOu) Then tx.Rollback() : Return Convert.ToInt64(dupOu)
                        End Using
                    End If
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("La venta ya estaba cancelada.")
                    ' DOS LLAVES PARA CANCELAR UNA VENTA: la normal (posVentaCancelar) o la fiscal
                    ' (fisCancelarCfdi), esta ultima solo cuando se cancela como cancelacion fiscal.
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "posVentaCancelar") Then
                        ' Without posVentaCancelar, the fiscal permission counts only when the
                        ' call is flagged as a fiscal cancellation; both conditions are needed.
                        If Not comoCancelacionFiscal OrElse Not Sesion.UsuarioTienePermiso(cn, usuarioId, "fisCancelarCfdi") Then
                            Throw New InvalidOperationException("No tienes permiso para cancelar documentos de venta.")
                        End If
                    End If
                    MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoId)

                    ' Candado fiscal: una factura TIMBRADA no se cancela sin cancelar primero su CFDI
                    ' ante el SAT. Bloquea si tiene folio fiscal y su CFDI aún no está cancelado.
                    If Not String.IsNullOrWhiteSpace(cfdiUuid) AndAlso cfdiEstatus <> "CANCELADO" Then
                        Throw New InvalidOperationException("Esta venta ya tiene un CFDI timbrado (UUID " & cfdiUuid & ", estatus " & cfdiEstatus & ") -- cancela primero el CFDI ante el SAT antes de cancelar la venta.")
                    End If

                    Dim tipoDoc = MotorDocumentosPos.ObtenerTipoDocumento(cn, tipoCodigo, tx)
                    Dim lineas As New List(Of (artId As Integer, almId As Integer, cant As Decimal, costoU As Decimal, unidadId As Integer?, factor As Decimal?, detalleRefId As Long?))
                    Using cmd As New NpgsqlCommand("SELECT articulo_id, almacen_id, cantidad, costo_unitario, unidad_id, factor_conversion, detalle_referencia_id FROM ven_documentos_detalle WHERE documento_id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
                        Using rd = cmd.ExecuteReader()
                            While rd.Read()
                                ' A line with no warehouse falls back to the header warehouse,
                                ' which is 0 when the header has none. Unit and factor stay null
                                ' when absent.
                                lineas.Add((rd.GetInt32(0), If(rd.IsDBNull(1), almacenId, rd.GetInt32(1)), rd.GetDecimal(2), rd.GetDecimal(3), If(rd.IsDBNull(4), CType(Nothing, Integer?), rd.GetInt32(4)), If(rd.IsDBNull(5), CType(Nothing, Decimal?), rd.GetDecimal(5)), If(rd.IsDBNull(6), CType(Nothing, Long?), rd.GetInt64(6))))
                            End While
                        End Using
                    End Using
                    ' Documento "solo fiscal" (factura retroactiva de ventas ya hechas): al cancelarlo
                    ' no se mueve caja ni banco.
                    Dim sinRepos As Boolean
                    Using cmd As New NpgsqlCommand("SELECT sin_afectar_repositorios FROM ven_documentos WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        sinRepos = Convert.ToBoolean(cmd.ExecuteScalar())
                    End Using
                    ' El efectivo que entró en ESTA venta a la caja formal: es lo que regresa el
                    ' egreso de cancelacion.
                    Dim efectivoEnVenta As Decimal = 0
                    ' SOLO gaveta formal; el efectivo cobrado por repositorio no mueve el cajón
                    ' (excluido por repositorio).
                    Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(dp.importe),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc AND fp.codigo='EFE' AND dp.repositorio_id IS NULL", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@doc", documentoId)
                        efectivoEnVenta = Convert.ToDecimal(cmd.ExecuteScalar())
                    End Using

                    Dim tipoCancel = MotorDocumentosPos.ObtenerTipoDocumento(cn, "VE0201", tx)
                    Dim cancelTipoId As Integer = tipoCancel.Id, nextFolio = ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, cancelTipoId, cajaSesionId) : Dim nextSerie = nextFolio.serie, nextFolioNum = nextFolio.folio

                    Dim idCancel As Long
                    ' The header is copied from the original with the amounts negated (total 1160
                    ' becomes -1160), a balance of 0, status LIQUIDADO, and
                    ' documento_referencia_id pointing to the sale. The original currency is kept.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, caja_sesion_id, moneda_id, documento_referencia_id, subtotal, descuento_total, impuesto_total, total, saldo, estatus, observaciones, orden_remota_uid)
SELECT @tipo, sucursal_id, almacen_id, @folio, @serie, @usr, @caja, moneda_id, id, -subtotal, -descuento_total, -impuesto_total, -total, 0, 'LIQUIDADO', @obs, CAST(@ou AS varchar) FROM ven_documentos WHERE id=@docOriginal", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", cancelTipoId)
                        ' EXPLICITO: @usr trae el usuario que autorizo la cancelacion.
                        cmd.Parameters.AddWithValue("@folio", nextFolioNum) : cmd.Parameters.AddWithValue("@serie", nextSerie) : cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@caja", If(cajaSesionId.HasValue, CType(cajaSesionId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@obs", "Cancelacion de " & folioOriginal & ". Motivo: " & motivo)
                        cmd.Parameters.AddWithValue("@ou", If(Not String.IsNullOrEmpty(ordenRemotaUid), CType(ordenRemotaUid, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@docOriginal", documentoId)
                        cmd.ExecuteNonQuery() : idCancel = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Reversa inventario. Las entradas del documento de cancelacion repiten las lineas
                    ' de la venta con la cantidad original y el costo base-histórico de la salida.
                    If lineas.Count > 0 AndAlso tipoDoc.AfectaInventario Then
                        MotorDocumentosPos.ValidarEfectoInventario(tipoCancel)
                        For Each l In lineas
                            Dim cantBase = InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, l.artId, l.cant, l.unidadId, l.factor)
                            ' Worked example: a line of 2 boxes whose base quantity is 24 pieces
                            ' gives f = 12, and a cost of 120 per box becomes 10 per piece. A zero
                            ' quantity uses f = 1, and a non-positive f leaves the cost as it is.
                            Dim f = If(l.cant <> 0D, cantBase / l.cant, 1D), costoBase = If(f > 0D, l.costoU / f, l.costoU)
                            InventarioPos.RegistrarEntrada(cn, tx, l.artId, l.almId, cantBase, costoBase,
                                "ENTRADA_DEVOLUCION", idCancel, Nothing, "Cancelacion " & folioOriginal, usuarioId, l.unidadId, l.cant, False, Nothing)
                        Next
                        ' La venta que se cancela revierte la conversion que la genero (auxiliar).
                        ConversionPos.ReversarConversionesDeVenta(cn, tx, documentoId, idCancel, usuarioId)
                        ProduccionPos.ReversarProduccionDeVenta(cn, tx, documentoId, idCancel, usuarioId)
                    End If

                    ' References are reversed even when the type does not touch inventory. They
                    ' use the quantity in the document unit, not the base quantity.
                    For Each l In lineas
                        If l.detalleRefId.HasValue Then
                            MotorDocumentosPos.ReversarReferenciaLinea(cn, tx, l.detalleRefId.Value, l.cant)
                            MotorDocumentosPos.ReabrirReferenciaSiVolvioAFaltar(cn, tx, l.detalleRefId.Value)
                        End If
                    Next

                    ' Los apartados ligados a esta venta quedan en CANCELADO (libera las
                    ' reservas del motor).
                    MotorDocumentosPos.LiberarApartadosDeDocumento(cn, tx, documentoId)

                    ' The status changes inside the same transaction, so a later failure leaves
                    ' the sale uncancelled.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId) : cmd.ExecuteNonQuery()
                    End Using

                    ' El efectivo se regresa desde el turno donde se cobro si sigue abierto; si no,
                    ' desde la caja abierta del usuario. AJUSTE DE CORTE: si ese turno ya esta cerrado y
                    ' el dinero nunca llego al cajon (venta repetida), con ajustarCorte se cancela y se
                    ' compensa el corte del turno cerrado (CorreccionCortePos) sin mover caja.
                    If efectivoEnVenta > 0D Then
                        Dim sesionVenta As Long? = Nothing
                        Using cmd As New NpgsqlCommand("SELECT caja_sesion_id FROM ven_documentos WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            Dim sesionObj = cmd.ExecuteScalar()
                            If sesionObj IsNot Nothing AndAlso Not IsDBNull(sesionObj) Then sesionVenta = Convert.ToInt64(sesionObj)
                        End Using
                        ' With no session recorded on the sale, there is nothing to look up and
                        ' the value stays null.
                        Dim sesionVentaViva As Long? = If(Not sesionVenta.HasValue, CType(Nothing, Long?), CajaPos.SesionAbiertaParaMovimiento(cn, tx, sesionVenta, sucursalId, -1))
                        ' The cut is adjusted only when the caller asked for it, the sale has a
                        ' session, and that session can no longer take movements. Zeroing the
                        ' amount keeps the drawer from paying out money that the adjusted cut
                        ' already absorbs.
                        If ajustarCorte AndAlso sesionVenta.HasValue AndAlso Not sesionVentaViva.HasValue Then
                            msgAjusteCorte = CorreccionCortePos.AjustarCorteTrasCancelacion(cn, tx, sesionVenta.Value, documentoId, folioOriginal, motivo, usuarioId)
                            efectivoEnVenta = 0
                        Else
                            ' The sale's session is used first if it is still usable. Otherwise
                            ' the caller's open session is used. The cancellation header already
                            ' stored the caller's original session value, so the egress may land
                            ' in a different session.
                            cajaSesionId = If(sesionVentaViva.HasValue, sesionVentaViva, CajaPos.SesionAbiertaParaMovimiento(cn, tx, cajaSesionId, sucursalId, usuarioId))
                            If Not cajaSesionId.HasValue Then
                                Dim msgCaja As String = "Esta venta se cobro en efectivo ($" & efectivoEnVenta.ToString("N2") & ") y el turno donde se cobro ya esta cerrado: para cancelarla abre tu caja, que es de donde sale el dinero que se regresa. Un turno cerrado ya no mueve dinero."
                                ' The [AJUSTAR_CORTE] marker is added only when PuedeAjustarCorte
                                ' allows it. It sets this case apart from the plain "open your
                                ' cash register" message.
                                If sesionVenta.HasValue AndAlso CorreccionCortePos.PuedeAjustarCorte(cn, tx, sesionVenta.Value, usuarioId) Then
                                    msgCaja = "Esta venta se cobro en efectivo ($" & efectivoEnVenta.ToString("N2") & ") en un turno que ya tiene su corte. Si ese dinero nunca entro al cajon (venta repetida), se cancela y se ajusta el corte. [AJUSTAR_CORTE]"
                                End If
                                ' Throwing here rolls back everything done so far, including the
                                ' cancellation header and the inventory entries.
                                Throw New InvalidOperationException(msgCaja)
                            End If
                        End If
                    End If
                    If Not sinRepos Then
                        ' The cash effect is applied when there is cash to return, or when no cut
                        ' was adjusted, which also means a zero-amount call. It is skipped only
                        ' after an adjustment that returned a message; in that case the amount was
                        ' already set to 0.
                        If efectivoEnVenta > 0D OrElse msgAjusteCorte = "" Then
                            MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tipoCancel, cajaSesionId, efectivoEnVenta, idCancel, "CANCELACION_EFECTIVO", "EGRESO", "Cancelacion " & folioOriginal, usuarioId, False, Nothing)
                        End If
                    End If
                    If Not sinRepos Then
                        ' Reversa de tarjeta: regulariza la conciliacion bancaria del documento.
                        BancosTerminalesPos.ReversarEfectoBanco(cn, tx, documentoId, idCancel, "Cancelacion " & folioOriginal, usuarioId)
                    End If
                    ' The journal entry posts the negated total, so it offsets the sale's entry by
                    ' the same amount.
                    MotorDocumentosPos.AplicarEfectoPoliza(cn, tx, tipoCancel, idCancel, New Dictionary(Of String, Decimal) From {{"TOTAL", -total}}, "VENTAS", usuarioId, "DIARIO")
                    ' La cartera de cobranzas cierra el ciclo: la venta original queda en ceros.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, documentoId)

                    ' The audit log is written only after commit, so a rolled-back cancellation
                    ' leaves no log entry.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR", "documentos", documentoId, "Motivo: " & motivo & ". Folio cancelacion: " & FolioDocumento.Formatear(nextSerie, nextFolioNum) & If(msgAjusteCorte = "", "", ". " & msgAjusteCorte))
                    Return idCancel
                Catch : tx.Rollback() : Throw : End Try
            End Using
        End Using
    End Function


    ''' <summary>
    ''' Datos del cliente para el documento: ficha, saldo de credito, banderas de empresa del
    ''' grupo y motivo de morosidad. Antes revisa la morosidad del cliente en la sucursal.
    ''' </summary>
    Public Function ObtenerClienteInfoParaDocumento(clienteId As Integer, Optional sucursalId As Integer = 0) As ClienteInfoDocumentoDTO
        ' Revisa la morosidad del cliente al elegirlo, en la sucursal indicada o, si no se
        ' pasó, en la sucursal principal de la sesión. Un error aqui solo se registra.
        Dim sucRevision As Integer = If(sucursalId > 0, sucursalId, Sesion.SucursalPrincipalID)
        ' With no branch given and no main branch in the session, the overdue check is skipped. A
        ' failed check is only logged, so the client can still be chosen.
        If sucRevision > 0 Then
            Try
                MorosidadPos.AlVenirAComprar(clienteId, sucRevision)
            Catch ex As Exception
                Bitacora.RegistrarBitacora("ERROR_MOROSIDAD", "cat_clientes", clienteId, "No se pudo revisar la morosidad al elegirlo: " & ex.Message)
            End Try
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim dto As New ClienteInfoDocumentoDTO
            ' A client with no price list gets list 1.
            Using cmd As New NpgsqlCommand("SELECT rfc, limite_credito, plazo_credito_dias, telefono, email, calle_numero, colonia, poblacion, estado, codigo_postal, lugar_entrega, bloquear_venta, COALESCE(lista_precio_id, 1) FROM cat_clientes WHERE id=@c", cn)
                cmd.Parameters.AddWithValue("@c", clienteId)
                Using rd = cmd.ExecuteReader()
                    ' An unknown client returns Nothing, but the overdue check above has already
                    ' run.
                    If Not rd.Read() Then Return Nothing
                    dto.Rfc = If(rd.IsDBNull(0), "", rd.GetString(0))
                    dto.LimiteCredito = rd.GetDecimal(1)
                    dto.PlazoCreditoDias = rd.GetInt32(2)
                    dto.Telefono = If(rd.IsDBNull(3), "", rd.GetString(3))
                    dto.Email = If(rd.IsDBNull(4), "", rd.GetString(4))
                    Dim calle = If(rd.IsDBNull(5), "", rd.GetString(5))
                    Dim colonia = If(rd.IsDBNull(6), "", rd.GetString(6))
                    Dim poblacion = If(rd.IsDBNull(7), "", rd.GetString(7))
                    Dim estado = If(rd.IsDBNull(8), "", rd.GetString(8))
                    Dim cp = If(rd.IsDBNull(9), "", rd.GetString(9))
                    ' Blank parts are dropped: "Calle 5", "", "Centro" gives "Calle 5, Centro".
                    dto.Direccion = String.Join(", ", {calle, colonia, poblacion, estado, cp}.Where(Function(s) Not String.IsNullOrWhiteSpace(s)))
                    dto.LugarEntrega = If(rd.IsDBNull(10), "", rd.GetString(10))
                    dto.BloqueaVenta = Convert.ToBoolean(rd.GetValue(11))
                    dto.ListaPrecioId = Convert.ToInt32(rd.GetValue(12))
                End Using
            End Using
            ' Saldo de credito del cliente.
            dto.Saldo = ObtenerSaldoClienteCredito(clienteId, cn)
            ' Cliente que es empresa del grupo: si se le vende al costo y si solo a credito.
            dto.EsEmpresaDelGrupo = EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, Nothing, clienteId)
            ' Both flags stay False for clients that are not group companies, without querying.
            dto.VendeAlCosto = dto.EsEmpresaDelGrupo AndAlso HermanasAlCostoPos.VendeAlCosto(cn, Nothing, clienteId)
            dto.SoloCredito = dto.EsEmpresaDelGrupo AndAlso HermanasAlCostoPos.SoloCredito(cn, Nothing, clienteId)

            dto.MorosoMotivo = MorosidadPos.MotivoDe(cn, Nothing, clienteId)
            Return dto
        End Using
    End Function

    ''' <summary>
    ''' Precio de lista y costo promedio de un artículo para una línea de la terminal. El costo
    ''' se devuelve con impuestos y según lo que el usuario puede ver.
    ''' </summary>
    Public Function ObtenerPrecioListaYCostoVenta(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer) As PrecioListaYCostoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The price is requested for a quantity of 1.
            Dim precio As Decimal = PreciosPos.ObtenerPrecio(articuloId, sucursalId, listaPrecioId, 1D, cn)
            Using cmd As New NpgsqlCommand("SELECT COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Dim costoObj = cmd.ExecuteScalar()
                ' A missing article gives a cost of 0 rather than an error.
                Dim costoBase As Decimal = If(costoObj Is Nothing OrElse IsDBNull(costoObj), 0D, Convert.ToDecimal(costoObj))
                Return New PrecioListaYCostoDTO With {.PrecioLista = precio, .CostoPromedio = AutorizacionCambiosPrecioPos.CostoVisible(CostoNeto(cn, articuloId, costoBase))}
            End Using
        End Using
    End Function

    Private Function CostoNeto(cn As NpgsqlConnection, articuloId As Integer, costoBase As Decimal) As Decimal
        ' A zero cost returns 0 without loading the article's tax factor.
        If costoBase = 0D Then Return 0D
        Return ImpuestosPos.FactorArticulo(cn, Nothing, articuloId).NetoUnitario(costoBase)
    End Function

    Private Function ObtenerInfoUnidadArticulo(cn As NpgsqlConnection, articuloId As Integer) As (unidadBaseId As Integer, unidadBaseCodigo As String, unidadAlternaId As Integer, unidadAlternaCodigo As String, factorConversion As Decimal)
        Dim unidadBaseId = 0, unidadAlternaId = 0, unidadBaseCodigo = "", unidadAlternaCodigo = ""
        Dim factorConversion As Decimal = 1D
        ' The INNER JOIN on the base unit means an article without one reads like a missing
        ' article.
        Using cmd As New NpgsqlCommand("SELECT ub.id, ub.codigo, COALESCE(ua.id,0), COALESCE(ua.codigo,''), COALESCE(a.factor_conversion,1) FROM cat_articulos a INNER JOIN cat_unidades_medida ub ON ub.id=a.unidad_base_id LEFT JOIN cat_unidades_medida ua ON ua.id=a.unidad_alterna_id WHERE a.id=@a", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    unidadBaseId = rd.GetInt32(0) : unidadBaseCodigo = rd.GetString(1)
                    unidadAlternaId = rd.GetInt32(2) : unidadAlternaCodigo = rd.GetString(3)
                    factorConversion = rd.GetDecimal(4)
                End If
            End Using
        End Using
        ' When no row is found, ids are 0, codes are empty and the factor is 1. An article without
        ' an alternate unit returns id 0 and an empty code.
        Return (unidadBaseId, unidadBaseCodigo, unidadAlternaId, unidadAlternaCodigo, factorConversion)
    End Function

End Module

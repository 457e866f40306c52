Imports Npgsql

Partial Public Module FacturacionElectronicaPos

    ''' <summary>
    ''' Timbra (genera el CFDI 4.0) un documento ya creado/liquidado, SIN
    ''' mandar correo. Funciona para facturas de venta de contado/credito
    ''' y, si se pasa sustituyeUuid, para sustituir un CFDI (tipo de
    ''' relacion 04). Devuelve el resultado de Facturama -- el UUID, o el
    ''' error que haya marcado. Con previa no timbra: arma el CFDI, lo
    ''' devuelve para revisar y hace rollback.
    ''' </summary>
    Private Function TimbrarDocumentoSinCorreo(documentoId As Long, usuarioId As Integer, Optional ByVal sustituyeUuid As String = Nothing, Optional ByVal previa As PreviaCfdiDTO = Nothing) As ResultadoTimbradoDTO
        ' Every path ends in exactly one transaction outcome: commit after saving the stamp, or
        ' rollback for preview, a failed stamp or any exception.
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using tx = conn.BeginTransaction()
                Dim resultado As ResultadoTimbradoDTO = Nothing
                Try
                    ' leemos el documento (tipo, modulo, cliente, sucursal, fiscal, montos, moneda)
                    Dim tipoCodigo As String, genero As String, naturaleza As String, moduloCodigo As String
                    Dim clienteId As Integer?, documentoReferenciaId As Long?, empresaId As Integer
                    Dim requiereReferencia As Boolean
                    Dim subtotal As Decimal, descuentoTotal As Decimal, impuestoTotal As Decimal, total As Decimal
                    Dim cfdiUuid As String, folio As Long, fecha As DateTime
                    Dim monedaId As Integer, tcDoc As Decimal, fleteImporte As Decimal
                    Dim serieDoc As String
                    ' si este ticket ya se facturo por partes, NO se timbra de
                    ' golpe: lo que falta se termina desde el formulario de partes
                    Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_factura_ticket_partes WHERE ticket_id=@id)", conn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        ' This is checked first, so a ticket already partly invoiced never
                        ' receives a second CFDI for its full amount.
                        If Convert.ToBoolean(cmd.ExecuteScalar()) Then
                            Throw New InvalidOperationException("Este ticket ya tiene partes facturadas: lo que falta se factura desde Facturar en partes.")
                        End If
                    End Using
                    Dim tipoRelacion As String = Nothing, usoCfdiDoc As String = ""
                    ' FOR UPDATE holds this row until commit or rollback, so two calls for the
                    ' same document run one after the other. If the first call saved a stamp, the
                    ' second one finds cfdi_uuid filled in and stops at the already-stamped check.
                    Using cmd As New NpgsqlCommand("" &
                        "SELECT td.codigo, td.genero, td.naturaleza, td.modulo_codigo, " &
                        "  d.cliente_id, d.documento_referencia_id, s.empresa_id, " &
                        "  d.subtotal, d.descuento_total, d.impuesto_total, d.total, " &
                        "  d.cfdi_uuid, d.folio, d.fecha, td.requiere_documento_referencia, " &
                        "  d.moneda_id, d.tipo_cambio, d.flete_importe, td.tipo_relacion_sat, " &
                        "  COALESCE(d.serie,''), COALESCE(d.uso_cfdi,'') " &
                        "FROM ven_documentos d " &
                        "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                        "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                        "WHERE d.id=@id FOR UPDATE", conn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using rdr = cmd.ExecuteReader()
                            If Not rdr.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                            ' Columns are read by position and must follow the SELECT list. Only
                            ' module, client, reference, UUID and relation type are guarded
                            ' against NULL. Serie and uso_cfdi are COALESCEd in the SQL, and any
                            ' other NULL column throws here.
                            tipoCodigo = rdr.GetString(0) : genero = rdr.GetString(1) : naturaleza = rdr.GetString(2)
                            moduloCodigo = If(rdr.IsDBNull(3), "", rdr.GetString(3))
                            clienteId = If(rdr.IsDBNull(4), CType(Nothing, Integer?), rdr.GetInt32(4))
                            documentoReferenciaId = If(rdr.IsDBNull(5), CType(Nothing, Long?), rdr.GetInt64(5))
                            empresaId = rdr.GetInt32(6)
                            subtotal = rdr.GetDecimal(7) : descuentoTotal = rdr.GetDecimal(8)
                            impuestoTotal = rdr.GetDecimal(9) : total = rdr.GetDecimal(10)
                            cfdiUuid = If(rdr.IsDBNull(11), Nothing, rdr.GetString(11))
                            folio = rdr.GetInt64(12) : fecha = rdr.GetDateTime(13)
                            requiereReferencia = Convert.ToBoolean(rdr.GetValue(14))
                            monedaId = rdr.GetInt32(15) : tcDoc = rdr.GetDecimal(16) : fleteImporte = rdr.GetDecimal(17)
                            tipoRelacion = If(rdr.IsDBNull(18), Nothing, rdr.GetString(18))
                            serieDoc = rdr.GetString(19)
                            usoCfdiDoc = rdr.GetString(20).Trim()
                        End Using
                    End Using
                    ' Sustitucion de CFDI: el UUID vigente del documento debe ser
                    ' el que se sustituye, salvo que este documento sea el sustituto
                    ' del documento que tiene ese CFDI timbrado
                    Dim yaSustituido As Boolean = False
                    ' This only runs when the document has no UUID of its own. In that case it may
                    ' be the replacement linked through sustituye_a_id to a stamped document
                    ' carrying that UUID.
                    If Not String.IsNullOrWhiteSpace(sustituyeUuid) AndAlso String.IsNullOrWhiteSpace(cfdiUuid) Then
                        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_documentos d " &
                                                       "JOIN ven_documentos o ON o.id = d.sustituye_a_id " &
                                                       "WHERE d.id=@id AND o.cfdi_uuid=@u AND o.cfdi_estatus='TIMBRADO')", conn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            cmd.Parameters.AddWithValue("@u", sustituyeUuid)
                            yaSustituido = CBool(cmd.ExecuteScalar())
                        End Using
                    End If
                    ' With sustituyeUuid, the current UUID must equal it (case-insensitive) unless
                    ' yaSustituido. Without it, any current UUID blocks stamping. For example,
                    ' sustituyeUuid is set, cfdiUuid is Nothing and yaSustituido is False: this
                    ' throws and reports "ninguno".
                    If Not String.IsNullOrWhiteSpace(sustituyeUuid) AndAlso Not yaSustituido Then
                        If Not String.Equals(cfdiUuid, sustituyeUuid, StringComparison.OrdinalIgnoreCase) Then
                            Throw New InvalidOperationException($"El CFDI vigente de este documento ya no es {sustituyeUuid} (es {If(cfdiUuid, "ninguno")}): no se sustituye.")
                        End If
                    ElseIf Not String.IsNullOrWhiteSpace(cfdiUuid) Then
                        Throw New InvalidOperationException($"Este documento ya esta timbrado (UUID {cfdiUuid}).")
                    End If
                    ' los datos fiscales del cliente (doble blindaje antes de timbrar)
                    ValidarDatosFiscalesParaTimbrar(conn, tx, documentoId, clienteId)
                    ' timbrar con flete todavia no esta soportado
                    If fleteImporte <> 0 Then
                        Throw New InvalidOperationException($"Este documento tiene flete capturado ({fleteImporte:N2}) -- timbrar CFDI con flete todavia no esta soportado, contacta a soporte antes de continuar.")
                    End If
                    ' solo se timbran documentos del modulo de Ventas
                    Dim enModuloVentas As Boolean = String.Equals(moduloCodigo, "VENTAS", StringComparison.OrdinalIgnoreCase) _
                                                    OrElse String.Equals(moduloCodigo, "VTA", StringComparison.OrdinalIgnoreCase)
                    ' un FACTURA_GLOBAL puede venir con cliente nulo (publico en
                    ' general) -- no se bloquea por falta de cliente
                    Dim esGlobal As Boolean = String.Equals(genero, "FACTURA_GLOBAL", StringComparison.OrdinalIgnoreCase)
                    ' A non-Ventas document is rejected even when it is a global. A non-global
                    ' document with no client is also rejected.
                    If Not enModuloVentas OrElse (Not clienteId.HasValue AndAlso Not esGlobal) Then
                        Throw New InvalidOperationException($"Este tipo de documento ({tipoCodigo}) no es facturable -- solo documentos de Ventas con cliente (o Factura global).")
                    End If
                    ' factura de VENTA que requiere documento referenciado (ej. la
                    ' remision) y no es CARGO
                    Dim uuidRelacionado As String = Nothing
                    ' For example, genero VENTA with requiere_documento_referencia true and
                    ' naturaleza other than CARGO gives True.
                    Dim remisionFacturable As Boolean = String.Equals(genero, "VENTA", StringComparison.OrdinalIgnoreCase) AndAlso requiereReferencia AndAlso Not String.Equals(naturaleza, "CARGO", StringComparison.OrdinalIgnoreCase)
                    ' Tipo de comprobante y documento referenciado:
                    ' FACTURA_GLOBAL : comprobante tipo I (Ingreso)
                    ' DEVOLUCION     : comprobante tipo E (Egreso), lleva el UUID del documento original
                    ' VENTA con referencia : tipo I, el documento de origen no debe estar timbrado
                    ' CARGO          : tipo I, si no tiene ya una factura referenciada
                    Dim tipoComp As String
                    ' Global is tested first, so a FACTURA_GLOBAL never goes through the
                    ' devolucion or referenced-sale checks. Any combination that matches no branch
                    ' is rejected at the Else.
                    If esGlobal Then
                        tipoComp = "I"
                    ElseIf String.Equals(genero, "DEVOLUCION", StringComparison.OrdinalIgnoreCase) Then
                        tipoComp = "E"
                        If Not documentoReferenciaId.HasValue Then Throw New InvalidOperationException("Esta devolucion no tiene un documento original referenciado -- no se puede timbrar como nota de credito.")
                        Using cmd As New NpgsqlCommand("SELECT cfdi_uuid FROM ven_documentos WHERE id=@id", conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", documentoReferenciaId.Value)
                            Dim o = cmd.ExecuteScalar()
                            ' ExecuteScalar gives Nothing when there is no row and DBNull when the
                            ' column is NULL. Both count as not stamped.
                            uuidRelacionado = If(o Is Nothing OrElse IsDBNull(o), Nothing, o.ToString())
                        End Using
                        ' la factura original debe estar timbrada
                        If String.IsNullOrWhiteSpace(uuidRelacionado) Then Throw New InvalidOperationException("El documento original de esta devolucion todavia no esta timbrado -- timbralo primero.")
                    ElseIf remisionFacturable Then
                        tipoComp = "I"
                        If Not documentoReferenciaId.HasValue Then Throw New InvalidOperationException("Este documento no tiene un documento de origen referenciado (ej. la remision) -- no se puede timbrar.")
                        ' si el documento de origen ya se timbro directamente, esta
                        ' factura seria un CFDI duplicado para la misma entrega
                        Using cmd As New NpgsqlCommand("SELECT cfdi_uuid FROM ven_documentos WHERE id=@id", conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", documentoReferenciaId.Value)
                            Dim o = cmd.ExecuteScalar()
                            Dim uuidOrigen As String = If(o Is Nothing OrElse IsDBNull(o), Nothing, o.ToString())
                            If Not String.IsNullOrWhiteSpace(uuidOrigen) Then
                                Throw New InvalidOperationException("El documento de origen (ej. la remision) ya fue timbrado directamente (UUID " & uuidOrigen & ") -- no se puede timbrar tambien esta factura referenciada, seria un CFDI duplicado para la misma entrega.")
                            End If
                        End Using
                    ElseIf String.Equals(naturaleza, "CARGO", StringComparison.OrdinalIgnoreCase) Then
                        ' si ya hay una factura que referencia a este documento, se
                        ' timbra esa y no este
                        Using cmd As New NpgsqlCommand("SELECT d2.id, d2.cfdi_uuid FROM ven_documentos d2 " &
                                                       "INNER JOIN ven_tipos_documento td2 ON td2.id = d2.tipo_documento_id " &
                                                       "WHERE d2.documento_referencia_id=@id AND td2.requiere_documento_referencia=true AND td2.genero='VENTA' LIMIT 1", conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            Using rdr = cmd.ExecuteReader()
                                If rdr.Read() Then
                                    Dim facturaId As Long = rdr.GetInt64(0)
                                    Throw New InvalidOperationException("Este documento ya tiene una factura referenciada asociada (documento " & facturaId & ") -- timbra esa en vez de este.")
                                End If
                            End Using
                        End Using
                        tipoComp = "I"
                    Else
                        Throw New InvalidOperationException("Este tipo de documento (" & tipoCodigo & ") no corresponde a una factura ni a una nota de credito.")
                    End If
                    ' datos del emisor
                    Dim fiscal As DatosEmisorDTO = ObtenerDatosEmisor(conn, tx, empresaId)
                    ' Outside preview, missing credentials abort stamping. In preview they only
                    ' become a warning, so the draft can still be reviewed.
                    If previa Is Nothing Then
                        CompletarCredencialesFacturama(conn, tx, fiscal)
                    Else
                        ' previa: si faltan las credenciales solo se avisa
                        Try
                            CompletarCredencialesFacturama(conn, tx, fiscal)
                        Catch exNube As InvalidOperationException
                            previa.Avisos.Add($"Al timbrar: {exNube.Message}")
                        End Try
                    End If
                    Dim clienteNombre As String, clienteRfc As String, clienteRegimen As String, clienteCp As String
                    Dim usoCfdi As String
                    Dim usoCfdiForzado As Boolean = False  ' venta a PUBLICO EN GENERAL (RFC generico
                    '   XAXX010101000) -> se fuerza el uso de CFDI al valor fijo del SAT
                    ' global con receptor PUBLICO EN GENERAL (sin cliente): se fuerzan
                    ' los datos generales del SAT
                    If esGlobal AndAlso Not clienteId.HasValue Then
                        clienteNombre = "PUBLICO EN GENERAL" : clienteRfc = "XAXX010101000" : clienteRegimen = "616" : usoCfdi = "S01"
                        clienteCp = fiscal.CodigoPostal
                    Else
                        Using cmd As New NpgsqlCommand(
                        "SELECT COALESCE(razon_social, nombre), rfc, regimen_fiscal, cp_fiscal, uso_cfdi_default " &
                        "FROM cat_clientes WHERE id=@c", conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@c", clienteId.Value)
                            Using rdr = cmd.ExecuteReader()
                                If Not rdr.Read() Then Throw New InvalidOperationException("Cliente no encontrado.")
                                clienteNombre = rdr.GetString(0)
                                clienteRfc = If(rdr.IsDBNull(1), "", rdr.GetString(1))
                                clienteRegimen = If(rdr.IsDBNull(2), "", rdr.GetString(2))
                                clienteCp = If(rdr.IsDBNull(3), "", rdr.GetString(3))
                                ' uso CFDI: una NC va con G02; si no, el uso guardado en
                                ' el documento y, si no trae, el default del cliente
                                usoCfdi = If(tipoComp = "E", "G02",
                                             If(usoCfdiDoc <> "", usoCfdiDoc,
                                             If(rdr.IsDBNull(4), "", rdr.GetString(4))))
                            End Using
                        End Using
                        ' cliente con el RFC generico = venta al PUBLICO EN GENERAL
                        If tipoComp = "I" AndAlso String.Equals(clienteRfc.Trim(), "XAXX010101000", StringComparison.OrdinalIgnoreCase) Then
                            usoCfdiForzado = True
                            ' nombre generico + regimen + uso fijos y el cp de la
                            ' EMPRESA (validaciones CFDI40147/CFDI40148 del SAT)
                            clienteNombre = "PUBLICO EN GENERAL"
                            clienteRegimen = "616"
                            usoCfdi = "S01"
                            clienteCp = fiscal.CodigoPostal
                        End If
                        ' datos fiscales del receptor: no se timbra sin ellos
                        If String.IsNullOrWhiteSpace(clienteRfc) Then Throw New InvalidOperationException("El cliente no tiene RFC capturado.")
                        If String.IsNullOrWhiteSpace(clienteRegimen) Then Throw New InvalidOperationException("El cliente no tiene regimen fiscal capturado (Catalogos > Clientes > Datos fiscales CFDI).")
                        If String.IsNullOrWhiteSpace(clienteCp) Then Throw New InvalidOperationException("El cliente no tiene codigo postal fiscal capturado (Catalogos > Clientes > Datos fiscales CFDI).")
                    End If
                    ' si el documento sigue ABIERTO y con SALDO se va a pagos
                    ' posteriores: metodo PPD; si no, PUE. Una factura toma el
                    ' metodo y la forma de pago guardados en el documento.
                    Dim pagadoAlVencimiento As Boolean = False
                    Dim formaPagoCfdiDoc As String = ""
                    Dim metodoPago As String
                    Using cmd As New NpgsqlCommand("SELECT estatus, saldo, COALESCE(cfdi_metodo_pago,''), COALESCE(cfdi_forma_pago,'') FROM ven_documentos WHERE id=@id", conn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using rdr = cmd.ExecuteReader() : rdr.Read()
                            ' For example, ABIERTO with a saldo of 150.00 gives PPD, while a
                            ' closed document or a saldo of 0 gives PUE. The row exists because it
                            ' was locked above.
                            Dim ppdDoc As Boolean = rdr.GetString(0) = "ABIERTO" AndAlso rdr.GetDecimal(1) > 0
                            metodoPago = If(ppdDoc, "PPD", "PUE")
                            ' This is only true for a non-global Ingreso that came out PUE from
                            ' status and balance. It is set before the stored method can override
                            ' metodoPago.
                            If Not ppdDoc AndAlso tipoComp = "I" AndAlso Not esGlobal Then pagadoAlVencimiento = True
                            ' el global solo toma la forma de pago guardada
                            If tipoComp = "I" AndAlso Not esGlobal Then
                                ' Only a non-global Ingreso takes the stored method. A global
                                ' takes only the stored form, and an NC takes neither.
                                If rdr.GetString(2) <> "" Then metodoPago = rdr.GetString(2)
                                formaPagoCfdiDoc = rdr.GetString(3)
                            ElseIf tipoComp = "I" Then
                                formaPagoCfdiDoc = rdr.GetString(3)
                            End If
                        End Using
                    End Using
                    ' una factura cuyos cargos NO estan 100% aplicados se sigue
                    ' cobrando por cuentas por cobrar -> timbra PPD (si no trae
                    ' metodo guardado)
                    If pagadoAlVencimiento AndAlso metodoPago = "PUE" AndAlso ReferenciaConSaldo(conn, tx, documentoId) Then
                        Dim metodoPagoCobranza As String = ""
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(cfdi_metodo_pago,'') FROM ven_documentos WHERE id=@id", conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            metodoPagoCobranza = CStr(cmd.ExecuteScalar())
                        End Using
                        If metodoPagoCobranza = "" Then metodoPago = "PPD"
                    End If
                    ' Forma de pago:
                    '  PPD                         -> 99
                    '  forma guardada en el documento -> esa forma
                    '  si no: la del primer pago (la NC la de su factura original y
                    '  luego la propia; el global la de sus documentos consolidados),
                    '  despues la de los pagos aplicados en CxC; una factura sin forma
                    '  conocida pasa a PPD y el resto va con 17
                    Dim formaPagoSat As String
                    ' PPD always uses form 99, even when a form is stored on the document.
                    If metodoPago = "PPD" Then
                        formaPagoSat = "99"
                    ElseIf formaPagoCfdiDoc <> "" Then
                        formaPagoSat = formaPagoCfdiDoc
                    Else
                        ' sujeto de pago: la NC toma su documento referenciado
                        Dim sujetoPagoId As Long = If(tipoComp = "E" AndAlso documentoReferenciaId.HasValue, documentoReferenciaId.Value, documentoId)
                        Dim queryPago As String = If(esGlobal,
                                "SELECT fp.clave_sat FROM (SELECT documento_id, documento_global_id FROM ven_documentos_global_detalle UNION SELECT ticket_id, factura_id FROM ven_factura_ticket_partes) g " &
                                "INNER JOIN ven_documentos_pagos dp ON dp.documento_id = g.documento_id " &
                                "INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                                "WHERE g.documento_global_id=@id ORDER BY dp.id LIMIT 1",
                                "SELECT fp.clave_sat FROM ven_documentos_pagos dp " &
                                "INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                                "WHERE dp.documento_id=@id ORDER BY dp.id LIMIT 1")
                        Using cmd As New NpgsqlCommand(queryPago, conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@id", sujetoPagoId)
                            Dim o = cmd.ExecuteScalar()
                            ' No payment row counts as 99. Each later fallback only runs while the
                            ' value is still 99.
                            formaPagoSat = If(o Is Nothing OrElse IsDBNull(o), "99", o.ToString())
                        End Using
                        ' la NC sin forma en la factura original toma la de sus propios pagos
                        If formaPagoSat = "99" AndAlso sujetoPagoId <> documentoId Then
                            Using cmd As New NpgsqlCommand(
                                "SELECT fp.clave_sat FROM ven_documentos_pagos dp " &
                                "INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                                "WHERE dp.documento_id=@id ORDER BY dp.id LIMIT 1", conn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@id", documentoId)
                                Dim o = cmd.ExecuteScalar()
                                If o IsNot Nothing AndAlso Not IsDBNull(o) Then formaPagoSat = o.ToString()
                            End Using
                        End If
                        ' factura sin forma de pago: la del pago aplicado en CxC a
                        ' sus cargos (el global con cliente, a sus documentos consolidados)
                        If formaPagoSat = "99" AndAlso tipoComp = "I" AndAlso (Not esGlobal OrElse clienteId.HasValue) Then
                            Dim filtroCargos = If(esGlobal, "a.documento_cargo_id IN (SELECT documento_id FROM ven_documentos_global_detalle WHERE documento_global_id=@id UNION SELECT ticket_id FROM ven_factura_ticket_partes WHERE factura_id=@id)", "a.documento_cargo_id=@id")
                            ' This takes the payment with the largest applied amount, never one
                            ' with key 99. Ties go to the larger payment amount and then the
                            ' lowest id.
                            Using cmd As New NpgsqlCommand("SELECT fp.clave_sat FROM cxc_documentos_aplicaciones a INNER JOIN ven_documentos_pagos dp ON dp.documento_id = a.documento_pago_id INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE " & filtroCargos & " AND fp.clave_sat <> '99' ORDER BY a.importe_aplicado DESC, dp.importe DESC, dp.id LIMIT 1", conn)
                                cmd.Transaction = tx
                                cmd.Parameters.AddWithValue("@id", documentoId)
                                Dim o = cmd.ExecuteScalar()
                                If o IsNot Nothing AndAlso Not IsDBNull(o) Then formaPagoSat = o.ToString()
                            End Using
                        End If
                        ' factura sin forma de pago conocida -> se timbra PPD
                        If formaPagoSat = "99" AndAlso tipoComp = "I" AndAlso Not esGlobal Then
                            metodoPago = "PPD"
                        ElseIf formaPagoSat = "99" Then
                            ' el resto sin forma conocida -> "otros medios"
                            formaPagoSat = "17"
                        End If
                    End If
                    ' nombres de los impuestos, en el orden de las casillas
                    Dim nombresImpuestos As String() = ObtenerNombresCasillasImpuesto(conn, tx, empresaId)
                    Dim renglones As New List(Of RenglonCfdiDTO)
                    ' un global facturado por partes de tickets toma sus renglones
                    ' de las partes ya facturadas
                    Dim ticketFacturadoPorPartes As Boolean
                    ' ticketFacturadoPorPartes stays False for a non-global document, which
                    ' selects the plain detail query.
                    If esGlobal Then
                        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_factura_ticket_partes WHERE factura_id=@id)", conn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            ticketFacturadoPorPartes = Convert.ToBoolean(cmd.ExecuteScalar())
                        End Using
                    End If
                    Dim queryRenglones As String
                    ' The three row queries must return the same 37 columns in the same order,
                    ' because the reader below reads by position: 0-7 are line data, 8-22 are five
                    ' triples of tax id, amount and rate, 23 is weight, 24 is hazardous material,
                    ' 25 is discount, 26-35 are pairs of cat_impuestos tipo and tipo_factor, and
                    ' 36 is the detail id. The parts query takes quantity, amounts and tax amounts
                    ' from the part row, and price, rates and tax ids from the detail row.
                    If ticketFacturadoPorPartes Then
                        queryRenglones = "SELECT p.cantidad, a.clave_prod_serv_sat, " &
                        "CASE WHEN dd.unidad_id IS NOT NULL AND dd.unidad_id = a.unidad_alterna_id AND dd.unidad_id IS DISTINCT FROM a.unidad_base_id THEN NULLIF(TRIM(a.clave_unidad_sat_secundaria),'') ELSE a.clave_unidad_sat END, " &
                        "dd.descripcion_articulo, dd.precio_unitario, p.importe_neto, p.total_linea, a.objeto_impuesto," &
                        "dd.impuesto_id, p.impuesto_importe, dd.impuesto_tasa, " &
                        "dd.impuesto2_id, p.impuesto2_importe, dd.impuesto2_tasa, " &
                        "dd.impuesto3_id, p.impuesto3_importe, dd.impuesto3_tasa, " &
                        "dd.impuesto4_id, p.impuesto4_importe, dd.impuesto4_tasa, " &
                        "dd.impuesto5_id, p.impuesto5_importe, dd.impuesto5_tasa," &
                        "a.peso, a.material_peligroso, p.descuento_importe," &
                        "i1.tipo, i1.tipo_factor, i2.tipo, i2.tipo_factor, i3.tipo, i3.tipo_factor, i4.tipo, i4.tipo_factor, i5.tipo, i5.tipo_factor, dd.id " &
                        "FROM ven_factura_ticket_partes p " &
                        "INNER JOIN ven_documentos_detalle dd ON dd.id = p.detalle_id " &
                        "INNER JOIN cat_articulos a ON a.id = dd.articulo_id " &
                        "LEFT JOIN cat_impuestos i1 ON i1.id = dd.impuesto_id " &
                        "LEFT JOIN cat_impuestos i2 ON i2.id = dd.impuesto2_id " &
                        "LEFT JOIN cat_impuestos i3 ON i3.id = dd.impuesto3_id " &
                        "LEFT JOIN cat_impuestos i4 ON i4.id = dd.impuesto4_id " &
                        "LEFT JOIN cat_impuestos i5 ON i5.id = dd.impuesto5_id " &
                        "WHERE p.factura_id=@id ORDER BY dd.documento_id, dd.renglon, p.id"
                    ElseIf esGlobal Then
                        ' global: los detalles de sus documentos consolidados
                        queryRenglones = "SELECT dd.cantidad, a.clave_prod_serv_sat, " &
                        "CASE WHEN dd.unidad_id IS NOT NULL AND dd.unidad_id = a.unidad_alterna_id AND dd.unidad_id IS DISTINCT FROM a.unidad_base_id THEN NULLIF(TRIM(a.clave_unidad_sat_secundaria),'') ELSE a.clave_unidad_sat END, " &
                        "dd.descripcion_articulo, dd.precio_unitario, dd.importe_neto, dd.total_linea, a.objeto_impuesto," &
                        "dd.impuesto_id, dd.impuesto_importe, dd.impuesto_tasa, " &
                        "dd.impuesto2_id, dd.impuesto2_importe, dd.impuesto2_tasa, " &
                        "dd.impuesto3_id, dd.impuesto3_importe, dd.impuesto3_tasa, " &
                        "dd.impuesto4_id, dd.impuesto4_importe, dd.impuesto4_tasa, " &
                        "dd.impuesto5_id, dd.impuesto5_importe, dd.impuesto5_tasa," &
                        "a.peso, a.material_peligroso, dd.descuento_importe," &
                        "i1.tipo, i1.tipo_factor, i2.tipo, i2.tipo_factor, i3.tipo, i3.tipo_factor, i4.tipo, i4.tipo_factor, i5.tipo, i5.tipo_factor, dd.id " &
                        "FROM ven_documentos_global_detalle g " &
                        "INNER JOIN ven_documentos_detalle dd ON dd.documento_id = g.documento_id " &
                        "INNER JOIN cat_articulos a ON a.id = dd.articulo_id " &
                        "LEFT JOIN cat_impuestos i1 ON i1.id = dd.impuesto_id " &
                        "LEFT JOIN cat_impuestos i2 ON i2.id = dd.impuesto2_id " &
                        "LEFT JOIN cat_impuestos i3 ON i3.id = dd.impuesto3_id " &
                        "LEFT JOIN cat_impuestos i4 ON i4.id = dd.impuesto4_id " &
                        "LEFT JOIN cat_impuestos i5 ON i5.id = dd.impuesto5_id " &
                        "WHERE g.documento_global_id=@id ORDER BY dd.documento_id, dd.renglon"
                    Else
                        queryRenglones = "SELECT dd.cantidad, a.clave_prod_serv_sat, " &
                        "CASE WHEN dd.unidad_id IS NOT NULL AND dd.unidad_id = a.unidad_alterna_id AND dd.unidad_id IS DISTINCT FROM a.unidad_base_id THEN NULLIF(TRIM(a.clave_unidad_sat_secundaria),'') ELSE a.clave_unidad_sat END, " &
                        "dd.descripcion_articulo, dd.precio_unitario, dd.importe_neto, dd.total_linea, a.objeto_impuesto," &
                        "dd.impuesto_id, dd.impuesto_importe, dd.impuesto_tasa, " &
                        "dd.impuesto2_id, dd.impuesto2_importe, dd.impuesto2_tasa, " &
                        "dd.impuesto3_id, dd.impuesto3_importe, dd.impuesto3_tasa, " &
                        "dd.impuesto4_id, dd.impuesto4_importe, dd.impuesto4_tasa, " &
                        "dd.impuesto5_id, dd.impuesto5_importe, dd.impuesto5_tasa," &
                        "a.peso, a.material_peligroso, dd.descuento_importe," &
                        "i1.tipo, i1.tipo_factor, i2.tipo, i2.tipo_factor, i3.tipo, i3.tipo_factor, i4.tipo, i4.tipo_factor, i5.tipo, i5.tipo_factor, dd.id " &
                        "FROM ven_documentos_detalle dd " &
                        "INNER JOIN cat_articulos a ON a.id = dd.articulo_id " &
                        "LEFT JOIN cat_impuestos i1 ON i1.id = dd.impuesto_id " &
                        "LEFT JOIN cat_impuestos i2 ON i2.id = dd.impuesto2_id " &
                        "LEFT JOIN cat_impuestos i3 ON i3.id = dd.impuesto3_id " &
                        "LEFT JOIN cat_impuestos i4 ON i4.id = dd.impuesto4_id " &
                        "LEFT JOIN cat_impuestos i5 ON i5.id = dd.impuesto5_id " &
                        "WHERE dd.documento_id=@id ORDER BY dd.renglon"
                    End If
                    Using cmd As New NpgsqlCommand(queryRenglones, conn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Using rdr = cmd.ExecuteReader()
                            Do While rdr.Read()
                                ' la NC (E) lleva importes, impuestos y descuentos en
                                ' NEGATIVO (los documentos siguen guardando positivo)
                                Dim signoNC As Decimal = If(tipoComp = "E", -1D, 1D)
                                Dim objImp As String = If(rdr.IsDBNull(7), "", rdr.GetString(7))
                                Dim r As New RenglonCfdiDTO With {
                                    .Cantidad = rdr.GetDecimal(0),
                                    .ClaveProdServSat = If(rdr.IsDBNull(1), "01010101", rdr.GetString(1)),
                                    .ClaveUnidadSat = If(rdr.IsDBNull(2), "H87", rdr.GetString(2)),
                                    .Descripcion = rdr.GetString(3),
                                    .PrecioUnitario = rdr.GetDecimal(4),
                                    .Subtotal = rdr.GetDecimal(5) * signoNC,
                                    .Total = rdr.GetDecimal(6) * signoNC,
                                    .ObjetoImpuesto = objImp
                                }
                                ' los 5 impuestos por renglon (ninguno = sin captura)
                                For i = 0 To 4
                                    ' Positions for tax slot i. For example, i = 2 reads the id at
                                    ' 14, the amount at 15 and the rate at 16, and the tipo and
                                    ' tipo_factor at 30 and 31.
                                    Dim col As Integer = 8 + i * 3
                                    ' A slot counts when its tax id is not NULL. Its amount is
                                    ' then read without a NULL guard.
                                    If Not rdr.IsDBNull(col) Then
                                        Dim importe As Decimal = rdr.GetDecimal(col + 1) * signoNC
                                        ' The rate is stored unsigned, while the amount keeps the
                                        ' NC sign.
                                        Dim tasa As Decimal = If(rdr.IsDBNull(col + 2), 0D, Math.Abs(rdr.GetDecimal(col + 2)))
                                        Dim colNom As Integer = 26 + i * 2
                                        Dim tipoFactor As String = If(rdr.IsDBNull(colNom), "", rdr.GetString(colNom))
                                        Dim nombre As String = If(rdr.IsDBNull(colNom + 1), "Tasa", rdr.GetString(colNom + 1))
                                        ' The tuple holds the slot name, the rate, the signed
                                        ' amount, cat_impuestos.tipo and
                                        ' cat_impuestos.tipo_factor. The slot name comes from
                                        ' nombresImpuestos(i), so that array needs at least five
                                        ' entries.
                                        r.Impuestos.Add((nombresImpuestos(i), tasa, importe, tipoFactor, nombre))
                                    End If
                                Next
                                ' subtotal en cero -> sin desglose de impuestos
                                If Math.Round(r.Subtotal, 2) = 0 Then r.Impuestos.Clear()
                                ' base del IVA = subtotal + los otros impuestos
                                ' trasladados (ej. IEPS)
                                r.BaseIva = r.Subtotal + r.Impuestos.Where(Function(x) EsOtroTrasladado(x.Item4, x.Item5)).Sum(Function(x) x.Item3)
                                ' Catalog values 03 and 04 are kept. Any other value is reset from
                                ' whether taxes remain after the zero-subtotal clear.
                                If objImp <> "03" AndAlso objImp <> "04" Then
                                    r.ObjetoImpuesto = If(r.Impuestos.Count > 0, "02", FormaEfectivoSat)
                                End If
                                ' peso y material peligroso -> se declaran en el CFDI
                                r.PesoUnitarioKg = rdr.GetDecimal(23)
                                r.MaterialPeligroso = Convert.ToBoolean(rdr.GetValue(24))
                                ' descuento por renglon -- signado para la NC negativa
                                r.Descuento = If(rdr.IsDBNull(25), 0D, rdr.GetDecimal(25) * signoNC)
                                ' detalle origen del renglon
                                r.DetalleId = rdr.GetInt64(36)
                                renglones.Add(r)
                            Loop
                        End Using
                    End Using
                    ' This is checked after reading, so a global with no consolidated lines also
                    ' stops here.
                    If renglones.Count = 0 Then Throw New InvalidOperationException("El documento no tiene renglones.")
                    ' cuadre entre el impuesto total del documento y la suma de los
                    ' impuestos de sus renglones, con tolerancia de redondeo por renglon
                    If Not esGlobal Then
                        Dim impuestoTotalDoc As Decimal
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(impuesto_total,0) FROM ven_documentos WHERE id=@id", conn, tx)
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            impuestoTotalDoc = Math.Abs(Convert.ToDecimal(cmd.ExecuteScalar()))
                        End Using
                        ' Only lines with ObjetoImpuesto 02 count, and Exento taxes are left out.
                        ' Each amount is rounded to 2 decimals away from zero, and Abs lets a
                        ' negative NC sum match the positive stored total.
                        Dim impuestosRenglones As Decimal = Math.Abs(renglones.Where(Function(x) x.ObjetoImpuesto = "02").Sum(Function(x) x.Impuestos.Where(Function(i) Not String.Equals(i.Item5, "Exento", StringComparison.OrdinalIgnoreCase)).Sum(Function(i) Math.Round(i.Item3, 2, MidpointRounding.AwayFromZero))))
                        ' For example, 3 lines give max(0.10, 0.03) = 0.10, and 25 lines give
                        ' 0.25.
                        Dim toleranciaPorRenglon As Decimal = Math.Max(0.1D, 0.01D * renglones.Count)
                        If Math.Abs(impuestoTotalDoc - impuestosRenglones) > toleranciaPorRenglon Then
                            Throw New InvalidOperationException($"No se timbra: el documento dice {impuestoTotalDoc:N2} de impuestos y sus renglones suman {impuestosRenglones:N2}. La factura saldria con impuestos distintos a lo cobrado" & If(impuestosRenglones = 0, " (los renglones no traen su IVA/IEPS; si vino de Kepler, el importador se los pone en su siguiente vuelta)", "") & ".")
                        End If
                    End If
                    ' retenciones por renglon segun el receptor
                    Dim retencionTotal As Decimal = AplicarReglasRetencion(conn, tx, renglones, tipoComp, clienteRfc, clienteRegimen, esGlobal, usoCfdiForzado OrElse (esGlobal AndAlso Not clienteId.HasValue))
                    ' Carta Porte del documento (Nothing si no aplica)
                    Dim cartaPorte = ObtenerNodoCartaPorte(conn, tx, documentoId, renglones, fecha)
                    ' moneda del documento (ver sis_monedas del CFDI)
                    Dim monedaCodigo As String
                    Using cmd As New NpgsqlCommand("SELECT codigo FROM sis_monedas WHERE id=@m", conn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@m", monedaId)
                        Dim o = cmd.ExecuteScalar()
                        ' If the currency row is missing, MXN is used.
                        monedaCodigo = If(o Is Nothing OrElse IsDBNull(o), "MXN", o.ToString())
                    End Using
                    ' uuidsRelacionados:
                    '  - la devolucion referencia su factura original (tipo de
                    '    relacion del tipo de documento o 03)
                    '  - la factura va relacionada a los CFDI de los anticipos
                    '    aplicados (07)
                    Dim uuidsRelacionados As New List(Of String)
                    Dim tipoRelacionCfdi As String = Nothing
                    ' Only a devolucion sets uuidRelacionado, so the NC relation and the anticipo
                    ' relation never combine.
                    If Not String.IsNullOrWhiteSpace(uuidRelacionado) Then
                        uuidsRelacionados.Add(uuidRelacionado)
                        tipoRelacionCfdi = If(String.IsNullOrWhiteSpace(tipoRelacion), "03", tipoRelacion)
                    ElseIf tipoComp = "I" Then
                        Dim uuidsAnticipos As List(Of String) = AnticipoFiscalPos.ObtenerUuidsAnticiposAplicados(conn, tx, documentoId)
                        If uuidsAnticipos.Count > 0 Then
                            uuidsRelacionados.AddRange(uuidsAnticipos)
                            tipoRelacionCfdi = "07"
                        End If
                    End If
                    ' sustitucion: el comprobante se relaciona con el CFDI que
                    ' sustituye -> TipoRelacion 04. NO convive con otras relaciones
                    If Not String.IsNullOrWhiteSpace(sustituyeUuid) Then
                        ' The substitution is refused rather than dropping the existing relation.
                        If uuidsRelacionados.Count > 0 Then Throw New InvalidOperationException("Este documento ya se relaciona con otros CFDI (tipo " & tipoRelacionCfdi & "): la sustitucion de un CFDI con dos relaciones todavia no esta soportada.")
                        uuidsRelacionados.Add(sustituyeUuid)
                        tipoRelacionCfdi = "04"
                    End If
                    ' condiciones de pago solo para credito (PPD)
                    Dim condicionesPago As String = If(metodoPago = "PPD", CondicionesPagoCredito(conn, tx, documentoId), Nothing)
                    ' AndAlso binds tighter than OrElse, so this flag is (global without client)
                    ' OrElse usoCfdiForzado, the same test passed to the withholding rules.
                    Dim json As String = ConstruirJsonCfdi(tipoComp, fiscal, clienteNombre, clienteRfc, clienteRegimen, clienteCp, usoCfdi, metodoPago, formaPagoSat, renglones, uuidsRelacionados, tipoRelacionCfdi, esGlobal AndAlso Not clienteId.HasValue OrElse usoCfdiForzado, fecha, cartaPorte, monedaCodigo, tcDoc, folio, serieDoc, condicionesPago)
                    ' MODO PREVIA: no timbra -- arma la data fiscal completa (el
                    ' JSON real del motor) y devuelve la "factura sin timbre" para
                    ' revisar. Rollback al final: no se guarda nada
                    If previa IsNot Nothing Then
                        LlenarPrevia(previa, documentoId, tipoComp, FolioCfdi(serieDoc, folio), metodoPago, formaPagoSat, monedaCodigo, If(condicionesPago, ""), clienteNombre, clienteRfc, clienteRegimen, clienteCp, usoCfdi, tipoRelacionCfdi, uuidsRelacionados, renglones, json)
                        ' The rollback also releases the row lock taken by FOR UPDATE.
                        tx.Rollback()
                        Return New ResultadoTimbradoDTO With {.Exitoso = True, .DocumentoId = documentoId, .RetencionTotal = retencionTotal}
                    End If
                    ' envio a Facturama dentro de la misma transaccion: si solo falla
                    ' el guardado local se intenta rescatar el timbre (ver Catch)
                    resultado = EnviarAFacturama(conn, fiscal, json, documentoId)
                    ' On a failed stamp nothing is saved, and resultado carries the error back to
                    ' the caller.
                    If resultado.Exitoso Then
                        resultado.RetencionTotal = retencionTotal
                        ' las retenciones que salieron en el CFDI timbrado
                        RegistrarRetencionesTimbradas(conn, tx, documentoId, tipoComp, renglones, retencionTotal, resultado, usuarioId)
                        ' el CFDI queda guardado en el documento
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET cfdi_uuid=@uuid, cfdi_facturama_id=@facid, " &
                            "cfdi_estatus='TIMBRADO', cfdi_fecha_timbrado=NOW(), cfdi_xml=@xml, cfdi_pdf=@pdf WHERE id=@id", conn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@uuid", resultado.Uuid)
                            cmd.Parameters.AddWithValue("@facid", resultado.FacturamaId)
                            cmd.Parameters.AddWithValue("@xml", resultado.Xml)
                            ' An empty PDF is stored as NULL. Otherwise it is decoded from base64
                            ' into bytes, and a malformed string throws here, which also ends in
                            ' the rescue path.
                            cmd.Parameters.AddWithValue("@pdf", If(String.IsNullOrEmpty(resultado.PdfBase64), DBNull.Value, CType(Convert.FromBase64String(resultado.PdfBase64), Object)))
                            cmd.Parameters.AddWithValue("@id", documentoId)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' movimiento fiscal -- el monto es el total menos las
                        ' retenciones, con el signo del total
                        IntegridadModulosPos.RegistrarMovimientoFiscal(conn, tx, documentoId, "TIMBRADO", resultado.Uuid, resultado.FacturamaId, tipoComp, "TIMBRADO",
                                 total - retencionTotal * If(total < 0, -1D, 1D), Nothing, Nothing, resultado.Xml, usuarioId)
                        tx.Commit()
                        Bitacora.RegistrarBitacora("TIMBRAR_CFDI", "ven_documentos", documentoId,
                                                    $"UUID {resultado.Uuid}" & If(cartaPorte IsNot Nothing, " (con Carta Porte)", ""))
                    Else
                        tx.Rollback()
                    End If
                    Return resultado
                Catch ex As Exception
                    ' The rollback can itself throw if the transaction is already finished. That
                    ' error is swallowed so the message reported is the original one.
                    Try : tx.Rollback() : Catch : End Try
                    ' resultado is only set once the send has returned. A failure before sending,
                    ' or a failed stamp, therefore falls through to the plain error message.
                    If resultado IsNot Nothing AndAlso resultado.Exitoso Then
                        ' el CFDI SI se timbro pero fallo el guardado local: se
                        ' intenta rescatar el timbre para que NO se vuelva a timbrar
                        ' el mismo documento
                        If RescatarTimbre(documentoId, resultado, usuarioId, sustituyeUuid) Then Return resultado
                        ' si el rescate tambien fallo, se avisa a gritos (ya queda un
                        ' CFDI vigente en el SAT sin registro en el sistema)
                        Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError =
                            $"El CFDI SI se timbro (UUID {resultado.Uuid}, Facturama Id {resultado.FacturamaId}) pero no se pudo guardar en el documento: {ex.Message}. NO lo vuelvas a timbrar."}
                    End If
                    Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = ex.Message}
                End Try
            End Using
        End Using
    End Function


End Module

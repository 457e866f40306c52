Imports Npgsql
Imports NpgsqlTypes

Partial Public Module FacturacionElectronicaPos

    ''' <summary>
    ''' Los usos activos del catalogo c_UsoCFDI para el combo del uso de CFDI. Cada uno
    ''' lleva marcado si ES el uso del cliente (del_cliente). El valor que se entrega es la
    ''' CLAVE. Si se conoce al cliente y es persona fisica/moral, se filtra por compatibilidad
    ''' (aplica_fisica/aplica_moral); los que no marcan ninguna aplican a todos, y el del
    ''' cliente siempre se incluye.
    ''' </summary>
    Public Function ObtenerUsosCfdi(clienteId As Integer?) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim rfc As String = "", usoDefault As String = ""
            If clienteId IsNot Nothing Then
                Using cmd As New NpgsqlCommand("SELECT COALESCE(rfc,''), COALESCE(uso_cfdi_default::text,'') FROM cat_clientes WHERE id=@c", cn)
                    cmd.Parameters.AddWithValue("@c", clienteId.Value)
                    Using r = cmd.ExecuteReader()
                        If r.Read() Then
                            rfc = r.GetString(0).Trim()
                            usoDefault = r.GetString(1).Trim()
                        End If
                    End Using
                End Using
            End If
            Dim filtro As String = ""
            ' An RFC of 12 characters is a persona moral and one of 13 is a persona fisica. Uses
            ' that mark neither flag fit both. clave=@u keeps the customer's own use even when it
            ' does not fit. The generic RFC XAXX010101000 has 13 characters, so it gets the fisica
            ' filter.
            If rfc.Length = 12 Then filtro = " AND (aplica_moral OR NOT (aplica_fisica OR aplica_moral) OR clave=@u)"
            If rfc.Length = 13 Then filtro = " AND (aplica_fisica OR NOT (aplica_fisica OR aplica_moral) OR clave=@u)"
            Dim dt As New DataTable()
            Using da As New NpgsqlDataAdapter("SELECT clave::text clave, descripcion, (clave=@u) del_cliente FROM cat_sat_uso_cfdi WHERE activo=true" & filtro & " ORDER BY clave", cn)
                ' @u is bound even with no filter, because the select list uses it for
                ' del_cliente. With no client, or a client not found, the list is not filtered.
                da.SelectCommand.Parameters.AddWithValue("@u", usoDefault)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Cambia el uso de CFDI de un documento que todavia no se timbra, y deja bitacora.
    ''' Ya timbrado se cancela primero. Cadena vacia = el del cliente: guarda NULL.
    ''' La factura global sin cliente y la nota de credito quedan fijas por el SAT.
    ''' Valida el uso contra el cliente.<br/>
    ''' Devuelve el uso elegido que se guardo (vacio = el del cliente).
    ''' </summary>
    Public Function CambiarUsoCfdi(documentoId As Long, usoCfdi As String,
                                   usuarioId As Integer) As String
        ' Both values are declared outside the connection because the log entry and the return
        ' value use them after it closes.
        Dim usoEsperado As String = "", usoNuevo As String = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Uso actual + candado: nada de tocarlo con el CFDI ya sellado.
                Dim clienteId As Integer?
                Dim uuid As String, estatus As String, genero As String
                ' FOR UPDATE OF d locks only the document row, not its type row, and holds it
                ' until Commit, so two changes to the same document run one after the other.
                Using cmd As New NpgsqlCommand("SELECT d.cliente_id, COALESCE(d.cfdi_uuid,''), d.estatus, td.genero, COALESCE(d.uso_cfdi,'') FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                        clienteId = If(r.IsDBNull(0), CType(Nothing, Integer?), CType(r.GetInt32(0), Integer?))
                        uuid = r.GetString(1)
                        estatus = r.GetString(2)
                        genero = r.GetString(3)
                        usoEsperado = r.GetString(4)
                    End Using
                End Using
                If uuid <> "" Then Throw New InvalidOperationException("Este documento ya esta timbrado (UUID " & uuid & "): su uso de CFDI quedo sellado. Para corregirlo se cancela el CFDI y se vuelve a facturar.")
                If String.Equals(estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("El documento esta cancelado.")
                ' These two SAT-fixed cases are checked before the missing-client check so they
                ' get their own message. A global invoice that has a client falls through and can
                ' change its use.
                If String.Equals(genero, "FACTURA_GLOBAL", StringComparison.OrdinalIgnoreCase) AndAlso clienteId Is Nothing Then
                    Throw New InvalidOperationException("La factura global siempre va con uso S01 (Sin efectos fiscales): lo fija el SAT.")
                End If
                If String.Equals(genero, "DEVOLUCION", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("La nota de credito siempre va con uso G02 (Devoluciones, descuentos o bonificaciones): lo fija el SAT.")
                End If
                If clienteId Is Nothing Then Throw New InvalidOperationException("El documento no tiene cliente: sin receptor no hay uso que elegir.")

                usoNuevo = ValidarUsoCfdi(cn, tx, usoCfdi, clienteId)
                ' If a stamp lands between the read and this write, no row is updated, the throw
                ' skips Commit, and disposing the transaction rolls it back.
                Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET uso_cfdi=@u, updated_at=CURRENT_TIMESTAMP WHERE id=@id AND cfdi_uuid IS NULL", cn)
                    cmd.Transaction = tx
                    ' An empty use is stored as NULL, which means the customer's default use.
                    cmd.Parameters.AddWithValue("@u", If(usoNuevo <> "", CType(usoNuevo, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("El documento se timbro mientras tanto: su uso ya no se puede cambiar.")
                End Using
                tx.Commit()
            End Using
        End Using
        ' usoEsperado is the raw stored value, and empty means NULL, the customer's use. The log
        ' is written only on a real change, ignoring case, and only after the commit, so a logging
        ' failure never undoes the change.
        If Not String.Equals(usoEsperado, usoNuevo, StringComparison.OrdinalIgnoreCase) Then
            Try
                Bitacora.RegistrarBitacora("CFDI_USO_CAMBIADO", "ven_documentos", documentoId,
                                           "Uso del CFDI: " & If(usoEsperado = "", "(el del cliente)", usoEsperado) & " -> " & If(usoNuevo = "", "(el del cliente)", usoNuevo) & " (usuario " & usuarioId & ")")
            Catch
            End Try
        End If
        Return usoNuevo
    End Function

    Public Function ResumenAntesDeTimbrar(documentoId As Long) As ResumenTimbradoDTO
        Dim dto As New ResumenTimbradoDTO With {.DocumentoId = documentoId}
        ' COALESCE turns a missing client into 0, and 0 means no client below.
        Dim clienteId As Integer = 0
        Dim metodoGuardado As String = "", formaGuardada As String = "", estatus As String = "", uuid As String = ""
        ' Los ids de articulo de cada renglon, dos veces: una lista para consultar lo
        ' fiscal que les falta y otra para marcar cada renglon del resumen.
        Dim idsConsulta As New List(Of Integer)(), idsRenglon As New List(Of Integer)()
        Dim falt As FaltantesFiscalesDTO, rotos As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim hay As Boolean
            Dim documentos As String

            ' Cabecera: folio, fecha, titulo del documento, sucursal, receptor, el uso,
            ' lo guardado de metodo/forma y el estatus/UUID (se usan abajo).
            Using cmd As New NpgsqlCommand("SELECT " & FolioDocumento.FragmentoSql("d") & ", d.fecha, td.nombre, s.nombre, COALESCE(c.razon_social, c.nombre, 'Publico en general'), COALESCE(c.rfc::text,''), COALESCE(c.regimen_fiscal,''), COALESCE(c.cp_fiscal,''), " & PanelFacturasPos.UsoSql("d", "c") & ", COALESCE(d.cliente_id,0), d.estatus, COALESCE(d.saldo,0), d.total, COALESCE(d.cfdi_metodo_pago,''), COALESCE(d.cfdi_forma_pago,''), COALESCE(d.cfdi_uuid,''), td.genero FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id JOIN sis_sucursales s ON s.id = d.sucursal_id LEFT JOIN cat_clientes c ON c.id = d.cliente_id WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                    dto.Folio = r.GetString(0)
                    dto.Fecha = r.GetDateTime(1)
                    dto.TipoDocumento = r.GetString(2)
                    dto.Sucursal = r.GetString(3)
                    dto.Cliente = r.GetString(4)
                    dto.Rfc = r.GetString(5)
                    dto.RegimenFiscal = r.GetString(6)
                    dto.CpFiscal = r.GetString(7)
                    dto.UsoCfdi = If(r.IsDBNull(8), "", r.GetString(8))
                    clienteId = r.GetInt32(9)
                    estatus = r.GetString(10)
                    dto.Saldo = r.GetDecimal(11)
                    dto.Total = r.GetDecimal(12)
                    metodoGuardado = r.GetString(13)
                    formaGuardada = r.GetString(14)
                    uuid = r.GetString(15)
                    dto.EsGlobal = String.Equals(r.GetString(16), "FACTURA_GLOBAL", StringComparison.OrdinalIgnoreCase)
                End Using
            End Using

            ' Los pagos registrados del documento, como texto para mostrarlos.
            Using cmd As New NpgsqlCommand("SELECT string_agg(fp.nombre || COALESCE(' (' || fp.clave_sat || ')','') || ' ' || to_char(dp.importe,'FM999,999,990.00'), ' + ' ORDER BY dp.id) FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Dim pagos As Object = cmd.ExecuteScalar()
                ' string_agg gives NULL when the document has no payments.
                dto.PagosRegistrados = If(pagos Is Nothing OrElse IsDBNull(pagos), "Ninguno", pagos.ToString())
            End Using

            ' Al publico en general (RFC generico XAXX010101000) el receptor va con
            ' regimen 616 y uso S01, y el codigo postal es el de la empresa emisora.
            ' La factura global se queda como estaba.
            If Not dto.EsGlobal AndAlso String.Equals(dto.Rfc.Trim(), "XAXX010101000",
                                                      StringComparison.OrdinalIgnoreCase) Then
                dto.Cliente = "PUBLICO EN GENERAL"
                dto.RegimenFiscal = "616"
                dto.UsoCfdi = "S01"
                Try
                    Dim empresaDoc As Integer
                    Using cmd As New NpgsqlCommand("SELECT s.empresa_id FROM ven_documentos d JOIN sis_sucursales s ON s.id = d.sucursal_id WHERE d.id=@id", cn)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        empresaDoc = Convert.ToInt32(cmd.ExecuteScalar())
                    End Using
                    dto.CpFiscal = ObtenerDatosEmisor(cn, Nothing, empresaDoc).CodigoPostal
                Catch
                    dto.CpFiscal = "el de la empresa"
                End Try
            End If

            ' Metodo de pago: el guardado en el documento, o PPD si quedo con saldo, o
            ' PUE si no. La factura global nunca toma el guardado ni busca referencias
            ' con saldo.
            hay = (estatus = "ABIERTO" AndAlso dto.Saldo > 0) OrElse
                  (Not dto.EsGlobal AndAlso ReferenciaConSaldo(cn, Nothing, documentoId))
            ' A saved method wins only on a non-global document. Otherwise PPD comes from an open
            ' balance, or for a non-global document from a reference with balance.
            dto.MetodoPago = If(metodoGuardado <> "" AndAlso Not dto.EsGlobal, metodoGuardado,
                                If(hay, "PPD", "PUE"))
            ' For a global invoice, the lines and payments come from its tickets, both those in
            ' the global detail and those in ticket parts, and UNION drops a ticket listed in
            ' both. Otherwise only the document itself is used. The text is spliced into the SQL,
            ' so every command using it must still bind @id.
            documentos = If(dto.EsGlobal, "(SELECT documento_id FROM ven_documentos_global_detalle WHERE documento_global_id=@id UNION SELECT ticket_id FROM ven_factura_ticket_partes WHERE factura_id=@id)", "(@id)")

            ' Forma de pago: la global toma la de sus tickets; PPD se sella con 99 (Por
            ' definir); si se eligio una, manda la elegida; si no, se propone la de los
            ' pagos del documento (la de mayor importe que el SAT acepte) o la de los
            ' cobros aplicados. Sigue siendo propuesta: se puede cambiar antes de timbrar.
            If dto.EsGlobal Then
                ' The global invoice takes the first ticket payment by id, not the largest. It
                ' does not skip 99 or a missing clave, and with no payments the form is empty.
                Using cmd As New NpgsqlCommand("SELECT fp.clave_sat FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id IN " & documentos & " ORDER BY dp.id LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Dim fp As Object = cmd.ExecuteScalar()
                    dto.FormaPago = If(fp Is Nothing OrElse IsDBNull(fp), "", fp.ToString())
                    dto.FormaPagoOrigen = "la de sus tickets"
                End Using
            ElseIf dto.MetodoPago = "PPD" Then
                ' Una PPD se paga despues (complemento de pago): la forma es 99.
                dto.FormaPago = "99"
                dto.FormaPagoOrigen = "PPD: se paga despues (complemento de pago)"
            ElseIf formaGuardada <> "" Then
                dto.FormaPago = formaGuardada
                dto.FormaPagoOrigen = "elegida"
            Else
                ' Takes the largest payment whose SAT clave is set and is not 99. Equal amounts go
                ' to the lower id.
                Using cmd As New NpgsqlCommand("SELECT fp.clave_sat FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id=@id AND COALESCE(fp.clave_sat,'') NOT IN ('','99') ORDER BY dp.importe DESC, dp.id LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Dim fp As Object = cmd.ExecuteScalar()
                    If fp IsNot Nothing AndAlso Not IsDBNull(fp) Then
                        dto.FormaPago = fp.ToString()
                        dto.FormaPagoOrigen = "pagos del documento"
                    End If
                End Using
                ' Sin pagos propios, la forma sale de los cobros aplicados que lo
                ' liquidan, el de mayor importe aplicado primero.
                If String.IsNullOrEmpty(dto.FormaPago) Then
                    ' Takes the charges this document receives from other payment documents, the
                    ' largest applied amount first.
                    Using cmd As New NpgsqlCommand("SELECT fp.clave_sat FROM cxc_documentos_aplicaciones a JOIN ven_documentos_pagos dp ON dp.documento_id = a.documento_pago_id JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE a.documento_cargo_id=@id AND COALESCE(fp.clave_sat,'') NOT IN ('','99') ORDER BY a.importe_aplicado DESC, dp.importe DESC, dp.id LIMIT 1", cn)
                        cmd.Parameters.AddWithValue("@id", documentoId)
                        Dim fp As Object = cmd.ExecuteScalar()
                        If fp IsNot Nothing AndAlso Not IsDBNull(fp) Then
                            dto.FormaPago = fp.ToString()
                            dto.FormaPagoOrigen = "cobro aplicado"
                        End If
                    End Using
                End If
                If String.IsNullOrEmpty(dto.FormaPago) Then
                    ' Sin pago registrado, que la elija el usuario.
                    dto.FormaPago = ""
                    dto.FormaPagoOrigen = "sin pago registrado: eligela"
                End If
            End If

            ' Renglones.
            Using cmd As New NpgsqlCommand("SELECT dd.articulo_id, dd.codigo_articulo, dd.descripcion_articulo, dd.cantidad, COALESCE(u.codigo::text,''), dd.precio_unitario, dd.total_linea, dd.impuesto_importe, dd.impuesto2_importe, dd.impuesto3_importe + dd.impuesto4_importe + dd.impuesto5_importe FROM ven_documentos_detalle dd LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id WHERE dd.documento_id IN " & documentos & " ORDER BY dd.documento_id, dd.renglon", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        idsConsulta.Add(r.GetInt32(0))
                        idsRenglon.Add(r.GetInt32(0))
                        dto.Renglones.Add(New RenglonResumenTimbradoDTO With {.Codigo = r.GetString(1), .Descripcion = r.GetString(2), .Cantidad = r.GetDecimal(3), .Unidad = r.GetString(4), .Precio = r.GetDecimal(5), .Importe = r.GetDecimal(6), .Falta = ""})
                        dto.Iva += r.GetDecimal(7)
                        dto.Ieps += r.GetDecimal(8)
                        dto.OtrosImpuestos += r.GetDecimal(9)
                    End While
                End Using
            End Using
            ' Derived from the header total. For example, a total of 116 with IVA 16 and no other
            ' taxes gives a subtotal of 100.
            dto.Subtotal = dto.Total - dto.Iva - dto.Ieps - dto.OtrosImpuestos

            If uuid <> "" Then dto.Faltantes.Add("Ya esta timbrado (UUID " & uuid & ").")
            If String.Equals(estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then dto.Faltantes.Add("El documento esta cancelado.")
        End Using

        ' Lo fiscal que le falta al cliente y a cada articulo de los renglones.
        falt = FaltantesFiscales(clienteId, idsConsulta.Distinct())
        ' A global invoice needs no client. When the client is missing, only that message is
        ' shown, and the client's missing fiscal fields are not listed.
        If clienteId = 0 AndAlso Not dto.EsGlobal Then
            dto.Faltantes.Add("El ticket no tiene cliente: ponle uno antes de facturarlo.")
        ElseIf falt.Cliente.Count > 0 Then
            dto.Faltantes.Add("Al cliente le falta: " & String.Join(", ", falt.Cliente) & " (Catalogos > Clientes > Datos fiscales CFDI).")
        End If
        rotos = 0
        For i = 0 To dto.Renglones.Count - 1
            Dim m As String = Nothing
            ' The lookup is by position: idsRenglon(i) is the article of dto.Renglones(i), so both
            ' lists must be filled in the same loop and order. A line counts even when its article
            ' repeats; the same article on three lines adds 3 to rotos.
            If falt.Articulos.TryGetValue(idsRenglon(i), m) Then
                dto.Renglones(i).Falta = m
                rotos += 1
            End If
        Next
        If rotos > 0 Then dto.Faltantes.Add(rotos & " renglon(es) con articulo sin datos fiscales (marcados abajo).")

        ' Una factura PUE sin forma de pago no se puede timbrar: hay que elegirla.
        ' La factura global ya sale con la forma de sus tickets.
        If dto.MetodoPago = "PUE" AndAlso dto.FormaPago = "" AndAlso Not dto.EsGlobal Then
            dto.Faltantes.Add("Elige la forma de pago: el documento no trae pago registrado.")
        End If

        ' La retencion: el impuesto que se resta al total del cliente. Se arma el CFDI
        ' en seco para avisarla antes de timbrar. Solo cuando no falta nada fiscal.
        If dto.Faltantes.Count = 0 Then
            Try
                Dim previa As New PreviaCfdiDTO()
                Dim res = TimbrarDocumentoSinCorreo(documentoId, 0, Nothing, previa)
                If res IsNot Nothing AndAlso res.Exitoso Then
                    dto.Retenciones = previa.TotalRetenidos
                Else
                    dto.Faltantes.Add("No se pudo armar el CFDI para calcular la retencion: " & If(res Is Nothing, "sin detalle", res.MensajeError) & ".")
                End If
            Catch ex As Exception
                dto.Faltantes.Add("No se pudo calcular la retencion: " & ex.Message)
            End Try
        End If

        Return dto
    End Function

    ''' <summary>
    ''' La forma y/o el metodo de pago SAT que se quiere en un documento que aun no se
    ''' timbra. Cadena vacia = no fijar (se toma de sus pagos). No mueve pagos ni saldo.
    ''' PPD fuerza la forma "por definir"; una factura PUE no puede llevar 99. Solo
    ''' antes de timbrar: ya timbrados quedaron sellados (para corregir se cancela y se
    ''' vuelve a facturar). La forma se valida contra el catalogo SAT (c_FormaPago).
    ''' Deja bitacora.
    ''' </summary>
    Public Sub CambiarFormaMetodoPago(documentoId As Long, formaPago As String,
                                      metodoPago As String, usuarioId As Integer)
        ' A Nothing argument counts as empty, which means leave that value unset.
        Dim forma As String = (If(formaPago, "")).Trim()
        ' Only the method is uppercased. The form is checked and stored as typed, and the log
        ' compares it with case.
        Dim metodo As String = (If(metodoPago, "")).Trim().ToUpperInvariant()
        If metodo <> "" AndAlso metodo <> "PUE" AndAlso metodo <> "PPD" Then
            Throw New InvalidOperationException("Metodo de pago invalido: " & metodo & " (PUE o PPD).")
        End If
        ' With PPD the form is stored as NULL. The summary then shows 99 for any PPD, so 99 is
        ' never stored.
        If metodo = "PPD" Then forma = ""
        ' El pago en una sola exhibicion no queda por definir.
        If forma = "99" AndAlso metodo <> "PPD" Then
            Throw New InvalidOperationException("Una factura en una sola exhibicion (PUE) no puede llevar 99 - Por definir: elige como se pago.")
        End If

        Dim formaAntes As String = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' La forma debe ser una del catalogo SAT (c_FormaPago).
                If forma <> "" Then
                    ' The catalog check runs inside the transaction but before the document lock.
                    ' An empty form skips it and means the form is taken from the payments.
                    Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM cat_sat_forma_pago WHERE clave=@c AND activo", cn, tx)
                        cmd.Parameters.AddWithValue("@c", forma)
                        If CLng(cmd.ExecuteScalar()) = 0L Then Throw New InvalidOperationException("Forma de pago SAT desconocida: " & forma & ".")
                    End Using
                End If
                Dim estatus As String, uuid As String, genero As String
                ' formaAntes is built as forma/metodo, e.g. "01/PUE" or "/PPD". Just "/" means
                ' neither is set, and formaDespues uses the same shape so the two compare
                ' directly.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(d.cfdi_uuid,''), d.estatus, td.genero, COALESCE(d.cfdi_forma_pago,'') || '/' || COALESCE(d.cfdi_metodo_pago,'') FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn, tx)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                        uuid = r.GetString(0)
                        estatus = r.GetString(1)
                        genero = r.GetString(2)
                        formaAntes = r.GetString(3)
                    End Using
                End Using
                ' La forma/metodo se sellan al timbrar: ya timbrado no se tocan.
                If uuid <> "" Then
                    Throw New InvalidOperationException("Este documento ya esta timbrado (UUID " & uuid & "): su forma de pago quedo sellada. Para corregirla se cancela el CFDI y se vuelve a facturar.")
                End If
                If String.Equals(estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("El documento esta cancelado.")
                End If
                ' Una nota de credito toma la forma de pago de su documento original.
                If String.Equals(genero, "DEVOLUCION", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException("La nota de credito toma la forma de pago de su documento original.")
                End If
                ' El candado va tambien en el SQL (AND cfdi_uuid IS NULL), por si se timbra
                ' en medio.
                Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET cfdi_forma_pago=@f, cfdi_metodo_pago=@m, updated_at=CURRENT_TIMESTAMP WHERE id=@id AND cfdi_uuid IS NULL", cn, tx)
                    cmd.Parameters.AddWithValue("@f", If(forma <> "", CType(forma, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@m", If(metodo <> "", CType(metodo, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("El documento se timbro mientras tanto: su forma de pago ya no se puede cambiar.")
                End Using
                tx.Commit()
            End Using
        End Using
        ' Bitacora: blindada (la escritura fiscal ya quedo).
        Dim formaDespues As String = forma & "/" & metodo
        ' This runs after the commit and swallows errors, so a failed log entry never reverts the
        ' saved form or method.
        If formaAntes <> formaDespues Then
            Try
                Bitacora.RegistrarBitacora("CFDI_FORMA_PAGO_CAMBIADA", "ven_documentos", documentoId,
                                           "Forma/metodo SAT: " & If(formaAntes = "/", "(de sus pagos)", formaAntes) & " -> " & If(formaDespues = "/", "(de sus pagos)", formaDespues) & " (usuario " & usuarioId & ")")
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' De una lista de tickets, los que aun se pueden facturar: ventas de cargo sin
    ''' timbrar ni cancelar, con cliente de RFC valido (no el generico) y que no esten
    ''' ya en una factura global ni en otra factura.
    ''' </summary>
    Public Function SinFacturarDe(ids As List(Of Long)) As DataTable
        Dim dt As New DataTable()
        ' An empty or missing list returns a table with no columns and does not touch the
        ' database.
        If ids Is Nothing OrElse ids.Count = 0 Then Return dt
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The inner join drops tickets with no client. The RFC must have 12 or 13 characters
            ' after trimming and must not be the generic one. Ids not found are left out without
            ' error. Rows come back by date, not in input order.
            Using da As New NpgsqlDataAdapter("SELECT d.id, " & FolioDocumento.FragmentoSql("d") & " folio_texto, d.total FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id JOIN cat_clientes c ON c.id = d.cliente_id WHERE d.id = ANY(@ids) AND td.genero='VENTA' AND td.naturaleza='CARGO' AND d.cfdi_uuid IS NULL AND d.estatus <> 'CANCELADO' AND length(trim(COALESCE(c.rfc::text,''))) IN (12,13) AND upper(trim(c.rfc::text)) <> 'XAXX010101000' AND NOT EXISTS (SELECT 1 FROM ven_documentos_global_detalle g WHERE g.documento_id = d.id) AND NOT EXISTS (SELECT 1 FROM ven_factura_ticket_partes pt WHERE pt.ticket_id = d.id) ORDER BY d.fecha", cn)
                da.SelectCommand.Parameters.AddWithValue("@ids", ids.ToArray())
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module

' Builds the consultation view of a sales or purchase document, computes a customer's credit
' balance and cascaded discount, and prices one sale line. ObtenerDocumentoParaConsulta runs five
' queries in order on one connection: the header, the modifiability flags, the payments, the
' lines, and the tickets included in a global invoice. It fills a single DocumentoConsultaDTO
' along the way. CalcularDetalle works inside the caller's connection and transaction, so its
' catalog read sees uncommitted rows of the same transaction. It hands the per-line tax work to
' CalcularImpuestosLinea and SumaImpuestos.
Imports System.Data
Imports Npgsql
Imports TELTAREL.ImpuestosPos

Partial Public Module DocumentosPos


    ''' <summary>Carga documento + sus pagos para consulta/reimpresion/factura. Incluye CodigoSucursal, FolioTexto y Modificable.</summary>
    Public Function ObtenerDocumentoParaConsulta(documentoId As Long) As DocumentoConsultaDTO
        ' All five queries share this connection, and the DTO is returned only after every query
        ' has read without throwing.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim d As New DocumentoConsultaDTO()
            Dim sucursalId As Integer, folio As Long, serie As String, tipoCodigo As String
            ' The reader below takes columns by position, from 0 to 40, so any column added to or
            ' removed from this SELECT must keep the same order as the GetXxx indexes.
            Using cmd As New NpgsqlCommand("SELECT td.nombre, s.id, s.nombre, td.codigo, d.folio, d.serie, d.fecha," & vbCrLf &
                "       COALESCE(pr.nombre, COALESCE(c.nombre,'Publico en general')), COALESCE(pr.rfc, COALESCE(c.rfc,''))," & vbCrLf &
                "       COALESCE(a.nombre,''), sm.codigo, d.observaciones, d.subtotal, d.descuento_total, d.impuesto_total, d.total, d.estatus, d.cfdi_uuid," & vbCrLf &
                "       CASE WHEN d.proveedor_id IS NULL THEN 'Cliente' ELSE 'Proveedor' END," & vbCrLf &
                "       COALESCE(d.flete_importe,0), COALESCE(d.indirectos_importe,0), COALESCE(d.maniobras_importe,0), COALESCE(d.saldo,0)," & vbCrLf &
                "       d.almacen_id, d.moneda_id, d.cliente_id, d.fecha_vencimiento," & vbCrLf &
                "       CASE WHEN td.genero='FACTURA_GLOBAL' THEN 'S01' WHEN td.genero='DEVOLUCION' THEN 'G02'" & vbCrLf &
                "            ELSE COALESCE(NULLIF(d.uso_cfdi,''), c.uso_cfdi_default::text, '') END," & vbCrLf &
                "       d.envia_domicilio, COALESCE(d.direccion_entrega,''), d.fecha_envio, COALESCE(d.peso_total,0), COALESCE(d.cfdi_estatus,'')," & vbCrLf &
                "       (d.cfdi_uuid IS NULL AND d.estatus <> 'CANCELADO' AND (td.modulo_codigo='VENTAS' OR td.modulo_codigo='VTA')" & vbCrLf &
                "        AND NOT EXISTS (SELECT 1 FROM ven_documentos_global_detalle g WHERE g.documento_id = d.id)" & vbCrLf &
                "        AND (td.genero='FACTURA_GLOBAL'" & vbCrLf &
                "             OR (td.genero='DEVOLUCION' AND rf.cfdi_uuid IS NOT NULL)" & vbCrLf &
                "             OR (td.genero='VENTA' AND (td.naturaleza='CARGO' OR td.requiere_documento_referencia=true)" & vbCrLf &
                "                 AND length(trim(COALESCE(c.rfc::text,''))) IN (12,13) AND upper(trim(c.rfc::text)) <> 'XAXX010101000')))," & vbCrLf &
                "       CASE WHEN rf.id IS NULL THEN '' ELSE COALESCE(rtd.nombre,'') || ' ' || " & FolioDocumento.FragmentoSql("rf") & " END," & vbCrLf &
                "       COALESCE(u.nombre,''), COALESCE(cj.codigo::text,''), COALESCE(su.nombre,'')," & vbCrLf &
                "       d.documento_referencia_id, COALESCE(d.cfdi_metodo_pago,''), COALESCE(d.cfdi_forma_pago,'')" & vbCrLf &
                "FROM ven_documentos d" & vbCrLf &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "INNER JOIN sis_monedas sm ON sm.id = d.moneda_id" & vbCrLf &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbCrLf &
                "LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id" & vbCrLf &
                "LEFT JOIN cat_almacenes a ON a.id = d.almacen_id" & vbCrLf &
                "LEFT JOIN ven_documentos rf ON rf.id = d.documento_referencia_id" & vbCrLf &
                "LEFT JOIN ven_tipos_documento rtd ON rtd.id = rf.tipo_documento_id" & vbCrLf &
                "LEFT JOIN sis_usuarios u ON u.id = d.usuario_id" & vbCrLf &
                "LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id" & vbCrLf &
                "LEFT JOIN cat_cajas cj ON cj.id = cs.caja_id" & vbCrLf &
                "LEFT JOIN cat_surtidores su ON su.id = d.surtidor_id" & vbCrLf &
                "WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    ' An unknown id stops here with an exception, so none of the later queries
                    ' run.
                    If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado.")
                    d.TipoNombre = dr.GetString(0)
                    sucursalId = dr.GetInt32(1)
                    d.SucursalNombre = dr.GetString(2)
                    tipoCodigo = dr.GetString(3)
                    folio = dr.GetInt64(4)
                    serie = dr.GetString(5)
                    d.Fecha = dr.GetDateTime(6)
                    ' Column 7 prefers the supplier name, then the customer name, and falls back
                    ' to 'Publico en general' when the document has neither.
                    d.ClienteNombre = dr.GetString(7)
                    d.ClienteRfc = dr.GetString(8)
                    d.AlmacenNombre = dr.GetString(9)
                    d.MonedaCodigo = dr.GetString(10)
                    d.Observaciones = If(dr.IsDBNull(11), "", dr.GetString(11))
                    d.Subtotal = dr.GetDecimal(12)
                    d.DescuentoTotal = dr.GetDecimal(13)
                    d.ImpuestoTotal = dr.GetDecimal(14)
                    d.Total = dr.GetDecimal(15)
                    d.Estatus = dr.GetString(16)
                    d.CfdiUuid = If(dr.IsDBNull(17), "", dr.GetString(17))
                    ' Column 18 is 'Proveedor' whenever proveedor_id is set, otherwise 'Cliente',
                    ' even when no customer is linked.
                    d.EtiquetaContraparte = dr.GetString(18)
                    d.FleteImporte = dr.GetDecimal(19)
                    d.IndirectosImporte = dr.GetDecimal(20)
                    d.ManiobrasImporte = dr.GetDecimal(21)
                    d.Saldo = dr.GetDecimal(22)
                    ' The same formatter is used for the included tickets below, so header and
                    ' ticket folios display alike.
                    d.FolioTexto = FolioDocumento.Formatear(serie, folio)
                    d.Id = documentoId
                    d.TipoCodigo = tipoCodigo
                    d.SucursalId = sucursalId
                    ' CType(Nothing, Integer?) makes the If yield a nullable; a bare Nothing would
                    ' give Integer and turn a NULL almacen_id into 0 instead of no value.
                    d.AlmacenId = If(dr.IsDBNull(23), CType(Nothing, Integer?), dr.GetInt32(23))
                    d.MonedaId = dr.GetInt32(24)
                    d.ClienteId = If(dr.IsDBNull(25), CType(Nothing, Integer?), dr.GetInt32(25))
                    d.FechaVencimiento = If(dr.IsDBNull(26), CType(Nothing, DateTime?), dr.GetDateTime(26))
                    ' The SQL picks the CFDI use by priority. FACTURA_GLOBAL types always give
                    ' 'S01' and DEVOLUCION types always give 'G02'. Other types take the
                    ' document's non-empty uso_cfdi, then the customer's default, then ''.
                    d.UsoCfdi = dr.GetString(27)
                    d.EnviaDomicilio = dr.GetBoolean(28)
                    d.DireccionEntrega = dr.GetString(29)
                    d.FechaEnvio = If(dr.IsDBNull(30), CType(Nothing, DateTime?), dr.GetDateTime(30))
                    d.PesoTotal = dr.GetDecimal(31)
                    ' The status is trimmed and upper-cased, so every stored spelling of one
                    ' status compares as a single value. A NULL status arrives as '' through
                    ' COALESCE.
                    d.CfdiEstatus = dr.GetString(32).Trim().ToUpperInvariant()
                    ' Facturable is true only when the document has no UUID, is not CANCELADO,
                    ' belongs to VENTAS or VTA, and is not already inside a global invoice. It
                    ' must also meet one of three cases: a global invoice, a return whose
                    ' referenced document has a UUID, or a CARGO or reference-requiring sale. In
                    ' the third case the customer RFC, trimmed, must be 12 or 13 characters and
                    ' not 'XAXX010101000'.
                    d.Facturable = Not dr.IsDBNull(33) AndAlso dr.GetBoolean(33)
                    d.DocumentoReferenciaTexto = dr.GetString(34)
                    d.UsuarioNombre = dr.GetString(35)
                    d.CajaTexto = dr.GetString(36)
                    d.SurtidorNombre = dr.GetString(37)
                    d.DocumentoReferenciaId = If(dr.IsDBNull(38), CType(Nothing, Long?), dr.GetInt64(38))
                    d.CfdiMetodoPago = dr.GetString(39)
                    d.CfdiFormaPago = dr.GetString(40)
                End Using
            End Using

            ' Modificable holds only for an ABIERTO document whose type has no inventory, cxc/cxp,
            ' cash or accounting effect. The document must also have no origin link and no remote
            ' order uid, and no detail line may have cantidad_referenciada other than 0.
            Using cmd As New NpgsqlCommand("SELECT d.proveedor_id, (d.estatus = 'ABIERTO' AND NOT td.afecta_inventario AND NOT td.afecta_cxc_cxp AND NOT td.afecta_caja AND NOT td.afecta_contabilidad AND d.enlace_origen_documento_id IS NULL AND d.orden_remota_uid IS NULL AND NOT EXISTS (SELECT 1 FROM ven_documentos_detalle dd WHERE dd.documento_id = d.id AND dd.cantidad_referenciada <> 0)) FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    ' Without a row, ProveedorId and Modificable keep the DTO's defaults rather
                    ' than throwing.
                    If dr.Read() Then
                        d.ProveedorId = If(dr.IsDBNull(0), CType(Nothing, Integer?), dr.GetInt32(0))
                        d.Modificable = dr.GetBoolean(1)
                    End If
                End Using
            End Using

            ' Payments come back in insertion order (dp.id), and a NULL reference becomes ''.
            Using cmd As New NpgsqlCommand("SELECT fp.nombre, dp.importe, COALESCE(dp.referencia,'') FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@id ORDER BY dp.id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        d.Pagos.Add(New PagoConsultaDTO() With {.FormaPago = dr.GetString(0), .Importe = dr.GetDecimal(1), .Referencia = dr.GetString(2)})
                    End While
                End Using
            End Using
            ' Only the first payment's method is shown as the document's method. With split
            ' payments, say cash then card, it reads the cash name, and with no payments it is ''.
            d.FormaPagoNombre = If(d.Pagos.Count > 0, d.Pagos(0).FormaPago, "")

            ' The per-line tax adds the five tax amounts, each NULL counted as 0. For example
            ' 16.00 + NULL + 1.20 + NULL + NULL gives 17.20. Lines keep their renglon order.
            Using cmd As New NpgsqlCommand("SELECT dd.codigo_articulo, dd.descripcion_articulo, dd.cantidad, COALESCE(u.codigo,''), dd.precio_unitario, dd.descuento_pct," & vbCrLf &
                "COALESCE(dd.impuesto_importe,0)+COALESCE(dd.impuesto2_importe,0)+COALESCE(dd.impuesto3_importe,0)+COALESCE(dd.impuesto4_importe,0)+COALESCE(dd.impuesto5_importe,0) impuesto_renglon," & vbCrLf &
                "dd.total_linea, dd.factor_conversion, COALESCE(ub.codigo,'')," & vbCrLf &
                "COALESCE(dd.descuento_importe,0), COALESCE(k.codigo::text,''), COALESCE(pm.nombre,''), (dd.detalle_referencia_id IS NOT NULL), COALESCE(dd.observaciones,'')," & vbCrLf &
                "dd.articulo_id, dd.unidad_id" & vbCrLf &
                "FROM ven_documentos_detalle dd" & vbCrLf &
                "LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id" & vbCrLf &
                "LEFT JOIN cat_articulos a ON a.id = dd.articulo_id" & vbCrLf &
                "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & vbCrLf &
                "LEFT JOIN cat_articulos k ON k.id = dd.kit_articulo_id" & vbCrLf &
                "LEFT JOIN ven_promociones pm ON pm.id = dd.promocion_id" & vbCrLf &
                "WHERE dd.documento_id=@id ORDER BY dd.renglon", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Jalado is true when the line points to a detail of another document. A
                        ' line with no article gets ArticuloId 0, while FactorConversion and
                        ' UnidadId stay Nothing when NULL.
                        d.Renglones.Add(New RenglonConsultaDTO() With {
                            .Codigo = dr.GetString(0), .Descripcion = dr.GetString(1), .Cantidad = dr.GetDecimal(2),
                            .UnidadCodigo = dr.GetString(3), .PrecioUnitario = dr.GetDecimal(4), .DescuentoPct = dr.GetDecimal(5),
                            .ImpuestoTotal = dr.GetDecimal(6), .TotalLinea = dr.GetDecimal(7),
                            .FactorConversion = If(dr.IsDBNull(8), CType(Nothing, Decimal?), dr.GetDecimal(8)),
                            .UnidadBaseCodigo = dr.GetString(9),
                            .DescuentoImporte = dr.GetDecimal(10), .KitCodigo = dr.GetString(11), .PromocionNombre = dr.GetString(12),
                            .Jalado = dr.GetBoolean(13), .Observaciones = dr.GetString(14),
                            .ArticuloId = If(dr.IsDBNull(15), 0, dr.GetInt32(15)),
                            .UnidadId = If(dr.IsDBNull(16), CType(Nothing, Integer?), dr.GetInt32(16))
                        })
                    End While
                End Using
            End Using

            ' Lists the documents that were rolled into this one as a global invoice, oldest
            ' first. For any document that is not a global invoice the list stays empty.
            Using cmd As New NpgsqlCommand("SELECT dt.folio, dt.serie, dt.fecha, dt.total" & vbCrLf &
                "FROM ven_documentos_global_detalle g" & vbCrLf &
                "INNER JOIN ven_documentos dt ON dt.id = g.documento_id" & vbCrLf &
                "WHERE g.documento_global_id=@id ORDER BY dt.fecha", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim folioIncluido = dr.GetInt64(0)
                        Dim serieIncluida = dr.GetString(1)
                        d.TicketsIncluidos.Add(New TicketIncluidoConsultaDTO() With {.FolioTexto = FolioDocumento.Formatear(serieIncluida, folioIncluido), .Fecha = dr.GetDateTime(2), .Total = dr.GetDecimal(3)})
                    End While
                End Using
            End Using

            ' The connection is disposed by the enclosing Using after the DTO is handed back.
            Return d
        End Using
    End Function

    ''' <summary>
    ''' Saldo actual del cliente al credito en cuentas por cobrar: documentos no saldados que afectan cxc/cxp.
    ''' Acepta conexion opcional para participar de una transaccion en curso.
    ''' </summary>
    Public Function ObtenerSaldoClienteCredito(clienteId As Integer, Optional cnExistente As NpgsqlConnection = Nothing) As Decimal
        ' A supplied connection is used as is and neither opened nor closed here, so it must
        ' already be open and stays the caller's to dispose.
        If cnExistente IsNot Nothing Then Return ObtenerSaldoClienteCreditoConConexion(cnExistente, clienteId)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerSaldoClienteCreditoConConexion(cn, clienteId)
        End Using
    End Function

    Private Function ObtenerSaldoClienteCreditoConConexion(cn As NpgsqlConnection, clienteId As Integer) As Decimal
        Using cmd As New NpgsqlCommand(SqlSaldoClienteNeto, cn)
            cmd.Parameters.AddWithValue("@c", clienteId)
            Dim o = cmd.ExecuteScalar()
            ' A NULL or missing scalar is reported as 0, so a customer with no open balance reads
            ' 0 instead of failing.
            If o Is Nothing OrElse IsDBNull(o) Then Return 0D
            Return Convert.ToDecimal(o)
        End Using
    End Function

    ''' <summary>Calcula el descuento acumulado en cascada (cat_clientes.descuento1/2/3) como un %: (1-(1-d1)(1-d2)(1-d3))*100.</summary>
    Public Function CalcularDescuentoCascadaCliente(clienteId As Integer) As Decimal
        ' Each discount is applied to what remains after the previous one. For 10, 5 and 0, f =
        ' 0.90 × 0.95 × 1.00 = 0.855, so the result is (1 − 0.855) × 100 = 14.5000.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT descuento1, descuento2, descuento3 FROM cat_clientes WHERE id=@c", cn)
                cmd.Parameters.AddWithValue("@c", clienteId)
                Using dr = cmd.ExecuteReader()
                    ' An unknown customer gives 0 rather than an error.
                    If Not dr.Read() Then Return 0D
                    Dim d1 = dr.GetDecimal(0), d2 = dr.GetDecimal(1), d3 = dr.GetDecimal(2)
                    Dim f = (1D - d1 / 100D) * (1D - d2 / 100D) * (1D - d3 / 100D)
                    ' The percentage is rounded to 4 decimals, the same scale used for the line
                    ' discount amounts.
                    Return Math.Round((1D - f) * 100D, 4)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Calcula descuento, impuesto y total de un renglon.</summary>
    Public Function CalcularDetalle(cn As NpgsqlConnection, tx As NpgsqlTransaction, linea As LineaVentaDTO) As DetalleVentaCalculado
        ' The result object starts with the input line attached, and every other field is filled
        ' from the catalog and the computations below.
        Dim d As New DetalleVentaCalculado With {.Linea = linea}
        Dim neto As Decimal
        Dim ids As Integer?()
        ' Impuestos del catalogo del articulo
        Using cmd As New NpgsqlCommand("SELECT codigo, descripcion, impuesto_id, impuesto2_id, impuesto3_id, impuesto4_id, impuesto5_id, costo_promedio FROM cat_articulos WHERE id=@a", cn)
            ' The command is enlisted in the caller's transaction so the article read shares it
            ' with the rest of the caller's work.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", linea.ArticuloId)
            Using dr = cmd.ExecuteReader()
                ' A missing article aborts the line, and with it the caller's surrounding work if
                ' the caller does not catch the exception.
                If Not dr.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & CStr(linea.ArticuloId))
                d.CodigoArticulo = dr.GetString(0)
                d.DescripcionArticulo = dr.GetString(1)
                d.ImpuestoId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2))
                d.Impuesto2Id = If(dr.IsDBNull(3), CType(Nothing, Integer?), dr.GetInt32(3))
                d.Impuesto3Id = If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4))
                d.Impuesto4Id = If(dr.IsDBNull(5), CType(Nothing, Integer?), dr.GetInt32(5))
                d.Impuesto5Id = If(dr.IsDBNull(6), CType(Nothing, Integer?), dr.GetInt32(6))
                ' A NULL average cost becomes 0 rather than leaving the unit cost empty.
                d.CostoUnitario = If(dr.IsDBNull(7), 0D, dr.GetDecimal(7))
            End Using
        End Using
        ' The gross amount is quantity times price, for example 3 × 12.50 = 37.50. An explicit
        ' discount amount wins even when it is 0. Otherwise the percentage applies: 10% of 37.50
        ' gives 3.75, and either way the result is rounded to 4 decimals.
        d.ImporteBruto = linea.Cantidad * linea.PrecioUnitario
        ' Descuento: explicito, si no por porcentaje
        d.DescuentoImporte = If(linea.DescuentoImporteExplicito IsNot Nothing _
            , Math.Round(CDec(linea.DescuentoImporteExplicito), 4) _
            , Math.Round(d.ImporteBruto * linea.DescuentoPct / 100D, 4))
        ' Impuestos 1..5 sobre (bruto - descuento); devuelve ademas el importe neto.
        ids = {d.ImpuestoId, d.Impuesto2Id, d.Impuesto3Id, d.Impuesto4Id, d.Impuesto5Id}
        ' Empty tax slots travel as Nothing in ids. The taxable base is gross minus discount,
        ' 33.75 in the example above. The results below are read from positions 0 to 4 in the same
        ' order as ids.
        Dim arr = CalcularImpuestosLinea(cn, tx, ids, d.ImporteBruto - d.DescuentoImporte, neto, False, 1D)
        d.ImporteNeto = neto
        d.ImpuestoImporte = arr(0).Importe
        d.Impuesto2Importe = arr(1).Importe
        d.Impuesto3Importe = arr(2).Importe
        d.Impuesto4Importe = arr(3).Importe
        d.Impuesto5Importe = arr(4).Importe
        ' Each slot's rate is kept next to its amount so the line can be shown or re-checked later
        ' without looking the taxes up again.
        d.ImpuestoTasa = arr(0).Tasa
        d.Impuesto2Tasa = arr(1).Tasa
        d.Impuesto3Tasa = arr(2).Tasa
        d.Impuesto4Tasa = arr(3).Tasa
        d.Impuesto5Tasa = arr(4).Tasa
        ' The line total adds the net amount returned through neto to the five tax amounts. For
        ' example, 33.75 net with 5.40 of tax gives 39.15.
        d.TotalLinea = d.ImporteNeto + SumaImpuestos(arr)
        Return d
    End Function

End Module

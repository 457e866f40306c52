Imports Npgsql

''' <summary>
''' Utilerias de integridad entre modulos.
'''
''' Aqui va lo que NO es logica de negocio de un modulo en particular, sino
''' el contrato entre varios: por ejemplo que un evento fiscal deja huella
''' en Fiscal. Mientras se depende de que cada funcion acuerde llamar la
''' huella, Integridad la verifica y la hace visible.
''' </summary>
Public Module IntegridadModulosPos

    ''' <summary>
    ''' Eventos de la tabla fis_movimientos_cfdi. La tabla por si sola no
    ''' validaba el valor, entonces un error de dedo queda grabado —y el que
    ''' lo omite, los omite en silencio—; por eso las constantes.
    ''' </summary>
    Public Const EventoTimbrado As String = "TIMBRADO"
    ''' <summary>
    ''' The queries below spell 'TIMBRADO' and 'CANCELADO' as literals, so changing a constant's
    ''' text also means changing those strings.
    ''' </summary>
    Public Const EventoCancelado As String = "CANCELADO"
    Public Const EventoEstatus As String = "CAMBIO_ESTATUS"

    ''' <summary>
    ''' Deja la huella de un evento fiscal. Corre dentro de la MISMA
    ''' transaccion del timbrado o la cancelacion del cfdi: si alguien deja
    ''' el PAC y esto falla, lo que se pierde es el error que se mostraba,
    ''' no la operacion.
    ''' Se llama donde un documento se da de baja o pasa a timbrado, y el que
    ''' no la lleva desaparece en silencio —que es justo lo que esta tabla
    ''' existe para evitar.
    '''
    ''' (El parametro se llama documentoId a proposito: si se llamara como la
    ''' columna, el nombre ganaria adentro de la consulta y el registro se
    ''' hablaria a si mismo.)
    ''' </summary>
    Public Sub RegistrarMovimientoFiscal(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            documentoId As Long, evento As String,
            Optional uuid As String = Nothing,
            Optional facturamaId As String = Nothing,
            Optional tipoComprobante As String = Nothing,
            Optional estatusResultante As String = Nothing,
            Optional total As Decimal? = Nothing,
            Optional motivo As String = Nothing,
            Optional uuidSustitucion As String = Nothing,
            Optional xml As String = Nothing,
            Optional usuarioId As Integer? = Nothing)

        ' Que un objeto cfdi no exista en la instalacion no debe tumbar el
        ' cobro —la cancelacion fiscal ya sabe sortearlo, y la huella tambien—.
        CompatibilidadPg.IntentarSinRomperTransaccion(tx, "histfiscal", Sub()
            Using cmX As New NpgsqlCommand("INSERT INTO fis_movimientos_cfdi (documento_id, evento, cfdi_uuid, cfdi_facturama_id, tipo_comprobante, estatus_resultante, total, motivo, uuid_sustitucion, cfdi_xml, usuario_id) " &
                "VALUES (@doc,@ev,@uuid,@facid,@tipo,@est,@tot,@mot,@sust,@xml,@usr)", cn)
                ' The insert must enlist in tx so the trail commits or rolls back together with
                ' the stamping or cancellation it records.
                cmX.Transaction = tx
                cmX.Parameters.AddWithValue("@doc", documentoId)
                ' The event is stored as given. The reports only recognise the exact texts of the
                ' constants above.
                cmX.Parameters.AddWithValue("@ev", evento)
                ' Empty strings become NULL just like Nothing. Since NULL never equals NULL, a
                ' cancellation without a uuid never matches a stamp in the lateral join.
                cmX.Parameters.AddWithValue("@uuid", If(String.IsNullOrEmpty(uuid), DBNull.Value, CType(uuid, Object)))
                cmX.Parameters.AddWithValue("@facid", If(String.IsNullOrEmpty(facturamaId), DBNull.Value, CType(facturamaId, Object)))
                cmX.Parameters.AddWithValue("@tipo", If(String.IsNullOrEmpty(tipoComprobante), DBNull.Value, CType(tipoComprobante, Object)))
                cmX.Parameters.AddWithValue("@est", If(String.IsNullOrEmpty(estatusResultante), DBNull.Value, CType(estatusResultante, Object)))
                ' Total and user keep a real 0; only a missing value becomes NULL.
                cmX.Parameters.AddWithValue("@tot", If(total.HasValue, CType(total.Value, Object), DBNull.Value))
                cmX.Parameters.AddWithValue("@mot", If(String.IsNullOrEmpty(motivo), DBNull.Value, CType(motivo, Object)))
                cmX.Parameters.AddWithValue("@sust", If(String.IsNullOrEmpty(uuidSustitucion), DBNull.Value, CType(uuidSustitucion, Object)))
                cmX.Parameters.AddWithValue("@xml", If(String.IsNullOrEmpty(xml), DBNull.Value, CType(xml, Object)))
                cmX.Parameters.AddWithValue("@usr", If(usuarioId.HasValue, CType(usuarioId.Value, Object), DBNull.Value))
                cmX.ExecuteNonQuery()
            End Using
        End Sub)
    End Sub

    ''' <summary>
    ''' Todo lo que el sistema le fue DICIENDO al SAT: las cancelaciones, que
    ''' son las peticiones que ya salieron y no hay marcha atras. Toma los
    ''' EVENTOS de cancelacion, no la foto del documento.
    ''' </summary>
    Public Function ObtenerCancelacionesCfdi(desde As Date, hasta As Date,
            sucursalId As Integer?, filtro As String) As DataTable

        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            ' One row per CANCELADO event, so a document cancelled twice shows twice. tipo_cfdi
            ' takes the event's own type first, then the stamp's, then the TipoDeComprobante
            ' attribute from the stamp's XML before the event's. Total takes the stamp's, then the
            ' event's, then the document's. If a uuid was stamped more than once, the earliest
            ' stamp by id is used.
            cn.Open()
            ' --- Los datos salen del MISMO evento (m); los que faltan --------
            '    para un XML viejo, de la huella del timbre de ESE uuid. Se
            '    filtra por el uuid de la cancelacion MISMA, no por el vigente:
            '    entre lo que se cancelo y hoy el documento pudo sustituirse y
            '    su vigente ya es otro.
            Dim sql = "SELECT m.fecha, d.id documento_id, " & FolioDocumento.FragmentoSql("d") & " folio, td.nombre documento, s.nombre sucursal," & vbCrLf &
                "       COALESCE(c.nombre,'Publico en general') cliente, COALESCE(m.cfdi_uuid,'') uuid," & vbCrLf &
                "       CASE COALESCE(NULLIF(m.tipo_comprobante,''), NULLIF(t.tipo_comprobante,''), substring(COALESCE(t.cfdi_xml, m.cfdi_xml) from 'TipoDeComprobante=""([A-Z])""')) WHEN 'I' THEN 'Ingreso' WHEN 'E' THEN 'Egreso' WHEN 'P' THEN 'Pago' WHEN 'T' THEN 'Traslado' ELSE '' END tipo_cfdi," & vbCrLf &
                "       COALESCE(t.total, m.total, d.total) total," & vbCrLf &
                "       COALESCE(m.motivo,'') motivo," & vbCrLf &
                "       CASE m.motivo WHEN '01' THEN 'Con relacion (sustituido)' WHEN '02' THEN 'Sin relacion' WHEN '03' THEN 'No se llevo a cabo' WHEN '04' THEN 'Global' ELSE '' END motivo_texto," & vbCrLf &
                "       COALESCE(m.uuid_sustitucion,'') uuid_sustitucion," & vbCrLf &
                "       COALESCE(d.cfdi_uuid,'') uuid_vigente, COALESCE(d.cfdi_estatus,'') estado_actual," & vbCrLf &
                "       COALESCE(u.nombre,'') usuario," & vbCrLf &
                "       t.fecha fecha_timbrado" & vbCrLf &
                "FROM fis_movimientos_cfdi m" & vbCrLf &
                "INNER JOIN ven_documentos d ON d.id = m.documento_id" & vbCrLf &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbCrLf &
                "LEFT JOIN sis_usuarios u ON u.id = m.usuario_id" & vbCrLf &
                "LEFT JOIN LATERAL (SELECT x.fecha, x.total, x.tipo_comprobante, x.cfdi_xml FROM fis_movimientos_cfdi x WHERE x.documento_id = m.documento_id AND x.cfdi_uuid = m.cfdi_uuid AND x.evento = 'TIMBRADO' ORDER BY x.id LIMIT 1) t ON TRUE" & vbCrLf &
                "WHERE m.evento = 'CANCELADO' AND m.fecha >= @desde AND m.fecha < (@hasta + INTERVAL '1 DAY')"
            ' A branch id of 0 or less means all branches, the same as no value.
            If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then sql &= " AND d.sucursal_id=@s"
            ' Matched as a case-insensitive substring, and a % or _ typed in the filter acts as a
            ' LIKE wildcard. A NULL uuid fails its own test, so such rows match only through
            ' another field.
            If Not String.IsNullOrWhiteSpace(filtro) Then sql &= " AND (m.cfdi_uuid ILIKE @f OR COALESCE(m.uuid_sustitucion,'') ILIKE @f OR COALESCE(c.nombre,'') ILIKE @f OR " & FolioDocumento.FragmentoSql("d") & " ILIKE @f OR COALESCE(u.nombre,'') ILIKE @f)"
            ' The company filter is appended after the optional conditions. Any new condition must
            ' also go before ORDER BY.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            sql &= " ORDER BY m.fecha DESC, m.id DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Only the date part is sent, and the query adds one day to hasta, so whole days
                ' are included. With desde equal to hasta, the range covers that full day,
                ' midnight to midnight.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId.Value)
                If Not String.IsNullOrWhiteSpace(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Historial fiscal de UN documento: todos sus eventos, en orden. Es la
    ''' vista de un comprobante (lo que le ha pasado ante el SAT). El XML no se
    ''' trae completo (pesa); solo se avisa si tiene.
    ''' </summary>
    Public Function ObtenerHistorialFiscal(documentoId As Long) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Events with the same timestamp keep insertion order through m.id. Total stays NULL
            ' rather than 0 when it wasn't recorded.
            Using da As New NpgsqlDataAdapter(
                "SELECT m.fecha, m.evento, COALESCE(m.cfdi_uuid,'') uuid, COALESCE(m.tipo_comprobante,'') tipo," & vbCrLf &
                "       COALESCE(m.estatus_resultante,'') estatus, m.total, COALESCE(m.motivo,'') motivo," & vbCrLf &
                "       COALESCE(m.uuid_sustitucion,'') uuid_sustitucion, COALESCE(u.nombre,'') usuario," & vbCrLf &
                "       CASE WHEN m.cfdi_xml IS NULL THEN 'no' ELSE 'si' END tiene_xml" & vbCrLf &
                "FROM fis_movimientos_cfdi m LEFT JOIN sis_usuarios u ON u.id = m.usuario_id" & vbCrLf &
                "WHERE m.documento_id=@id ORDER BY m.fecha, m.id", cn)
                ' A document with no events gives an empty table, not an error.
                da.SelectCommand.Parameters.AddWithValue("@id", documentoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Que tanto cuadra el sistema. Un documento que acuerda moverse por un
    ''' modulo y no lo hace es efectivo o historial que se sostiene sin
    ''' contraparte; y un documento timbrado sin historial fiscal significa
    ''' que el modulo Fiscal no tiene ni idea de que existe.
    '''
    ''' OJO con los cobros de caja: solo se exige movimiento cuando hay un
    ''' COBRO consumado (importe positivo). Un documento con pendiente de cobro
    ''' genera venta+movimiento al registrarse —solo el saldo se pospone, y el
    ''' saldo no es una operacion—.
    '''
    ''' No encuentra documentos perdidos, sino documentos con VARIACION: hay
    ''' ventas de efectivo legitimas que nunca pasan por el banco, asi que
    ''' false positives hay siempre y no se pueden callar del todo.
    ''' </summary>
    Public Function Verificar(desde As Date, hasta As Date) As DataTable
        ' Every block is independent and joined with UNION ALL, so one document can show up under
        ' several modules. Cancelled documents are skipped everywhere except FISCAL, which checks
        ' any document carrying a uuid.
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' --- Las categorias -----------------------------------------
            '    (modulo, documento, tipo corto, folio, fecha, total, hallazgo)
            Dim sql = "
SELECT 'INVENTARIO' modulo, d.id documento_id, t.codigo tipo,
       " & FolioDocumento.FragmentoSql("d") & " folio,
       d.fecha, d.total, 'declara afectar inventario y no tiene movimientos en el kardex' hallazgo
FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE t.afecta_inventario=true AND d.estatus <> 'CANCELADO'
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
  AND EXISTS (SELECT 1 FROM ven_documentos_detalle dd WHERE dd.documento_id = d.id)
  AND NOT EXISTS (SELECT 1 FROM inv_movimientos_inventario im WHERE im.documento_id = d.id)

UNION ALL
SELECT 'CXC', d.id, t.codigo,
       " & FolioDocumento.FragmentoSql("d") & ",
       d.fecha, d.total, 'declara afectar CxC y no aparece en cxc_movimientos'
FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE t.afecta_cxc_cxp=true AND d.cliente_id IS NOT NULL AND d.estatus <> 'CANCELADO' AND d.total >= 0
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
  AND NOT EXISTS (SELECT 1 FROM cxc_movimientos m WHERE m.documento_id = d.id)

UNION ALL
SELECT 'CXP', d.id, t.codigo,
       " & FolioDocumento.FragmentoSql("d") & ",
       d.fecha, d.total, 'declara afectar CxP y no aparece en cxp_movimientos'
FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE t.afecta_cxc_cxp=true AND d.proveedor_id IS NOT NULL AND d.estatus <> 'CANCELADO' AND d.total >= 0
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
  AND NOT EXISTS (SELECT 1 FROM cxp_movimientos m WHERE m.documento_id = d.id)

UNION ALL
SELECT 'CAJA', d.id, t.codigo,
       " & FolioDocumento.FragmentoSql("d") & ",
       d.fecha, d.total, 'cobro en EFECTIVO sin movimiento de caja'
FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE t.afecta_caja=true AND d.caja_sesion_id IS NOT NULL AND d.estatus <> 'CANCELADO'
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
  AND EXISTS (SELECT 1 FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id
               WHERE dp.documento_id = d.id AND fp.codigo = 'EFE' AND dp.importe > 0)
  AND NOT EXISTS (SELECT 1 FROM ven_caja_movimientos cm WHERE cm.documento_id = d.id)

UNION ALL
SELECT 'BANCO', d.id, t.codigo,
       " & FolioDocumento.FragmentoSql("d") & ",
       d.fecha, d.total, 'cobro con tarjeta o transferencia sin movimiento en el banco'
FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE d.estatus <> 'CANCELADO' AND (t.afecta_caja = true OR t.afecta_cxc_cxp = true)
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
  AND EXISTS (SELECT 1 FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id
               WHERE dp.documento_id = d.id AND fp.codigo <> 'EFE' AND fp.codigo <> 'VAL' AND fp.es_credito = false AND dp.importe > 0)
  AND NOT EXISTS (SELECT 1 FROM tes_movimientos_tesoreria tm WHERE tm.documento_id = d.id)

UNION ALL
SELECT 'FISCAL', d.id, t.codigo,
       " & FolioDocumento.FragmentoSql("d") & ",
       d.fecha, d.total, 'tiene UUID y no tiene historial fiscal'
FROM ven_documentos d
INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
WHERE d.cfdi_uuid IS NOT NULL AND d.cfdi_uuid <> ''
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
  AND NOT EXISTS (SELECT 1 FROM fis_movimientos_cfdi m WHERE m.documento_id = d.id)

ORDER BY modulo, documento_id"
            ' INVENTARIO only flags documents with detail lines. CXC and CXP skip negative totals
            ' and split by whether cliente_id or proveedor_id is set, so a document with both is
            ' checked in both. CAJA needs a till session and a positive EFE payment, so a document
            ' with only a pending balance is never flagged. BANCO takes positive payments in any
            ' non-credit form other than EFE or VAL. FISCAL is satisfied by any event at all, not
            ' only a stamp.
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Para dar contexto a los hallazgos: cuántos movimientos y cuántos
    ''' VIENEN SIN DOCUMENTO en el periodo, por módulo. Esos sí son fugas
    ''' reales; los que tienen documento son los que Verificar cuestiona.
    ''' </summary>
    Public Function ResumenPorModulo(desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = "
SELECT 'Inventario' modulo, 'inv_movimientos_inventario' tabla,
       (SELECT COUNT(*) FROM inv_movimientos_inventario WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')) movimientos,
       (SELECT COUNT(*) FROM inv_movimientos_inventario WHERE documento_id IS NULL AND fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')) sin_documento
UNION ALL SELECT 'Cuentas por cobrar', 'cxc_movimientos',
       (SELECT COUNT(*) FROM cxc_movimientos WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')),
       (SELECT COUNT(*) FROM cxc_movimientos WHERE documento_id IS NULL AND fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY'))
UNION ALL SELECT 'Cuentas por pagar', 'cxp_movimientos',
       (SELECT COUNT(*) FROM cxp_movimientos WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')),
       (SELECT COUNT(*) FROM cxp_movimientos WHERE documento_id IS NULL AND fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY'))
UNION ALL SELECT 'Caja', 'ven_caja_movimientos',
       (SELECT COUNT(*) FROM ven_caja_movimientos WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')),
       (SELECT COUNT(*) FROM ven_caja_movimientos WHERE documento_id IS NULL AND fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY'))
UNION ALL SELECT 'Tesoreria', 'tes_movimientos_tesoreria',
       (SELECT COUNT(*) FROM tes_movimientos_tesoreria WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')),
       (SELECT COUNT(*) FROM tes_movimientos_tesoreria WHERE documento_id IS NULL AND fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY'))
UNION ALL SELECT 'Fiscal', 'fis_movimientos_cfdi',
       (SELECT COUNT(*) FROM fis_movimientos_cfdi WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')), 0"
            ' Fiscal's second column is a constant 0, not a count; RegistrarMovimientoFiscal takes
            ' documentoId as a non-nullable Long. The movimientos count includes sin_documento, so
            ' 120 movements with 5 unlinked means 115 are tied to a document.
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module

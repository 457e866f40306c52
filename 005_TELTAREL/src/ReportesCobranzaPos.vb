' Builds the collection reports for either customers or suppliers and returns each one as a
' DataTable. The FamiliaCobranza value chooses the module condition, the entity column, the joined
' catalog and the two document-type codes, through the private helpers. Every public report opens
' its own connection and builds one SQL statement. It adds the entity filter only when an id is
' given, then the company filter and the ordering, then binds the matching parameters and fills
' the table. ObtenerDetalleAplicacionAnticipo drills into one row of ObtenerAplicacionAnticipos,
' using that row's id.
Imports Npgsql

'Reportes de la línea de cobranza del POS (clientes o proveedores, según familia).
Module ReportesCobranzaPos

    ''' <summary>
    ''' Only ObtenerMovimientosCobranza uses this. Any familia other than Proveedor falls to the CXC
    ''' branch, and the same split applies in every helper below.
    ''' </summary>
    Private Function FiltroModulo(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "td.modulo_codigo='CXP'", "td.modulo_codigo='CXC'")
    End Function

    Private Function ColumnaEntidad(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "d.proveedor_id", "d.cliente_id")
    End Function

    ''' <summary>
    ''' A LEFT JOIN keeps documents that have no entity. The alias e feeds the
    ''' COALESCE(e.nombre,'(sin nombre)') columns in each report.
    ''' </summary>
    Private Function JoinEntidad(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor,
                  "LEFT JOIN cat_proveedores e ON e.id = d.proveedor_id",
                  "LEFT JOIN cat_clientes e ON e.id = d.cliente_id")
    End Function

    Private Function CodigoCobroPago(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "AS0101", "DE0101")
    End Function

    Private Function CodigoAnticipo(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "AS0102", "DE0102")
    End Function

    'Documentos de cobro/pago por entidad (cliente/proveedor), con cobrado y saldo actual.
    Public Function ObtenerCobranzaPorEntidad(familia As FamiliaCobranza, desde As DateTime, hasta As DateTime, entidadId As Integer?) As DataTable
        Dim col = ColumnaEntidad(familia)
        ' This is left unqualified because the saldo_actual subquery puts it after "d2.", where it
        ' is correlated with the outer d column.
        Dim colSaldo = If(familia = FamiliaCobranza.Proveedor, "proveedor_id", "cliente_id")
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' saldo_actual adds up the balance of every open CARGO document of the same entity. It
            ' ignores the date range and the company filter, so it is the current balance, not the
            ' balance for the period. When the entity column is NULL, the comparison matches
            ' nothing and COALESCE gives 0. The upper bound "< @hasta + 1 day" takes in the whole
            ' last day.
            Dim sql = "SELECT COALESCE(e.nombre,'(sin nombre)') entidad, COUNT(*) documentos, SUM(d.total) cobrado," & Environment.NewLine &
                "       (SELECT COALESCE(SUM(d2.saldo),0) FROM ven_documentos d2" & Environment.NewLine &
                "          INNER JOIN ven_tipos_documento td2 ON td2.id = d2.tipo_documento_id" & Environment.NewLine &
                "         WHERE d2." & colSaldo & " = " & col & " AND td2.afecta_cxc_cxp=true AND td2.naturaleza='CARGO'" & Environment.NewLine &
                "           AND d2.estatus='ABIERTO') saldo_actual" & Environment.NewLine &
                "FROM ven_documentos d" & Environment.NewLine &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & Environment.NewLine &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & Environment.NewLine &
                JoinEntidad(familia) & Environment.NewLine &
                "WHERE td.codigo IN (@cobro, @anticipo) AND d.estatus <> 'CANCELADO'" & Environment.NewLine &
                "  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' This is appended before the company fragment and GROUP BY, so it stays inside the
            ' WHERE clause.
            If entidadId.HasValue Then sql &= " AND " & col & " = @ent"
            ' Whatever FragmentoFiltroEmpresa returns lands at the end of the WHERE clause.
            ' Grouping by the entity column merges all documents without an entity into one '(sin
            ' nombre)' row, and the largest totals come first.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) &
                " GROUP BY " & col & ", e.nombre ORDER BY cobrado DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@cobro", CodigoCobroPago(familia))
                da.SelectCommand.Parameters.AddWithValue("@anticipo", CodigoAnticipo(familia))
                ' .Date drops the time. For example, hasta at 15:30 becomes midnight, and adding
                ' one day in SQL then includes every timestamp on that day.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                ' @ent is bound only when the SQL contains it, so both checks on entidadId must
                ' stay in step.
                If entidadId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@ent", entidadId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    'Consecutivo de los documentos de cobro/pago (detalle por folio).
    Public Function ObtenerConsecutivoCobranza(familia As FamiliaCobranza, desde As DateTime, hasta As DateTime, entidadId As Integer?) As DataTable
        Dim col = ColumnaEntidad(familia)
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' This report has no estatus filter, so cancelled documents are listed and shown
            ' through the estatus column. formas_pago joins the distinct payment-method names in
            ' alphabetical order, and gives '' when the document has no payment rows.
            Dim sql = "SELECT d.id, td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio," & Environment.NewLine &
                "       d.fecha, COALESCE(e.nombre,'(sin nombre)') entidad, d.total," & Environment.NewLine &
                "       COALESCE((SELECT string_agg(DISTINCT fp.nombre::text, ', ' ORDER BY fp.nombre::text)" & Environment.NewLine &
                "                 FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id" & Environment.NewLine &
                "                WHERE dp.documento_id = d.id), '') formas_pago," & Environment.NewLine &
                "       COALESCE(u.nombre,'') capturo, s.nombre sucursal, d.estatus" & Environment.NewLine &
                "FROM ven_documentos d" & Environment.NewLine &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & Environment.NewLine &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & Environment.NewLine &
                "LEFT JOIN sis_usuarios u ON u.id = d.usuario_id" & Environment.NewLine &
                JoinEntidad(familia) & Environment.NewLine &
                "WHERE td.codigo IN (@cobro, @anticipo)" & Environment.NewLine &
                "  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            If entidadId.HasValue Then sql &= " AND " & col & " = @ent"
            ' Rows follow the chronological, folio-level order of the consecutive listing.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY d.fecha, d.folio"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@cobro", CodigoCobroPago(familia))
                da.SelectCommand.Parameters.AddWithValue("@anticipo", CodigoAnticipo(familia))
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If entidadId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@ent", entidadId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    'Movimientos del modulo y sus anticipos (facturas, notas, anticipos del propio modulo).
    Public Function ObtenerMovimientosCobranza(familia As FamiliaCobranza, desde As DateTime, hasta As DateTime, entidadId As Integer?) As DataTable
        Dim col = ColumnaEntidad(familia)
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' efecto signs each amount: CARGO counts +total and anything else counts -total. For
            ' example, a 500 CARGO and a 200 ABONO give cargo 500 and abono 200, with efecto +500
            ' and -200, which sum to 300. In WHERE, a row qualifies through its module or by
            ' having the entity column set. The outer afecta_cxc_cxp condition still applies to
            ' both branches.
            Dim sql = "SELECT d.id, d.fecha, td.nombre tipo, td.naturaleza," & Environment.NewLine &
                "       " & FolioDocumento.FragmentoSql("d") & " folio," & Environment.NewLine &
                "       COALESCE(e.nombre,'(sin nombre)') entidad," & Environment.NewLine &
                "       CASE WHEN td.naturaleza='CARGO' THEN d.total ELSE 0 END cargo," & Environment.NewLine &
                "       CASE WHEN td.naturaleza='ABONO' THEN d.total ELSE 0 END abono," & Environment.NewLine &
                "       CASE WHEN td.naturaleza='CARGO' THEN d.total ELSE -d.total END efecto," & Environment.NewLine &
                "       d.saldo, d.estatus, COALESCE(d.observaciones,'') observaciones, s.nombre sucursal" & Environment.NewLine &
                "FROM ven_documentos d" & Environment.NewLine &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & Environment.NewLine &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & Environment.NewLine &
                JoinEntidad(familia) & Environment.NewLine &
                "WHERE (" & FiltroModulo(familia) & " OR (td.afecta_cxc_cxp=true AND " & col & " IS NOT NULL))" & Environment.NewLine &
                "  AND td.afecta_cxc_cxp=true AND d.estatus <> 'CANCELADO'" & Environment.NewLine &
                "  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            If entidadId.HasValue Then sql &= " AND " & col & " = @ent"
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY d.fecha, d.id"
            ' This query does not use @cobro or @anticipo, so only the dates and the optional
            ' entity are bound.
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If entidadId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@ent", entidadId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    'Anticipos (pagos a cuenta): importe recibido, saldo no aplicado, versus lo aplicado.
    Public Function ObtenerAplicacionAnticipos(familia As FamiliaCobranza, desde As DateTime, hasta As DateTime, entidadId As Integer?) As DataTable
        Dim col = ColumnaEntidad(familia)
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' aplicado and documentos_aplicados are both computed over the
            ' cob_documentos_aplicaciones rows whose documento_pago_id is this document.
            ' disponible is read from the stored saldo, not derived from recibido minus aplicado.
            ' Casting @anticipo to citext makes the code comparison case-insensitive.
            Dim sql = "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & " folio," & Environment.NewLine &
                "       d.fecha, COALESCE(e.nombre,'(sin nombre)') entidad, d.total recibido," & Environment.NewLine &
                "       COALESCE((SELECT SUM(ap.importe_aplicado) FROM cob_documentos_aplicaciones ap WHERE ap.documento_pago_id = d.id),0) aplicado," & Environment.NewLine &
                "       d.saldo disponible," & Environment.NewLine &
                "       COALESCE((SELECT COUNT(*) FROM cob_documentos_aplicaciones ap WHERE ap.documento_pago_id = d.id),0) documentos_aplicados," & Environment.NewLine &
                "       d.estatus, COALESCE(d.observaciones,'') observaciones, s.nombre sucursal" & Environment.NewLine &
                "FROM ven_documentos d" & Environment.NewLine &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & Environment.NewLine &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & Environment.NewLine &
                JoinEntidad(familia) & Environment.NewLine &
                "WHERE td.codigo = @anticipo::citext AND d.estatus <> 'CANCELADO'" & Environment.NewLine &
                "  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            If entidadId.HasValue Then sql &= " AND " & col & " = @ent"
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY d.fecha, d.folio"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Only the anticipo code is bound here, matching the single td.codigo condition.
                da.SelectCommand.Parameters.AddWithValue("@anticipo", CodigoAnticipo(familia))
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If entidadId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@ent", entidadId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    'Documentos a los que se ha aplicado un anticipo.
    Public Function ObtenerDetalleAplicacionAnticipo(anticipoId As Long) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Each row is one application of the prepayment to a charge document, found through
            ' documento_cargo_id and ordered by application date. There is no date or company
            ' filter, because the prepayment id alone fixes the set.
            Using da As New NpgsqlDataAdapter(
                "SELECT ap.fecha, td.nombre tipo," & Environment.NewLine &
                "       " & FolioDocumento.FragmentoSql("d") & " folio," & Environment.NewLine &
                "       ap.importe_aplicado importe, d.total total_documento, d.saldo saldo_documento, d.estatus," & Environment.NewLine &
                "       COALESCE(u.nombre,'') aplico" & Environment.NewLine &
                "FROM cob_documentos_aplicaciones ap" & Environment.NewLine &
                "INNER JOIN ven_documentos d ON d.id = ap.documento_cargo_id" & Environment.NewLine &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & Environment.NewLine &
                "LEFT JOIN sis_usuarios u ON u.id = ap.usuario_id" & Environment.NewLine &
                "WHERE ap.documento_pago_id = @id" & Environment.NewLine &
                "ORDER BY ap.fecha", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", anticipoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module

' Builds the on-screen and PDF breakdown of a cash-register shift close (corte), identified by the
' caja session id. Obtener runs six queries on one open connection, each binding that id as @s
' through Llenar. It checks the branch permission from the header row and returns every table as
' JSON in a CorteDetalleDTO. ObtenerHoja calls Obtener first, which also enforces the not-found
' and branch checks, then rereads the header JSON for the opening fund and cash figures. It then
' runs its own summary queries and closes most tables with a Total row from AgregarTotal.
' TextoPagoDiverso, CategoriaGasto and NotaGasto strip the leading amount from a movement's
' concepto with the same pattern and turn it into display text, while EsTurnoCerradoDelUsuario is
' a single standalone yes/no query.
Imports Npgsql

''' <summary>
''' Desglose del corte de caja en pantalla: lo mismo que sale en el
''' ticket de corte, pero por bloques, con las notas que componen cada
''' forma de pago, tipo de cobro o concepto.
'''
''' Reune, por bloque, la cabecera, las ventas (con su detalle), los
''' movimientos de caja, las cuentas (credito, separadas en CxC y CxP),
''' las autorizaciones y las mermas del turno.
'''
''' Reglas reflejadas aqui:
'''   * Devoluciones (genero DEVOLUCION) se RESTAN de las ventas en la hoja.
'''   * Los egresos de caja cuentan como pagos, salvo los que regresan
'''     (devolucion en efectivo, cancelacion, reverso de cobro).
''' </summary>
Public Module CorteDetallePos

    ''' <summary>Detalle del corte, serializable.</summary>
    Public Function Obtener(cajaSesionId As Long) As CorteDetalleDTO
        ' The DTO is only filled at the end, so any query that throws leaves the caller with an
        ' exception and no partial result.
        Dim d As New CorteDetalleDTO
        ' Every query of the detail shares this one connection, which the Using block closes
        ' before the function returns.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' ---- Cabecera ----
            ' Se incluyen ids (sucursal_id, usuario_apertura_id) que se usan
            ' internamente para validar permisos y que se REMUEVEN antes de
            ' serializar, para que el cabecero no los exponga al cliente.
            Dim tCab = Llenar(cn, "SELECT ses.id, s.nombre AS sucursal, COALESCE(c.descripcion,'') AS caja, " &
                "ses.fecha_apertura, ses.fecha_cierre, ua.nombre AS cajero_apertura, " &
                "COALESCE(uc.nombre,'') AS cajero_cierre, ses.fondo_inicial, ses.efectivo_esperado, " &
                "ses.efectivo_contado, ses.diferencia, ses.sucursal_id, ses.usuario_apertura_id " &
                "FROM ven_caja_sesiones ses " &
                "INNER JOIN sis_sucursales s ON s.id = ses.sucursal_id " &
                "LEFT JOIN cat_cajas c ON c.id = ses.caja_id " &
                "INNER JOIN sis_usuarios ua ON ua.id = ses.usuario_apertura_id " &
                "LEFT JOIN sis_usuarios uc ON uc.id = ses.usuario_cierre_id " &
                "WHERE ses.id=@s" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", False), cajaSesionId)
            ' Zero rows means either the id does not exist or the company condition appended to
            ' the WHERE on s.empresa_id left it out; both stop here before any other query runs.
            If tCab.Rows.Count = 0 Then
                Throw New InvalidOperationException("No se encontro el corte " & cajaSesionId & ".")
            End If
            ' The branch id has to be read before the column is removed below, because after
            ' Remove the row no longer has it.
            Dim sucId As Integer = Convert.ToInt32(tCab.Rows(0)("sucursal_id"))
            ' Users with access to every branch skip the list check; everyone else needs this
            ' branch in their permitted set.
            If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(sucId) Then
                Throw New InvalidOperationException("Ese corte es de una sucursal que no tienes asignada.")
            End If
            Dim usuarioAperturaId As Integer = Convert.ToInt32(tCab.Rows(0)("usuario_apertura_id"))
            ' Dropping the two id columns keeps them out of the Cabecera JSON, so ObtenerHoja,
            ' which parses that JSON back, cannot count on them either.
            tCab.Columns.Remove("sucursal_id")
            tCab.Columns.Remove("usuario_apertura_id")

            ' The folio fragment is built for the alias d, so each query that splices it names
            ' ven_documentos as d, including the subquery in the authorizations query. The sales
            ' query that follows lists VENTA and DEVOLUCION documents, cancelled ones included,
            ' with supplier documents left out; forma_pago joins the payment names in payment
            ' order, so two payments named A and B give "A + B", and no payments give an empty
            ' string.
            Dim fol = FolioDocumento.FragmentoSql("d")
            ' ---- Ventas y devoluciones del turno ----
            Dim tVentas = Llenar(cn, "SELECT d.id, d.fecha, " & fol & " AS folio, t.nombre AS tipo, " &
                "COALESCE(cl.nombre,'Publico en general') AS cliente, COALESCE(su.nombre,'') AS surtidor, " &
                "d.total AS importe, " &
                "COALESCE((SELECT string_agg(fp.nombre, ' + ' ORDER BY dp.id) " &
                "FROM ven_documentos_pagos dp JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                "WHERE dp.documento_id = d.id),'') AS forma_pago, " &
                "COALESCE(d.estatus,'') AS estatus " &
                "FROM ven_documentos d " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
                "LEFT JOIN cat_surtidores su ON su.id = d.surtidor_id " &
                "WHERE d.caja_sesion_id=@s AND d.proveedor_id IS NULL AND t.genero IN ('VENTA','DEVOLUCION') " &
                "ORDER BY d.fecha, d.id", cajaSesionId)

            ' ---- Movimientos de caja (gastos ya etiquetados con su categoria) ----
            Dim tMov = Llenar(cn, "SELECT m.fecha, " &
                "CASE WHEN m.tipo_movimiento='RETIRO' AND EXISTS (SELECT 1 FROM nom_prestamos p " &
                "WHERE p.caja_movimiento_id = m.id) THEN 'PRESTAMO_EMPLEADO' " &
                "WHEN m.tipo_movimiento='RETIRO' AND m.concepto_gasto_id IS NOT NULL THEN 'GASTO_CAJA' " &
                "ELSE m.tipo_movimiento END AS movimiento, m.naturaleza, m.importe, " &
                "COALESCE(m.concepto,'') AS concepto, COALESCE(u.nombre,'') AS usuario, " &
                "COALESCE(m.estatus,'VIGENTE') AS estatus, COALESCE(cg.nombre,'') AS concepto_gasto " &
                "FROM ven_caja_movimientos m LEFT JOIN sis_usuarios u ON u.id = m.usuario_id " &
                "LEFT JOIN cat_conceptos_gasto cg ON cg.id = m.concepto_gasto_id " &
                "WHERE m.caja_sesion_id=@s AND m.tipo_movimiento<>'FONDO_INICIAL' ORDER BY m.fecha, m.id", cajaSesionId)
            ' Movement types come from the query: a RETIRO linked to a loan becomes
            ' PRESTAMO_EMPLEADO first, so it wins over a gasto concept. Only a RETIRO with a gasto
            ' concept becomes GASTO_CAJA, FONDO_INICIAL is excluded, and cancelled movements stay
            ' listed with their estatus.
            For Each f As DataRow In tMov.Rows
                If Convert.ToString(f("movimiento")) = "GASTO_CAJA" Then
                    ' The category comes only from the catalog name; for example, catalog "renta"
                    ' gives "Gasto: RENTA", and no catalog name gives "Gasto: SIN CONCEPTO".
                    f("movimiento") = "Gasto: " & CategoriaGasto(Convert.ToString(f("concepto_gasto")), Convert.ToString(f("concepto")))
                    ' The concepto is replaced by the cashier's note. For example, "Gasto
                    ' $1,250.00 Renta local" with catalog "Renta local" strips to "Renta local",
                    ' which matches the catalog ignoring case, so the note is empty.
                    f("concepto") = NotaGasto(Convert.ToString(f("concepto_gasto")), Convert.ToString(f("concepto")))
                Else
                    ' Every other type gets the same display label the printed corte ticket uses,
                    ' written over the code in the same column.
                    f("movimiento") = TicketServerPos.EtiquetaMovimientoCorte(Convert.ToString(f("movimiento")))
                End If
            Next
            ' concepto_gasto was only needed for the relabelling above, so it is dropped before
            ' serializing.
            tMov.Columns.Remove("concepto_gasto")

            ' ---- Cuentas (credito) — CxC y CxP por separado ----
            Dim tCta = Llenar(cn, "SELECT x.cuenta, x.fecha, x.folio, x.movimiento, x.contraparte, " &
                "x.importe, x.forma_pago, x.estatus FROM (" &
                "SELECT CASE WHEN d.proveedor_id IS NOT NULL THEN 'CxP' ELSE 'CxC' END AS cuenta, d.fecha, " &
                fol & " AS folio, 'Credito: ' || t.nombre AS movimiento, " &
                "COALESCE(cl.nombre, pr.nombre, '') AS contraparte, dp.importe, fp.nombre AS forma_pago, " &
                "COALESCE(d.estatus,'') AS estatus, d.id " &
                "FROM ven_documentos d " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                "JOIN ven_documentos_pagos dp ON dp.documento_id = d.id " &
                "JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id AND fp.codigo = 'CRED' " &
                "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
                "LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id " &
                "WHERE d.caja_sesion_id=@s AND t.genero IN ('VENTA','COMPRA') " &
                "UNION ALL " &
                "SELECT CASE WHEN t.genero='PAGO' OR d.proveedor_id IS NOT NULL THEN 'CxP' ELSE 'CxC' END, d.fecha, " &
                fol & ", t.nombre, COALESCE(cl.nombre, pr.nombre, ''), d.total, " &
                "COALESCE((SELECT string_agg(fp2.nombre, ' + ' ORDER BY dp2.id) FROM ven_documentos_pagos dp2 " &
                "JOIN cat_formas_pago fp2 ON fp2.id = dp2.forma_pago_id WHERE dp2.documento_id = d.id),''), " &
                "COALESCE(d.estatus,''), d.id " &
                "FROM ven_documentos d " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
                "LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id " &
                "WHERE d.caja_sesion_id=@s AND t.genero IN ('COBRANZA','PAGO') " &
                ") x ORDER BY x.fecha, x.id", cajaSesionId)

            ' ---- Autorizaciones del turno ----
            Dim tAut = Llenar(cn, "SELECT v.fecha, v.resultado, COALESCE(v.operacion,'') AS operacion, " &
                "COALESCE(us.nombre,'') AS solicito, COALESCE(ua.nombre,'') AS autorizo, " &
                "COALESCE((SELECT " & fol & " FROM ven_documentos d WHERE d.id = v.documento_id),'') AS documento, " &
                "COALESCE(v.valor_original,'') AS valor_original, COALESCE(v.valor_nuevo,'') AS valor_nuevo, " &
                "COALESCE(v.detalle,'') AS detalle " &
                "FROM v_autorizaciones_pos v " &
                "LEFT JOIN sis_usuarios us ON us.id = v.solicito_id " &
                "LEFT JOIN sis_usuarios ua ON ua.id = v.autorizo_id " &
                "WHERE v.turno_id = @s ORDER BY v.fecha", cajaSesionId)

            ' ---- Mermas (renglones de merma del turno, o dados por el cajero
            '      que lo abrio en la misma sucursal, entre apertura y cierre) ----
            Dim tMer = Llenar(cn, "SELECT d.fecha, " & fol & " AS folio, dd.codigo_articulo AS codigo, " &
                "dd.descripcion_articulo AS articulo, dd.cantidad, dd.total_linea AS importe, " &
                "COALESCE(al.nombre,'') AS almacen, COALESCE(u.nombre,'') AS registro, " &
                "COALESCE(d.observaciones,'') AS motivo " &
                "FROM ven_documentos d " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                "AND t.codigo IN (" & String.Join(",", MovimientosPorOmisionPos.CodigosMerma(cn).Select(Function(c) "'" & c.Replace("'", "''") & "'")) & ") " &
                "JOIN ven_documentos_detalle dd ON dd.documento_id = d.id " &
                "LEFT JOIN cat_almacenes al ON al.id = dd.almacen_id " &
                "LEFT JOIN sis_usuarios u ON u.id = d.usuario_id " &
                "JOIN ven_caja_sesiones ses ON ses.id = @s " &
                "WHERE COALESCE(d.estatus,'') <> 'CANCELADO' AND (d.caja_sesion_id = ses.id OR " &
                "  (d.sucursal_id = ses.sucursal_id AND d.usuario_id = ses.usuario_apertura_id " &
                "   AND d.fecha >= ses.fecha_apertura AND d.fecha <= COALESCE(ses.fecha_cierre, CURRENT_TIMESTAMP))) " &
                "ORDER BY d.fecha, d.id, dd.renglon", cajaSesionId)

            ' The header goes out without sucursal_id and usuario_apertura_id, which were removed
            ' after the permission check.
            d.Cabecera = DataTableJson.AJson(tCab)
            d.Ventas = DataTableJson.AJson(tVentas)
            d.Movimientos = DataTableJson.AJson(tMov)
            ' Cuentas has two parts. First, one row per credit (CRED) payment line of a sale or
            ' purchase, using that line's amount, marked CxP when there is a supplier. Second,
            ' collection and payment documents at their full total, where PAGO is always CxP. Both
            ' parts are sorted together by date, then document id.
            d.Cuentas = DataTableJson.AJson(tCta)
            ' Authorizations come from v_autorizaciones_pos where turno_id equals the session id;
            ' documento shows the folio of the linked document, or empty when none matches.
            d.Autorizaciones = DataTableJson.AJson(tAut)
            ' Mermas give one row per detail line of non-cancelled documents whose type code is in
            ' CodigosMerma, with quotes doubled inside the list. A document counts if it belongs
            ' to the session, or if the opening cashier recorded it in the same branch between
            ' opening and closing; while the shift is open, the end is CURRENT_TIMESTAMP.
            d.Mermas = DataTableJson.AJson(tMer)
        End Using
        Return d
    End Function

    ''' <summary>
    ''' Indica si el turno ya esta cerrado y el usuario participo en el
    ''' en cualquiera de sus dos roles: cajero (abrio) o quien lo cerro.
    ''' Mientras el turno siga abierto, devuelve False.
    ''' </summary>
    Public Function EsTurnoCerradoDelUsuario(cajaSesionId As Long, usuarioId As Integer) As Boolean
        ' Ids of zero or below answer False without touching the database.
        If usuarioId <= 0 Then Return False
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A row only exists when the shift has a closing date and the user opened or closed
            ' it, so an open shift always answers False here.
            Using cmd As New NpgsqlCommand("SELECT 1 FROM ven_caja_sesiones WHERE id = @s " &
                "AND fecha_cierre IS NOT NULL AND (usuario_apertura_id = @u OR usuario_cierre_id = @u)", cn)
                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                ' ExecuteScalar gives Nothing when no row matches, which becomes False.
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Detalle del corte PROCESADO EN SERVIDOR para la pantalla y el PDF:
    ''' cifras ya sumadas, con su renglon Total en cada tabla, para que no
    ''' haya que repetir la logica en el cliente.
    ''' </summary>
    Public Function ObtenerHoja(cajaSesionId As Long) As CorteHojaDTO
        Dim r As New CorteHojaDTO
        ' Calling Obtener first applies its not-found and branch checks to the sheet too; its
        ' connection is already closed when the one below opens.
        Dim d = Obtener(cajaSesionId)
        r.Cabecera = d.Cabecera
        ' Rows(0) always exists because Obtener throws when the header query is empty; this row
        ' supplies fondo_inicial, efectivo_esperado, efectivo_contado and diferencia.
        Dim cab As DataRow = DataTableJson.DeJson(d.Cabecera).Rows(0)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Ventas por forma de pago (resumen)
            Dim tFP = Llenar(cn, "SELECT CASE WHEN fp.codigo = 'CRED' THEN 'A credito (por cobrar)' " &
                "ELSE fp.nombre END AS forma_pago, " &
                "COUNT(DISTINCT d.id) AS ventas, SUM(dp.importe) AS importe " &
                "FROM ven_documentos d " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id AND t.genero = 'VENTA' " &
                "JOIN ven_documentos_pagos dp ON dp.documento_id = d.id " &
                "JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id " &
                "WHERE d.caja_sesion_id=@s AND d.proveedor_id IS NULL AND COALESCE(d.estatus,'') <> 'CANCELADO' " &
                "GROUP BY fp.id, fp.nombre, fp.codigo ORDER BY fp.id", cajaSesionId)
            ' Las devoluciones se RESTAN de las ventas.
            Dim tDev = Llenar(cn, "SELECT COUNT(*) AS n, COALESCE(SUM(d.total),0) AS importe " &
                "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id AND t.genero = 'DEVOLUCION' " &
                "WHERE d.caja_sesion_id=@s AND d.proveedor_id IS NULL AND COALESCE(d.estatus,'') <> 'CANCELADO'", cajaSesionId)
            ' The summary above groups non-cancelled sales by payment form with COUNT DISTINCT per
            ' form, so a sale split across two forms counts once in each. The returns query has no
            ' GROUP BY, so it always returns exactly one row, and n of zero adds nothing.
            If Convert.ToInt32(tDev.Rows(0)("n")) > 0 Then
                ' Columns are filled by position (forma_pago, ventas, importe), and Math.Abs
                ' forces the amount negative. For example, two returns totalling 350 add
                ' ("Devoluciones (se restan)", 2, -350).
                tFP.Rows.Add("Devoluciones (se restan)", tDev.Rows(0)("n"),
                             -Math.Abs(Convert.ToDecimal(tDev.Rows(0)("importe"))))
            End If
            ' The total sums every row added so far, including the negative return row.
            Dim totCantV As Long = 0, totTotV As Decimal = 0
            For Each rr As DataRow In tFP.Rows
                ' For example, 3 cash sales for 1000, 2 card sales for 500 and 1 return of -200
                ' give a count of 6 and an amount of 1300.
                totCantV += Convert.ToInt64(rr("ventas")) : totTotV += Convert.ToDecimal(rr("importe"))
            Next
            ' Added last by hand, after the return row, so the total already reflects the
            ' subtraction.
            tFP.Rows.Add("Total vendido", totCantV, totTotV)

            ' Ventas por forma de pago (detalle de notas) — separadas:
            ' tarjeta y credito cada una aparte y al final las DEMAS (sin
            ' efectivo). Cada tabla trae su Total.
            Dim fpFmt As New Func(Of String, DataTable)(Function(filtro As String) Llenar(cn,
                "SELECT to_char(d.fecha,'HH24:MI') AS hora, d.folio::text AS folio, fp.nombre AS forma_pago, " &
                "       COALESCE(cl.nombre,'Publico en general') AS cliente, dp.importe AS importe " &
                "FROM ven_documentos d " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id AND t.genero = 'VENTA' " &
                "JOIN ven_documentos_pagos dp ON dp.documento_id = d.id " &
                "JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id AND " & filtro & " " &
                "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
                "WHERE d.caja_sesion_id=@s AND d.proveedor_id IS NULL AND COALESCE(d.estatus,'') <> 'CANCELADO' " &
                "ORDER BY d.fecha, d.id", cajaSesionId))
            ' The lambda reuses the open connection and splices only fixed filter literals into
            ' the payment-form join; folio here is the raw d.folio as text, not the shared
            ' fragment.
            Dim tVfpTar = fpFmt("fp.codigo IN ('TDC','TDD')")
            Dim tVfpCred = fpFmt("fp.codigo = 'CRED'")
            ' Cash (EFE) is left out of all three detail tables, so cash sales show only in the
            ' summary and in the cash balance.
            Dim tVfpOtras = fpFmt("fp.codigo NOT IN ('EFE','TDC','TDD','CRED')")
            ' Empty tables get no Total row; with no count column, only importe is summed.
            If tVfpTar.Rows.Count > 0 Then AgregarTotal(tVfpTar, "cliente", Nothing, "importe")
            If tVfpCred.Rows.Count > 0 Then AgregarTotal(tVfpCred, "cliente", Nothing, "importe")
            If tVfpOtras.Rows.Count > 0 Then AgregarTotal(tVfpOtras, "cliente", Nothing, "importe")
            ' Cobros (detalle)
            Dim tCobros = Llenar(cn, "SELECT to_char(d.fecha,'HH24:MI') AS hora, d.folio::text AS folio, " &
                "COALESCE(cl.nombre,'') AS cliente, COALESCE(cl.poblacion,'') AS ciudad, " &
                "d.total AS importe " &
                "FROM ven_documentos d " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id AND t.genero = 'COBRANZA' " &
                "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
                "WHERE d.caja_sesion_id=@s AND COALESCE(d.estatus,'') <> 'CANCELADO' " &
                "ORDER BY d.fecha, d.id", cajaSesionId)
            ' Cobros lists non-cancelled COBRANZA documents at their full total, with the client's
            ' town.
            If tCobros.Rows.Count > 0 Then AgregarTotal(tCobros, "cliente", Nothing, "importe")

            ' Movimientos de caja, agrupados por tipo
            Dim tMov = Llenar(cn, "SELECT " &
                "CASE WHEN m.tipo_movimiento='RETIRO' AND EXISTS (SELECT 1 FROM nom_prestamos p " &
                "WHERE p.caja_movimiento_id = m.id) THEN 'PRESTAMO_EMPLEADO' " &
                "WHEN m.tipo_movimiento='RETIRO' AND m.concepto_gasto_id IS NOT NULL THEN 'GASTO_CAJA' " &
                "ELSE m.tipo_movimiento END AS tipo, " &
                "m.naturaleza, m.importe, COALESCE(m.concepto,'') AS concepto, " &
                "COALESCE(pr.nombre, cl.nombre, TRIM(pe.nombre || ' ' || pe.apellido), '') AS contraparte, " &
                "to_char(m.fecha,'HH24:MI') AS hora, COALESCE(cg.nombre,'') AS concepto_gasto " &
                "FROM ven_caja_movimientos m " &
                "LEFT JOIN cat_conceptos_gasto cg ON cg.id = m.concepto_gasto_id " &
                "LEFT JOIN LATERAL (SELECT e.nombre, e.apellido FROM nom_prestamos p JOIN nom_empleados e ON e.id = p.empleado_id " &
                "                   WHERE p.caja_movimiento_id = m.id ORDER BY p.id LIMIT 1) pe ON TRUE " &
                "LEFT JOIN ven_documentos d ON d.id = m.documento_id " &
                "LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id " &
                "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
                "WHERE m.caja_sesion_id=@s AND m.tipo_movimiento<>'FONDO_INICIAL' AND COALESCE(m.estatus,'VIGENTE') <> 'CANCELADO' " &
                "ORDER BY m.fecha, m.id", cajaSesionId)
            ' The movement query feeding this loop skips cancelled and FONDO_INICIAL movements.
            ' contraparte is the supplier or client of the linked document, or else the employee
            ' of the first linked loan by id.
            Dim tIngresos As New DataTable
            tIngresos.Columns.Add("hora", GetType(String)) : tIngresos.Columns.Add("concepto", GetType(String))
            tIngresos.Columns.Add("importe", GetType(Decimal))
            ' Clone copies only the three-column schema, with no rows, so the tables stay
            ' independent.
            Dim tPagosProv = tIngresos.Clone()
            Dim tGastos = tIngresos.Clone()
            ' Only the gastos table gets categoria and observaciones, because they are added after
            ' cloning; the miscellaneous payments table cloned below has just three columns.
            tGastos.Columns.Add("categoria", GetType(String)) : tGastos.Columns.Add("observaciones", GetType(String))
            ' Pagos diversos = egresos que no son gasto ni pago a proveedor.
            Dim tPagos = tIngresos.Clone()
            ' The cash balance starts with the opening fund, followed by one net line per movement
            ' type, then the session's expected, counted and difference figures.
            Dim tEfectivo As New DataTable
            tEfectivo.Columns.Add("concepto", GetType(String)) : tEfectivo.Columns.Add("importe", GetType(Decimal))
            tEfectivo.Rows.Add("Fondo con que abrio la caja", Convert.ToDecimal(cab("fondo_inicial")))
            ' SortedDictionary would list types alphabetically, so ordenEfe keeps first-appearance
            ' order, and the balance lines follow that order.
            Dim acEfe As New SortedDictionary(Of String, Decimal)
            Dim ordenEfe As New List(Of String)
            For Each rr As DataRow In tMov.Rows
                Dim tipo = Convert.ToString(rr("tipo"))
                ' INGRESO adds and any other nature subtracts; for example, an EGRESO of 300 gives
                ' -300.
                Dim monto As Decimal = If(Convert.ToString(rr("naturaleza")) = "INGRESO",
                    1D, -1D) * Convert.ToDecimal(rr("importe"))
                ' A type is registered in both structures the first time it appears, so each type
                ' yields exactly one balance line.
                If Not acEfe.ContainsKey(tipo) Then acEfe(tipo) = 0D : ordenEfe.Add(tipo)
                acEfe(tipo) += monto
                ' The text is built for every movement, even for types that end up in no detail
                ' table.
                Dim txt = TextoPagoDiverso(tipo, Convert.ToString(rr("concepto")), Convert.ToString(rr("contraparte")),
                    Convert.ToString(rr("concepto_gasto")))
                ' Retiro de efectivo: un solo texto, sin "retiros".
                If tipo = "RETIRO" AndAlso txt = "RETIROS" Then txt = "RETIRO DE EFECTIVO"
                ' Deposits go to income at their stored positive amount, whatever their nature.
                If tipo = "DEPOSITO" Then
                    tIngresos.Rows.Add(rr("hora"), txt, Convert.ToDecimal(rr("importe")))
                ElseIf Convert.ToString(rr("naturaleza")) = "EGRESO" AndAlso
                       Not {"CANCELACION_EFECTIVO", "DEVOLUCION_EFECTIVO", "REVERSO_COBRO_CXC"}.Contains(tipo) Then
                    ' Egresos count as payments, except cash cancellations, cash returns and
                    ' collection reversals, which only affect the balance; gastos carry their
                    ' catalog category and their note apart.
                    If tipo = "GASTO_CAJA" Then
                        ' Gasto: su propia clasificacion (categoria) y, si tiene, una nota aparte.
                        tGastos.Rows.Add(rr("hora"), txt, Convert.ToDecimal(rr("importe")),
                            CategoriaGasto(Convert.ToString(rr("concepto_gasto")), Convert.ToString(rr("concepto"))),
                            NotaGasto(Convert.ToString(rr("concepto_gasto")), Convert.ToString(rr("concepto"))))
                    Else
                        ' Supplier payments get their own table; retiros, loans and any other
                        ' egreso go to miscellaneous payments.
                        Dim destino As DataTable = If(tipo = "PAGO_CXP", tPagosProv, tPagos)
                        destino.Rows.Add(
                            rr("hora"), txt, Convert.ToDecimal(rr("importe")))
                    End If
                End If
            Next
            For Each tipo In ordenEfe
                ' The sign prefix follows the net amount, and the amount keeps its sign. For
                ' example, VENTA_EFECTIVO netting 1500 gives "+ Ventas cobradas en efectivo",
                ' 1500, while RETIRO netting -300 gives "- Retiros de efectivo", -300; a net of
                ' zero gets "+ ".
                tEfectivo.Rows.Add((If(acEfe(tipo) >= 0, "+ ", "- ")) & EtiquetaCuadre(tipo), acEfe(tipo))
            Next
            ' Expected and counted cash come straight from the session, not from the sums above,
            ' and stay DBNull while they are not recorded.
            tEfectivo.Rows.Add("Efectivo que debe haber en la caja",
                               If(IsDBNull(cab("efectivo_esperado")), DBNull.Value, cab("efectivo_esperado")))
            tEfectivo.Rows.Add("Efectivo contado por el cajero",
                               If(IsDBNull(cab("efectivo_contado")), DBNull.Value, cab("efectivo_contado")))
            ' A null difference adds no line at all.
            If Not IsDBNull(cab("diferencia")) Then
                Dim dif = Convert.ToDecimal(cab("diferencia"))
                If dif > 0 Then
                    tEfectivo.Rows.Add("SOBRA en la caja", dif)
                ElseIf dif < 0 Then
                    ' A shortage is shown as a positive amount; for example, a difference of
                    ' -45.50 gives "FALTA en la caja", 45.50.
                    tEfectivo.Rows.Add("FALTA en la caja", -dif)
                Else
                    tEfectivo.Rows.Add("Caja cuadrada (sin diferencia)", 0D)
                End If
            End If
            If tPagos.Rows.Count > 0 Then AgregarTotal(tPagos, "concepto", Nothing, "importe")
            If tPagosProv.Rows.Count > 0 Then AgregarTotal(tPagosProv, "concepto", Nothing, "importe")
            If tGastos.Rows.Count > 0 Then
                ' AgregarTotal writes "Total" in concepto, and categoria is set too so the gastos
                ' Total row reads the same in both text columns.
                AgregarTotal(tGastos, "concepto", Nothing, "importe") : tGastos.Rows(tGastos.Rows.Count - 1)("categoria") = "Total"
            End If
            If tIngresos.Rows.Count > 0 Then AgregarTotal(tIngresos, "concepto", Nothing, "importe")

            ' Every sheet table is serialized the same way as the detail tables, with the Total
            ' rows already in place.
            r.VentasPorForma = DataTableJson.AJson(tFP)
            r.VentasTarjeta = DataTableJson.AJson(tVfpTar)
            r.VentasCredito = DataTableJson.AJson(tVfpCred)
            r.VentasOtras = DataTableJson.AJson(tVfpOtras)
            r.Cobros = DataTableJson.AJson(tCobros)
            r.Ingresos = DataTableJson.AJson(tIngresos)
            r.PagosProveedor = DataTableJson.AJson(tPagosProv)
            r.Gastos = DataTableJson.AJson(tGastos)
            r.Pagos = DataTableJson.AJson(tPagos)
            r.Efectivo = DataTableJson.AJson(tEfectivo)
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Texto detallado del movimiento: si el concepto trae un motivo (lo que
    ''' sigue al importe), ese manda; si no, la etiqueta generica de su tipo.
    ''' Pagos a proveedor, gastos y prestamos llevan su propio prefijo.
    ''' </summary>
    ''' <param name="conceptoGasto">Nombre del concepto del catalogo (gasto).</param>
    Friend Function TextoPagoDiverso(tipo As String, concepto As String, contraparte As String,
                                     Optional conceptoGasto As String = "") As String
        ' The pattern removes the shortest prefix ending in the first "$" followed by digits or
        ' commas, an optional decimal part and spaces. For example, "Retiro $1,000.00 pago luz"
        ' leaves "pago luz", while text with no such amount stays whole.
        Dim complemento = Text.RegularExpressions.Regex.Replace(concepto, "^.*?\$[\d,]+(\.\d+)?\s*", "").Trim()
        Select Case tipo
            ' Supplier payments ignore the concepto; with an empty contraparte, Trim leaves "PAGO
            ' A PROVEEDOR".
            Case "PAGO_CXP" : Return ("PAGO A PROVEEDOR " & contraparte).Trim().ToUpperInvariant()
            ' Gasto: categoria del catalogo y, si hay, el motivo.
            Case "GASTO_CAJA"
                Dim cat = (If(conceptoGasto, "")).Trim().ToUpperInvariant()
                ' For example, catalog "Renta" with the note "local" gives "GASTO: RENTA - LOCAL";
                ' with neither, the result is "GASTO: SIN CONCEPTO".
                Return If(cat = "", "GASTO: " & If(complemento = "", "SIN CONCEPTO", complemento.ToUpperInvariant()),
                          "GASTO: " & cat & If(complemento = "", "", " - " & complemento.ToUpperInvariant()))
            Case "PRESTAMO_EMPLEADO"
                ' The " - " separator appears only when there is both an employee name and a note;
                ' with neither, the result is "PRESTAMO:".
                Return ("PRESTAMO: " & (If(contraparte, "")).Trim() &
                        If(complemento <> "" AndAlso contraparte <> "", " - ", "") & complemento).Trim().ToUpperInvariant()
            ' For any other type the note wins; without one, the shared ticket label is used,
            ' which the caller turns into "RETIRO DE EFECTIVO" when it reads "RETIROS".
            Case Else : Return If(complemento <> "", complemento.ToUpperInvariant(),
                                  TicketServerPos.EtiquetaMovimientoCorte(tipo).ToUpperInvariant())
        End Select
    End Function

    ''' <summary>Categoria del gasto: la del concepto del catalogo y, si no tiene, SIN CONCEPTO.</summary>
    Friend Function CategoriaGasto(conceptoGasto As String, concepto As String) As String
        Dim cat = (If(conceptoGasto, "")).Trim().ToUpperInvariant()
        ' A Nothing or blank catalog name gives SIN CONCEPTO; otherwise the result is trimmed and
        ' uppercased.
        Return If(cat = "", "SIN CONCEPTO", cat)
    End Function

    ''' <summary>Nota del gasto: el motivo que capturo el cajero (vacia si repite el concepto).</summary>
    Friend Function NotaGasto(conceptoGasto As String, concepto As String) As String
        ' Uses the same pattern as TextoPagoDiverso, so the note and the movement text agree on
        ' what the cashier typed.
        Dim complemento = Text.RegularExpressions.Regex.Replace(If(concepto, ""), "^.*?\$[\d,]+(\.\d+)?\s*", "").Trim()
        ' A note that only repeats the catalog name, ignoring case and outer spaces, is dropped to
        ' avoid saying it twice.
        If String.Equals(complemento, (If(conceptoGasto, "")).Trim(), StringComparison.OrdinalIgnoreCase) Then Return ""
        Return complemento.ToUpperInvariant()
    End Function

    ''' <summary>Nombre del concepto en el cuadre de efectivo.</summary>
    Private Function EtiquetaCuadre(tipo As String) As String
        ' Five types have their own balance wording; all others use the same label as the detail
        ' movements.
        Select Case tipo
            Case "VENTA_EFECTIVO" : Return "Ventas cobradas en efectivo"
            Case "COBRO_EFECTIVO" : Return "Cobros de ventas a credito"
            Case "DEVOLUCION_EFECTIVO" : Return "Devoluciones pagadas en efectivo"
            Case "RETIRO" : Return "Retiros de efectivo"
            Case "DEPOSITO" : Return "Depositos a la caja"
            Case Else : Return TicketServerPos.EtiquetaMovimientoCorte(tipo)
        End Select
    End Function

    ''' <summary>Deja en la ultima fila el total (suma de una columna de
    ''' importes y, opcionalmente, de una columna conteo). Una tabla ya
    ''' armada trae su renglon Total aqui, no en la vista.</summary>
    Private Sub AgregarTotal(dt As DataTable, colEtiqueta As String, colConteo As String, colImporte As String)
        Dim conteo As Long = 0, total As Decimal = 0
        ' The sum runs before the new row is added, so the Total never counts itself.
        For Each rr As DataRow In dt.Rows
            If colConteo IsNot Nothing Then conteo += Convert.ToInt64(rr(colConteo))
            total += Convert.ToDecimal(rr(colImporte))
        Next
        ' Columns other than the label, count and amount stay DBNull in the Total row.
        Dim f = dt.NewRow()
        f(colEtiqueta) = "Total"
        If colConteo IsNot Nothing Then f(colConteo) = conteo
        f(colImporte) = total
        dt.Rows.Add(f)
    End Sub

    Private Function Llenar(cn As NpgsqlConnection, sql As String, cajaSesionId As Long) As DataTable
        Dim t As New DataTable
        Using da As New NpgsqlDataAdapter(sql, cn)
            da.SelectCommand.Parameters.AddWithValue("@s", cajaSesionId)
            ' Fill runs on the connection the caller already opened; each call returns a new
            ' table.
            da.Fill(t)
        End Using
        Return t
    End Function

End Module

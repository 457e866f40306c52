' Read-only purchase reports over stored documents, their detail lines and payment applications.
' Each function opens its own connection and returns a DataTable, or a filled SeguimientoCompraDTO
' for the chain trace. The chain trace climbs documento_referencia_id to a root and walks down
' breadth-first. It then hangs payment applications under each commercial node and adds the root's
' lines and totals. The tabular reports build SQL by concatenation: fixed WHERE text, then
' optional filters, then the company fragment from Sesion.FragmentoFiltroEmpresa, and last GROUP
' BY or ORDER BY, so a new filter has to be appended before that closing clause.
Imports Npgsql

'Reporteria POS, columna compras: solo lectura sobre los documentos y pagos ya guardados.
'Rastreo de cadena (ven_documentos / ven_documentos_detalle) + saldo/aplicaciones +
'compras por proveedor + compras por articulo + antiguedad de saldos + pendientes de
'compra (renglones). Filtro de empresa con el helper Sesion.FragmentoFiltroEmpresa.
Public Module ReportesComprasPos

#Region "Seguimiento de cadena"

	'Arma el arbol alrededor de un documento, caminando
	'ven_documentos.documento_referencia_id: se sube hasta el documento sin referencia
	'padre (la raiz; tope duro anti-ciclo de 20 pasos) y luego se baja de forma 1:N
	'multinivel por esa misma columna. Despues, cada pago aplicado se cuelga en el nivel
	'siguiente al del cargo al que aplica.
	Public Function ObtenerSeguimientoCadena(documentoId As Long) As SeguimientoCompraDTO
		Dim dto As New SeguimientoCompraDTO
		' One connection is opened here and shared by every query in the trace, including those
		' run by AgregarNodo.
		Using conn = Conexion.ObtenerConexion()
			conn.Open()
			'Subir a la raiz del arbol (documento sin referencia padre)
			Dim raizId = documentoId
			Dim iter As Integer
			' Each pass reads the parent of the current candidate. The loop runs at most 20 times,
			' so a deeper or cyclic chain stops there and whatever document was reached is taken
			' as the root.
			For iter = 0 To 19
				Dim padre As Long? = Nothing
				Using cmd = New NpgsqlCommand("SELECT documento_referencia_id FROM ven_documentos WHERE id=@id", conn)
					cmd.Parameters.AddWithValue("@id", raizId)
					Dim padreObj = cmd.ExecuteScalar()
					' ExecuteScalar returns Nothing when no row matches, so an unknown id (the
					' starting one or a dangling parent reference) aborts the whole trace. A
					' DBNull instead means the row exists but has no parent.
					If padreObj Is Nothing Then Throw New InvalidOperationException("Documento no encontrado.")
					If Not IsDBNull(padreObj) Then padre = Convert.ToInt64(padreObj)
				End Using
				' Stops at a document with no parent or one that references itself; a
				' self-reference would otherwise keep looping until the cap.
				If padre Is Nothing OrElse padre.Value = raizId Then Exit For
				raizId = padre.Value
			Next
			dto.RaizDocumentoId = raizId
			' Header data for the root only. The counterparty is the provider name, then the
			' client name, then an empty string. A null proceso_negocio on the root is what sets
			' the standalone warning.
			Using cmd = New NpgsqlCommand("SELECT td.nombre, d.folio, d.serie, COALESCE(p.nombre, COALESCE(c.nombre,'')) contraparte, " &
				"td.proceso_negocio, td.afecta_inventario, td.afecta_cxc_cxp " &
				"FROM ven_documentos d " &
				"INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " &
				"LEFT JOIN cat_proveedores p ON p.id=d.proveedor_id " &
				"LEFT JOIN cat_clientes c ON c.id=d.cliente_id WHERE d.id=@id", conn)
				cmd.Parameters.AddWithValue("@id", raizId)
				Using dr = cmd.ExecuteReader()
					If dr.Read() Then
						dto.RaizTipoNombre = dr.GetString(0)
						Dim serie = If(dr.IsDBNull(2), "", dr.GetString(2))
						Dim numero As Long = dr.GetInt64(1)
						dto.RaizFolioTexto = FolioDocumento.Formatear(serie, numero)
						dto.ProveedorNombre = dr.GetString(3)
						dto.RaizAfectaInventario = Convert.ToBoolean(dr(5))
						dto.RaizAfectaCxCCxP = Convert.ToBoolean(dr(6))
						If dr.IsDBNull(4) Then
							dto.Aviso = "Este documento no forma parte de una cadena (no viene de un pedido ni genero pasos posteriores), asi que no hay nada que rastrear mas alla de el mismo."
						End If
					End If
				End Using
			End Using
			' The root goes in at level 0 before the descent, so Nodos starts with it.
			AgregarNodo(conn, dto, raizId, 0)
			'Bajar por referencias de cabecera (multinivel, 1:N)
			Dim cola As New Queue(Of (Id As Long, Nivel As Integer))
			cola.Enqueue((raizId, 0))
			Dim vistos As New HashSet(Of Long) From {raizId}
			While cola.Count > 0
				Dim actual = cola.Dequeue()
				Dim hijos As New List(Of Long)
				' Children with a negative total are not followed, and neither are their
				' descendants. The ids are collected into a list and the reader is closed before
				' AgregarNodo runs, because one Npgsql connection cannot run a second command
				' while a reader is still open on it.
				Using cmd = New NpgsqlCommand("SELECT id FROM ven_documentos WHERE documento_referencia_id=@id AND total >= 0 ORDER BY fecha, id", conn)
					cmd.Parameters.AddWithValue("@id", actual.Id)
					Using dr = cmd.ExecuteReader()
						While dr.Read()
							hijos.Add(dr.GetInt64(0))
						End While
					End Using
				End Using
				For Each hijoId In hijos
					If vistos.Contains(hijoId) Then Continue For
					vistos.Add(hijoId)
					AgregarNodo(conn, dto, hijoId, actual.Nivel + 1)
					cola.Enqueue((hijoId, actual.Nivel + 1))
				Next
			End While
			'Colgar pagos (cob_documentos_aplicaciones) a cada nodo comercial rastreado.
			'Un pago aplicado a varios documentos aparece como linea separada por cada uno
			'(denormalizado por aplicacion).
			Dim nodosComerciales = dto.Nodos.FindAll(Function(n) Not n.EsPago)
			For Each nodoDoc In nodosComerciales
				Using cmd = New NpgsqlCommand("SELECT dp.id, tdp.codigo, tdp.nombre, dp.folio, dp.serie, dp.fecha, dp.total, dp.estatus, " &
					"ap.importe_aplicado " &
					"FROM cob_documentos_aplicaciones ap " &
					"INNER JOIN ven_documentos dp ON dp.id = ap.documento_pago_id " &
					"INNER JOIN ven_tipos_documento tdp ON tdp.id = dp.tipo_documento_id " &
					"WHERE ap.documento_cargo_id = @id ORDER BY ap.fecha", conn)
					cmd.Parameters.AddWithValue("@id", nodoDoc.DocumentoId)
					Dim pagosDoc As New List(Of NodoCadenaCompraDTO)
					Using dr = cmd.ExecuteReader()
						While dr.Read()
							Dim pagoSerie = If(dr.IsDBNull(4), "", dr.GetString(4))
							Dim pagoNumero As Long = dr.GetInt64(3)
							pagosDoc.Add(New NodoCadenaCompraDTO With {
								.DocumentoId = dr.GetInt64(0), .Nivel = nodoDoc.Nivel + 1,
								.TipoCodigo = dr.GetString(1), .TipoNombre = dr.GetString(2),
								.FolioTexto = FolioDocumento.Formatear(pagoSerie, pagoNumero),
								.Fecha = dr.GetDateTime(5), .Total = dr.GetDecimal(6), .Saldo = 0D,
								.Estatus = dr.GetString(7), .EsPago = True, .ImporteAplicado = dr.GetDecimal(8)})
						End While
					End Using
					For Each pago In pagosDoc
						' Only the applied amount is added, not the payment's full total, so a
						' payment spread over several cargos contributes just its share under each
						' one.
						dto.PagadoTotal += pago.ImporteAplicado
						' The payment is inserted after the cargo and after every following node
						' with a deeper level. Example with Nodos A(0), B(1), D(1), C(2): a
						' payment on B starts at position 2, and D's level 1 is not deeper, so it
						' lands between B and D. A payment on A skips all three and goes to the
						' end. Earlier payments of the same cargo also count as deeper, so
						' payments stay in ap.fecha order.
						Dim pos = dto.Nodos.IndexOf(nodoDoc) + 1
						While pos < dto.Nodos.Count AndAlso dto.Nodos(pos).Nivel > nodoDoc.Nivel
							pos += 1
						End While
						dto.Nodos.Insert(pos, pago)
					Next
				End Using
			Next
			'Renglones del documento raiz del arbol con su avance de surtimiento
			Using cmd = New NpgsqlCommand("SELECT dd.codigo_articulo, dd.descripcion_articulo, COALESCE(u.codigo,'') unidad, " &
				"dd.cantidad, dd.cantidad_referenciada, dd.precio_unitario " &
				"FROM ven_documentos_detalle dd " &
				"LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id " &
				"WHERE dd.documento_id = @id ORDER BY dd.renglon", conn)
				cmd.Parameters.AddWithValue("@id", raizId)
				Using dr = cmd.ExecuteReader()
					While dr.Read()
						Dim pedido = dr.GetDecimal(3)
						Dim surtido = dr.GetDecimal(4)
						Dim precio = dr.GetDecimal(5)
						' Pending is ordered minus referenced, floored at zero. Example: 10
						' ordered and 4 referenced at 25 gives 6 pending and 150 pending amount,
						' while 12 referenced on 10 ordered gives 0 rather than a negative.
						Dim pendiente = pedido - surtido
						If pendiente < 0 Then pendiente = 0
						dto.Renglones.Add(New RenglonSeguimientoCompraDTO With {.Codigo = dr.GetString(0), .Descripcion = dr.GetString(1),
							.UnidadCodigo = dr.GetString(2), .Pedido = pedido, .Surtido = surtido, .Pendiente = pendiente,
							.PrecioUnitario = precio, .ImportePendiente = pendiente * precio})
						dto.ImportePendienteTotal += pendiente * precio
					End While
				End Using
			End Using
			' SaldoTotal sums the stored saldo of commercial nodes that are not CANCELADO; payment
			' nodes carry Saldo 0 and are skipped anyway.
			For Each nodo In dto.Nodos
				If Not nodo.EsPago AndAlso nodo.Estatus <> "CANCELADO" Then dto.SaldoTotal += nodo.Saldo
			Next
		End Using
		Return dto
	End Function

	''' <summary>
	''' Appends one commercial node at the given level through the caller's open connection. An id
	''' with no row, or whose type is missing (because of the inner join), is skipped without adding
	''' a node.
	''' </summary>
	Private Sub AgregarNodo(cn As NpgsqlConnection, destino As SeguimientoCompraDTO, documentoId As Long, nivel As Integer)
		Using cmd = New NpgsqlCommand("SELECT td.codigo, td.nombre, d.folio, d.serie, d.fecha, d.total, d.saldo, d.estatus " &
			"FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id", cn)
			cmd.Parameters.AddWithValue("@id", documentoId)
			Using dr = cmd.ExecuteReader()
				If Not dr.Read() Then Return
				Dim serie = If(dr.IsDBNull(3), "", dr.GetString(3))
				Dim numero As Long = dr.GetInt64(2)
				destino.Nodos.Add(New NodoCadenaCompraDTO With {.DocumentoId = documentoId, .Nivel = nivel, .TipoCodigo = dr.GetString(0),
					.TipoNombre = dr.GetString(1), .FolioTexto = FolioDocumento.Formatear(serie, numero),
					.Fecha = dr.GetDateTime(4), .Total = dr.GetDecimal(5), .Saldo = dr.GetDecimal(6),
					.Estatus = dr.GetString(7), .EsPago = False})
			End Using
		End Using
	End Sub

#End Region

#Region "Facturas de compra por proveedor"

	'Totales por proveedor de los cargos (afecta_cxc_cxp) del rango: solo estatus no
	'cancelado y total >= 0, y se excluye el tipo de documento con codigo AS0101.
	Public Function ObtenerComprasPorProveedor(desde As Date, hasta As Date, proveedorId As Integer?) As DataTable
		Dim tabla As New DataTable
		Using conn = Conexion.ObtenerConexion()
			conn.Open()
			' The window covers whole days: fecha >= desde and < hasta plus one day, so equal
			' desde and hasta return that entire day at any time of day. Grouping by p.id keeps
			' two providers with the same name apart, and null freight, indirect and handling
			' amounts are summed as 0.
			Dim sql As String = "SELECT p.nombre proveedor, COUNT(*) documentos, " &
				"SUM(d.subtotal) subtotal, SUM(d.descuento_total) descuento, SUM(d.impuesto_total) impuesto, " &
				"SUM(COALESCE(d.flete_importe,0)) flete, SUM(COALESCE(d.indirectos_importe,0)) indirectos, " &
				"SUM(COALESCE(d.maniobras_importe,0)) maniobras, SUM(d.total) total, SUM(d.saldo) saldo " &
				"FROM ven_documentos d " &
				"INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
				"INNER JOIN cat_proveedores p ON p.id = d.proveedor_id " &
				"INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
				"WHERE td.afecta_cxc_cxp = true AND d.proveedor_id IS NOT NULL AND td.codigo <> 'AS0101' " &
				"AND d.estatus <> 'CANCELADO' AND d.total >= 0 " &
				"AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
			If proveedorId IsNot Nothing Then sql &= " AND d.proveedor_id = @prov"
			' The company fragment is concatenated ahead of GROUP BY and ORDER BY so its condition
			' joins the WHERE clause; here it filters on the branch's empresa_id.
			sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " GROUP BY p.id, p.nombre ORDER BY total DESC"
			Using da = New NpgsqlDataAdapter(sql, conn)
				' .Date drops the time part, so the window starts at midnight of desde and the
				' INTERVAL arithmetic extends hasta to the end of its day.
				da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
				da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
				If proveedorId IsNot Nothing Then da.SelectCommand.Parameters.AddWithValue("@prov", proveedorId.Value)
				da.Fill(tabla)
			End Using
		End Using
		Return tabla
	End Function

#End Region

#Region "Compras por articulo (detalle lote/serie)"

	'Detalle linea a linea de articulos comprados (solo compras con afecta_inventario
	'= true). Cantidad/unidad y costo/precio de lista vs neto efectivo via la unidad
	'efectiva propia de cada renglon (COALESCE(dd.unidad_id, articulo base)).
	'factor_conversion se lee con COALESCE a 1 porque los renglones historicos no lo
	'traen.
	Public Function ObtenerComprasPorArticulo(desde As Date, hasta As Date, filtroArticulo As String) As DataTable
		Dim tabla As New DataTable
		Using conn = Conexion.ObtenerConexion()
			conn.Open()
			' A factor_conversion of 0 or null counts as 1. Example: 3 units with factor 12 give
			' cantidad_base 36, and an importe_neto of 540 yields 15 per base unit. When
			' importe_neto is null, total_linea is used instead. A zero base quantity makes the
			' divisor null, so the cost comes out null instead of raising a division error. The
			' unit shown falls back to the article's base unit when the line has none.
			Dim sql As String = "SELECT dd.codigo_articulo codigo, dd.descripcion_articulo descripcion, d.fecha, " &
				"td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio, COALESCE(p.nombre,'') proveedor, " &
				"dd.cantidad, COALESCE(u.codigo,'') unidad, dd.costo_unitario, dd.precio_unitario, dd.total_linea, " &
				"round(dd.cantidad * COALESCE(NULLIF(dd.factor_conversion,0),1), 4) cantidad_base, COALESCE(ub.codigo,'') unidad_base, " &
				"round(COALESCE(dd.importe_neto, dd.total_linea) / NULLIF(dd.cantidad * COALESCE(NULLIF(dd.factor_conversion,0),1), 0), 4) costo_neto_por_unidad_base " &
				"FROM ven_documentos_detalle dd " &
				"INNER JOIN ven_documentos d ON d.id = dd.documento_id " &
				"INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
				"INNER JOIN cat_articulos a ON a.id = dd.articulo_id " &
				"LEFT JOIN cat_proveedores p ON p.id = d.proveedor_id " &
				"LEFT JOIN cat_unidades_medida u ON u.id = COALESCE(dd.unidad_id, a.unidad_base_id) " &
				"LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id " &
				"WHERE td.genero = 'COMPRA' AND td.afecta_inventario = true " &
				"AND d.estatus <> 'CANCELADO' AND d.total >= 0 " &
				"AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
			' Matches code or description as a substring, case-insensitively via ILIKE and with
			' sin_acentos applied to both sides. A blank filter adds neither condition nor
			' parameter, so this check and the one below must stay in step.
			If Not String.IsNullOrWhiteSpace(filtroArticulo) Then
				sql &= " AND (sin_acentos(dd.codigo_articulo::text) ILIKE sin_acentos(@filtro) OR sin_acentos(dd.descripcion_articulo::text) ILIKE sin_acentos(@filtro))"
			End If
			' Here the company filter is on the article's empresa_id, not the branch's.
			sql &= Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & " ORDER BY dd.codigo_articulo, d.fecha, d.folio"
			Using da = New NpgsqlDataAdapter(sql, conn)
				da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
				da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
				If Not String.IsNullOrWhiteSpace(filtroArticulo) Then
					da.SelectCommand.Parameters.AddWithValue("@filtro", "%" & filtroArticulo.Trim() & "%")
				End If
				da.Fill(tabla)
			End Using
		End Using
		Return tabla
	End Function

	'Ultimas N compras con precio neto efectivo del articulo.
	'cantidad_secundaria/unidad_secundaria se obtienen de PresentacionesPos.
	Public Function ObtenerUltimasComprasArticulo(articuloId As Integer, tope As Integer) As DataTable
		Dim tabla As New DataTable
		' Shared SQL pieces reused in several columns below: the quantity in base units (a zero or
		' null factor counts as 1) and the net amount falling back to total_linea.
		Dim cantidadBase As String = "dd.cantidad * COALESCE(NULLIF(dd.factor_conversion, 0), 1)"
		Dim importeNeto As String = "COALESCE(dd.importe_neto, dd.total_linea)"
		Using conn = Conexion.ObtenerConexion()
			conn.Open()
			' precio_neto divides by the line's own quantity, while precio_neto_unidad_base
			' divides by the base quantity as passed through PresentacionesPos.SqlCantidadReal;
			' NULLIF turns a zero divisor into a null price. The vbLf separators keep appended
			' fragments from running into WHERE and ORDER BY. Newest purchases come first, with
			' ties broken by document id and then line id, so the LIMIT cut is stable.
			Dim sql As String = "SELECT d.id documento_id, d.fecha, COALESCE(p.nombre,'') proveedor, " & FolioDocumento.FragmentoSql("d") & " folio, " &
				"td.nombre tipo, COALESCE(s.nombre,'') sucursal, " &
				"dd.cantidad, COALESCE(u.codigo,'') unidad, " &
				"round(" & importeNeto & " / NULLIF(dd.cantidad, 0), 4) precio_neto, " & importeNeto & " importe_neto, " &
				PresentacionesPos.SqlCantidadReal(cantidadBase) & " cantidad_base, " & PresentacionesPos.SqlUnidadReal & " unidad_base, " &
				"round(" & importeNeto & " / NULLIF(" & PresentacionesPos.SqlCantidadReal(cantidadBase) & ", 0), 4) precio_neto_unidad_base, " &
				PresentacionesPos.SqlCantidadSecundaria(cantidadBase) & " cantidad_secundaria, " & PresentacionesPos.SqlUnidadSecundaria & " unidad_secundaria " &
				"FROM ven_documentos_detalle dd " &
				"INNER JOIN ven_documentos d ON d.id = dd.documento_id " &
				"INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
				"INNER JOIN cat_articulos a ON a.id = dd.articulo_id " &
				"LEFT JOIN sis_sucursales s ON s.id = d.sucursal_id " &
				"LEFT JOIN cat_proveedores p ON p.id = d.proveedor_id " &
				"LEFT JOIN cat_unidades_medida u ON u.id = COALESCE(dd.unidad_id, a.unidad_base_id)" &
				PresentacionesPos.SqlJoinsUnidades("a") & vbLf &
				"WHERE dd.articulo_id = @articulo " &
				"AND td.genero = 'COMPRA' AND td.afecta_inventario = true " &
				"AND d.estatus <> 'CANCELADO' AND d.total >= 0" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & vbLf &
				"ORDER BY d.fecha DESC, d.id DESC, dd.id LIMIT @tope"
			Using da = New NpgsqlDataAdapter(sql, conn)
				da.SelectCommand.Parameters.AddWithValue("@articulo", articuloId)
				' The limit is clamped to 1 through 5000: a tope of 0 or below becomes 1, and
				' 10000 becomes 5000.
				da.SelectCommand.Parameters.AddWithValue("@tope", Math.Max(1, Math.Min(tope, 5000)))
				da.Fill(tabla)
			End Using
		End Using
		Return tabla
	End Function

#End Region

#Region "Antiguedad de saldos cxp"

	'Usa el SALDO del cargo al corte, no el total; los cargos cancelados se excluyen por
	'estatus y solo entran los que tienen saldo mayor a 0.
	Public Function ObtenerAntiguedadSaldosProveedor(corte As Date, proveedorId As Integer?) As DataTable
		Dim tabla As New DataTable
		Using conn = Conexion.ObtenerConexion()
			conn.Open()
			' Saldo at the cutoff is rebuilt from the current saldo plus applications dated after
			' the cutoff day. Example: saldo 200 now plus a 300 application dated after the cutoff
			' shows 500. The lateral subquery is an aggregate without GROUP BY, so it yields one
			' row even with no applications, and such cargos keep their current saldo. Days count
			' from fecha_vencimiento, or from fecha when that is null. Example: 45 days past due
			' falls in d31_60, while 0 or fewer falls in por_vencer.
			Dim sql As String = "SELECT p.nombre proveedor, td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio, d.fecha, d.fecha_vencimiento, " &
				"d.total, sc.saldo, " &
				"((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) dias, " &
				"CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) <= 0 THEN sc.saldo ELSE 0 END por_vencer, " &
				"CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) BETWEEN 1 AND 30 THEN sc.saldo ELSE 0 END d1_30, " &
				"CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) BETWEEN 31 AND 60 THEN sc.saldo ELSE 0 END d31_60, " &
				"CASE WHEN ((@corte)::date - (COALESCE(d.fecha_vencimiento, d.fecha)::date)) > 60 THEN sc.saldo ELSE 0 END d60_mas " &
				"FROM ven_documentos d " &
				"INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
				"INNER JOIN cat_proveedores p ON p.id = d.proveedor_id " &
				"INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
				"CROSS JOIN LATERAL (SELECT d.saldo + COALESCE(SUM(ap.importe_aplicado), 0) saldo FROM cxp_documentos_aplicaciones ap " &
				"WHERE ap.documento_cargo_id = d.id AND ap.fecha >= (@corte + INTERVAL '1 DAY')) sc " &
				"WHERE d.proveedor_id IS NOT NULL AND td.afecta_cxc_cxp = true " &
				"AND d.estatus <> 'CANCELADO' AND sc.saldo > 0 " &
				"AND d.fecha < (@corte + INTERVAL '1 DAY')"
			If proveedorId IsNot Nothing Then sql &= " AND d.proveedor_id = @prov"
			' Ordered by provider, then by most overdue first within each provider.
			sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY p.nombre, dias DESC"
			Using da = New NpgsqlDataAdapter(sql, conn)
				da.SelectCommand.Parameters.AddWithValue("@corte", corte.Date)
				If proveedorId IsNot Nothing Then da.SelectCommand.Parameters.AddWithValue("@prov", proveedorId.Value)
				da.Fill(tabla)
			End Using
		End Using
		Return tabla
	End Function

#End Region

#Region "Pendientes de compra"

	'Renglones de compra con cantidad pendiente (cantidad > cantidad_referenciada) de
	'documentos sin cxp (afecta_cxc_cxp=false), excluyendo cancelados y saldados.
	'Modo: FACTURAR (tipos que afectan inventario: compra recibida pendiente de
	'facturar) o cualquier otro (tipos que no afectan inventario: compra pendiente de
	'recibir); la distincion es el flag afecta_inventario.
	Public Function ObtenerPendientesCompra(modo As String, proveedorId As Integer?) As DataTable
		' Only FACTURAR, in any letter case, selects received-not-invoiced; any other value,
		' including Nothing, selects pending-to-receive.
		Dim facturar As Boolean = String.Equals(modo, "FACTURAR", StringComparison.OrdinalIgnoreCase)
		Dim tabla As New DataTable
		Using conn = Conexion.ObtenerConexion()
			conn.Open()
			' The mode enters the SQL only as the literal true or false chosen here, never as
			' caller text. dias counts from the document date to the server's current date.
			' Example: 8 requested and 3 attended at 12.5 gives pendiente 5 and importe_pendiente
			' 62.50. The unit join uses only the line's own unit, so a line without one shows an
			' empty unit.
			Dim sql As String = "SELECT p.nombre proveedor, td.nombre tipo, " & FolioDocumento.FragmentoSql("d") & " folio, d.fecha, " &
				"((CURRENT_DATE)::date - (DATE(d.fecha)::date)) dias, " &
				"dd.codigo_articulo codigo, dd.descripcion_articulo descripcion, COALESCE(u.codigo,'') unidad, " &
				"dd.cantidad solicitado, dd.cantidad_referenciada atendido, " &
				"(dd.cantidad - dd.cantidad_referenciada) pendiente, dd.precio_unitario, " &
				"ROUND((dd.cantidad - dd.cantidad_referenciada) * dd.precio_unitario, 2) importe_pendiente " &
				"FROM ven_documentos_detalle dd " &
				"INNER JOIN ven_documentos d ON d.id = dd.documento_id " &
				"INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
				"INNER JOIN cat_proveedores p ON p.id = d.proveedor_id " &
				"INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
				"LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id " &
				"WHERE td.genero = 'COMPRA' AND d.estatus NOT IN ('CANCELADO', @saldado) AND d.total >= 0 " &
				"AND dd.cantidad > dd.cantidad_referenciada " &
				"AND td.afecta_cxc_cxp = false AND td.afecta_inventario = " & If(facturar, "true", "false")
			If proveedorId IsNot Nothing Then sql &= " AND d.proveedor_id = @prov"
			sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY dias DESC, p.nombre, d.folio, dd.renglon"
			Using da = New NpgsqlDataAdapter(sql, conn)
				' SALDADO is bound as a parameter and sits beside the literal CANCELADO in the NOT
				' IN list; both statuses drop the whole document.
				da.SelectCommand.Parameters.AddWithValue("@saldado", "SALDADO")
				If proveedorId IsNot Nothing Then da.SelectCommand.Parameters.AddWithValue("@prov", proveedorId.Value)
				da.Fill(tabla)
			End Using
		End Using
		Return tabla
	End Function

#End Region

End Module

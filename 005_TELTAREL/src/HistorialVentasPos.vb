Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' El historial de ventas hecho lector del tablero: los documentos de un
''' CLIENTE y las partidas de un documento. Filtra por la empresa activa y
''' muestra el importe con impuestos.
''' </summary>
Public Module HistorialVentasPos

    ''' <summary>Alcance de "ventas" para un cliente.</summary>
    Private Const GenerosDeVenta As String = "'VENTA','FACTURA_GLOBAL','DEVOLUCION'"

    ''' <summary>
    ''' Todas las ventas de un cliente en el historial (incluye canceladas, para
    ''' ver la historia), respetando el rango de fechas vivo del tablero. Manda
    ''' el cliente del ENCABEZADO. Importe Total con impuestos como la lista.
    ''' </summary>
    Public Function ObtenerDocumentosDeCliente(clienteId As Integer,
                                               desde As Date?, hasta As Date?, tope As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Cancelled documents are kept here, unlike in the last-price query. The company
            ' filter goes through the branch. @hasta + 1 makes the end day inclusive: for hasta =
            ' day D, everything before midnight after D counts.
            Dim sql As String =
                "SELECT d.id AS documento_id, " & FolioDocumento.FragmentoSql("d") & " AS folio, " &
                "       d.fecha, td.nombre AS tipo, s.nombre AS sucursal, u.nombre AS atendio, " &
                "       d.subtotal, d.descuento_total, d.impuesto_total, d.total, d.saldo, d.estatus " &
                "FROM ven_documentos d " &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                "INNER JOIN sis_usuarios u ON u.id = d.usuario_id " &
                "WHERE d.cliente_id = @cliente " &
                "  AND s.empresa_id = @empresa " &
                "  AND td.genero IN (" & GenerosDeVenta & ") " &
                "  AND (@desde IS NULL OR d.fecha >= @desde) " &
                "  AND (@hasta IS NULL OR d.fecha < (@hasta + 1)) " &
                "ORDER BY d.fecha DESC, d.id DESC LIMIT @tope"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@cliente", clienteId)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                ' The explicit Date type gives a NULL bound a type, so the IS NULL test and @hasta
                ' + 1 still work.
                cmd.Parameters.Add(New NpgsqlParameter("@desde", NpgsqlDbType.Date) With {
                                   .Value = If(desde.HasValue, CObj(desde.Value), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@hasta", NpgsqlDbType.Date) With {
                                   .Value = If(hasta.HasValue, CObj(hasta.Value), DBNull.Value)})
                ' A zero or negative tope becomes 1, since PostgreSQL rejects a negative LIMIT.
                cmd.Parameters.AddWithValue("@tope", Math.Max(1, tope))
                Dim t As New DataTable()
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(t)
                End Using
                Return t
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Las partidas de UN documento: artículo, cantidad, renglón original.
    ''' </summary>
    Public Function ObtenerPartidasDeDocumento(documentoId As Long) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The LEFT JOIN keeps lines with no unit, shown with an empty unit code.
            Dim sql As String =
                "SELECT dd.renglon, dd.codigo_articulo AS codigo, dd.descripcion_articulo AS articulo, " &
                "       dd.cantidad, COALESCE(um.codigo,'') AS unidad, dd.precio_unitario, " &
                "       dd.descuento_importe AS descuento, dd.impuesto_importe AS impuestos, dd.total_linea AS importe " &
                "FROM ven_documentos_detalle dd " &
                "LEFT JOIN cat_unidades_medida um ON um.id = dd.unidad_id " &
                "WHERE dd.documento_id = @doc ORDER BY dd.renglon"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@doc", documentoId)
                Dim t As New DataTable()
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(t)
                End Using
                Return t
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A qué precios le ha vendido la empresa un ARTÍCULO a cada cliente: el
    ''' último movimiento POR CLIENTE, en todas las sucursales de la empresa,
    ''' sin canceladas. El rango de fechas NO le toca.
    ''' </summary>
    Public Function ObtenerUltimosPreciosPorCliente(articuloId As Integer, tope As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' DISTINCT ON keeps, per customer, the first row of the ORDER BY: the latest fecha,
            ' with ties broken by the higher document id. All sales with no customer form one
            ' group, shown as 'Publico en general'. The outer query orders those rows by recency,
            ' so tope keeps the customers with the most recent sales.
            Dim sql As String =
                "SELECT x.* FROM (SELECT DISTINCT ON (d.cliente_id) " &
                "       d.id AS documento_id, " &
                "       COALESCE(c.nombre,'Publico en general') AS cliente, " &
                "       d.fecha, " &
                "       " & FolioDocumento.FragmentoSql("d") & " AS folio, " &
                "       td.nombre AS tipo, " &
                "       dd.cantidad, COALESCE(um.codigo,'') AS unidad, " &
                "       dd.precio_unitario, dd.precio_lista_base AS precio_lista, dd.total_linea AS importe " &
                "FROM ven_documentos_detalle dd " &
                "INNER JOIN ven_documentos d ON d.id = dd.documento_id " &
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id " &
                "LEFT JOIN cat_unidades_medida um ON um.id = dd.unidad_id " &
                "WHERE dd.articulo_id = @articulo " &
                "  AND s.empresa_id = @empresa " &
                "  AND td.genero IN (" & GenerosDeVenta & ") " &
                "  AND d.estatus <> 'CANCELADO' " &
                "ORDER BY d.cliente_id, d.fecha DESC, d.id DESC) x " &
                "ORDER BY x.fecha DESC, x.documento_id DESC LIMIT @tope"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@articulo", articuloId)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                cmd.Parameters.AddWithValue("@tope", Math.Max(1, tope))
                Dim t As New DataTable()
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(t)
                End Using
                ' Más reciente primero (el DISTINCT ON va por cliente).
                Dim v = t.DefaultView : v.Sort = "fecha DESC" : Return v.ToTable()
            End Using
        End Using
    End Function

End Module

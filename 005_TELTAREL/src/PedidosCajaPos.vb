' Builds one list of pending work for a POS warehouse. It first reads open customer documents from
' PostgreSQL whose type reserves stock without moving inventory and that still have unreferenced
' quantity. It then appends orders from HermanasBandejaPos.OrdenesPorSurtir, reshaped into the
' same DTOs. Tipo is PEDIDO or ORDEN, so two entries can share an Id and still be told apart. Each
' line gets a shortage flag measured against the warehouse's stock minus reservations, and each
' header counts its short lines.
Imports Npgsql

Public Module PedidosCajaPos
    Public Const TipoPedido As String = "PEDIDO"
    Public Const TipoOrden As String = "ORDEN"

    ''' <summary>
    ''' Caps how many customer documents are read, not how many lines; the limit is applied inside
    ''' the CTE before the detail join. Orders are not capped here.
    ''' </summary>
    Private Const Tope As Integer = 200

    ' Pedidos ABIERTOS de clientes (documentos apartados no surtidos) +
    ' órdenes por surtir, para vendedor en el POS.
    Public Function PorSurtir(almacenId As Integer) As List(Of PedidoCajaDTO)
        ' Customer documents come first, oldest first; orders follow in the order OrdenesPorSurtir
        ' returns them.
        Dim lista As List(Of PedidoCajaDTO) = PedidosDeClientes(almacenId)
        For Each o As HermanasBandejaPos.OrdenPorSurtirDTO In HermanasBandejaPos.OrdenesPorSurtir(almacenId)
            ' Orders leave ListaPrecioId and Total unset, and their lines leave
            ' DetalleReferenciaId, PrecioUnitario and DescuentoPct unset.
            Dim p As New PedidoCajaDTO With {
                .Tipo = TipoOrden,
                .Id = o.Id,
                .Folio = o.OrigenFolio,
                .ClienteId = o.ClienteId,
                .Cliente = If(String.IsNullOrWhiteSpace(o.OrigenEmpresa), o.Cliente, o.OrigenEmpresa),
                .Fecha = o.CreadoEn,
                .RenglonesConFaltante = o.RenglonesConFaltante}
            For Each r As HermanasBandejaPos.RenglonOrdenDTO In o.Renglones
                p.Renglones.Add(New RenglonPedidoCajaDTO With {
                    .ArticuloId = r.ArticuloId,
                    .Codigo = r.Codigo,
                    .Articulo = r.Articulo,
                    .UnidadId = r.UnidadId,
                    .Unidad = r.Unidad,
                    .Cantidad = r.Cantidad,
                    .Disponible = r.Disponible,
                    .Falta = r.Falta})
            Next
            lista.Add(p)
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Flattens each pending line into one row and regroups the rows into one DTO per document. A
    ''' document with no line still pending never appears, because both the EXISTS and the inner
    ''' detail join demand one.
    ''' </summary>
    Private Function PedidosDeClientes(almacenId As Integer) As List(Of PedidoCajaDTO)
        ' Available stock is existencia minus apartado in warehouse @alm, or 0 when the article
        ' has no stock row there. The branch comes from the warehouse itself. Tope is a constant
        ' integer concatenated into the text.
        Dim sql = "
WITH ped AS (
  SELECT d.id, COALESCE(d.serie,'') || COALESCE(d.folio::text,'') AS folio, d.cliente_id, COALESCE(c.nombre,'') AS cliente,
         c.lista_precio_id, d.fecha, d.total, d.aparta
    FROM ven_documentos d
    JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
    LEFT JOIN cat_clientes c ON c.id = d.cliente_id
   WHERE td.afecta_apartados AND NOT td.afecta_inventario AND td.genero <> 'COMPRA'
     AND d.estatus = 'ABIERTO'
     AND d.sucursal_id = (SELECT sucursal_id FROM cat_almacenes WHERE id = @alm)
     AND EXISTS (SELECT 1 FROM ven_documentos_detalle x WHERE x.documento_id = d.id AND x.cantidad - COALESCE(x.cantidad_referenciada,0) > 0)
   ORDER BY d.fecha, d.id
   LIMIT " & Tope & ")
SELECT p.id, p.folio, p.cliente_id, p.cliente, p.lista_precio_id, p.fecha, p.total,
       dd.id, dd.articulo_id, dd.codigo_articulo, COALESCE(NULLIF(a.nombre_corto,''), dd.descripcion_articulo),
       dd.unidad_id, COALESCE(u.codigo::text,''), dd.cantidad - COALESCE(dd.cantidad_referenciada,0),
       dd.precio_unitario, dd.descuento_pct, COALESCE(dd.factor_conversion, 1),
       COALESCE(e.existencia - COALESCE(e.apartado,0), 0), COALESCE(dd.almacen_id, 0), COALESCE(ub.codigo::text,''), p.aparta
  FROM ped p
  JOIN ven_documentos_detalle dd ON dd.documento_id = p.id AND dd.cantidad - COALESCE(dd.cantidad_referenciada,0) > 0
  JOIN cat_articulos a ON a.id = dd.articulo_id
  LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id
  LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
  LEFT JOIN cat_existencias_articulo e ON e.articulo_id = dd.articulo_id AND e.almacen_id = @alm
 ORDER BY p.fecha, p.id, dd.renglon"
        ' porId lets every row of the same document add to one DTO, and lista keeps documents in
        ' the order they first appear.
        Dim porId As New Dictionary(Of Long, PedidoCajaDTO)
        Dim lista As New List(Of PedidoCajaDTO)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim id As Long = rd.GetInt64(0)
                        Dim pedido As PedidoCajaDTO = Nothing
                        If Not porId.TryGetValue(id, pedido) Then
                            pedido = New PedidoCajaDTO With {
                                .Tipo = TipoPedido, .Id = id, .Folio = rd.GetString(1),
                                .ClienteId = If(rd.IsDBNull(2), CType(Nothing, Integer?), rd.GetInt32(2)),
                                .Cliente = rd.GetString(3),
                                .ListaPrecioId = If(rd.IsDBNull(4), CType(Nothing, Integer?), rd.GetInt32(4)),
                                .Fecha = rd.GetDateTime(5), .Total = rd.GetDecimal(6)}
                            porId(id) = pedido
                            lista.Add(pedido)
                        End If

                        Dim cant As Decimal = rd.GetDecimal(13)
                        ' The factor converts the pending quantity to base units; a zero or
                        ' negative factor is treated as 1 so the comparison below still uses the
                        ' line quantity.
                        Dim factor As Decimal = rd.GetDecimal(16)
                        If factor <= 0 Then factor = 1
                        Dim disponible As Decimal = rd.GetDecimal(17)
                        ' When the line draws on this same warehouse and the document reserves
                        ' stock, the line's own pending base quantity is added back, so its
                        ' reservation is not counted against it. Example: existencia 10, apartado
                        ' 6, pending 2 at factor 3 gives 4 + 6 = 10, and 10 < 6 is False.
                        If rd.GetInt32(18) = almacenId AndAlso rd.GetBoolean(20) Then
                            disponible += cant * factor
                        End If
                        Dim renglon As New RenglonPedidoCajaDTO With {
                            .DetalleReferenciaId = rd.GetInt64(7),
                            .ArticuloId = rd.GetInt32(8),
                            .Codigo = rd.GetString(9),
                            .Articulo = rd.GetString(10),
                            .UnidadId = If(rd.IsDBNull(11), CType(Nothing, Integer?), rd.GetInt32(11)),
                            .Unidad = rd.GetString(12),
                            .Cantidad = cant,
                            .PrecioUnitario = rd.GetDecimal(14),
                            .DescuentoPct = rd.GetDecimal(15),
                            .Disponible = disponible,
                            .UnidadBase = rd.GetString(19),
                            .Falta = disponible < cant * factor}
                        pedido.Renglones.Add(renglon)
                        If renglon.Falta Then pedido.RenglonesConFaltante += 1
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

End Module

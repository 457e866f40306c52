' Lets a branch's point of sale order stock from a sister company and later report how each order
' is progressing. CrearPedido finds the supplier that stands for the sister schema and picks a
' warehouse. It prices each line at the article's current average cost and records the order as a
' CN0101 purchase through ComprasPos.RegistrarCompra, then logs it. MisPedidos reads back recent
' CN0101 documents whose supplier has a sister schema and loads their lines. It then calls
' EstadoDe on the same open connection, which reads the sister's tray table for the matching fill
' order and the local tray for confirmed receipts.
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

Public Module HermanasPedidosPos

    ' ============================================================================================
    '   Pedido a empresa hermana: el punto de venta de una sucursal pide producto a una empresa
    '   hermana. Va como una Compra (CN0101) al proveedor que representa a la empresa hermana.
    ' ============================================================================================

    Public Const PermisoPedido As String = "cxpPedidoHermana"
    ''' <summary>
    ''' Operation name that CrearPedido writes to the log.
    ''' </summary>
    Public Const OperacionPedido As String = "PEDIDO_HERMANA"

    ''' <summary>
    ''' Accepts only a lowercase name of 1 to 63 characters that starts with a letter or underscore:
    ''' "sucursal_2" passes, while "Sucursal" and "2abc" fail. EstadoDe runs this check before
    ''' building the schema name into quoted SQL text.
    ''' </summary>
    Private Function EsIdentificador(ByVal e As String) As Boolean
        Return Not String.IsNullOrEmpty(e) AndAlso Regex.IsMatch(e, "^[a-z_][a-z0-9_]{0,62}$")
    End Function

    ' ============================================================================================
    '   Crear un pedido directo a una empresa hermana. Valida que el proveedor "hermano" exista
    '   (se resuelve por el esquema de la hermana, prefiriendo el codigo HERM-<ESQUEMA>), y registra
    '   la compra a traves de ComprasPos.RegistrarCompra.
    ' ============================================================================================
    Public Function CrearPedido(ByVal req As CrearPedidoHermanaDTO, ByVal usuarioId As Integer,
                                ByVal intentoId As String) As Long
        ' A null request and a bad schema name raise the same message, and If(...,"") turns a null
        ' schema into a failed check instead of an exception.
        If req Is Nothing OrElse Not EsIdentificador(If(req.Esquema, "")) Then Throw New ArgumentException("Elige la empresa hermana.")
        ' Every line is validated before any database work, so one bad line rejects the whole
        ' order.
        If req.Renglones Is Nothing OrElse req.Renglones.Count = 0 Then Throw New ArgumentException("El pedido no tiene renglones.")
        For Each r In req.Renglones
            If r.ArticuloId <= 0 OrElse r.Cantidad <= 0 Then Throw New ArgumentException("Cada renglon lleva articulo y cantidad mayor a cero.")
        Next

        ' The receiving branch comes from the session, not from the request.
        Dim sucursalId As Integer = Sesion.SucursalPrincipalID
        Dim proveedorId As Integer = 0, proveedorNom As String = ""
        ' A missing AlmacenId becomes 0, which triggers the warehouse lookup below.
        Dim almacenId As Integer = If(req.AlmacenId, 0)
        ' Resuelve el proveedor de compras que representa a esa empresa hermana.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Sorting on (codigo = 'HERM-<SCHEMA>') DESC puts the exact code first, so for schema
            ' "norte" a supplier coded HERM-NORTE wins. Otherwise the lowest active id tied to
            ' that schema is used.
            Using c As New NpgsqlCommand("SELECT id, nombre FROM cat_proveedores WHERE empresa_hermana_esquema=@e AND activo ORDER BY (codigo::text = @c) DESC, id LIMIT 1", cn)
                c.Parameters.AddWithValue("@e", req.Esquema)
                c.Parameters.AddWithValue("@c", "HERM-" & req.Esquema.ToUpperInvariant())
                Using dr = c.ExecuteReader()
                    If dr.Read() Then
                        proveedorId = dr.GetInt32(0)
                        proveedorNom = dr.GetString(1)
                    End If
                End Using
            End Using
            ' proveedorId stays 0 only when no row was read.
            If proveedorId = 0 Then Throw New InvalidOperationException("La empresa '" & req.Esquema & "' no es una hermana de esta instalacion (no tiene proveedor que la represente).")
            ' Si no se dio almacen, toma el primero activo de la sucursal.
            If almacenId <= 0 Then
                ' Takes the active warehouse with the lowest id in the branch.
                Using c As New NpgsqlCommand("SELECT id FROM cat_almacenes WHERE sucursal_id=@s AND activo ORDER BY id LIMIT 1", cn)
                    c.Parameters.AddWithValue("@s", sucursalId)
                    Dim v = c.ExecuteScalar()
                    If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("La sucursal no tiene un almacen activo a donde pedir.")
                    almacenId = Convert.ToInt32(v)
                End Using
            End If
        End Using

        ' Arma las lineas con el costo promedio vigente del articulo.
        Dim lineas As New List(Of LineaCompraDTO)
        Using cn2 = Conexion.ObtenerConexion()
            cn2.Open()
            For Each r In req.Renglones
                Dim costo As Decimal = 0
                ' A missing or inactive article returns no row, which raises the error. A null
                ' average cost becomes 0 and the line is still priced.
                Using c As New NpgsqlCommand("SELECT COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a AND activo", cn2)
                    c.Parameters.AddWithValue("@a", r.ArticuloId)
                    Dim v = c.ExecuteScalar()
                    If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("El articulo " & CStr(r.ArticuloId) & " no existe o esta inactivo.")
                    costo = Convert.ToDecimal(v)
                End Using
                ' Discount is fixed at 0, and the unit passes through as given, possibly Nothing.
                lineas.Add(New LineaCompraDTO With {.ArticuloId = r.ArticuloId, .Cantidad = r.Cantidad, .UnidadId = r.UnidadId, .CostoUnitario = costo, .DescuentoPct = 0})
            Next
        End Using

        ' Se registra como compra, tal cual se pidio.
        Dim obs As String = ("Pedido a empresa hermana " & proveedorNom & ". " & req.Observaciones).Trim()
        ' The fixed code CN0101 is what MisPedidos later filters on. A blank intentoId is sent as
        ' Nothing.
        Dim compraId As Long = ComprasPos.RegistrarCompra("CN0101", proveedorId, sucursalId, almacenId, usuarioId, Nothing, lineas, obs,
                                                          Nothing, Nothing, 0, If(String.IsNullOrWhiteSpace(intentoId), Nothing, intentoId), 0, 0, False, Nothing)
        ' The log entry points at the new document id.
        Bitacora.RegistrarBitacora(OperacionPedido, "documentos", compraId, "Pedido a " & proveedorNom & " (" & req.Esquema & "), " & lineas.Count & " renglones")
        Return compraId
    End Function

    ' ============================================================================================
    '   "Mis pedidos" con ESTADO derivado de la orden por surtir en la hermana: Enviado (no hay
    '   orden), Por surtir, Surtido parcial, Surtido, Recibido (todas las ventas que surten el
    '   pedido ya tienen su recepcion confirmada), Rechazado y Cancelado.
    ' ============================================================================================
    Public Function MisPedidos() As List(Of PedidoHermanaDTO)
        Dim lst As New List(Of PedidoHermanaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The current schema names this installation, matching origen_esquema on the sister's
            ' tray rows.
            Dim mio As String
            Using c As New NpgsqlCommand("SELECT current_schema()", cn)
                mio = Convert.ToString(c.ExecuteScalar())
            End Using
            ' Only the 200 newest CN0101 documents are listed, and purchases from suppliers
            ' without a sister schema are left out.
            Using c As New NpgsqlCommand(
                "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & ", d.fecha, d.total, d.estatus, p.empresa_hermana_esquema, p.nombre
  FROM ven_documentos d JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id JOIN cat_proveedores p ON p.id = d.proveedor_id
 WHERE td.codigo = @t AND COALESCE(p.empresa_hermana_esquema,'') <> '' ORDER BY d.fecha DESC, d.id DESC LIMIT 200", cn)
                c.Parameters.AddWithValue("@t", "CN0101")
                Using dr = c.ExecuteReader()
                    While dr.Read()
                        lst.Add(New PedidoHermanaDTO With {
                            .Id = dr.GetInt64(0), .Folio = dr.GetString(1), .Fecha = dr.GetDateTime(2),
                            .Total = dr.GetDecimal(3), .Estatus = dr.GetString(4),
                            .Esquema = dr.GetString(5), .Hermana = dr.GetString(6)})
                    End While
                End Using
            End Using
            ' The list reader is closed before this loop, so each order's detail query and
            ' EstadoDe commands can reuse the same connection.
            For Each p In lst
                ' The name prefers a non-empty short name. The unit prefers the line's own unit
                ' code, then the article's base unit, else "".
                Using c As New NpgsqlCommand(
                    "SELECT dd.articulo_id, dd.codigo_articulo, COALESCE(NULLIF(a.nombre_corto,''), dd.descripcion_articulo), COALESCE(u.codigo::text, ub.codigo::text, ''), dd.cantidad
  FROM ven_documentos_detalle dd JOIN cat_articulos a ON a.id = dd.articulo_id
  LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
 WHERE dd.documento_id=@d ORDER BY dd.renglon", cn)
                    c.Parameters.AddWithValue("@d", p.Id)
                    Using dr = c.ExecuteReader()
                        While dr.Read()
                            p.Renglones.Add(New RenglonEstadoPedidoDTO With {
                                .ArticuloId = dr.GetInt32(0), .Codigo = dr.GetString(1), .Articulo = dr.GetString(2),
                                .Unidad = dr.GetString(3), .Cantidad = dr.GetDecimal(4)})
                        End While
                    End Using
                End Using
                ' Besides returning the label, EstadoDe fills OrdenId, each line's Surtida and
                ' VentasQueSurtieron.
                p.Estado = EstadoDe(cn, mio, p)
            Next
        End Using
        Return lst
    End Function

    Private Function EstadoDe(ByVal cn As NpgsqlConnection, ByVal mio As String, ByVal p As PedidoHermanaDTO) As String
        ' A cancelled local document wins over anything recorded in the sister.
        If p.Estatus = "CANCELADO" Then Return "CANCELADO"
        If Not EsIdentificador(p.Esquema) Then Return "ENVIADO"
        Dim existe As Boolean
        ' to_regclass yields null when the sister schema or its tray table does not exist here, so
        ' the order reads ENVIADO instead of failing.
        Using c As New NpgsqlCommand("SELECT to_regclass('""" & p.Esquema & """.sis_hermanas_bandeja') IS NOT NULL", cn)
            existe = Convert.ToBoolean(c.ExecuteScalar())
        End Using
        If Not existe Then Return "ENVIADO"

        Dim estadoOrden As String = "", renglonesJson As String = "[]", surtidosJson As String = "[]"
        ' Only the newest ORDEN_POR_SURTIR row for this installation and document counts.
        Using c As New NpgsqlCommand(
            "SELECT id, estado, renglones::text, COALESCE(surtidos::text,'[]') FROM """ & p.Esquema & """.sis_hermanas_bandeja WHERE origen_esquema=@mio AND origen_documento_id=@d AND clase='ORDEN_POR_SURTIR' ORDER BY id DESC LIMIT 1", cn)
            c.Parameters.AddWithValue("@mio", mio)
            c.Parameters.AddWithValue("@d", p.Id)
            Using dr = c.ExecuteReader()
                ' With no fill order yet, the order is still just sent, and OrdenId stays Nothing.
                If Not dr.Read() Then Return "ENVIADO"
                p.OrdenId = dr.GetInt64(0)
                estadoOrden = dr.GetString(1)
                renglonesJson = dr.GetString(2)
                surtidosJson = dr.GetString(3)
            End Using
        End Using

        ' Surtido acumulado por codigo de articulo en la hermana.
        Dim opcJs As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        ' A JSON "null" deserializes to Nothing and is replaced by an empty list.
        Dim renglones = If(JsonSerializer.Deserialize(Of List(Of BandejaRenglonDTO))(renglonesJson, opcJs), New List(Of BandejaRenglonDTO))
        ' Sister article ids differ from local ones, so filled amounts are keyed by the sister's
        ' article code, compared case-insensitively.
        Dim surtido As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        For Each rg In renglones
            If rg.Surtida > 0 Then
                Dim codigo As String = ""
                Using c2 As New NpgsqlCommand("SELECT codigo::text FROM """ & p.Esquema & """.cat_articulos WHERE id=@a", cn)
                    c2.Parameters.AddWithValue("@a", rg.ArticuloId)
                    Dim v = c2.ExecuteScalar()
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then codigo = Convert.ToString(v)
                End Using
                ' Repeated codes add up: two sister lines for code "A1" filled 3 and 2 give 5.
                If codigo <> "" Then surtido(codigo) = (If(surtido.ContainsKey(codigo), surtido(codigo), 0D)) + rg.Surtida
            End If
        Next
        For Each r In p.Renglones
            Dim v As Decimal
            ' Fills are capped at the requested quantity: requested 4 and filled 5 gives Surtida
            ' 4. Lines whose code is not found keep 0.
            If surtido.TryGetValue(r.Codigo, v) Then r.Surtida = Math.Min(v, r.Cantidad)
        Next
        ' Each element of surtidos counts as one sale that filled part of the order.
        Dim otros As List(Of JsonElement) = If(JsonSerializer.Deserialize(Of List(Of JsonElement))(surtidosJson, opcJs), New List(Of JsonElement))
        p.VentasQueSurtieron = otros.Count

        ' RECHAZADO and CANCELADO_ORIGEN map directly, and POR_CONFIRMAR depends on whether any
        ' line has a fill. Any other order state falls through to the sale check below.
        Select Case estadoOrden
            Case "RECHAZADO" : Return "RECHAZADO"
            Case "CANCELADO_ORIGEN" : Return "CANCELADO"
            Case "POR_CONFIRMAR"
                Return If(p.Renglones.Any(Function(r) r.Surtida > 0), "SURTIDO PARCIAL", "POR SURTIR")
        End Select

        ' Por lo que salio en las ventas; con todas las recepciones confirmadas queda "RECIBIDO".
        If otros.Count = 0 Then Return "SURTIDO"
        Dim recibidas As Integer = 0
        For Each sj In otros
            Dim ventaId As Long = 0
            Dim elem As JsonElement
            ' TryGetProperty matches names case-sensitively, so both spellings are tried. A sale
            ' without an id is skipped, so the received count can then never reach the total.
            If sj.TryGetProperty("VentaId", elem) OrElse sj.TryGetProperty("ventaId", elem) Then ventaId = elem.GetInt64()
            If ventaId = 0 Then Continue For
            ' Looks in the local tray (unqualified schema) for a confirmed COMPRA_POR_RECIBIR
            ' whose origin is the sister schema and that sale.
            Using c2 As New NpgsqlCommand("SELECT COUNT(*) FROM sis_hermanas_bandeja WHERE origen_esquema=@e AND origen_documento_id=@v AND clase='COMPRA_POR_RECIBIR' AND estado='CONFIRMADO'", cn)
                c2.Parameters.AddWithValue("@e", p.Esquema)
                c2.Parameters.AddWithValue("@v", ventaId)
                If Convert.ToInt32(c2.ExecuteScalar()) > 0 Then recibidas += 1
            End Using
        Next
        ' Example: 3 sales with 2 confirmed gives SURTIDO, and 3 of 3 gives RECIBIDO.
        Return If(recibidas = otros.Count, "RECIBIDO", "SURTIDO")
    End Function

    ' --- DTOs --------------------------------------------------------------------------------------
    Public Class RenglonPedidoHermanaDTO
        Public Property ArticuloId As Integer
        Public Property Cantidad As Decimal
        ''' <summary>
        ''' Optional unit, copied as-is into the purchase line.
        ''' </summary>
        Public Property UnidadId As Integer?
    End Class

    ''' <summary>
    ''' Request body for CrearPedido.
    ''' </summary>
    Public Class CrearPedidoHermanaDTO
        Public Property Esquema As String = ""
        ''' <summary>
        ''' Nothing or a value of 0 or less makes CrearPedido pick the branch's first active
        ''' warehouse.
        ''' </summary>
        Public Property AlmacenId As Integer?
        Public Property CajaSesionId As Long?
        Public Property Observaciones As String = ""
        ''' <summary>
        ''' Starts empty, so an omitted list fails the "no lines" check.
        ''' </summary>
        Public Property Renglones As List(Of RenglonPedidoHermanaDTO) = New List(Of RenglonPedidoHermanaDTO)
    End Class

    ''' <summary>
    ''' One ordered line with how much the sister has filled.
    ''' </summary>
    Public Class RenglonEstadoPedidoDTO
        Public Property ArticuloId As Integer
        Public Property Codigo As String = ""
        Public Property Articulo As String = ""
        Public Property Unidad As String = ""
        Public Property Cantidad As Decimal
        ''' <summary>
        ''' Set by EstadoDe and never above Cantidad.
        ''' </summary>
        Public Property Surtida As Decimal
    End Class

    ''' <summary>
    ''' One order as listed by MisPedidos.
    ''' </summary>
    Public Class PedidoHermanaDTO
        Public Property Id As Long
        Public Property Folio As String = ""
        Public Property Fecha As Date
        Public Property Esquema As String = ""
        Public Property Hermana As String = ""
        Public Property Total As Decimal
        ''' <summary>
        ''' Raw status of the local purchase document.
        ''' </summary>
        Public Property Estatus As String = ""
        ''' <summary>
        ''' Derived label from EstadoDe, such as ENVIADO, POR SURTIR or RECIBIDO.
        ''' </summary>
        Public Property Estado As String = ""
        ''' <summary>
        ''' Id of the sister's fill order, left Nothing when none was found.
        ''' </summary>
        Public Property OrdenId As Long?
        ''' <summary>
        ''' Number of entries in the fill order's surtidos list.
        ''' </summary>
        Public Property VentasQueSurtieron As Integer
        Public Property Renglones As List(Of RenglonEstadoPedidoDTO) = New List(Of RenglonEstadoPedidoDTO)
    End Class

End Module

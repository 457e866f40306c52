''' <summary>
''' Paquetes promocionales (tipo_producto = KIT), la automatizacion de precios
''' para temporadas. Un paquete es un articulo que se vende a precio FIJO
''' (unico dato comercial del kit) y que se explota al vender en los componentes
''' que lo forman: cada linea del ticket lleva el componente real, su cantidad
''' y su precio por unidad, y el paquete aparece como etiqueta de agrupacion.
''' La venta sale por el flujo comun (ventas/nota_venta_detalle), asi que
''' inventario, IVA, cobranza y reportes la cruzan sola.
'''
''' A diferencia de la receta (MateriasPrimasPos, que es interna), los
''' componentes de un paquete son articulos vendibles y facturables. El
''' descuento que decide el precio del paquete se reparte entre los componentes
''' proporcional a su precio de lista, y la diferencia de redondeo se acomoda en el
''' componente mas caro, para que el total de las lineas cuadre con el del paquete.
''' </summary>
Public Class ComponenteKitInfo
    Public Property ComponenteArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer?
    Public Property Activo As Boolean = True
End Class

Public Class RenglonKitDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    ''' <summary>Cantidad total a consumir (cantidad del kit * cantidad del componente).</summary>
    Public Property Cantidad As Decimal
    Public Property UnidadId As Integer?
    ''' <summary>Precio unitario resuelto contra el motor de precios (mismo
    ''' acumulable que nota de venta y cotizacion).</summary>
    Public Property PrecioUnitario As Decimal
    Public Property DescuentoImporte As Decimal
    Public Property DescuentoPct As Decimal
    ''' <summary>Precio del componente suelto hoy (antes de descontar el
    ''' paquete), promocion acumulable incluida: deja ver el descuento que
    ''' trae el componente por si solo Y el ahorro total del paquete.</summary>
    Public Property PrecioListaBase As Decimal
    ''' <summary>Costo promedio por unidad del componente (filtrado por la
    ''' visibilidad de costo, igual que en la venta de un articulo).</summary>
    Public Property CostoPromedio As Decimal
End Class

Public Class ExplosionKitDTO
    Public Property KitArticuloId As Integer
    Public Property KitCodigo As String
    Public Property KitDescripcion As String
    Public Property CantidadKits As Decimal
    ''' <summary>Precio fijo del paquete por unidad (ya repartido en los renglones).</summary>
    Public Property PrecioKitUnitario As Decimal
    Public Property TotalKit As Decimal
    ''' <summary>Suma al precio de lista acumulable de los componentes.</summary>
    Public Property TotalComponentesLista As Decimal
    ''' <summary>Lo que el cliente se ahorra frente a comprar los componentes sueltos.</summary>
    Public Property AhorroTotal As Decimal
    Public Property Renglones As New List(Of RenglonKitDTO)
End Class

Public Module KitsPos
    ''' <summary>TRUE si el articulo esta marcado como paquete (Tipo producto = KIT).</summary>
    Public Function EsKit(articuloId As Integer, Optional cnExistente As Npgsql.NpgsqlConnection = Nothing) As Boolean
        ' A connection passed in is neither opened nor disposed here; only the one created below
        ' is.
        If cnExistente IsNot Nothing Then Return EsKitConConexion(cnExistente, articuloId)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return EsKitConConexion(cn, articuloId)
        End Using
    End Function

    Private Function EsKitConConexion(cn As Npgsql.NpgsqlConnection, articuloId As Integer) As Boolean
        Using cmd As New Npgsql.NpgsqlCommand("SELECT tipo_producto FROM cat_articulos WHERE id=@a", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Dim v As Object = cmd.ExecuteScalar()
            ' A missing article or a null tipo_producto counts as not a kit.
            If v Is Nothing OrElse IsDBNull(v) Then Return False
            ' Surrounding spaces and letter case are ignored when matching KIT.
            Return String.Equals(v.ToString().Trim(), "KIT", StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

#Region "Captura (catalogo de articulos, paquete)"

    Public Function ObtenerComponentes(kitArticuloId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Inactive rows are included so they can be reactivated. The unit falls back to the
            ' base unit code, or empty text when neither exists.
            Using da As New Npgsql.NpgsqlDataAdapter("
SELECT k.id, k.componente_articulo_id, a.codigo, a.descripcion, k.cantidad, k.unidad_id,
       COALESCE(u.codigo, ub.codigo, '') AS unidad, k.renglon, k.activo
FROM cat_articulo_kit_detalle k
JOIN cat_articulos a ON a.id = k.componente_articulo_id
LEFT JOIN cat_unidades_medida u ON u.id = k.unidad_id
LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
WHERE k.kit_articulo_id = @k
ORDER BY k.renglon, k.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@k", kitArticuloId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Captura (o reactiva/actualiza) un componente del paquete.</summary>
    Public Sub GuardarComponente(kitArticuloId As Integer, componente As ComponenteKitInfo)
        If componente Is Nothing Then Throw New ArgumentNullException(NameOf(componente))
        ' A kit listing itself is rejected before touching the database.
        If componente.ComponenteArticuloId = kitArticuloId Then
            Throw New InvalidOperationException("Un paquete no puede llevarse a si mismo como componente.")
        End If
        If componente.Cantidad <= 0 Then
            Throw New InvalidOperationException("La cantidad del componente debe ser mayor a cero.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The component is checked first, so nested kits are refused even when the target is
            ' not yet a kit.
            If EsKitConConexion(cn, componente.ComponenteArticuloId) Then
                Throw New InvalidOperationException("El componente ya es un paquete. Los paquetes no se anidan: captura aqui los articulos que lo forman.")
            End If
            If Not EsKitConConexion(cn, kitArticuloId) Then
                Throw New InvalidOperationException("El articulo no esta marcado como paquete. Cambia su Tipo producto a KIT en el catalogo de articulos antes de darle componentes.")
            End If
            ' A repeated component updates cantidad, unidad_id and activo but keeps its renglon. A
            ' new one goes after the highest renglon, or 1 when the kit has no rows.
            Using cmd As New Npgsql.NpgsqlCommand("
INSERT INTO cat_articulo_kit_detalle (kit_articulo_id, renglon, componente_articulo_id, cantidad, unidad_id, activo)
VALUES (@k, COALESCE((SELECT MAX(renglon)+1 FROM cat_articulo_kit_detalle WHERE kit_articulo_id=@k), 1), @c, @cant, @uni, @act)
ON CONFLICT (kit_articulo_id, componente_articulo_id) DO UPDATE
   SET cantidad = EXCLUDED.cantidad, unidad_id = EXCLUDED.unidad_id,
       activo = EXCLUDED.activo, updated_at = CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@k", kitArticuloId)
                cmd.Parameters.AddWithValue("@c", componente.ComponenteArticuloId)
                cmd.Parameters.AddWithValue("@cant", componente.Cantidad)
                ' With no unit the column stays NULL, and the catalog query then shows the
                ' article's base unit.
                cmd.Parameters.AddWithValue("@uni", If(componente.UnidadId.HasValue, CType(componente.UnidadId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@act", componente.Activo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This deletes by detail row id only; the kit is not checked.
    ''' </summary>
    Public Sub EliminarComponente(id As Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM cat_articulo_kit_detalle WHERE id=@i", cn)
                cmd.Parameters.AddWithValue("@i", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "Explosion del precio del paquete"

    ''' <summary>
    ''' Explota N paquetes en la renglonadura de sus componentes, para el POS:
    ''' cada renglon trae el componente real, la cantidad a consumir, su
    ''' precio por unidad (el que da el motor acumulable para ese componente)
    ''' y el costo promedio. Regla:
    ''' <para>tratemos al paquete como UN solo articulo y un precio; si el
    ''' paquete cuesta menos que sus partes sueltas (lo normal: ese es el
    ''' punto del paquete), el descuento se reparte entre las partes
    ''' PROPORCIONAL a lo que cada parte cuesta suelta, y al final la suma de
    ''' las partes CUADRA con el total del paquete.</para>
    ''' </summary>
    Public Function Explotar(kitArticuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidadKits As Decimal, Optional cnExistente As Npgsql.NpgsqlConnection = Nothing) As ExplosionKitDTO
        ' Zero or negative quantities are rejected before any connection is opened.
        If cantidadKits <= 0 Then Throw New InvalidOperationException("La cantidad de paquetes debe ser mayor a cero.")
        ' The caller's connection is used as is and must already be open. It is not closed here,
        ' and no other reader may be open on it.
        If cnExistente IsNot Nothing Then Return ExplotarConConexion(cnExistente, kitArticuloId, sucursalId, listaPrecioId, cantidadKits)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return ExplotarConConexion(cn, kitArticuloId, sucursalId, listaPrecioId, cantidadKits)
        End Using
    End Function

    Private Function ExplotarConConexion(cn As Npgsql.NpgsqlConnection, kitArticuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidadKits As Decimal) As ExplosionKitDTO
        Dim resultado As New ExplosionKitDTO With {
            .KitArticuloId = kitArticuloId,
            .CantidadKits = cantidadKits
        }

        ' 1) Datos del paquete (encabezado); debe ser KIT, existir.
        Using cmd As New Npgsql.NpgsqlCommand("SELECT codigo, descripcion, tipo_producto FROM cat_articulos WHERE id=@a", cn)
            cmd.Parameters.AddWithValue("@a", kitArticuloId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & kitArticuloId)
                resultado.KitCodigo = rd.GetString(0)
                resultado.KitDescripcion = rd.GetString(1)
                If Not String.Equals(rd.GetString(2).Trim(), "KIT", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("El articulo " & resultado.KitCodigo & " no es un paquete.")
            End Using
        End Using

        ' 2) Componentes activos del paquete (leidos antes de resolver precios,
        '    para no traslapar readers en la misma conexion).
        Dim componentes As New List(Of (ArticuloId As Integer, Codigo As String, Descripcion As String, Cantidad As Decimal, UnidadId As Integer?, CostoPromedio As Decimal, UnidadAlternaId As Integer?, Factor As Decimal))
        Using cmd As New Npgsql.NpgsqlCommand("
SELECT k.componente_articulo_id, a.codigo, a.descripcion, k.cantidad, k.unidad_id,
       a.costo_promedio, a.unidad_alterna_id, a.factor_conversion
FROM cat_articulo_kit_detalle k
JOIN cat_articulos a ON a.id = k.componente_articulo_id
WHERE k.kit_articulo_id = @k AND k.activo = true AND a.activo = true
ORDER BY k.renglon, k.id", cn)
            cmd.Parameters.AddWithValue("@k", kitArticuloId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' A null average cost is read as 0 and a null conversion factor as 1, so
                    ' neither one blocks the explosion.
                    componentes.Add((
                        rd.GetInt32(0), rd.GetString(1), rd.GetString(2), rd.GetDecimal(3),
                        If(Not rd.IsDBNull(4), CType(rd.GetInt32(4), Integer?), Nothing),
                        If(Not rd.IsDBNull(5), rd.GetDecimal(5), 0D),
                        If(Not rd.IsDBNull(6), CType(rd.GetInt32(6), Integer?), Nothing),
                        If(Not rd.IsDBNull(7), rd.GetDecimal(7), 1D)))
                End While
            End Using
        End Using
        ' Components that are inactive in the kit or in the article catalog are skipped. If none
        ' remain, the sale is refused.
        If componentes.Count = 0 Then Throw New InvalidOperationException("El paquete " & resultado.KitCodigo & " - " & resultado.KitDescripcion & " no tiene componentes activos. Capturalos en Articulos -> Paquete antes de venderlo.")

        ' 3) Precio fijo del paquete y su total.
        resultado.PrecioKitUnitario = PreciosPos.ObtenerPrecio(kitArticuloId, sucursalId, listaPrecioId, cantidadKits, cn)
        ' A kit with a zero or negative price cannot be split, so the sale stops here.
        If resultado.PrecioKitUnitario <= 0 Then Throw New InvalidOperationException("El paquete " & resultado.KitCodigo & " no tiene precio capturado.")
        ' The kit price is looked up for the full kit quantity, and the total is kept to 4
        ' decimals like the shares.
        resultado.TotalKit = Math.Round(resultado.PrecioKitUnitario * cantidadKits, 4)

        ' 4) Explosion: por componente su cantidad total y su precio de lista.
        '    La cantidad del COMPONENTE se expresa, para el lookup del precio,
        '    en unidad BASE del articulo, porque las promociones (y sus
        '    umbrales) se configuran y evaluan por unidad base.
        Dim listaCostosLista As New List(Of Decimal)
        For Each comp In componentes
            ' Factor de conversion a base: aplica cuando el componente se
            ' capturo en la unidad alterna del articulo (kg, metros).
            Dim factorBase As Decimal = If(comp.UnidadId.HasValue AndAlso comp.UnidadAlternaId.HasValue AndAlso comp.UnidadId.Value = comp.UnidadAlternaId.Value AndAlso comp.Factor > 0D, comp.Factor, 1D)
            Dim cantidadComp As Decimal = comp.Cantidad * cantidadKits
            Dim cantidadEnBase As Decimal = cantidadComp * factorBase
            ' The lookup uses the base quantity, and multiplying by the factor turns the base
            ' price back into a price per captured unit, matching Cantidad.
            Dim precioUnitario As Decimal = PreciosPos.ObtenerPrecio(comp.ArticuloId, sucursalId, listaPrecioId, cantidadEnBase, cn) * factorBase
            ' Asking for quantity 1 gives the part's price when bought singly, with no quantity
            ' break.
            Dim precioListaBase As Decimal = PreciosPos.ObtenerPrecio(comp.ArticuloId, sucursalId, listaPrecioId, 1D, cn) * factorBase
            Dim renglon As New RenglonKitDTO With {
                .ArticuloId = comp.ArticuloId,
                .Codigo = comp.Codigo,
                .Descripcion = comp.Descripcion,
                .Cantidad = cantidadComp,
                .UnidadId = comp.UnidadId,
                .PrecioUnitario = precioUnitario,
                .PrecioListaBase = precioListaBase,
                .CostoPromedio = AutorizacionCambiosPrecioPos.CostoVisible(comp.CostoPromedio * factorBase)
            }
            resultado.Renglones.Add(renglon)
            ' El costo de lista de la parte es lo que pagaria suelta: su
            ' cantidad del paquete x su precio AUN NO DESCONTADO. Es la base
            ' del reparto y del cuadre.
            listaCostosLista.Add(Math.Round(cantidadComp * precioUnitario, 4))
        Next

        ' 5) Reparto del descuento del paquete entre sus partes.
        Dim totalLista As Decimal = listaCostosLista.Sum()
        resultado.TotalComponentesLista = totalLista
        ' This check also keeps the division in the proration loop away from a zero divisor.
        If totalLista <= 0 Then Throw New InvalidOperationException("Los componentes del paquete " & resultado.KitCodigo & " no tienen precio, asi que no hay como repartir el precio del paquete entre ellos.")

        ' El paquete no puede costar mas que compradas sueltas sus partes:
        ' un "paquete" caro es un error de precio que debe arreglarse antes de
        ' venderse, no un descuento negativo.
        If resultado.TotalKit > totalLista Then
            Throw New InvalidOperationException("El paquete " & resultado.KitCodigo & " cuesta " & resultado.TotalKit.ToString("N2") & " y sus componentes sueltos suman " & totalLista.ToString("N2") & ". Un paquete no puede costar mas que sus partes: revisa el precio del paquete o el de sus componentes.")
        End If

        ' Proporcional al costo de lista de cada parte, redondeado a 4
        ' decimales; la diferencia de redondeo se acomoda en la parte mas
        ' cara (la que mas aguanta sin que se le note).
        Dim precioProrr(listaCostosLista.Count - 1) As Decimal
        Dim acumulado As Decimal = 0D
        For i As Integer = 0 To listaCostosLista.Count - 1
            ' Each share is the kit total times that part's weight in the list total. For example,
            ' a kit at 90 with parts listed at 60 and 40 gives shares of 54 and 36.
            precioProrr(i) = Math.Round(resultado.TotalKit * listaCostosLista(i) / totalLista, 4)
            acumulado += precioProrr(i)
        Next
        Dim partePrincipal As Integer = 0
        For i As Integer = 1 To listaCostosLista.Count - 1
            ' The comparison is strict, so on a tie the earliest row (by renglon, then id) keeps
            ' the remainder.
            If listaCostosLista(i) > listaCostosLista(partePrincipal) Then partePrincipal = i
        Next
        ' The rounding remainder lands on the dearest part so the lines add up exactly to
        ' TotalKit. For example, with a kit at 100 and three parts listed at 40 each, every share
        ' is 33.3333 and acumulado is 99.9999, so part 0 gets 33.3334.
        precioProrr(partePrincipal) += resultado.TotalKit - acumulado

        For i As Integer = 0 To listaCostosLista.Count - 1
            ' Renglones and listaCostosLista were filled in the same loop, so index i refers to
            ' the same component in both.
            Dim renglon = resultado.Renglones(i)
            ' The part that took the remainder shows a discount differing by the remainder. In the
            ' 40/40/40 example, that is 6.6666 against 6.6667 for the others.
            renglon.DescuentoImporte = Math.Round(listaCostosLista(i) - precioProrr(i), 4)
            ' A part with zero list cost reports 0% instead of dividing by zero.
            renglon.DescuentoPct = If(listaCostosLista(i) <> 0, Math.Round(renglon.DescuentoImporte / listaCostosLista(i) * 100D, 4), 0D)
        Next
        ' This equals the sum of the row discounts, because the shares add up to TotalKit.
        resultado.AhorroTotal = Math.Round(totalLista - resultado.TotalKit, 4)
        Return resultado
    End Function

#End Region

End Module

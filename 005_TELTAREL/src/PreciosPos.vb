Option Strict On
Option Explicit On

Imports Npgsql

''' <summary>
''' Precio de venta por cantidad: el pilar que cruza todo el sistema. POS,
''' ventas multimodulo, surtido y compras lo resuelven aqui.
'''
''' Los limites (lista_precio_id, limite_inferior) fijan el TRAMO de cantidad
''' de cada precio.
''' Prioridad: precio por escala de la sucursal (cat_articulo_precios_rango con
''' sucursal_id) → precio fijo de la sucursal (cat_articulo_precios_sucursal) →
''' escala GENERAL (sin sucursal) → precio general de la lista
''' (cat_articulo_precios).
''' </summary>
Public Module PreciosPos

    Private Const EnAdelante As Decimal = 999999.999D

    ''' <summary>Rango de un precio: el limite_inferior y limite_superior
    ''' definen el tramo de la cantidad al que aplica. Fijo = inferior 0 y
    ''' superior >= 99999.</summary>
    Friend Class RangoPrecio
        Public Lista As Integer
        Public Inferior, Superior As Decimal
        Public Precio As Decimal
    End Class

    Public Const PrefijoBajoCosto As String = "PRECIO ABAJO DEL COSTO"

    ''' <summary>Fragmento SQL del precio publico neteado de un articulo: el
    ''' menor precio de la primera lista de la empresa (o de un tramo que
    ''' arranca en 1 o menos). Primero el de la sucursal del almacen dado, si
    ''' no el general; 0 si no hay.</summary>
    Public Function SqlPrecioPublicoTile(aliasArticulo As String, Optional parametroAlmacen As String = "") As String
        Dim listaPublico As String = "(SELECT lp.id FROM cat_listas_precios lp WHERE lp.activo AND lp.empresa_id = " & aliasArticulo & ".empresa_id ORDER BY lp.orden, lp.id LIMIT 1)"
        Dim minimo As String = "(SELECT MIN(r.precio) FROM cat_articulo_precios_rango r WHERE r.articulo_id = " & aliasArticulo & ".id AND r.activo AND r.precio > 0 AND (r.lista_precio_id = " & listaPublico & " OR (r.limite_inferior > 0 AND r.limite_inferior <= 1)) AND {suc})"
        Dim deSucursal As String = If(String.IsNullOrEmpty(parametroAlmacen), "NULL", minimo.Replace("{suc}", "r.sucursal_id = (SELECT al.sucursal_id FROM cat_almacenes al WHERE al.id = " & parametroAlmacen & ")"))
        Return ImpuestosPos.SqlNetoDesdeBase(aliasArticulo, "COALESCE(" & deSucursal & ", " & minimo.Replace("{suc}", "r.sucursal_id IS NULL") & ", 0)")
    End Function

    Public Function ObtenerPreciosCaja(articuloId As Integer, sucursalId As Integer) As PreciosCajaDTO
        Dim dto As New PreciosCajaDTO With {.ArticuloId = articuloId, .SucursalId = SucursalDePreciosCaja(articuloId, sucursalId)}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(codigo::text,''), COALESCE(descripcion::text,'') FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("El articulo " & articuloId & " no existe.")
                    dto.Codigo = rd.GetString(0)
                    dto.Descripcion = rd.GetString(1)
                End Using
            End Using
            If dto.SucursalId <> 0 Then
                Using cmd As New NpgsqlCommand("SELECT COALESCE(nombre::text,'') FROM sis_sucursales WHERE id=@s", cn)
                    cmd.Parameters.AddWithValue("@s", dto.SucursalId)
                    dto.Sucursal = Convert.ToString(cmd.ExecuteScalar())
                End Using
            End If
        End Using
        Dim tabla = ObtenerPreciosRango(articuloId, dto.SucursalId)
        ' En una sucursal, si ninguna escala propia tiene precio, hereda los
        ' tramos generales. Se muestra, no se guarda hasta confirmar.
        If dto.SucursalId <> 0 AndAlso tabla.Rows.Cast(Of DataRow).All(Function(f) Convert.ToDecimal(f("precio")) = 0D) Then
            tabla = ObtenerPreciosRango(articuloId, 0)
            dto.HeredaGeneral = True
        End If
        For Each f As DataRow In tabla.Rows
            dto.Lineas.Add(New LineaPrecioCajaDTO With {.ListaPrecioId = Convert.ToInt32(f("lista_precio_id")), .Lista = Convert.ToString(f("lista")), .Desde = Convert.ToDecimal(f("limite_inferior")), .Hasta = Convert.ToDecimal(f("limite_superior")), .Precio = Convert.ToDecimal(f("precio"))})
        Next
        dto.Costos = VentaBajoCostoPos.CostosDe(articuloId)
        Return dto
    End Function

    ''' <summary>La sucursal de la caja de precios: la elegida SOLO si tiene
    ''' sus propios tramos o en la empresa hay mas de una sucursal. En
    ''' empresa de una sucursal se usan los generales.</summary>
    Public Function SucursalDePreciosCaja(articuloId As Integer, sucursalId As Integer) As Integer
        If sucursalId <= 0 Then Return 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT EXISTS (SELECT 1 FROM cat_articulo_precios_rango WHERE articulo_id=@a AND sucursal_id=@s AND activo=true AND precio > 0), " &
                "      (SELECT COUNT(*) FROM sis_sucursales WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & ")", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using rd = cmd.ExecuteReader()
                    rd.Read()
                    If rd.GetBoolean(0) Then Return sucursalId
                    Return If(rd.GetInt64(1) <= 1, 0, sucursalId)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Sustituye TODOS los tramos de la sucursal del articulo con lo
    ''' capturado. Un tramo fijo (desde 0 hasta 99999 o mas) se guarda con el
    ''' tope "en adelante".</summary>
    Public Function GuardarPreciosCaja(articuloId As Integer, sucursalId As Integer, lineas As List(Of LineaPrecioCajaDTO)) As Integer
        Dim sucursal = SucursalDePreciosCaja(articuloId, sucursalId)
        GuardarPreciosRango(articuloId, sucursal, PrepararLineasRango(If(lineas, New List(Of LineaPrecioCajaDTO)).
                Select(Function(l) New LineaPrecioRangoInfo With {.ListaPrecioId = l.ListaPrecioId, .LimiteInferior = Math.Max(0D, l.Desde), .LimiteSuperior = If(l.Desde <= 0 AndAlso l.Hasta >= 99999D, EnAdelante, 0D), .Precio = l.Precio}).
                ToList()), False)
        Return sucursal
    End Function

    ''' <summary>Prepara los renglones para guardar: quita las listas que no
    ''' traen ningun precio (todas en 0) y recalcula los topes de los tramos
    ''' con corte: cada uno termina 0.01 antes de donde empieza el siguiente y
    ''' el ultimo queda abierto hacia arriba.</summary>
    Public Function PrepararLineasRango(lineas As List(Of LineaPrecioRangoInfo)) As List(Of LineaPrecioRangoInfo)
        Dim res = If(lineas, New List(Of LineaPrecioRangoInfo)).ToList()
        Dim listasEnCero = res.GroupBy(Function(l) l.ListaPrecioId).
            Where(Function(g) g.All(Function(l) l.Precio = 0D)).Select(Function(g) g.Key).ToHashSet()
        res.RemoveAll(Function(l) listasEnCero.Contains(l.ListaPrecioId))
        Dim ordenados = res.Where(Function(l) l.LimiteInferior > 0D OrElse l.LimiteSuperior < 99999D).
            OrderBy(Function(l) l.LimiteInferior).ToList()
        For i = 0 To ordenados.Count - 1
            ordenados(i).LimiteSuperior = If(i < ordenados.Count - 1,
                    ordenados(i + 1).LimiteInferior - 0.01D, EnAdelante)
        Next
        Return res
    End Function

    ''' <summary>Precio neto de un articulo para una lista, sucursal y
    ''' cantidad. Prioridad: precio por escala de la sucursal (rango con
    ''' sucursal_id) → precio fijo de la sucursal (cat_articulo_precios_sucursal)
    ''' → precio general por escala (rango sin sucursal) → precio general de la
    ''' lista (cat_articulo_precios). Sin ninguno se lanza error: un articulo
    ''' sin precio no puede venderse.
    ''' Si se pasa <paramref name="cnExistente"/>, la consulta se hace sobre
    ''' esa misma conexion; <c>Nothing</c> abre una nueva.</summary>
    Public Function ObtenerPrecio(articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidad As Decimal, Optional cnExistente As NpgsqlConnection = Nothing) As Decimal
        If cnExistente IsNot Nothing Then Return ObtenerPrecioConConexion(cnExistente, articuloId, sucursalId, listaPrecioId, cantidad)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerPrecioConConexion(cn, articuloId, sucursalId, listaPrecioId, cantidad)
        End Using
    End Function

    Private Function ObtenerPrecioConConexion(cn As NpgsqlConnection, articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidad As Decimal) As Decimal
        Dim p = PrecioPorRangos(cn, articuloId, sucursalId, listaPrecioId, cantidad)
        If p.HasValue Then Return p.Value
        p = BuscarPrecio(cn, "SELECT precio FROM cat_articulo_precios_sucursal WHERE articulo_id=@a AND sucursal_id=@s AND lista_precio_id=@l AND activo=true LIMIT 1", articuloId, sucursalId, listaPrecioId, cantidad)
        If p.HasValue Then Return ImpuestosPos.FactorArticulo(cn, Nothing, articuloId).NetoUnitario(p.Value)
        p = PrecioPorRangos(cn, articuloId, Nothing, listaPrecioId, cantidad)
        If p.HasValue Then Return p.Value
        p = BuscarPrecio(cn, "SELECT precio FROM cat_articulo_precios WHERE articulo_id=@a AND lista_precio_id=@l AND activo=true LIMIT 1", articuloId, Nothing, listaPrecioId, cantidad)
        If p.HasValue Then Return ImpuestosPos.FactorArticulo(cn, Nothing, articuloId).NetoUnitario(p.Value)
        Dim nombre As String = articuloId.ToString()
        Using cmd As New NpgsqlCommand("SELECT CONCAT(codigo,' - ',descripcion) FROM cat_articulos WHERE id=@a", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Dim o = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then nombre = o.ToString()
        End Using
        Throw New InvalidOperationException("El articulo " & nombre & " no tiene precio configurado para la lista " & listaPrecioId & " en la cantidad " & cantidad.ToString("N2") & ". Capturalo en Articulos -> Precios por rango antes de venderlo.")
    End Function

    ''' <summary>Precio por VOLUMEN TOTAL del grupo de operaciones (no por linea): se suman los kilos del grupo y se obtiene el precio del articulo consumidor por ese volumen, multiplicado por el factor de la conversion para dar el precio por unidad del articulo fuente. Nothing si el articulo no tiene conversion (entonces el precio se calcula por linea con ObtenerPrecio).</summary>
    Public Function ObtenerPrecioPresentacionPorVolumenGrupo(presentacionArticuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidadKilosTotalGrupo As Decimal, Optional cnExistente As NpgsqlConnection = Nothing) As Decimal?
        If cnExistente IsNot Nothing Then Return ObtenerPrecioGrupoConConexion(cnExistente, presentacionArticuloId, sucursalId, listaPrecioId, cantidadKilosTotalGrupo)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerPrecioGrupoConConexion(cn, presentacionArticuloId, sucursalId, listaPrecioId, cantidadKilosTotalGrupo)
        End Using
    End Function

    Private Function ObtenerPrecioGrupoConConexion(cn As NpgsqlConnection, presentacionArticuloId As Integer, sucursalId As Integer, listaPrecioId As Integer, cantidadKilosTotalGrupo As Decimal) As Decimal?
        ' Se resuelve el rango sobre el articulo consumidor de la conversion y se multiplica por su factor.
        Dim consumidorId As Integer, factorConversion As Decimal = 1D
        Using chk As New NpgsqlCommand("SELECT consumidor_articulo_id, factor_nominal FROM cat_articulos_conversion WHERE fuente_articulo_id=@p AND activo=true ORDER BY orden_surtido, id LIMIT 1", cn)
            chk.Parameters.AddWithValue("@p", presentacionArticuloId)
            Using rd = chk.ExecuteReader()
                If rd.Read() Then consumidorId = rd.GetInt32(0) : factorConversion = rd.GetDecimal(1) Else consumidorId = 0
            End Using
        End Using
        If consumidorId = 0 Then
            Dim existeConversion As Boolean
            Using chk As New NpgsqlCommand("SELECT 1 FROM cat_articulos_conversion WHERE consumidor_articulo_id=@p AND activo=true LIMIT 1", cn)
                chk.Parameters.AddWithValue("@p", presentacionArticuloId)
                existeConversion = chk.ExecuteScalar() IsNot Nothing
            End Using
            ' El articulo es el consumidor de una conversion: su precio por
            ' rango aplica directo al volumen de los renglones, a factor 1.
            If Not existeConversion Then Return Nothing
            consumidorId = presentacionArticuloId
            factorConversion = 1D
        End If
        Dim precioVolumen = ObtenerPrecioConConexion(cn, consumidorId, sucursalId, listaPrecioId, cantidadKilosTotalGrupo)
        Return Math.Round(precioVolumen * factorConversion, 4)
    End Function

    ''' <summary>Lee TODOS los rangos de precio de un articulo (todas las
    ''' listas, ya neteados) para una sucursal (o generales si null).</summary>
    Private Function LeerRangos(cn As NpgsqlConnection, articuloId As Integer, sucursalId As Integer?) As List(Of RangoPrecio)
        Dim f = ImpuestosPos.FactorArticulo(cn, Nothing, articuloId)
        Dim lista As New List(Of RangoPrecio)
        Using cmd As New NpgsqlCommand(
                "SELECT lista_precio_id, limite_inferior, limite_superior, precio FROM cat_articulo_precios_rango " &
                "WHERE articulo_id=@a AND activo=true AND precio > 0 AND " & If(sucursalId.HasValue, "sucursal_id=@s", "sucursal_id IS NULL") &
                " ORDER BY lista_precio_id, limite_inferior", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            If sucursalId.HasValue Then cmd.Parameters.AddWithValue("@s", sucursalId.Value)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    lista.Add(New RangoPrecio With {.Lista = rd.GetInt32(0), .Inferior = rd.GetDecimal(1), .Superior = rd.GetDecimal(2), .Precio = f.NetoUnitario(rd.GetDecimal(3))})
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>¿Un renglon por lista? Cierto cuando hay renglones y cada
    ''' lista tiene exactamente uno.</summary>
    Private Function UnRenglonPorLista(filas As List(Of RangoPrecio)) As Boolean
        Return filas.Count > 0 AndAlso filas.GroupBy(Function(f) f.Lista).
            All(Function(g) g.Count = 1)
    End Function

    ''' <summary>Precio neto de un articulo para una lista y cantidad segun
    ''' los rangos de la sucursal (o los generales si es null).</summary>
    Private Function PrecioPorRangos(cn As NpgsqlConnection, articuloId As Integer, sucursalId As Integer?, listaPrecioId As Integer, cantidad As Decimal) As Decimal?
        Return ElegirPrecioRangos(LeerRangos(cn, articuloId, sucursalId), listaPrecioId, cantidad)
    End Function

    ''' <summary>Criterio unico de precio por rango sobre una lista YA
    ''' leida. Un renglon por lista: gana el menor precio entre el renglon de
    ''' la lista y los tramos escalonados que abarcan la cantidad. Con varios
    ''' renglones por lista gana el tramo de mayor inferior que abarca la
    ''' cantidad (el ultimo tramo queda abierto hacia arriba). Sin renglones,
    ''' Nothing.</summary>
    Friend Function ElegirPrecioRangos(filas As List(Of RangoPrecio), listaPrecioId As Integer, cantidad As Decimal) As Decimal?
        If filas.Count = 0 Then Return Nothing
        If UnRenglonPorLista(filas) Then
            Dim precios As New List(Of Decimal)
            Dim fijo = filas.FirstOrDefault(Function(f) f.Lista = listaPrecioId)
            If fijo IsNot Nothing Then precios.Add(fijo.Precio)
            ' Tramos escalonados: el menor de lo que abarquen.
            Dim escalonados = filas.Where(Function(f) Not EsPrecioFijo(f)).ToList()
            Dim maxInf As Decimal = If(escalonados.Count > 0, escalonados.Max(Function(f) f.Inferior), 0D)
            precios.AddRange(escalonados.Where(Function(f) f.Inferior <= cantidad AndAlso (cantidad <= f.Superior OrElse f.Inferior = maxInf)).Select(Function(f) f.Precio))
            If precios.Count = 0 Then Return Nothing
            Return precios.Min()
        End If
        Dim deLista = filas.Where(Function(f) f.Lista = listaPrecioId).ToList()
        Dim maxInferior As Decimal = If(deLista.Count > 0, deLista.Max(Function(f) f.Inferior), 0D)
        Dim elegido = deLista.Where(Function(f) f.Inferior <= cantidad AndAlso (cantidad <= f.Superior OrElse f.Inferior = maxInferior)).
            OrderByDescending(Function(f) f.Inferior).FirstOrDefault()
        Return If(elegido Is Nothing, CType(Nothing, Decimal?), elegido.Precio)
    End Function

    Private Function EsPrecioFijo(f As RangoPrecio) As Boolean
        Return f.Inferior <= 0D AndAlso f.Superior >= 99999D
    End Function

    ''' <summary>Tramos efectivos de precio para el articulo y lista: parte el
    ''' eje de cantidad con los cortes de los renglones y deja el precio
    ''' EFECTIVO de cada tramo, con la cadena rango de la sucursal → precio
    ''' fijo de la sucursal → rango general → precio fijo de la lista. Tramo =
    ''' {corte, 1 si aplica en el corte mismo o 0 si justo despues, precio}.</summary>
    Friend Function TramosDePrecio(rangosSuc As List(Of RangoPrecio), rangosGlob As List(Of RangoPrecio), fijoSuc As Decimal?, fijoLista As Decimal?, listaPrecioId As Integer) As List(Of Object())
        Dim cortes As New SortedSet(Of Decimal) From {0D}
        For Each f As RangoPrecio In rangosSuc.Concat(rangosGlob)
            cortes.Add(Math.Max(0D, f.Inferior))
            cortes.Add(Math.Max(0D, f.Superior))
        Next
        Dim elegir As Func(Of Decimal, Decimal?) = Function(q As Decimal) As Decimal?
                                                      Dim p = PreciosPos.ElegirPrecioRangos(rangosSuc, listaPrecioId, q)
                                                      If p.HasValue Then Return p
                                                      If fijoSuc.HasValue Then Return fijoSuc
                                                      p = PreciosPos.ElegirPrecioRangos(rangosGlob, listaPrecioId, q)
                                                      If p.HasValue Then Return p
                                                      Return fijoLista
                                                  End Function
        Dim tramos As New List(Of Object())
        Dim prev As Decimal? = Nothing
        For Each c As Decimal In cortes
            For Each ant As Boolean In {True, False}
                Dim p = elegir(If(ant, c, c + 0.000001D))
                If Not Nullable.Equals(p, prev) Then
                    tramos.Add(New Object() {c, If(ant, 1, 0), If(p.HasValue, CObj(p.Value), Nothing)})
                    prev = p
                End If
            Next
        Next
        Return tramos
    End Function

    Private Function BuscarPrecio(cn As NpgsqlConnection, sql As String, articuloId As Integer, sucursalId As Object, listaPrecioId As Integer, cantidad As Decimal) As Decimal?
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@s", If(sucursalId Is Nothing, DBNull.Value, sucursalId))
            cmd.Parameters.AddWithValue("@l", listaPrecioId)
            cmd.Parameters.AddWithValue("@c", cantidad)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
            Return Convert.ToDecimal(o)
        End Using
    End Function

    ''' <summary>Escalas de precio del articulo en la sucursal y lista dadas,
    ''' para el titulo del renglon de venta: "Escalas: 1-4.99 = $33 | >= 5 = $31".
    ''' Primero las escalas de la sucursal, si no tiene, las generales. Vacio
    ''' si no hay.</summary>
    Public Function ObtenerEscalasTexto(cn As NpgsqlConnection, articuloId As Integer, sucursalId As Integer, listaPrecioId As Integer) As String
        Dim tramos = ObtenerTramos(cn, articuloId, sucursalId, listaPrecioId)
        If tramos.Count = 0 Then tramos = ObtenerTramos(cn, articuloId, Nothing, listaPrecioId)
        If tramos.Count = 0 Then Return ""
        Return "Escalas: " & String.Join("  |  ", tramos.Select(Function(t) If(t.Item2 >= 100000D, ">= " & t.Item1.ToString("0.##"), t.Item1.ToString("0.##") & "-" & t.Item2.ToString("0.##")) & " = $" & t.Item3.ToString("N2")))
    End Function

    ''' <summary>Todas las listas de precio de venta (de la empresa activa)
    ''' con el precio y las escalas de un articulo: las de la sucursal o, si no
    ''' tiene, las generales.</summary>
    Public Function ObtenerListasConEscalas(cn As NpgsqlConnection, articuloId As Integer, sucursalId As Integer) As List(Of ListaEscalaVentaDTO)
        Dim res As New List(Of ListaEscalaVentaDTO)
        Using cmd As New NpgsqlCommand(
                "SELECT lp.id, lp.nombre FROM cat_listas_precios lp" &
                " WHERE lp.activo=true" & Sesion.FragmentoFiltroEmpresa("lp.empresa_id", False) &
                " ORDER BY lp.orden, lp.id", cn)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    res.Add(New ListaEscalaVentaDTO With {.ListaId = rd.GetInt32(0), .Nombre = rd.GetString(1)})
                End While
            End Using
        End Using
        Dim suc = LeerRangos(cn, articuloId, sucursalId)
        Dim rangos = If(suc.Count > 0, suc, LeerRangos(cn, articuloId, Nothing))
        Dim fijos = UnRenglonPorLista(rangos)
        For Each e As ListaEscalaVentaDTO In res
            Dim tramos = rangos.Where(Function(r) r.Lista = e.ListaId).OrderBy(Function(r) r.Inferior).ToList()
            If tramos.Count = 0 Then Continue For
            e.Precio = tramos(0).Precio
            If fijos Then
                ' Un renglon por lista: su rango es el de la lista completa.
                e.Desde = tramos(0).Inferior
                e.Hasta = If(tramos(0).Superior < 99999D, CType(tramos(0).Superior, Decimal?), Nothing)
            Else
                For Each r In tramos.Skip(1)
                    e.Escalones.Add(New EscalonPrecioDTO With {.Desde = r.Inferior, .Precio = r.Precio})
                Next
            End If
        Next
        Return res
    End Function

    Private Function ObtenerTramos(cn As NpgsqlConnection, articuloId As Integer, sucursalId As Object, listaPrecioId As Integer) As List(Of (Desde As Decimal, Hasta As Decimal, Precio As Decimal))
        Dim f = ImpuestosPos.FactorArticulo(cn, Nothing, articuloId)
        Dim res As New List(Of (Desde As Decimal, Hasta As Decimal, Precio As Decimal))
        Dim sql = "SELECT limite_inferior, limite_superior, precio FROM cat_articulo_precios_rango " &
            "WHERE articulo_id=@a AND lista_precio_id=@l AND activo=true AND " &
            If(sucursalId Is Nothing, "sucursal_id IS NULL", "sucursal_id=@s") &
            " ORDER BY limite_inferior"
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@l", listaPrecioId)
            If sucursalId IsNot Nothing Then cmd.Parameters.AddWithValue("@s", sucursalId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    res.Add((rd.GetDecimal(0), rd.GetDecimal(1), f.NetoUnitario(rd.GetDecimal(2))))
                End While
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Caja de precios: un renglon por lista activa de la empresa
    ''' con el tramo de la sucursal (o el general si la sucursal es 0).
    ''' Neteado.</summary>
    Public Function ObtenerPreciosRango(articuloId As Integer, sucursalId As Integer) As DataTable
        Dim tabla As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String = If(sucursalId = 0,
                "SELECT lp.id lista_precio_id,lp.nombre lista,COALESCE(r.precio,0) precio,COALESCE(r.limite_inferior,0) limite_inferior,COALESCE(r.limite_superior,999999.999999) limite_superior FROM cat_listas_precios lp LEFT JOIN cat_articulo_precios_rango r ON r.articulo_id=@a AND r.lista_precio_id=lp.id AND r.sucursal_id IS NULL AND r.activo=true WHERE lp.activo=true" & Sesion.FragmentoFiltroEmpresa("lp.empresa_id", False) & " ORDER BY lp.orden,lp.id",
                "SELECT lp.id lista_precio_id,lp.nombre lista,COALESCE(r.precio,0) precio,COALESCE(r.limite_inferior,0) limite_inferior,COALESCE(r.limite_superior,999999.999999) limite_superior FROM cat_listas_precios lp LEFT JOIN cat_articulo_precios_rango r ON r.articulo_id=@a AND r.lista_precio_id=lp.id AND r.sucursal_id=@s AND r.activo=true WHERE lp.activo=true" & Sesion.FragmentoFiltroEmpresa("lp.empresa_id", False) & " ORDER BY lp.orden,lp.id")
            Using ad As New NpgsqlDataAdapter(sql, cn)
                ad.SelectCommand.Parameters.AddWithValue("@a", articuloId)
                ad.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                ad.Fill(tabla)
            End Using
            Dim f = ImpuestosPos.FactorArticulo(cn, Nothing, articuloId)
            For Each r As DataRow In tabla.Rows
                r("precio") = f.NetoUnitario(Convert.ToDecimal(r("precio")))
            Next
        End Using
        Return tabla
    End Function

    ''' <summary>Exige que cada precio de venta capturado no quede abajo del
    ''' costo del articulo. Lanza InvalidOperationException si una o mas
    ''' capturas quedan abajo y permitirBajoCosto=False. Si es True, se
    ''' registra en la bitacora. Si no hay renglones, no hace nada.</summary>
    Public Sub ExigirPreciosSobreCosto(articuloId As Integer, lineas As IEnumerable(Of (ListaPrecioId As Integer, Precio As Decimal)), permitirBajoCosto As Boolean)
        Dim renglones = If(lineas, Enumerable.Empty(Of (ListaPrecioId As Integer, Precio As Decimal))()).ToList()
        If renglones.Count = 0 Then Return
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim advertencias As List(Of String)
            Dim nombresLista As New Dictionary(Of Integer, String)
            Using cmdNom As New NpgsqlCommand("SELECT id, COALESCE(nombre::text, id::text) FROM cat_listas_precios", cn)
                Using rdnom = cmdNom.ExecuteReader()
                    While rdnom.Read()
                        nombresLista(rdnom.GetInt32(0)) = rdnom.GetString(1)
                    End While
                End Using
            End Using
            advertencias = VentaBajoCostoPos.PreciosAbajoDelCosto(cn, Nothing, articuloId,
                    renglones.Select(Function(l) (If(nombresLista.ContainsKey(l.Item1), nombresLista(l.Item1), "Lista " & l.Item1), l.Item2)))
            If advertencias.Count = 0 Then Return
            If permitirBajoCosto Then
                Bitacora.RegistrarBitacora("PRECIO_BAJO_COSTO", "cat_articulo_precios_rango", articuloId,
                        "Guardado a proposito abajo del costo: " & String.Join("; ", advertencias))
                Return
            End If
            Throw New InvalidOperationException(PrefijoBajoCosto & ":" & Environment.NewLine & "  " & String.Join(Environment.NewLine & "  ", advertencias))
        End Using
    End Sub

    ''' <summary>Guarda la escala de UNA sucursal (0 = general): valida el
    ''' costo, que ningun precio venga en cero, que ningun tramo este invertido,
    ''' que cada lista traiga un solo renglon y que los tramos con corte no se
    ''' encimen ni suban de precio con el volumen. Sustituye los tramos
    ''' guardados y reactiva el articulo si estaba apagado por no tener
    ''' precio.</summary>
    Public Sub GuardarPreciosRango(articuloId As Integer, sucursalId As Integer, lineas As List(Of LineaPrecioRangoInfo), Optional permitirBajoCosto As Boolean = False)
        ExigirPreciosSobreCosto(articuloId, If(lineas, New List(Of LineaPrecioRangoInfo)).Select(Function(l) (l.ListaPrecioId, l.Precio)), permitirBajoCosto)
        For Each l In If(lineas, New List(Of LineaPrecioRangoInfo))
            If l.Precio <= 0D Then Throw New InvalidOperationException("El precio de la lista " & l.ListaPrecioId & " (tramo " & l.LimiteInferior.ToString("N2") & " a " & l.LimiteSuperior.ToString("N2") & ") viene en cero. Cero no es un precio valido: un articulo sin precio no se puede vender.")
            If l.LimiteSuperior < l.LimiteInferior Then Throw New InvalidOperationException("El tramo de la lista " & l.ListaPrecioId & " esta invertido (" & l.LimiteInferior.ToString("N2") & " a " & l.LimiteSuperior.ToString("N2") & "): ninguna cantidad caeria en el, y el articulo quedaria sin precio.")
        Next
        Dim todas = If(lineas, New List(Of LineaPrecioRangoInfo))
        Dim duplicada = todas.GroupBy(Function(l) l.ListaPrecioId).FirstOrDefault(Function(g) g.Count() > 1)
        If duplicada IsNot Nothing Then Throw New InvalidOperationException("La lista " & duplicada.Key & " trae " & duplicada.Count() & " renglones. Cada lista lleva UN precio con su rango: el tope de una lista es el inicio de la siguiente menos 0.01 (Publico 0 a 4.99, MedMay desde 5...).")
        ' Solo los tramos con corte (no fijos) se revisan entre si.
        Dim rangos = todas.
            Where(Function(l) l.LimiteInferior > 0D OrElse l.LimiteSuperior < 99999D).
            OrderBy(Function(l) l.LimiteInferior).ToList()
        For i As Integer = 1 To rangos.Count - 1
            If rangos(i).LimiteInferior <= rangos(i - 1).LimiteSuperior Then
                Throw New InvalidOperationException("Los rangos de las listas " & rangos(i - 1).ListaPrecioId & " y " & rangos(i).ListaPrecioId & " se enciman (" & rangos(i - 1).LimiteInferior.ToString("N2") & "-" & rangos(i - 1).LimiteSuperior.ToString("N2") & " y " & rangos(i).LimiteInferior.ToString("N2") & "-" & rangos(i).LimiteSuperior.ToString("N2") & "). Cada lista empieza donde termina la anterior.")
            End If
            If rangos(i).Precio > rangos(i - 1).Precio Then
                Throw New InvalidOperationException("La lista " & rangos(i).ListaPrecioId & " (desde " & rangos(i).LimiteInferior.ToString("N2") & ") cobra " & rangos(i).Precio.ToString("N2") & ", MAS que la anterior (" & rangos(i - 1).Precio.ToString("N2") & "). Con mas volumen el precio baja o se queda igual, nunca sube.")
            End If
        Next
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Lock de grano fino por articulo: guardados concurrentes del mismo articulo desde otras terminales se serializan; se libera solo al commitear o abortar.
                Using cmdLock As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext('precios_rango'), @a)", cn, tx)
                    cmdLock.Parameters.AddWithValue("@a", articuloId)
                    cmdLock.ExecuteNonQuery()
                End Using
                Dim f = ImpuestosPos.FactorArticulo(cn, tx, articuloId)
                Using cmd As New NpgsqlCommand(If(sucursalId = 0, "DELETE FROM cat_articulo_precios_rango WHERE articulo_id=@a AND sucursal_id IS NULL", "DELETE FROM cat_articulo_precios_rango WHERE articulo_id=@a AND sucursal_id=@s"), cn, tx)
                    cmd.Parameters.AddWithValue("@a", articuloId)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.ExecuteNonQuery()
                End Using
                For Each l In lineas
                    Using cmd As New NpgsqlCommand("INSERT INTO cat_articulo_precios_rango(articulo_id,sucursal_id,lista_precio_id,limite_inferior,limite_superior,precio,activo) VALUES(@a, @s, @l, @i, @u, @p, true)", cn, tx)
                        cmd.Parameters.AddWithValue("@a", articuloId)
                        cmd.Parameters.AddWithValue("@s", If(sucursalId = 0, DBNull.Value, CType(sucursalId, Object)))
                        cmd.Parameters.AddWithValue("@l", l.ListaPrecioId)
                        cmd.Parameters.AddWithValue("@i", l.LimiteInferior)
                        cmd.Parameters.AddWithValue("@u", l.LimiteSuperior)
                        cmd.Parameters.AddWithValue("@p", f.BaseUnitaria(l.Precio))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' Con precio capturado, el articulo apagado por no tenerlo se reactiva.
                Dim reactivado As Boolean = DiagnosticoImpuestosPos.ReactivarCorregidos(cn, tx, articuloId) > 0
                tx.Commit()
                If reactivado Then Bitacora.RegistrarBitacora("ACTIVAR", "cat_articulos", articuloId,
                        "Reactivado al capturarle su precio de venta (estaba apagado por no tenerlo)")
            End Using
        End Using
    End Sub

    ''' <summary>Ejecuta un cambio de impuestos conservando el precio final de
    ''' venta: toma los factores antes y despues del cambio y re-netea los
    ''' precios de los articulos cuyo impuesto cambio (rangos, listas,
    ''' sucursales, cat_articulos y promociones de precio fijo). Devuelve lo
    ''' que devuelve el cambio.</summary>
    Public Function ConservandoNeto(cn As NpgsqlConnection, tx As NpgsqlTransaction, cambiarImpuestos As Func(Of Integer)) As Integer
        Dim sufijo As String = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim tablaAntes As String = "rb_antes_" & sufijo
        Dim tablaDespues As String = "rb_despues_" & sufijo
        Dim tablaCambio As String = "rb_cambio_" & sufijo
        Dim ejecutar = Sub(sql As String)
                           Using cmd As New NpgsqlCommand(sql, cn, tx)
                               cmd.CommandTimeout = 600
                               cmd.ExecuteNonQuery()
                           End Using
                       End Sub
        Dim existeTabla = Function(tabla As String) As Boolean
                              Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn, tx)
                                  cmd.Parameters.AddWithValue("@t", tabla)
                                  Return CBool(cmd.ExecuteScalar())
                              End Using
                          End Function
        ejecutar("CREATE TEMP TABLE " & tablaAntes & " AS WITH " & ImpuestosPos.SqlCteFactores("f") & " SELECT * FROM f")
        Try
            Dim resultado = cambiarImpuestos()
            ejecutar("CREATE TEMP TABLE " & tablaDespues & " AS WITH " & ImpuestosPos.SqlCteFactores("f") & " SELECT * FROM f")
            ejecutar("CREATE TEMP TABLE " & tablaCambio & " AS SELECT a.articulo_id, a.otros a_otros, a.cuota a_cuota, a.iva a_iva, d.otros d_otros, d.cuota d_cuota, d.iva d_iva FROM " & tablaAntes & " a JOIN " & tablaDespues & " d USING (articulo_id) WHERE (a.otros, a.cuota, a.iva) IS DISTINCT FROM (d.otros, d.cuota, d.iva)")
            ' Precio final con los factores de antes, re-neteado con los nuevos.
            Dim reneto = Function(col As String) "ROUND((ROUND((" & col & " * (1 + c.a_otros) + c.a_cuota) * (1 + c.a_iva), " & 4 & ") / (1 + c.d_iva) - c.d_cuota) / (1 + c.d_otros), " & 6 & ")"
            ejecutar("UPDATE cat_articulo_precios_rango r SET precio = " & reneto("r.precio") & " FROM " & tablaCambio & " c WHERE c.articulo_id = r.articulo_id AND r.precio > 0")
            If existeTabla("cat_articulo_precios") Then
                ejecutar("UPDATE cat_articulo_precios r SET precio = " & reneto("r.precio") & " FROM " & tablaCambio & " c WHERE c.articulo_id = r.articulo_id AND r.precio > 0")
            End If
            If existeTabla("cat_articulo_precios_sucursal") Then
                ejecutar("UPDATE cat_articulo_precios_sucursal r SET precio = " & reneto("r.precio") & " FROM " & tablaCambio & " c WHERE c.articulo_id = r.articulo_id AND r.precio > 0")
            End If
            ejecutar("UPDATE cat_articulos a SET " & String.Join(", ", Enumerable.Range(1, 5).Select(Function(n) String.Format("precio_venta{0} = CASE WHEN a.precio_venta{1} > 0 THEN ", n, n) & reneto(String.Format("a.precio_venta{0}", n)) & String.Format(" ELSE a.precio_venta{0} END", n))) & " FROM " & tablaCambio & " c WHERE c.articulo_id = a.id")
            If existeTabla("ven_promociones_premio") Then
                ejecutar("UPDATE ven_promociones_premio r SET valor = " & reneto("r.valor") & " FROM " & tablaCambio & " c WHERE c.articulo_id = r.articulo_id AND r.tipo_premio = 'PRECIO_FIJO' AND r.valor > 0")
            End If
            Return resultado
        Finally
            Try
                ejecutar("DROP TABLE IF EXISTS " & tablaAntes & ", " & tablaDespues & ", " & tablaCambio)
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>Precios fijos de las cinco listas por sucursal activa: el de
    ''' la sucursal o, si no tiene, el general de la lista. Neteados.</summary>
    Public Function ObtenerPreciosPorSucursal(articuloId As Integer) As DataTable
        Dim tabla As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String = "SELECT s.id sucursal_id,s.nombre sucursal,COALESCE(ps1.precio,ap1.precio,0) publico,COALESCE(ps2.precio,ap2.precio,0) medio_mayoreo,COALESCE(ps3.precio,ap3.precio,0) mayoreo,COALESCE(ps4.precio,ap4.precio,0) especial_distribuidor,COALESCE(ps5.precio,ap5.precio,0) ruta FROM sis_sucursales s " &
                "LEFT JOIN cat_articulo_precios ap1 ON ap1.articulo_id=@a AND ap1.lista_precio_id=1 " &
                "LEFT JOIN cat_articulo_precios ap2 ON ap2.articulo_id=@a AND ap2.lista_precio_id=2 " &
                "LEFT JOIN cat_articulo_precios ap3 ON ap3.articulo_id=@a AND ap3.lista_precio_id=3 " &
                "LEFT JOIN cat_articulo_precios ap4 ON ap4.articulo_id=@a AND ap4.lista_precio_id=4 " &
                "LEFT JOIN cat_articulo_precios ap5 ON ap5.articulo_id=@a AND ap5.lista_precio_id=5 " &
                "LEFT JOIN cat_articulo_precios_sucursal ps1 ON ps1.articulo_id=@a AND ps1.sucursal_id=s.id AND ps1.lista_precio_id=1 " &
                "LEFT JOIN cat_articulo_precios_sucursal ps2 ON ps2.articulo_id=@a AND ps2.sucursal_id=s.id AND ps2.lista_precio_id=2 " &
                "LEFT JOIN cat_articulo_precios_sucursal ps3 ON ps3.articulo_id=@a AND ps3.sucursal_id=s.id AND ps3.lista_precio_id=3 " &
                "LEFT JOIN cat_articulo_precios_sucursal ps4 ON ps4.articulo_id=@a AND ps4.sucursal_id=s.id AND ps4.lista_precio_id=4 " &
                "LEFT JOIN cat_articulo_precios_sucursal ps5 ON ps5.articulo_id=@a AND ps5.sucursal_id=s.id AND ps5.lista_precio_id=5 " &
                "WHERE s.activo=true" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY s.nombre"
            Using ad As New NpgsqlDataAdapter(sql, cn)
                ad.SelectCommand.Parameters.AddWithValue("@a", articuloId)
                ad.Fill(tabla)
            End Using
            Dim f = ImpuestosPos.FactorArticulo(cn, Nothing, articuloId)
            For Each r As DataRow In tabla.Rows
                For Each col As String In New String() {"publico", "medio_mayoreo", "mayoreo", "especial_distribuidor", "ruta"}
                    r(col) = f.NetoUnitario(Convert.ToDecimal(r(col)))
                Next
            Next
        End Using
        Return tabla
    End Function

    Public Sub GuardarPreciosPorSucursal(articuloId As Integer, lineas As List(Of LineaPrecioSucursalInfo))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each l In lineas
                GuardarUnPrecioSucursal(cn, articuloId, l.SucursalId, 1, l.Publico)
                GuardarUnPrecioSucursal(cn, articuloId, l.SucursalId, 2, l.MedioMayoreo)
                GuardarUnPrecioSucursal(cn, articuloId, l.SucursalId, 3, l.Mayoreo)
                GuardarUnPrecioSucursal(cn, articuloId, l.SucursalId, 4, l.EspecialDistribuidor)
                GuardarUnPrecioSucursal(cn, articuloId, l.SucursalId, 5, l.Ruta)
            Next
        End Using
        Bitacora.RegistrarBitacora("GUARDAR", "articulo_precios_sucursal", articuloId, "Precios por sucursal actualizados")
    End Sub

    Private Sub GuardarUnPrecioSucursal(cn As NpgsqlConnection, articuloId As Integer, sucursalId As Integer, listaId As Integer, precio As Decimal)
        Using cmd As New NpgsqlCommand("INSERT INTO cat_articulo_precios_sucursal(articulo_id,sucursal_id,lista_precio_id,precio,activo) VALUES(@a, @s, @l, @p, true) ON CONFLICT (articulo_id,sucursal_id,lista_precio_id) DO UPDATE SET precio=@p,activo=true", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@l", listaId)
            cmd.Parameters.AddWithValue("@p", ImpuestosPos.FactorArticulo(cn, Nothing, articuloId).BaseUnitaria(precio))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module

' ============================================================
'  Autorizacion por cambio de precio en el punto de venta
' ------------------------------------------------------------
'  Regla de negocio:
'   * Cuando el precio CAPTURADO difiere del precio de lista
'     -en CUALQUIER sentido, mas bajo o mas alto- se pide
'     autorizacion con credenciales.
'   * El costo NO se compara: vender por debajo del costo, por
'     encima, o igual, no pide autorizacion por costo.
' Si el precio no cambio, se liga normal; si cambio (sea mas
' bajo o mas alto), la captura de credenciales es obligatoria.
' ------------------------------------------------------------
'  Este modulo centraliza:
'   * la decision  (RequiereAutorizacion)
'   * la visibilidad del costo en el POS (con el permiso
'     posVerCosto o si la caja del turno lo permite).
'   * las constantes de los permisos que lo gobiernan.
'   * la conversion entre margen y precio.
' ============================================================
Public Module AutorizacionCambiosPrecioPos

    ' Permiso que muestra el COSTO del articulo en el punto de venta.
    Public Const PermisoVerCosto As String = "posVerCosto"

    ' Permiso de ajustar el PRECIO de venta capturando un porcentaje
    ' de margen mientras se ve el costo.
    Public Const PermisoPrecioMargen As String = "posPrecioMargen"

    ' La linea requiere autorizacion manual del cambio de precio de venta?
    ' Regla unica: lista <> venta en cualquier sentido. El costo NO se
    ' compara aqui; vender por debajo del costo no pide autorizacion.
    Public Function RequiereAutorizacion(precioLista As Decimal, _
                                         precioVenta As Decimal, _
                                         costoPromedio As Decimal) As Boolean
        ' Autorizacion clavada al precio de venta en CUALQUIER cambio,
        ' mas bajo o mas alto que el precio de lista, sin importar el
        ' costo. Si el precio no cambio no pide nada; si cambio, la
        ' captura de credenciales es obligatoria.
        Return Math.Round(precioVenta, 4) <> Math.Round(precioLista, 4)
    End Function

    ' Costo promedio actual del articulo.
    Public Function ObtenerCostoPromedio(cn As Npgsql.NpgsqlConnection, articuloId As Integer) As Decimal
        Using cmd As New Npgsql.NpgsqlCommand( _
            "SELECT costo_promedio FROM cat_articulos WHERE id=@a", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Dim o = cmd.ExecuteScalar()
            ' A missing article and a NULL cost both read as 0, so callers cannot tell "no
            ' cost loaded" from a real zero cost.
            If o Is Nothing OrElse IsDBNull(o) Then Return 0D
            Return Convert.ToDecimal(o)
        End Using
    End Function

    ' El costo del articulo solo se revela si el usuario cuenta con el
    ' permiso posVerCosto, o si la caja del turno permite ver el costo.
    Public Function CostoVisible(costoReal As Decimal) As Decimal
        ' El permiso posVerCosto siempre lo revela.
        If Sesion.TienePermiso(PermisoVerCosto) Then Return costoReal
        ' O si la caja registradora seleccionada permite ver el costo
        ' (configuracion de la caja). Se resuelve por la sesion de caja
        ' del turno, que es donde vive el permiso de la caja.
        If CajaDelTurnoPermiteCosto() Then Return costoReal
        ' Without either grant the cost is masked as 0, the same value shown for an article
        ' that has no cost loaded.
        Return 0D
    End Function

    ' La caja de la sesion de caja del turno permite ver el costo?
    ' La configuracion de la caja se lee via CajaPos.ObtenerCajasSucursal
    ' con la sucursal principal de la sesion, y el resultado se memoiza
    ' en el contexto de la sesion.
    Private Function CajaDelTurnoPermiteCosto() As Boolean
        Dim ctx = Sesion.Actual
        ' Ya resuelto en esta sesion: no repita el acceso a BD.
        If ctx.CajaPermiteVerCosto.HasValue Then Return ctx.CajaPermiteVerCosto.Value

        ' Starts denied. Each step that finds nothing leaves it false: no posVenta, no main
        ' branch, no open turn, a turn without a register, or a register not in the list.
        Dim permite = False
        Try
            ' La caja del turno es la de la sesion abierta del usuario
            ' (CajaPos.ObtenerSesionAbiertaDelUsuario), no necesariamente
            ' la primera por id: con varias cajas por sucursal, tomar la
            ' incorrecta podia negarle el costo aunque su caja si tuviera
            ' el permiso.
            If Sesion.TienePermiso("posVenta") AndAlso Sesion.SucursalPrincipalID > 0 Then
                ' Without posVenta or a positive main branch no lookup is made, and the answer
                ' is false.
                Dim turno = CajaPos.ObtenerSesionAbiertaDelUsuario( _
                    Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
                If turno IsNot Nothing AndAlso turno.CajaId.HasValue Then
                    For Each c In CajaPos.ObtenerCajasSucursal(Sesion.SucursalPrincipalID)
                        If c.Item1 = turno.CajaId.Value Then
                            ' The register is matched by Item1 against the turn's CajaId, and
                            ' Item9 is read as its show-cost setting.
                            permite = c.Item9
                            ' The first matching id wins.
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch
            ' A failed lookup denies the cost.
            permite = False
        End Try

        ' Whatever was decided here, including a false from an error, is returned by later
        ' calls in the same session without querying again.
        ctx.CajaPermiteVerCosto = permite
        Return permite
    End Function

    ' Evalua todas las lineas de la venta UNA SOLA VEZ (costo promedio
    ' por articulo) y entrega, en el mismo orden, que renglones requieren
    ' autorizacion manual del precio.
    Public Function EvaluarRenglones(lineas As List(Of RenglonPrecioDTO)) As EvaluacionPreciosDTO
        Dim evaluacion As New EvaluacionPreciosDTO()
        ' Null or empty input returns an evaluation whose Requiere list is empty.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Return evaluacion
        ' Costo unitario real por articulo. La consulta vive dentro
        ' del modulo de autorizacion para que la regla de seguridad no
        ' regrese al cliente.
        Dim costos As New Dictionary(Of Integer, Decimal)()
        Dim unidadesTrabajo As New Dictionary(Of Integer, Integer)()
        Dim factoresTrabajo As New Dictionary(Of Integer, Decimal)()
        ' Ids of 0 or less are not queried, but their lines still get a flag, with cost 0.
        ' Distinct makes each article read once.
        Dim ids = lineas.Select(Function(l) l.ArticuloId) _
                        .Where(Function(id) id > 0) _
                        .Distinct().ToArray()
        ' The database is skipped entirely when no line has a positive id.
        If ids.Length > 0 Then
            Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' PERF: unidad alterna y factor de conversion viajan aqui
                ' para no obligar a una segunda consulta por articulo.
                ' Solo sirven para comparar la unidad de precio de la
                ' linea contra el costo promedio del articulo.
                Using cmd As New Npgsql.NpgsqlCommand( _
                    "SELECT id, COALESCE(costo_promedio,0), COALESCE(unidad_alterna_id,0), COALESCE(factor_conversion,0)" & _
                    " FROM cat_articulos WHERE id = ANY(@ids)", cn)
                    cmd.Parameters.AddWithValue("@ids", ids)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            Dim articuloId = rd.GetInt32(0)
                            ' The three dictionaries are filled together, so a key in costos
                            ' guarantees the same key in the other two. The lookups below rely
                            ' on that.
                            costos(articuloId) = rd.GetDecimal(1)
                            unidadesTrabajo(articuloId) = rd.GetInt32(2)
                            factoresTrabajo(articuloId) = rd.GetDecimal(3)
                        End While
                    End Using
                End Using
            End Using
        End If
        ' El costo se expresa en la MISMA unidad que el precio capturado:
        ' si la linea se capturo en la unidad alterna, 1 unidad alterna =
        ' factor_conversion unidades base. Si un articulo no tiene costo
        ' cargado, el costo vale 0.
        For Each linea In lineas
            Dim costoReal = 0D
            If costos.ContainsKey(linea.ArticuloId) Then
                costoReal = costos(linea.ArticuloId)
                If linea.UnidadId.HasValue AndAlso unidadesTrabajo(linea.ArticuloId) > 0 Then
                    ' Only a line captured in the article's alternate unit with a positive
                    ' factor scales the cost. Example: cost 2.50 per base unit and factor 12
                    ' give 30.00 per alternate unit.
                    If linea.UnidadId.Value = unidadesTrabajo(linea.ArticuloId) AndAlso _
                       factoresTrabajo(linea.ArticuloId) > 0D Then
                        costoReal *= factoresTrabajo(linea.ArticuloId)
                    End If
                End If
            End If
            ' One flag per input line in input order, including lines with unknown articles,
            ' so index i of Requiere belongs to line i.
            evaluacion.Requiere.Add(RequiereAutorizacion(linea.PrecioLista, linea.PrecioVenta, costoReal))
        Next
        Return evaluacion
    End Function


    ' Precio de VENTA resultante de un porcentaje sobre la base dada.
    ' modo COSTO  -> precio = costo * (1 + mp/100).
    ' otro modo   -> margen sobre venta: precio = costo / (1 - mp/100);
    '                el porcentaje no puede ser mayor a 99.99%.
    Function PrecioDesdeMargen(costo As Decimal, porcentaje As Decimal, modo As String) As Decimal
        ' A zero or negative cost gives price 0 in both modes.
        If costo <= 0D Then Return 0D
        If EsModoSobreCosto(modo) Then
            ' Example: cost 10 at 25% gives 12.5000.
            Return Math.Round(costo * (1D + porcentaje / 100D), 4)
        Else
            ' The cap keeps the divisor above zero, since 100% would divide by zero. Example:
            ' cost 10 at 40% gives 16.6667, and 150% is capped to 99.99, giving 100000.0000.
            ' Negative percentages are not capped: -25% gives 8.0000.
            Dim porcentajeManejable = Math.Min(porcentaje, 99.99D)
            Return Math.Round(costo / (1D - porcentajeManejable / 100D), 4)
        End If
    End Function

    ' Margen actual sobre la base indicada (costo o precio de venta).
    ' Un margen negativo indica precio por debajo del costo.
    Function MargenDesdePrecio(costo As Decimal, precio As Decimal, modo As String) As Decimal
        If costo <= 0D Then Return 0D
        If EsModoSobreCosto(modo) Then
            ' Example: cost 10 and price 12.50 give 25.00.
            Return Math.Round(((precio - costo) / costo) * 100D, 2)
        End If
        ' A price of 0 would divide by zero, so it is reported as margin 0.
        If precio = 0D Then Return 0D
        ' Example: cost 10 and price 12.50 give 20.00. A price of 8 gives -25.00.
        Return Math.Round(((precio - costo) / precio) * 100D, 2)
    End Function

    Function EsModoSobreCosto(modo As String) As Boolean
        ' Nothing reads as empty, and spaces and case are ignored. Any value other than COSTO,
        ' including empty, selects margin on the selling price.
        Return String.Equals((If(modo, "")).Trim(), "COSTO", StringComparison.OrdinalIgnoreCase)
    End Function

    Function EtiquetaModo(modo As String) As String
        If EsModoSobreCosto(modo) Then Return "sobre costo"
        Return "sobre venta"
    End Function

End Module

' Renglon minimo de la venta que necesita la regla: identifica el articulo
' y expone siempre los dos precios.
Public Class RenglonPrecioDTO
    Public Property ArticuloId As Integer
    ' Unidad realmente capturada en la consola. Es opcional para mantener
    ' la compatibilidad limpia con flujos que no tienen presentacion alterna.
    Public Property UnidadId As Integer?
    ' NOMBRES EXPLICITOS: PrecioLista es lo que dice el catalogo,
    ' PrecioVenta es lo que el cajero pidio cobrar.
    Public Property PrecioLista As Decimal
    Public Property PrecioVenta As Decimal
End Class

' Contrato seguro entre la regla centralizada y la consola/cliente.
' Guarda un flag por renglon en el mismo orden recibido; cada flag indica
' que esa linea cambio el precio de venta contra su precio de lista.
Public Class EvaluacionPreciosDTO
    ''' <summary>
    ''' Initialized so that even an empty evaluation exposes a list, never Nothing.
    ''' </summary>
    Public Property Requiere As New List(Of Boolean)()
End Class

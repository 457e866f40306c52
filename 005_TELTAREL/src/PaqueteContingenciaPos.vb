Imports Npgsql

''' <summary>
''' Everything the register needs to sell offline is read here into one DTO. Prices leave already
''' converted to net, so the register applies no tax factor to them.
''' </summary>
Public Module PaqueteContingenciaPos

    ''' <summary>Marca que la caja puede vender sin servidor. Lanza si no esta habilitada
    ''' o no existe. La habilitacion se concede en Cajas > Vende sin servidor.</summary>
    Public Sub ExigirCajaHabilitada(cajaId As Integer)
        ' A missing or inactive register returns no row, so ExecuteScalar gives Nothing. COALESCE
        ' turns a null flag into false, so that case fails on the second check instead.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(vende_sin_servidor,false) FROM cat_cajas WHERE id=@c AND activo=true", cn)
                cmd.Parameters.AddWithValue("@c", cajaId)
                Dim resultado = cmd.ExecuteScalar()
                If resultado Is Nothing OrElse IsDBNull(resultado) Then
                    Throw New InvalidOperationException("La caja " & cajaId & " no existe o esta inactiva.")
                End If
                If Not Convert.ToBoolean(resultado) Then
                    Throw New InvalidOperationException("Esta caja no esta habilitada para vender sin servidor (Cajas > Vende sin servidor).")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>Arma el paquete de contingencia: catalogo de venta, listas, factores de
    ''' impuestos, precios (fijo y por rango) y codigos de barras. Solo para las cajas con
    ''' vende sin servidor habilitado; en otro caso lanza la excepcion (defensa en
    ''' profundidad por si la vista no oculta el acceso).
    ''' Los precios se publican ya "neto" = costo base * factor de impuestos.</summary>
    Public Function Construir(cajaId As Integer) As PaqueteContingenciaDTO
        Dim impresora As New ImpresoraContingenciaDTO()
        Dim sucursalId As Integer
        Dim almacenId As Integer
        Dim permitido As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Defaults: almacen_id 0 means no warehouse filter later, the protocol falls back to
            ' 'servidor', and the ticket width falls back to 40.
            Using cmd As New NpgsqlCommand("SELECT sucursal_id, COALESCE(almacen_id,0), COALESCE(vende_sin_servidor,false), COALESCE(protocolo_impresora,'servidor'), COALESCE(impresora_tickets,''), COALESCE(ancho_ticket,40) FROM cat_cajas WHERE id=@c AND activo=true", cn)
                cmd.Parameters.AddWithValue("@c", cajaId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() Then Throw New InvalidOperationException("La caja " & cajaId & " no existe o esta inactiva.")
                    sucursalId = dr.GetInt32(0)
                    almacenId = dr.GetInt32(1)
                    permitido = dr.GetBoolean(2)
                    impresora.Protocolo = dr.GetString(3)
                    impresora.Direccion = dr.GetString(4).Trim()
                    impresora.Ancho = dr.GetInt32(5)
                End Using
            End Using
        End Using
        ' This check runs after the reader and connection are closed and uses the same message as
        ' ExigirCajaHabilitada.
        If Not permitido Then Throw New InvalidOperationException("Esta caja no esta habilitada para vender sin servidor (Cajas > Vende sin servidor).")

        ' EmpresaId is at least 1, so an active company id of 0 or less is published as 1.
        Dim pkg As New PaqueteContingenciaDTO() With {
            .Generado = DateTime.UtcNow,
            .EmpresaId = Math.Max(1, Sesion.EmpresaActivaId),
            .SucursalId = sucursalId,
            .CajaId = cajaId,
            .Impresora = impresora,
            .AlmacenId = almacenId,
            .OcultaSinExistencia = ArticulosPos.PosOcultaSinExistencia(sucursalId)}

        ' Catalogo de venta y lineas, con la misma consulta que usa el POS en linea
        ' (existencia del almacen).
        Dim dt = ArticulosPos.ObtenerProductosParaVentaTiles(Nothing, If(almacenId > 0, CType(almacenId, Integer?), Nothing), False, False)
        ' A warehouse id of 0 is passed as Nothing to both catalog queries.
        Dim dtLineas = ArticulosPos.ObtenerLineasParaVenta(If(almacenId > 0, CType(almacenId, Integer?), Nothing), False)

        pkg.Familias = dtLineas.Rows.Cast(Of DataRow)().
            Select(Function(r) New FamiliaContingenciaDTO() With {
                .Id = Convert.ToInt32(r("id")),
                .Descripcion = Convert.ToString(r("descripcion")),
                .ImagenHash = Convert.ToString(r("imagen_hash"))}).ToList()

        ' All following reads share this connection and run one after another. Each reader is
        ' closed before the next command runs.
        Using cn2 = Conexion.ObtenerConexion()
            cn2.Open()
            pkg.Listas = LeerListas(cn2)

            ' Redondeo del punto de cobro (configuracion POS).
            pkg.Redondeo = RedondeoTicketPos.Configuracion(cn2, Nothing, sucursalId)
            ' Catalogo de impuestos (id, tipo, tipo_factor, valor) para que la caja
            ' calcule el desglose de impuestos como el servidor.
            pkg.Impuestos = LeerImpuestosCatalogo(cn2)

            ' Formato de impresion (misma plantilla que el servidor).
            pkg.Ticket = LeerTicketVenta(cn2, pkg.EmpresaId, sucursalId, cajaId)

            ' Factores de impuestos (misma formula unica que el resto del sistema).
            Dim factores = LeerFactores(cn2)
            ' Rangos por tramo (vigentes: precio > 0, globales o de la propia sucursal).
            ' La logica de orden, limites y fallback vive compartida en PreciosPos.
            ' Precio/rangos se publican ya "neto" (costo base * factor), listos para la caja.
            ' Se leen TODOS los tramos en bloque (una consulta, sin N+1 por producto); el
            ' emparejamiento con la lista del producto se resuelve al armar cada articulo.
            Dim rangos = LeerRangosEnBloque(cn2, sucursalId, factores)
            ' Branch and global fixed prices are kept in separate maps so TramosDePrecio receives
            ' both and decides which applies.
            Dim fijosSuc = LeerFijos(cn2, "SELECT articulo_id, lista_precio_id, precio FROM cat_articulo_precios_sucursal WHERE activo=true AND sucursal_id=@s", factores, sucursalId)
            Dim fijosGlobal = LeerFijos(cn2, "SELECT articulo_id, lista_precio_id, precio FROM cat_articulo_precios WHERE activo=true", factores)
            ' Datos de los articulos desde el catalogo (consulta unica).
            Dim catalogoDatos = LeerDatosArticulos(cn2)

            pkg.Articulos = New List(Of ArticuloContingenciaDTO)(dt.Rows.Count)
            ' One empty list is reused for every product without branch or global ranges.
            Dim listaVacia As New List(Of PreciosPos.RangoPrecio)()
            For Each dr As DataRow In dt.Rows
                Dim id As Integer = Convert.ToInt32(dr("id"))
                Dim a As ArticuloContingenciaDTO = Nothing
                ' Products returned by the sales query but absent from active cat_articulos are
                ' left out of the package. The DTO from catalogoDatos is completed in place.
                If Not catalogoDatos.TryGetValue(id, a) Then Continue For
                a.NombreCorto = Convert.ToString(dr("nombre_corto"))
                a.Existencia = Convert.ToDecimal(dr("existencia"))
                a.Presentaciones = Convert.ToInt32(dr("presentaciones"))
                Dim rangosSuc As List(Of PreciosPos.RangoPrecio) = Nothing
                Dim rangosGlobal As List(Of PreciosPos.RangoPrecio) = Nothing
                If Not rangos.Item1.TryGetValue(id, rangosSuc) Then rangosSuc = listaVacia
                If Not rangos.Item2.TryGetValue(id, rangosGlobal) Then rangosGlobal = listaVacia
                a.Precios = New Dictionary(Of Integer, List(Of Object()))()
                For Each lst In pkg.Listas
                    Dim precioSucursal As Decimal
                    Dim precioGlobal As Decimal
                    Dim tieneSucursal = fijosSuc.TryGetValue((id, lst.Id), precioSucursal)
                    Dim tieneGlobal = fijosGlobal.TryGetValue((id, lst.Id), precioGlobal)
                    ' CType(Nothing, Decimal?) keeps the If typed as Decimal?. A bare Nothing
                    ' there would become 0D and read as a price of zero.
                    Dim tramos = PreciosPos.TramosDePrecio(rangosSuc, rangosGlobal, If(tieneSucursal, precioSucursal, CType(Nothing, Decimal?)), If(tieneGlobal, precioGlobal, CType(Nothing, Decimal?)), lst.Id)
                    ' Solo se publican listas con precio; una lista sin precio se omite para
                    ' que la caja detecte precio faltante.
                    If tramos.Count > 0 Then a.Precios(lst.Id) = tramos
                Next
                pkg.Articulos.Add(a)
            Next

            ' Codigos de barras (solo de productos incluidos).
            Dim idsIncluidos = New HashSet(Of Integer)(pkg.Articulos.Select(Function(a) a.Id))
            pkg.Codigos = New List(Of Object())()
            ' ORDER BY id keeps the barcode order, and so the version hash, the same between runs
            ' with equal data.
            Using cmd As New NpgsqlCommand("SELECT codigo_barras::text, articulo_id FROM cat_articulo_codigos_barras WHERE activo=true ORDER BY id", cn2)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        If idsIncluidos.Contains(dr.GetInt32(1)) Then
                            pkg.Codigos.Add(New Object() {dr.GetString(0), dr.GetInt32(1)})
                        End If
                    End While
                End Using
            End Using
        End Using

        ' Version: huella estable del contenido publicado (ignora la hora de generacion).
        pkg.Version = ""
        ' Generado is cleared and Version emptied before serializing, so two packages with the
        ' same content get the same Version. Generado is restored and Version is set afterward.
        Dim gen = pkg.Generado : pkg.Generado = DateTime.MinValue
        Dim json = Text.Json.JsonSerializer.Serialize(pkg)
        Dim hash = Net48Compat.SHA256HashData(Text.Encoding.UTF8.GetBytes(json))
        ' Version is the first 16 hex characters, that is 8 of the 32 SHA-256 bytes, lowercased. A
        ' hash starting AB 12 CD gives "ab12cd...".
        pkg.Version = Net48Compat.ToHexString(hash).Substring(0, 16).ToLowerInvariant()
        pkg.Generado = gen
        Return pkg
    End Function

    ''' <summary>Formato local de impresion: misma plantilla que el servidor, con los
    ''' datos de cabecera de la sucursal.</summary>
    Private Function LeerTicketVenta(cn As NpgsqlConnection, empresaId As Integer, sucursalId As Integer, cajaId As Integer) As TicketContingenciaDTO
        Dim plantilla = PlantillaTicketPos.Obtener("VENTA", empresaId)
        ' With no VENTA template or an empty body, the package carries no ticket format.
        If plantilla Is Nothing OrElse String.IsNullOrWhiteSpace(plantilla.Cuerpo) Then Return Nothing
        Dim campos = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        TicketServerPos.LlenarEncabezadoDeSucursal(cn, sucursalId, campos)
        ' The logo field is emptied so the template prints nothing in its place.
        campos("logo") = ""
        ' El logo no se empaqueta.
        ' Se marca con el beneficiario del pagare de la caja y la sucursal.
        Try
            Dim suc As String = Nothing
            ' A missing sucursal header field leaves suc as Nothing, which is passed on as an
            ' empty string.
            campos.TryGetValue("sucursal", suc)
            campos("pagare_beneficiario") = TicketServerPos.BeneficiarioPagare(cn, cajaId, sucursalId, If(suc, ""))
            ' Codigo de la caja.
            Using cmdCaja As New NpgsqlCommand("SELECT COALESCE(codigo::text,'') FROM cat_cajas WHERE id=@c", cn)
                cmdCaja.Parameters.AddWithValue("@c", cajaId)
                ' With no matching row, ExecuteScalar gives Nothing and Convert.ToString turns it
                ' into an empty string.
                campos("caja") = Convert.ToString(cmdCaja.ExecuteScalar())
            End Using
        Catch ex As Exception
        End Try
        ' El {tipo} del ticket es el nombre del tipo de documento, como lo imprime el servidor.
        Dim tipos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cmdTipos As New NpgsqlCommand("SELECT codigo, nombre FROM ven_tipos_documento WHERE codigo IN (@a, @b)", cn)
            cmdTipos.Parameters.AddWithValue("@a", TiposDocumento.VentaPos)
            cmdTipos.Parameters.AddWithValue("@b", TiposDocumento.TicketMostrador)
            Using dr = cmdTipos.ExecuteReader()
                While dr.Read() : tipos(dr.GetString(0)) = dr.GetString(1).ToUpperInvariant() : End While
            End Using
        End Using
        Return New TicketContingenciaDTO() With {
            .Tipos = tipos,
            .Cuerpo = plantilla.Cuerpo,
            .Ancho = plantilla.Ancho,
            .Negrita = plantilla.Negrita,
            .Escala = plantilla.EscalaLetra,
            .Fuente = plantilla.Fuente,
            .Tamano = plantilla.TamanoLetra,
            .Cursiva = plantilla.Cursiva,
            .Decimales = FormatoPos.DecimalesGeneral,
            .Campos = campos}
    End Function

    Private Function LeerImpuestosCatalogo(cn As NpgsqlConnection) As List(Of ImpuestoContingenciaDTO)
        Dim lista As New List(Of ImpuestoContingenciaDTO)()
        ' A null tipo_factor reads as 'Tasa' and the rate is published without sign. ORDER BY id
        ' keeps the version hash stable.
        Using cmd As New NpgsqlCommand("SELECT id, tipo, COALESCE(tipo_factor,'Tasa'), ABS(tasa) FROM cat_impuestos ORDER BY id", cn)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add(New ImpuestoContingenciaDTO() With {
                        .Id = dr.GetInt32(0), .Tipo = dr.GetString(1), .TipoFactor = dr.GetString(2), .Valor = dr.GetDecimal(3)})
                End While
            End Using
        End Using
        Return lista
    End Function

    Private Function LeerListas(cn As NpgsqlConnection) As List(Of ListaContingenciaDTO)
        Dim lista As New List(Of ListaContingenciaDTO)()
        ' The company filter fragment is appended to the WHERE clause. ORDER BY orden, id fixes
        ' the list order that the package and the price loop follow.
        Using cmd As New NpgsqlCommand("SELECT id, codigo::text, nombre, es_default FROM cat_listas_precios WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY orden, id", cn)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add(New ListaContingenciaDTO() With {
                        .Id = dr.GetInt32(0),
                        .Codigo = dr.GetString(1),
                        .Nombre = dr.GetString(2),
                        .EsDefault = dr.GetBoolean(3)})
                End While
            End Using
        End Using
        Return lista
    End Function

    Private Function LeerFactores(cn As NpgsqlConnection) As Dictionary(Of Integer, ImpuestosPos.FactorImpuestos)
        Dim resultado As New Dictionary(Of Integer, ImpuestosPos.FactorImpuestos)()
        ' Misma formula unica que el resto del sistema (ImpuestosPos.SqlCteFactores).
        Using cmd As New NpgsqlCommand("WITH " & ImpuestosPos.SqlCteFactores("f") & " SELECT articulo_id, otros, cuota, iva FROM f", cn)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    resultado(dr.GetInt32(0)) = New ImpuestosPos.FactorImpuestos() With {
                        .TasaOtros = dr.GetDecimal(1), .CuotaPorUnidad = dr.GetDecimal(2), .TasaIva = dr.GetDecimal(3)}
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Applies an article's tax factor to a base price. An article with no factor row keeps its
    ''' base price unchanged.
    ''' </summary>
    Private Function Neto(factores As Dictionary(Of Integer, ImpuestosPos.FactorImpuestos), articuloId As Integer, precioBase As Decimal) As Decimal
        Dim f As ImpuestosPos.FactorImpuestos = Nothing
        If factores.TryGetValue(articuloId, f) Then Return f.NetoUnitario(precioBase)
        Return precioBase
    End Function

    ''' <summary>Lee todos los tramos de precio por rango (vigentes: precio &gt; 0) en una
    ''' consulta: item1 = tramos de sucursal, item2 = tramos globales
    ''' (sucursal_id IS NULL). Agrupados por producto y ordenados por lista/limite inferior
    ''' (el emparejamiento con cada lista se resuelve al armar los articulos). El precio se
    ''' publica ya "neto" (costo base * factor), listo para la caja.</summary>
    Private Function LeerRangosEnBloque(cn As NpgsqlConnection, sucursalId As Integer, factores As Dictionary(Of Integer, ImpuestosPos.FactorImpuestos)) _
                As (Dictionary(Of Integer, List(Of PreciosPos.RangoPrecio)), Dictionary(Of Integer, List(Of PreciosPos.RangoPrecio)))
        Dim sucursal As New Dictionary(Of Integer, List(Of PreciosPos.RangoPrecio))()
        Dim [global] As New Dictionary(Of Integer, List(Of PreciosPos.RangoPrecio))()
        ' Only ranges with a positive price are read. Rows are appended in read order, so the
        ' ORDER BY leaves each product's list sorted by list and then by lower limit.
        Dim sql = "SELECT articulo_id, sucursal_id, lista_precio_id, limite_inferior, limite_superior, precio " &
                  "FROM cat_articulo_precios_rango WHERE activo=true AND precio > 0 " &
                  "AND (sucursal_id IS NULL OR sucursal_id=@s) " &
                  "ORDER BY articulo_id, lista_precio_id, limite_inferior"
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim artId = dr.GetInt32(0)
                    ' A null sucursal_id marks a global range; any other row matched the branch
                    ' parameter.
                    Dim destino = If(dr.IsDBNull(1), [global], sucursal)
                    If Not destino.ContainsKey(artId) Then destino(artId) = New List(Of PreciosPos.RangoPrecio)()
                    destino(artId).Add(New PreciosPos.RangoPrecio() With {
                        .Lista = dr.GetInt32(2), .Inferior = dr.GetDecimal(3), .Superior = dr.GetDecimal(4),
                        .Precio = Neto(factores, artId, dr.GetDecimal(5))})
                End While
            End Using
        End Using
        Return (sucursal, [global])
    End Function

    ''' <summary>Precio fijo por (artículo, lista). Clave (artículoId, listaId), publicado neto.</summary>
    Private Function LeerFijos(cn As NpgsqlConnection, sql As String, factores As Dictionary(Of Integer, ImpuestosPos.FactorImpuestos), Optional sucursalId As Integer? = Nothing) As Dictionary(Of (Integer, Integer), Decimal)
        Dim res As New Dictionary(Of (Integer, Integer), Decimal)()
        Using cmd As New NpgsqlCommand(sql, cn)
            ' @s is bound only when a branch is given; the global query takes no parameter.
            If sucursalId.HasValue Then cmd.Parameters.AddWithValue("@s", sucursalId.Value)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' A repeated (article, list) pair keeps the last row read.
                    res((dr.GetInt32(0), dr.GetInt32(1))) = Neto(factores, dr.GetInt32(0), dr.GetDecimal(2))
                End While
            End Using
        End Using
        Return res
    End Function

    Private Function LeerDatosArticulos(cn As NpgsqlConnection) As Dictionary(Of Integer, ArticuloContingenciaDTO)
        Dim resultado As New Dictionary(Of Integer, ArticuloContingenciaDTO)()
        ' Defaults: an alternate unit of 0 with an empty code means none, the conversion factor is
        ' 1, fractions are allowed, and the minimum sale is 0. The INNER JOIN leaves out articles
        ' whose base unit row does not exist.
        Dim sql = "SELECT a.id, a.codigo::text, a.descripcion, COALESCE(a.codigo_barras::text,''), a.linea_id, COALESCE(a.imagen_hash,''), a.tipo_producto,
                    a.unidad_base_id, ub.codigo, COALESCE(a.unidad_alterna_id,0), COALESCE(ua.codigo,''), COALESCE(a.factor_conversion,1),
                    COALESCE(a.usa_bascula,false), COALESCE(a.permite_fraccion,true), COALESCE(a.venta_minima,0),
                    a.impuesto_id, a.impuesto2_id, a.impuesto3_id, a.impuesto4_id, a.impuesto5_id
             FROM cat_articulos a
             INNER JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
             LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id
             WHERE a.activo = true"
        Using cmd As New NpgsqlCommand(sql, cn), dr As NpgsqlDataReader = cmd.ExecuteReader()
            While dr.Read()
                resultado(dr.GetInt32(0)) = New ArticuloContingenciaDTO() With {
                    .Id = dr.GetInt32(0),
                    .Codigo = dr.GetString(1),
                    .Descripcion = dr.GetString(2),
                    .CodigoBarras = dr.GetString(3),
                    .LineaId = dr.GetInt32(4),
                    .ImagenHash = dr.GetString(5),
                    .Tipo = dr.GetString(6),
                    .UnidadBaseId = dr.GetInt32(7),
                    .UnidadBaseCodigo = dr.GetString(8),
                    .UnidadAltId = dr.GetInt32(9),
                    .UnidadAltCodigo = dr.GetString(10),
                    .Factor = dr.GetDecimal(11),
                    .RequiereBascula = dr.GetBoolean(12),
                    .PermiteFraccion = dr.GetBoolean(13),
                    .VentaMinima = dr.GetDecimal(14),
                    .ImpuestoIds = Enumerable.Range(15, 5) _
                        .Select(Function(i) If(dr.IsDBNull(i), CType(Nothing, Integer?), CType(dr.GetInt32(i), Integer?))).ToArray()}
            End While
        End Using
        Return resultado
    End Function

End Module

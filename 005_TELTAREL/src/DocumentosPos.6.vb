' Serves a point-of-sale sales screen from PostgreSQL through Npgsql. It lists the lines of an
' earlier document that can still be pulled into a new sale, and calculates sale lines in batches.
' It also supplies stock, price scales, weights and cart-entry checks for article capture, prices
' a quantity in a chosen unit, and stores the ticket note. Each public entry point opens its own
' connection from Conexion and passes it, with Nothing as the transaction, to helpers in other
' modules. The overload of ObtenerPrecioParaCantidadEnUnidad that takes cn and tx lets code
' already inside a transaction, such as ExigirPreciosVigentes, price on that same connection.
Imports Npgsql

Partial Public Module DocumentosPos

    Public Function ObtenerLineasDisponiblesParaJalarVenta(ByVal documentoId As Long, ByVal sucursalId As Integer, ByVal listaPrecioId As Integer,
                                                           Optional ByVal corrigeDocumentoId As Long = 0) _
                                                           As List(Of LineaVentaDisponibleDTO)
        Dim salida As New List(Of LineaVentaDisponibleDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Rows are buffered here and the lookups run only after the reader is closed, because
            ' Npgsql does not allow a second command on a connection while a reader is still open
            ' on it.
            Dim filas As New List(Of (Long, Integer, String, String, Decimal, Decimal, String, Decimal, String))
            ' La disponibilidad rebaja lo ya referenciado de cada renglon y devuelve lo que
            ' tomo el documento que se corrige (corrigeDocumentoId).
            Using cmd As New NpgsqlCommand("SELECT id, articulo_id, codigo_articulo, descripcion_articulo, " &
                                           "disp, precio_unitario, uni, dpct, obs " &
                                           "FROM (SELECT dd.id, dd.articulo_id, dd.codigo_articulo, " &
                                           "dd.descripcion_articulo, " &
                                           "(dd.cantidad - dd.cantidad_referenciada " &
                                           "+ COALESCE((SELECT SUM(x.cantidad) FROM ven_documentos_detalle x " &
                                           "WHERE x.documento_id=@corr AND x.detalle_referencia_id=dd.id),0)) disp, " &
                                           "dd.precio_unitario, " &
                                           "COALESCE((SELECT um.codigo FROM cat_unidades_medida um WHERE um.id = dd.unidad_id), '') uni, " &
                                           "COALESCE(dd.descuento_pct, 0) dpct, COALESCE(dd.observaciones,'') obs, " &
                                           "dd.renglon, dd.id orden " &
                                           "FROM ven_documentos_detalle dd WHERE dd.documento_id=@id) q WHERE disp > 0 ORDER BY renglon, orden", cn)
                ' The quantity the corrected document already took from a row is added back. For
                ' example, cantidad 10, referenciada 7 and 3 taken by @corr gives disp 6. Rows
                ' with disp of zero or less are dropped.
                cmd.Parameters.AddWithValue("@id", documentoId)
                cmd.Parameters.AddWithValue("@corr", corrigeDocumentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Tuple positions follow the SELECT order: Item1 is the detail id, Item5
                        ' is disp, Item7 is the unit code and Item9 is the note. Unit, discount
                        ' and note are COALESCEd in SQL, so GetString and GetDecimal get no NULL
                        ' for them.
                        filas.Add((dr.GetInt64(0), dr.GetInt32(1), dr.GetString(2), dr.GetString(3),
                                   dr.GetDecimal(4), dr.GetDecimal(5), dr.GetString(6),
                                   dr.GetDecimal(7), dr.GetString(8)))
                    End While
                End Using
            End Using
            ' Each buffered row triggers its own unit, price, cost and net-cost lookups on the
            ' same open connection.
            For Each fila In filas
                ' The returned tuple is read below as base unit id, base code, alternate id,
                ' alternate code and conversion factor.
                Dim unidadInfo = ObtenerInfoUnidadArticulo(cn, fila.Item2)
                ' The current list price is quoted for quantity 1 on the given list. It is kept in
                ' PrecioLista, apart from the document's own precio_unitario.
                Dim precio As Decimal = PreciosPos.ObtenerPrecio(fila.Item2, sucursalId, listaPrecioId, 1D, cn)

                Dim costoPromedio As Decimal = 0
                Using cmdCosto As New NpgsqlCommand(
                    "SELECT COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a", cn)
                    cmdCosto.Parameters.AddWithValue("@a", fila.Item2)
                    Dim vCosto = cmdCosto.ExecuteScalar()
                    ' Average cost stays 0 when the article row is missing or its cost is NULL.
                    If vCosto IsNot Nothing AndAlso Not IsDBNull(vCosto) Then _
                        costoPromedio = Convert.ToDecimal(vCosto)
                End Using

                ' UnidadCodigo takes the alternate unit code only when the stored code matches it,
                ' ignoring case. For example, stored "CJ" and alternate "cj" give "cj"; an empty
                ' or different code falls back to the base unit code.
                salida.Add(New LineaVentaDisponibleDTO With {
                    .DetalleReferenciaId = fila.Item1,
                    .ArticuloId = fila.Item2,
                    .Codigo = fila.Item3,
                    .Descripcion = fila.Item4,
                    .CantidadDisponible = fila.Item5,
                    .PrecioUnitario = fila.Item6,
                    .UnidadBaseId = unidadInfo.Item1,
                    .UnidadBaseCodigo = unidadInfo.Item2,
                    .UnidadAltId = unidadInfo.Item3,
                    .UnidadAltCodigo = unidadInfo.Item4,
                    .FactorConversion = unidadInfo.Item5,
                    .PrecioLista = precio,
                    .CostoPromedio = AutorizacionCambiosPrecioPos.CostoVisible(CostoNeto(cn, fila.Item2, costoPromedio)),
                    .UnidadCodigo = If(fila.Item7 <> "" AndAlso
                                       String.Equals(fila.Item7, unidadInfo.Item4, StringComparison.OrdinalIgnoreCase),
                                       unidadInfo.Item4, unidadInfo.Item2),
                    .DescuentoPct = fila.Item8,
                    .Observaciones = fila.Item9})
            Next
        End Using
        Return salida
    End Function

    Public Function CalcularDetalleVentaLote(ByVal lineas As List(Of LineaVentaDTO),
                                             Optional ByVal sucursalId As Integer = 0,
                                             Optional ByVal tipoDocumentoCodigo As String = Nothing,
                                             Optional ByVal clienteId? As Integer = Nothing) As List(Of DetalleVentaCalculado)
        Dim salida As New List(Of DetalleVentaCalculado)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' At-cost pricing needs both checks to pass. It runs on the caller's lines before the
            ' per-line calculation, so CalcularDetalle sees whatever AplicarAlCosto left on them.
            If HermanasAlCostoPos.VendeAlCosto(cn, Nothing, clienteId) _
               AndAlso EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, Nothing, clienteId) Then
                HermanasAlCostoPos.AplicarAlCosto(cn, Nothing, clienteId, lineas, False)
            End If
            For Each lin In lineas
                ' Output keeps the input order, one calculated detail per line.
                salida.Add(CalcularDetalle(cn, Nothing, lin))
            Next
            ' Ticket rounding runs only with a positive branch and a document type accepted by
            ' AplicaATipo. It works on the whole finished list, using that branch's configuration.
            If sucursalId > 0 AndAlso RedondeoTicketPos.AplicaATipo(tipoDocumentoCodigo) Then
                RedondeoTicketPos.AplicarARenglones(
                    RedondeoTicketPos.Configuracion(cn, Nothing, sucursalId), salida)
            End If
        End Using
        Return salida
    End Function

    Public Function ObtenerPesosUnitarios(ByVal articuloIds As List(Of Integer)) As List(Of PesoArticuloDTO)
        Dim salida As New List(Of PesoArticuloDTO)
        ' A Nothing list is treated as empty, and duplicate ids are removed before querying.
        Dim ids As List(Of Integer) = (If(articuloIds, New List(Of Integer))).Distinct().ToList()
        ' An empty request returns at once without opening a connection.
        If ids.Count = 0 Then Return salida
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                $"SELECT id, COALESCE(peso,0) FROM cat_articulos WHERE id IN ({String.Join(",", ids)})", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        salida.Add(New PesoArticuloDTO With {
                            .ArticuloId = dr.GetInt32(0),
                            .Peso = dr.GetDecimal(1)})
                    End While
                End Using
            End Using
        End Using
        Return salida
    End Function

    Public Function ObtenerExistenciaYEscalasParaVenta(ByVal articuloId As Integer,
                                                      ByVal almacenId As Integer,
                                                      ByVal sucursalId As Integer,
                                                      ByVal listaPrecioId As Integer) As ExistenciaEscalasDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim resultado As New ExistenciaEscalasDTO With {
                .Disponible = InventarioPos.ObtenerExistenciaDisponibleParaVenta(cn, articuloId, almacenId),
                .EscalasTexto = PreciosPos.ObtenerEscalasTexto(cn, articuloId, sucursalId, listaPrecioId),
                .Listas = PreciosPos.ObtenerListasConEscalas(cn, articuloId, sucursalId)
            }
            ' El precio de la lista del cliente que atiende: base y su equivalente en la
            ' unidad alterna, para mostrarlos donde se capturan los articulos.
            Try
                ' A failed price lookup is swallowed, leaving PrecioBase as the DTO had it.
                resultado.PrecioBase = PreciosPos.ObtenerPrecio(articuloId, sucursalId, listaPrecioId, 1D, cn)
            Catch
            End Try
            ' The factor stays 0 when the article has no alternate unit, a NULL factor or no row,
            ' and that skips the alternate price.
            Dim factorAlt As Decimal = 0D
            Using cmdAlt As New NpgsqlCommand(
                "SELECT CASE WHEN unidad_alterna_id IS NULL THEN 0 " &
                "ELSE COALESCE(factor_conversion,0) END FROM cat_articulos WHERE id=@a", cn)
                cmdAlt.Parameters.AddWithValue("@a", articuloId)
                Dim vFactorAlt = cmdAlt.ExecuteScalar()
                If vFactorAlt IsNot Nothing AndAlso Not IsDBNull(vFactorAlt) Then
                    factorAlt = Convert.ToDecimal(vFactorAlt)
                End If
            End Using
            If factorAlt > 0D Then
                Try
                    ' The per-base-unit price is quoted at a quantity equal to one alternate unit,
                    ' then scaled up. For example, factor 12 and a unit price of 8.50 at quantity
                    ' 12 give 102.00.
                    resultado.PrecioAlterna = Math.Round(
                        PreciosPos.ObtenerPrecio(articuloId, sucursalId, listaPrecioId, factorAlt, cn) * factorAlt, 2)
                Catch
                End Try
            End If
            ' La venta diaria se estima con el punto de reorden entre los dias de cobertura;
            ' "alcanza X dias" es la existencia libre entre esa venta diaria.
            Dim apartado As Decimal = 0D
            ' The fourth column is existencia minus the apartado column, and it is what the
            ' variable named apartado holds below.
            Using cmd As New NpgsqlCommand(
                "SELECT minimo, maximo, punto_reorden, existencia - apartado " &
                "FROM cat_existencias_articulo " &
                "WHERE articulo_id=@a AND almacen_id=@alm", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@alm", almacenId)
                Using dr = cmd.ExecuteReader()
                    ' Without an existence row for this article and warehouse, the fields keep the
                    ' DTO's defaults.
                    If dr.Read() Then
                        resultado.Minimo = dr.GetDecimal(0)
                        resultado.Maximo = dr.GetDecimal(1)
                        resultado.PuntoReorden = dr.GetDecimal(2)
                        apartado = dr.GetDecimal(3)
                    End If
                End Using
            End Using
            ' Example: reorder point 30 and 15 coverage days give a daily sale of 2.0000; with 9
            ' free units the stock lasts 4.5 days.
            If resultado.PuntoReorden.HasValue AndAlso resultado.PuntoReorden.Value > 0 Then
                ' A configured coverage below 1 day is raised to 1, so the division never uses
                ' zero days.
                Dim dias As Integer = Math.Max(1, PuntoReordenPos.ObtenerConfiguracion(cn).DiasCobertura)
                resultado.VentaDiaria = Math.Round(resultado.PuntoReorden.Value / dias, 4)
                ' Negative free stock is counted as 0 days.
                resultado.DiasAlcanza = Math.Round(Math.Max(apartado, 0D) / resultado.VentaDiaria.Value, 1)
            End If
            Return resultado
        End Using
    End Function

    Public Function ObtenerDatosParaAltaCarrito(ByVal articuloId As Integer,
                                                ByVal almacenId As Integer,
                                                ByVal cantidadCapturada As Decimal,
                                                ByVal unidadId? As Integer,
                                                ByVal lineasYaEnCarrito As List(Of LineaCarritoExistenteDTO)) As DatosAltaCarritoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The captured quantity is turned into the article's base unit from the chosen unitId.
            Dim cantidadBase As Decimal = InventarioPos.ConvertirACantidadBase(
                cn, Nothing, articuloId, cantidadCapturada, unidadId)
            Dim yaEnCarrito As Decimal = 0D
            ' A Nothing list counts as nothing in the cart. Each line is converted with this
            ' article's units and summed in base units.
            For Each lin In (If(lineasYaEnCarrito, New List(Of LineaCarritoExistenteDTO)))
                yaEnCarrito += InventarioPos.ConvertirACantidadBase(
                    cn, Nothing, articuloId, lin.Cantidad, lin.UnidadId)
            Next
            Dim reglas = LeerReglasDeVenta(cn, articuloId)
            Dim impedimento As String = ""
            Dim cantidadSugerida As Decimal = cantidadCapturada
            ' The fraction rule looks at the captured quantity, not the base one. For example, 2.5
            ' suggests 2 and 0.4 suggests 1, never less than 1.
            If Not reglas.Item1 AndAlso cantidadCapturada <> Math.Truncate(cantidadCapturada) Then
                cantidadSugerida = Math.Max(1D, Math.Truncate(cantidadCapturada))
                impedimento = "Este articulo no se vende fraccionado: solo cantidades enteras."
            End If
            ' The minimum is checked only when no fraction problem was found, and only for a
            ' positive base quantity. For example, a minimum of 3 with 2 base units captured
            ' suggests 3 in the base unit named in the message.
            If impedimento = "" AndAlso reglas.Item2 > 0D AndAlso cantidadBase > 0D AndAlso cantidadBase < reglas.Item2 Then
                cantidadSugerida = reglas.Item2
                impedimento = "La venta minima de este articulo es " & reglas.Item2.ToString("0.###") & " " & reglas.Item4 & "."
            End If
            ' Both the quantity to add and what is already in the cart are returned next to
            ' availability, leaving the comparison to the caller.
            Return New DatosAltaCarritoDTO With {
                .CantidadBaseAAgregar = cantidadBase,
                .CantidadBaseYaEnCarrito = yaEnCarrito,
                .Disponible = InventarioPos.ObtenerExistenciaDisponibleParaVenta(cn, articuloId, almacenId),
                .Impedimento = impedimento,
                .CantidadSugerida = cantidadSugerida}
        End Using
    End Function

    Public Function LeerReglasDeVenta(ByVal cn As NpgsqlConnection, ByVal articuloId As Integer) _
        As (PermiteFraccion As Boolean, VentaMinima As Decimal, VentaMinimaImporte As Decimal, UnidadBase As String)
        ' Las reglas del articulo que acotan la venta: fraccion permitida, cantidad minima
        ' por renglon y el importe minimo de venta.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(a.permite_fraccion,TRUE), COALESCE(a.venta_minima,0), COALESCE(a.venta_minima_importe,0)," & vbCrLf &
            "                    COALESCE(u.codigo,'')" & vbCrLf &
            "             FROM cat_articulos a LEFT JOIN cat_unidades_medida u ON u.id = a.unidad_base_id" & vbCrLf &
            "             WHERE a.id=@a", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then
                    ' NULL rule columns fall back to fraction allowed, no minimum quantity, no
                    ' minimum amount and an empty unit code.
                    Return (dr.GetBoolean(0), dr.GetDecimal(1), dr.GetDecimal(2), dr.GetString(3))
                End If
            End Using
        End Using
        ' A missing article returns the same permissive defaults as an article with NULL rules.
        Return (True, 0D, 0D, "")
    End Function

    Public Function ObtenerPrecioParaCantidadEnUnidad(ByVal articuloId As Integer,
                                                      ByVal sucursalId As Integer,
                                                      ByVal listaPrecioId As Integer,
                                                      ByVal cantidad As Decimal,
                                                      ByVal unidadId? As Integer,
                                                      Optional ByVal clienteId? As Integer = Nothing) As Decimal
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If HermanasAlCostoPos.VendeAlCosto(cn, Nothing, clienteId) _
               AndAlso EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, Nothing, clienteId) Then
                ' For a group company client sold at cost, the at-cost price is returned, and
                ' list, branch and quantity play no part.
                Return HermanasAlCostoPos.PrecioAlCosto(cn, Nothing, clienteId, articuloId, unidadId)
            End If
            Return ObtenerPrecioParaCantidadEnUnidad(cn, Nothing, articuloId, sucursalId, listaPrecioId, cantidad, unidadId)
        End Using
    End Function

    Public Function ObtenerPrecioParaCantidadEnUnidad(ByVal cn As NpgsqlConnection,
                                                      ByVal tx As NpgsqlTransaction,
                                                      ByVal articuloId As Integer,
                                                      ByVal sucursalId As Integer,
                                                      ByVal listaPrecioId As Integer,
                                                      ByVal cantidad As Decimal,
                                                      ByVal unidadId? As Integer) As Decimal
        Dim cantidadBase As Decimal = InventarioPos.ConvertirACantidadBase(
            cn, tx, articuloId, cantidad, unidadId)
        ' The factor is base units per captured unit. For example, 2 boxes of 12 give a base
        ' quantity of 24 and a factor of 12. A zero quantity uses factor 1.
        Dim factorUnidad As Decimal = If(cantidad <> 0D, cantidadBase / cantidad, 1D)
        ' The price scale is chosen by the total base quantity, 24 in that example. The
        ' per-base-unit price is then multiplied by the factor to give the price per captured
        ' unit.
        Return PreciosPos.ObtenerPrecio(articuloId, sucursalId, listaPrecioId, cantidadBase, cn) * factorUnidad
    End Function

    ' Antes de registrar la venta se vuelven a cotizar los articulos que movieron de
    ' precio desde que se cotizaron y, si alguno cambio, se obliga a cobrar de nuevo
    ' para que la venta registre el precio vigente.
    Private Sub ExigirPreciosVigentes(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                      ByVal sucursalId As Integer, ByVal clienteId? As Integer,
                                      ByVal genPrecios As Long,
                                      ByVal detalles As List(Of DetalleVentaCalculado))
        ' Solo renglones a precio de lista recotizable; COSTO_HERMANA venta al costo,
        ' promociones y kit mandan su propio precio y no se recotizan por lista.
        Dim lineas = detalles.Where(Function(d)
                                        ' Lines pulled from another document (DetalleReferenciaId)
                                        ' and prices changed by hand are also left out. Only lines
                                        ' that carry a quoted list price take part.
                                        Return d.Linea.PrecioListaCotizado.HasValue _
                                               AndAlso d.Linea.PrecioOrigen <> "COSTO_HERMANA" _
                                               AndAlso (Not d.Linea.PromocionId.HasValue OrElse d.Linea.PromocionId.Value <= 0) _
                                               AndAlso (Not d.Linea.KitArticuloId.HasValue OrElse d.Linea.KitArticuloId.Value <= 0) _
                                               AndAlso Not d.Linea.DetalleReferenciaId.HasValue _
                                               AndAlso Not CambioPrecioPos.EsCambioAMano(d.Linea)
                                    End Function).ToList()
        If lineas.Count = 0 Then Return
        ' Only articles that ArticulosCambiadosDesde reports as changed since the genPrecios mark
        ' are quoted again. A Nothing or empty answer ends the check.
        Dim movidos = PreciosCambiosPos.ArticulosCambiadosDesde(cn, tx, genPrecios,
            lineas.Select(Function(l) l.Linea.ArticuloId).Distinct().ToList(), clienteId)
        If movidos Is Nothing OrElse movidos.Count = 0 Then Return
        ' The quote uses the client's list from cat_clientes, or list 1 when there is no client,
        ' no row or a NULL value. The lists the lines were first quoted on are not consulted.
        Dim listaId As Integer = 1
        If clienteId.HasValue Then
            Using cmdL As New NpgsqlCommand(
                "SELECT COALESCE(lista_precio_id, 1) FROM cat_clientes WHERE id=@c", cn, tx)
                cmdL.Parameters.AddWithValue("@c", clienteId.Value)
                Dim vLista = cmdL.ExecuteScalar()
                If vLista IsNot Nothing AndAlso Not IsDBNull(vLista) Then listaId = Convert.ToInt32(vLista)
            End Using
        End If
        Dim cambios As New List(Of String)
        For Each l In lineas.Where(Function(d) movidos.Contains(d.Linea.ArticuloId))
            Dim ahora = ObtenerPrecioParaCantidadEnUnidad(
                cn, tx, l.Linea.ArticuloId, sucursalId, listaId, l.Linea.Cantidad, l.Linea.UnidadId)
            ' Prices are compared at 4 decimals, so differences below that do not block the sale.
            If Math.Round(ahora, 4) <> Math.Round(l.Linea.PrecioListaCotizado.Value, 4) Then
                cambios.Add("  " & l.CodigoArticulo & " " & l.DescripcionArticulo & ": " &
                            FormatoPos.Moneda(l.Linea.PrecioListaCotizado.Value) & " -> " & FormatoPos.Moneda(ahora))
            End If
        Next
        If cambios.Count > 0 Then
            ' All changed lines go into one exception message, which stops the caller from
            ' registering the sale with outdated prices.
            Throw New InvalidOperationException("Cambio el precio mientras la venta estaba abierta:" & vbCrLf &
                String.Join(vbCrLf, cambios) & vbCrLf & vbCrLf &
                "Vuelve a cobrar: la caja recotiza y avisa.")
        End If
    End Sub

    ' Guarda (o borra si va vacia) la nota del ticket de la venta.
    Public Sub GuardarNotaTicket(ByVal documentoId As Long, ByVal nota As String)
        ' A Nothing note becomes empty and surrounding spaces are trimmed before storing.
        Dim texto As String = (If(nota, "")).Trim()
        ' The note is cut to its first 300 characters.
        If texto.Length > 300 Then texto = texto.Substring(0, 300)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE ven_documentos SET nota_ticket=NULLIF(@n,'') WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@n", texto)
                cmd.Parameters.AddWithValue("@id", documentoId)
                ' The number of affected rows is not checked, so an unknown documentoId updates
                ' nothing without an error.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module

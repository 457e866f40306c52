Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Text.Json

Namespace Offline

    ''' <summary>
    ''' El catalogo de la caja sin servidor: el paquete de contingencia que bajo la caja (articulos,
    ''' codigos, listas de precio con sus tramos, impuestos, ticket e impresora), y las cuentas de
    ''' una venta hechas con el, como las haria el servidor.
    ''' </summary>
    Public Module CatalogoLocal

        Private ReadOnly _json As New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}
        Private _paquete As PaqueteContingenciaDTO

        ''' <summary>El paquete cargado; Nothing mientras no hay uno.</summary>
        Public ReadOnly Property Paquete As PaqueteContingenciaDTO
            Get
                Return _paquete
            End Get
        End Property

        ''' <summary>Toma el paquete (el JSON que da GET /api/pos/paquete-contingencia); False si no es uno.</summary>
        Public Function Cargar(paqueteJson As String) As Boolean
            Try
                Dim p = JsonSerializer.Deserialize(Of PaqueteContingenciaDTO)(paqueteJson, _json)
                If p Is Nothing OrElse p.Articulos Is Nothing Then Return False
                _paquete = p
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Sub Descartar()
            _paquete = Nothing
        End Sub

        ''' <summary>
        ''' Lo que el catalogo contesta sin servidor: la busqueda exacta de un articulo por codigo o
        ''' codigo de barras ("&lt;404&gt;" si no esta en el paquete). Nothing: no es suyo.
        ''' </summary>
        Public Function Atender(metodo As String, camino As String, q As NameValueCollection, json As String) As String
            Dim p = _paquete
            If p Is Nothing OrElse metodo <> "GET" Then Return Nothing
            If camino = "/api/articulos/buscar-exacto" AndAlso q("paraCompra") <> "true" Then
                Dim texto = If(q("texto"), "").Trim()
                If texto = "" Then Return "<404>"
                Dim id = BuscarExacto(p, texto)
                Return If(id > 0, "{""id"":" & id.ToString(CultureInfo.InvariantCulture) & "}", "<404>")
            End If
            Return Nothing
        End Function

        Private Function BuscarExacto(p As PaqueteContingenciaDTO, texto As String) As Integer
            For Each a In p.Articulos
                If String.Equals(a.Codigo, texto, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(a.CodigoBarras, texto, StringComparison.OrdinalIgnoreCase) Then Return a.Id
            Next
            For Each par In If(p.Codigos, New List(Of Object()))
                If par Is Nothing OrElse par.Length < 2 Then Continue For
                If String.Equals(Convert.ToString(par(0), CultureInfo.InvariantCulture), texto, StringComparison.OrdinalIgnoreCase) Then
                    Return Convert.ToInt32(Convert.ToString(par(1), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' El desglose de cada renglon como DocumentosPos.CalcularDetalleVentaLote: importe,
        ''' descuento, impuestos incluidos en el precio (las tasas del paquete) y total.
        ''' </summary>
        Public Function CalcularDetalleLote(lineas As List(Of LineaVentaDTO), sucursalId As Integer, tipoCodigo As String) As List(Of DetalleVentaCalculado)
            Dim p = _paquete
            If p Is Nothing Then Throw New InvalidOperationException("La caja no tiene su catalogo para vender sin servidor.")
            Dim impuestos = If(p.Impuestos, New List(Of ImpuestoContingenciaDTO)).ToDictionary(Function(i) i.Id)
            Dim salida As New List(Of DetalleVentaCalculado)
            For Each lin In lineas
                Dim a = p.Articulos.FirstOrDefault(Function(x) x.Id = lin.ArticuloId)
                If a Is Nothing Then Throw New InvalidOperationException("Articulo no encontrado: " & CStr(lin.ArticuloId))
                Dim d As New DetalleVentaCalculado With {.Linea = lin, .CodigoArticulo = a.Codigo, .DescripcionArticulo = a.Descripcion}
                d.ImporteBruto = lin.Cantidad * lin.PrecioUnitario
                d.DescuentoImporte = If(lin.DescuentoImporteExplicito IsNot Nothing,
                    Math.Round(CDec(lin.DescuentoImporteExplicito), 4), Math.Round(d.ImporteBruto * lin.DescuentoPct / 100D, 4))
                Dim ids(ImpuestosPos.MaxCasillasImpuesto - 1) As Integer?
                Dim filas(ImpuestosPos.MaxCasillasImpuesto - 1) As ImpuestosPos.FilaImpuesto
                For i = 0 To ids.Length - 1
                    If a.ImpuestoIds IsNot Nothing AndAlso i < a.ImpuestoIds.Length Then ids(i) = a.ImpuestoIds(i)
                    Dim imp As ImpuestoContingenciaDTO = Nothing
                    If ids(i).HasValue AndAlso impuestos.TryGetValue(ids(i).Value, imp) Then
                        filas(i) = New ImpuestosPos.FilaImpuesto With {.Tipo = imp.Tipo, .TipoFactor = If(imp.TipoFactor, "Tasa"), .Valor = Math.Abs(imp.Valor)}
                    End If
                Next
                Dim neto As Decimal
                Dim arr = ImpuestosPos.CalcularImpuestosLineaConFilas(filas, ids, d.ImporteBruto - d.DescuentoImporte, neto, False, 1D)
                d.ImporteNeto = neto
                d.ImpuestoId = ids(0) : d.Impuesto2Id = ids(1) : d.Impuesto3Id = ids(2) : d.Impuesto4Id = ids(3) : d.Impuesto5Id = ids(4)
                d.ImpuestoImporte = arr(0).Importe : d.Impuesto2Importe = arr(1).Importe : d.Impuesto3Importe = arr(2).Importe
                d.Impuesto4Importe = arr(3).Importe : d.Impuesto5Importe = arr(4).Importe
                d.ImpuestoTasa = arr(0).Tasa : d.Impuesto2Tasa = arr(1).Tasa : d.Impuesto3Tasa = arr(2).Tasa
                d.Impuesto4Tasa = arr(3).Tasa : d.Impuesto5Tasa = arr(4).Tasa
                d.TotalLinea = d.ImporteNeto + arr.Sum(Function(c) c.Importe)
                salida.Add(d)
            Next
            Return salida
        End Function

        ''' <summary>
        ''' El precio de la lista para esa cantidad, de los tramos del paquete ({corte, 1 = desde el
        ''' corte / 0 = pasando el corte, precio}); en la unidad alterna, por su factor. Nothing: sin precio.
        ''' </summary>
        Public Function PrecioParaCantidad(art As ArticuloContingenciaDTO, listaPrecioId As Integer, unidadId As Integer?, cantidad As Decimal) As Decimal?
            Dim tramos As List(Of Object()) = Nothing
            If art Is Nothing OrElse art.Precios Is Nothing OrElse Not art.Precios.TryGetValue(listaPrecioId, tramos) Then Return Nothing
            Dim factor As Decimal = If(unidadId.HasValue AndAlso unidadId.Value = art.UnidadAltId AndAlso art.Factor > 0, art.Factor, 1D)
            Dim q = cantidad * factor
            Dim precio As Decimal? = Nothing
            For Each t In tramos
                Dim corte = Valor(t(0)).GetValueOrDefault()
                Dim desde = Valor(t(1)).GetValueOrDefault() = 1D
                If q > corte OrElse (desde AndAlso q = corte) Then precio = Valor(t(2))
            Next
            Return If(precio.HasValue, precio.Value * factor, precio)
        End Function

        Private Function Valor(o As Object) As Decimal?
            If o Is Nothing Then Return Nothing
            Dim texto = If(TypeOf o Is JsonElement, DirectCast(o, JsonElement).ToString(), Convert.ToString(o, CultureInfo.InvariantCulture))
            Dim d As Decimal
            If Decimal.TryParse(texto, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return Nothing
        End Function

    End Module

End Namespace

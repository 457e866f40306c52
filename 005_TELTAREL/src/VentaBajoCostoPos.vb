Imports Npgsql

' ============================================================================
'  Venta por debajo del costo.
'
'   - Un articulo se vende bajo costo si el precio capturado (SIN impuesto)
'     es menor que el costo promedio O que el ultimo costo de compra. Los
'     costos se manejan en la unidad del precio (se escala por factor de
'     la unidad, SIN impuesto).
'   - La bandera de la sucursal (bloquear_venta_bajo_costo) decide si se
'     bloquea o no.
'   - Las ventas en ganancia pasan sin pedir nada. La decision final la sigue
'     tomando el servidor.
' ============================================================================
Public Module VentaBajoCostoPos

    ''' <summary>
    ''' This is both the operation key when consuming the ficha and the motivo of the audit rows, so
    ''' changing it affects both.
    ''' </summary>
    Public Const OperacionVentaBajoCosto As String = "VENTA_BAJO_COSTO"

    ' Costos del articulo en la unidad de SU PRECIO DE LISTA (que es su unidad
    ' principal), llevados al neto por el factor del articulo. Campos de solo
    ' consulta para el kardex de articulos; nada se recalcula.
    Public Class CostosArticuloDTO
        Public Property ArticuloId As Integer
        Public Property CostoPromedio As Decimal      ' neto, por unidad de lista
        Public Property CostoUltimo As Decimal        ' ultimo costo de compra, neto
        ' True si el articulo no esta marcado "sin impuestos".
        Public Property ConImpuestoIncluido As Boolean
    End Class

    ' Costos + factores de impuesto de un articulo. Los costos se guardan SIN
    ' impuesto: por eso cada costo tiene su version neta y su version
    ' "con impuesto", listas para comparar y mostrar con la misma base que el
    ' renglon que esta capturando el vendedor.
    Private Class DatosArticulo
        Public CostoPromedio As Decimal
        Public CostoUltimo As Decimal
        Public UnidadAlternaId As Integer
        Public Factor As Decimal
        ' Contra 1 unidad capturada: costo "con impuesto" = costo_neto * esto.
        Public Neto1 As Decimal = 1D
        Public ConImpuesto1 As Decimal = 1D
    End Class

    ' La bandera de la sucursal manda (sin sucursal o sin dato = se exige).
    Public Function SucursalLoExige(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer) As Boolean
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(bloquear_venta_bajo_costo, TRUE) FROM sis_sucursales WHERE id=@s", cn)
                If tx IsNot Nothing Then cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim v = cmd.ExecuteScalar
                ' ExecuteScalar returns Nothing when no branch row matches, and that also counts
                ' as required.
                If v Is Nothing OrElse IsDBNull(v) Then Return True
                Return Convert.ToBoolean(v)
            End Using
        Catch
            ' Any error reading the flag also means authorization is required.
            Return True
        End Try
    End Function

    ' Carga los costos y los factores de impuesto de los articulos, con sus 2
    ' unidades (principal y alterna). El costo del articulo esta guardado SIN
    ' IMPUESTO, en la unidad PRINCIPAL del articulo (la de su precio de lista,
    ' que es su factor 1; la alterna es otra presentacion con su propio factor).
    Private Function CargarArticulos(cn As NpgsqlConnection, tx As NpgsqlTransaction, ids As Integer()) As Dictionary(Of Integer, DatosArticulo)
        Dim res As New Dictionary(Of Integer, DatosArticulo)
        ' Empty or Nothing ids skip the query. Ids not found are absent from the result, and NULL
        ' columns read as 0.
        If ids Is Nothing OrElse ids.Length = 0 Then Return res
        Using cmd As New NpgsqlCommand(
            "SELECT a.id, COALESCE(a.costo_promedio,0), COALESCE(a.costo_ultimo,0), COALESCE(a.unidad_alterna_id,0), COALESCE(a.factor_conversion,0) " &
            "FROM cat_articulos a WHERE a.id = ANY(@ids)", cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@ids", ids)
            Using rd = cmd.ExecuteReader()
                While rd.Read
                    res(rd.GetInt32(0)) = New DatosArticulo With {
                        .CostoPromedio = rd.GetDecimal(1), .CostoUltimo = rd.GetDecimal(2),
                        .UnidadAlternaId = rd.GetInt32(3), .Factor = rd.GetDecimal(4)}
                End While
            End Using
        End Using
        ' Factores valuados en la unidad PRINCIPAL: el costo esta en unidad
        ' principal.
        For Each par In res
            ' FactorArticulo is called once per loaded article.
            Dim fn = ImpuestosPos.FactorArticulo(cn, tx, par.Key).Neto(1D, 1D)
            ' Neto1 is the inverse of the net factor for one unit. A factor of zero or less falls
            ' back to 1, so the price is compared unchanged. Example: Neto(1,1) = 0.8 gives Neto1
            ' = 1.25.
            par.Value.Neto1 = If(fn > 0, 1D / fn, 1D)
            ' ConImpuesto1 is always 1, so the with-tax figures from Juzgar are the captured price
            ' and the costs divided by Neto1.
            par.Value.ConImpuesto1 = 1D
        Next
        Return res
    End Function

    ' El costo de UNA linea capturada: se escala por la unidad capturada (la
    ' alterna usa su propio factor; el costo es por unidad principal) y se
    ' compara contra el precio capturado llevado al neto. Un renglon = una
    ' comparacion.
    '
    ' Devuelve tambien el precio con "impuesto incluido" del renglon y, si esta
    ' bajo costo, los costos en la misma base: el popup muestra todo con la
    ' misma base para que los numeros cuadren con lo que captura el vendedor.
    Private Function Juzgar(d As DatosArticulo, unidadId As Integer?, precioCapturado As Decimal) As ResultadoBajoCostoDTO
        Dim f As Decimal = 1D
        ' Los costos son por unidad PRINCIPAL. La conversion pide unidad alterna
        ' CON factor: escalar por 0 anularia cualquier comparacion.
        If unidadId.HasValue AndAlso d.UnidadAlternaId > 0 AndAlso unidadId.Value = d.UnidadAlternaId AndAlso d.Factor > 0 Then
            f = d.Factor
        End If
        Dim costoProm As Decimal = d.CostoPromedio * f
        Dim costoUlt As Decimal = d.CostoUltimo * f
        Dim precioNeto As Decimal = Math.Round(precioCapturado * d.Neto1, 4)
        ' Bajo costo SOLO con un costo real (>0).
        Dim bajoProm As Boolean = costoProm > 0 AndAlso precioNeto < Math.Round(costoProm, 4)
        Dim bajoUlt As Boolean = costoUlt > 0 AndAlso precioNeto < Math.Round(costoUlt, 4)
        Dim r As New ResultadoBajoCostoDTO With {
            .BajoCosto = bajoProm OrElse bajoUlt,
            .PrecioConImpuesto = Math.Round(precioCapturado * d.ConImpuesto1, 4)
        }
        If r.BajoCosto Then
            Dim cf As Decimal = If(d.Neto1 > 0, d.ConImpuesto1 / d.Neto1, 1D)
            r.CostoPromedioConImpuesto = Math.Round(costoProm * cf, 4)
            r.CostoUltimoConImpuesto = Math.Round(costoUlt * cf, 4)
            r.Motivo = If(bajoProm AndAlso bajoUlt, "abajo del costo promedio y del ultimo costo de compra",
                If(bajoProm, "abajo del costo promedio", "abajo del ultimo costo de compra"))
        End If
        Return r
    End Function

    ' Kardex: los costos de UN articulo en la unidad de SU PRECIO DE LISTA (la
    ' unidad principal), sin tocar nada de la base de datos.
    Public Function CostosDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer) As CostosArticuloDTO
        Dim r As New CostosArticuloDTO With {.ArticuloId = articuloId}
        Dim arts = CargarArticulos(cn, tx, New Integer() {articuloId})
        ' An unknown article returns zero costs and ConImpuestoIncluido False.
        If Not arts.ContainsKey(articuloId) Then Return r
        Dim d = arts(articuloId)
        ' Costos guardados SIN impuesto, en la unidad PRINCIPAL del articulo (la
        ' de su precio de lista). Un costo en cero se queda en cero.
        Dim fact = ImpuestosPos.FactorArticulo(cn, tx, articuloId)
        ' Neto is applied to the stored cost itself. A zero cost stays zero instead of passing
        ' through Neto.
        r.CostoPromedio = If(d.CostoPromedio = 0D, 0D, Math.Round(fact.Neto(d.CostoPromedio, 1D), 4))
        r.CostoUltimo = If(d.CostoUltimo = 0D, 0D, Math.Round(fact.Neto(d.CostoUltimo, 1D), 4))
        r.ConImpuestoIncluido = Not fact.SinImpuestos
        Return r
    End Function

    Public Function CostosDe(articuloId As Integer) As CostosArticuloDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' This overload opens its own connection and runs without a transaction.
            Return CostosDe(cn, Nothing, articuloId)
        End Using
    End Function

    ' Las lineas abajo del costo de UN articulo, listas para confirmar en el
    ' popup del buscador. `lineas` son (descripcion del precio, precio
    ' capturado). Vacio = todas se venden sobre costo.
    Public Function PreciosAbajoDelCosto(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            articuloId As Integer, lineas As IEnumerable(Of (desc As String, precio As Decimal))) As List(Of String)
        Dim res As New List(Of String)
        Dim arts = CargarArticulos(cn, tx, New Integer() {articuloId})
        If Not arts.ContainsKey(articuloId) Then Return res
        ' The costs shown in the text come from CostosDe, converted through Neto, not from the
        ' figures Juzgar computed.
        Dim cst = CostosDe(cn, tx, articuloId)
        For Each l In lineas
            ' Zero or negative prices are skipped and never reported.
            If l.precio <= 0D Then Continue For
            ' La linea se ofrece como precio de lista (unidad principal).
            Dim j = Juzgar(arts(articuloId), Nothing, l.precio)
            If j.BajoCosto Then
                res.Add(l.desc & ": " & FormatoPos.MonedaConSigno(l.precio) &
                    ", " & j.Motivo & " (promedio " & FormatoPos.MonedaConSigno(cst.CostoPromedio) &
                    ", ultimo " & FormatoPos.MonedaConSigno(cst.CostoUltimo) & ")")
            End If
        Next
        Return res
    End Function

    ' Factores del impuesto de un articulo: neto (para llevar precios con
    ' impuesto a neto) y de impuesto incluido (para mostrar sembrados).
    Public Function FactoresDeImpuesto(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer) As (Neto As Decimal, ConImp As Decimal)
        Dim arts = CargarArticulos(cn, tx, New Integer() {articuloId})
        ' An unknown article gets neutral factors (1, 1). For a known one the second value is
        ' always 1.
        If Not arts.ContainsKey(articuloId) Then Return (1D, 1D)
        Dim d = arts(articuloId)
        Return (d.Neto1, d.ConImpuesto1)
    End Function

    ' Evalua los renglones bajo costo SIN pedir nada todavia (el operador aun
    ' esta capturando). Los clientes de una empresa del grupo no se evaluan.
    ' La decision final la sigue tomando el servidor; esto pinta el aviso.
    Public Function Evaluar(sucursalId As Integer, renglones As List(Of RenglonBajoCostoDTO),
                            Optional clienteId As Integer? = Nothing) As EvaluacionBajoCostoDTO
        Dim r As New EvaluacionBajoCostoDTO
        ' Nothing or empty input returns a new result without opening a connection.
        If renglones Is Nothing OrElse renglones.Count = 0 Then Return r
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' For a group client nothing is added to Renglones, unlike the branch-off case below.
            If EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, Nothing, clienteId) Then Return r
            r.Aplica = SucursalLoExige(cn, Nothing, sucursalId)
            If Not r.Aplica Then
                ' One empty result per line keeps Renglones aligned by index with the input list.
                For Each uno In renglones : r.Renglones.Add(New ResultadoBajoCostoDTO()) : Next
                Return r
            End If
            ' Costos y factores de todos los articulos en una sola carga.
            Dim arts = CargarArticulos(cn, Nothing, renglones.Select(Function(rr) rr.ArticuloId).Where(Function(id) id > 0).Distinct().ToArray())
            For Each ren In renglones
                ' Lines with ArticuloId <= 0 or an article not found get an empty result, which
                ' keeps the same alignment.
                r.Renglones.Add(If(arts.ContainsKey(ren.ArticuloId),
                    Juzgar(arts(ren.ArticuloId), ren.UnidadId, ren.Precio), New ResultadoBajoCostoDTO()))
            Next
        End Using
        Return r
    End Function

    ' --------------------------------------------------------------------- '
    ' EXIGIR: al confirmar la venta, los renglones bajo costo (por el
    ' servidor, no por la pantalla) piden la ficha del supervisor con el
    ' detalle. Sin ficha valida se frena con el aviso, y el operador
    ' captura la ficha y vuelve a confirmar.
    ' --------------------------------------------------------------------- '
    Public Function ExigirAutorizacion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            sucursalId As Integer, usuarioId As Integer, cajaSesionId As Long?,
            detalles As List(Of DetalleVentaCalculado), ficha As String) As AutorizacionBajoCostoDTO
        ' Nothing means the sale needs no authorization: there are no lines, the branch does not
        ' require it, or no line is below cost.
        If detalles Is Nothing OrElse detalles.Count = 0 Then Return Nothing
        If Not SucursalLoExige(cn, tx, sucursalId) Then Return Nothing
        Dim arts = CargarArticulos(cn, tx, detalles.Select(Function(d) d.Linea.ArticuloId).Distinct().ToArray())
        Dim rep As New AutorizacionBajoCostoDTO
        For Each d In detalles
            ' Los renglones de promocion no se juzgan.
            If d.Linea.PromocionId.HasValue AndAlso d.Linea.PromocionId.Value > 0 Then Continue For
            ' Cantidad must be positive before the division below. Lines whose article was not
            ' found are skipped, not flagged.
            If d.Linea.Cantidad <= 0D OrElse Not arts.ContainsKey(d.Linea.ArticuloId) Then Continue For
            Dim dat = arts(d.Linea.ArticuloId)
            Dim precioCap As Decimal = d.ImporteNeto / d.Linea.Cantidad
            ' Dividing by Neto1 cancels the multiplication inside Juzgar, so the comparison runs
            ' on ImporteNeto per unit, rounded to 4 places. Example: ImporteNeto 50 over Cantidad
            ' 4 gives 12.5, compared as 12.5.
            Dim precioNeto As Decimal = If(dat.Neto1 > 0, precioCap / dat.Neto1, precioCap)
            Dim r = Juzgar(dat, d.Linea.UnidadId, precioNeto)
            If r.BajoCosto Then
                ' Costo para mostrar: el mayor de los dos, ya con impuesto.
                Dim costoMostrar As Decimal = Math.Max(r.CostoPromedioConImpuesto, r.CostoUltimoConImpuesto)
                ' RegistrarAuditoria relies on this tuple order: Item1 article, Item2 text, Item3
                ' price with tax, Item4 displayed cost.
                rep.Renglones.Add(New ValueTuple(Of Integer, String, Decimal, Decimal)(
                    d.Linea.ArticuloId,
                    d.CodigoArticulo & " " & d.DescripcionArticulo & ": " & r.Motivo &
                    " (precio " & FormatoPos.Moneda(r.PrecioConImpuesto) &
                    ", costo promedio " & FormatoPos.Moneda(r.CostoPromedioConImpuesto) &
                    ", ultimo costo " & FormatoPos.Moneda(r.CostoUltimoConImpuesto) & ", con impuesto)",
                    r.PrecioConImpuesto, costoMostrar))
            End If
        Next
        ' Returning here means the ficha is consumed only when at least one line is below cost.
        If rep.Renglones.Count = 0 Then Return Nothing
        ' La caja de la sesion, si la hay.
        Dim sid As Integer? = Nothing
        If cajaSesionId.HasValue Then
            Using cc As New NpgsqlCommand("SELECT caja_id FROM ven_caja_sesiones WHERE id=@id", cn)
                cc.Transaction = tx
                cc.Parameters.AddWithValue("@id", cajaSesionId.Value)
                Dim v = cc.ExecuteScalar()
                ' sid stays Nothing when there is no session or its row is missing, and Nothing is
                ' then passed as the register.
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then sid = Convert.ToInt32(v)
            End Using
        End If
        ' Only InvalidOperationException is rethrown with the list of lines. Other exceptions
        ' reach the caller unchanged.
        Try
            ' La ficha del supervisor, o, si la operacion se auto-aprueba, se
            ' registra ella sola.
            rep.UsuarioAutorizoId = FichasAutorizacionPos.ConsumirOAutoautorizar(cn, tx, ficha, usuarioId, OperacionVentaBajoCosto, sid, Nothing, Nothing)
        Catch ex As InvalidOperationException
            ' El detalle de renglones va como lista en el aviso.
            Throw New InvalidOperationException(rep.Renglones.Count &
                " renglon(es) abajo del costo; esta sucursal pide autorizacion de un supervisor para venderlos:" & vbCrLf &
                String.Join(vbCrLf, rep.Renglones.Select(Function(x) "  " & x.Item2)) &
                vbCrLf & vbCrLf & "La autorizacion no llego, ya se uso o vencio: vuelve a pedirla.")
        End Try
        Return rep
    End Function

    ' Rastro por renglon: queda quien lo autorizo y el precio capturado contra
    ' el costo.
    Public Sub RegistrarAuditoria(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            autorizacion As AutorizacionBajoCostoDTO, usuarioId As Integer, documentoId As Long)
        ' Nothing means no line needed authorization, so nothing is written.
        If autorizacion Is Nothing Then Return
        ' One row is written per authorized line inside the caller's transaction, so the rows
        ' commit or roll back with it.
        For Each r In autorizacion.Renglones
            Using cmd As New NpgsqlCommand(
                "INSERT INTO sis_autorizaciones (motivo, usuario_solicito_id, usuario_autorizo_id, " &
                "entidad, entidad_id, documento_id, valor_original, valor_nuevo, detalle) " &
                "VALUES (@m, @us, @ua, 'cat_articulos', @art, @doc, @vo, @vn, @d)", cn, tx)
                cmd.Parameters.AddWithValue("@m", OperacionVentaBajoCosto)
                cmd.Parameters.AddWithValue("@us", usuarioId)
                cmd.Parameters.AddWithValue("@ua", autorizacion.UsuarioAutorizoId)
                cmd.Parameters.AddWithValue("@art", r.Item1.ToString())
                cmd.Parameters.AddWithValue("@doc", documentoId)
                ' valor_original holds the cost and valor_nuevo the price. Both are rounded to 2
                ' places with InvariantCulture, so the decimal separator is always a point.
                cmd.Parameters.AddWithValue("@vo", Math.Round(r.Item4, 2).ToString(Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@vn", Math.Round(r.Item3, 2).ToString(Globalization.CultureInfo.InvariantCulture))
                ' Only the first 500 characters of the detail are kept.
                cmd.Parameters.AddWithValue("@d", Left(r.Item2, 500))
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

End Module

' Corrects the unit prices and the freight, indirect and handling charges of a purchase that is
' already saved, then recomputes its line amounts, header totals, payable balance and inventory
' entry costs. Cargar reads the header and lines. Reconocer decides how each line's amounts can be
' reproduced, and AsignarOtros decides whether the extra charges were folded into unit cost.
' ObtenerVista returns that reading with any blocking reasons, without a transaction. Corregir
' repeats the load with row locks, computes and writes every change, frees overpaid payments
' through QuitarExcedenteDeAbonos and hands the touched articles to the cost recalculation. It
' commits only when Aplicar is set and otherwise rolls everything back.
Imports Npgsql
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Public Module CorreccionCostoCompraPos

    ''' <summary>
    ''' Entity name sent together with LlaveFicha when Corregir consumes an authorization, so the
    ''' authorization is tied to this kind of correction.
    ''' </summary>
    Public Const EntidadFicha As String = "inv_costo_compra"

    Public Function LlaveFicha(documentoId As Long, precios As IEnumerable(Of CorregirCostosCompraRenglonDTO), flete As Decimal?, indirectos As Decimal?, maniobras As Decimal?) As String
        Dim inv = CultureInfo.InvariantCulture
        ' A Nothing list counts as empty. Sorting by DetalleId makes the key independent of the
        ' order of the request.
        Dim rs = String.Join(";", If(precios, Enumerable.Empty(Of CorregirCostosCompraRenglonDTO)()).OrderBy(Function(r) r.DetalleId).
            Select(Function(r) r.DetalleId.ToString(inv) & ":" & Math.Round(r.PrecioNuevo, 4).ToString("0.####", inv)))
        ' A charge left as Nothing becomes an empty field, while 0 becomes "0", so "leave freight
        ' alone" and "set freight to zero" yield different keys.
        Dim texto = documentoId.ToString(inv) & "|" & rs & "|" & If(flete IsNot Nothing, Math.Round(CDec(flete), 4).ToString("0.####", inv), "") & _
            "|" & If(indirectos IsNot Nothing, Math.Round(CDec(indirectos), 4).ToString("0.####", inv), "") & _
            "|" & If(maniobras IsNot Nothing, Math.Round(CDec(maniobras), 4).ToString("0.####", inv), "")
        ' The hash is 40 uppercase hex characters once the dashes are removed. The first 30 are
        ' kept, so every key is "CC" plus 30 characters, 32 in total.
        Using sha = SHA1.Create()
            Return "CC" & BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(texto))).Replace("-", "").Substring(0, 30)
        End Using
    End Function

    ''' <summary>
    ''' Reads a numeric column as Decimal, with NULL read as 0.
    ''' </summary>
    Private Function Dec(dr As NpgsqlDataReader, i As Integer) As Decimal
        Return If(dr.IsDBNull(i), 0D, Convert.ToDecimal(dr.GetValue(i)))
    End Function

    ''' <summary>
    ''' Reads a nullable integer column, such as a tax id or unit id, keeping NULL as Nothing.
    ''' </summary>
    Private Function IntN(dr As NpgsqlDataReader, i As Integer) As Integer?
        Return If(dr.IsDBNull(i), CType(Nothing, Integer?), Convert.ToInt32(dr.GetValue(i)))
    End Function

    ''' <summary>
    ''' One purchase detail row as stored, plus three derived fields: SinImpuestos and Exacto, set
    ''' by Reconocer, and ParteOtros, set by AsignarOtros.
    ''' </summary>
    Private Class Linea
        Public DetalleId As Long
        Public Renglon As Integer
        Public ArticuloId As Integer
        Public Codigo As String = ""
        Public Nombre As String = ""
        Public Cantidad As Decimal
        Public UnidadId As Integer?
        Public Unidad As String = ""
        Public UnidadBase As String = ""
        Public Factor As Decimal = 1D
        Public Precio As Decimal
        Public DescuentoPct As Decimal
        Public DescuentoImporte As Decimal
        ''' <summary>
        ''' Five slots, indexes 0 to 4, matching the columns impuesto_id to impuesto5_id. Slot i of
        ''' ImpuestoImportes holds the amount of the tax in slot i of ImpuestoIds.
        ''' </summary>
        Public ImpuestoIds(4) As Integer?
        Public ImpuestoImportes(4) As Decimal
        Public ImporteNeto As Decimal
        Public TotalLinea As Decimal
        Public CostoUnitario As Decimal
        Public Devuelta As Decimal
        Public Referenciada As Decimal
        ' Como entro la compra al total: True = captura sin impuesto (precio + IVA al
        ' pie), False = precio final con el impuesto adentro. Se fija al cargar y solo
        ' cae a "exacto" si reproducir esa forma sale igual al centavo.
        Public SinImpuestos As Boolean
        ''' <summary>
        ''' True only when Reconocer reproduced both the stored total and the stored net within 0.02
        ''' under one capture form. CalcularNuevo then recomputes through taxes instead of scaling.
        ''' </summary>
        Public Exacto As Boolean
        ''' <summary>
        ''' This line's share of freight, indirect and handling charges counted in its unit cost. It
        ''' is 0 on every line when the document did not put those charges into cost.
        ''' </summary>
        Public ParteOtros As Decimal
        Public ReadOnly Property Impuestos As Decimal
            Get
                Return ImpuestoImportes.Sum()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A purchase header with its lines. OtrosEnCosto starts True and is settled by AsignarOtros
    ''' after the lines are read.
    ''' </summary>
    Private Class Doc
        Public Id As Long
        Public Folio As String = ""
        Public Fecha As Date
        Public Estatus As String = ""
        Public Genero As String = ""
        Public Tipo As String = ""
        Public TipoId As Integer
        Public AfectaInventario As Boolean
        Public AfectaCxP As Boolean
        Public AfectaContabilidad As Boolean
        Public DocumentoReferenciaId As Long?
        Public Total As Decimal
        Public Subtotal As Decimal
        Public DescuentoTotal As Decimal
        Public ImpuestoTotal As Decimal
        Public Flete As Decimal
        Public Indirectos As Decimal
        Public Maniobras As Decimal
        Public Saldo As Decimal
        ''' <summary>
        ''' The default is 1, and Cargar also forces 1 when the stored rate is zero or negative, so
        ''' costs are never multiplied by zero or by a negative number.
        ''' </summary>
        Public TipoCambio As Decimal = 1D
        Public ProveedorId As Integer
        Public Proveedor As String = ""
        Public EsHermana As Boolean
        Public OtrosEnCosto As Boolean = True
        Public Lineas As New List(Of Linea)
    End Class

    ''' <summary>
    ''' Recalculated amounts for one line, in the same shape as the stored ones, so that Corregir
    ''' can subtract old from new field by field.
    ''' </summary>
    Private Class Calculo
        Public DescuentoImporte As Decimal
        Public ImporteNeto As Decimal
        Public TotalLinea As Decimal
        Public Importes(4) As Decimal
    End Class

    ''' <summary>
    ''' Reads a purchase and its lines. With bloquear set, FOR UPDATE locks the header row and the
    ''' detail rows until the transaction ends. Corregir loads with locks inside its transaction,
    ''' while ObtenerVista loads without a transaction or locks. The session's branch fragment is
    ''' appended to the WHERE clause, so a document it filters out is reported as not found.
    ''' </summary>
    Private Function Cargar(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, bloquear As Boolean) As Doc
        Dim d As New Doc()
        Dim s1 = "SELECT d.id, COALESCE(d.serie,'') || d.folio::text, d.fecha, d.estatus, t.genero, t.nombre, t.id, t.afecta_inventario, t.afecta_cxc_cxp, " & _
            "t.afecta_contabilidad, d.documento_referencia_id, d.total, d.subtotal, d.descuento_total, d.impuesto_total, d.flete_importe, d.indirectos_importe, " & _
            "d.maniobras_importe, d.saldo, d.tipo_cambio, d.proveedor_id, COALESCE(NULLIF(p.razon_social,''), p.nombre, ''), " & _
            "COALESCE(p.empresa_hermana_esquema,'') <> '' " & _
            "FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " & _
            "LEFT JOIN cat_proveedores p ON p.id = d.proveedor_id WHERE d.id = @id" & Sesion.FragmentoFiltroSucursales("d.sucursal_id") & If(bloquear, " FOR UPDATE OF d", "")
        Using cmd As New NpgsqlCommand(s1, cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr = cmd.ExecuteReader()
                ' Thrown both for an id that does not exist and for a row excluded by the branch
                ' filter.
                If Not dr.Read() Then Throw New InvalidOperationException("Compra no encontrada.")
                d.Id = dr.GetInt64(0)
                d.Folio = dr.GetString(1)
                d.Fecha = dr.GetDateTime(2)
                d.Estatus = dr.GetString(3)
                d.Genero = If(dr.IsDBNull(4), "", dr.GetString(4))
                d.Tipo = dr.GetString(5)
                d.TipoId = dr.GetInt32(6)
                d.AfectaInventario = dr.GetBoolean(7)
                d.AfectaCxP = dr.GetBoolean(8)
                d.AfectaContabilidad = dr.GetBoolean(9)
                If Not dr.IsDBNull(10) Then d.DocumentoReferenciaId = dr.GetInt64(10)
                d.Total = Dec(dr, 11)
                d.Subtotal = Dec(dr, 12)
                d.DescuentoTotal = Dec(dr, 13)
                d.ImpuestoTotal = Dec(dr, 14)
                d.Flete = Dec(dr, 15)
                d.Indirectos = Dec(dr, 16)
                d.Maniobras = Dec(dr, 17)
                d.Saldo = Dec(dr, 18)
                d.TipoCambio = Dec(dr, 19)
                ' A missing or non-positive exchange rate is treated as 1.
                If d.TipoCambio <= 0 Then d.TipoCambio = 1D
                d.ProveedorId = If(dr.IsDBNull(20), 0, dr.GetInt32(20))
                d.Proveedor = dr.GetString(21)
                d.EsHermana = dr.GetBoolean(22)
            End Using
        End Using
        ' Lines come ordered by renglon, then id. The reads below depend on fixed column
        ' positions: tax ids are columns 13 to 17 and tax amounts are columns 18 to 22.
        Using cmd As New NpgsqlCommand("SELECT x.id, x.renglon, x.articulo_id, a.codigo, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), " & _
                "x.cantidad, x.unidad_id, COALESCE(u.codigo,''), COALESCE(ub.codigo,''), COALESCE(x.factor_conversion,1), " & _
                "x.precio_unitario, x.descuento_pct, x.descuento_importe, " & _
                "x.impuesto_id, x.impuesto2_id, x.impuesto3_id, x.impuesto4_id, x.impuesto5_id, " & _
                "x.impuesto_importe, x.impuesto2_importe, x.impuesto3_importe, x.impuesto4_importe, x.impuesto5_importe, " & _
                "x.importe_neto, x.total_linea, x.costo_unitario, COALESCE(x.cantidad_devuelta,0), COALESCE(x.cantidad_referenciada,0) " & _
                "FROM ven_documentos_detalle x JOIN cat_articulos a ON a.id = x.articulo_id " & _
                "LEFT JOIN cat_unidades_medida u ON u.id = x.unidad_id " & _
                "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id " & _
                "WHERE x.documento_id = @d ORDER BY x.renglon, x.id" & If(bloquear, " FOR UPDATE OF x", ""), cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim l As New Linea() With {
                        .DetalleId = dr.GetInt64(0),
                        .Renglon = dr.GetInt32(1),
                        .ArticuloId = dr.GetInt32(2),
                        .Codigo = dr.GetString(3),
                        .Nombre = dr.GetString(4),
                        .Cantidad = Dec(dr, 5),
                        .UnidadId = IntN(dr, 6),
                        .Unidad = dr.GetString(7),
                        .UnidadBase = dr.GetString(8),
                        .Factor = Dec(dr, 9),
                        .Precio = Dec(dr, 10),
                        .DescuentoPct = Dec(dr, 11),
                        .DescuentoImporte = Dec(dr, 12),
                        .ImporteNeto = Dec(dr, 23),
                        .TotalLinea = Dec(dr, 24),
                        .CostoUnitario = Dec(dr, 25),
                        .Devuelta = Dec(dr, 26),
                        .Referenciada = Dec(dr, 27)}
                    ' A non-positive conversion factor is treated as 1. An empty unit code falls
                    ' back to the article's base unit.
                    If l.Factor <= 0 Then l.Factor = 1D
                    If l.Unidad = "" Then l.Unidad = l.UnidadBase
                    ' Slot i takes its tax id from column 13+i and its amount from column 18+i.
                    For i = 0 To 4
                        l.ImpuestoIds(i) = IntN(dr, 13 + i)
                        l.ImpuestoImportes(i) = Dec(dr, 18 + i)
                    Next
                    d.Lineas.Add(l)
                End While
            End Using
        End Using
        ' Reconocer runs the tax calculation for every line on the same connection and
        ' transaction, so it sees the locked rows.
        For Each l In d.Lineas
            Reconocer(cn, tx, l)
        Next
        ' Runs only after all lines are loaded, because it compares every line's cost against a
        ' split of the charges across the whole document.
        AsignarOtros(d)
        Return d
    End Function

    ' Reproduce la forma de captura del renglon y lo compara con lo guardado: si
    ' sale igual al centavo, el documento se corrige por esta vereda y nada mas.
    Private Sub Reconocer(cn As NpgsqlConnection, tx As NpgsqlTransaction, l As Linea)
        ' The tax-included form (False) is tried first, then the tax-excluded form, and the first
        ' one that matches wins. Example: stored net 100.00 and total 116.00, recomputed 100.00
        ' and 116.01, is a match. If neither form is within 0.02 on both figures, the line is
        ' marked not exact and CalcularNuevo will scale its stored amounts instead.
        For Each sinImp As Boolean In New Boolean() {False, True}
            Dim c = CalcularRenglon(cn, tx, l, l.Precio, sinImp)
            If Math.Abs(c.TotalLinea - l.TotalLinea) <= 0.02D AndAlso Math.Abs(c.ImporteNeto - l.ImporteNeto) <= 0.02D Then
                l.SinImpuestos = sinImp
                l.Exacto = True
                Return
            End If
        Next
        l.SinImpuestos = False
        l.Exacto = False
    End Sub

    ''' <summary>
    ''' Recomputes a line at a given price. The gross is quantity × price, and the discount is gross
    ''' × pct / 100, rounded to 4 decimals. The base after discount goes to
    ''' ImpuestosPos.CalcularImpuestosLinea together with the capture form and the quantity.
    ''' Example: 10 × 12.50 = 125, a 4% discount is 5, so the base is 120. The total is the net plus
    ''' the sum of the returned tax amounts.
    ''' </summary>
    Private Function CalcularRenglon(cn As NpgsqlConnection, tx As NpgsqlTransaction, l As Linea, precio As Decimal, sinImpuestos As Boolean) As Calculo
        Dim c As New Calculo()
        Dim bruto = l.Cantidad * precio
        c.DescuentoImporte = Math.Round(bruto * l.DescuentoPct / 100D, 4)
        Dim neto As Decimal
        ' neto is read after the call returns, so the line's net comes from the tax routine, not
        ' from the discounted base passed in.
        Dim imps = ImpuestosPos.CalcularImpuestosLinea(cn, tx, l.ImpuestoIds, bruto - c.DescuentoImporte, neto,
            sinImpuestos, l.Cantidad)
        c.ImporteNeto = neto
        For i = 0 To 4
            c.Importes(i) = imps(i).Importe
        Next
        c.TotalLinea = neto + ImpuestosPos.SumaImpuestos(imps)
        Return c
    End Function

    ''' <summary>
    ''' A line that Reconocer reproduced exactly is recomputed through taxes with its recognized
    ''' form. A line with a stored price of 0 is too, because it cannot be scaled (that would divide
    ''' by zero). Otherwise every stored amount is scaled by newPrice / oldPrice and rounded to 4
    ''' decimals. Example: price 50 to 55 gives f = 1.1, net 500 to 550, tax 80 to 88, total 580 to
    ''' 638.
    ''' </summary>
    Private Function CalcularNuevo(cn As NpgsqlConnection, tx As NpgsqlTransaction, l As Linea, precioNuevo As Decimal) As Calculo
        If l.Exacto OrElse l.Precio = 0D Then Return CalcularRenglon(cn, tx, l, precioNuevo, l.SinImpuestos)
        Dim f = precioNuevo / l.Precio
        Dim c As New Calculo()
        c.DescuentoImporte = Math.Round(l.DescuentoImporte * f, 4)
        c.ImporteNeto = Math.Round(l.ImporteNeto * f, 4)
        c.TotalLinea = Math.Round(l.TotalLinea * f, 4)
        For i = 0 To 4
            c.Importes(i) = Math.Round(l.ImpuestoImportes(i) * f, 4)
        Next
        Return c
    End Function

    ''' <summary>
    ''' Total of the header's extra charges: freight, indirect costs and handling.
    ''' </summary>
    Private Function Otros(d As Doc) As Decimal
        Return d.Flete + d.Indirectos + d.Maniobras
    End Function

    ''' <summary>
    ''' Splits otros across lines in proportion to each net's share of the sum of nets, rounding
    ''' each share to 4 decimals. The last line takes the remainder, so the shares always add up
    ''' exactly to otros. Example: 100 over nets 1, 1, 1 gives 33.3333, 33.3333, 33.3334. When otros
    ''' is 0 or the sum of nets is not positive, every share is 0. The result has one entry per net,
    ''' in the same order.
    ''' </summary>
    Private Function Prorratear(otros As Decimal, netos As IList(Of Decimal)) As List(Of Decimal)
        Dim r As New List(Of Decimal)
        Dim base = netos.Sum()
        Dim acum As Decimal
        For i = 0 To netos.Count - 1
            Dim parte As Decimal = 0D
            If otros <> 0D AndAlso base > 0D Then
                parte = If(i = netos.Count - 1, otros - acum, Math.Round(otros * netos(i) / base, 4))
                acum += parte
            End If
            r.Add(parte)
        Next
        Return r
    End Function

    ' Los gastos se reparten entre los renglones. Si con esa division el costo
    ' unitario de cada uno queda como en la ficha, se suman al costo; si no, la
    ' compra no los incluyo en el costo y cada renglon queda con parte cero.
    Private Sub AsignarOtros(d As Doc)
        ' The current split is tested against each stored unit cost. Example: net 1000, share 100,
        ' quantity 10, rate 1 gives 110. A stored cost of 100 means the charges were not in cost.
        Dim totalOtros = Otros(d)
        d.OtrosEnCosto = True
        ' A purchase with no lines keeps OtrosEnCosto True and assigns no shares.
        If d.Lineas.Count = 0 Then Exit Sub
        Dim parts = Prorratear(totalOtros, d.Lineas.Select(Function(l) l.ImporteNeto).ToList())
        If totalOtros <> 0D Then
            For i = 0 To d.Lineas.Count - 1
                Dim l = d.Lineas(i)
                ' Lines with zero quantity cannot give a unit cost, so they are skipped and never
                ' decide the flag.
                If l.Cantidad = 0D Then Continue For
                Dim costo = Math.Round((l.ImporteNeto + parts(i)) / l.Cantidad * d.TipoCambio, 4)
                ' A single line off by more than 0.001 is enough to mark the whole document as not
                ' carrying the charges in cost.
                If Math.Abs(costo - l.CostoUnitario) > 0.001D Then
                    d.OtrosEnCosto = False
                    Exit For
                End If
            Next
        End If
        For i = 0 To d.Lineas.Count - 1
            d.Lineas(i).ParteOtros = If(d.OtrosEnCosto, parts(i), 0D)
        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string when the purchase can be corrected, otherwise the first reason
    ''' found. The checks run in order: purchase genre, referenced document, cancelled, total, and
    ''' accounting voucher.
    ''' </summary>
    Private Function BloqueoDelDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, d As Doc) As String
        If d.Genero <> "COMPRA" Then Return "Solo se corrigen compras."
        If d.DocumentoReferenciaId IsNot Nothing Then Return "Este documento es la cancelacion o un documento aplicado de otra compra: corrige la compra original."
        If d.Estatus = "CANCELADO" Then Return "La compra esta cancelada; no hay costo que corregir."
        If d.Total <= 0D Then Return "La compra no tiene total."
        If d.AfectaContabilidad Then
            Dim visto As Boolean
            ' to_regclass yields NULL rather than an error when the table does not exist, so
            ' databases without that table skip the voucher check.
            Using c As New NpgsqlCommand("SELECT to_regclass('cat_tipos_documento_polizas') IS NOT NULL", cn, tx)
                visto = Convert.ToBoolean(c.ExecuteScalar())
            End Using
            If visto Then
                ' Only active voucher mappings for this document type block the correction.
                Using c As New NpgsqlCommand("SELECT COUNT(*) FROM cat_tipos_documento_polizas WHERE tipo_documento_id=@t AND activo=true", cn, tx)
                    c.Parameters.AddWithValue("@t", d.TipoId)
                    If Convert.ToInt32(c.ExecuteScalar()) > 0 Then Return "Este tipo de compra genera poliza contable: corrigela con contabilidad."
                End Using
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' A line blocks when any quantity was returned to the supplier or taken by another document.
    ''' Blocked lines can still be viewed but cannot be changed.
    ''' </summary>
    Private Function BloqueoDelRenglon(l As Linea) As String
        If l.Devuelta > 0D Then Return "Ya tiene devolucion al proveedor: cancela la devolucion primero."
        If l.Referenciada > 0D Then Return "Otro documento ya tomo este renglon: corrigelo desde el original."
        Return ""
    End Function

    ''' <summary>
    ''' Read-only view for the correction screen. It opens its own connection, without a transaction
    ''' or locks. Blocking reasons are reported in Bloqueo instead of being thrown, so the screen
    ''' can show them. Payments applied are total minus balance, floored at 0, and are only counted
    ''' when the document affects payables.
    ''' </summary>
    Public Function ObtenerVista(documentoId As Long) As CorreccionCostosVistaDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim d = Cargar(cn, Nothing, documentoId, False)
            Dim res As New CorreccionCostosVistaDTO() With {
                .DocumentoId = d.Id,
                .Folio = d.Folio,
                .Fecha = d.Fecha,
                .Tipo = d.Tipo,
                .ProveedorId = d.ProveedorId,
                .Proveedor = d.Proveedor,
                .Estatus = d.Estatus,
                .Subtotal = d.Subtotal,
                .Impuestos = d.ImpuestoTotal,
                .Flete = d.Flete,
                .Indirectos = d.Indirectos,
                .Maniobras = d.Maniobras,
                .OtrosEnCosto = d.OtrosEnCosto,
                .Total = d.Total,
                .Saldo = d.Saldo,
                .PagosAplicados = If(d.AfectaCxP, Math.Max(0D, Math.Round(d.Total - d.Saldo, 4)), 0D),
                .AfectaCxP = d.AfectaCxP,
                .AfectaInventario = d.AfectaInventario,
                .EsHermana = d.EsHermana,
                .Bloqueo = BloqueoDelDocumento(cn, Nothing, d)}
            For Each l In d.Lineas
                res.Renglones.Add(New RenglonCostoCompraDTO() With {
                    .DetalleId = l.DetalleId,
                    .Renglon = l.Renglon,
                    .ArticuloId = l.ArticuloId,
                    .Codigo = l.Codigo,
                    .Nombre = l.Nombre,
                    .Cantidad = l.Cantidad,
                    .Unidad = l.Unidad,
                    .Factor = l.Factor,
                    .CantidadBase = If(l.Factor <> 1D, l.Cantidad * l.Factor, l.Cantidad),
                    .UnidadBase = If(l.Factor <> 1D, l.UnidadBase, l.Unidad),
                    .PrecioCapturado = l.Precio,
                    .DescuentoPct = l.DescuentoPct,
                    .CapturaSinImpuestos = l.SinImpuestos,
                    .ImporteNeto = l.ImporteNeto,
                    .Impuestos = l.Impuestos,
                    .TotalLinea = l.TotalLinea,
                    .CostoUnitario = l.CostoUnitario,
                    .OtrosCostos = l.ParteOtros,
                    .Bloqueo = BloqueoDelRenglon(l)})
            Next
            Return res
        End Using
    End Function

    ' Lo pagado de mas no se borra: los abonos que la dejaban de cubrir se deshacen
    ' (se borra el puente entre los dos papeles y el abono vuelve al saldo); lo que
    ' sobre de ahi queda de saldo a favor del proveedor y se cuenta.
    Private Function QuitarExcedenteDeAbonos(cn As NpgsqlConnection, tx As NpgsqlTransaction, compraId As Long, excedente As Decimal, res As CorreccionCostosResultadoDTO) As Decimal
        Dim ps As New List(Of (PagoId As Long, Aplicado As Decimal, Usuario As Integer, SaldoPago As Decimal, Folio As String, TipoNombre As String))
        ' Rows are grouped per payment, so several application rows between the same payment and
        ' purchase are handled as one summed amount. Cancelled payments are ignored.
        Using c As New NpgsqlCommand("SELECT a.documento_pago_id, SUM(a.importe_aplicado), MIN(a.usuario_id), p.saldo, " & _
                "COALESCE(p.serie,''), p.folio, t.nombre, p.fecha   " & _
                "FROM cxp_documentos_aplicaciones a   " & _
                "JOIN ven_documentos p ON p.id = a.documento_pago_id   " & _
                "JOIN ven_tipos_documento t ON t.id = p.tipo_documento_id  " & _
                "WHERE a.documento_cargo_id = @c AND p.estatus <> 'CANCELADO'  " & _
                "GROUP BY a.documento_pago_id, p.saldo, p.serie, p.folio, t.nombre, p.fecha  " & _
                "ORDER BY p.fecha DESC, a.documento_pago_id DESC", cn, tx)
            c.Parameters.AddWithValue("@c", compraId)
            Using dr = c.ExecuteReader()
                While dr.Read()
                    ps.Add((dr.GetInt64(0), dr.GetDecimal(1), If(dr.IsDBNull(2), 0, dr.GetInt32(2)),
                        dr.GetDecimal(3), FolioDocumento.Formatear(dr.GetString(4), dr.GetInt64(5)), dr.GetString(6)))
                End While
            End Using
        End Using
        Dim queda = excedente
        For Each p In ps
            ' Remainders below 0.00005, half of the fourth decimal, count as covered.
            If queda <= 0.00005D Then Exit For
            ' The result is discarded. The query only locks the payment row before its balance is
            ' changed.
            Using c As New NpgsqlCommand("SELECT saldo FROM ven_documentos WHERE id=@id FOR UPDATE", cn, tx)
                c.Parameters.AddWithValue("@id", p.PagoId)
                c.ExecuteScalar()
            End Using
            Dim aJalar = Math.Min(p.Aplicado, queda)
            ' Every application row for this payment and purchase is deleted. If some amount stays
            ' applied, it is reinserted below as a single row with the lowest user id from the
            ' group.
            Using c As New NpgsqlCommand("DELETE FROM cxp_documentos_aplicaciones WHERE documento_pago_id=@p AND documento_cargo_id=@c", cn, tx)
                c.Parameters.AddWithValue("@p", p.PagoId)
                c.Parameters.AddWithValue("@c", compraId)
                c.ExecuteNonQuery()
            End Using
            Dim saldoPago = Math.Round(p.Aplicado - aJalar, 4)
            If saldoPago > 0D Then
                Using c As New NpgsqlCommand("INSERT INTO cxp_documentos_aplicaciones (documento_pago_id, documento_cargo_id, importe_aplicado, usuario_id) VALUES (@p,@c,@i,@u)", cn, tx)
                    c.Parameters.AddWithValue("@p", p.PagoId)
                    c.Parameters.AddWithValue("@c", compraId)
                    c.Parameters.AddWithValue("@i", saldoPago)
                    c.Parameters.AddWithValue("@u", p.Usuario)
                    c.ExecuteNonQuery()
                End Using
            End If
            ' The payment gets back exactly what was pulled, and its status is set to ABIERTO so
            ' it can be applied again.
            Using c As New NpgsqlCommand("UPDATE ven_documentos SET saldo = saldo + @q, estatus='ABIERTO' WHERE id=@id", cn, tx)
                c.Parameters.AddWithValue("@q", aJalar)
                c.Parameters.AddWithValue("@id", p.PagoId)
                c.ExecuteNonQuery()
            End Using
            res.AFavor = Math.Round(res.AFavor + aJalar, 4)
            res.AFavorEn.Add(p.TipoNombre & " " & p.Folio & ": " & FormatoPos.MonedaConSigno(aJalar))
            queda = Math.Round(queda - aJalar, 4)
        Next
        ' One notice lists the total in favour of the supplier and the payments where it now sits.
        If res.AFavor > 0D Then
            res.Avisos.Add("Lo pagado de mas (" & FormatoPos.MonedaConSigno(res.AFavor) & ") queda A FAVOR del proveedor en " & String.Join("; ", res.AFavorEn) & ". No se mueve dinero; se aplica a su siguiente compra en CxC / CxP > Proveedores > Anticipos a proveedor.")
        End If
        Return queda
    End Function

    ''' <summary>
    ''' Validates a correction, computes all new figures and, only with Aplicar, commits them.
    ''' Without Aplicar the same writes run and are rolled back, returning the computed result.
    ''' Input checks run before any connection is opened.
    ''' </summary>
    Public Function Corregir(req As CorregirCostosCompraRequestDTO) As CorreccionCostosResultadoDTO
        If req Is Nothing OrElse req.DocumentoId <= 0 Then Throw New InvalidOperationException("Elige la compra a corregir.")
        Dim motivo = If(req.Motivo, "").Trim()
        ' The reason is required only when applying: at least 5 characters after trimming.
        If req.Aplicar AndAlso motivo.Length < 5 Then Throw New InvalidOperationException("Escribe el motivo de la correccion.")
        Dim precios As New Dictionary(Of Long, Decimal)
        For Each r In If(req.Renglones, New List(Of CorregirCostosCompraRenglonDTO))
            If r.PrecioNuevo <= 0D Then Throw New InvalidOperationException("El precio de cada renglon debe ser mayor a cero.")
            ' A repeated DetalleId keeps the last price sent. Prices are rounded to 4 decimals
            ' before the key is built and before any comparison.
            precios(r.DetalleId) = Math.Round(r.PrecioNuevo, 4)
        Next
        If req.FleteNuevo IsNot Nothing AndAlso req.FleteNuevo < 0D Then Throw New InvalidOperationException("El flete no puede ser negativo.")
        If req.IndirectosNuevo IsNot Nothing AndAlso req.IndirectosNuevo < 0D Then Throw New InvalidOperationException("Los indirectos no pueden ser negativos.")
        If req.ManiobrasNuevo IsNot Nothing AndAlso req.ManiobrasNuevo < 0D Then Throw New InvalidOperationException("Las maniobras no pueden ser negativas.")
        Dim res As New CorreccionCostosResultadoDTO() With {.DocumentoId = req.DocumentoId}
        res.LlaveFicha = LlaveFicha(req.DocumentoId, precios.Select(Function(kv) New CorregirCostosCompraRenglonDTO() With {.DetalleId = kv.Key, .PrecioNuevo = kv.Value}), req.FleteNuevo, req.IndirectosNuevo, req.ManiobrasNuevo)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' The authorization is consumed first and inside the same transaction as the
                    ' correction, so a later failure in this block rolls that work back with
                    ' everything else.
                    If req.Aplicar Then FichasAutorizacionPos.ConsumirOPermiso(cn, tx, req.Ficha, req.UsuarioId, "AJUSTE_COSTO", "invCostoSinClave", EntidadFicha, res.LlaveFicha)
                    ' Loads with locks, so the header, lines and derived flags stay fixed until
                    ' commit or rollback.
                    Dim d = Cargar(cn, tx, req.DocumentoId, True)
                    Dim bloqueo = BloqueoDelDocumento(cn, tx, d)
                    If bloqueo <> "" Then Throw New InvalidOperationException(bloqueo)
                    res.Folio = d.Folio
                    res.TotalAntes = d.Total
                    res.SaldoAntes = d.Saldo
                    res.PagosAplicados = If(d.AfectaCxP, Math.Max(0D, Math.Round(d.Total - d.Saldo, 4)), 0D)
                    ' Every requested line must belong to this purchase and must not be blocked,
                    ' even if its price ends up unchanged.
                    For Each detalleId In precios.Keys
                        Dim lin = d.Lineas.FirstOrDefault(Function(x) x.DetalleId = detalleId)
                        If lin Is Nothing Then Throw New InvalidOperationException("El renglon " & detalleId & " no es de esta compra.")
                        Dim bloqueoRenglon = BloqueoDelRenglon(lin)
                        If bloqueoRenglon <> "" Then Throw New InvalidOperationException(lin.Codigo & ": " & bloqueoRenglon)
                    Next
                    ' A charge left as Nothing keeps the stored value.
                    Dim fleteFinal = Math.Round(If(req.FleteNuevo, d.Flete), 4)
                    Dim indFinal = Math.Round(If(req.IndirectosNuevo, d.Indirectos), 4)
                    Dim manFinal = Math.Round(If(req.ManiobrasNuevo, d.Maniobras), 4)
                    ' Lets a correction that changes only charges go through even when no line has
                    ' to be recalculated, for example when the charges are not part of cost.
                    Dim cambioOtros = fleteFinal <> d.Flete OrElse indFinal <> d.Indirectos OrElse manFinal <> d.Maniobras
                    Dim calculos As New Dictionary(Of Long, Calculo)
                    Dim precioFinal As New Dictionary(Of Long, Decimal)
                    For Each l In d.Lineas
                        Dim pn = If(precios.ContainsKey(l.DetalleId), precios(l.DetalleId), l.Precio)
                        precioFinal(l.DetalleId) = pn
                        If pn <> l.Precio Then
                            calculos(l.DetalleId) = CalcularNuevo(cn, tx, l, pn)
                        Else
                            ' Lines whose price does not change keep their stored amounts exactly,
                            ' so rounding never drifts on lines nobody touched.
                            Dim calculoGuardado As New Calculo() With {.DescuentoImporte = l.DescuentoImporte, .ImporteNeto = l.ImporteNeto, .TotalLinea = l.TotalLinea}
                            For i = 0 To 4
                                calculoGuardado.Importes(i) = l.ImpuestoImportes(i)
                            Next
                            calculos(l.DetalleId) = calculoGuardado
                        End If
                    Next
                    ' Shares are recomputed over the new nets. When the document's charges are not
                    ' in cost, 0 is split, so every share stays 0.
                    Dim partesNuevas = Prorratear(If(d.OtrosEnCosto, fleteFinal + indFinal + manFinal, 0D), d.Lineas.Select(Function(l) calculos(l.DetalleId).ImporteNeto).ToList())
                    Dim porRecalcular As New List(Of Integer)
                    For i = 0 To d.Lineas.Count - 1
                        Dim l = d.Lineas(i)
                        ' A line is recalculated when its price changed, or when its share of
                        ' charges moved by more than 0.00005 and charges are in cost. A line
                        ' changed only through its share must still pass the block check.
                        If precioFinal(l.DetalleId) <> l.Precio OrElse (d.OtrosEnCosto AndAlso Math.Abs(partesNuevas(i) - l.ParteOtros) > 0.00005D) Then
                            Dim bloqueoParte = BloqueoDelRenglon(l)
                            If bloqueoParte <> "" Then Throw New InvalidOperationException(l.Codigo & ": " & bloqueoParte)
                            porRecalcular.Add(i)
                        End If
                    Next
                    If porRecalcular.Count = 0 AndAlso Not cambioOtros Then Throw New InvalidOperationException("No hay nada que corregir: ningun precio ni costo cambio.")
                    Dim deltaTotal As Decimal
                    Dim deltaImp As Decimal
                    Dim deltaDescuento As Decimal
                    ' Deltas come only from recalculated lines. All other lines contribute nothing
                    ' because they keep their stored amounts.
                    For Each i In porRecalcular
                        Dim l = d.Lineas(i)
                        Dim calculoNuevo = calculos(l.DetalleId)
                        deltaTotal += calculoNuevo.TotalLinea - l.TotalLinea
                        deltaImp += calculoNuevo.Importes.Sum() - l.Impuestos
                        deltaDescuento += calculoNuevo.DescuentoImporte - l.DescuentoImporte
                    Next
                    ' The new total is the old total plus the line delta plus the change in
                    ' charges. Example: total 1160, line delta 58, freight 100 to 150 gives 1268.
                    Dim nuevoTotal = Math.Round(d.Total + deltaTotal + ((fleteFinal + indFinal + manFinal) - Otros(d)), 4)
                    If nuevoTotal <= 0D Then Throw New InvalidOperationException("El total de la compra debe seguir siendo mayor a cero.")
                    res.TotalDespues = nuevoTotal
                    Dim nuevoSaldo = d.Saldo
                    Dim nuevoEstatus = d.Estatus
                    If d.AfectaCxP Then
                        ' The payable balance moves by the same amount as the total. Example:
                        ' total 1000 with balance 200 (800 paid) corrected to 700 gives -100,
                        ' meaning 100 was overpaid.
                        nuevoSaldo = Math.Round(d.Saldo + (nuevoTotal - d.Total), 4)
                        If nuevoSaldo < -0.005D Then
                            ' Ya le pagaste a buena cuenta y el nuevo total queda por debajo
                            ' de lo que abonaste: ahora lo pagado es de MAS. Se deshace el
                            ' puente de los abonos que perdieron su base y el dinero se
                            ' queda como saldo a favor del proveedor. Si NO ALCANZA para
                            ' cubrir el exceso, aqui si se detiene: no se borran pagos a
                            ' ciegas.
                            Dim sinCubrir = QuitarExcedenteDeAbonos(cn, tx, d.Id, Math.Round(-nuevoSaldo, 4), res)
                            ' If payments cannot absorb the excess, the exception rolls back the
                            ' deleted applications and everything else done so far.
                            If sinCubrir > 0.005D Then
                                Dim pagosAlert = Math.Round(d.Total - d.Saldo, 2)
                                Throw New InvalidOperationException("Esta compra ya tiene " & FormatoPos.Moneda(pagosAlert) & " pagados o aplicados y el nuevo total seria " & FormatoPos.Moneda(nuevoTotal) & ": cancela primero pagos por " & FormatoPos.Moneda(Math.Round(sinCubrir, 2)) & ", o corrige a un total que no sea menor a lo pagado.")
                            End If
                            nuevoSaldo = 0D
                        End If
                        ' A balance within half a cent becomes 0, and the status follows it:
                        ' ABIERTO when something is owed, LIQUIDADO otherwise.
                        If nuevoSaldo <= 0.005D Then nuevoSaldo = 0D
                        nuevoEstatus = If(nuevoSaldo > 0D, "ABIERTO", "LIQUIDADO")
                    End If
                    res.SaldoDespues = nuevoSaldo
                    ' The recalculation trace is opened only when applying. Without Aplicar,
                    ' RecalculoId keeps its default value.
                    If req.Aplicar Then res.RecalculoId = RecalculoCostoPos.AbrirRastro(cn, tx, req.UsuarioId, Date.Today, motivo, "COSTO_COMPRA")
                    Dim cambiosCelda As New List(Of (Articulo As Integer, Tabla As String, Fila As Long, Campo As String, Antes As Decimal, Despues As Decimal))
                    Dim ajustes As New Dictionary(Of Integer, Dictionary(Of Long, AjusteMovimientoRecalculo))
                    Dim usados As New HashSet(Of Long)
                    Dim renglonesProd As New List(Of BandejaRenglonDTO)
                    For Each i In porRecalcular
                        Dim l = d.Lineas(i)
                        Dim c = calculos(l.DetalleId)
                        Dim pn = precioFinal(l.DetalleId)
                        ' New unit cost is (net + share) / quantity × rate, rounded to 4 decimals.
                        ' A zero quantity keeps the stored cost.
                        Dim nuevoCosto = If(l.Cantidad <> 0D, Math.Round((c.ImporteNeto + partesNuevas(i)) / l.Cantidad * d.TipoCambio, 4), l.CostoUnitario)
                        Dim ch As New CambioCostoCompraDTO() With {
                            .DetalleId = l.DetalleId,
                            .Codigo = l.Codigo,
                            .Nombre = l.Nombre,
                            .Cantidad = l.Cantidad,
                            .Unidad = l.Unidad,
                            .PrecioAntes = l.Precio,
                            .PrecioDespues = pn,
                            .TotalLineaAntes = l.TotalLinea,
                            .TotalLineaDespues = c.TotalLinea}
                        If d.AfectaInventario Then
                            ' The inventory entry is searched first by the quantity in base units,
                            ' quantity × factor. Only when that fails and a factor applies is it
                            ' searched by the raw quantity.
                            Dim cantMovTotal = l.Cantidad * l.Factor
                            Dim mov = MovimientoDe(cn, tx, d.Id, l.ArticuloId, "ENTRADA", cantMovTotal, usados)
                            If mov Is Nothing AndAlso l.Factor <> 1D Then
                                cantMovTotal = l.Cantidad
                                mov = MovimientoDe(cn, tx, d.Id, l.ArticuloId, "ENTRADA", cantMovTotal, usados)
                            End If
                            If mov Is Nothing Then Throw New InvalidOperationException(l.Codigo & ": no encuentro la entrada de inventario de ese renglon.")
                            ' The kardex cost is per unit of the movement's own quantity, so it
                            ' uses whichever quantity matched the movement.
                            Dim costoK = If(cantMovTotal <> 0D, Math.Round((c.ImporteNeto + partesNuevas(i)) * d.TipoCambio / cantMovTotal, 4), 0D)
                            If Not ajustes.ContainsKey(l.ArticuloId) Then ajustes(l.ArticuloId) = New Dictionary(Of Long, AjusteMovimientoRecalculo)
                            ' Adjustments are grouped by article and keyed by movement id, so
                            ' several lines of the same article are recalculated together.
                            ajustes(l.ArticuloId)(mov.Value.Item1) = New AjusteMovimientoRecalculo() With {.CantidadNueva = cantMovTotal, .CostoNuevo = costoK}
                            ch.CostoKardexAntes = mov.Value.Item2
                            ch.CostoKardexDespues = costoK
                        End If
                        res.Renglones.Add(ch)
                        ' Writes the line's new price, amounts and unit cost. Without Aplicar, the
                        ' final rollback undoes this.
                        Using u As New NpgsqlCommand("UPDATE ven_documentos_detalle SET precio_unitario=@p, descuento_importe=@di, impuesto_importe=@i1, " & _
                            "impuesto2_importe=@i2, impuesto3_importe=@i3, impuesto4_importe=@i4, impuesto5_importe=@i5, " & _
                            "importe_neto=@n, total_linea=@t, costo_unitario=@c WHERE id=@id", cn, tx)
                            u.Parameters.AddWithValue("@p", pn)
                            u.Parameters.AddWithValue("@di", c.DescuentoImporte)
                            u.Parameters.AddWithValue("@i1", c.Importes(0))
                            u.Parameters.AddWithValue("@i2", c.Importes(1))
                            u.Parameters.AddWithValue("@i3", c.Importes(2))
                            u.Parameters.AddWithValue("@i4", c.Importes(3))
                            u.Parameters.AddWithValue("@i5", c.Importes(4))
                            u.Parameters.AddWithValue("@n", c.ImporteNeto)
                            u.Parameters.AddWithValue("@t", c.TotalLinea)
                            u.Parameters.AddWithValue("@c", nuevoCosto)
                            u.Parameters.AddWithValue("@id", l.DetalleId)
                            u.ExecuteNonQuery()
                        End Using
                        ' Only fields whose value actually changed are recorded in the audit list
                        ' of cell changes.
                        If pn <> l.Precio Then cambiosCelda.Add((l.ArticuloId, "ven_documentos_detalle", l.DetalleId, "precio_unitario", l.Precio, pn))
                        If nuevoCosto <> l.CostoUnitario Then cambiosCelda.Add((l.ArticuloId, "ven_documentos_detalle", l.DetalleId, "costo_unitario", l.CostoUnitario, nuevoCosto))
                        If c.TotalLinea <> l.TotalLinea Then cambiosCelda.Add((l.ArticuloId, "ven_documentos_detalle", l.DetalleId, "total_linea", l.TotalLinea, c.TotalLinea))
                        ' The line's price is sent as CostoUnitario, with the recalculated total
                        ' as the amount.
                        renglonesProd.Add(New BandejaRenglonDTO() With {
                            .ArticuloId = l.ArticuloId,
                            .Codigo = l.Codigo,
                            .Articulo = l.Nombre,
                            .Unidad = l.Unidad,
                            .Cantidad = l.Cantidad,
                            .CostoUnitario = pn,
                            .DescuentoPct = l.DescuentoPct,
                            .UnidadId = l.UnidadId,
                            .DetalleId = l.DetalleId,
                            .Importe = c.TotalLinea})
                    Next
                    ' Header-level changes are attributed to the article of the first recalculated
                    ' line, or to the first line when only charges changed.
                    Dim articuloCab = If(porRecalcular.Count > 0, d.Lineas(porRecalcular(0)).ArticuloId, d.Lineas(0).ArticuloId)
                    Using u As New NpgsqlCommand("UPDATE ven_documentos SET subtotal=@sub, descuento_total=@desc, impuesto_total=@imp, " & _
                        "flete_importe=@fle, indirectos_importe=@ind, maniobras_importe=@man, total=@tot, saldo=@saldo, estatus=@est WHERE id=@id", cn, tx)
                        ' The subtotal moves by the total delta minus the tax delta, and the tax
                        ' total by the tax delta.
                        u.Parameters.AddWithValue("@sub", Math.Round(d.Subtotal + deltaTotal - deltaImp, 4))
                        u.Parameters.AddWithValue("@desc", Math.Round(d.DescuentoTotal + deltaDescuento, 4))
                        u.Parameters.AddWithValue("@imp", Math.Round(d.ImpuestoTotal + deltaImp, 4))
                        u.Parameters.AddWithValue("@fle", fleteFinal)
                        u.Parameters.AddWithValue("@ind", indFinal)
                        u.Parameters.AddWithValue("@man", manFinal)
                        u.Parameters.AddWithValue("@tot", nuevoTotal)
                        u.Parameters.AddWithValue("@saldo", nuevoSaldo)
                        u.Parameters.AddWithValue("@est", nuevoEstatus)
                        u.Parameters.AddWithValue("@id", d.Id)
                        u.ExecuteNonQuery()
                    End Using
                    If nuevoTotal <> d.Total Then cambiosCelda.Add((articuloCab, "ven_documentos", d.Id, "total", d.Total, nuevoTotal))
                    If nuevoSaldo <> d.Saldo Then cambiosCelda.Add((articuloCab, "ven_documentos", d.Id, "saldo", d.Saldo, nuevoSaldo))
                    If fleteFinal <> d.Flete Then cambiosCelda.Add((articuloCab, "ven_documentos", d.Id, "flete_importe", d.Flete, fleteFinal))
                    If indFinal <> d.Indirectos Then cambiosCelda.Add((articuloCab, "ven_documentos", d.Id, "indirectos_importe", d.Indirectos, indFinal))
                    If manFinal <> d.Maniobras Then cambiosCelda.Add((articuloCab, "ven_documentos", d.Id, "maniobras_importe", d.Maniobras, manFinal))
                    ' Rebuilt after the header update so it reads the new total and balance inside
                    ' the same transaction.
                    If d.AfectaCxP Then LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, d.Id)
                    For Each par In ajustes
                        ' The lowest movement id among the article's adjustments is passed as
                        ' montoMin.
                        Dim montoMin = par.Value.Keys.Min()
                        Dim rec = RecalculoCostoPos.RecalcularArticulo(cn, tx, par.Key, montoMin, par.Value, True, res.RecalculoId, req.ConKardex, False)
                        ' A single article that cannot be recalculated aborts the whole
                        ' correction.
                        If rec.Excluido Then Throw New InvalidOperationException(rec.Codigo & ": no se puede recalcular su costo. " & rec.Motivo)
                        res.Recalculo.Articulos.Add(rec)
                    Next
                    res.Recalculo.LlaveFicha = res.LlaveFicha
                    RecalculoCostoPos.Totalizar(res.Recalculo)
                    ' When no movement and no sale line changed, the correction is still counted
                    ' as touching at least one document.
                    If res.Recalculo.MovimientosCambiados = 0 AndAlso res.Recalculo.RenglonesVentaCambiados = 0 Then
                        res.Recalculo.DocumentosSoloEtiqueta = Math.Max(res.Renglones.Count, 1)
                    End If
                    res.AvisaHermana = d.EsHermana AndAlso renglonesProd.Count > 0
                    ' The sister-company follow-up runs only when applying, and only when the
                    ' supplier is a sister company and some line was recalculated.
                    If req.Aplicar AndAlso res.AvisaHermana Then HermanasCrucesPos.AlCorregirCostos(cn, tx, d.Id, renglonesProd)
                    If req.Aplicar Then
                        If cambiosCelda.Count > 0 Then
                            ' Inserts all cell changes in one statement by unnesting six parallel
                            ' arrays, one row per index.
                            Using add As New NpgsqlCommand("INSERT INTO inv_recalculos_costo_cambios (recalculo_id, articulo_id, tabla, " & _
                                "fila_id, campo, antes, despues) SELECT @r, v.a, v.t, v.f, v.c, v.an, v.de " & _
                                "FROM unnest(@a, @t, @f, @c, @an, @de) AS v(a, t, f, c, an, de)", cn, tx)
                                add.Parameters.AddWithValue("@r", res.RecalculoId)
                                add.Parameters.AddWithValue("@a", cambiosCelda.Select(Function(x) x.Articulo).ToArray())
                                add.Parameters.AddWithValue("@t", cambiosCelda.Select(Function(x) x.Tabla).ToArray())
                                add.Parameters.AddWithValue("@f", cambiosCelda.Select(Function(x) x.Fila).ToArray())
                                add.Parameters.AddWithValue("@c", cambiosCelda.Select(Function(x) x.Campo).ToArray())
                                add.Parameters.AddWithValue("@an", cambiosCelda.Select(Function(x) x.Antes).ToArray())
                                add.Parameters.AddWithValue("@de", cambiosCelda.Select(Function(x) x.Despues).ToArray())
                                add.ExecuteNonQuery()
                            End Using
                        End If
                        res.Recalculo.RecalculoId = res.RecalculoId
                        ' The trace is closed before commit, so the trace and the correction land
                        ' in the same commit.
                        RecalculoCostoPos.CerrarRastro(cn, tx, res.Recalculo)
                        tx.Commit()
                        res.Aplicado = True
                        res.Recalculo.Aplicado = True
                    Else
                        ' Undoes every write, including any authorization use and any released
                        ' payments. res keeps the computed figures for display.
                        tx.Rollback()
                    End If
                Catch
                    ' A failure during rollback is swallowed so the original exception is what
                    ' reaches the caller.
                    Try : tx.Rollback() : Catch : End Try
                    Throw
                End Try
            End Using
        End Using
        ' Logged only after a successful commit, outside the transaction.
        If res.Aplicado Then Bitacora.RegistrarBitacora("CORRECCION_COSTO_COMPRA", "inv_recalculos_costo", res.RecalculoId, "Compra " & res.Folio & ": total " & res.TotalAntes.ToString("N2") & " -> " & res.TotalDespues.ToString("N2") & ", saldo " & res.SaldoAntes.ToString("N2") & " -> " & res.SaldoDespues.ToString("N2") & "; " & res.Renglones.Count & " renglon(es); " & res.Recalculo.MovimientosCambiados & " movimiento(s) y " & res.Recalculo.RenglonesVentaCambiados & " renglon(es) de venta recalculados; utilidad " & res.Recalculo.CambioUtilidad.ToString("N2") & ". Motivo: " & motivo)
        Return res
    End Function

    ' El movimiento de inventario donde vive el costo a corregir. La cantidad se
    ' busca cruda o multiplicada por el factor segun como se guardo; lo marcado en
    ' usados deja que dos renglones iguales se reclamen cada uno su propia entrada.
    Private Function MovimientoDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, articuloId As Integer, naturaleza As String, cantidad As Decimal, usados As HashSet(Of Long)) As (MovimientoId As Long, Costo As Decimal)?
        Using b As New NpgsqlCommand("SELECT id, costo_unitario FROM inv_movimientos_inventario " & _
            "WHERE documento_id=@d AND articulo_id=@a AND naturaleza=@n AND abs(cantidad - @c) < 0.000001 ORDER BY id FOR UPDATE", cn, tx)
            b.Parameters.AddWithValue("@d", documentoId)
            b.Parameters.AddWithValue("@a", articuloId)
            b.Parameters.AddWithValue("@n", naturaleza)
            b.Parameters.AddWithValue("@c", cantidad)
            Using dr As NpgsqlDataReader = b.ExecuteReader()
                While dr.Read()
                    If usados.Add(dr.GetInt64(0)) Then Return (dr.GetInt64(0), dr.GetDecimal(1))
                End While
            End Using
        End Using
        Return Nothing
    End Function

End Module

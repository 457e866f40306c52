Imports Npgsql

''' <summary>
''' Calculos de impuestos y neto reutilizables. Centraliza la logica de las
''' casillas de impuesto del articulo (tasa porcentual, cuota fija, exento)
''' en un solo lugar.
''' </summary>
Public Module ImpuestosPos

    ''' <summary>Maximo de casillas de impuesto del articulo.</summary>
    Public Const MaxCasillasImpuesto As Integer = 5

    ''' <summary>Factor de un impuesto: tasa, cuota fija o exento.</summary>
    Public Const FactorTasa As String = "Tasa"
    ''' <summary>
    ''' These are compared with = against the tipo_factor text read from cat_impuestos.
    ''' LeerImpuestos turns a NULL tipo_factor into "Tasa".
    ''' </summary>
    Public Const FactorCuota As String = "Cuota"
    Public Const FactorExento As String = "Exento"

    ''' <summary>Decimales para redondear la base y el neto.</summary>
    Public Const DecimalesBase As Integer = 6
    ''' <summary>
    ''' The base keeps more decimals than the neto. Example: neto 116.0000 with IVA 0.16 gives base
    ''' 100.000000.
    ''' </summary>
    Public Const DecimalesNeto As Integer = 4

    ''' <summary>Una casilla de impuesto y su importe ya calculado.</summary>
    Public Class ImpuestoCasillaDTO
        Public Property ImpuestoId As Integer?
        Public Property Importe As Decimal
        Public Property Tasa As Decimal?
    End Class

    ''' <summary>Tipo y factor de un impuesto, leidos del catalogo.</summary>
    Public Class FilaImpuesto
        Public Tipo As String
        Public TipoFactor As String
        Public Valor As Decimal

        Public ReadOnly Property EsIva As Boolean
            Get
                Return String.Equals(Tipo, "IVA", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Factor de impuestos de un articulo. Separa tres niveles: otros
    ''' impuestos porcentuales (antes de IVA), cuotas fijas por unidad y la
    ''' tasa IVA.
    ''' </summary>
    Public Class FactorImpuestos
        ''' <summary>Tasa (no IVA) porcentual por unidad; ej. 0.08 para IEPS 8%.</summary>
        Public Property TasaOtros As Decimal
        ''' <summary>Cuota fija por unidad; ej. 0.50 de IEPS fijo por unidad.</summary>
        Public Property CuotaPorUnidad As Decimal
        ''' <summary>Tasa IVA por unidad; ej. 0.16 para 16%.</summary>
        Public Property TasaIva As Decimal

        ''' <summary>Sin impuestos: el factor devuelve el mismo valor en todo.</summary>
        Public ReadOnly Property SinImpuestos As Boolean
            Get
                ' With all three at zero, Neto, Base, NetoUnitario and BaseUnitaria return their
                ' input unchanged.
                Return TasaOtros = 0 AndAlso CuotaPorUnidad = 0 AndAlso TasaIva = 0
            End Get
        End Property

        ''' <summary>
        ''' Neto a partir de la base: aplica otros impuestos sobre la base,
        ''' suma la cuota fija y aplica la IVA.
        ''' </summary>
        Public Function Neto(ByVal base As Decimal, Optional ByVal cantidad As Decimal = 1) As Decimal
            ' The cuota is multiplied by cantidad, so base is the line total and IVA also applies
            ' to the cuota. Example: base 100, otros 0.08, cuota 0.50, cantidad 2, IVA 0.16 gives
            ' (108 + 1) * 1.16 = 126.44.
            Return ((base * (1D + TasaOtros)) + (CuotaPorUnidad * cantidad)) * (1D + TasaIva)
        End Function

        ''' <summary>
        ''' Base a partir del neto: retira la IVA, la cuota fija y los otros
        ''' impuestos.
        ''' </summary>
        Public Function Base(ByVal neto As Decimal, Optional ByVal cantidad As Decimal = 1) As Decimal
            ' This is the exact inverse of Neto. Example: 126.44 / 1.16 = 109, minus 1 = 108, /
            ' 1.08 = 100. With factors built by FactorDeFilas the rates come from ABS(tasa), so
            ' each divisor is at least 1. A neto smaller than the cuota gives a negative base.
            Return (((neto / (1D + TasaIva)) - (CuotaPorUnidad * cantidad)) / (1D + TasaOtros))
        End Function

        ''' <summary>
        ''' Neto unitario a partir de la base unitaria, redondeado a 4
        ''' decimales.
        ''' </summary>
        Public Function NetoUnitario(ByVal baseUnitaria As Decimal) As Decimal
            ' A zero base stays zero without picking up the cuota, matching the CASE in the SQL
            ' expressions.
            If SinImpuestos OrElse baseUnitaria = 0 Then Return baseUnitaria
            Return Math.Round(Neto(baseUnitaria, 1), 4)
        End Function

        ''' <summary>
        ''' Base unitaria a partir del neto unitario, redondeada a 6
        ''' decimales.
        ''' </summary>
        Public Function BaseUnitaria(ByVal netoUnitario As Decimal) As Decimal
            If SinImpuestos OrElse netoUnitario = 0 Then Return netoUnitario
            Return Math.Round(Base(netoUnitario, 1), 6)
        End Function
    End Class

    ''' <summary>
    ''' Factor de impuestos actual de un articulo, dentro de una conexion y
    ''' transaccion dadas.
    ''' </summary>
    Public Function FactorArticulo(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloId As Integer) As FactorImpuestos
        ' If the article does not exist, every slot stays Nothing and the factor comes back with
        ' no taxes.
        Dim ids(MaxCasillasImpuesto - 1) As Integer?
        Using cmd As New NpgsqlCommand("SELECT impuesto_id, impuesto2_id, impuesto3_id, impuesto4_id, impuesto5_id FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    For i = 0 To MaxCasillasImpuesto - 1
                        ' Column order maps impuesto_id to slot 0 through impuesto5_id to slot 4.
                        ids(i) = If(rd.IsDBNull(i), New Integer?(), rd.GetInt32(i))
                    Next
                End If
            End Using
        End Using
        Return FactorDe(cn, tx, ids)
    End Function

    ''' <summary>
    ''' Factor de impuestos de un articulo (sobrecarga con su propia
    ''' conexion, fuera de una transaccion).
    ''' </summary>
    Public Function FactorArticulo(ByVal articuloId As Integer) As FactorImpuestos
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return FactorArticulo(cn, Nothing, articuloId)
        End Using
    End Function

    ''' <summary>
    ''' Subconsulta SQL correlacionada con la suma de las tasas de los
    ''' impuestos del articulo que cumplen una condicion SQL sobre la fila
    ''' del impuesto (alias i).
    ''' </summary>
    Private Function SqlSumaImpuestos(ByVal aliasArticulo As String, ByVal condicion As String) As String
        Dim em = aliasArticulo
        ' NULL slots match nothing in the IN list. A tax id repeated in two slots is summed once
        ' here.
        Return "COALESCE((SELECT SUM(ABS(i.tasa)) FROM cat_impuestos i" &
               " WHERE i.id IN (" & em & ".impuesto_id," & em & ".impuesto2_id," & em & ".impuesto3_id," & em & ".impuesto4_id," & em & ".impuesto5_id)" &
               " AND " & condicion & "),0)"
    End Function

    ''' <summary>
    ''' CTE con la tasa de otros impuestos (antes de IVA), la cuota fija y
    ''' la tasa IVA de cada articulo, para usarse con SqlNetoConFactor.
    ''' </summary>
    Public Function SqlCteFactores(ByVal nombre As String) As String
        ' An Exento row matches none of the three filters, and RETENCION is left out of all of
        ' them. An article with no taxes still gets a row with zeros. The CTE is not filtered by
        ' company, so it holds one row per article in cat_articulos.
        Return nombre & " AS (SELECT fa.id articulo_id," &
               " COALESCE(SUM(ABS(fi.tasa)) FILTER (WHERE fi.tipo NOT IN ('IVA','RETENCION') AND COALESCE(fi.tipo_factor,'Tasa')='Tasa'),0) otros," &
               " COALESCE(SUM(ABS(fi.tasa)) FILTER (WHERE fi.tipo NOT IN ('IVA','RETENCION') AND fi.tipo_factor='Cuota'),0) cuota," &
               " COALESCE(SUM(ABS(fi.tasa)) FILTER (WHERE fi.tipo='IVA' AND COALESCE(fi.tipo_factor,'Tasa')='Tasa'),0) iva" &
               " FROM cat_articulos fa LEFT JOIN cat_impuestos fi ON fi.id IN (fa.impuesto_id,fa.impuesto2_id,fa.impuesto3_id,fa.impuesto4_id,fa.impuesto5_id)" &
               " GROUP BY fa.id)"
    End Function

    ''' <summary>
    ''' Neto a partir de la base, con el factor de la CTE de SqlCteFactores:
    ''' ((base*(1+otros)+cuota) * (1+iva)), redondeado a DecimalesNeto. Una
    ''' base cero queda cero, sin arrastrar la cuota.
    ''' </summary>
    Public Function SqlNetoConFactor(ByVal aliasFactor As String, ByVal expresionBase As String) As String
        Dim fa = aliasFactor
        ' expresionBase is written into the SQL twice. The cuota is added once, as in Neto with
        ' cantidad 1. The COALESCEs give a zero factor when the article has no CTE row. Example:
        ' base 100, otros 0.08, cuota 0.50, iva 0.16 gives (108 + 0.5) * 1.16 = 125.8600.
        Return "ROUND(((" & expresionBase & ") * (1 + COALESCE(" & fa & ".otros,0)) + CASE WHEN (" & expresionBase & ") = 0 THEN 0 ELSE COALESCE(" & fa & ".cuota,0) END) * (1 + COALESCE(" & fa & ".iva,0)), " & DecimalesNeto & ")"
    End Function

    ''' <summary>
    ''' Expresion SQL del neto de un importe base, con el factor calculado
    ''' con subconsultas sobre los impuestos del propio articulo:
    ''' ((base*(1+otros)+cuotas)*(1+iva)), redondeado a DecimalesNeto. Una
    ''' base cero queda cero, sin arrastrar la cuota.
    ''' </summary>
    Public Function SqlNetoDesdeBase(ByVal aliasArticulo As String, ByVal expresionBase As String) As String
        Dim sumO = SqlSumaImpuestos(aliasArticulo, "i.tipo NOT IN ('IVA','RETENCION') AND COALESCE(i.tipo_factor,'Tasa')='Tasa'")
        Dim sumC = SqlSumaImpuestos(aliasArticulo, "i.tipo NOT IN ('IVA','RETENCION') AND i.tipo_factor='Cuota'")
        Dim sumI = SqlSumaImpuestos(aliasArticulo, "i.tipo='IVA' AND COALESCE(i.tipo_factor,'Tasa')='Tasa'")
        ' Same formula as SqlNetoConFactor, but with three correlated subqueries per row instead
        ' of a join to the CTE.
        Return "ROUND(((" & expresionBase & ") * (1 + " & sumO & ") + CASE WHEN (" & expresionBase & ") = 0 THEN 0 ELSE " & sumC & " END) * (1 + " & sumI & "), " & DecimalesNeto & ")"
    End Function

    ''' <summary>Suma de los importes de las casillas cargadas.</summary>
    Public Function SumaImpuestos(ByVal casillas() As ImpuestoCasillaDTO) As Decimal
        Dim total As Decimal = 0D
        For Each c In casillas
            total += c.Importe
        Next
        Return total
    End Function

    ''' <summary>
    ''' Calcula el importe de cada impuesto de una linea. Si importeEsBase es
    ''' False el importe trae los impuestos incluidos y se extrae la base; en
    ''' importeNeto queda el importe sin impuestos. Los exentos no cuentan,
    ''' las cuotas se cobran completas por unidad (cantidad * valor) y la IVA
    ''' se calcula sobre la base mas los otros impuestos y las cuotas.
    ''' </summary>
    Public Function CalcularImpuestosLinea(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                           ByVal impuestoIds() As Integer?,
                                           ByVal importeBrutoConDescuento As Decimal,
                                           ByRef importeNeto As Decimal,
                                           Optional ByVal importeEsBase As Boolean = False,
                                           Optional ByVal cantidad As Decimal = 1D) As ImpuestoCasillaDTO()
        ' impuestoIds is indexed 0 to MaxCasillasImpuesto - 1, so it must have at least five
        ' entries.
        Return CalcularImpuestosLineaConFilas(LeerImpuestos(cn, tx, impuestoIds),
            impuestoIds, importeBrutoConDescuento, importeNeto, importeEsBase, cantidad)
    End Function

    ''' <summary>
    ''' Igual que CalcularImpuestosLinea, con las filas ya leidas
    ''' (LeerImpuestos), para calcular varias lineas sin releer el catalogo.
    ''' </summary>
    Public Function CalcularImpuestosLineaConFilas(ByVal filas() As FilaImpuesto,
                                                   ByVal impuestoIds() As Integer?,
                                                   ByVal importeBrutoConDescuento As Decimal,
                                                   ByRef importeNeto As Decimal,
                                                   Optional ByVal importeEsBase As Boolean = False,
                                                   Optional ByVal cantidad As Decimal = 1D) As ImpuestoCasillaDTO()
        Dim casillas(MaxCasillasImpuesto - 1) As ImpuestoCasillaDTO
        For i = 0 To MaxCasillasImpuesto - 1
            ' Every slot gets an object, even an empty one, so callers can index all five. Tasa
            ' stays Nothing where no catalog row was found.
            casillas(i) = New ImpuestoCasillaDTO With {.ImpuestoId = impuestoIds(i), .Importe = 0D}
            If filas(i) IsNot Nothing Then casillas(i).Tasa = filas(i).Valor
        Next
        Dim factor = FactorDeFilas(filas)
        ' With no taxes, the neto equals the input and every Importe is 0, whatever importeEsBase
        ' says.
        If factor.SinImpuestos Then
            importeNeto = importeBrutoConDescuento
            Return casillas
        End If
        ' Base: un importe que ya es base se toma tal cual; si no, se
        ' extraen los impuestos incluidos con el mismo factor del neto.
        Dim baseLinea = If(importeEsBase, importeBrutoConDescuento,
            factor.Base(importeBrutoConDescuento, cantidad))
        ' This holds the percentage taxes on the base plus the cuotas for the whole quantity, left
        ' unrounded. Example: base 100, otros 0.08, cuota 0.50, cantidad 2 gives 8 + 1 = 9, so IVA
        ' 0.16 applies to 109, giving 17.44.
        Dim cuotasLote As Decimal = baseLinea * factor.TasaOtros + factor.CuotaPorUnidad * cantidad
        ' Otros porcentuales y cuotas sobre la base; la IVA sobre la base
        ' mas los otros impuestos y las cuotas.
        For i = 0 To MaxCasillasImpuesto - 1
            Dim f = filas(i)
            If f Is Nothing OrElse f.EsIva OrElse f.TipoFactor = FactorExento OrElse String.Equals(f.Tipo, "RETENCION", StringComparison.OrdinalIgnoreCase) Then Continue For
            casillas(i).Importe = Math.Round(If(f.TipoFactor = FactorCuota,
                f.Valor * cantidad, baseLinea * f.Valor), DecimalesNeto)
        Next
        For i = 0 To MaxCasillasImpuesto - 1
            Dim f = filas(i)
            ' Only IVA slots with factor Tasa get an amount. IVA slots with any other factor keep
            ' Importe 0.
            If f Is Nothing OrElse Not f.EsIva OrElse f.TipoFactor <> FactorTasa Then Continue For
            casillas(i).Importe = Math.Round((baseLinea + cuotasLote) * f.Valor, DecimalesNeto)
        Next
        ' Subtracting the rounded slot amounts makes the neto plus the slots add up exactly to the
        ' gross amount. Example: 126.44 - (8 + 1 + 17.44) = 100.
        importeNeto = If(importeEsBase, importeBrutoConDescuento,
            importeBrutoConDescuento - SumaImpuestos(casillas))
        Return casillas
    End Function

    ''' <summary>Filas del catalogo para cada casilla de impuesto.</summary>
    Private Function LeerImpuestos(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                   ByVal impuestoIds() As Integer?) As FilaImpuesto()
        Dim filas(MaxCasillasImpuesto - 1) As FilaImpuesto
        ' Empty slots and repeated ids are dropped, so the catalog is read with a single query.
        Dim ids() As Integer = impuestoIds.Where(Function(x As Integer?) x.HasValue).Select(Function(x As Integer?) x.Value).Distinct().ToArray()
        If ids.Length = 0 Then Return filas
        Dim cache As New Dictionary(Of Integer, FilaImpuesto)
        ' Lookup is by id only, with no activo or company filter. ABS makes a stored negative rate
        ' positive.
        Using cmdI As New NpgsqlCommand("SELECT id, tipo, COALESCE(tipo_factor,'Tasa'), ABS(tasa) FROM cat_impuestos WHERE id = ANY(@ids)", cn)
            cmdI.Transaction = tx
            cmdI.Parameters.AddWithValue("@ids", ids)
            Using rd = cmdI.ExecuteReader()
                While rd.Read()
                    cache(rd.GetInt32(0)) = New FilaImpuesto With {.Tipo = rd.GetString(1), .TipoFactor = rd.GetString(2), .Valor = rd.GetDecimal(3)}
                End While
            End Using
        End Using
        For i = 0 To MaxCasillasImpuesto - 1
            ' An id with no catalog row leaves its slot Nothing, and that slot is treated as
            ' having no tax.
            If impuestoIds(i).HasValue AndAlso cache.ContainsKey(impuestoIds(i).Value) AndAlso Array.IndexOf(impuestoIds, impuestoIds(i)) = i Then filas(i) = cache(impuestoIds(i).Value)
        Next
        Return filas
    End Function

    ''' <summary>Acumula las filas en un factor; omite exentos y retenciones.</summary>
    Private Function FactorDeFilas(ByVal filas As IEnumerable(Of FilaImpuesto)) As FactorImpuestos
        Dim factor As New FactorImpuestos
        For Each f In filas
            If f Is Nothing OrElse f.TipoFactor = FactorExento OrElse String.Equals(f.Tipo, "RETENCION", StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Cuota is checked before IVA, so an IVA with factor Cuota is added to CuotaPorUnidad.
            If f.TipoFactor = FactorCuota Then
                factor.CuotaPorUnidad += f.Valor
            ElseIf f.EsIva Then
                factor.TasaIva += f.Valor
            Else
                factor.TasaOtros += f.Valor
            End If
        Next
        Return factor
    End Function

    ''' <summary>Factor de impuestos a partir de los ids de las casillas.</summary>
    Public Function FactorDe(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                             ByVal impuestoIds() As Integer?) As FactorImpuestos
        Return FactorDeFilas(LeerImpuestos(cn, tx, impuestoIds))
    End Function
End Module

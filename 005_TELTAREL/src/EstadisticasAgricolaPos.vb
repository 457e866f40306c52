Public Module EstadisticasAgricolaPos

    Public Const PermisoEstadisticasAgricola As String = "agrEstadisticas"

    ''' <summary>
    ''' Ejecuta una consulta de series (etiqueta, valor) que filtra siempre por la
    ''' empresa activa.
    ''' </summary>
    Private Function Lista(sql As String, ParamArray pars() As (String, Object)) As List(Of Barra)
        ' Extra parameters arrive as (name, value) tuples. Column 0 becomes the label (null gives
        ' ""), column 1 becomes Valor (null gives 0), and columns 2 and 3 are read only when the
        ' query returns them, otherwise they stay 0. For example, Superficie returns three
        ' columns, so its Valor3 is always 0.
        Dim l As New List(Of Barra)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                For Each p In pars
                    ' A Nothing value is sent as DBNull so the SQL test "@x::int IS NULL" turns
                    ' the filter off. The casts in the queries give the server a type for that
                    ' null parameter.
                    cmd.Parameters.AddWithValue(p.Item1, If(p.Item2, DBNull.Value))
                Next
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' Convert.ToDecimal accepts whichever numeric type the server returns,
                        ' such as bigint from count or numeric from sum.
                        l.Add(New Barra() With {
                              .Etiqueta = If(rd.IsDBNull(0), "", rd.GetValue(0).ToString()),
                              .Valor = If(rd.IsDBNull(1), 0D, Convert.ToDecimal(rd.GetValue(1))),
                              .Valor2 = If(rd.FieldCount > 2 AndAlso Not rd.IsDBNull(2), Convert.ToDecimal(rd.GetValue(2)), 0D),
                              .Valor3 = If(rd.FieldCount > 3 AndAlso Not rd.IsDBNull(3), Convert.ToDecimal(rd.GetValue(3)), 0D)
                        })
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>Unidades productivas raíz (ranchos) para acotar las estadísticas.</summary>
    Public Function Ranchos() As List(Of Opcion)
        ' Lists only root units (padre_id IS NULL) of the active company, sorted by name. Their
        ' ids are what the rancho arguments of the other functions expect.
        Dim l As New List(Of Opcion)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("SELECT id, nombre FROM agr_unidades_productivas WHERE empresa_id=@empresa AND padre_id IS NULL ORDER BY nombre", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        l.Add(New Opcion() With {.Id = rd.GetInt32(0), .Nombre = rd.GetString(1)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>Superficie plantada por producto (hectáreas; codigos = renglones).</summary>
    Public Function Superficie(rancho As Integer?) As List(Of Barra)
        ' Sums the area of active cycles with positive area per product. Valor is the hectares and
        ' Valor2 is the number of cycles. Two cycles of the same product with 3.5 and 1.5 ha give
        ' one bar of 5.0 with Valor2 = 2. A cycle in a sub-unit counts for its parent rancho. A
        ' cycle with no unit has a null s.id, so it drops out whenever a rancho is given. Bars are
        ' sorted largest area first, then by name.
        Return Lista("SELECT COALESCE(a.nombre_corto, a.descripcion, '(sin producto)') AS producto, sum(c.superficie_ha) AS ha, count(*) AS codigos
FROM agr_ciclos_cultivo c
LEFT JOIN agr_unidades_productivas s ON s.id = c.unidad_productiva_id
LEFT JOIN cat_articulos a ON a.id = c.articulo_id
WHERE c.empresa_id = @empresa AND c.activo AND c.superficie_ha > 0
  AND (@rancho::int IS NULL OR COALESCE(s.padre_id, s.id) = @rancho::int)
GROUP BY 1 ORDER BY 2 DESC, 1",
            ("@rancho", If(rancho.HasValue, CType(rancho.Value, Object), Nothing)))
    End Function

    ''' <summary>Cosecha por mes: cajas propias vs compradas, más el peso.</summary>
    Public Function CosechaPorMes(rancho As Integer?, desde As Date, hasta As Date) As List(Of Barra)
        ' Groups lots by the month of their date. Valor holds boxes of type COSECHA, Valor2 holds
        ' boxes of every other type, and Valor3 holds the server function agr_libras applied to
        ' each lot's net weight and unit. The rancho comes from the cycle's unit, or from the
        ' lot's own unit when the lot has no cycle. Months without lots do not appear. BETWEEN
        ' includes both ends, and the dates are sent exactly as received.
        Return Lista("SELECT to_char(l.fecha, 'YYYY-MM') AS mes, COALESCE(sum(l.cajas) FILTER (WHERE l.tipo = 'COSECHA'), 0) AS propia,
       COALESCE(sum(l.cajas) FILTER (WHERE l.tipo <> 'COSECHA'), 0) AS comprada, sum(agr_libras(l.peso_neto, l.unidad)) AS peso
FROM agr_lotes l
LEFT JOIN agr_ciclos_cultivo c ON c.id = l.ciclo_id
LEFT JOIN agr_unidades_productivas s ON s.id = COALESCE(c.unidad_productiva_id, l.unidad_productiva_id)
WHERE l.empresa_id = @empresa AND l.fecha BETWEEN @desde AND @hasta
  AND (@rancho::int IS NULL OR COALESCE(s.padre_id, s.id) = @rancho::int)
GROUP BY 1 ORDER BY 1",
            ("@rancho", If(rancho.HasValue, CType(rancho.Value, Object), Nothing)),
            ("@desde", desde), ("@hasta", hasta))
    End Function

    ''' <summary>Remitido contra liquidado por mes.</summary>
    Public Function RemitidoContraLiquidado(desde As Date, hasta As Date) As List(Of Barra)
        ' Each CTE totals one month series. The FULL JOIN keeps months that have only remissions
        ' or only settlements, and the missing side becomes 0. Settled amounts are dated by their
        ' remission's date, so both series share the same month key. Valor is the amount sent,
        ' Valor2 is the amount settled, and there is no rancho filter.
        Return Lista("WITH r AS (SELECT to_char(fecha, 'YYYY-MM') AS mes, sum(total) AS remitido FROM agr_remisiones
                    WHERE empresa_id = @empresa AND fecha BETWEEN @desde AND @hasta GROUP BY 1),
     q AS (SELECT to_char(m.fecha, 'YYYY-MM') AS mes, sum(l.venta_reportada) AS liquidado FROM agr_liquidaciones l JOIN agr_remisiones m ON m.id = l.remision_id
                    WHERE m.empresa_id = @empresa AND m.fecha BETWEEN @desde AND @hasta GROUP BY 1)
SELECT COALESCE(r.mes, q.mes), COALESCE(r.remitido, 0), COALESCE(q.liquidado, 0) FROM r FULL JOIN q ON q.mes = r.mes ORDER BY 1",
            ("@desde", desde), ("@hasta", hasta))
    End Function

    ''' <summary>Una fila por mes con lo vendido (cajas) y cuánto de eso se mermó:
    ''' cajas, porcentaje, kilos, precio promedio y el monto perdido.</summary>
    Public Function MermaPorMes(desde As Date, hasta As Date) As List(Of FilaMerma)
        ' Only details of settlements with status LIQUIDADA count, grouped by remission month.
        ' Merma kilos come from the number before "LB" in the unit text: 10 boxes of "CAJA 25 LB"
        ' give 10 × 25 × 0.45359237 = 113.40 kg, and units without LB add 0. The average price is
        ' total sale over non-merma boxes. NULLIF turns a zero divisor into 0 instead of an error.
        ' The last two columns count distinct remissions and those with at least one merma detail.
        Dim l As New List(Of FilaMerma)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT to_char(m.fecha, 'YYYY-MM') AS mes, sum(d.cajas), COALESCE(sum(d.cajas) FILTER (WHERE d.merma), 0),
       COALESCE(round(sum(d.cajas * COALESCE(substring(d.unidad from '(\d+(?:\.\d+)?)\s*LB')::numeric, 0) * 0.45359237) FILTER (WHERE d.merma), 2), 0),
       COALESCE(round(sum(d.total) / NULLIF(sum(d.cajas) FILTER (WHERE NOT d.merma), 0), 4), 0),
       count(DISTINCT m.id)::int, count(DISTINCT m.id) FILTER (WHERE d.merma)::int
FROM agr_liquidaciones_det d JOIN agr_liquidaciones q ON q.id = d.liquidacion_id JOIN agr_remisiones m ON m.id = q.remision_id
WHERE m.empresa_id = @empresa AND q.estatus = 'LIQUIDADA' AND m.fecha BETWEEN @desde AND @hasta
GROUP BY 1 ORDER BY 1", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                ' Only the date part is sent, so a time of day on either argument does not move
                ' the range edges.
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim f As New FilaMerma() With {
                            .Mes = rd.GetString(0),
                            .Cajas = rd.GetDecimal(1),
                            .CajasMerma = rd.GetDecimal(2),
                            .KilosMerma = rd.GetDecimal(3),
                            .PrecioPromedio = rd.GetDecimal(4),
                            .Remisiones = rd.GetInt32(5),
                            .RemisionesConMerma = rd.GetInt32(6)}
                        ' With 200 boxes of which 15 are merma, the result is 15 × 100 / 200 =
                        ' 7.5. A month with zero boxes reports 0 rather than dividing.
                        f.PorcentajeMerma = If(f.Cajas > 0, Math.Round(f.CajasMerma * 100 / f.Cajas, 1), 0D)
                        ' The lost sale prices merma boxes at the average of the sold boxes: 15 ×
                        ' 120.5 gives 1807.50.
                        f.VentaPerdida = Math.Round(f.CajasMerma * f.PrecioPromedio, 2)
                        l.Add(f)
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>Costo por rancho: trabajo por rancho (destajos), gasto por
    ''' rancho (cuentas por lote) y cajas cosechadas.</summary>
    Public Class CostoRanchos
        ''' <summary>
        ''' CostoPorRancho fills Ranchos. GastosConImporte and GastosRenglones count all of the
        ''' company's cycle expense rows, with no date range applied.
        ''' </summary>
        Public Property Ranchos As New List(Of FilaCostoRancho)
        Public Property GastosConImporte As Integer
        Public Property GastosRenglones As Integer
        ''' <summary>
        ''' Stays "RANCHO" unless agr_configuracion holds a non-null costo_arriba for the company.
        ''' </summary>
        Public Property CostoArriba As String = "RANCHO"
    End Class

    ''' <summary>Por cada rancho: jornal y destajo (obra directa desglosada),
    ''' gasto en insumos/servicios (las cuentas por lote) y las cajas cosechadas.</summary>
    Public Function CostoPorRancho(desde As Date, hasta As Date) As CostoRanchos
        Dim r As New CostoRanchos
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Reads the configuration first, on the same connection that the two later queries
            ' reuse.
            Using ccfg As New Npgsql.NpgsqlCommand("SELECT costo_arriba FROM agr_configuracion WHERE empresa_id = @e", cn)
                ccfg.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                Dim v = ccfg.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then r.CostoArriba = CStr(v)
            End Using
            ' Ranchos are matched by name, not by id. Labor rows keep the text before the first "
            ' - ", trimmed and uppercased, so "el sauz - lote 3" becomes "EL SAUZ". Units map to
            ' the uppercased name of their parent, or their own name. Labor with labor JORNAL is
            ' day wage and everything else is piecework, and rows flagged atipico or with a blank
            ' rancho are left out. Expense rows with no date count as inside the period. The FULL
            ' JOINs keep a rancho found in any single source.
            Using cmd As New Npgsql.NpgsqlCommand(
                "WITH mo AS (SELECT upper(trim(split_part(rancho, ' - ', 1))) AS r,
                   COALESCE(sum(importe) FILTER (WHERE labor = 'JORNAL'), 0) AS jornal, COALESCE(sum(importe) FILTER (WHERE labor <> 'JORNAL'), 0) AS destajo
            FROM agr_destajos WHERE empresa_id = @empresa AND NOT atipico AND fecha BETWEEN @desde AND @hasta AND COALESCE(rancho, '') <> '' GROUP BY 1),
     un AS (SELECT s.id, upper(COALESCE(p.nombre, s.nombre)) AS r FROM agr_unidades_productivas s LEFT JOIN agr_unidades_productivas p ON p.id = s.padre_id WHERE s.empresa_id = @empresa),
     ca AS (SELECT un.r, sum(l.cajas) AS cajas FROM agr_lotes l JOIN agr_ciclos_cultivo c ON c.id = l.ciclo_id JOIN un ON un.id = c.unidad_productiva_id
            WHERE l.empresa_id = @empresa AND l.tipo = 'COSECHA' AND l.fecha BETWEEN @desde AND @hasta GROUP BY 1),
     ga AS (SELECT un.r, sum(g.acumulado) AS gasto FROM agr_gastos_ciclo g JOIN agr_ciclos_cultivo c ON c.id = g.ciclo_id JOIN un ON un.id = c.unidad_productiva_id
            WHERE g.empresa_id = @empresa AND COALESCE(g.fecha, @desde) BETWEEN @desde AND @hasta GROUP BY 1)
SELECT COALESCE(mo.r, ca.r, ga.r), COALESCE(mo.jornal, 0), COALESCE(mo.destajo, 0), COALESCE(ga.gasto, 0), COALESCE(ca.cajas, 0)
FROM mo FULL JOIN ca ON ca.r = mo.r FULL JOIN ga ON ga.r = COALESCE(mo.r, ca.r)
ORDER BY 5 DESC, 1", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                cmd.Parameters.AddWithValue("@desde", desde)
                cmd.Parameters.AddWithValue("@hasta", hasta)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Ranchos.Add(New FilaCostoRancho With {
                                      .Rancho = rd.GetString(0), .Jornal = rd.GetDecimal(1),
                                      .Destajo = rd.GetDecimal(2), .Gasto = rd.GetDecimal(3),
                                      .Cajas = rd.GetDecimal(4)})
                    End While
                End Using
            End Using
            ' Cuentas por lote: cuántas traen importe contra cuántas hay.
            Using cmdG As New Npgsql.NpgsqlCommand(
                "SELECT count(*) FILTER (WHERE acumulado <> 0), count(*) FROM agr_gastos_ciclo WHERE empresa_id = @empresa", cn)
                cmdG.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using rdg = cmdG.ExecuteReader()
                    If rdg.Read() Then
                        ' count returns bigint, so both values go through Convert.ToInt32.
                        r.GastosConImporte = Convert.ToInt32(rdg.GetValue(0))
                        r.GastosRenglones = Convert.ToInt32(rdg.GetValue(1))
                    End If
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Tabla por código: una fila por ciclo con su rancho, lo que lleva
    ''' de hectáreas, las cajas cosechadas, el peso y el gasto. Un ciclo cuenta si
    ''' se sembró antes del fin del periodo y sigue activo o cerró después de su
    ''' inicio.</summary>
    Public Function PorCodigo(rancho As Integer?, desde As Date, hasta As Date) As List(Of FilaCodigo)
        ' Only the choice of cycles depends on the period. The lo and ga CTEs total harvest boxes,
        ' raw net weight and expenses over each cycle's whole life. A cycle with no sowing date
        ' counts as sown. Active cycles qualify whatever their close date, while a closed cycle
        ' needs a close date on or after desde. The newest sowings come first and missing dates
        ' come last.
        Dim l As New List(Of FilaCodigo)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(
                "WITH lo AS (SELECT ciclo_id, sum(cajas) AS cajas, sum(peso_neto) AS peso FROM agr_lotes WHERE empresa_id = @empresa AND tipo = 'COSECHA' GROUP BY ciclo_id),
     ga AS (SELECT ciclo_id, sum(acumulado) AS gasto FROM agr_gastos_ciclo WHERE empresa_id = @empresa GROUP BY ciclo_id)
SELECT c.codigo, COALESCE(a.nombre_corto, a.descripcion, '(sin producto)'), COALESCE(r.nombre, s.nombre, ''), COALESCE(c.superficie_ha, 0),
       COALESCE(lo.cajas, 0), COALESCE(lo.peso, 0), COALESCE(ga.gasto, 0), c.activo, c.fecha_siembra
FROM agr_ciclos_cultivo c
LEFT JOIN agr_unidades_productivas s ON s.id = c.unidad_productiva_id
LEFT JOIN agr_unidades_productivas r ON r.id = s.padre_id
LEFT JOIN cat_articulos a ON a.id = c.articulo_id
LEFT JOIN lo ON lo.ciclo_id = c.id LEFT JOIN ga ON ga.ciclo_id = c.id
WHERE c.empresa_id = @empresa
  AND (@rancho::int IS NULL OR COALESCE(s.padre_id, s.id) = @rancho::int)
  AND COALESCE(c.fecha_siembra, @desde) <= @hasta AND (c.activo OR COALESCE(c.fecha_cierre, @hasta) >= @desde)
ORDER BY c.fecha_siembra DESC NULLS LAST, c.codigo", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                ' This query sends DBNull directly, which has the same effect as Lista's
                ' conversion of Nothing.
                cmd.Parameters.AddWithValue("@rancho", If(rancho.HasValue, CType(rancho.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@desde", desde)
                cmd.Parameters.AddWithValue("@hasta", hasta)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' Numeric columns go through Convert.ToDecimal because COALESCE over sums
                        ' may come back as different numeric types. A null sowing date becomes
                        ' Nothing.
                        l.Add(New FilaCodigo With {
                              .Codigo = rd.GetString(0), .Producto = rd.GetString(1),
                              .Rancho = rd.GetString(2), .Hectareas = Convert.ToDecimal(rd.GetValue(3)),
                              .Cajas = Convert.ToDecimal(rd.GetValue(4)), .PesoNeto = Convert.ToDecimal(rd.GetValue(5)),
                              .Gasto = Convert.ToDecimal(rd.GetValue(6)), .Activo = rd.GetBoolean(7),
                              .Siembra = If(rd.IsDBNull(8), CType(Nothing, Date?), rd.GetDateTime(8))})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>Gasto acumulado por código (ciclo), los más costosos.</summary>
    Public Function GastoPorCodigo(rancho As Integer?, soloActivos As Boolean) As List(Of Barra)
        ' Labels join the code and product name. Rows group on that text, so cycles sharing code
        ' and product merge, and their area is the largest of them. With soloActivos False the
        ' test "IS NOT TRUE" lets every cycle through. Codes whose expenses net to zero are
        ' dropped, and only the 20 highest totals return. Valor is the expense and Valor2 is the
        ' hectares.
        Return Lista("SELECT c.codigo || ' ' || COALESCE(a.nombre_corto, a.descripcion, '') AS codigo, sum(g.acumulado) AS gasto, max(c.superficie_ha) AS ha
FROM agr_gastos_ciclo g
JOIN agr_ciclos_cultivo c ON c.id = g.ciclo_id
LEFT JOIN agr_unidades_productivas s ON s.id = c.unidad_productiva_id
LEFT JOIN cat_articulos a ON a.id = c.articulo_id
WHERE c.empresa_id = @empresa AND (@activos::boolean IS NOT TRUE OR c.activo)
  AND (@rancho::int IS NULL OR COALESCE(s.padre_id, s.id) = @rancho::int)
GROUP BY 1 HAVING sum(g.acumulado) <> 0 ORDER BY 2 DESC LIMIT 20",
            ("@rancho", If(rancho.HasValue, CType(rancho.Value, Object), Nothing)),
            ("@activos", soloActivos))
    End Function

    ''' <summary>
    ''' A generic chart point. What Valor, Valor2 and Valor3 hold depends on the query that filled
    ''' it.
    ''' </summary>
    Public Class Barra
        Public Property Etiqueta As String = ""
        ''' <summary>Valor principal.</summary>
        Public Property Valor As Decimal
        ''' <summary>Serie secundaria (p. ej. cajas compradas).</summary>
        Public Property Valor2 As Decimal
        ''' <summary>Serie terciaria (p. ej. peso).</summary>
        Public Property Valor3 As Decimal
    End Class

    ''' <summary>
    ''' An id and name pair for a rancho selector, filled by Ranchos.
    ''' </summary>
    Public Class Opcion
        Public Property Id As Integer
        Public Property Nombre As String = ""
    End Class

    ''' <summary>
    ''' Every field except PorcentajeMerma and VentaPerdida is read straight from the query. Those
    ''' two are computed in MermaPorMes after the row is read.
    ''' </summary>
    Public Class FilaMerma
        Public Property Mes As String = ""
        Public Property Cajas As Decimal
        Public Property CajasMerma As Decimal
        Public Property PorcentajeMerma As Decimal
        Public Property KilosMerma As Decimal
        Public Property PrecioPromedio As Decimal
        Public Property VentaPerdida As Decimal
        Public Property Remisiones As Integer
        Public Property RemisionesConMerma As Integer
    End Class

    Public Class FilaCostoRancho
        ''' <summary>
        ''' Holds the uppercased name that CostoPorRancho uses as its join key, not a unit id.
        ''' </summary>
        Public Property Rancho As String = ""
        Public Property Jornal As Decimal
        Public Property Destajo As Decimal
        Public Property Gasto As Decimal
        Public Property Cajas As Decimal
    End Class

    ''' <summary>Fila de la tabla "costos por código": un ciclo, su rancho, sus
    ''' hectáreas, lo que produjo y lo que costó.</summary>
    Public Class FilaCodigo
        Public Property Codigo As String = ""
        Public Property Producto As String = ""
        Public Property Rancho As String = ""
        ''' <summary>
        ''' Zero when the cycle has no area recorded. Cajas and Gasto are cycle totals, not period
        ''' totals.
        ''' </summary>
        Public Property Hectareas As Decimal
        Public Property Cajas As Decimal
        Public Property PesoNeto As Decimal
        Public Property Gasto As Decimal
        Public Property Activo As Boolean
        ''' <summary>
        ''' Nothing when the cycle has no sowing date.
        ''' </summary>
        Public Property Siembra As Date?
    End Class

End Module

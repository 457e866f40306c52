''' <summary>
''' LOGICA PURA (sin UI, sin base) de la consulta "Ventas por articulo": la fila de
''' la pantalla es el DETALLE de cada renglon de venta, y la sumarizacion
''' (por articulo o por producto+unidad) y los TOTALES se calculan aca,
''' desde los datos ya traidos - asi hay un solo SQL y cambiar la
''' agrupacion o sumar es reagrupar la vista sin volver a la base.
''' </summary>
Public Module VentasPorArticuloDefinicion

    ''' <summary>
    ''' Filtros de la barra: (nombre del control, label visible). Coinciden con las
    ''' columnas del resultSet siguiendo la convencion de la barra (spFiltro_xxx).
    ''' Para agregar uno: sumar aca la tupla y agregar el WHERE "(@spFiltro_xxx='' or
    ''' xxx.xxx=@spFiltro_xxx)" a la CTE base del SQL. Un _Click nuevo no hace falta:
    ''' el Handles ya cubre los controles asi nombrados y la vista arma el SP solo.
    ''' </summary>
    Public ReadOnly Filtros As (nombre As String, label As String)() = {
            ("sucursal", "Sucursal"),
            ("caja", "Caja"),
            ("usuario", "Lo vendio"),
            ("cliente", "Cliente"),
            ("linea", "Linea"),
            ("tipo", "Tipo")
        }

    ''' <summary>
    ''' Filtrado en memoria por texto (sin tocar la base). Cada entrada es una
    ''' columna con su valor elegido; se arma una vista del DataView ya traido con
    ''' el mismo mecanismo de la barra para todos (convencion: el nombre del filtro
    ''' coincide con la columna del resultSet - columna = valor). Asi filtrar por
    ''' linea/tipo/usuario no depende de tocar la base: se aplica sobre los datos
    ''' ya traidos y se reagrupa de nuevo.
    ''' </summary>
    Public Function Filtrar(dt As DataTable,
                            filtros As IDictionary(Of String, String)) As DataView
        Dim condiciones As New List(Of String)
        If filtros IsNot Nothing Then
            For Each kv In filtros
                Dim valor As String = If(kv.Value, "").Trim()
                ' Blank values and keys that are not columns of the table are skipped, so a filter
                ' without a matching column has no effect.
                If valor = "" OrElse Not dt.Columns.Contains(kv.Key) Then Continue For
                ' Every column is compared as text, so numeric columns also match the typed value.
                ' Single quotes are doubled so the value stays inside the RowFilter literal.
                condiciones.Add($"CONVERT([{kv.Key}], 'System.String') = '{valor.Replace("'", "''")}'")
            Next
        End If
        ' With no usable filters the joined condition is empty, and an empty RowFilter shows every
        ' row.
        Return New DataView(dt) With {.RowFilter = String.Join(" AND ", condiciones)}
    End Function

    Private Function Dec(r As DataRowView, columna As String) As Decimal
        ' A missing column and a null value both count as 0, so the sums accept tables that lack
        ' some amount columns.
        If Not r.DataView.Table.Columns.Contains(columna) Then Return 0D
        Dim v = r(columna)
        Return If(v Is Nothing OrElse IsDBNull(v), 0D, Convert.ToDecimal(v))
    End Function

    Private Function CostoNeto(r As DataRowView, cantidad As String, costoUnitario As String) As Decimal
        ' A grouped table no longer carries costo_neto, so its cost is rebuilt from the per-unit
        ' cost and the quantity.
        If r.DataView.Table.Columns.Contains("costo_neto") Then Return Dec(r, "costo_neto")
        Return Dec(r, costoUnitario) * Dec(r, cantidad)
    End Function

    Private Function Txt(r As DataRowView, columna As String) As String
        If Not r.DataView.Table.Columns.Contains(columna) Then Return ""
        Dim v = r(columna)
        ' Values are trimmed, so units and keys that differ only by padding group together.
        Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v).Trim())
    End Function

    ''' <summary>
    ''' Tabla de EQUIVALENCIAS de unidades, para el campo "Toneladas": columna de
    ''' contexto que NO se suma, se muestra a la par (igual que la unidad secundaria).
    ''' Una sola unidad Real por fila.
    ''' </summary>
    ''' <remarks>
    ''' Calibrar cuando se agregue un producto en toneladas: sumar una tupla
    ''' (unidadReal, unidadTon, factor) - cantidad_tn = cantidad_real / factor -
    ''' (ej. ("Kg", "Tn", 1000) - 30 Kg = 0,030 Tn; un "bolson" de 25 Kg serian
    ''' 0,025 Tn). Solo convierte cuando cantidad Y unidad van juntas en la
    ''' fila: un renglon con solo precio (sin cantidad) no se equivale.
    ''' </remarks>
    Public ReadOnly Equivalencias As (unidadReal As String,
                                      unidadEquivalente As String,
                                      factor As Decimal)() = {
            ("Kg", "Tn", 1000D)
        }

    ''' <summary>Cantidad real + su equivalente si corresponde (Nothing si no hay).</summary>
    Public Function Equivalente(cantidadReal As Decimal,
                                unidadReal As String) As (cantidad As Decimal, unidad As String)?
        For Each eq In Equivalencias
            If String.Equals(eq.unidadReal, unidadReal, StringComparison.OrdinalIgnoreCase) Then
                ' Rounded to 6 places. Example: 30 Kg / 1000 = 0.030000 Tn. The unit is matched
                ' ignoring case and the first matching entry wins.
                Return (Math.Round(cantidadReal / eq.factor, 6), eq.unidadEquivalente)
            End If
        Next
        ' Nothing means the unit has no equivalence, and callers then leave tonnes empty.
        Return Nothing
    End Function

    ''' <summary>Agrega la columna "toneladas" (equivalente derivado) + el total
    ''' agregado de la misma manera cuando exista - no toca el SQL.</summary>
    Public Sub AgregarEquivalencias(dt As DataTable)
        ' The method returns early when the column already exists, so calling it twice does not
        ' add or recompute the column.
        If dt Is Nothing OrElse Not dt.Columns.Contains("cantidad_real") OrElse dt.Columns.Contains("toneladas") Then Return
        dt.Columns.Add("toneladas", GetType(Decimal))
        For Each row As DataRow In dt.Rows
            ' A line with no real quantity keeps tonnes null.
            If IsDBNull(row("cantidad_real")) Then Continue For
            Dim eq = Equivalente(Convert.ToDecimal(row("cantidad_real")), Convert.ToString(row("unidad_real")))
            If eq.HasValue Then row("toneladas") = eq.Value.cantidad
        Next
    End Sub

    ''' <summary>
    ''' Agrupa por articulo (key: codigo; con juntarPresentaciones = True,
    ''' producto+unidad real) sumando cada renglon de la vista. Uso
    ''' tipico: la busqueda por descripcion arma renglones por presentacion (codigo
    ''' distinto, mismo producto) y se sumariza por producto en vez de por codigo.
    ''' cantidad_real/precio_real mantienen la unidad REAL (varias unidades
    ''' reales => cantidad Nothing y unidad_real "(varias)").
    ''' renglones guarda cuantos items de la venta componen cada fila.
    '''
    ''' ⚠ EL ORDEN DE LAS COLUMNAS LO DECIDE ESTA FUNCION (codigo, descripcion,
    ''' linea, unidades, renglones, importes, porcentajes) y la vista la RESPETA:
    ''' poner las columnas sumarizadas arriba del detalle en la pantalla NO mueve
    ''' nada - el orden "codigo lindo" se define aca nomas (en la galeria "Orden
    ''' de columnas" de la vista solo se decide mostrar/ocultar). El detalle, en
    ''' cambio, le da la base por defecto (DefColDetalle).
    ''' </summary>
    Public Function AgruparPorArticulo(vista As DataView, Optional juntarPresentaciones As Boolean = False) As DataTable
        Dim salida As New DataTable
        ' orden "numerico" de fabrica: primero las cantidades/importes y al final
        ' la utilidad y su margen.
        Dim colsTxt() As String = {"codigo", "descripcion", "linea", "unidad_real", "unidad_secundaria"}
        For Each c In colsTxt : salida.Columns.Add(c, GetType(String)) : Next
        ' renglones: cuantos items de la venta componen cada fila sumarizada (en
        ' modo presentaciones, cuantos Kg+cuantos bultos... se juntaron juntos).
        salida.Columns.Add("renglones", GetType(Integer))
        Dim colsNum() As String = {"cantidad_real", "toneladas", "precio_real", "costo_real",
            "cantidad_secundaria", "precio_secundaria", "costo_secundaria",
            "importe_base", "total_linea", "costo_total", "costo_neto",
            "utilidad", "margen_pct", "pct_venta", "pct_utilidad"}
        For Each c In colsNum : salida.Columns.Add(c, GetType(Decimal)) : Next

        Dim index As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        Dim totalTotal As Decimal = 0
        Dim totalUtil As Decimal = 0
        For Each r As DataRowView In vista
            ' modo presentaciones: key = producto+unidad_real, asi cada unidad real
            ' (Kg, bulto 25 Kg...) queda en su renglon - dos presentaciones en la
            ' misma unidad (bulto de 45 y otro de 25, ambos en Kg) se juntan.
            Dim clave = If(juntarPresentaciones, "P" & Txt(r, "producto_id") & "|" & Txt(r, "unidad_real"), Txt(r, "codigo"))
            Dim fila As DataRow = Nothing
            If Not index.TryGetValue(clave, fila) Then
                fila = salida.NewRow()
                ' en modo presentaciones el "codigo" sale de los renglones; si la
                ' presentacion no coincide con el producto, no se muestra uno cualquiera.
                Dim codFila = If(juntarPresentaciones AndAlso Txt(r, "producto") <> Txt(r, "descripcion"), "", Txt(r, "codigo"))
                fila("codigo") = codFila
                fila("descripcion") = If(juntarPresentaciones, Txt(r, "producto"), Txt(r, "descripcion"))
                fila("linea") = Txt(r, "linea")
                fila("unidad_real") = Txt(r, "unidad_real")
                ' la secundaria es una columna de contexto (no se suma): si todos los
                ' renglones del articulo usan la misma, se muestra; si hay mas de una
                ' medida, va "(varias)".
                fila("unidad_secundaria") = Txt(r, "unidad_secundaria")
                fila("renglones") = 0
                For Each c In {"cantidad_real", "cantidad_secundaria", "importe_base", "total_linea", "costo_total", "costo_neto", "utilidad"}
                    fila(c) = 0D
                Next
                salida.Rows.Add(fila)
                index(clave) = fila
            End If
            ' precio/costo por unidad SECUNDARIA se calculan por articulo al final
            ' (importe total de los renglones con esa unidad / cantidad secundaria)
            fila("renglones") = CInt(fila("renglones")) + 1
            For Each c In {"importe_base", "total_linea", "costo_total", "costo_neto", "utilidad"}
                fila(c) = CDec(fila(c)) + Dec(r, c)
            Next
            ' cantidad + precio/costo REAL solo se suman si todos los renglones del
            ' articulo usan la misma unidad real; si hay mas de una, la cantidad se
            ' anula y el precio/costo del articulo quedan en NULO (no hay un unico
            ' valor y promediar no tendria sentido), sin importar el orden de llegada.
            If String.Equals(CStr(fila("unidad_real")), Txt(r, "unidad_real"), StringComparison.OrdinalIgnoreCase) Then
                fila("cantidad_real") = CDec(fila("cantidad_real")) + Dec(r, "cantidad_real")
            Else
                fila("unidad_real") = "(varias)"
            End If
            ' unidad secundaria: se suma solo si todos los renglones usan la misma;
            ' con mas de una medida de verdad (no el sin-medida en blanco) => "(varias)".
            Dim secR = Txt(r, "unidad_secundaria")
            ' The helper columns are added to the whole table the first time any row has a
            ' secondary unit. Rows created earlier get DBNull in them, which is why the sums below
            ' test IsDBNull before adding.
            If secR <> "" AndAlso Not fila.Table.Columns.Contains("_imp_sec") Then
                fila.Table.Columns.Add("_imp_sec", GetType(Decimal)) ' importe y costo de
                fila.Table.Columns.Add("_cos_sec", GetType(Decimal)) ' SOLO los renglones con secundaria (para el promedio secundario)
            End If
            If secR <> "" Then
                ' A row that started without a secondary unit takes the first non-blank one it
                ' sees. Blank secondary lines never turn the row into "(varias)".
                If CStr(fila("unidad_secundaria")) = "" Then fila("unidad_secundaria") = secR
                If String.Equals(CStr(fila("unidad_secundaria")), secR, StringComparison.OrdinalIgnoreCase) Then
                    fila("cantidad_secundaria") = CDec(fila("cantidad_secundaria")) + Dec(r, "cantidad_secundaria")
                    ' el promedio secundario tiene que usar el importe/costo de
                    ' SOLO los renglones con secundaria - si se promediara con el
                    ' importe total del artículo (otros renglones sin secundaria) lo
                    ' distorsionaria un articulo que se vende en toneladas Y en
                    ' bultos: el bulto es solo la medida de la mercaderia, no se
                    ' le adjudica importe (el real se mantiene, fila("importe_base")).
                    fila("_imp_sec") = (If(IsDBNull(fila("_imp_sec")), 0D, CDec(fila("_imp_sec"))) + Dec(r, "total_linea"))
                    fila("_cos_sec") = (If(IsDBNull(fila("_cos_sec")), 0D, CDec(fila("_cos_sec"))) + Dec(r, "costo_neto"))
                Else
                    fila("unidad_secundaria") = "(varias)"
                End If
            End If
            ' The grand totals run over every line of the view, so the pct_venta shares of all
            ' rows add up to about 100 (each share is rounded to 2 places).
            totalTotal += Dec(r, "total_linea") : totalUtil += Dec(r, "utilidad")
        Next

        For Each fila As DataRow In salida.Rows
            ' A row with several real units keeps no quantity, so it gets no price, cost or tonnes
            ' below.
            If CStr(fila("unidad_real")) = "(varias)" Then fila("cantidad_real") = DBNull.Value
            ' varias unidades secundarias => "(varias)" (no se suma) y sin medida
            ' (la mayoria) => vacio; ninguno de los dos cierra ningun promedio.
            If CStr(fila("unidad_secundaria")) = "(varias)" OrElse CStr(fila("unidad_secundaria")) = "" Then
                fila("cantidad_secundaria") = DBNull.Value
            End If
            ' equivalente (toneladas): derivado de la cantidad+unidad real del
            ' articulo (no hay TOTAL de equivalentes).
            If Not IsDBNull(fila("cantidad_real")) Then
                ' Tonnes are derived from the row's summed real quantity. An unknown unit leaves
                ' the column null.
                Dim eq = Equivalente(CDec(fila("cantidad_real")), CStr(fila("unidad_real")))
                If eq.HasValue Then fila("toneladas") = eq.Value.cantidad
                ' clasicos por cantidad: precio real = importe / cantidad (cuando hay
                ' una unica unidad real) y, con secundaria, precio y costo
                ' promedio por unidad secundaria - el importe de la secundaria es solo
                ' de los renglones con secundaria (ver el remark al sumar).
                Dim cantR = CDec(fila("cantidad_real"))
                If cantR <> 0 Then
                    ' Example: total_linea 1500 over 30 Kg gives precio_real 50.0000. A zero
                    ' quantity leaves both price and cost null.
                    fila("precio_real") = Math.Round(CDec(fila("total_linea")) / cantR, 4)
                    fila("costo_real") = Math.Round(CDec(fila("costo_neto")) / cantR, 4)
                End If
            End If
            ' _imp_sec exists only if at least one line in the view had a secondary unit.
            If salida.Columns.Contains("_imp_sec") AndAlso
               Not IsDBNull(fila("cantidad_secundaria")) AndAlso
               Not IsDBNull(fila("_imp_sec")) Then
                Dim cantS = CDec(fila("cantidad_secundaria"))
                If cantS <> 0 Then
                    fila("precio_secundaria") = Math.Round(CDec(fila("_imp_sec")) / cantS, 4)
                    fila("costo_secundaria") = Math.Round(CDec(fila("_cos_sec")) / cantS, 4)
                End If
            End If
            ' margen del articulo SOBRE EL IMPORTE (ventas) - ver el problema de
            ' los descuentos/recargos por renglon en los datos. Si se quiere el
            ' contra el COSTO, falta usar el costo promedio mensual como referencia
            ' (sin eso el costo_neto de los descuentos distorsiona el %).
            Dim baseVenta = CDec(fila("importe_base"))
            ' The margin is taken over importe_base, not over cost. Example: utilidad 25 on
            ' importe_base 200 gives 12.50. A zero base gives 0 rather than a division error.
            fila("margen_pct") = If(baseVenta = 0, 0D, Math.Round(CDec(fila("utilidad")) / baseVenta * 100D, 2))
            fila("pct_venta") = If(totalTotal = 0, 0D, Math.Round(CDec(fila("total_linea")) / totalTotal * 100D, 2))
            fila("pct_utilidad") = If(totalUtil = 0, 0D, Math.Round(CDec(fila("utilidad")) / totalUtil * 100D, 2))
        Next
        ' las columnas internas de promedio secundario se sacan para que no
        ' aparezcan al mostrar y disparen promedios automaticos (la pickList ya no
        ' las lista). costo_neto queda afuera de la salida (su valor ya no se usa
        ' y dejarla lista ofrecia un promedio por cantidad que no corresponde).
        If salida.Columns.Contains("_imp_sec") Then
            salida.Columns.Remove("_imp_sec") : salida.Columns.Remove("_cos_sec")
        End If
        ' costo_neto has already fed costo_real and _cos_sec. Only after that is it dropped from
        ' the output.
        salida.Columns.Remove("costo_neto")
        salida.DefaultView.Sort = "total_linea DESC"
        ' ToTable copies the rows in the sorted order, so callers receive a new table ordered by
        ' total_linea, highest first.
        Return salida.DefaultView.ToTable()
    End Function

    ''' <summary>Totales de una (vista/resultado de) consulta: cantidad+importe
    ''' agrupados POR UNIDAD (una fila con dos unidades reales en el detalle - o
    ''' presentaciones juntadas - da dos totales, nunca se suman kg con bultos) y
    ''' los acumulados de costo/utilidad. Se llama sobre la vista actual (despues
    ''' de Filtrar) para que el total acompañe a los filtros tanto en el detalle
    ''' como en la sumarizacion.</summary>
    Public Function Sumar(vista As DataView) As Totales
        Dim t As New Totales
        Dim reales As New Dictionary(Of String, Decimal())(StringComparer.OrdinalIgnoreCase)
        Dim secs As New Dictionary(Of String, Decimal())(StringComparer.OrdinalIgnoreCase)
        Dim acum = Sub(d As Dictionary(Of String, Decimal()), u As String, c As Decimal, imp As Decimal, cos As Decimal)
                       ' Slots are 0 = quantity, 1 = amount, 2 = cost, summed per unit name
                       ' ignoring case.
                       If Not d.ContainsKey(u) Then d(u) = New Decimal(2) {}
                       d(u)(0) += c : d(u)(1) += imp : d(u)(2) += cos
                   End Sub
        For Each r As DataRowView In vista
            Dim u1 As String = Txt(r, "unidad_real")
            ' Blank and "(varias)" units are left out of the per-unit totals but still count in
            ' the money totals below.
            If u1 <> "" AndAlso u1 <> "(varias)" Then _
               acum(reales, u1, Dec(r, "cantidad_real"), Dec(r, "total_linea"), CostoNeto(r, "cantidad_real", "costo_real"))
            Dim u2 As String = Txt(r, "unidad_secundaria")
            If u2 <> "" AndAlso u2 <> "(varias)" Then _
               acum(secs, u2, Dec(r, "cantidad_secundaria"), Dec(r, "total_linea"), CostoNeto(r, "cantidad_secundaria", "costo_secundaria"))
            t.Importe += Dec(r, "total_linea") : t.ImporteBase += Dec(r, "importe_base") : t.Costo += Dec(r, "costo_total") : t.Utilidad += Dec(r, "utilidad")
        Next
        ' Units whose quantities cancel to 0 are dropped, and the rest are listed by quantity,
        ' largest first.
        For Each kv In reales.Where(Function(x) x.Value(0) <> 0).OrderByDescending(Function(x) x.Value(0))
            t.Real.Add((kv.Value(0), kv.Key, kv.Value(1), kv.Value(2)))
        Next
        For Each kv In secs.Where(Function(x) x.Value(0) <> 0).OrderByDescending(Function(x) x.Value(0))
            t.Secundaria.Add((kv.Value(0), kv.Key, kv.Value(1), kv.Value(2)))
        Next
        Return t
    End Function

    Private Function Cant(c As Decimal, u As String) As String
        ' Trim removes the trailing space when the unit is empty.
        Return (FormatoPos.Cantidad(c) & " " & u).Trim()
    End Function

    ''' <summary>Cantidad + su equivalente, para mostrar bajo la columna "Toneladas":
    ''' "30,000 Kg (0,030 Tn)". No suma, informa.</summary>
    Public Function TextoReal(c As Decimal, u As String) As String
        Dim eq = Equivalente(c, u)
        Return Cant(c, u) & If(eq.HasValue, " (" & Cant(eq.Value.cantidad, eq.Value.unidad) & ")", "")
    End Function

    ''' <summary>Totales en una linea para mostrar a todo el ancho:
    ''' "Real: 3,000 Kg, 10,000 Bul  -  Secundaria: 135,000 Kg  -  Importe: $ ...".
    ''' Si se prefiere MOSTRAR cada unidad en su columna, usar Sumar y una vista
    ''' con columnas por unidad.</summary>
    Public Function TextoSumas(vista As DataView) As String
        Dim t = Sumar(vista)
        Dim partes As New List(Of String)
        If t.Real.Count > 0 Then partes.Add("Real: " & String.Join(", ", t.Real.Select(Function(x) TextoReal(x.c, x.u))))
        If t.Secundaria.Count > 0 Then partes.Add("Secundaria: " & String.Join(", ", t.Secundaria.Select(Function(x) Cant(x.c, x.u))))
        partes.Add("Importe: " & FormatoPos.MonedaConSigno(t.Importe))
        partes.Add("Costo: " & FormatoPos.MonedaConSigno(t.Costo))
        partes.Add("Utilidad: " & FormatoPos.MonedaConSigno(t.Utilidad))
        ' The margin is shown only when there is a base to divide by. The invariant culture always
        ' writes a dot as the decimal mark.
        If t.ImporteBase <> 0 Then partes.Add("Margen: " & t.Margen.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "%")
        Return String.Join("   -   ", partes)
    End Function

    ''' <summary>Los totales como renglones (Dictionary columna => valor) para la
    ''' consulta auxiliar al pie del grid (p.ej. QueryStats): el total general arriba
    ''' (al lado de los campos sumarizados) y debajo UNO POR UNIDAD, para que se vea
    ''' exactamente la misma cantidad del detalle y del grupo - cada renglon suelta
    ''' la parte de un TOTAL (toda la venta): no cierra por unidad (por eso no lleva
    ''' porcentajes) y si se piden dos unidades la suma es de la venta entera. Las
    ''' columnas que el origen no tiene (p.ej. sin pide_tipo_producto,
    ''' unidad_secundaria) quedan vacias - el grid las omite. La etiqueta es un texto
    ''' armado para no tocarse: la galeria escribe cada renglon al hacer el grupo
    ''' (antes el rotulo caia en la columna sumarizada y la herramienta lo movia).</summary>
    Public Function RenglonesDeTotal(vista As DataView) As List(Of Dictionary(Of String, Object))
        Dim t = Sumar(vista)
        Dim filas As New List(Of Dictionary(Of String, Object))
        Dim total As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"etiqueta", "TOTAL"},
            {"total_linea", t.Importe},
            {"importe_base", t.ImporteBase},
            {"costo_total", t.Costo},
            {"utilidad", t.Utilidad},
            {"margen_pct", t.Margen},
            {"pct_venta", 100D},
            {"pct_utilidad", If(t.Utilidad = 0, 0D, 100D)}
        }
        filas.Add(total)
        ' (Sumar solo trae las cantidades distintas de 0, o sea una fila por
        ' unidad: nunca se suman cantidades de distinta unidad entre si)
        For i = 0 To t.Real.Count - 1
            Dim f As Dictionary(Of String, Object)
            ' The first (largest) real unit is written onto the TOTAL row itself, so the general
            ' total also shows a quantity and price. Each further unit gets its own "TOTAL en"
            ' row, added only when i > 0.
            If i <> 0 Then
                f = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                f.Add("etiqueta", "TOTAL en " & t.Real(i).u)
            Else
                f = total
            End If
            f("cantidad_real") = t.Real(i).c
            f("unidad_real") = t.Real(i).u
            ' Division by c cannot hit zero here, because Sumar drops units whose summed quantity
            ' is 0. The same holds for sec.c below.
            f("precio_real") = Math.Round(t.Real(i).imp / t.Real(i).c, 4)
            f("costo_real") = Math.Round(t.Real(i).cos / t.Real(i).c, 4)
            ' el equivalente (toneladas), igual que en el detalle y la sumarizacion
            Dim eq = Equivalente(t.Real(i).c, t.Real(i).u)
            If eq.HasValue Then f("toneladas") = eq.Value.cantidad
            If i > 0 Then filas.Add(f)
        Next
        For Each sec In t.Secundaria
            filas.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"etiqueta", "TOTAL en " & sec.u},
                {"cantidad_secundaria", sec.c},
                {"unidad_secundaria", sec.u},
                {"precio_secundaria", Math.Round(sec.imp / sec.c, 4)},
                {"costo_secundaria", Math.Round(sec.cos / sec.c, 4)}
            })
        Next
        Return filas
    End Function

    ''' <summary>Totales/acumulados de una consulta (pie del grid).</summary>
    Public Class Totales
        Public ReadOnly Real As New List(Of (c As Decimal, u As String, imp As Decimal, cos As Decimal))
        Public ReadOnly Secundaria As New List(Of (c As Decimal, u As String, imp As Decimal, cos As Decimal))
        Public Importe As Decimal
        Public ImporteBase As Decimal
        Public Costo As Decimal
        Public Utilidad As Decimal
        Public ReadOnly Property Margen As Decimal
            Get
                ' The margin is rounded to 2 places and is 0 when ImporteBase is 0.
                Return If(ImporteBase = 0, 0D, Math.Round(Utilidad / ImporteBase * 100D, 2))
            End Get
        End Property
    End Class

End Module

''' <summary>
''' Familias SAT POS. Agrupa por linea de negocio los productos segun la Clave de
''' Producto del SAT. Las familias de gasto se marcan con EsGasto.
''' </summary>
Public Module FamiliasSatPos

    ''' <summary>Linea aplicada cuando la clave SAT no resuelve ninguna familia.</summary>
    Public Const LineaGeneral As String = "GENERAL"

    ''' <summary>
    ''' Pairs a business line with the expense flag. F always builds EsGasto False, and G always
    ''' builds Linea "GASTOS" with EsGasto True, so every expense entry in both maps shares that one
    ''' line.
    ''' </summary>
    Public Structure Familia
        Dim Linea As String
        Dim EsGasto As Boolean
    End Structure

    ''' <summary>
    ''' Keyed by the first four characters of the trimmed SAT key, compared ordinally so matching is
    ''' exact. The collection initializer adds each pair with Add, so a repeated key would throw
    ''' when the module is first used. Its values also feed Lineas.
    ''' </summary>
    Private ReadOnly Mapa As New Dictionary(Of String, Familia)(StringComparer.Ordinal) From {
        {"4322", F("REDES")}, {"2612", F("REDES")}, {"4319", F("REDES")},
        {"4617", F("CCTV")}, {"4512", F("CCTV")},
        {"4321", F("HARDWARE")}, {"4320", F("HARDWARE")}, {"3210", F("HARDWARE")},
        {"4410", F("CONSUMIBLES")}, {"4510", F("HARDWARE")}, {"6010", F("HARDWARE")}, {"5216", F("HARDWARE")},
        {"4323", F("SOFTWARE")}, {"3912", F("ELECTRICIDAD")},
        {"3910", F("ELECTRICIDAD")}, {"3911", F("ELECTRICIDAD")}, {"3913", F("ELECTRICIDAD")},
        {"2611", F("ELECTRICIDAD")}, {"3215", F("ELECTRICIDAD")}, {"3212", F("ELECTRICIDAD")},
        {"4111", F("ELECTRICIDAD")}, {"3139", F("ELECTRICIDAD")}, {"4010", F("ELECTRICIDAD")},
        {"3116", F("FERRETERIA")}, {"2711", F("FERRETERIA")}, {"3120", F("FERRETERIA")},
        {"4017", F("FERRETERIA")}, {"3010", F("FERRETERIA")}, {"3016", F("FERRETERIA")},
        {"3017", F("FERRETERIA")}, {"1112", F("FERRETERIA")}, {"4018", F("FERRETERIA")},
        {"4014", F("FERRETERIA")}, {"3121", F("FERRETERIA")}, {"3119", F("FERRETERIA")},
        {"2327", F("FERRETERIA")}, {"3026", F("FERRETERIA")}, {"3018", F("FERRETERIA")},
        {"3115", F("FERRETERIA")}, {"3012", F("FERRETERIA")}, {"3011", F("FERRETERIA")},
        {"3013", F("FERRETERIA")}, {"3014", F("FERRETERIA")}, {"2324", F("FERRETERIA")},
        {"2410", F("FERRETERIA")}, {"1014", F("FERRETERIA")}, {"1216", F("FERRETERIA")},
        {"3019", F("FERRETERIA")}, {"2713", F("FERRETERIA")}, {"2310", F("FERRETERIA")},
        {"1116", F("FERRETERIA")}, {"3113", F("FERRETERIA")}, {"1110", F("FERRETERIA")},
        {"2012", F("FERRETERIA")}, {"3117", F("FERRETERIA")}, {"2411", F("FERRETERIA")},
        {"1235", F("FERRETERIA")}, {"2412", G()}, {"1412", F("FERRETERIA")},
        {"1310", F("FERRETERIA")}, {"1311", F("FERRETERIA")}, {"3015", F("FERRETERIA")},
        {"4618", F("FERRETERIA")}, {"4213", F("FERRETERIA")},
        {"8111", F("SERVICIOS")}, {"8311", F("SERVICIOS")}, {"8116", F("SERVICIOS")},
        {"8112", F("SERVICIOS")}, {"8312", F("SERVICIOS")}, {"9212", F("SERVICIOS")},
        {"7210", F("SERVICIOS")}, {"7215", F("SERVICIOS")}, {"7318", F("SERVICIOS")},
        {"8212", G()}, {"1510", G()}, {"1511", G()}, {"8411", G()}, {"8412", G()},
        {"8410", G()}, {"8413", G()}, {"8010", G()}, {"8014", G()}, {"7812", G()},
        {"7810", G()}, {"7315", G()}, {"8612", G()}, {"8614", G()}, {"8512", G()},
        {"9010", G()}, {"9316", G()}, {"0101", G()}, {"2517", G()}, {"2610", G()},
        {"2510", G()}, {"2315", G()}, {"7818", G()}, {"3141", G()}, {"1218", G()},
        {"1512", G()}, {"5119", G()}, {"5114", G()}, {"5117", G()}, {"4218", G()},
        {"4214", G()}, {"7012", G()}, {"9110", G()}, {"5313", G()}, {"5310", G()},
        {"4922", G()}, {"4916", G()}, {"2516", G()}, {"4713", G()}, {"5212", G()},
        {"1019", G()}, {"5610", G()}, {"5611", G()}, {"5215", G()}, {"5214", G()},
        {"4912", G()}, {"4910", G()}, {"4810", G()}, {"1011", G()}, {"1411", G()},
        {"4412", G()}, {"6012", G()}, {"4411", G()}
    }

    ' Overrides por clave SAT completa (8 digitos): tienen prioridad sobre el
    ' prefijo de cuatro digitos del mapa general.
    Private ReadOnly Especificas As New Dictionary(Of String, Familia)(StringComparer.Ordinal) From {
        {"39121300", F("ELECTRICIDAD")}, {"39121000", F("ELECTRICIDAD")},
        {"39121402", F("ELECTRICIDAD")}, {"39121522", F("ELECTRICIDAD")},
        {"39121704", F("ELECTRICIDAD")}, {"39122200", F("ELECTRICIDAD")},
        {"26121600", F("ELECTRICIDAD")},
        {"39121011", F("HARDWARE")}, {"39121009", F("HARDWARE")}, {"26121604", F("HARDWARE")},
        {"39121462", F("REDES")}, {"26121609", F("REDES")}, {"26121607", F("REDES")},
        {"26121630", F("REDES")}, {"26121666", F("REDES")},
        {"44111605", F("HARDWARE")}, {"44111600", F("HARDWARE")}, {"56112000", F("HARDWARE")},
        {"44111515", F("FERRETERIA")}, {"56112206", F("REDES")}
    }

    ''' <summary>
    ''' Builds a non-expense family for the given line; EsGasto is always False here.
    ''' </summary>
    Private Function F(linea As String) As Familia
        Return New Familia With {.Linea = linea, .EsGasto = False}
    End Function
    ''' <summary>
    ''' Takes no line because every expense prefix is grouped under the single "GASTOS" line.
    ''' </summary>
    Private Function G() As Familia
        Return New Familia With {.Linea = "GASTOS", .EsGasto = True}
    End Function

    ''' <summary>Linea a partir de la Clave de Producto SAT.</summary>
    Public Function DeClave(claveProdServ As String) As Familia
        ' A null key becomes empty and surrounding spaces are dropped, so a null, blank or
        ' shorter-than-four key skips both lookups and ends in the GENERAL fallback.
        Dim c As String = If(claveProdServ, "").Trim()
        Dim encontrada As Familia
        ' The eight-character override is tried first so it beats its prefix: "39121011" returns
        ' HARDWARE, although "3912" in Mapa is ELECTRICIDAD. Only the first eight characters are
        ' compared, so any longer key still matches on them.
        If c.Length >= 8 AndAlso Especificas.TryGetValue(c.Substring(0, 8), encontrada) Then Return encontrada
        ' Without an override, the four-character prefix decides: "39121599" is not in
        ' Especificas, so "3912" gives ELECTRICIDAD. A key of four to seven characters only
        ' reaches this step.
        If c.Length >= 4 AndAlso Mapa.TryGetValue(c.Substring(0, 4), encontrada) Then Return encontrada
        ' An unmatched key, such as "99999999", falls back to the general line and is never marked
        ' as an expense.
        Return New Familia With {.Linea = LineaGeneral, .EsGasto = False}
    End Function

    ''' <summary>Catalogo de todas las lineas del mapeo, ordenado, sin duplicados.</summary>
    Public Function Lineas() As List(Of String)
        ' Built only from Mapa values, so GENERAL never appears. GASTOS appears once. A line
        ' present only in Especificas would be left out.
        Dim l As List(Of String) = Mapa.Values.Select(Function(fam) fam.Linea).Distinct().ToList()
        ' Sorted with the default string comparer. A new list is built on every call, so callers
        ' may change it without touching the maps.
        l.Sort()
        Return l
    End Function

End Module

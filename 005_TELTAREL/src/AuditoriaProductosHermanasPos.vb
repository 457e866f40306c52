' Compares this company's products with a sister company's products stored in another schema of
' the same database, then applies chosen corrections in the sister. Auditar checks the sister
' schema, loads both catalogs through Cargar and passes them to Comparar. Comparar pairs products
' in three passes (same code, same normalized description, near-total word similarity) and builds
' one row per unresolved product through Fila or Cruzado. Igualar reruns the audit and takes the
' selected rows, or the safe ones. For each row it opens its own transaction under the sister's
' schema to create, update or re-code the article there. LeerAqui reads the source article before
' that schema switch, because the writers translate its catalog keys into codes looked up inside
' the sister schema.
Imports System.Text.RegularExpressions
Imports Npgsql

' Auditoria de productos entre empresas hermanas de la misma instalacion:
' empalma los productos de aqui con los de la otra empresa por clave y, si no,
' por descripcion o por parecido, y propone una accion por producto. Igualar
' aplica en la otra empresa las acciones que se seleccionen.

Public Module AuditoriaProductosHermanasPos

    Public Const PermisoAuditoriaHermanas As String = "invAuditoriaHermanas"

    ''' <summary>
    ''' Each audit row carries one of these states. Comparar marks only DIFIERE and CLAVE_DISTINTA
    ''' rows as Seguro, so those are the rows Igualar applies when nothing is selected. SOLO_ALLA
    ''' rows are built as not applicable from here.
    ''' </summary>
    Public Const EstadoDifiere As String = "DIFIERE"
    Public Const EstadoClaveDistinta As String = "CLAVE_DISTINTA"
    Public Const EstadoParecido As String = "PARECIDO"
    Public Const EstadoMismaClaveOtro As String = "MISMA_CLAVE_OTRO"
    Public Const EstadoSoloAqui As String = "SOLO_AQUI"
    Public Const EstadoSoloAlla As String = "SOLO_ALLA"

    ' Palabras que en la descripcion no distinguen un producto de otro.
    Private ReadOnly Conectores As New HashSet(Of String) From {
        "DE", "LA", "EL", "LOS", "LAS", "CON", "Y", "S", "EN", "D", "DEL", "AL", "P", "PARA"}

    ' Las columnas planas del articulo que se copian al darlo de alta alla (solo
    ' las que existen en los dos esquemas). Las llaves hacia catalogos se
    ' traducen por codigo (o nombre) entre las dos empresas.
    Private ReadOnly ColumnasPlanas As String() = {
        "descripcion", "nombre_corto", "codigo_barras", "factor_conversion",
        "precio_venta1", "precio_venta2", "precio_venta3", "precio_venta4", "precio_venta5",
        "controla_serie", "controla_lote", "tiene_vida_util", "vida_util_valor", "vida_util_unidad",
        "controla_ubicacion", "controla_talla_modelo_color", "porcentaje_merma",
        "alto_cm", "ancho_cm", "fondo_cm", "peso", "tipo_producto", "pais_origen",
        "descripcion_pais_origen", "clave_prod_serv_sat", "clave_unidad_sat", "clave_unidad_sat_secundaria",
        "iva_exento", "objeto_impuesto", "permite_existencia_negativa", "permite_fraccion", "venta_minima",
        "venta_minima_importe", "es_importado", "fraccion_arancelaria", "porcentaje_dta", "tiempo_entrega_dias",
        "producto_critico", "comentarios", "imagen_hash", "imagen_contenido",
        "material_peligroso", "usa_bascula", "clasificacion_inventario",
        "presentacion_codigo", "presentacion_factor", "presentacion_origen", "producir_al_vender"}

    ' Las que se igualan en un producto que ya existe alla.
    Private ReadOnly ColumnasIgualar As String() = {
        "descripcion", "clave_prod_serv_sat", "clave_unidad_sat", "clave_unidad_sat_secundaria",
        "iva_exento", "objeto_impuesto", "permite_fraccion", "usa_bascula", "tipo_producto",
        "venta_minima", "venta_minima_importe"}

    ''' <summary>
    ''' These are the five tax slots of an article. Cargar folds them into one sorted code list,
    ''' LeerAqui reads their codes here, and Impuestos turns those codes back into ids over there.
    ''' </summary>
    Private ReadOnly ColumnasImpuesto As String() = {
        "impuesto_id", "impuesto2_id", "impuesto3_id", "impuesto4_id", "impuesto5_id"}

    ''' <summary>
    ''' Cargar pastes the schema name into SQL, so Auditar only accepts a lowercase name that starts
    ''' with a letter or underscore and has up to 62 more letters, digits or underscores, 63
    ''' characters at most. A null name counts as empty and fails.
    ''' </summary>
    Private Function EsIdentificador(ByVal e As String) As Boolean
        Return Regex.IsMatch(If(e, ""), "^[a-z_][a-z0-9_]{0,62}$")
    End Function

    ' Para comparar descripciones sin importar mayusculas ni espacios de mas.
    Private Function Normalizar(ByVal s As String) As String
        ' For example, "  aspirina   con 20 " becomes "ASPIRINA CON 20". Comparar uses this value
        ' as the key for exact description matches, and any inequality raises the "descripcion"
        ' difference.
        Return Regex.Replace(If(s, "").Trim(), "\s+", " ").ToUpperInvariant()
    End Function

    ' Las palabras de la descripcion (solo lo que va antes de " - "), sin signos
    ' ni conectores: ASPIRINA CON 20 queda como ASPIRINA 20.
    Private Function Palabras(ByVal descripcion As String) As String()
        Dim x As String = If(descripcion, "").ToUpperInvariant()
        Dim g As Integer = x.IndexOf(" - ", StringComparison.Ordinal)
        ' The cut only happens when the separator comes after the first character, so "Aspirina
        ' 500 - caja" keeps "ASPIRINA 500".
        If g > 0 Then x = x.Substring(0, g)
        ' Every run of characters other than A-Z, digits and Ñ becomes one space, so
        ' "PARACETAMOL/500MG" gives PARACETAMOL and 500MG. Empty tokens and connectors are then
        ' dropped.
        Return Regex.Split(Regex.Replace(x, "[^A-Z0-9Ñ]+", " ").Trim(), " ") _
                    .Where(Function(t) t <> "" AndAlso Not Conectores.Contains(t)) _
                    .ToArray()
    End Function

    ' Dos palabras son "la misma" si son iguales o si una es el prefijo de la otra
    ' y la mas corta tiene cuando menos 3 letras (ACETAMINOFEN contra ACET). Un
    ' numero no se empalma por prefijo: 40 contra 400 o contra 40MG no son la misma.
    Private Function MismaPalabra(ByVal a As String, ByVal b As String) As Boolean
        If a = b Then Return True
        ' This check runs after the equality test, so "20" still matches "20". A word made only of
        ' digits never matches by prefix, so "40" does not match "400" or "40MG".
        If a.All(AddressOf Char.IsDigit) OrElse b.All(AddressOf Char.IsDigit) Then Return False
        ' ACET against ACETAMINOFEN passes because the shorter word has 4 letters. AC against
        ' ACIDO fails because the shorter word has only 2.
        Return Math.Min(a.Length, b.Length) >= 3 _
           AndAlso (a.StartsWith(b, StringComparison.Ordinal) OrElse b.StartsWith(a, StringComparison.Ordinal))
    End Function

    ' Fraccion de las palabras de la lista mas corta que se encuentran en la otra (0 a 1).
    Private Function Similitud(ByVal a As String(), ByVal b As String()) As Decimal
        ' An empty word list on either side scores 0, so a description made only of connectors or
        ' symbols never pairs by words.
        If a.Length = 0 OrElse b.Length = 0 Then Return 0D
        ' Each word of b can be matched only once. Without this, ASPIRINA ASPIRINA would count two
        ' matches against a single ASPIRINA.
        Dim usadas As New HashSet(Of Integer)()
        Dim en As Integer = 0
        For Each x As String In a
            For i As Integer = 0 To b.Length - 1
                If Not usadas.Contains(i) AndAlso MismaPalabra(x, b(i)) Then
                    usadas.Add(i) : en += 1 : Exit For
                End If
            Next
        Next
        ' The greedy count over the words of a is divided by the length of the shorter list, so
        ' the result never exceeds 1. Example: "Aspirina con 20" gives ASPIRINA, 20; against
        ' ASPIRINA 500 MG only ASPIRINA matches, so the score is 1/2 = 0.5. A description whose
        ' words are all found in a longer one scores 1.
        Return CDec(en) / Math.Min(a.Length, b.Length)
    End Function

    ''' <summary>
    ''' Holds one article as the audit sees it. Catalog keys are already turned into codes (units,
    ''' the sorted tax list). Norma and Pal serve the matching, and Movs, Exist and Ultimo are the
    ''' history that Cruzado weighs and the rows display.
    ''' </summary>
    Private Class Art
        Public Id As Integer
        Public Codigo As String = ""
        Public Descripcion As String = ""
        Public Norma As String = ""
        Public Pal As String()
        Public NombreCorto As String = ""
        Public Barras As String = ""
        Public UnidadBase As String = ""
        Public UnidadAlterna As String = ""
        Public Factor As Decimal
        Public Impuestos As String = ""
        Public ClaveSat As String = ""
        Public ClaveUnidadSat As String = ""
        Public ObjetoImpuesto As String = ""
        Public PermiteFraccion As Boolean
        Public Activo As Boolean
        Public Movs As Integer
        Public Exist As Decimal
        Public Ultimo As DateTime?
    End Class

    Private Function Cargar(ByVal cn As NpgsqlConnection, ByVal esquema As String, ByVal soloActivos As Boolean) As List(Of Art)
        ' An empty schema leaves table names unqualified, so they resolve in the connection's
        ' current schema. Otherwise each table gets the quoted sister schema as prefix, a name
        ' Auditar has already checked with EsIdentificador.
        Dim ps As String = If(esquema = "", "", """" & esquema & """.")
        ' Builds one scalar subquery per tax slot, returning the tax code or NULL when the slot is
        ' empty.
        Dim imps As String = String.Join(", ", ColumnasImpuesto.Select(Function(c) $"(SELECT codigo::text FROM {ps}cat_impuestos WHERE id=a.{c})"))
        ' Null tax codes are dropped and the rest are sorted before joining with " + ", so two
        ' articles with the same taxes in different slots get the same string. Movs counts
        ' inventory movements and Ultimo is their latest date. Exist sums stock over all of the
        ' article's rows, and a missing factor reads as 1.
        Dim cs As String =
            $"SELECT a.id, a.codigo::text, COALESCE(a.descripcion,''), COALESCE(a.nombre_corto,''), COALESCE(a.codigo_barras::text,''),
       COALESCE(ub.codigo::text,''), COALESCE(ua.codigo::text,''), COALESCE(a.factor_conversion,1),
       COALESCE(array_to_string(ARRAY(SELECT x FROM unnest(ARRAY[{imps}]) x WHERE x IS NOT NULL ORDER BY x), ' + '),''),
       COALESCE(a.clave_prod_serv_sat,''), COALESCE(a.clave_unidad_sat,''), COALESCE(a.objeto_impuesto,''), a.permite_fraccion, a.activo,
       COALESCE(mv.n,0)::int, COALESCE(ex.e,0), mv.ultimo
  FROM {ps}cat_articulos a
  LEFT JOIN {ps}cat_unidades_medida ub ON ub.id=a.unidad_base_id
  LEFT JOIN {ps}cat_unidades_medida ua ON ua.id=a.unidad_alterna_id
  LEFT JOIN (SELECT articulo_id, COUNT(*) n, MAX(fecha) ultimo FROM {ps}inv_movimientos_inventario GROUP BY articulo_id) mv ON mv.articulo_id=a.id
  LEFT JOIN (SELECT articulo_id, SUM(existencia) e FROM {ps}cat_existencias_articulo GROUP BY articulo_id) ex ON ex.articulo_id=a.id" _
            & If(soloActivos, " WHERE a.activo", "") & " ORDER BY a.codigo"
        Dim r As New List(Of Art)()
        Using cm As New NpgsqlCommand(cs, cn)
            ' The timeout is two minutes because the query aggregates the whole movement and stock
            ' tables of a schema.
            cm.CommandTimeout = 120
            Using d As NpgsqlDataReader = cm.ExecuteReader()
                While d.Read()
                    ' The positions read here must follow the SELECT list exactly. Ultimo stays
                    ' empty for an article with no movements.
                    r.Add(New Art() With {
                          .Id = d.GetInt32(0), .Codigo = d.GetString(1), .Descripcion = d.GetString(2),
                          .Norma = Normalizar(d.GetString(2)), .Pal = Palabras(d.GetString(2)),
                          .NombreCorto = d.GetString(3), .Barras = d.GetString(4),
                          .UnidadBase = d.GetString(5), .UnidadAlterna = d.GetString(6),
                          .Factor = d.GetDecimal(7), .Impuestos = d.GetString(8),
                          .ClaveSat = d.GetString(9), .ClaveUnidadSat = d.GetString(10),
                          .ObjetoImpuesto = d.GetString(11), .PermiteFraccion = d.GetBoolean(12),
                          .Activo = d.GetBoolean(13), .Movs = d.GetInt32(14),
                          .Exist = d.GetDecimal(15),
                          .Ultimo = If(d.IsDBNull(16), New Nullable(Of DateTime)(), d.GetDateTime(16))})
                End While
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Lists the labels on which a, the article here, and b, its counterpart, disagree; Comparar
    ''' treats an empty list as equal. Units, taxes and barcode compare ignoring case, while SAT
    ''' fields compare exactly. The factor counts only when a has an alternate unit, and the barcode
    ''' only when a has one. An inactive b adds "inactivo alla".
    ''' </summary>
    Private Function Diferencias(ByVal a As Art, ByVal b As Art) As List(Of String)
        Dim d As New List(Of String)()
        If a.Norma <> b.Norma Then d.Add("descripcion")
        If Not String.Equals(a.UnidadBase, b.UnidadBase, StringComparison.OrdinalIgnoreCase) Then d.Add("unidad")
        If Not String.Equals(a.UnidadAlterna, b.UnidadAlterna, StringComparison.OrdinalIgnoreCase) OrElse (a.UnidadAlterna <> "" AndAlso a.Factor <> b.Factor) Then d.Add("unidad alterna")
        If Not String.Equals(a.Impuestos, b.Impuestos, StringComparison.OrdinalIgnoreCase) Then d.Add("impuestos")
        If a.ClaveSat <> b.ClaveSat OrElse a.ClaveUnidadSat <> b.ClaveUnidadSat OrElse a.ObjetoImpuesto <> b.ObjetoImpuesto Then d.Add("datos SAT")
        If a.Barras <> "" AndAlso Not String.Equals(a.Barras, b.Barras, StringComparison.OrdinalIgnoreCase) Then d.Add("codigo de barras")
        If a.PermiteFraccion <> b.PermiteFraccion Then d.Add("venta en fraccion")
        If Not b.Activo Then d.Add("inactivo alla")
        Return d
    End Function

    Public Function Hermanas() As List(Of EmpresasHermanasPos.OpcionHermanaDTO)
        Return EmpresasHermanasPos.OpcionesHermanas()
    End Function

    Public Function Auditar(ByVal esquema As String) As AuditoriaProductosResultadoDTO
        Dim e As String = If(esquema, "").Trim()
        Dim r As New AuditoriaProductosResultadoDTO() With {.Esquema = e}
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim hs As List(Of EmpresasHermanasPos.Hermana) = EmpresasHermanasPos.EmpresasDeLaInstalacion(cn)
            Dim hermana As EmpresasHermanasPos.Hermana = hs.FirstOrDefault(Function(x) x.Esquema = e)
            ' Rejects a schema that is missing from the installation's list, that is not a valid
            ' identifier, or that is the current schema. A server with fewer than two companies
            ' gets a message pointing to the server that holds both.
            If hermana Is Nothing OrElse Not EsIdentificador(e) _
               OrElse String.Equals(e, Conexion.EsquemaEfectivo, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException(
                    If(hs.Count < 2, "Este servidor solo tiene esta empresa: la auditoria entre empresas se hace en el servidor que tiene a las dos (la matriz).",
                       $"La empresa '{e}' no es una hermana de esta instalacion."))
            End If
            r.EmpresaHermana = hermana.Nombre
            ' Falls back to the schema name when the current schema has no entry in the list.
            r.EmpresaPropia = If(hs.FirstOrDefault(Function(x) x.Esquema = Conexion.EsquemaEfectivo)?.Nombre,
                                 Conexion.EsquemaEfectivo)
            ' Here only active articles are audited, but over there all of them are loaded. That
            ' way an inactive counterpart is found and reported as inactive instead of being
            ' proposed as new.
            Dim aqui As List(Of Art) = Cargar(cn, "", True)
            Dim alla As List(Of Art) = Cargar(cn, e, False)
            r.TotalAqui = aqui.Count
            ' The total over there counts only active articles, so it matches how the total here
            ' is counted.
            r.TotalAlla = alla.Where(Function(x) x.Activo).Count()
            Comparar(aqui, alla, r)
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Places every article loaded here into one outcome: equal (only counted), DIFIERE,
    ''' MISMA_CLAVE_OTRO, CLAVE_DISTINTA, PARECIDO or SOLO_AQUI. Afterwards, active articles over
    ''' there that were left unpaired become SOLO_ALLA. usadas collects the ids over there that are
    ''' already paired, and the later passes skip them.
    ''' </summary>
    Private Sub Comparar(ByVal aqui As List(Of Art), ByVal alla As List(Of Art), ByVal r As AuditoriaProductosResultadoDTO)
        ' Primero por clave: la misma clave deberia ser el mismo producto; si la
        ' descripcion no se le parece, la clave la trae otro producto.
        Dim porCodigo As Dictionary(Of String, Art) = alla.GroupBy(Function(x) x.Codigo.ToUpperInvariant()) _
                                                          .ToDictionary(Function(g) g.Key, Function(g) g.First())
        Dim usadas As New HashSet(Of Integer)()
        Dim otrosEspacios As New List(Of Art)()
        Dim nomAlla As String = r.EmpresaHermana

        ' Codes compare ignoring case. When several articles over there share a code that way, the
        ' dictionary keeps the first one in code order.
        For Each a As Art In aqui
            Dim b As Art = Nothing
            If Not porCodigo.TryGetValue(a.Codigo.ToUpperInvariant(), b) Then
                otrosEspacios.Add(a)                       ' esta clave no existe alla
            Else
                usadas.Add(b.Id)
                ' Here the code is the same but the descriptions differ, and less than half of the
                ' shorter word list matches, so the code is taken to belong to a different
                ' product. At exactly 0.5, as with ASPIRINA 20 against ASPIRINA 500 MG, the pair
                ' still counts as the same product with differences.
                If a.Norma <> b.Norma AndAlso Similitud(a.Pal, b.Pal) < 0.5D Then
                    r.Filas.Add(Cruzado(a, b, nomAlla, r.EmpresaPropia))
                Else
                    Dim d As List(Of String) = Diferencias(a, b)
                    ' A pair with no differences only increases Iguales and produces no row.
                    If d.Count = 0 Then
                        r.Iguales += 1
                    Else
                        r.Filas.Add(Fila(EstadoDifiere, a, b, String.Join(", ", d),
                                         $"Copiar los datos de aqui a {nomAlla}.", True, True))
                    End If
                End If
            End If
        Next

        ' Luego la descripcion: la clave no existe alla, pero puede ser la misma
        ' pieza dada de alta alla con otra clave.
        Dim libres As New Dictionary(Of String, Art)()
        ' Among unpaired articles over there that share a normalized description, an active one is
        ' preferred, because the Boolean descending sort puts True first.
        For Each b As Art In alla.Where(Function(x) Not usadas.Contains(x.Id)).GroupBy(Function(x) x.Norma) _
                                 .Select(Function(g) g.OrderByDescending(Function(x) x.Activo).First())
            libres(b.Norma) = b
        Next
        Dim sinPregunta As New List(Of Art)()
        For Each a As Art In otrosEspacios
            Dim b As Art = Nothing
            ' usadas.Add fails when an earlier article here already took this one. So of two
            ' articles here with the same description, only the first gets CLAVE_DISTINTA and the
            ' second moves on to the word pass.
            If libres.TryGetValue(a.Norma, b) AndAlso usadas.Add(b.Id) Then
                Dim d As List(Of String) = Diferencias(a, b)
                ' The description is equal by construction, so its label is removed and the code
                ' over there is put first instead.
                d.Remove("descripcion")
                d.Insert(0, $"clave {b.Codigo} alla")
                r.Filas.Add(Fila(EstadoClaveDistinta, a, b, String.Join(", ", d),
                                 $"Poner la clave {a.Codigo} en {nomAlla} y copiar los datos.", True, True))
            Else
                sinPregunta.Add(a)
            End If
        Next

        ' Hasta aqui solo se cruzo por clave o por descripcion identica. Ahora se
        ' busca el mas parecido por palabras, y se propone solo cuando el parecido
        ' es casi total, la unidad es la misma y ningun otro de aqui se le parece igual.
        Dim libresPL As List(Of Art) = alla.Where(Function(x) x.Activo AndAlso Not usadas.Contains(x.Id)).ToList()
        ' Stores, for each leftover article here, its best word match among the active unpaired
        ' articles over there. Ties keep the earliest in code order because the test is strictly
        ' greater. An article with no word in common gets no entry.
        Dim totales As New Dictionary(Of Integer, (Art As Art, Sim As Decimal))()
        For Each a As Art In sinPregunta
            Dim b As Art = Nothing
            Dim s1 As Decimal = 0D
            For Each c As Art In libresPL
                Dim s As Decimal = Similitud(a.Pal, c.Pal)
                If s > s1 Then s1 = s : b = c
            Next
            If b IsNot Nothing Then totales(a.Id) = (b, s1)
        Next
        ' Counts, for each article over there, how many articles here have it as their best match
        ' at 0.99 or more. Since the score is matched words over the shorter length, a description
        ' under a hundred words reaches 0.99 only when every word of the shorter list matches.
        Dim haceCuantos As Dictionary(Of Integer, Integer) = (
            From t In totales.Values Where t.Sim >= 0.99D Group By t.Art.Id Into Count()
        ).ToDictionary(Function(g) g.Id, Function(g) g.Count)
        For Each a As Art In sinPregunta
            Dim t As (Art As Art, Sim As Decimal) = Nothing
            Dim hay As Boolean = totales.TryGetValue(a.Id, t)
            ' A pair is proposed only when all of these hold: the score is at least 0.99, no other
            ' article here reaches the same article there at that level, the base units match
            ' ignoring case, and the article there is still free. The count lookup cannot miss,
            ' because it only runs after the 0.99 test passes.
            If hay AndAlso t.Sim >= 0.99D AndAlso haceCuantos(t.Art.Id) = 1 _
               AndAlso String.Equals(a.UnidadBase, t.Art.UnidadBase, StringComparison.OrdinalIgnoreCase) _
               AndAlso usadas.Add(t.Art.Id) Then
                Dim b As Art = t.Art
                Dim d As List(Of String) = Diferencias(a, b)
                d.Remove("descripcion")
                d.Insert(0, $"parece el mismo con la clave {b.Codigo} alla")
                ' No es seguro como la clave distinta: puede ser otro producto
                ' parecido, asi que lo decide una persona.
                r.Filas.Add(Fila(EstadoParecido, a, b, String.Join(", ", d),
                                 $"Si es el mismo: poner la clave {a.Codigo} en {nomAlla} y copiar los datos (seleccionalo).",
                                 True, False))
            Else
                Dim nota As String = ""
                ' A score from 0.75 up only adds a hint to the SOLO_AQUI row; it never pairs the
                ' articles.
                If hay AndAlso t.Sim >= 0.75D Then
                    ' Counts the other articles here that share this best match at 0.99 or more.
                    ' If three articles share it, each row says "igual que otros 2". Below 0.99
                    ' this article is not in the count, so nothing is subtracted.
                    Dim hermanos As Integer = If(haceCuantos.ContainsKey(t.Art.Id), haceCuantos(t.Art.Id) - If(t.Sim >= 0.99D, 1, 0), 0)
                    nota = $"; se parece a {t.Art.Codigo} {t.Art.Descripcion} ({t.Art.UnidadBase})" &
                           If(hermanos > 0, $", igual que otros {hermanos} de aqui", "")
                End If
                ' SOLO_AQUI is not Seguro, so the article is created over there only when it is
                ' chosen explicitly.
                r.Filas.Add(Fila(EstadoSoloAqui, a, Nothing, $"no existe en {nomAlla}{nota}",
                                 $"Darlo de alta en {nomAlla} con su escala general de precios (seleccionalo).", True, False))
            End If
        Next

        ' Only active articles are listed, so an inactive article over there with no partner here
        ' stays out of the report.
        For Each b As Art In alla.Where(Function(x) x.Activo AndAlso Not usadas.Contains(x.Id))
            r.Filas.Add(Fila(EstadoSoloAlla, Nothing, b, $"solo existe en {nomAlla}",
                             $"Se iguala entrando a {nomAlla}.", False, False))
        Next
    End Sub

    ' La misma clave la trae otro producto: se propone darle clave nueva al que
    ' tenga menos historia (menos movimientos o, si empatan, menos existencia).
    ' Lo decide una persona.
    Private Function Cruzado(ByVal a As Art, ByVal b As Art, ByVal nomAlla As String, ByVal nomAqui As String) As AuditoriaProductoFilaDTO
        ' The flag is True when the article here has less history: fewer movements, or equal
        ' movements and smaller absolute stock. Example: 3 movements here against 10 there gives
        ' True, so the article here gets the new code and CambiaClave is AQUI. On a full tie the
        ' flag is False and the article over there is renamed.
        Dim alla As Boolean = a.Movs < b.Movs OrElse (a.Movs = b.Movs AndAlso Math.Abs(a.Exist) < Math.Abs(b.Exist))
        Dim menos As Art = If(alla, a, b)
        Dim donde As String = If(alla, nomAqui, nomAlla)
        Dim r As AuditoriaProductoFilaDTO = Fila(EstadoMismaClaveOtro, a, b,
            "la clave es de otro producto: el surtido entre empresas lo cambiaria por este", "", True, False)
        r.CambiaClave = If(alla, "AQUI", "ALLA")
        r.Accion = $"Darle clave nueva a {menos.Descripcion} en {donde} (tiene menos historia: {menos.Movs.ToString("N0")} movimientos contra " & _
                   $"{(If(alla, b, a)).Movs.ToString("N0")}) (seleccionalo)."
        Return r
    End Function

    ''' <summary>
    ''' Builds a report row from a (here) and b (there), either of which may be Nothing; the side
    ''' that is missing keeps its default fields. puede becomes SePuedeIgualar, and seguro decides
    ''' whether Igualar applies the row without an explicit selection.
    ''' </summary>
    Private Function Fila(ByVal estado As String, ByVal a As Art, ByVal b As Art, ByVal dif As String,
                          ByVal accion As String, ByVal puede As Boolean, ByVal seguro As Boolean) As AuditoriaProductoFilaDTO
        Dim r As New AuditoriaProductoFilaDTO() With {.Estado = estado, .Diferencias = dif, .Accion = accion,
                                                      .SePuedeIgualar = puede, .Seguro = seguro}
        If a IsNot Nothing Then
            r.MovimientosAqui = a.Movs : r.ExistenciaAqui = a.Exist : r.UltimoMovimientoAqui = a.Ultimo
            r.ArticuloId = a.Id : r.Clave = a.Codigo : r.Descripcion = a.Descripcion : r.Unidad = a.UnidadBase
            r.Impuestos = If(a.Impuestos = "", "(sin impuestos)", a.Impuestos)
        End If
        If b IsNot Nothing Then
            r.MovimientosAlla = b.Movs : r.ExistenciaAlla = b.Exist : r.UltimoMovimientoAlla = b.Ultimo
            r.ArticuloIdAlla = b.Id : r.ClaveAlla = b.Codigo : r.DescripcionAlla = b.Descripcion : r.UnidadAlla = b.UnidadBase
            r.ImpuestosAlla = If(b.Impuestos = "", "(sin impuestos)", b.Impuestos)
        End If
        Return r
    End Function

    ' Igualar: vuelve a auditar y, para las filas seleccionadas (o las seguras si
    ' no se selecciono ninguna), da de alta, iguala o da clave nueva en la empresa
    ' que corresponde.
    Public Function Igualar(ByVal req As IgualarProductosRequestDTO) As IgualarProductosResultadoDTO
        If req Is Nothing Then Throw New ArgumentException("Falta la solicitud.")
        ' Runs the audit again so the actions rest on the current data rather than on the report
        ' the user saw. This also checks the schema again.
        Dim r As AuditoriaProductosResultadoDTO = Auditar(req.Esquema)
        Dim alla As String = r.Esquema

        ' A null id list is treated as no selection.
        Dim seleccion As HashSet(Of Integer) = If(req.ArticuloIds, New List(Of Integer)()).ToHashSet()
        ' Only rows that carry an article here can qualify, which leaves out SOLO_ALLA rows. With
        ' no selection the Seguro rows are taken; otherwise exactly the selected ids are taken.
        Dim aIgualar As List(Of AuditoriaProductoFilaDTO) = r.Filas.Where(Function(f) f.ArticuloId > 0 AndAlso
            If(seleccion.Count = 0, f.Seguro, seleccion.Contains(f.ArticuloId))).ToList()

        Dim res As New IgualarProductosResultadoDTO()
        ' A selected id with no row left means the article now matches, or it is inactive here and
        ' so was never audited.
        For Each id As Integer In seleccion.Where(Function(p) Not aIgualar.Any(Function(f) f.ArticuloId = p))
            res.Omitidos += 1 : res.Mensajes.Add($"Articulo {id}: ya esta igual en {r.EmpresaHermana} (o no esta activo aqui).")
        Next

        ' This user id is passed to every schema switch and to code generation.
        Dim u As Integer = Sesion.Actual.UsuarioActualID
        For Each f As AuditoriaProductoFilaDTO In aIgualar
            If Not f.SePuedeIgualar Then
                res.Omitidos += 1 : res.Mensajes.Add($"{f.Clave} {f.Descripcion}: {f.Accion}")
                Continue For
            End If
            Try
                ' La clave la trae otro producto: solo se le da clave nueva al que
                ' tiene menos historia.
                If f.Estado = EstadoMismaClaveOtro Then
                    ' The re-code runs in its own transaction, here or in the sister schema
                    ' depending on CambiaClave, and is counted as igualado.
                    Dim nueva As String = DarClaveNueva(If(f.CambiaClave = "AQUI", "", alla), If(f.CambiaClave = "AQUI", f.ArticuloId, f.ArticuloIdAlla), u)
                    res.Igualados += 1
                    res.Mensajes.Add($"{f.Clave}: {If(f.CambiaClave = "AQUI", f.Descripcion & " (aqui)", f.DescripcionAlla & " (en " & r.EmpresaHermana & ")")} ahora es la clave {nueva}. La clave {f.Clave} queda solo para {If(f.CambiaClave = "AQUI", f.DescripcionAlla, f.Descripcion)}.")
                    Continue For
                End If
                ' The article is read before entering the sister's schema scope, because
                ' connections opened inside that scope work on the company being supplied.
                Dim datos As DatosAqui = LeerAqui(f.ArticuloId)
                ' Bajo la empresa que se va a surtir: ahi se crean los catalogos
                ' que no haya (lineas, unidades).
                Using EnlacesEmpresaPos.EnEsquema(alla, u)
                    Using tx As NpgsqlConnection = Conexion.ObtenerConexion()
                        tx.Open()
                        ' Each row gets one transaction. If any step throws, Commit is never
                        ' reached and the row's changes are rolled back. The catch then counts the
                        ' row as omitted and the loop continues with the next row.
                        Using t As NpgsqlTransaction = tx.BeginTransaction()
                            Dim nota As String
                            If f.Estado = EstadoSoloAqui Then
                                nota = DarDeAlta(tx, t, datos) : res.DadosDeAlta += 1
                            Else
                                ' The article over there first takes the code from here, so the
                                ' next audit pairs the two articles by code.
                                If f.Estado = EstadoClaveDistinta OrElse f.Estado = EstadoParecido Then CambiarClave(tx, t, f.ArticuloIdAlla, f.Clave)
                                nota = IgualarDatos(tx, t, f.ArticuloIdAlla, datos) : res.Igualados += 1
                            End If
                            t.Commit()
                            If nota <> "" Then res.Mensajes.Add($"{f.Clave} {f.Descripcion}: {nota}")
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                res.Omitidos += 1 : res.Mensajes.Add($"{f.Clave} {f.Descripcion}: no se igualo -- {ex.GetBaseException().Message}")
            End Try
        Next

        ' Writes one log entry for the whole run, holding the three totals.
        Bitacora.RegistrarBitacora("IGUALAR_ARTICULOS_HERMANA", "cat_articulos", 0,
            $"Hacia {r.EmpresaHermana} ({alla}): {res.DadosDeAlta} dados de alta, {res.Igualados} igualados, {res.Omitidos} omitidos.")
        Return res
    End Function

    ''' <summary>
    ''' Holds a snapshot of an article here in which every catalog key is turned into something that
    ''' can be looked up over there. Codigos maps each key column to a code, or a name for brands.
    ''' The tuples carry what is needed to create a missing unit or line, and Escalas and Barras
    ''' hold the general price ranges and active barcodes.
    ''' </summary>
    Private Class DatosAqui
        Public Fila As DataRow
        Public Codigos As New Dictionary(Of String, String)()
        Public UnidadBase As (Codigo As String, Descripcion As String, Decimales As Boolean, Bascula As Boolean)
        Public UnidadAlterna As (Codigo As String, Descripcion As String, Decimales As Boolean, Bascula As Boolean)
        Public Linea As (Codigo As String, Descripcion As String)
        Public Escalas As New List(Of (Lista As String, Inferior As Decimal, Superior As Decimal, Precio As Decimal))()
        Public Barras As New List(Of (Codigo As String, Unidad As String, Cuanto As Decimal, Principal As Boolean))()
    End Class

    Private Function LeerAqui(ByVal articuloId As Integer) As DatosAqui
        Dim d As New DatosAqui()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim tb As New DataTable()
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT * FROM cat_articulos WHERE id=@a", cn))
                da.SelectCommand.Parameters.AddWithValue("@a", articuloId)
                da.Fill(tb)
            End Using
            ' The article may have been removed since the audit ran.
            If tb.Rows.Count = 0 Then Throw New InvalidOperationException("El articulo ya no existe.")
            d.Fila = tb.Rows(0)

            ' Turns a key into the code the given query returns. A null key gives "", and
            ' Convert.ToString also gives "" when the query finds no row.
            Dim aCodigo As Func(Of String, Object, String) =
                Function(sql, id)
                    If id Is DBNull.Value Then Return ""
                    Using cm As New NpgsqlCommand(sql, cn)
                        cm.Parameters.AddWithValue("@i", id)
                        Return Convert.ToString(cm.ExecuteScalar())
                    End Using
                End Function

            For Each c As String In ColumnasImpuesto
                ' Tax slots that the table here lacks get no entry, so Impuestos leaves those
                ' slots untouched over there.
                If tb.Columns.Contains(c) Then d.Codigos(c) = aCodigo("SELECT codigo::text FROM cat_impuestos WHERE id=@i", d.Fila(c))
            Next
            d.Codigos("moneda_venta_id") = aCodigo("SELECT codigo::text FROM sis_monedas WHERE id=@i", tb.Rows(0)("moneda_venta_id"))
            d.Codigos("moneda_compra_id") = aCodigo("SELECT codigo::text FROM sis_monedas WHERE id=@i", tb.Rows(0)("moneda_compra_id"))
            d.Codigos("grupo_id") = aCodigo("SELECT codigo::text FROM cat_grupos_articulo WHERE id=@i", tb.Rows(0)("grupo_id"))
            ' Brands are carried by name rather than by code, and DarDeAlta looks them up by
            ' nombre.
            d.Codigos("marca_id") = aCodigo("SELECT nombre FROM cat_marcas WHERE id=@i", tb.Rows(0)("marca_id"))
            ' The base product is carried by its code here and only resolves over there if an
            ' article with that code exists.
            If tb.Columns.Contains("producto_base_id") Then d.Codigos("producto_base_id") = aCodigo("SELECT codigo::text FROM cat_articulos WHERE id=@i", tb.Rows(0)("producto_base_id"))

            Dim uni As Func(Of Object, (Codigo As String, Descripcion As String, Decimales As Boolean, Bascula As Boolean)) =
                Function(id)
                    ' A missing or unknown unit gives an empty code, which Unidad later turns into
                    ' no unit.
                    If id Is DBNull.Value Then Return ("", "", False, False)
                    Using cm As New NpgsqlCommand("SELECT codigo::text, descripcion, permite_decimales, requiere_bascula FROM cat_unidades_medida WHERE id=@i", cn)
                        cm.Parameters.AddWithValue("@i", id)
                        Using dr As NpgsqlDataReader = cm.ExecuteReader()
                            If Not dr.Read() Then Return ("", "", False, False)
                            Return (dr.GetString(0), dr.GetString(1), dr.GetBoolean(2), dr.GetBoolean(3))
                        End Using
                    End Using
                End Function
            d.UnidadBase = uni(tb.Rows(0)("unidad_base_id"))
            d.UnidadAlterna = uni(tb.Rows(0)("unidad_alterna_id"))

            Using cm As New NpgsqlCommand("SELECT codigo::text, descripcion FROM cat_lineas_articulo WHERE id=@i", cn)
                cm.Parameters.AddWithValue("@i", tb.Rows(0)("linea_id"))
                Using dr As NpgsqlDataReader = cm.ExecuteReader()
                    ' With no matching line, Linea keeps its default value.
                    If dr.Read() Then d.Linea = (dr.GetString(0), dr.GetString(1))
                End Using
            End Using
            ' Only active ranges without a branch are read, which form the general price scale.
            Using cm As New NpgsqlCommand("SELECT l.codigo::text, r.limite_inferior, r.limite_superior, r.precio FROM cat_articulo_precios_rango r JOIN cat_listas_precios l ON l.id=r.lista_precio_id WHERE r.articulo_id=@a AND r.sucursal_id IS NULL AND r.activo", cn)
                cm.Parameters.AddWithValue("@a", articuloId)
                Using dr As NpgsqlDataReader = cm.ExecuteReader()
                    While dr.Read()
                        d.Escalas.Add((dr.GetString(0), dr.GetDecimal(1), dr.GetDecimal(2), dr.GetDecimal(3)))
                    End While
                End Using
            End Using
            ' Reads the active barcodes with their unit code, which is empty when the barcode has
            ' no unit.
            Using cm As New NpgsqlCommand("SELECT b.codigo_barras::text, COALESCE(u.codigo::text,''), b.cantidad_unidad_base, b.principal FROM cat_articulo_codigos_barras b LEFT JOIN cat_unidades_medida u ON u.id=b.unidad_id WHERE b.articulo_id=@a AND b.activo", cn)
                cm.Parameters.AddWithValue("@a", articuloId)
                Using dr As NpgsqlDataReader = cm.ExecuteReader()
                    While dr.Read()
                        d.Barras.Add((dr.GetString(0), dr.GetString(1), dr.GetDecimal(2), dr.GetBoolean(3)))
                    End While
                End Using
            End Using
        End Using
        Return d
    End Function

    Private Function Escalar(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal sql As String, ByVal ParamArray p As Object()) As Object
        Using cm As New NpgsqlCommand(sql, cn, tx)
            For i As Integer = 0 To p.Length - 1
                cm.Parameters.AddWithValue("@p" & i, If(p(i) Is Nothing, CObj(DBNull.Value), p(i)))
            Next
            Dim v As Object = cm.ExecuteScalar()
            Return If(v Is Nothing OrElse v Is DBNull.Value, Nothing, v)
        End Using
    End Function

    Private Function IdPorCodigo(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal tabla As String, ByVal columna As String, ByVal valor As String) As Integer?
        If String.IsNullOrEmpty(valor) Then Return Nothing
        ' The table and column names are pasted into the SQL, and this module only passes literals
        ' for them. The query prefers an active row, then the lowest id. For cat_marcas the
        ' Replace removes the activo ordering, so rows sort by id only. An empty value returns
        ' Nothing without querying.
        Dim v As Object = Escalar(cn, tx, $"SELECT id FROM {tabla} WHERE {columna}=@p0 ORDER BY activo DESC, id LIMIT 1".Replace(" ORDER BY activo DESC,", If(tabla = "cat_marcas", " ORDER BY", " ORDER BY activo DESC,")), valor)
        Return If(v Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(v))
    End Function

    ' La empresa (la de menor id) del esquema donde se da de alta.
    Private Function EmpresaAlla(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction) As Integer
        Return Convert.ToInt32(Escalar(cn, tx, "SELECT MIN(id) FROM tes_empresas"))
    End Function

    ''' <summary>
    ''' Finds the unit by code over there, or creates it from the data read here and adds a note. An
    ''' empty code returns Nothing, meaning no unit.
    ''' </summary>
    Private Function Unidad(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal u As (Codigo As String, Descripcion As String, Decimales As Boolean, Bascula As Boolean), ByVal notas As List(Of String)) As Integer?
        If u.Codigo = "" Then Return Nothing
        Dim id As Integer? = IdPorCodigo(cn, tx, "cat_unidades_medida", "codigo", u.Codigo)
        If id.HasValue Then Return id
        notas.Add($"se dio de alta la unidad {u.Codigo}")
        Return Convert.ToInt32(Escalar(cn, tx,
            "INSERT INTO cat_unidades_medida (empresa_id, codigo, descripcion, permite_decimales, requiere_bascula) VALUES (@p0,@p1,@p2,@p3,@p4) RETURNING id",
            {EmpresaAlla(cn, tx), u.Codigo, u.Descripcion, u.Decimales, u.Bascula}))
    End Function

    ''' <summary>
    ''' Maps each tax slot read here to the tax id over there by code. An empty slot maps to
    ''' Nothing, so the slot gets cleared. A code missing over there throws, which makes Igualar
    ''' roll back the whole row.
    ''' </summary>
    Private Function Impuestos(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal d As DatosAqui) As Dictionary(Of String, Integer?)
        Dim r As New Dictionary(Of String, Integer?)()
        For Each kv As KeyValuePair(Of String, String) In d.Codigos.Where(Function(x) ColumnasImpuesto.Contains(x.Key))
            If kv.Value = "" Then
                r(kv.Key) = Nothing
            Else
                Dim id As Integer? = IdPorCodigo(cn, tx, "cat_impuestos", "codigo", kv.Value)
                If Not id.HasValue Then Throw New InvalidOperationException($"la otra empresa no tiene el impuesto {kv.Value} (darlo de alta alla primero)")
                r(kv.Key) = id
            End If
        Next
        Return r
    End Function

    ' Las columnas que tiene cat_articulos en el esquema activo.
    Private Function ColumnasAlla(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction) As HashSet(Of String)
        Dim r As New HashSet(Of String)()
        ' Relies on current_schema(), so under the sister's scope it lists that company's columns,
        ' since the two schemas can have different columns.
        Using cm As New NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema = current_schema() AND table_name='cat_articulos'", cn, tx)
            Using d As NpgsqlDataReader = cm.ExecuteReader()
                While d.Read()
                    r.Add(d.GetString(0))
                End While
            End Using
        End Using
        Return r
    End Function

    ' Dar de alta alla el articulo de aqui: las llaves hacia catalogos se
    ' traducen por codigo (o nombre) y las columnas planas se copian cuando
    ' existen en los dos esquemas.
    Private Function DarDeAlta(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal d As DatosAqui) As String
        Dim notas As New List(Of String)()
        Dim f As DataRow = d.Fila
        ' Refuses to create the article when its code already exists over there; the existing row
        ' is locked when found.
        If Escalar(cn, tx, "SELECT id FROM cat_articulos WHERE codigo=@p0 FOR UPDATE", {Convert.ToString(f("codigo"))}) IsNot Nothing Then
            Throw New InvalidOperationException($"alla ya existe un articulo con la clave {Convert.ToString(f("codigo"))}")
        End If
        Dim empId As Integer = EmpresaAlla(cn, tx)
        ' Looks up the line by code over there and creates it with the same code and description
        ' when it is missing.
        Dim linea As Integer? = IdPorCodigo(cn, tx, "cat_lineas_articulo", "codigo", d.Linea.Codigo)
        If Not linea.HasValue Then
            linea = Convert.ToInt32(Escalar(cn, tx, "INSERT INTO cat_lineas_articulo (empresa_id, codigo, descripcion) VALUES (@p0,@p1,@p2) RETURNING id", {empId, d.Linea.Codigo, d.Linea.Descripcion}))
            notas.Add("se dio de alta la linea " & d.Linea.Codigo)
        End If

        ' Key columns are filled with ids translated by code over there. A currency, group or
        ' brand missing there goes as NULL instead of being created, unlike lines and units.
        Dim v As New Dictionary(Of String, Object)() From {
            {"empresa_id", empId}, {"codigo", f("codigo")}, {"linea_id", linea.Value},
            {"unidad_base_id", Unidad(cn, tx, d.UnidadBase, notas)},
            {"unidad_alterna_id", Unidad(cn, tx, d.UnidadAlterna, notas)},
            {"moneda_venta_id", IdPorCodigo(cn, tx, "sis_monedas", "codigo", d.Codigos("moneda_venta_id"))},
            {"moneda_compra_id", IdPorCodigo(cn, tx, "sis_monedas", "codigo", d.Codigos("moneda_compra_id"))},
            {"grupo_id", IdPorCodigo(cn, tx, "cat_grupos_articulo", "codigo", d.Codigos("grupo_id"))},
            {"marca_id", IdPorCodigo(cn, tx, "cat_marcas", "nombre", d.Codigos("marca_id"))},
            {"activo", f("activo")},
            {"fecha_captura", DateTime.Now}
        }
        For Each kv As KeyValuePair(Of String, Integer?) In Impuestos(cn, tx, d) : v(kv.Key) = kv.Value : Next
        ' The base product is only set when a code was read here; a code unknown over there
        ' becomes NULL.
        If d.Codigos.ContainsKey("producto_base_id") AndAlso d.Codigos("producto_base_id") <> "" Then
            v("producto_base_id") = IdPorCodigo(cn, tx, "cat_articulos", "codigo", d.Codigos("producto_base_id"))
        End If

        Dim cols As HashSet(Of String) = ColumnasAlla(cn, tx)
        For Each k As String In ColumnasPlanas
            ' A column is copied only when both tables have it.
            If cols.Contains(k) AndAlso f.Table.Columns.Contains(k) Then v(k) = f(k)
        Next
        ' A barcode already used by another article over there is set to NULL with a note, so the
        ' insert does not fail.
        If v.ContainsKey("codigo_barras") AndAlso v("codigo_barras") IsNot DBNull.Value AndAlso _
           Escalar(cn, tx, "SELECT 1 FROM cat_articulos WHERE codigo_barras=@p0", {Convert.ToString(v("codigo_barras"))}) IsNot Nothing Then
            notas.Add("su codigo de barras ya lo usa otro articulo alla")
            v("codigo_barras") = DBNull.Value
        End If

        ' Keys without a column over there, such as a tax slot that schema lacks, are left out of
        ' the insert.
        Dim claves As List(Of String) = v.Keys.Where(Function(k) cols.Contains(k)).ToList()
        Dim id As Integer
        Using cm As New NpgsqlCommand("INSERT INTO cat_articulos (" & String.Join(",", claves) & ") VALUES (" & _
                                      String.Join(",", claves.Select(Function(n, i) "@v" & i)) & ") RETURNING id", cn, tx)
            For i As Integer = 0 To claves.Count - 1
                ' A Nothing value, such as an id that was not found, is sent as NULL.
                cm.Parameters.AddWithValue("@v" & i, If(v(claves(i)), CObj(DBNull.Value)))
            Next
            id = Convert.ToInt32(cm.ExecuteScalar())
        End Using

        notas.AddRange(CopiarEscalas(cn, tx, id, d))
        CopiarBarras(cn, tx, id, d)
        ' The "dado de alta" note goes first, ahead of the notes about created catalogs.
        notas.Insert(0, "dado de alta")
        Return String.Join("; ", notas)
    End Function

    ' Se copian solo las escalas generales de precios (las que no son de una sucursal).
    Private Function CopiarEscalas(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloAllaId As Integer, ByVal d As DatosAqui) As List(Of String)
        Dim notas As New List(Of String)()
        For Each e In d.Escalas
            Dim lista As Integer? = IdPorCodigo(cn, tx, "cat_listas_precios", "codigo", e.Lista)
            If Not lista.HasValue Then
                notas.Add($"la lista de precios {e.Lista} no existe alla")
                Continue For
            End If
            ' ON CONFLICT DO NOTHING skips a range that already exists over there, which matters
            ' when IgualarDatos reactivates an article.
            Escalar(cn, tx,
                "INSERT INTO cat_articulo_precios_rango (articulo_id, sucursal_id, lista_precio_id, limite_inferior, limite_superior, precio) " & _
                "VALUES (@p0, NULL, @p1, @p2, @p3, @p4) ON CONFLICT DO NOTHING",
                {articuloAllaId, lista.Value, e.Inferior, e.Superior, e.Precio})
        Next
        ' An article with no general scale here gets no prices over there, so a note asks for them
        ' to be entered there.
        If d.Escalas.Count = 0 Then notas.Add("aqui no tiene escala general de precios: capturala alla")
        Return notas
    End Function

    Private Sub CopiarBarras(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloAllaId As Integer, ByVal d As DatosAqui)
        For Each b In d.Barras
            ' An empty unit code gives Nothing, and the barcode is stored with no unit. A barcode
            ' already used over there is skipped without a note.
            Dim u As Integer? = IdPorCodigo(cn, tx, "cat_unidades_medida", "codigo", b.Unidad)
            Escalar(cn, tx,
                "INSERT INTO cat_articulo_codigos_barras (articulo_id, codigo_barras, unidad_id, cantidad_unidad_base, principal) " & _
                "VALUES (@p0,@p1,@p2,@p3,@p4) ON CONFLICT (codigo_barras) DO NOTHING",
                {articuloAllaId, b.Codigo, u, b.Cuanto, b.Principal})
        Next
    End Sub

    ' Da una clave nueva al articulo, aqui (esquema vacio) o en la otra empresa,
    ' con el mismo consecutivo de claves del Punto de Venta.
    Private Function DarClaveNueva(ByVal esquema As String, ByVal articuloId As Integer, ByVal usuarioId As Integer) As String
        ' With an empty schema no scope is opened, because Using accepts Nothing, and the change
        ' is made here.
        Using If(esquema = "", Nothing, EnlacesEmpresaPos.EnEsquema(esquema, usuarioId))
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using tx As NpgsqlTransaction = cn.BeginTransaction()
                    ' Locks the article row for the duration of the code change.
                    If Escalar(cn, tx, "SELECT id FROM cat_articulos WHERE id=@p0 FOR UPDATE", {articuloId}) Is Nothing _
                       Then Throw New InvalidOperationException("el articulo ya no existe")
                    Dim empId As Integer = EmpresaAlla(cn, tx)
                    ' Takes the next article code from CodigosPos.AsegurarCodigo for the company
                    ' with the lowest id in that schema.
                    Dim nuevo As String = CodigosPos.AsegurarCodigo(cn, tx, "articulos", empId, "")
                    Escalar(cn, tx, "UPDATE cat_articulos SET codigo=@p0 WHERE id=@p1", {nuevo, articuloId})
                    tx.Commit()
                    Return nuevo
                End Using
            End Using
        End Using
    End Function

    Private Sub CambiarClave(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal articuloAllaId As Integer, ByVal clave As String)
        ' Refuses when another article over there already uses the code. The article itself is
        ' excluded, so applying a code it already has passes.
        If Escalar(cn, tx, "SELECT id FROM cat_articulos WHERE codigo=@p0 AND id<>@p1", {clave, articuloAllaId}) IsNot Nothing Then
            Throw New InvalidOperationException($"alla la clave {clave} ya la usa otro articulo")
        End If
        Escalar(cn, tx, "UPDATE cat_articulos SET codigo=@p0 WHERE id=@p1", {clave, articuloAllaId})
    End Sub

    ' Igualar los datos del producto que ya esta alla a los de aqui: las columnas
    ' del alta, el codigo de barras, los impuestos, la unidad (solo si alla no
    ' tiene movimientos) y, si esta inactivo, se reactiva.
    Private Function IgualarDatos(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                  ByVal articuloAllaId As Integer, ByVal d As DatosAqui) As String
        Dim notas As New List(Of String)()
        Dim f As DataRow = d.Fila
        ' Locks the article over there before changing it, and stops the row if the article is
        ' gone.
        If Escalar(cn, tx, "SELECT id FROM cat_articulos WHERE id=@p0 FOR UPDATE", {articuloAllaId}) Is Nothing Then
            Throw New InvalidOperationException("el articulo de la otra empresa ya no existe")
        End If
        Dim cols As HashSet(Of String) = ColumnasAlla(cn, tx)

        ' Only the matched columns that both tables have are updated; every other column of the
        ' article over there stays as it is.
        Dim p As List(Of String) = ColumnasIgualar.Where(Function(c) cols.Contains(c) AndAlso f.Table.Columns.Contains(c)).ToList()
        Using cm As New NpgsqlCommand("UPDATE cat_articulos SET " & String.Join(", ", p.Select(Function(n, i) n & "=@v" & i)) & " WHERE id=@id", cn, tx)
            For i As Integer = 0 To p.Count - 1
                ' Values come straight from the row read here, NULL included.
                cm.Parameters.AddWithValue("@v" & i, f(p(i)))
            Next
            cm.Parameters.AddWithValue("@id", articuloAllaId)
            cm.ExecuteNonQuery()
        End Using

        Dim cod As String = If(f("codigo_barras") Is DBNull.Value, "", Convert.ToString(f("codigo_barras")))
        ' An empty barcode here leaves the barcode over there untouched.
        If cod <> "" Then
            If Escalar(cn, tx, "SELECT 1 FROM cat_articulos WHERE codigo_barras=@p0 AND id<>@p1", {cod, articuloAllaId}) Is Nothing Then
                Escalar(cn, tx, "UPDATE cat_articulos SET codigo_barras=@p0 WHERE id=@p1", {cod, articuloAllaId})
            Else
                notas.Add("su codigo de barras ya lo usa otro articulo alla")
            End If
        End If

        Dim imps As Dictionary(Of String, Integer?) = Impuestos(cn, tx, d)
        Dim impDistinto As Boolean = False
        For Each kv As KeyValuePair(Of String, Integer?) In imps
            ' Compares slot by slot with the current ids over there. A single difference rewrites
            ' all the slots together.
            Dim actual As Object = Escalar(cn, tx, $"SELECT {kv.Key} FROM cat_articulos WHERE id=@p0", {articuloAllaId})
            If Not Nullable.Equals(If(actual Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(actual)), kv.Value) Then impDistinto = True
        Next
        If impDistinto Then
            Using cm As New NpgsqlCommand("UPDATE cat_articulos SET " & String.Join(", ", imps.Keys.Select(Function(k) k & "=@" & k)) & " WHERE id=@id", cn, tx)
                For Each kv As KeyValuePair(Of String, Integer?) In imps
                    cm.Parameters.AddWithValue("@" & kv.Key, If(kv.Value.HasValue, CType(kv.Value, Object), DBNull.Value))
                Next
                cm.Parameters.AddWithValue("@id", articuloAllaId)
                ' The tax update runs inside PreciosPos.ConservandoNeto, which receives it as a
                ' delegate.
                PreciosPos.ConservandoNeto(cn, tx, Function() cm.ExecuteNonQuery())
            End Using
            notas.Add("impuestos igualados conservando el precio neto")
        End If

        ' Units are resolved, and created if missing, before the comparison. A null unit over
        ' there reads as 0 and so matches a missing unit here.
        Dim ub As Integer? = Unidad(cn, tx, d.UnidadBase, notas)
        Dim ua As Integer? = Unidad(cn, tx, d.UnidadAlterna, notas)
        Dim vb As Object = Escalar(cn, tx, "SELECT unidad_base_id FROM cat_articulos WHERE id=@p0", {articuloAllaId})
        Dim va As Object = Escalar(cn, tx, "SELECT unidad_alterna_id FROM cat_articulos WHERE id=@p0", {articuloAllaId})
        Dim fa As Decimal = Convert.ToDecimal(Escalar(cn, tx, "SELECT factor_conversion FROM cat_articulos WHERE id=@p0", {articuloAllaId}))
        ' A null factor here counts as 1, as the audit reads it.
        Dim fb As Decimal = If(f("factor_conversion") Is DBNull.Value, 1D, Convert.ToDecimal(f("factor_conversion")))
        Dim unDistinta As Boolean = (Convert.ToInt32(vb) <> ub.GetValueOrDefault() OrElse _
            Not Object.Equals(If(va Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(va)), ua) OrElse _
            fa <> fb)
        If unDistinta Then
            ' Any inventory movement or sales detail line over there blocks the unit change, since
            ' those records already use the current unit.
            If Escalar(cn, tx, "SELECT 1 FROM inv_movimientos_inventario WHERE articulo_id=@p0 UNION ALL SELECT 1 FROM ven_documentos_detalle WHERE articulo_id=@p0 LIMIT 1", {articuloAllaId}) IsNot Nothing Then
                notas.Add("la unidad NO se cambio: alla ya tiene movimientos con la suya")
            Else
                ' Base unit, alternate unit and factor are written together so they stay
                ' consistent with each other.
                Escalar(cn, tx, "UPDATE cat_articulos SET unidad_base_id=@p0, unidad_alterna_id=@p1, factor_conversion=@p2 WHERE id=@p3", {ub, ua, fb, articuloAllaId})
                notas.Add("unidad igualada")
            End If
        End If

        ' Before reactivating, a general price scale is copied from here if the article over there
        ' has no active one. The update also clears desactivado_por_impuestos.
        If Not CBool(Escalar(cn, tx, "SELECT activo FROM cat_articulos WHERE id=@p0", {articuloAllaId})) Then
            If Escalar(cn, tx, "SELECT 1 FROM cat_articulo_precios_rango WHERE articulo_id=@p0 AND sucursal_id IS NULL AND activo LIMIT 1", {articuloAllaId}) Is Nothing Then
                notas.AddRange(CopiarEscalas(cn, tx, articuloAllaId, d))
            End If
            Escalar(cn, tx, "UPDATE cat_articulos SET activo=true, desactivado_por_impuestos=false WHERE id=@p0", {articuloAllaId})
            notas.Add("activado alla")
        End If
        Return String.Join("; ", notas)
    End Function
End Module

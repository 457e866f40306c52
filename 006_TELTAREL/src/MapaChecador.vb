''' <summary>
''' Mapa de traslado producido por el analizador (database/mapa_checador.json) y
''' entregado con el importador como recurso incrustado. Indica a que destino van
''' las tablas, las columnas y los valores, y que no viaja.
''' </summary>
Public Class MapaChecador
    ''' <summary>
    ''' Seven table names held in one shared set for every instance, matched without regard to
    ''' letter case.
    ''' </summary>
    Public Shared ReadOnly TablasCompartidas As New HashSet(Of String)(
        New String() {"usuarios", "permisos", "formularios", "usuario_sucursales",
                      "sucursales", "empresa_configuracion", "bitacora"},
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Maps a source table to its first destination table; DestinosDe lists this entry ahead of the
    ''' one in SegundoDestino.
    ''' </summary>
    Public ReadOnly Property Tablas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property SegundoDestino As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keys are "table.column" in the source and values are "table.column" in the destination;
    ''' ResolverColumna splits the value on the dot and reads the two parts.
    ''' </summary>
    Public ReadOnly Property Columnas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property ColumnasNoViajan As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property TablasNoViajan As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keyed by "table.column"; each inner map turns a source value's text into the string that
    ''' replaces it.
    ''' </summary>
    Public ReadOnly Property Valores As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Public Property EsquemaMinimo As Integer
    ''' <summary>
    ''' For each table, the key columns read from the "llave" array and the text read from "orden".
    ''' </summary>
    Public ReadOnly Property UnaPorLlave As New Dictionary(Of String, (Llave As List(Of String), Orden As String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Carga el mapa vigente del recurso incrustado. El importador solo puede
    ''' construirse contra un mapa: sin el, no hay traslado posible.
    ''' </summary>
    Public Shared Function Cargar() As MapaChecador
        ' GetManifestResourceStream returns Nothing when no resource has this name, which is
        ' turned into the exception below.
        Using flujo = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("mapa_checador.json")
            If flujo Is Nothing Then
                Throw New InvalidOperationException(
                    "El importador se compilo sin el mapa (database/mapa_checador.json). " &
                    "Sin mapa no hay importacion posible.")
            End If
            Using doc = Text.Json.JsonDocument.Parse(flujo)
                Dim raiz = doc.RootElement
                ' Only "esquema_minimo" is required: GetProperty throws if it is absent. Every
                ' other section is optional and leaves its collection empty when missing.
                Dim mapa As New MapaChecador With {.EsquemaMinimo = raiz.GetProperty("esquema_minimo").GetInt32()}
                LlenarDiccionario(raiz, "tablas", mapa.Tablas)
                LlenarDiccionario(raiz, "segundo_destino", mapa.SegundoDestino)
                LlenarDiccionario(raiz, "columnas", mapa.Columnas)
                LlenarDiccionario(raiz, "columnas_no_viajan", mapa.ColumnasNoViajan)
                LlenarDiccionario(raiz, "tablas_no_viajan", mapa.TablasNoViajan)
                If raiz.TryGetProperty("valores", Nothing) Then
                    For Each conjunto In raiz.GetProperty("valores").EnumerateObject()
                        ' Entries whose name starts with an underscore are not data and are
                        ' skipped, as in the other sections.
                        If conjunto.Name.StartsWith("_") Then Continue For
                        Dim mapaConjunto As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For Each par In conjunto.Value.EnumerateObject()
                            ' If a name repeats, the indexer assignment makes the last value win.
                            mapaConjunto(par.Name) = par.Value.GetString()
                        Next
                        mapa.Valores(conjunto.Name) = mapaConjunto
                    Next
                End If
                If raiz.TryGetProperty("una_por_llave", Nothing) Then
                    For Each ordenPorTabla In raiz.GetProperty("una_por_llave").EnumerateObject()
                        If ordenPorTabla.Name.StartsWith("_") Then Continue For
                        Dim llave As New List(Of String)()
                        ' Each table entry must hold a "llave" array of strings and an "orden"
                        ' string, or GetProperty throws.
                        For Each columnaLlave In ordenPorTabla.Value.GetProperty("llave").EnumerateArray()
                            llave.Add(columnaLlave.GetString())
                        Next
                        mapa.UnaPorLlave(ordenPorTabla.Name) = (llave, ordenPorTabla.Value.GetProperty("orden").GetString())
                    Next
                End If
                Return mapa
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Copies one flat JSON object of string values into the target dictionary, skipping names that
    ''' start with an underscore.
    ''' </summary>
    Private Shared Sub LlenarDiccionario(raiz As Text.Json.JsonElement, nombre As String, destino As Dictionary(Of String, String))
        If Not raiz.TryGetProperty(nombre, Nothing) Then Return
        For Each par In raiz.GetProperty(nombre).EnumerateObject()
            If par.Name.StartsWith("_") Then Continue For
            destino(par.Name) = par.Value.GetString()
        Next
    End Sub

    ''' <summary>
    ''' Nombres candidatos para una columna: primero ella misma, luego sus variantes
    ''' id_x como x_id y x_id como id_x.
    ''' </summary>
    Public Shared Function Candidatos(columna As String) As List(Of String)
        ' For "id_tipo_pago" the list becomes id_tipo_pago, tipo_pago_id, pago_id, tipo_id,
        ' tipo_pago_id. The repeated name does no harm, because callers stop at the first match.
        Dim lista As New List(Of String) From {columna}
        If columna.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
            Dim partes = columna.Substring(3).Split("_"c)
            ' Goes from the longest prefix down to one part, so fuller names are tried before
            ' shorter ones.
            For i = partes.Length To 1 Step -1
                lista.Add(String.Join("_"c, partes.Take(i)) & "_id")
                lista.Add(String.Join("_"c, partes.Skip(i - 1)) & "_id")
            Next
        End If
        If columna.EndsWith("_id", StringComparison.OrdinalIgnoreCase) Then
            lista.Add("id_" & columna.Substring(0, columna.Length - 3))
        End If
        Return lista
    End Function

    Public Function ResolverColumna(tablaOrigen As String, columna As String,
            columnasDestino As Dictionary(Of String, HashSet(Of String))) As (Tabla As String, Columna As String)
        Dim clave = tablaOrigen & "." & columna
        ' An excluded column returns no destination, even if the explicit map or the name search
        ' could place it.
        If ColumnasNoViajan.ContainsKey(clave) Then Return (Nothing, Nothing)
        If Columnas.ContainsKey(clave) Then
            Dim partes = Columnas(clave).Split("."c)
            ' An explicit mapping is used only if that table and column exist in the destination.
            ' If they do not, no name search follows and the result is (Nothing, Nothing).
            If columnasDestino.ContainsKey(partes(0)) AndAlso columnasDestino(partes(0)).Contains(partes(1)) Then
                Return (partes(0), partes(1).ToLowerInvariant())
            End If
            Return (Nothing, Nothing)
        End If
        ' Without an explicit mapping, the destinations are tried in order, first and then second,
        ' and for each one the candidate names in order. The first name found wins and is returned
        ' in lower case.
        For Each destino In DestinosDe(tablaOrigen)
            If columnasDestino.ContainsKey(destino) Then
                For Each candidato In Candidatos(columna)
                    If columnasDestino(destino).Contains(candidato) Then
                        Return (destino, candidato.ToLowerInvariant())
                    End If
                Next
            End If
        Next
        Return (Nothing, Nothing)
    End Function

    Public Function NoViaja(tablaOrigen As String, columna As String) As Boolean
        Return ColumnasNoViajan.ContainsKey(tablaOrigen & "." & columna)
    End Function

    Public Function TraducirValor(tablaOrigen As String, columnaOrigen As String, valor As Object) As Object
        ' Null and DBNull pass through unchanged, before any lookup.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return valor
        Dim clave = tablaOrigen & "." & columnaOrigen
        If Not Valores.ContainsKey(clave) Then Return valor
        Dim mapa = Valores(clave)
        ' The lookup uses the value's text, so the number 1 matches the key "1". A match returns a
        ' String, which can change the value's type, and a value with no match comes back as it
        ' was.
        Dim llave = valor.ToString()
        If mapa.ContainsKey(llave) Then Return mapa(llave)
        Return valor
    End Function

    Public Function DestinosDe(tablaOrigen As String) As List(Of String)
        ' Holds zero, one or two destinations, with the Tablas entry first.
        Dim lista As New List(Of String)
        If Tablas.ContainsKey(tablaOrigen) Then lista.Add(Tablas(tablaOrigen))
        If SegundoDestino.ContainsKey(tablaOrigen) Then lista.Add(SegundoDestino(tablaOrigen))
        Return lista
    End Function
End Class

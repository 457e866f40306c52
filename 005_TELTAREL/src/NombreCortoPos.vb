' Derives a short display name for each catalog article from its description and keeps those names
' from colliding. Contraer is the shared core: Limpiar normalizes quantities and packing, Unificar
' merges known abbreviations, and each word is then cut to a few letters unless it is short or a
' presentation token. Calcular works on all rows loaded by Cargar and first drops the trailing
' presentation when the bare name is unique. It then re-contracts colliding groups with more
' letters until they separate or the cap is reached, and falls back to the full description.
' ObtenerVistaPrevia and Generar both run Cargar then Calcular on one open connection, while
' SugerirParaAlta checks a single description against the names already stored.
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Generador BATCH de nombres cortos: PRECALCULA la columna
''' cat_articulos.nombre_corto a partir de la descripcion, cuidando que no
''' colisionen en el catalogo (de lo contrario dos articulos se verian igual).
''' </summary>
Public Module NombreCortoPos

    ''' <summary>
    ''' Letters kept from a long word when it is cut; the collision passes start at one more than
    ''' this.
    ''' </summary>
    Public Const LetrasBase As Integer = 3
    ''' <summary>
    ''' A word with at most this many letters (digits and symbols not counted) is kept whole.
    ''' </summary>
    Private Const EnteraBase As Integer = 5
    ''' <summary>
    ''' Highest letter count tried before a colliding name falls back to its full description.
    ''' </summary>
    Private Const LetrasTope As Integer = 12
    ''' <summary>
    ''' Single-line length limit, used for the preview's "No entra en un renglon" state and to keep
    ''' a lone descriptive word uncut.
    ''' </summary>
    Public Const LargoObjetivo As Integer = 16

    Private Const Unidades As String = "(?:KG|KILOS?|GRS|GR|LTS|LT|LITROS?|ML|PZS|PZ|PIEZAS?)"

    ''' <summary>
    ''' Matched after trimming dots and ignoring case, so "de" or "DEL." are also dropped.
    ''' </summary>
    Private ReadOnly Conectores As New HashSet(Of String)(
        {"DE", "DEL", "LA", "EL", "LOS", "LAS", "Y", "CON", "EN", "A", "PARA", "AL", "P/"},
        StringComparer.OrdinalIgnoreCase)

    ' ----------------------------- Contraccion -----------------------------

    Public Function Contraer(ByVal descripcion As String,
                             Optional ByVal letras As Integer = LetrasBase,
                             Optional ByVal entera As Integer = EnteraBase) As String
        Dim u As String = Unificar(Limpiar(descripcion))
        If u.Length = 0 Then Return ""

        Dim trozos = u.Split(" "c)

        Dim det = trozos.Where(Function(p) p.Length > 0 AndAlso Not Conectores.Contains(p.Trim("."c))).ToList()
        ' If every word is a connector, they are all kept so the result is not empty.
        If det.Count = 0 Then det = trozos.Where(Function(p) p.Length > 0).ToList()

        Dim cola = det.Where(Function(p) Not EsPresentacion(p)).ToList()
        ' When only one descriptive word remains, e.g. "ALPISTE 1KG", it is kept whole because
        ' cutting it would lose the only distinguishing text.
        Dim colaUnica As Boolean = (cola.Count = 1 AndAlso cola(0).Length <= LargoObjetivo)

        ' Collapses doubled spaces and trims edge punctuation left by cuts. For example,
        ' "CROQUETAS PARA PERRO ADULTO 20 KG" becomes "CRO PERRO ADU 20KG": PARA is dropped, PERRO
        ' has 5 letters and stays, and 20KG is presentation.
        Return Regex.Replace(String.Join(" ", det.Select(
            Function(p) If(colaUnica AndAlso Not EsPresentacion(p), p, ContraerPalabra(p, letras, entera)))
        ), "\s+", " ").Trim(" "c, "."c, ","c, "-"c)
    End Function

    Private Function Limpiar(ByVal t As String) As String
        t = Regex.Replace(If(t, ""), "\s+", " ").Trim()
        If t.Length = 0 Then Return t
        ' A letter fused to CJ plus a digit is split off, so "XCJ12" becomes "X CJ12".
        t = Regex.Replace(t, "([A-ZÁÉÍÓÚÑ])CJ(\d)", "$1 CJ$2")
        ' Glues a number to its unit and uppercases the unit, so "20 kg" becomes "20KG".
        t = Regex.Replace(t, "(\d+(?:\.\d+)?)\s*((?:KG|KILOS?|GRS|GR|LTS|LT|LITROS?|ML|PZS|PZ|PIEZAS?))\b",
                    Function(m) m.Groups(1).Value & m.Groups(2).Value.ToUpperInvariant(), RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "(\d+(?:\.\d+)?)(?:KILOS|KILO)\b", "$1KG", RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "(\d+(?:\.\d+)?)(?:LITROS|LITRO|LTS)\b", "$1LT", RegexOptions.IgnoreCase)
        ' Case-sensitive; "1KG + 1KG" becomes "1+1KG", keeping only the second unit.
        t = Regex.Replace(t, "(\d+(?:\.\d+)?)(KG|LT|GR)\s*\+\s*(\d+(?:\.\d+)?)\s*(KG|LT|GR)\b", "$1+$3$4")
        t = Regex.Replace(t, "\bCJ\s+(\d)", "CJ$1")
        t = Regex.Replace(t, "\bPAQ\.?\s+(\d)", "PAQ$1")
        t = Regex.Replace(t, "\bA\s+GRANEL\b|\bAGRANEL\b", "GRANEL", RegexOptions.IgnoreCase)
        Return Regex.Replace(t, "\s+", " ").Trim()
    End Function

    Private Function Unificar(ByVal t As String) As String
        If t.Length = 0 Then Return t
        ' Case-sensitive, and only when CAC follows another word, so a leading CAC is left alone.
        t = Regex.Replace(t, "(?<=\S )\bCAC\b", "CACHORRO")
        t = Regex.Replace(t, "\b(CAHORRO|CACH)\b", "CACHORRO", RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "\b(ADUL|AD)\b", "ADULTO", RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "\bRAZAS?\s+PEQUEÑAS?\b", "RP", RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "\bR\s*/\s*P\b", "RP")
        t = Regex.Replace(t, "\bMOLID\b", "MOLIDO", RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "\bGIR\b", "GIRASOL")
        Return Regex.Replace(t, "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' A token is presentation if it has any digit or no letter at all, e.g. "20KG", "CJ12", "+" or
    ''' "-".
    ''' </summary>
    Private Function EsPresentacion(ByVal p As String) As Boolean
        Return Regex.IsMatch(p, "\d") OrElse Not Regex.IsMatch(p, "[A-Za-zÁÉÍÓÚÜÑñáéíóúü]")
    End Function

    Private Function ContraerPalabra(ByVal p As String, ByVal letras As Integer, ByVal entera As Integer) As String
        If EsPresentacion(p) Then Return p
        ' Letters are counted with symbols removed, so "P/PERRO" counts 6 letters and gets cut.
        If Regex.Replace(p, "[^A-Za-zÁÉÍÓÚÜÑñáéíóúü]", "").Length <= entera Then Return p
        Return If(p.Length <= letras, p, p.Substring(0, letras))
    End Function

    ''' <summary>
    ''' Splits trailing presentation tokens off a name: "CRO PERRO ADU 20KG" gives ("CRO PERRO ADU",
    ''' "20KG").
    ''' </summary>
    Private Function PartirCola(ByVal t As String) As (Nombre As String, Norma As String)
        Dim iguales = t.Split(" "c).Where(Function(x) x.Length > 0).ToList()
        Dim norma As New List(Of String)
        ' Always leaves at least one token, so a name made only of presentation stays in Nombre.
        While iguales.Count > 1 AndAlso EsPresentacion(iguales(iguales.Count - 1))
            norma.Insert(0, iguales(iguales.Count - 1))
            iguales.RemoveAt(iguales.Count - 1)
        End While
        Return (String.Join(" ", iguales), String.Join(" ", norma))
    End Function

    ' ----------------------------- Catalogo -----------------------------

    Private Class Fila
        Public Property Id As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Actual As String
        Public Property Propuesto As String
    End Class

    Private Function Cargar(ByVal cn As NpgsqlConnection) As List(Of Fila)
        Dim filas As New List(Of Fila)
        ' The fixed WHERE TRUE gives the empresa fragment a clause to append to. The codigo cast
        ' and the COALESCE calls let GetString read every column without hitting a non-text type
        ' or NULL.
        Dim sql As String = "SELECT id, codigo::text, COALESCE(descripcion,''), COALESCE(nombre_corto,'') " &
            "FROM cat_articulos WHERE TRUE" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY id"
        Using cmd As New NpgsqlCommand(sql, cn), dr As NpgsqlDataReader = cmd.ExecuteReader()
            While dr.Read()
                filas.Add(New Fila With {.Id = dr.GetInt32(0), .Codigo = dr.GetString(1),
                                         .Descripcion = dr.GetString(2), .Actual = dr.GetString(3)})
            End While
        End Using
        Return filas
    End Function

    ''' <summary>
    ''' Comparison key: upper case with accents, Ü and Ñ replaced, so "Ñame" and "NAME" collide.
    ''' </summary>
    Private Function Llave(ByVal t As String) As String
        Dim r As String = If(t, "").ToUpperInvariant()
        ' The two strings pair up by position, so they must keep the same length and order.
        Dim con As String = "ÁÉÍÓÚÜÑ", sin As String = "AEIOUUN"
        For i = 0 To con.Length - 1
            r = r.Replace(con(i), sin(i))
        Next
        Return r
    End Function

    ''' <summary>Descripcion en mayusculas y SIN espacios, para comparar
    ''' ignorando el formato.</summary>
    Private Function DescNormalizada(ByVal t As String) As String
        Return Llave(Regex.Replace(If(t, ""), "\s+", ""))
    End Function

    ''' <summary>
    ''' Fills Propuesto for every row, and the passes must run in this order. The presentation-free
    ''' name is only applied once its uniqueness is known, and the widening passes then work on
    ''' whatever still collides.
    ''' </summary>
    Private Sub Calcular(ByVal filas As List(Of Fila))
        For Each w In filas
            w.Propuesto = Contraer(w.Descripcion)
        Next
        Dim cont As New Dictionary(Of String, Integer)()
        Dim cuerpos As New HashSet(Of String)()
        Dim nombreDe As New Dictionary(Of Integer, String)()

        For Each f In filas
            Dim pc = PartirCola(f.Propuesto)
            nombreDe(f.Id) = pc.Nombre
            Dim k = Llave(pc.Nombre)
            cont(k) = If(cont.ContainsKey(k), cont(k), 0) + 1
            Dim pal = k.Split(" "c)
            ' Records every proper word-prefix of the name. For "CRO PERRO ADU" it adds "CRO" and
            ' "CRO PERRO", so a shorter name that is the start of another one keeps its
            ' presentation.
            For i = 1 To pal.Length - 1
                cuerpos.Add(String.Join(" ", pal.Take(i)))
            Next
        Next

        ' SIN colision y sin ser el principio de otro nombre: se deja el
        ' nombre sin su presentacion.
        For Each f In filas
            Dim n = nombreDe(f.Id)
            ' An empty name, a repeated one or one that starts another name keeps the full
            ' contracted form.
            If n.Length > 0 AndAlso cont(Llave(n)) = 1 AndAlso Not cuerpos.Contains(Llave(n)) Then
                f.Propuesto = n
            End If
        Next

        Dim letras As Integer = LetrasBase + 1
        While letras <= LetrasTope
            Dim cambiado As Boolean = False
            ' Each colliding group is re-contracted from its descriptions with the current letter
            ' count, which also restores the presentation tokens.
            For Each g In filas.GroupBy(Function(x) Llave(x.Propuesto)).Where(Function(x) x.Count() > 1)

                ' Rows whose descriptions differ only in spacing, case or accents are true
                ' duplicates and are left colliding.
                If g.Select(Function(x) DescNormalizada(x.Descripcion)).Distinct().Count() = 1 Then
                    Continue For
                End If

                cambiado = True
                For Each f In g
                    f.Propuesto = Contraer(f.Descripcion, letras)
                Next
            Next
            ' Stops at the first pass with no group of differing descriptions; otherwise it runs
            ' up to LetrasTope.
            If Not cambiado Then Exit While
            letras += 1
        End While

        For Each g In filas.GroupBy(Function(x) Llave(x.Propuesto)).Where(Function(x) x.Count() > 1)
            If g.Select(Function(x) DescNormalizada(x.Descripcion)).Distinct().Count() = 1 Then
                Continue For
            End If
            For Each f In g
                ' The last resort is the description with its spacing collapsed, which may exceed
                ' LargoObjetivo.
                f.Propuesto = Regex.Replace(f.Descripcion, "\s+", " ").Trim()
            Next
        Next
    End Sub

    ' ----------------------------- Vista previa -----------------------------

    Public Function ObtenerVistaPrevia() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("codigo", GetType(String))
        dt.Columns.Add("descripcion", GetType(String))
        dt.Columns.Add("nombre_corto_actual", GetType(String))
        dt.Columns.Add("propuesto", GetType(String))
        dt.Columns.Add("largo", GetType(Integer))
        dt.Columns.Add("estado", GetType(String))

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim filas = Cargar(cn)
            Calcular(filas)
            ' Includes groups left colliding because their descriptions match, so those rows are
            ' also flagged.
            Dim dupIds = filas.GroupBy(Function(x) Llave(x.Propuesto)).Where(Function(g) g.Count() > 1) _
                              .SelectMany(Function(g) g.Select(Function(x) x.Id)).ToHashSet()

            For Each f In filas
                ' The later checks override this state, so a duplicate outranks an overlong name,
                ' which outranks the comparison with the current value.
                Dim estado As String = If(f.Actual.Trim().Length = 0, "Sin capturar",
                                          If(String.Equals(f.Actual.Trim(), f.Propuesto, StringComparison.OrdinalIgnoreCase),
                                             "Ya coincide", "Cambia"))
                If f.Propuesto.Length > LargoObjetivo Then estado = "No entra en un renglon"
                If dupIds.Contains(f.Id) Then estado = "Duplicado en el catalogo"
                dt.Rows.Add(f.Codigo, f.Descripcion, f.Actual, f.Propuesto, f.Propuesto.Length, estado)
            Next
        End Using
        Return dt
    End Function

    ''' <param name="soloVacios">True = solo llena los articulos sin nombre
    ''' corto previo (campos vacios), respetando lo ya capturado; False =
    ''' recalcula todos pisando lo previo.</param>
    Public Function Generar(ByVal soloVacios As Boolean) As (Actualizados As Integer, Respetados As Integer, Duplicados As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim filas = Cargar(cn)
            Calcular(filas)
            ' Counts every row in a colliding group, not the number of groups.
            Dim duplicadosN = filas.GroupBy(Function(x) Llave(x.Propuesto)).Where(Function(g) g.Count() > 1) _
                                   .Sum(Function(g) g.Count())

            Dim cambios As Integer = 0, respetados As Integer = 0
            ' All updates commit together; if any one throws, the transaction is disposed without
            ' commit and nothing is kept.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                For Each f In filas
                    If soloVacios AndAlso f.Actual.Trim().Length > 0 Then
                        respetados += 1
                        Continue For
                    End If
                    ' This is an exact, case-sensitive match, unlike the preview's trimmed
                    ' case-insensitive one, so a row shown as "Ya coincide" can still be
                    ' rewritten.
                    If String.Equals(f.Actual, f.Propuesto, StringComparison.Ordinal) Then
                        respetados += 1
                        Continue For
                    End If
                    Using up As New NpgsqlCommand("UPDATE cat_articulos SET nombre_corto=@n WHERE id=@id" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn, tx)
                        up.Parameters.AddWithValue("@n", f.Propuesto)
                        up.Parameters.AddWithValue("@id", f.Id)
                        ' Adds the affected row count, which can be 0 if the empresa fragment
                        ' excludes the row.
                        cambios += up.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
            Return (cambios, respetados, duplicadosN)
        End Using
    End Function

    ' -------------------- Sugerencia al capturar en el ABC --------------------

    ''' <summary>
    ''' Sugiere para UN articulo NUEVO o ya guardado (su propia fila excluida)
    ''' el nombre corto que conviene capturar: el mas expresivo que NO
    ''' colisione contra lo que ya hay en el catalogo. Nunca inventa tokens
    ''' ausentes: solo toma la descripcion propia y la recorta hasta
    ''' encontrar uno libre.
    ''' </summary>
    Public Function SugerirParaAlta(ByVal descripcion As String, Optional ByVal excluirArticuloId As Integer = 0) As String
        ' Contraer turns a null or blank description into "", so the fallback below never gets
        ' null.
        Dim sugerido As String = Contraer(descripcion)
        If sugerido.Length = 0 Then Return ""
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Compares against the stored nombre_corto values, not against proposals, and keeps
            ' the presentation in the candidate, unlike Calcular.
            Dim tomados = Cargar(cn).Where(Function(f) f.Id <> excluirArticuloId) _
                                    .Select(Function(f) Llave(f.Actual)).ToHashSet()
            If Not tomados.Contains(Llave(sugerido)) Then Return sugerido
            ' Tries 4 to 12 letters per cut word and returns the first candidate whose key is
            ' free.
            Dim letras As Integer = LetrasBase + 1
            While letras <= LetrasTope
                Dim candidato As String = Contraer(descripcion, letras)
                If Not tomados.Contains(Llave(candidato)) Then Return candidato
                letras += 1
            End While
            ' When every width collides, the full description with its spacing collapsed is
            ' returned even if it is taken.
            Return Regex.Replace(descripcion, "\s+", " ").Trim()
        End Using
    End Function
End Module

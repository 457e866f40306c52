Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>Diccionario de idioma: formularios, paginas y textos por llave normalizada.</summary>
Public Class IdiomaDiccionarioDTO
    Public Property Formularios As List(Of String)
    Public Property Paginas As List(Of String)
    Public Property Textos As Dictionary(Of String, String)

    ''' <summary>
    ''' Lists start empty, so a missing folder or files without these sections still give a usable
    ''' dictionary.
    ''' </summary>
    Public Sub New()
        Formularios = New List(Of String)()
        Paginas = New List(Of String)()
        Textos = New Dictionary(Of String, String)()
    End Sub
End Class

'=========================================================================================
'   MODULO DE IDIOMA
'   Diccionario de traducciones en archivos json y traduccion de textos con Mostrar()
'=========================================================================================

Public Module IdiomaPos

    ' Modos de idioma.
    Public Const ModoAmbos As String = "ambos"
    Public Const ModoEspanol As String = "es"
    Public Const ModoIngles As String = "en"

    ''' <summary>Carga los json en-*.json de la carpeta de idioma, ordenados por nombre de archivo; en una llave
    ''' repetida gana el archivo posterior. Se recarga solo si cambian los archivos.</summary>
    Public Function Diccionario() As IdiomaDiccionarioDTO
        Dim carpeta As String = SistemaBootstrap.ResolverCarpetaScript("idioma")
        Dim archivos() As String = {}
        If Directory.Exists(carpeta) Then
            Dim porcolocar() As String = Directory.GetFiles(carpeta, "en-*.json")
            ' The sort order decides which file wins on a repeated key.
            archivos = porcolocar.OrderBy(Function(f As String) f).ToArray()
        End If
        ' Built from the path and last write time of each file. Adding, removing or rewriting a
        ' file changes it and forces a reload.
        Dim huellaActual As String = String.Join("|", archivos.Select(Function(f) f & "@" & File.GetLastWriteTimeUtc(f).Ticks))

        ' Reading the cache and swapping cache and huella happen under one lock. The returned
        ' object is shared by all callers.
        SyncLock candado
            ' The first call always builds, since cache starts as Nothing.
            If cache IsNot Nothing AndAlso huellaActual = huella Then Return cache
            Dim dic As New IdiomaDiccionarioDTO()
            For Each archivo As String In archivos
                ' If a file fails to parse, the exception leaves cache and huella as they were.
                Using doc As JsonDocument = JsonDocument.Parse(File.ReadAllText(archivo),
                    New JsonDocumentOptions With {.CommentHandling = JsonCommentHandling.Skip, .AllowTrailingCommas = True})
                    Dim raiz As JsonElement = doc.RootElement
                    Dim sec As JsonElement
                    If raiz.TryGetProperty("formularios", sec) Then
                        For Each f In sec.EnumerateArray()
                            ' Keeps the first occurrence and its order across files. The check is
                            ' case-sensitive.
                            If Not dic.Formularios.Contains(f.GetString()) Then dic.Formularios.Add(f.GetString())
                        Next
                    End If
                    If raiz.TryGetProperty("paginas", sec) Then
                        For Each p In sec.EnumerateArray()
                            If Not dic.Paginas.Contains(p.GetString()) Then dic.Paginas.Add(p.GetString())
                        Next
                    End If
                    If raiz.TryGetProperty("textos", sec) Then
                        For Each t In sec.EnumerateObject()
                            Dim llave As String = Normalizar(t.Name)
                            ' A JSON null stores Nothing, which MostrarUno treats as no
                            ' translation.
                            If llave <> "" Then dic.Textos(llave) = t.Value.GetString()
                        Next
                    End If
                End Using
            Next
            cache = dic
            huella = huellaActual
            Return dic
        End SyncLock
    End Function

    ''' <summary>Deja el texto en la llave canonica del diccionario: espacios colapsados, minusculas,
    ''' sin dos puntos ni espacios al final y con los numeros como {n}.</summary>
    Public Function Normalizar(texto As String) As String
        If texto Is Nothing Then Return ""
        Dim resultado As String = Regex.Replace(texto.Trim(), "\s+", " ")
        resultado = resultado.ToLowerInvariant().TrimEnd(":"c, " "c)
        ' For example, "  Total   de 1,250.50 kg: " becomes "total de {n} kg". A trailing comma
        ' joins the number, so "10, 20" gives "{n} {n}".
        Return Regex.Replace(resultado, "\d[\d,]*(\.\d+)?", "{n}")
    End Function

    ''' <summary>Traduce un texto, parte por parte si viene separado por " · ".
    ''' Si no hay traducción conocida, regresa Nothing y se queda el original.</summary>
    Public Function Mostrar(original As String, modo As String, textos As IDictionary(Of String, String)) As String
        ' Nothing tells the caller to keep the original. modo is compared exactly, and ModoValido
        ' gives the accepted values.
        If String.IsNullOrWhiteSpace(original) OrElse textos Is Nothing OrElse modo = ModoEspanol Then Return Nothing
        If original.Contains(" · ") Then
            Dim partes() As String = original.Split(New String() {" · "}, StringSplitOptions.None)
            Dim hubo As Boolean = False
            For i As Integer = 0 To partes.Length - 1
                Dim traducida As String = MostrarUno(partes(i), modo, textos)
                If traducida IsNot Nothing Then
                    partes(i) = traducida
                    hubo = True
                End If
            Next
            ' Untranslated parts stay as they were. The result is Nothing only if no part matched.
            Return If(hubo, String.Join(" · ", partes), Nothing)
        End If
        Return MostrarUno(original, modo, textos)
    End Function

    Private cache As IdiomaDiccionarioDTO
    Private ReadOnly candado As Object = New Object()
    Private huella As String = ""

#Region "Normalización y traducción"

    ''' <summary>
    ''' Group 1 is a leading run of symbols, bullets or spaces, group 2 the body, and group 3
    ''' trailing spaces with an optional colon. "• Superficie (ha): " splits into "• ", "Superficie
    ''' (ha)" and ": ".
    ''' </summary>
    Private ReadOnly rxPrefijo As New Regex("^([^\p{L}¿¡%+(\d]*)(.*?)(\s*:?\s*)$", RegexOptions.Singleline)

    ''' <summary>Traduce un solo texto conservando su prefijo y los dos puntos del final. En modo en regresa
    ''' solo la traduccion; en otro modo, el original y la traduccion separados por " / ".</summary>
    Private Function MostrarUno(original As String, modo As String, textos As IDictionary(Of String, String)) As String
        Dim m As Match = rxPrefijo.Match(original)
        If Not m.Success Then Return Nothing
        Dim prefijo As String = m.Groups(1).Value
        Dim cuerpo As String = m.Groups(2).Value
        Dim sufijo As String = m.Groups(3).Value
        ' Text made only of prefix characters, such as "- ", has nothing to look up.
        If cuerpo = "" Then Return Nothing

        Dim traduccion As String = Nothing
        If Not textos.TryGetValue(Normalizar(cuerpo), traduccion) OrElse String.IsNullOrEmpty(traduccion) Then Return Nothing
        ' Los numeros del texto original van, en orden, en el lugar de cada {n} de la traducción.
        Dim numeros As List(Of String) = Regex.Matches(cuerpo, "\d[\d,]*(\.\d+)?").Cast(Of Match).Select(Function(x) x.Value).ToList()
        Dim indice As Integer = 0
        ' Extra {n} become empty and extra numbers are dropped. "Página 2 de 5" with "Page {n} of
        ' {n}" gives "Page 2 of 5".
        traduccion = Regex.Replace(traduccion, "\{n\}", Function(x As Match)
                                                            Dim valor As String = If(indice < numeros.Count, numeros(indice), "")
                                                            indice += 1
                                                            Return valor
                                                        End Function)

        ' Avoids output like "Total / Total" when the dictionary repeats the text.
        If String.Equals(traduccion, cuerpo, StringComparison.OrdinalIgnoreCase) Then Return Nothing
        If modo = ModoIngles Then Return prefijo & traduccion & sufijo
        ' Prefix and suffix wrap the pair, as in "Superficie (ha) / Area (ha): ".
        Return prefijo & cuerpo & " / " & traduccion & sufijo
    End Function

#End Region

#Region "Utilidades para form"

    ''' <summary>Deja el modo en "es", "en" o "ambos" según venga la cadena.</summary>
    Public Function ModoValido(modo As String) As String
        ' Blank, null or unknown values give ambos. Case and surrounding spaces are ignored, so "
        ' EN " gives en.
        Dim valor As String = If(modo, "").Trim().ToLowerInvariant()
        If valor <> ModoEspanol AndAlso valor <> ModoIngles Then Return ModoAmbos
        Return valor
    End Function

#End Region

End Module

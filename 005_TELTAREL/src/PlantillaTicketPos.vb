' Turns point-of-sale ticket templates into printable text and keeps them in PostgreSQL, with
' company-owned rows that take priority over factory rows. Obtener picks the active template, or a
' per-thread draft set by ProbandoPlantilla. Render then expands separators, walks the lines and
' repeats block bodies, and AgregarLinea fills tokens, applies the size prefixes and wraps through
' PartirPorPalabras. The result starts with a directive line that LeerDirectiva later splits off
' again. Every database entry point opens a connection and runs AsegurarEstructura first, and
' every overwrite goes through Archivar. SembrarDeFabrica loads JSON files and uses versions and a
' SHA-256 fingerprint to decide whether a row may be replaced.
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Serilog

''' <summary>
''' Plantillas de datos para tickets POS. El dueno edita el cuerpo del ticket
''' como texto con campos, sin codigo:
'''
'''   {EM_RAZON}                     -> el valor tal cual
'''   {CLIENTE:&lt;30}                  -> campo fijo a la izquierda, 30 espacios
'''   {CLIENTE:>28}                  -> campo fijo a la derecha (montos)
'''   {CLIENTE:~30}                  -> ajuste: parte en las palabras enteras
'''   {PREC_U:>12.2}                 -> numero formateado a 2 decimales
'''   {-} / {=}                      -> linea divisora del ancho del papel
'''   {#PARTIDAS} ... {/PARTIDAS}    -> el bloque se repite por cada partida
''' </summary>
Public Module PlantillaTicketPos

    ''' <summary>
    ''' Template code used for sales tickets; ModuloDe also uses it to put them in the «Ventas»
    ''' group.
    ''' </summary>
    Public Const CodigoVenta As String = "VENTA"

    ''' <summary>Primera fila del texto renderizado: lleva el formato con que se
    ''' diseno la plantilla («#TELTAREL-TICKET ancho=40 negrita=1 escala=1
    ''' fuente=Consolas tamano=9 cursiva=0»).</summary>
    Public Const MarcaDirectiva As String = "#TELTAREL-TICKET"
    ''' <summary>Marcas al inicio de una linea para el motor de impresion: logo,
    ''' doble tamano, doble alto y medio.</summary>
    Public Const MarcaLogo As String = "[[LOGO]]"
    Public Const MarcaGrande As String = "[[G]]"
    Public Const MarcaAlto As String = "[[A]]"
    Public Const MarcaMedio As String = "[[M]]"

    ''' <summary>
    ''' Leer reads these columns by position, so this order and Leer must change together. COALESCE
    ''' turns a NULL descripcion or huella_fabrica into "", so GetString never meets DBNull.
    ''' </summary>
    Private Const Columnas As String = "id, codigo, nombre, COALESCE(descripcion,''), empresa_id, ancho, negrita, escala_letra, cuerpo, version, COALESCE(huella_fabrica,''), actualizacion_disponible, activo, fuente, tamano_letra, cursiva"

    ''' <summary>Modulo al que pertenece una plantilla, para agruparlas; lo que
    ''' no se reconoce cae en «Otros».</summary>
    Public Function ModuloDe(codigo As String) As (Nombre As String, Orden As Integer)
        ' Matching ignores case through ToUpperInvariant, and a null code becomes "", so it lands
        ' in «Otros». Orden sorts the groups, and «Otros» uses 9 so it always comes last.
        Select Case (If(codigo, "")).ToUpperInvariant()
            Case CodigoVenta, "ENVIO", "PAGARE", "PAGARE_FALTANTE",
                 "VALE_DEVOLUCION"
                Return ("Ventas", 1)
            Case "RECIBO_COBRANZA"
                Return ("Cobranza", 2)
            Case "APERTURA_CAJA", "CORTE_CAJA", "ARQUEO_CAJA",
                 "MOVIMIENTO_CAJA"
                Return ("Caja", 3)
            Case "GASTO", "GASTO_CAJA", "MOVIMIENTO_TESORERIA",
                 "ARQUEO_TESORERIA"
                Return ("Gastos y tesoreria", 4)
            Case "TRASPASO", "ENTRADA_INVENTARIO", "SALIDA_INVENTARIO",
                 "PRODUCCION", "MAQUILA", "COMPRA"
                Return ("Inventarios", 5)
            Case "VALE_PRESTAMO", "PAGARE_PRESTAMO"
                Return ("Nomina y prestamos", 6)
            Case Else
                Return ("Otros", 9)
        End Select
    End Function

    ''' <summary>La letra de fabrica de los tickets.</summary>
    Public Const LetraDeFabrica As String = "Consolas"

    ''' <summary>Huella de una plantilla: SHA-256 de su contenido imprimible.
    ''' La letra solo entra cuando difiere de la de fabrica, asi siguen
    ''' validando las huellas ya sembradas.</summary>
    Public Function CalcularHuella(p As PlantillaTicketDTO) As String
        ' Builds the hashed text. The body has CRLF turned into LF, so line endings alone never
        ' change the fingerprint. Then come width, bold flag and scale in invariant "0.###".
        ' Example: body "A\r\nB", Ancho 40, bold, scale 1 gives "A\nB|40|1|1".
        Dim txt As String = (If(p.Cuerpo, "")).Replace(vbCrLf, vbLf) & "|" &
            p.Ancho & "|" & If(p.Negrita, "1", "0") & "|" &
            p.EscalaLetra.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture)
        ' A size of zero or less counts as 9, the same rule Directiva and AgregarLetra use.
        Dim tam As Decimal = If(p.TamanoLetra <= 0, 9D, p.TamanoLetra)
        Dim fue As String = FuenteSegura(p.Fuente)
        ' The font suffix is added only when font, size or italic differ from Consolas/9/upright.
        ' A default-lettered template therefore hashes exactly as it did without these fields.
        ' Example: Fuente "Arial" appends "|Arial|9|0".
        If fue <> LetraDeFabrica OrElse tam <> 9D OrElse p.Cursiva Then
            txt &= "|" & fue & "|" & tam.ToString("0.#", System.Globalization.CultureInfo.InvariantCulture) & "|" & If(p.Cursiva, "1", "0")
        End If
        Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            ' The digest bytes become hex text, lowercased so comparisons with stored fingerprints
            ' are plain ordinal string matches. The 64 characters fit varchar(64) huella_fabrica.
            Return Net48Compat.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(txt))).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Llena el cuerpo de una plantilla de ticket con los datos de una
    ''' impresion: <paramref name="campos"/> son los simples (EM_RAZON, etc.),
    ''' <paramref name="listas"/> son los bloques («PARTIDAS» -> una fila por
    ''' producto). Lineas cuyos campos quedan todos vacios se omiten.
    ''' </summary>
    Public Function Render(plantilla As PlantillaTicketDTO,
                           campos As Dictionary(Of String, String),
                           listas As Dictionary(Of String, List(Of Dictionary(Of String, String))) _
                           ) As String
        ' No template or a blank body gives "", without even the directive line.
        If plantilla Is Nothing OrElse String.IsNullOrWhiteSpace(plantilla.Cuerpo) Then _
            Return ""
        ' A missing dictionary is replaced by an empty one that ignores case. Dictionaries
        ' supplied by the caller keep their own comparer, so case-insensitive lookup there depends
        ' on how the caller built them.
        If campos Is Nothing Then _
            campos = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If listas Is Nothing Then _
            listas = New Dictionary(Of String, List(Of Dictionary(Of String, String)))(
                StringComparer.OrdinalIgnoreCase)

        ' Separators are expanded before splitting, so a {-} inside a block repeats with it. After
        ' CRLF becomes LF, each element is one template line.
        Dim lineas As String() = ExpandirSeparadores(plantilla.Cuerpo, plantilla.Ancho) _
            .Replace(vbCrLf, vbLf).Split(vbLf)
        Dim salida As New StringBuilder()
        Dim i As Integer = 0
        ' An index loop rather than For Each, because a block moves i past its closing line in one
        ' step.
        While i < lineas.Length
            Dim ln As String = lineas(i)
            Dim nombreBloque As String = AperturaDeBloque(ln)
            If nombreBloque <> "" Then
                ' Bloque iterativo: juntar lo que hay hasta el cierre y repetir.
                Dim cierre As String = "{/" & nombreBloque & "}"
                Dim j As Integer = i + 1
                ' The close must read exactly "{/NAME}" after trimming, compared case-sensitively
                ' with the name as written in the opening. If no close is found, j reaches the end
                ' and the block runs to the end of the template.
                While j < lineas.Length AndAlso lineas(j).Trim() <> cierre
                    j += 1
                End While
                Dim cuerpoBloque As New List(Of String)()
                ' Only the lines strictly between the markers repeat. A nested "{#X}" line is not
                ' treated as a block here and passes through as plain text.
                For k As Integer = i + 1 To j - 1
                    cuerpoBloque.Add(lineas(k))
                Next
                Dim filas As List(Of Dictionary(Of String, String)) = Nothing
                ' The block name is looked up through listas' comparer. A missing or null list
                ' emits nothing for the whole block. Each row emits every body line in order, and
                ' the row's values take priority over campos inside AgregarLinea.
                If listas.TryGetValue(nombreBloque, filas) AndAlso filas IsNot Nothing Then
                    For Each fila In filas
                        For Each l In cuerpoBloque
                            AgregarLinea(salida, l, fila, campos, plantilla.Ancho)
                        Next
                    Next
                End If
                ' Saltar hasta despues del cierre (o al final si no lo habia).
                i = j + 1
            Else
                ' Lines outside a block get no row, so their tokens resolve only against campos.
                AgregarLinea(salida, ln, Nothing, campos, plantilla.Ancho)
                i += 1
            End If
        End While
        ' La primera fila lleva el formato con que mandar el texto a la impresora.
        Return Directiva(plantilla) & salida.ToString()
    End Function

    ''' <summary>Primera fila del texto de impresion: el formato con que se
    ''' diseno la plantilla. La fuente va sin espacios, porque los pares se
    ''' separan por espacio.</summary>
    Private Function Directiva(p As PlantillaTicketDTO) As String
        ' Directive syntax is the marker followed by space-separated key=value pairs, the format
        ' LeerDirectiva parses. Example with the defaults: "#TELTAREL-TICKET ancho=40 negrita=1
        ' escala=1 fuente=Consolas tamano=9 cursiva=0".
        Dim marca As String = MarcaDirectiva & " ancho=" & p.Ancho &
            " negrita=" & If(p.Negrita, "1", "0") &
            " escala=" & p.EscalaLetra.ToString("0.##",
                System.Globalization.CultureInfo.InvariantCulture)
        ' Spaces in the font become underscores because pairs are split on spaces. FuenteSegura
        ' never lets an underscore through, so LeerDirectiva turning underscores back into spaces
        ' restores the name exactly.
        marca &= " fuente=" & FuenteSegura(p.Fuente).Replace(" ", "_") &
            " tamano=" & If(p.TamanoLetra <= 0, 9D, p.TamanoLetra).ToString("0.#",
                System.Globalization.CultureInfo.InvariantCulture) &
            " cursiva=" & If(p.Cursiva, "1", "0")
        ' The directive ends with a bare LF, while the body lines that follow were written with
        ' AppendLine.
        Return marca & vbLf
    End Function

    ''' <summary>Separa la directiva de la primera fila del resto del texto; si
    ''' no la trae, devuelve el texto entero con los valores por defecto.</summary>
    Public Function LeerDirectiva(texto As String) _
            As (Cuerpo As String, Ancho As Integer, Negrita As Boolean,
                EscalaLetra As Single, Fuente As String, TamanoLetra As Single,
                Cursiva As Boolean)
        ' A null text is treated as empty and gets the defaults below.
        Dim txt As String = If(texto, "")
        ' Without the marker, the whole text is the body, with width 40, no bold, scale 1,
        ' Consolas, size 9 and no italic.
        If Not txt.StartsWith(MarcaDirectiva) Then _
            Return (txt, 40, False, 1.0F, LetraDeFabrica, 9.0F, False)
        ' The first CR or LF ends the directive. TrimStart then removes every leading CR and LF
        ' from the rest, so blank lines at the top of the body are dropped as well.
        Dim corte As Integer = txt.IndexOfAny({vbLf(0), vbCr(0)})
        Dim tira As String = If(corte < 0, txt, txt.Substring(0, corte))
        Dim resto As String = If(corte < 0, "", txt.Substring(corte).TrimStart(vbCr(0), vbLf(0)))
        Dim ancho As Integer = 40
        Dim negrita As Boolean = False, cursiva As Boolean = False
        Dim escala As Single = 1.0F, tam As Single = 9.0F
        Dim fue As String = LetraDeFabrica
        ' Pairs are split on single spaces. Empty pieces, pieces without exactly one '=', and
        ' unknown keys are skipped. A later duplicate key overwrites an earlier one.
        For Each par In tira.Substring(MarcaDirectiva.Length).Split(" "c)
            Dim kv() As String = par.Split("="c)
            If kv.Length <> 2 Then Continue For
            Select Case kv(0).Trim().ToLowerInvariant()
                ' When TryParse fails it leaves ancho at 0, and the range check below then resets
                ' it to 40. The single-precision parses for escala and tamano behave the same way,
                ' falling back to 1 and 9.
                Case "ancho" : Integer.TryParse(kv(1), ancho)
                Case "negrita" : negrita = (kv(1).Trim() = "1")
                Case "escala" : Single.TryParse(kv(1),
                        System.Globalization.NumberStyles.Any,
                        System.Globalization.CultureInfo.InvariantCulture, escala)
                ' Underscores go back to spaces, and the name is validated again, so an invalid
                ' font becomes Consolas.
                Case "fuente" : fue = FuenteSegura(kv(1).Replace("_", " "))
                Case "tamano" : Single.TryParse(kv(1),
                        System.Globalization.NumberStyles.Any,
                        System.Globalization.CultureInfo.InvariantCulture, tam)
                Case "cursiva" : cursiva = (kv(1).Trim() = "1")
            End Select
        Next
        ' Out-of-range values are replaced with the default, not clamped to the nearest limit.
        ' Example: ancho=70 becomes 40, not 64, and tamano=20 becomes 9.
        If ancho < 20 OrElse ancho > 64 Then ancho = 40
        If escala < 0.5F OrElse escala > 2.0F Then escala = 1.0F
        If tam < 6.0F OrElse tam > 16.0F Then tam = 9.0F
        Return (resto, ancho, negrita, escala, fue, tam, cursiva)
    End Function

    ''' <summary>Ultima linea ya terminada del texto (la que se acaba de
    ''' agregar), para no pintar dos barras seguidas.</summary>
    Private Function UltimaLinea(salida As StringBuilder) As String
        ' Trailing line breaks are trimmed first, so the last completed line is found. An empty
        ' builder gives "", which never equals a separator.
        Dim txt As String = salida.ToString().TrimEnd(vbLf(0), vbCr(0))
        Dim corte As Integer = txt.LastIndexOfAny({vbLf(0), vbCr(0)})
        Return If(corte >= 0, txt.Substring(corte + 1), txt)
    End Function

    ''' <summary>Si la linea es la apertura de un bloque iterativo
    ''' («{#PARTIDAS}») devuelve su nombre; si no, cadena vacia.</summary>
    Private Function AperturaDeBloque(linea As String) As String
        ' Requires more than three characters, so "{#}" is not an opening. Example: "  {#PARTIDAS}
        ' " gives "PARTIDAS".
        Dim t As String = (If(linea, "")).Trim()
        If t.Length > 3 AndAlso t.StartsWith("{#") AndAlso t.EndsWith("}") Then _
            Return t.Substring(2, t.Length - 3).Trim()
        Return ""
    End Function

    ''' <summary>Emite una linea llenando sus campos con <paramref name="fila"/>
    ''' (campos del bloque) y con respaldo en <paramref name="campos"/>
    ''' (generales). Prefijos: {alto} marca la linea con doble alto; {medio} la
    ''' arma a dos tercios del ancho; {grande} a la mitad del ancho.</summary>
    Private Sub AgregarLinea(salida As StringBuilder, linea As String,
                              fila As Dictionary(Of String, String),
                              campos As Dictionary(Of String, String), ancho As Integer)
        ' Prefixes are recognized only at the very start of the raw line, ignoring case. The rest
        ' is rendered recursively at full width into a scratch builder, so combinations nest:
        ' "{alto}{grande}X" produces "[[A]][[G]]X".
        If linea.StartsWith("{alto}", StringComparison.OrdinalIgnoreCase) Then
            Dim interior As New StringBuilder()
            AgregarLinea(interior, linea.Substring("{alto}".Length), fila, campos, ancho)
            For Each p In interior.ToString().Replace(vbCrLf, vbLf).Split(vbLf)
                ' Empty pieces are dropped, so a line omitted inside the recursion leaves nothing
                ' behind.
                If p <> "" Then salida.AppendLine(MarcaAlto & p)
            Next
            Return
        End If
        ' «{medio}» arma el renglon a dos tercios del ancho (minimo 10) y parte
        ' por palabras lo que no quepa.
        If linea.StartsWith("{medio}", StringComparison.OrdinalIgnoreCase) Then
            Dim interior As New StringBuilder()
            ' Example: width 40 gives 80 \ 3 = 26. Width 12 gives 8, which is raised to 10.
            Dim anchoM As Integer = Math.Max(10, (ancho * 2) \ 3)
            AgregarLinea(interior, linea.Substring("{medio}".Length), fila, campos, anchoM)
            For Each p In interior.ToString().Replace(vbCrLf, vbLf).Split(vbLf)
                If p <> "" Then
                    ' Too-long text is rewrapped only when it has no double spaces. Text with
                    ' double spaces is read as fixed columns and kept whole even if it overflows.
                    If p.Length > anchoM AndAlso Not p.Trim().Contains("  ") Then
                        For Each trozo As String In PartirPorPalabras(p.Trim(), anchoM)
                            salida.AppendLine(MarcaMedio & trozo)
                        Next
                    Else
                        salida.AppendLine(MarcaMedio & p)
                    End If
                End If
            Next
            Return
        End If
        If linea.StartsWith("{grande}", StringComparison.OrdinalIgnoreCase) Then
            ' Doble tamano: se arma a la mitad del ancho. Una linea larga sin
            ' columnas (sin dobles espacios) se parte por palabras.
            Dim interior As New StringBuilder()
            ' The inner render uses half the width, while the wrap limit below is at least 10.
            ' Example: width 32 gives 16 for both; width 18 renders at 9 and wraps at 10.
            AgregarLinea(interior, linea.Substring("{grande}".Length), fila, campos, ancho \ 2)
            Dim ancho2 As Integer = Math.Max(10, ancho \ 2)
            For Each p In interior.ToString().Replace(vbCrLf, vbLf).Split(vbLf)
                If p <> "" Then
                    If p.Length > ancho2 AndAlso Not p.Trim().Contains("  ") Then
                        For Each trozo As String In PartirPorPalabras(p.Trim(), ancho2)
                            salida.AppendLine(MarcaGrande & trozo)
                        Next
                    Else
                        salida.AppendLine(MarcaGrande & p)
                    End If
                End If
            Next
            Return
        End If
        ' These flags decide whether the line is omitted, and whether it is word-wrapped at the
        ' paper width.
        Dim huboCampo As Boolean = False   ' la linea trajo al menos un campo
        Dim hayDato As Boolean = False     ' y el valor no quedo en blanco
        Dim huboLargo As Boolean = False   ' algun campo libre trajo texto y hay que partir
        ' Group 1 is the field name, group 2 an optional alignment (<, > or ~), group 3 the width,
        ' and group 4 one decimal digit. "{PREC_U:>12.2}" gives PREC_U, '>', 12, 2. "{X:>}" has no
        ' width, does not match, and stays as literal text.
        Dim tokens As New Regex("\{([A-Za-z0-9_]+)(?::([<>~])?(\d+)(?:\.(\d))?)?\}")
        Dim sb As New StringBuilder()
        Dim anterior As Integer = 0
        Dim colPartido As Integer = -1   ' desde donde sigue la porcion larga
        Dim anchoPartido As Integer = 0
        Dim resto As New List(Of String)()
        For Each m As Match In tokens.Matches(linea)
            ' Literal text between tokens is copied unchanged.
            sb.Append(linea, anterior, m.Index - anterior)
            anterior = m.Index + m.Length
            huboCampo = True
            Dim nombre As String = m.Groups(1).Value, valor As String = Nothing
            ' The row is searched first, then the general fields, and a missing name gives "". If
            ' the row has the key with a null value, that null wins over campos and becomes "".
            If fila Is Nothing OrElse Not fila.TryGetValue(nombre, valor) Then
                If Not campos.TryGetValue(nombre, valor) Then valor = ""
            End If
            valor = If(valor, "")
            ' Hay dato si el campo trajo algo, aun cuando se recorte a su cuadro.
            If valor.Trim() <> "" Then hayDato = True
            ' A token without width inserts its value whole. Any non-blank value here makes the
            ' finished line word-wrap at paper width.
            If Not m.Groups(3).Success Then
                If valor.Trim() <> "" Then huboLargo = True
                sb.Append(valor)
                Continue For
            End If
            Dim ancho2 As Integer = Integer.Parse(m.Groups(3).Value)
            ' Commas are stripped as thousands separators before an invariant parse. "N" then
            ' re-adds grouping. Example: "1234.5" with ".2" gives "1,234.50". Values that are not
            ' numbers stay as they were.
            If m.Groups(4).Success Then
                Dim num As Decimal
                If Decimal.TryParse(valor.Replace(",", ""),
                        System.Globalization.NumberStyles.Number,
                        System.Globalization.CultureInfo.InvariantCulture, num) Then
                    valor = num.ToString("N" & m.Groups(4).Value,
                        System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
            ' Only the first '~' token gets wrapping. A later '~' falls to the branch below and is
            ' cut like a left-aligned field. Example: "{CLIENTE:~10}" with "JUAN PEREZ LOPEZ"
            ' writes "JUAN PEREZ" and keeps "LOPEZ" for the next line.
            If m.Groups(2).Value = "~" AndAlso colPartido < 0 Then
                ' El primer campo con '~' toma su ancho y el resto del texto sigue
                ' debajo, alineado a su columna (los siguientes no).
                Dim trozos As List(Of String) = PartirPorPalabras(valor.Trim(), ancho2)
                ' The column is the length built so far, that is, where the field starts in this
                ' output line.
                colPartido = sb.Length : anchoPartido = ancho2
                ' Padding and then cutting makes the field exactly ancho2 wide, so text after it
                ' stays aligned. An empty value still produces one "" piece, which pads to blanks.
                sb.Append((If(trozos.Count > 0, trozos(0), "")).PadRight(ancho2).Substring(0, ancho2))
                resto.AddRange(trozos.Skip(1))
            Else
                ' Los alineados a la derecha no se recortan (montos); los demas
                ' se recortan a su ancho.
                If valor.Length > ancho2 AndAlso m.Groups(2).Value <> ">" Then
                    valor = valor.Substring(0, ancho2)
                End If
                sb.Append(If(m.Groups(2).Value = ">", valor.PadLeft(ancho2),
                                                      valor.PadRight(ancho2)))
            End If
        Next
        ' The literal text after the last token.
        sb.Append(linea, anterior, linea.Length - anterior)
        Dim salida1 As String = sb.ToString()
        ' Si una linea con campos quedo vacia (todos sus campos en blanco), se omite.
        If Not huboCampo OrElse hayDato Then
            ' Continuation lines are indented by colPartido spaces and cut to the field width. On
            ' this path the first line is neither rewrapped nor checked against the previous
            ' separator.
            If resto.Count > 0 Then
                ' La porcion larga sigue debajo, alineada a su columna.
                salida.AppendLine(salida1.TrimEnd())
                For Each trozo In resto
                    salida.AppendLine((New String(" "c, colPartido) &
                        trozo.Substring(0, Math.Min(trozo.Length, anchoPartido))).TrimEnd())
                Next
            Else
                Dim trim As String = salida1.TrimEnd()
                ' Una divisora igual a la linea anterior no se repite.
                If trim.Length > 0 AndAlso (trim(0) = "-"c OrElse trim(0) = "="c) _
                        AndAlso trim.Trim(trim(0)) = "" AndAlso UltimaLinea(salida) = trim Then Return
                ' Without free-text fields the line is kept as built, even past the paper width,
                ' so fixed columns and amounts are not broken.
                If Not huboLargo Then
                    salida.AppendLine(trim)
                    Return
                End If
                ' The text is split on LF so that values with embedded line breaks wrap each line
                ' separately at the paper width.
                For Each parte As String In trim.Replace(vbCrLf, vbLf).Split(vbLf)
                    For Each trozo As String In PartirPorPalabras(parte.TrimEnd(), ancho)
                        salida.AppendLine(trozo)
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>Parte <paramref name="texto"/> por palabras para que cada pieza
    ''' quepa en <paramref name="ancho"/> columnas. Respeta la sangria inicial de
    ''' la primera pieza.</summary>
    Public Function PartirPorPalabras(texto As String, ancho As Integer) As List(Of String)
        ' A width below 1, or text that already fits, returns the text untouched in a one-item
        ' list.
        Dim resultado As New List(Of String)()
        If ancho < 1 OrElse texto.Length <= ancho Then
            resultado.Add(texto) : Return resultado
        End If
        ' Only the first piece inherits the leading whitespace; later pieces start at column zero.
        Dim sangria As String = texto.Substring(0,
            texto.Length - texto.TrimStart().Length)
        Dim pieza As String = sangria
        ' Splitting on single spaces and dropping empty entries collapses runs of spaces into one.
        ' A text made only of spaces and longer than the width returns an empty list.
        For Each palabra As String In texto.Substring(sangria.Length).Split(
                New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Una palabra que no cabe sola (p. ej. un codigo de barras) se parte.
            Do While palabra.Length > ancho
                ' A word longer than the width first flushes any non-blank piece, then is emitted
                ' in width-sized chunks, and its remainder carries on as a normal word. Example:
                ' width 5 with "ABCDEFGHIJKL" gives "ABCDE", "FGHIJ", and "KL" continues.
                If pieza.Trim() <> "" Then
                    resultado.Add(pieza.TrimEnd()) : pieza = ""
                End If
                resultado.Add(palabra.Substring(0, ancho))
                palabra = palabra.Substring(ancho)
            Loop
            ' A piece that is empty or only indentation takes the word directly. Otherwise the
            ' word joins with a space if it fits. Example: width 10 with "uno dos tres": "uno dos"
            ' is 7, adding " tres" makes 12, so "uno dos" is emitted and "tres" starts the next
            ' piece.
            If pieza.Trim() = "" Then
                pieza &= palabra
            ElseIf pieza.Length + 1 + palabra.Length <= ancho Then
                pieza &= " " & palabra
            Else
                resultado.Add(pieza.TrimEnd()) : pieza = palabra
            End If
        Next
        If pieza.Trim() <> "" Then resultado.Add(pieza.TrimEnd())
        Return resultado
    End Function

    ''' <summary>Expande las barras divisoras de la plantilla: {-} y {=} se
    ''' vuelven una linea completa del ancho del papel.</summary>
    Public Function ExpandirSeparadores(texto As String, ancho As Integer) As String
        ' A width of zero or less falls back to 32, the table default. Every occurrence is
        ' replaced, even in the middle of a line.
        If ancho <= 0 Then ancho = 32
        Return (If(texto, "")) _
            .Replace("{-}", New String("-"c, ancho)) _
            .Replace("{=}", New String("="c, ancho))
    End Function

    ''' <summary>
    ''' Idempotent schema setup that runs on each connection the public database methods open.
    ''' Tables come before their indexes, and the three font columns are added with ALTER so tables
    ''' created without them gain them with defaults. citext makes codigo compare without case,
    ''' which needs the citext extension in the database.
    ''' </summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS sis_plantillas_ticket (
  id int GENERATED BY DEFAULT AS IDENTITY NOT NULL,
  codigo citext NOT NULL,
  nombre varchar(150) NOT NULL,
  descripcion text,
  empresa_id int DEFAULT NULL,
  ancho int NOT NULL DEFAULT 32,
  negrita boolean NOT NULL DEFAULT TRUE,
  escala_letra numeric(4,2) NOT NULL DEFAULT 1.00,
  cuerpo text NOT NULL,
  version int NOT NULL DEFAULT 1,
  huella_fabrica varchar(64) DEFAULT NULL,
  actualizacion_disponible int NOT NULL DEFAULT 0,
  activo boolean NOT NULL DEFAULT TRUE,
  created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  updated_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CONSTRAINT pk_plantillas_ticket PRIMARY KEY (id)
)", cn)
            cmd.ExecuteNonQuery()
        End Using
        ' Factory rows need their own partial unique index, because a unique index on (codigo,
        ' empresa_id) treats NULLs as distinct and would allow duplicate factory codes.
        Using cmd As New NpgsqlCommand("CREATE UNIQUE INDEX IF NOT EXISTS " &
                "ux_plantilla_ticket_fabrica ON sis_plantillas_ticket (codigo) " &
                "WHERE empresa_id IS NULL", cn)
            cmd.ExecuteNonQuery()
        End Using
        ' Letra completa: fuente, tamano y cursiva.
        Using cmd As New NpgsqlCommand("ALTER TABLE sis_plantillas_ticket " &
                "ADD COLUMN IF NOT EXISTS fuente varchar(60) NOT NULL DEFAULT 'Consolas';" &
                "ALTER TABLE sis_plantillas_ticket " &
                "ADD COLUMN IF NOT EXISTS tamano_letra numeric(4,1) NOT NULL DEFAULT 9.0;" &
                "ALTER TABLE sis_plantillas_ticket " &
                "ADD COLUMN IF NOT EXISTS cursiva boolean NOT NULL DEFAULT FALSE", cn)
            ' The three ALTER statements go in one command text. Existing rows receive the DEFAULT
            ' values.
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New NpgsqlCommand("CREATE UNIQUE INDEX IF NOT EXISTS " &
                "ux_plantilla_ticket_empresa ON sis_plantillas_ticket (codigo, empresa_id) " &
                "WHERE empresa_id IS NOT NULL", cn)
            ' Allows at most one row per code for each company.
            cmd.ExecuteNonQuery()
        End Using
        ' Historial de versiones: cada guardado y cada vuelta a fabrica archiva
        ' lo que estaba antes, para poder restaurarlo. Guarda la letra completa.
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS sis_plantillas_ticket_historial (
  id int GENERATED BY DEFAULT AS IDENTITY NOT NULL,
  codigo citext NOT NULL,
  empresa_id int DEFAULT NULL,
  nombre varchar(150) NOT NULL,
  descripcion text,
  ancho int NOT NULL,
  negrita boolean NOT NULL,
  escala_letra numeric(4,2) NOT NULL,
  cuerpo text NOT NULL,
  fuente varchar(60) NOT NULL DEFAULT 'Consolas',
  tamano_letra numeric(4,1) NOT NULL DEFAULT 9.0,
  cursiva boolean NOT NULL DEFAULT FALSE,
  version_fabrica int NOT NULL DEFAULT 1,
  motivo varchar(40) NOT NULL,
  usuario_id int DEFAULT NULL,
  usuario varchar(100) NOT NULL DEFAULT '',
  fecha timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CONSTRAINT pk_plantillas_ticket_historial PRIMARY KEY (id)
);
CREATE INDEX IF NOT EXISTS ix_plantillas_ticket_historial " &
                    "ON sis_plantillas_ticket_historial (codigo, empresa_id, fecha DESC)", cn)
            ' The index supports Historial, which reads by code and company with the newest first.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Archiva en el historial lo que contiene la plantilla `id` ahora,
    ''' antes de que se escriba encima. Con <paramref name="nuevo"/> informado,
    ''' solo archiva si lo guardado difiere de lo que se va a escribir.</summary>
    Private Sub Archivar(cn As NpgsqlConnection, id As Integer, motivo As String,
            Optional nuevo As PlantillaTicketDTO = Nothing)
        ' With a new version, the row-value IS DISTINCT FROM compares every content column in a
        ' NULL-safe way. The SELECT then returns no row, and nothing is archived, when the stored
        ' content already equals what is about to be written.
        Dim cond As String = ""
        If nuevo IsNot Nothing Then
            cond = " AND (nombre, ancho, negrita, escala_letra, cuerpo," &
                " fuente, tamano_letra, cursiva) IS DISTINCT FROM" &
                " (@n::varchar, @a::int, @ne::boolean, @es::numeric, @cu::text," &
                " @fu::varchar, @tl::numeric, @cv::boolean)"
        End If
        ' The current row is copied through INSERT…SELECT. An id that does not exist archives
        ' nothing and raises no error. The template's version is stored as version_fabrica.
        Using cmdH As New NpgsqlCommand(
                "INSERT INTO sis_plantillas_ticket_historial (codigo, empresa_id, nombre, " &
                "descripcion, ancho, negrita, escala_letra, cuerpo, fuente, tamano_letra, " &
                "cursiva, version_fabrica, motivo, usuario_id, usuario) " &
                "SELECT codigo, empresa_id, nombre, descripcion, ancho, negrita, escala_letra, " &
                "cuerpo, fuente, tamano_letra, cursiva, version, @m, @uid, @u " &
                "FROM sis_plantillas_ticket WHERE id=@id" & cond, cn)
            cmdH.Parameters.AddWithValue("@id", id)
            cmdH.Parameters.AddWithValue("@m", motivo)
            ' A current user id of 0 is written as NULL.
            cmdH.Parameters.Add(New NpgsqlParameter("@uid", NpgsqlTypes.NpgsqlDbType.Integer) With {
                .Value = If(Sesion.UsuarioActualID = 0, DBNull.Value, CType(Sesion.UsuarioActualID, Object))})
            cmdH.Parameters.AddWithValue("@u", If(Sesion.LoginActual, ""))
            If nuevo IsNot Nothing Then
                cmdH.Parameters.AddWithValue("@n", If(nuevo.Nombre, ""))
                ' These clamps mirror Guardar and AgregarLetra, so the comparison runs against the
                ' values that will actually be stored.
                cmdH.Parameters.AddWithValue("@a", Math.Max(20, Math.Min(64, nuevo.Ancho)))
                cmdH.Parameters.AddWithValue("@ne", nuevo.Negrita)
                cmdH.Parameters.AddWithValue("@es", Math.Max(0.5D, Math.Min(2.0D, nuevo.EscalaLetra)))
                cmdH.Parameters.AddWithValue("@cu", If(nuevo.Cuerpo, ""))
                cmdH.Parameters.AddWithValue("@fu", FuenteSegura(nuevo.Fuente))
                cmdH.Parameters.AddWithValue("@tl", Math.Max(6D, Math.Min(16D,
                    If(nuevo.TamanoLetra <= 0, 9D, nuevo.TamanoLetra))))
                cmdH.Parameters.AddWithValue("@cv", nuevo.Cursiva)
            End If
            cmdH.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Versiones anteriores de la plantilla `id`, mas recientes
    ''' primero.</summary>
    Public Function Historial(plantillaId As Integer) As List(Of VersionHistorialDTO)
        ' History is joined by code and company, with NULL-safe equality for company, not by
        ' template id. Versions written under the same code and company therefore show up for the
        ' current row. At most 200 are returned, and ties on date are ordered by id.
        Dim lista As New List(Of VersionHistorialDTO)()
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open() : AsegurarEstructura(con)
            Using cmd As New NpgsqlCommand(
                    "SELECT h.id, h.codigo, h.empresa_id, h.nombre, h.ancho, h.negrita, " &
                    "h.escala_letra, h.cuerpo, h.fuente, h.tamano_letra, h.cursiva, " &
                    "h.motivo, h.usuario, h.fecha " &
                    "FROM sis_plantillas_ticket_historial h " &
                    "JOIN sis_plantillas_ticket p ON p.codigo=h.codigo AND p.empresa_id IS NOT DISTINCT FROM h.empresa_id " &
                    "WHERE p.id=@id ORDER BY h.fecha DESC, h.id DESC LIMIT 200", con)
                cmd.Parameters.AddWithValue("@id", plantillaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New VersionHistorialDTO With {
                            .Id = dr.GetInt32(0), .Codigo = dr.GetString(1),
                            .EmpresaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                            .Nombre = dr.GetString(3), .Ancho = dr.GetInt32(4),
                            .Negrita = dr.GetBoolean(5), .EscalaLetra = dr.GetDecimal(6),
                            .Cuerpo = dr.GetString(7), .Fuente = dr.GetString(8),
                            .TamanoLetra = dr.GetDecimal(9), .Cursiva = dr.GetBoolean(10),
                            .Motivo = dr.GetString(11), .Usuario = dr.GetString(12),
                            .Fecha = dr.GetDateTime(13)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Vuelve la plantilla `plantillaId` a la version `historialId`.
    ''' Archiva antes lo que estaba (con motivo "antes de restaurar") para que
    ''' esto siempre se pueda deshacer. Devuelve si hallo la version.</summary>
    Public Function Restaurar(plantillaId As Integer, historialId As Integer) As Boolean
        ' The join requires the history row to belong to the same code and company as the target.
        ' Otherwise nothing is found and False is returned with no change.
        Dim vieja As VersionHistorialDTO = Nothing
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open() : AsegurarEstructura(con)
            Using cmd As New NpgsqlCommand(
                    "SELECT h.nombre, h.ancho, h.negrita, h.escala_letra, h.cuerpo, " &
                    "h.fuente, h.tamano_letra, h.cursiva " &
                    "FROM sis_plantillas_ticket_historial h " &
                    "JOIN sis_plantillas_ticket p ON p.codigo=h.codigo AND p.empresa_id IS NOT DISTINCT FROM h.empresa_id " &
                    "WHERE h.id=@h AND p.id=@id", con)
                cmd.Parameters.AddWithValue("@h", historialId)
                cmd.Parameters.AddWithValue("@id", plantillaId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then vieja = New VersionHistorialDTO With {
                        .Nombre = dr.GetString(0), .Ancho = dr.GetInt32(1),
                        .Negrita = dr.GetBoolean(2), .EscalaLetra = dr.GetDecimal(3),
                        .Cuerpo = dr.GetString(4), .Fuente = dr.GetString(5),
                        .TamanoLetra = dr.GetDecimal(6), .Cursiva = dr.GetBoolean(7)}
                End Using
            End Using
            If vieja Is Nothing Then Return False
            ' Archivar lo que hay ahora antes de escribir encima.
            Dim despues As New PlantillaTicketDTO() With {
                .Nombre = vieja.Nombre, .Ancho = vieja.Ancho, .Negrita = vieja.Negrita,
                .EscalaLetra = vieja.EscalaLetra, .Cuerpo = vieja.Cuerpo,
                .Fuente = vieja.Fuente, .TamanoLetra = vieja.TamanoLetra, .Cursiva = vieja.Cursiva}
            ' Because the restored content is passed in, the current content is archived only if
            ' it differs. Restoring identical content adds no history row.
            Archivar(con, plantillaId, "antes de restaurar", despues)
            Using cmd As New NpgsqlCommand(
                    "UPDATE sis_plantillas_ticket SET nombre=@n, ancho=@a, negrita=@ne, " &
                    "escala_letra=@es, cuerpo=@cu, fuente=@fu, tamano_letra=@tl, " &
                    "cursiva=@cv, actualizacion_disponible=0, updated_at=CURRENT_TIMESTAMP " &
                    "WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", plantillaId)
                cmd.Parameters.AddWithValue("@n", despues.Nombre)
                ' Values are written exactly as stored in history, with no clamping. Descripcion,
                ' version and huella_fabrica are not touched, and the pending-update mark is
                ' cleared.
                cmd.Parameters.AddWithValue("@a", despues.Ancho)
                cmd.Parameters.AddWithValue("@ne", despues.Negrita)
                cmd.Parameters.AddWithValue("@es", despues.EscalaLetra)
                cmd.Parameters.AddWithValue("@cu", despues.Cuerpo)
                cmd.Parameters.AddWithValue("@fu", despues.Fuente)
                cmd.Parameters.AddWithValue("@tl", despues.TamanoLetra)
                cmd.Parameters.AddWithValue("@cv", despues.Cursiva)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Maps one row read with Columnas, by position, into a DTO.
    ''' </summary>
    Private Function Leer(dr As NpgsqlDataReader) As PlantillaTicketDTO
        Return New PlantillaTicketDTO() With {
            .Id = dr.GetInt32(0), .Codigo = dr.GetString(1),
            .Nombre = dr.GetString(2), .Descripcion = dr.GetString(3),
            .EmpresaId = If(dr.IsDBNull(4), CType(Nothing, Integer?),
                dr.GetInt32(4)), .Ancho = dr.GetInt32(5),
            .Negrita = dr.GetBoolean(6), .EscalaLetra = dr.GetDecimal(7),
            .Cuerpo = dr.GetString(8), .Version = dr.GetInt32(9),
            .HuellaFabrica = dr.GetString(10),
            .ActualizacionDisponible = dr.GetInt32(11),
            .Activo = dr.GetBoolean(12),
            .Fuente = dr.GetString(13), .TamanoLetra = dr.GetDecimal(14),
            .Cursiva = dr.GetBoolean(15)}
    End Function

    ''' <summary>Plantilla en borrador que se usa en lugar de la guardada
    ''' mientras se prueba. Va por hilo y se limpia al desechar el resultado de
    ''' <see cref="ProbandoPlantilla"/>.</summary>
    <ThreadStatic> Private _sobrepuesta As PlantillaTicketDTO

    ''' <summary>
    ''' Disposing clears the override only on the thread that runs Dispose, because the field is per
    ''' thread. It must therefore be disposed on the thread that called ProbandoPlantilla.
    ''' </summary>
    Private NotInheritable Class Sobreposicion
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
            _sobrepuesta = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Intended for a Using block around a test print. Each thread holds one override, so a nested
    ''' call replaces it, and the inner Dispose clears it for the outer one as well.
    ''' </summary>
    Public Function ProbandoPlantilla(p As PlantillaTicketDTO) As IDisposable
        _sobrepuesta = p
        Return New Sobreposicion()
    End Function

    ''' <summary>La plantilla activa de un codigo: la propia de la empresa si
    ''' existe; si no, la de fabrica.</summary>
    Public Function Obtener(codigo As String,
                            empresaId As Integer?) As PlantillaTicketDTO
        ' The draft is returned only when its code matches, ignoring case. Company is ignored and
        ' the database is not touched.
        Dim sp As PlantillaTicketDTO = _sobrepuesta
        If sp IsNot Nothing AndAlso String.Equals(sp.Codigo, codigo,
                StringComparison.OrdinalIgnoreCase) Then Return sp
        Try
            Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                con.Open() : AsegurarEstructura(con)
                ' NULLS LAST puts a company row before the factory row. Inactive rows are
                ' excluded, so an inactive company row falls back to factory. With no empresaId,
                ' "empresa_id=NULL" is never true and only the factory row can match.
                Using cmd As New NpgsqlCommand(
                        "SELECT " & Columnas & " " &
                        "FROM sis_plantillas_ticket " &
                        "WHERE codigo=@c AND activo=true " &
                        "AND (empresa_id IS NULL OR empresa_id=@e) " &
                        "ORDER BY empresa_id NULLS LAST LIMIT 1", con)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    cmd.Parameters.Add(New NpgsqlParameter("@e",
                        NpgsqlTypes.NpgsqlDbType.Integer) With {
                        .Value = If(empresaId.HasValue,
                            CType(empresaId.Value, Object), DBNull.Value)})
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then Return Leer(dr)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Both a database failure and a missing template end in Nothing, so callers cannot
            ' tell them apart.
            Log.Warning(ex, "No se pudo leer la plantilla de ticket {Codigo}", codigo)
        End Try
        Return Nothing
    End Function

    ''' <summary>Todas las plantillas (para administrarlas).</summary>
    Public Function Listar() As List(Of PlantillaTicketDTO)
        Dim lista As New List(Of PlantillaTicketDTO)()
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open() : AsegurarEstructura(con)
            ' Factory rows come before company rows within each code. Unlike Obtener, errors are
            ' not caught here.
            Using cmd As New NpgsqlCommand(
                    "SELECT " & Columnas & " " &
                    "FROM sis_plantillas_ticket ORDER BY codigo, empresa_id NULLS FIRST", con)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Leer(dr))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Uses the caller's open connection and ignores activo. The factory partial index allows at
    ''' most one match.
    ''' </summary>
    Private Function ObtenerDeFabrica(cn As NpgsqlConnection,
                                      codigo As String) As PlantillaTicketDTO
        Using cmd As New NpgsqlCommand(
                "SELECT " & Columnas & " " &
                "FROM sis_plantillas_ticket " &
                "WHERE codigo=@c AND empresa_id IS NULL", cn)
            cmd.Parameters.AddWithValue("@c", codigo)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then Return Leer(dr)
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>Guarda (inserta o actualiza). Devuelve el Id.</summary>
    Public Function Guardar(dto As PlantillaTicketDTO) As Integer
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open() : AsegurarEstructura(con)
            ' A positive Id means update. The update never changes codigo, empresa_id, version or
            ' huella_fabrica, and it clears any pending factory update.
            If dto.Id > 0 Then
                ' Archives the old content only when it differs from dto, so saving without
                ' changes leaves no history row.
                Archivar(con, dto.Id, "guardado", dto) ' historial: antes de escribir encima
                Using cmd As New NpgsqlCommand(
                        "UPDATE sis_plantillas_ticket SET nombre=@n, descripcion=@d, " &
                        "ancho=@a, negrita=@ne, escala_letra=@es, cuerpo=@cu, " &
                        "activo=@ac, fuente=@fu, tamano_letra=@tl, cursiva=@cv, " &
                        "actualizacion_disponible=0, " &
                        "updated_at=CURRENT_TIMESTAMP WHERE id=@id", con)
                    cmd.Parameters.AddWithValue("@id", dto.Id)
                    ' Adds @fu, @tl and @cv. Npgsql binds by name, so the order of Add calls does
                    ' not matter.
                    AgregarLetra(cmd, dto)
                    cmd.Parameters.AddWithValue("@n", If(dto.Nombre, ""))
                    cmd.Parameters.AddWithValue("@d", If(dto.Descripcion, ""))
                    cmd.Parameters.AddWithValue("@a", Math.Max(20, Math.Min(64, dto.Ancho)))
                    cmd.Parameters.AddWithValue("@ne", dto.Negrita)
                    cmd.Parameters.AddWithValue("@es", Math.Max(0.5D,
                        Math.Min(2.0D, dto.EscalaLetra)))
                    cmd.Parameters.AddWithValue("@cu", If(dto.Cuerpo, ""))
                    cmd.Parameters.AddWithValue("@ac", dto.Activo)
                    cmd.ExecuteNonQuery()
                End Using
                Return dto.Id
            End If
            ' Insert path for Id 0 or less. A second row for the same code and company, or a
            ' second factory row, violates a unique index and throws.
            Using cmd As New NpgsqlCommand(
                    "INSERT INTO sis_plantillas_ticket (codigo, nombre, descripcion, " &
                    "empresa_id, ancho, negrita, escala_letra, cuerpo, version, " &
                    "huella_fabrica, activo, fuente, tamano_letra, cursiva) " &
                    "VALUES (@c,@n,@d,@e,@a,@ne,@es,@cu,@v,@h,@ac,@fu,@tl,@cv) " &
                    "RETURNING id", con)
                cmd.Parameters.AddWithValue("@c", If(dto.Codigo, ""))
                AgregarLetra(cmd, dto)
                cmd.Parameters.AddWithValue("@n", If(dto.Nombre, ""))
                cmd.Parameters.AddWithValue("@d", If(dto.Descripcion, ""))
                cmd.Parameters.Add(New NpgsqlParameter("@e",
                    NpgsqlTypes.NpgsqlDbType.Integer) With {
                    .Value = If(dto.EmpresaId.HasValue, CType(dto.EmpresaId.Value, Object), DBNull.Value)})
                cmd.Parameters.AddWithValue("@a", Math.Max(20, Math.Min(64, dto.Ancho)))
                cmd.Parameters.AddWithValue("@ne", dto.Negrita)
                cmd.Parameters.AddWithValue("@es", Math.Max(0.5D, Math.Min(2.0D, dto.EscalaLetra)))
                cmd.Parameters.AddWithValue("@cu", If(dto.Cuerpo, ""))
                ' A version below 1 is stored as 1, matching DeJson.
                cmd.Parameters.AddWithValue("@v", Math.Max(1, dto.Version))
                cmd.Parameters.AddWithValue("@h", If(dto.HuellaFabrica, ""))
                cmd.Parameters.AddWithValue("@ac", dto.Activo)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Example for size: 0 becomes 9, 20 is clamped to 16, 4 is raised to 6.
    ''' </summary>
    Private Sub AgregarLetra(cmd As NpgsqlCommand, dto As PlantillaTicketDTO)
        cmd.Parameters.AddWithValue("@fu", FuenteSegura(dto.Fuente))
        cmd.Parameters.AddWithValue("@tl", Math.Max(6D, Math.Min(16D,
            If(dto.TamanoLetra <= 0, 9D, dto.TamanoLetra))))
        cmd.Parameters.AddWithValue("@cv", dto.Cursiva)
    End Sub

    ''' <summary>Nombre de familia aceptado solo si es sencillo (letras, numeros
    ''' y espacios) y de hasta 60 caracteres. Si viene raro o vacio, vuelve la
    ''' letra de fabrica.</summary>
    Public Function FuenteSegura(fuente As String) As String
        Dim f As String = (If(fuente, "")).Trim()
        ' Only ASCII letters, digits and spaces pass. "Courier New" is kept, while "Arial-Bold" or
        ' an accented name becomes Consolas.
        If f = "" OrElse f.Length > 60 OrElse
                Not Regex.IsMatch(f, "^[A-Za-z0-9 ]+$") Then Return LetraDeFabrica
        Return f
    End Function

    ''' <summary>"Volver a fabrica": archiva la version y elimina la plantilla.</summary>
    Public Sub Borrar(id As Integer)
        ' Archives without comparing, then deletes the row whose id is given. After a company row
        ' is deleted, Obtener falls back to the factory row for that code.
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open() : AsegurarEstructura(con)
            Archivar(con, id, "antes de volver a fabrica") ' el dueno puede recuperarla
            Using cmd As New NpgsqlCommand("DELETE FROM sis_plantillas_ticket " &
                    "WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Resultado de una siembra desde fabrica: <see cref="Sembrados"/>
    ''' cuenta las plantillas que faltaban, <see cref="Actualizados"/> las que
    ''' nadie edito y se actualizaron, y <see cref="RespetadosPorEdicionLocal"/>
    ''' las editadas que se dejaron intactas y quedan con actualizacion
    ''' disponible.</summary>
    Public Class ResultadoSiembraTicketDTO
        Public Property Sembrados As Integer
        Public Property Actualizados As Integer
        Public Property RespetadosPorEdicionLocal As Integer
    End Class

    ''' <summary>Siembra desde los archivos JSON de fabrica: inserta lo que
    ''' falte y actualiza a la version nueva lo que nadie edito; lo editado se
    ''' respeta y se marca con actualizacion disponible.</summary>
    Public Function SembrarDeFabrica(carpeta As String) As ResultadoSiembraTicketDTO
        ' A blank or missing folder returns all counts at zero. Each file has its own Try, so one
        ' bad file is logged and the rest are still processed. Only factory rows are compared, and
        ' company rows are never touched.
        Dim res As New ResultadoSiembraTicketDTO()
        If String.IsNullOrWhiteSpace(carpeta) OrElse
                Not IO.Directory.Exists(carpeta) Then Return res
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open() : AsegurarEstructura(con)
            For Each archivo In IO.Directory.GetFiles(carpeta, "*.json")
                Try
                    Dim raiz As JsonObject =
                        TryCast(JsonNode.Parse(IO.File.ReadAllText(
                            archivo, Encoding.UTF8)), JsonObject)
                    ' Only objects with formato "teltarel-ticket" are read. Other JSON files in
                    ' the folder are ignored.
                    If raiz Is Nothing OrElse TextoDe(raiz, "formato") <> "teltarel-ticket" Then Continue For
                    Dim dif As PlantillaTicketDTO = DeJson(raiz)
                    ' DeJson gives "" for missing keys, so files without a code or a body are
                    ' skipped.
                    If dif.Codigo = "" OrElse dif.Cuerpo = "" Then Continue For
                    Dim esta As PlantillaTicketDTO = ObtenerDeFabrica(con, dif.Codigo)
                    ' A new code is inserted as a factory row, fingerprinted from its own content.
                    ' Id is 0, so Guardar takes the insert path on a connection of its own.
                    If esta Is Nothing Then
                        dif.EmpresaId = Nothing
                        dif.HuellaFabrica = CalcularHuella(dif)
                        Guardar(dif) : res.Sembrados += 1
                        Continue For
                    End If
                    ' A row without a fingerprint gets one from its current content, which becomes
                    ' the baseline for detecting later local edits.
                    If esta.HuellaFabrica = "" Then
                        EstamparHuella(con, esta.Id, CalcularHuella(esta))
                        esta.HuellaFabrica = CalcularHuella(esta)
                    End If
                    ' A stored version equal to or above the file's version is left alone, even if
                    ' its content differs.
                    If esta.Version >= dif.Version Then Continue For ' al dia
                    ' Locally edited means the stored fingerprint no longer matches the recomputed
                    ' one. Such a row keeps its content and records the newer version in
                    ' actualizacion_disponible.
                    If esta.ModificadoLocalmente Then
                        MarcarActualizacionDisponible(con, esta.Id, dif.Version)
                        res.RespetadosPorEdicionLocal += 1
                        Log.Information("Plantillas de ticket: {Codigo} tiene version de fabrica {Version} pero esta modificada en esta instalacion; NO se piso",
                            dif.Codigo, dif.Version)
                        Continue For
                    End If
                    ' Unedited rows with an older version are archived and overwritten.
                    ActualizarDeFabrica(con, esta.Id, dif)
                    res.Actualizados += 1
                Catch ex As Exception
                    Log.Warning(ex, "No se pudo sembrar la plantilla de ticket {Archivo}", archivo)
                End Try
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Archives the current content without comparing, then writes the file's values with a
    ''' fingerprint computed from dto. The pending-update mark is reset to 0.
    ''' </summary>
    Private Sub ActualizarDeFabrica(cn As NpgsqlConnection, id As Integer,
                                    dto As PlantillaTicketDTO)
        Archivar(cn, id, "actualizacion de fabrica") ' version anterior al historial
        Using cmd As New NpgsqlCommand(
                "UPDATE sis_plantillas_ticket SET nombre=@n, descripcion=@d, " &
                "ancho=@a, negrita=@ne, escala_letra=@es, cuerpo=@cu, " &
                "version=@v, huella_fabrica=@h, fuente=@fu, tamano_letra=@tl, " &
                "cursiva=@cv, actualizacion_disponible=0, " &
                "updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@fu", FuenteSegura(dto.Fuente))
            cmd.Parameters.AddWithValue("@tl", If(dto.TamanoLetra <= 0, 9D, dto.TamanoLetra))
            cmd.Parameters.AddWithValue("@cv", dto.Cursiva)
            cmd.Parameters.AddWithValue("@n", dto.Nombre) : cmd.Parameters.AddWithValue("@d", dto.Descripcion)
            cmd.Parameters.AddWithValue("@a", dto.Ancho) : cmd.Parameters.AddWithValue("@ne", dto.Negrita)
            cmd.Parameters.AddWithValue("@es", dto.EscalaLetra) : cmd.Parameters.AddWithValue("@cu", dto.Cuerpo)
            cmd.Parameters.AddWithValue("@v", dto.Version) : cmd.Parameters.AddWithValue("@h", CalcularHuella(dto))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Changes only huella_fabrica; the content and version stay as they are.
    ''' </summary>
    Private Sub EstamparHuella(cn As NpgsqlConnection, id As Integer, huella As String)
        Using cmd As New NpgsqlCommand("UPDATE sis_plantillas_ticket SET " &
            "huella_fabrica=@h WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@h", huella)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Stores the pending factory version number. Guardar, Restaurar and ActualizarDeFabrica set it
    ''' back to 0.
    ''' </summary>
    Private Sub MarcarActualizacionDisponible(cn As NpgsqlConnection,
                                              id As Integer, version As Integer)
        Using cmd As New NpgsqlCommand("UPDATE sis_plantillas_ticket SET " &
            "actualizacion_disponible=@v WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@v", version)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---- lectura del JSON de fabrica (tolerante: nada puede tumbar el arranque)

    Private Function DeJson(raiz As JsonObject) As PlantillaTicketDTO
        ' Keys are camelCase. Width is clamped to 20–64 (default 32), version is at least 1, and
        ' an empty font becomes Consolas. Scale and size are taken as given, and Activo is always
        ' True.
        Return New PlantillaTicketDTO() With {
            .Codigo = TextoDe(raiz, "codigo"),
            .Nombre = TextoDe(raiz, "nombre"),
            .Descripcion = TextoDe(raiz, "descripcion"),
            .Ancho = Math.Max(20, Math.Min(64, EnteroDe(raiz, "ancho", 32))),
            .Negrita = BooleanoDe(raiz, "negrita", True),
            .EscalaLetra = DecimalDe(raiz, "escalaLetra", 1D),
            .Cuerpo = TextoDe(raiz, "cuerpo"),
            .Version = Math.Max(1, EnteroDe(raiz, "version", 1)),
            .Fuente = If(TextoDe(raiz, "fuente") = "", LetraDeFabrica, TextoDe(raiz, "fuente")),
            .TamanoLetra = DecimalDe(raiz, "tamanoLetra", 9D),
            .Cursiva = BooleanoDe(raiz, "cursiva", False),
            .Activo = True}
    End Function

    Private Function TextoDe(o As JsonObject, clave As String) As String
        ' A missing key or a JSON null gives "".
        Dim n As JsonNode = o(clave) : Return If(n IsNot Nothing, n.ToString(), "")
    End Function

    Private Function EnteroDe(o As JsonObject, clave As String,
                              Optional porDefecto As Integer = 0) As Integer
        Dim n As JsonNode = o(clave) : Dim v As Integer
        ' Anything that does not parse as Int32 uses the default.
        Return If(n IsNot Nothing AndAlso Integer.TryParse(n.ToString(), v),
            v, porDefecto)
    End Function

    Private Function DecimalDe(o As JsonObject, clave As String,
                               porDefecto As Decimal) As Decimal
        Dim n As JsonNode = o(clave) : Dim v As Decimal
        ' Parsed with any number style in invariant culture; anything else uses the default.
        Return If(n IsNot Nothing AndAlso Decimal.TryParse(n.ToString(),
            Globalization.NumberStyles.Any,
            Globalization.CultureInfo.InvariantCulture, v), v, porDefecto)
    End Function

    Private Function BooleanoDe(o As JsonObject, clave As String,
                                porDefecto As Boolean) As Boolean
        Dim n As JsonNode = o(clave) : Dim v As Boolean
        ' Only text that parses as true or false, ignoring case, is used; anything else uses the
        ' default.
        Return If(n IsNot Nothing AndAlso Boolean.TryParse(n.ToString(), v),
            v, porDefecto)
    End Function

    ''' <summary>
    ''' Property defaults match the table defaults: width 32, bold, scale 1, Consolas, size 9,
    ''' upright.
    ''' </summary>
    Public Class PlantillaTicketDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Descripcion As String = ""
        Public Property Ancho As Integer = 32
        Public Property Negrita As Boolean = True
        Public Property EscalaLetra As Decimal = 1D
        Public Property Cuerpo As String = ""
        Public Property EmpresaId As Integer?    ' Nothing = plantilla de fabrica
        Public Property Version As Integer = 1
        Public Property HuellaFabrica As String = ""
        Public Property ActualizacionDisponible As Integer
        Public Property Activo As Boolean = True
        Public Property Fuente As String = LetraDeFabrica
        Public Property TamanoLetra As Decimal = 9D
        Public Property Cursiva As Boolean

        Public ReadOnly Property ModificadoLocalmente As Boolean
            Get
                ' An empty fingerprint never counts as modified. The SHA-256 is recomputed on
                ' every read of this property.
                Return HuellaFabrica <> "" AndAlso HuellaFabrica <> PlantillaTicketPos.CalcularHuella(Me)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One archived version. Historial fills every property, while Restaurar fills only the content
    ''' and lettering ones.
    ''' </summary>
    Public Class VersionHistorialDTO
        Public Property Id As Integer
        Public Property Codigo As String
        Public Property EmpresaId As Integer?
        Public Property Nombre As String
        Public Property Ancho As Integer
        Public Property Negrita As Boolean
        Public Property EscalaLetra As Decimal
        Public Property Cuerpo As String
        Public Property Fuente As String
        Public Property TamanoLetra As Decimal
        Public Property Cursiva As Boolean
        Public Property Motivo As String
        Public Property Usuario As String
        Public Property Fecha As Date
    End Class
End Module

' Generar turns a HojaExcel into the bytes of a one-sheet .xlsx package. It writes each row as
' SpreadsheetML through Celda, naming cells with Columna, then zips that sheet in memory with
' fixed workbook, relationship, content-type and style parts. The style numbers given to Celda are
' positions in the cellXfs list of styles.xml, so the two must change together. NombreArchivo
' stands apart and only suggests a file name.
Imports System.IO.Compression
Imports System.Security

Namespace TELTAREL
''' <summary>
''' Arma un libro de Excel (.xlsx) de una sola hoja: titulo, subtitulo, encabezados y filas. Los
''' numeros y las fechas se guardan como valores (las fechas con formato dd/mm/aaaa) y lo demas como
''' texto. El libro es SpreadsheetML escrito a mano en un zip.
''' </summary>
Public Module ExportarExcel

    ''' <summary>
    ''' This is the input for Generar. Each Filas entry is one row with its cells taken by position,
    ''' and rows may differ in length.
    ''' </summary>
    Public Class HojaExcel
        Public Property Titulo As String = ""
        Public Property Subtitulo As String = ""
        Public Property Columnas As New List(Of String)
        Public Property Filas As New List(Of Object())
    End Class

    ''' <summary>
    ''' Any character other than a letter, digit, space or hyphen becomes an underscore, so
    ''' "Ventas/Marzo" gives "Ventas_Marzo" plus the timestamp. A null or blank title falls back to
    ''' Listado.
    ''' </summary>
    Public Function NombreArchivo(titulo As String) As String
        Dim t As String = If(titulo, "Listado")
        Dim limpio = New String(t.Select(Function(ch) If(Char.IsLetterOrDigit(ch) OrElse ch = " "c OrElse ch = "-"c, ch, "_"c)).ToArray()).Trim()
        If limpio = "" Then limpio = "Listado"
        Return limpio & " " & DateTime.Now.ToString("yyyy-MM-dd HHmm") & ".xlsx"
    End Function

    ''' <summary>
    ''' Converts a zero-based column index into letters in bijective base 26. For example, 0 gives A
    ''' and 25 gives Z. For 27, i becomes 28: the first pass yields B, and the second yields A,
    ''' giving AB.
    ''' </summary>
    Private Function Columna(i As Integer) As String
        Dim s As String = ""
        i += 1
        While i > 0
            s = ChrW(AscW("A"c) + (i - 1) Mod 26) & s
            i = (i - 1) \ 26
        End While
        Return s
    End Function

    ''' <summary>
    ''' Returns one cell element. Null or DBNull returns an empty string, so the cell is left out
    ''' and reads as empty. estiloTexto reaches only text cells, so a number or date in a bold row
    ''' stays plain.
    ''' </summary>
    Private Function Celda(ref As String, v As Object, estiloTexto As Integer) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        If TypeOf v Is Date Then
            ' Dates are stored as OLE Automation serial numbers with style 1, which displays them
            ' as dd/mm/yyyy.
            Return $"<c r=""{ref}"" s=""1""><v>{CDate(v).ToOADate().ToString(CultureInfo.InvariantCulture)}</v></c>"
        End If
        ' Numbers pass through Decimal and the invariant culture, so the stored value always uses
        ' a dot, whatever the machine's culture is.
        If TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Single Then
            Return $"<c r=""{ref}""><v>{Convert.ToDecimal(v).ToString(CultureInfo.InvariantCulture)}</v></c>"
        End If
        If TypeOf v Is Boolean Then Return $"<c r=""{ref}"" t=""b""><v>{If(CBool(v), 1, 0)}</v></c>"
        ' Everything else becomes an inline string. Escape encodes XML special characters, and
        ' xml:space=preserve keeps leading and trailing spaces.
        Return $"<c r=""{ref}"" t=""inlineStr""{If(estiloTexto > 0, $" s=""{estiloTexto}""", "")}><is><t xml:space=""preserve"">{SecurityElement.Escape(Convert.ToString(v, CultureInfo.CurrentCulture))}</t></is></c>"
    End Function

    Public Function Generar(hoja As HojaExcel) As Byte()
        Dim filas As New StringBuilder()
        Dim n As Integer = 0
        Dim agregar = Sub(valores As IList(Of Object), estilo As Integer)
                          n += 1
                          filas.Append($"<row r=""{n}"">")
                          For i = 0 To valores.Count - 1
                              filas.Append(Celda(Columna(i) & n, valores(i), estilo))
                          Next
                          filas.Append("</row>")
                      End Sub
        If hoja.Titulo <> "" Then agregar({hoja.Titulo}, 2)
        If hoja.Subtitulo <> "" Then agregar({hoja.Subtitulo}, 0)
        ' This leaves one blank row before the headers. With both a title and a subtitle, the
        ' headers land on row 4 and the data starts on row 5; with neither, the headers are on row
        ' 1.
        If n > 0 Then n += 1
        agregar(hoja.Columnas.Cast(Of Object).ToList(), 2)
        For Each f In hoja.Filas
            agregar(f, 0)
        Next

        ' s=1 and style 2 index the cellXfs order here: default, then the custom date format 164,
        ' then the bold font. Only the sheet part varies between calls.
        Dim partes As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/><Override PartName=""/xl/styles.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.styles+xml""/></Types>"},
            {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Hoja1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/><Relationship Id=""rId2"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/styles"" Target=""styles.xml""/></Relationships>"},
            {"xl/styles.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><styleSheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><numFmts count=""1""><numFmt numFmtId=""164"" formatCode=""dd/mm/yyyy""/></numFmts><fonts count=""2""><font><sz val=""11""/><name val=""Calibri""/></font><font><b/><sz val=""11""/><name val=""Calibri""/></font></fonts><fills count=""2""><fill><patternFill patternType=""none""/></fill><fill><patternFill patternType=""gray125""/></fill></fills><borders count=""1""><border/></borders><cellStyleXfs count=""1""><xf/></cellStyleXfs><cellXfs count=""3""><xf/><xf numFmtId=""164"" applyNumberFormat=""1""/><xf fontId=""1"" applyFont=""1""/></cellXfs></styleSheet>"},
            {"xl/worksheets/sheet1.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>" & filas.ToString() & "</sheetData></worksheet>"}}
        Using ms As New MemoryStream()
            ' leaveOpen True keeps ms readable after the archive is disposed. The archive must
            ' close first so that its directory is written before ToArray runs.
            ' UTF8Encoding(False) writes the parts without a byte order mark.
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                For Each p In partes
                    Using w As New StreamWriter(zip.CreateEntry(p.Key).Open(), New UTF8Encoding(False))
                        w.Write(p.Value)
                    End Using
                Next
            End Using
            Return ms.ToArray()
        End Using
    End Function

End Module
End Namespace

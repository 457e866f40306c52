' Builds a one-document PDF certificate for an active vacation record and returns it as a byte
' array. GenerarPdf opens one connection and uses it to read the vacation row with its employee
' data, the company header, the service years at the vacation start, the days owed by law and the
' open-period balance. The connection is closed before drawing, so Dibujar and the Lienzo page
' helper only work on values already read. Lienzo keeps a vertical cursor and the current page's
' graphics, opens new pages when space runs out, and stamps page numbers only at the end, once the
' total page count is known.
Imports System.IO
Imports Npgsql
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

''' <summary>
''' Constancia de vacaciones: entrega al empleado de la antigüedad, los días por disfrutar/pagar y la fecha de
''' regreso (Ley Federal del Trabajo). Para vacaciones que estén activas.
''' </summary>
Public Module FormatoVacacionesPos
    ''' <summary>
    ''' Page size in points (612 by 792), with the margin and the footer band reserved at the bottom
    ''' of every page.
    ''' </summary>
    Private Const AnchoHoja As Double = 612.0
    Private Const AltoHoja As Double = 792.0
    Private Const Margen As Double = 40.0
    Private Const PiePagina As Double = 36.0

    ''' <summary>
    ''' Returns Nothing when the id matches no row; throws InvalidOperationException when the row
    ''' exists but its state is not ACTIVO, compared without regard to case.
    ''' </summary>
    Public Function GenerarPdf(vacacionId As Integer) As Byte()
        FuentesPdf.Asegurar()

        Dim d As DatosVacacion = Nothing
        Dim empresa As String = ""
        Dim rfc As String = ""
        Dim logo As Byte() = Nothing
        Dim diasLey As Integer = 0
        Dim saldo As String = ""
        Dim anio As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The reader is disposed before the next queries run on the same connection, since
            ' each helper opens and closes its own reader.
            d = LeerVacacion(cn, vacacionId)
            If d Is Nothing Then Return Nothing
            ' Formato de las *activas*: es la constancia que se entrega al empleado; no se emite sobre una cancelada.
            If Not String.Equals(d.Estado, "ACTIVO", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Ese registro está " & d.Estado.ToLowerInvariant() & ": el formato es de las vacaciones activas.")
            End If
            LeerEmpresa(cn, empresa, rfc, logo)
            ' Seniority is measured at the first vacation day, not today, so the year of service
            ' and the legal days match the period being certified.
            anio = AniosCumplidosAl(d.FechaIngreso, d.Inicio)
            diasLey = DiasQueCorresponden(cn, anio)
            saldo = SaldoDeVacaciones(cn, d.EmpleadoId)
        End Using
        ' A null current user name becomes an empty string, which leaves the "Autoriza" signature
        ' line blank.
        Return Dibujar(d, empresa, rfc, logo, anio, diasLey, saldo, If(Sesion.NombreUsuarioActual, ""))
    End Function

    ''' <summary>Datos del renglón de vacaciones, su trabajador y sus fechas de ingreso y puesto.</summary>
    Friend Class DatosVacacion
        Public Id As Integer
        Public EmpleadoId As Integer
        Public Inicio As Date
        Public Fin As Date
        Public Dias As Decimal
        Public Tipo As String = ""
        Public Monto As Decimal
        Public Estado As String = ""
        Public Observaciones As String = ""
        Public SucursalRegistro As String = ""
        Public Nombre As String = ""
        Public Numero As String = ""
        Public Puesto As String = ""
        Public SucursalEmpleado As String = ""
        Public FechaIngreso As Date?
        Public Rfc As String = ""
        Public Nss As String = ""
    End Class

    ''' <summary>
    ''' Joins the employee with an inner join, so a vacation whose employee row is gone reads as not
    ''' found; branches and job title use left joins and may be blank. The text from
    ''' Sesion.FragmentoFiltroSucursales is appended after the id condition, so its restriction
    ''' applies to the vacation's branch.
    ''' </summary>
    Friend Function LeerVacacion(cn As NpgsqlConnection, vacacionId As Integer) As DatosVacacion
        ' Column 12 takes the catalog job description first, then the employee's own non-empty job
        ' text, then an empty string.
        Using cmd As New NpgsqlCommand("SELECT v.id, v.empleado_id, v.fecha_inicio, v.fecha_fin, v.dias, COALESCE(v.tipo,''), v.monto, COALESCE(v.estado,''), COALESCE(v.observaciones,''), COALESCE(s.nombre,''), TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')), COALESCE(e.numero_empleado::text,''), COALESCE(p.descripcion, NULLIF(e.puesto,''), ''), COALESCE(se.nombre,''), e.fecha_ingreso, COALESCE(e.rfc::text,''), COALESCE(e.nss::text,'') FROM nom_vacaciones v INNER JOIN nom_empleados e ON e.id = v.empleado_id LEFT JOIN sis_sucursales s ON s.id = v.sucursal_id LEFT JOIN sis_sucursales se ON se.id = e.sucursal_id LEFT JOIN nom_puestos p ON p.id = e.puesto_id WHERE v.id = @id" & Sesion.FragmentoFiltroSucursales("v.sucursal_id"), cn)
            cmd.Parameters.AddWithValue("@id", vacacionId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Dim v As New DatosVacacion With {
                    .Id = dr.GetInt32(0),
                    .EmpleadoId = dr.GetInt32(1),
                    .Inicio = dr.GetDateTime(2),
                    .Fin = dr.GetDateTime(3),
                    .Dias = Convert.ToDecimal(dr.GetValue(4)),
                    .Tipo = dr.GetString(5)
                }
                ' Monto and the hire date (column 14) are the only columns read with a null check;
                ' every other text column is wrapped in COALESCE in the query.
                v.Monto = If(dr.IsDBNull(6), 0D, Convert.ToDecimal(dr.GetValue(6)))
                v.Estado = dr.GetString(7)
                v.Observaciones = dr.GetString(8)
                v.SucursalRegistro = dr.GetString(9)
                v.Nombre = dr.GetString(10)
                v.Numero = dr.GetString(11)
                v.Puesto = dr.GetString(12)
                v.SucursalEmpleado = dr.GetString(13)
                v.FechaIngreso = If(dr.IsDBNull(14), CType(Nothing, Date?), dr.GetDateTime(14))
                v.Rfc = dr.GetString(15)
                v.Nss = dr.GetString(16)
                Return v
            End Using
        End Using
    End Function

    ''' <summary>Nombre, RFC y logo de la empresa activa; lo que falte se toma de la configuración general.</summary>
    Friend Sub LeerEmpresa(cn As NpgsqlConnection, ByRef nombre As String, ByRef rfc As String, ByRef logo As Byte())
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(NULLIF(nombre_fiscal,''), nombre, ''), COALESCE(rfc::text,''), logo FROM tes_empresas WHERE id = @e", cn)
                ' A company id below 1 is raised to 1, so a session with no active company reads
                ' company 1.
                cmd.Parameters.AddWithValue("@e", Math.Max(1, Sesion.EmpresaActivaId))
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        nombre = dr.GetString(0)
                        rfc = dr.GetString(1)
                        If Not dr.IsDBNull(2) Then logo = CType(dr(2), Byte())
                    End If
                End Using
            End Using
        Catch
        End Try
        ' The fallback runs if any one of the three is missing, and then fills only the missing
        ' pieces, keeping values already found.
        If nombre = "" OrElse rfc = "" OrElse logo Is Nothing OrElse logo.Length <= 0 Then
            Try
                Using cmd As New NpgsqlCommand("SELECT COALESCE(nombre,''), COALESCE(rfc::text,''), logo FROM sis_empresa_configuracion WHERE id = 1", cn)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then
                            If nombre = "" Then nombre = dr.GetString(0)
                            If rfc = "" Then rfc = dr.GetString(1)
                            If logo Is Nothing OrElse logo.Length = 0 Then
                                If Not dr.IsDBNull(2) Then logo = CType(dr(2), Byte())
                            End If
                        End If
                    End Using
                End Using
            Catch
            End Try
        End If
    End Sub

    ''' <summary>Años de servicio cumplidos por el trabajador a una fecha de corte.</summary>
    ''' <param name="ingreso">Fecha de ingreso del trabajador.</param>
    ''' <param name="corte">Fecha de corte (normalmente el inicio de las vacaciones).</param>
    ''' <returns>Años de servicio cumplidos al corte (0 si aún no llega al primer aniversario).</returns>
    Friend Function AniosCumplidosAl(ingreso As Date?, corte As Date) As Integer
        If Not ingreso.HasValue Then Return 0
        Dim ing As Date = ingreso.Value.Date
        If corte < ing Then Return 0
        Dim anios As Integer = corte.Year - ing.Year
        If ing.AddYears(anios) > corte Then anios -= 1
        Return Math.Max(0, anios)
    End Function

    ''' <summary>Antigüedad al corte en años y meses.</summary>
    Friend Function AntiguedadAl(ingreso As Date?, corte As Date) As String
        If Not ingreso.HasValue Then Return ""
        Dim ing As Date = ingreso.Value.Date
        If corte < ing Then Return "0 años"
        Dim anios As Integer = AniosCumplidosAl(ingreso, corte)
        Dim aniv As Date = ing.AddYears(anios)
        Dim meses As Integer = (corte.Year - aniv.Year) * 12 + (corte.Month - aniv.Month)
        If corte.Day < aniv.Day Then meses -= 1
        If meses < 0 Then meses = 0
        Dim txt As String = anios.ToString() & If(anios = 1, " año", " años")
        If meses > 0 Then txt &= " " & meses.ToString() & If(meses = 1, " mes", " meses")
        Return txt
    End Function

    ''' <summary>
    ''' Días de vacaciones que le corresponden al trabajador según su antigüedad: se toman del esquema legal y, si falta
    ''' el año, de la progresión de ley (12, 14, 16, 18 y 20 los primeros cinco años y después +2 por cada lustro).
    ''' </summary>
    ''' <param name="anioServicio">Año de servicio cumplido.</param>
    Friend Function DiasQueCorresponden(cn As NpgsqlConnection, anioServicio As Integer) As Integer
        If anioServicio <= 0 Then Return 0
        ' 1) Del esquema legal sembrado; 2) progresión de ley de respaldo si falta el año.
        Try
            ' The legal scheme is seeded before each lookup; any exception or a non-positive day
            ' count falls through to the built-in table below.
            RhVacacionesLeyPos.SembrarEsquemaLey(cn)
            Dim dias As Integer = RhVacacionesLeyPos.DiasDeAnio(cn, RhVacacionesLeyPos.IdEsquemaLey(cn), anioServicio)
            If dias > 0 Then Return dias
        Catch
        End Try
        Select Case anioServicio
            Case 1 : Return 12
            Case 2 : Return 14
            Case 3 : Return 16
            Case 4 : Return 18
            Case 5 : Return 20
            Case Else
                ' Suma 2 días por cada lustro cumplido a partir del 6º año.
                Return 20 + 2 * CInt(Math.Ceiling((anioServicio - 5) / 5.0))
        End Select
    End Function

    ''' <summary>Saldo vigente del trabajador, resumido: los días pendientes por gozar o pagar al día de hoy.</summary>
    Friend Function SaldoDeVacaciones(cn As NpgsqlConnection, empleadoId As Integer) As String
        Try
            Using cmd As New NpgsqlCommand("SELECT COUNT(*), COALESCE(SUM(dias_derecho),0), COALESCE(SUM(dias_gozados),0), COALESCE(SUM(dias_pagados),0), COALESCE(SUM(dias_saldo),0) FROM rh_vacacion_periodos WHERE empleado_id = @e AND NOT cerrado", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read() OrElse Convert.ToInt64(dr.GetValue(0)) = 0 Then Return ""
                    Dim sep As String = "  ·  "
                    ' The "0.##" format drops trailing zeros: 12.50 prints as "12.5" and 14.00 as
                    ' "14".
                    Return "Derecho " & Convert.ToDecimal(dr.GetValue(1)).ToString("0.##") & sep &
                           "Gozados " & Convert.ToDecimal(dr.GetValue(2)).ToString("0.##") & sep &
                           "Pagados " & Convert.ToDecimal(dr.GetValue(3)).ToString("0.##") & sep &
                           "Pendientes " & Convert.ToDecimal(dr.GetValue(4)).ToString("0.##")
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lays out the whole certificate top to bottom on one Lienzo: header, employee data, period
    ''' block, optional balance and notes, statement, signatures and legal footnote, then numbers
    ''' the pages and saves.
    ''' </summary>
    Private Function Dibujar(v As DatosVacacion, empresa As String, rfc As String, logo As Byte(), anioServicio As Integer, diasDeLey As Integer, saldo As String, autoriza As String) As Byte()
        Dim gozadas As Boolean = Not v.Tipo.StartsWith("GOZ", StringComparison.OrdinalIgnoreCase)
        Dim nombre As String = v.Nombre
        Dim periodo As String = v.Inicio.ToString(FormatoPos.FormatoFecha) & " al " & v.Fin.ToString(FormatoPos.FormatoFecha)

        Using doc As New PdfDocument()
            doc.Info.Title = "Vacaciones - " & nombre
            ' These values are repeated on every page, because NuevaHoja redraws the header from
            ' them each time it opens a page.
            Dim lz As New Lienzo With {
                .Doc = doc,
                .Empresa = If(empresa, ""),
                .Rfc = If(rfc, ""),
                .Logo = logo,
                .Titulo = If(gozadas, "CONSTANCIA Y PAGO DE VACACIONES", "CONSTANCIA Y AUTORIZACIÓN DE VACACIONES"),
                .Folio = "Folio " & v.Id.ToString(),
                .Identificacion = "Trabajador: " & nombre & "    Periodo: " & periodo
            }
            ' The first page must be opened here, because every Lienzo drawing method uses Gfx and
            ' the cursor that NuevaHoja sets.
            lz.NuevaHoja()

            ' Datos del trabajador y su antigüedad, para aclarar los días que le corresponden.
            lz.Generales(New List(Of Tuple(Of String, String))() From {
                Tuple.Create("Trabajador", nombre),
                Tuple.Create("No. de empleado", v.Numero),
                Tuple.Create("Puesto", v.Puesto),
                Tuple.Create("Centro de trabajo", If(v.SucursalRegistro <> "", v.SucursalRegistro, v.SucursalEmpleado)),
                Tuple.Create("Fecha de ingreso", If(v.FechaIngreso.HasValue, v.FechaIngreso.Value.ToString(FormatoPos.FormatoFecha), "")),
                Tuple.Create("Antigüedad al inicio del periodo", AntiguedadAl(v.FechaIngreso, v.Inicio)),
                Tuple.Create("Año de servicio", If(anioServicio > 0, anioServicio.ToString() & "º", "")),
                Tuple.Create("Días que le corresponden por ley", If(diasDeLey > 0, diasDeLey.ToString() & " días", "")),
                Tuple.Create("RFC", v.Rfc),
                Tuple.Create("NSS", v.Nss)
            })

            lz.Seccion("Periodo autorizado")
            lz.Parrafo(If(gozadas, "Días de vacaciones PAGADOS conforme al registro:", "Días de vacaciones a DISFRUTAR:"), lz.FNormal, Nothing)
            lz.Y += 4
            lz.Generales(New List(Of Tuple(Of String, String))() From {
                Tuple.Create("Del", v.Inicio.ToString(FormatoPos.FormatoFecha)),
                Tuple.Create("Al", v.Fin.ToString(FormatoPos.FormatoFecha)),
                Tuple.Create("Días", v.Dias.ToString("0.##")),
                Tuple.Create("Tipo", If(v.Tipo.StartsWith("GOZ", StringComparison.OrdinalIgnoreCase), "Gozadas",
                                  If(v.Tipo.StartsWith("PAG", StringComparison.OrdinalIgnoreCase), "Pagadas", "Prima"))),
                Tuple.Create("Se reincorpora el", v.Fin.AddDays(1).ToString(FormatoPos.FormatoFecha)),
                Tuple.Create("Importe registrado", FormatoPos.MonedaConSigno(v.Monto))
            })
            If saldo <> "" Then lz.Campo("Saldo de días al día de hoy", saldo)
            If v.Observaciones <> "" Then lz.Campo("Observaciones", v.Observaciones)

            lz.Y += 8
            lz.Parrafo("El trabajador manifiesta que se le hizo saber su antigüedad, los días de vacaciones que le corresponden y la fecha en que debe disfrutarlos, y está de acuerdo con el periodo señalado. " &
                       If(gozadas, "Recibe de conformidad el importe correspondiente a los días señalados y a la prima vacacional de ley.", "Recibe de conformidad la prima vacacional correspondiente a estos días."), lz.FNormal, Nothing)
            lz.Firmas(New List(Of Tuple(Of String, String))() From {
                Tuple.Create("Trabajador (recibí de conformidad)", nombre),
                Tuple.Create("Autoriza", autoriza),
                Tuple.Create("Jefe inmediato", ""),
                Tuple.Create("Recursos Humanos", "")
            })

            lz.Y += 10
            lz.Parrafo("Fundamento: arts. 76, 78, 80 y 81 de la Ley Federal del Trabajo. El art. 81 obliga a entregar al trabajador una constancia anual con su antigüedad, los días de vacaciones que le corresponden y la fecha en que debe disfrutarlos; las vacaciones deben concederse dentro de los seis meses siguientes al cumplimiento del año de servicios.", lz.FChica, XBrushes.DimGray)
            lz.Parrafo("Se imprime en original para el expediente del trabajador y copia para el interesado.", lz.FChica, XBrushes.DimGray)

            ' Numbering must come after all drawing, since the footer shows the total page count
            ' and Numerar releases the current graphics.
            lz.Numerar()
            Using ms As New MemoryStream()
                ' Saving with closeStream False leaves the memory stream open, so ToArray can
                ' still read the bytes.
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Page-layout helper that keeps the current page's graphics and a vertical cursor Y, in points
    ''' from the top edge. Each drawing method first calls Asegurar with the height it needs and
    ''' then moves Y down by what it used.
    ''' </summary>
    Private Class Lienzo
        Public Doc As PdfDocument
        Public Gfx As XGraphics
        Public Y As Double
        Public Titulo As String
        Public Folio As String ' Identificador corto junto al título.
        Public Identificacion As String ' Línea de identificación bajo el encabezado.
        Public Empresa As String
        Public Rfc As String
        Public Logo As Byte()
        ''' <summary>
        ''' Every page opened is kept here so Numerar can reopen each one for its footer.
        ''' </summary>
        Public Hojas As New List(Of PdfPage)()
        Public ReadOnly FTitulo As New XFont("Arial", 13, XFontStyleEx.Bold)
        Public ReadOnly FNegrita As New XFont("Arial", 9, XFontStyleEx.Bold)
        Public ReadOnly FNormal As New XFont("Arial", 9)
        Public ReadOnly FChica As New XFont("Arial", 7.5)
        Public ReadOnly FSeccion As New XFont("Arial", 10, XFontStyleEx.Bold)

        ''' <summary>
        ''' Releases the previous page's graphics, adds a Letter-size page, and draws the header.
        ''' The cursor ends 73 points below the top margin: 50 for the header block, 13 for the
        ''' identification line and 10 after the rule.
        ''' </summary>
        Public Sub NuevaHoja()
            If Gfx IsNot Nothing Then Gfx.Dispose()
            Dim p As PdfPage = Doc.AddPage()
            p.Width = XUnit.FromPoint(AnchoHoja)
            p.Height = XUnit.FromPoint(AltoHoja)
            Hojas.Add(p)
            Gfx = XGraphics.FromPdfPage(p)
            Y = Margen

            Dim xDatos As Double = Margen
            If Logo IsNot Nothing AndAlso Logo.Length > 0 Then
                Try
                    Using ms As New MemoryStream(Logo, 0, Logo.Length, False, True)
                        Dim img As XImage = XImage.FromStream(ms)
                        ' Scales the logo to fit a 90 by 45 point box while keeping its
                        ' proportions: a 300 by 100 image gets min(0.3, 0.45) = 0.3, drawn at 90
                        ' by 30. Math.Max(1, …) avoids dividing by a zero size.
                        Dim sc = Math.Min(90.0 / Math.Max(1, img.PointWidth), 45.0 / Math.Max(1, img.PointHeight))
                        Gfx.DrawImage(img, Margen, Y, img.PointWidth * sc, img.PointHeight * sc)
                    End Using
                    ' The company name moves right of the logo only if the image loaded; an
                    ' unreadable logo is skipped and the text stays at the margin.
                    xDatos = 140
                Catch
                End Try
            End If

            Gfx.DrawString(Empresa, FNegrita, XBrushes.Black, New XRect(xDatos, Y, 260, 14), XStringFormats.TopLeft)
            If Rfc <> "" Then Gfx.DrawString("RFC: " & Rfc, FChica, XBrushes.Black, New XRect(xDatos, Y + 15, 260, 12), XStringFormats.TopLeft)
            ' The title and folio are right-aligned against the right margin by using a box that
            ' starts at x = 0.
            Gfx.DrawString(Titulo, FTitulo, XBrushes.Black, New XRect(0, Y, AnchoHoja - Margen, 18), XStringFormats.TopRight)
            Gfx.DrawString(Folio, FChica, XBrushes.Black, New XRect(0, Y + 20, AnchoHoja - Margen, 12), XStringFormats.TopRight)

            Y += 50
            Gfx.DrawString(Identificacion, FChica, XBrushes.Black, New XRect(Margen, Y, AnchoHoja - Margen * 2, 12), XStringFormats.TopLeft)
            Y += 13
            Gfx.DrawLine(New XPen(XColors.Black, 1), Margen, Y, AnchoHoja - Margen, Y)
            Y += 10
        End Sub

        ''' <summary>
        ''' Opens a new page when the requested height would cross into the bottom margin and footer
        ''' band, that is past y = 792 − 40 − 36 = 716.
        ''' </summary>
        Public Sub Asegurar(alto As Double)
            If Y + alto > AltoHoja - Margen - PiePagina Then NuevaHoja()
        End Sub

        ''' <summary>
        ''' Greedy word wrap: words are added while the measured width fits, and a single word wider
        ''' than the limit stays whole on its own line. Explicit line breaks start new lines, and an
        ''' empty paragraph yields one empty line. It measures with Gfx, so a page must already be
        ''' open.
        ''' </summary>
        Public Function Partir(texto As String, fuente As XFont, ancho As Double) As List(Of String)
            Dim lineas As New List(Of String)()
            For Each parrafo As String In (If(texto, "")).Replace(vbCrLf, vbLf).Split(vbLf)
                Dim actual As String = ""
                For Each palabra In parrafo.Split(" "c)
                    Dim prueba As String = If(actual = "", palabra, actual & " " & palabra)
                    If actual <> "" AndAlso Gfx.MeasureString(prueba, fuente).Width > ancho Then
                        lineas.Add(actual)
                        actual = palabra
                    Else
                        actual = prueba
                    End If
                Next
                lineas.Add(actual)
            Next
            Return lineas
        End Function

        Public Sub Parrafo(texto As String, fuente As XFont, Optional pincel As XBrush = Nothing)
            Dim ancho As Double = AnchoHoja - Margen * 2
            For Each linea In Partir(texto, fuente, ancho)
                ' Each line reserves 13 points but advances 12.5, so a paragraph can split across
                ' pages between any two lines.
                Asegurar(13)
                Gfx.DrawString(linea, fuente, If(pincel, XBrushes.Black), New XRect(Margen, Y, ancho, 12), XStringFormats.TopLeft)
                Y += 12.5
            Next
        End Sub

        Public Sub Seccion(texto As String)
            ' Requires 40 points free before drawing the heading band, so the heading goes to the
            ' next page instead of ending up alone at the bottom.
            Asegurar(Margen)
            Y += 6
            Gfx.DrawRectangle(XBrushes.Gainsboro, New XRect(Margen, Y, AnchoHoja - Margen * 2, 16))
            Gfx.DrawString(texto.ToUpperInvariant(), FSeccion, XBrushes.Black, New XRect(Margen + 4, Y + 2, AnchoHoja - Margen * 2 - 8, 14), XStringFormats.TopLeft)
            Y += 21
        End Sub

        ' Bloque de datos de dos columnas: la etiqueta en negrita a la izquierda y el valor a su derecha.
        Public Sub Generales(pares As List(Of Tuple(Of String, String)))
            Dim colAncho As Double = 266
            Dim etiquetaAncho As Double = 130
            For Each p In pares
                etiquetaAncho = Math.Max(etiquetaAncho, Math.Min(165, Gfx.MeasureString(p.Item1 & ":", FNegrita).Width + 6))
            Next
            For i As Integer = 0 To pares.Count - 1 Step 2
                Asegurar(15)
                For j As Integer = 0 To 1
                    If i + j >= pares.Count Then Exit For
                    Dim x0 As Double = Margen + j * colAncho
                    Gfx.DrawString(pares(i + j).Item1 & ":", FNegrita, XBrushes.Black, New XRect(x0, Y, etiquetaAncho, 12), XStringFormats.TopLeft)
                    Dim valor As String = If(pares(i + j).Item2, "")
                    Dim disp As Double = colAncho - etiquetaAncho - 6
                    ' Too-long values lose one character at a time until they fit, with no
                    ' ellipsis; at least one character is always kept.
                    Do While valor.Length > 1 AndAlso Gfx.MeasureString(valor, FNormal).Width > disp
                        valor = valor.Substring(0, valor.Length - 1)
                    Loop
                    Gfx.DrawString(valor, FNormal, XBrushes.Black, New XRect(x0 + etiquetaAncho, Y, disp, 12), XStringFormats.TopLeft)
                Next
                Y += 15
            Next
        End Sub

        ' Dato suelto etiqueta + valor, con el valor partido en renglones a todo lo ancho.
        Public Sub Campo(etiqueta As String, valor As String)
            Dim etiquetaAncho As Double = 150
            Dim valorAncho As Double = AnchoHoja - Margen * 2 - etiquetaAncho
            Dim lineas As List(Of String) = Partir(valor, FNormal, valorAncho)
            Asegurar(15)
            Gfx.DrawString(etiqueta & ":", FNegrita, XBrushes.Black, New XRect(Margen, Y, etiquetaAncho, 12), XStringFormats.TopLeft)
            For Each l In lineas
                Asegurar(13)
                Gfx.DrawString(l, FNormal, XBrushes.Black, New XRect(Margen + etiquetaAncho, Y, valorAncho, 12), XStringFormats.TopLeft)
                Y += 13
            Next
            Y += 2
        End Sub

        ''' <summary>
        ''' Reserves the whole signature block up front, 70 points per row of two plus 10, so the
        ''' block is not split across pages; four signatures need 2·70 + 10 = 150 points.
        ''' </summary>
        Public Sub Firmas(firmas As List(Of Tuple(Of String, String)))
            Dim filas As Integer = CInt(Math.Ceiling(firmas.Count / 2.0))
            Asegurar(filas * 70 + 10)
            Y += 10
            Dim colAncho As Double = 266
            Dim lineaAncho As Double = 210
            For i As Integer = 0 To firmas.Count - 1 Step 2
                Y += 42
                For j As Integer = 0 To 1
                    If i + j >= firmas.Count Then Exit For
                    ' Centers a 210-point line inside each 266-point column, with the name above
                    ' the caption under the line.
                    Dim x0 As Double = Margen + j * colAncho + (colAncho - lineaAncho) / 2
                    Gfx.DrawLine(New XPen(XColors.Black, 0.8), x0, Y, x0 + lineaAncho, Y)
                    Gfx.DrawString(If(firmas(i + j).Item2, ""), FNormal, XBrushes.Black, New XRect(x0, Y + 3, lineaAncho, 12), XStringFormats.TopCenter)
                    Gfx.DrawString(firmas(i + j).Item1, FChica, XBrushes.Black, New XRect(x0, Y + 15, lineaAncho, 12), XStringFormats.TopCenter)
                Next
                Y += 28
            Next
        End Sub

        ''' <summary>
        ''' The open graphics is disposed first, so each page can be opened again for drawing. The
        ''' footer goes into the reserved band at y = 792 − 36 − 4 and shows the print time from the
        ''' local clock.
        ''' </summary>
        Public Sub Numerar()
            If Gfx IsNot Nothing Then
                Gfx.Dispose()
                Gfx = Nothing
            End If
            For i As Integer = 0 To Hojas.Count - 1
                Using g As XGraphics = XGraphics.FromPdfPage(Hojas(i))
                    g.DrawString("Hoja " & (i + 1).ToString() & " de " & Hojas.Count.ToString() & "   ·   Impreso " & Date.Now.ToString(FormatoPos.FormatoFechaHora), FChica, XBrushes.Gray, New XRect(Margen, AltoHoja - PiePagina - 4, AnchoHoja - Margen * 2, 12), XStringFormats.TopRight)
                End Using
            Next
        End Sub
    End Class
End Module

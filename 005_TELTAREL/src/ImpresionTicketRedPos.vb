Imports System.Net.Sockets
Imports System.Text
Imports System.IO

Public Module ImpresionTicketRedPos

    Public Const PuertoRawPorDefecto As Integer = 9100

    ' --- TCP (red) ---------------------------------------------------------
    Private Const SegundosDeEspera As Integer = 5
    ' --- Dispositivo local (USB, p.ej. /dev/usb/lp0 en Linux) --------------
    ' Una USB no responde lento como la TCP: falla o se queda clavada en un
    ' Write() bloqueante. Sin tope no hay recuperación posible. Si tarda más
    ' de 15 s casi siempre es PAPEL AGOTADO o TAPA ABIERTA. Mejor fallar
    ' claro a tener el servidor bloqueado por una impresora desatendida.
    Private Const SegundosDeEsperaDispositivo As Integer = 15

    ' ----------------------------------------------------------------------
    '  DESTINO: <host>[:<puerto>] = impresora térmica de red; el ticket se
    '  manda crudo por TCP/IP (por defecto al puerto 9100), sin pasar por el
    '  driver. Una ruta de dispositivo local también es destino crudo.
    ' ----------------------------------------------------------------------
    Public Function EsDestinoCrudo(ByVal destino As String) As Boolean
        Return EsDestinoDeRed(destino) OrElse EsDispositivoLocal(destino)
    End Function

    ' En Windows es el nombre de una impresora del sistema (van por driver);
    ' en Linux es una ruta de dispositivo directo (p.ej. /dev/usb/lp0).
    Public Function EsDispositivoLocal(ByVal destino As String) As Boolean
        ' On Windows no destination counts as a device path, so only IP destinations are raw
        ' there.
        If Net48Compat.IsWindows() Then Return False
        Dim t As String = If(destino, "").Trim()
        Return t.StartsWith("/") AndAlso t.Length > 1
    End Function

    Public Function EsDestinoDeRed(ByVal destino As String) As Boolean
        Dim host As String = Nothing
        Dim puerto As Integer
        Return PartirDestino(destino, host, puerto)
    End Function

    Private Function PartirDestino(ByVal destino As String, ByRef host As String, ByRef puerto As Integer) As Boolean
        host = Nothing
        ' The default port is set first, so a destination without ":port" keeps 9100. On failure
        ' host stays Nothing.
        puerto = PuertoRawPorDefecto

        Dim t As String = If(destino, "").Trim()
        If t = "" Then Return False

        ' More than one colon is rejected, which rules out IPv6 text.
        Dim partes As String() = t.Split(":"c)
        If partes.Length > 2 Then Return False
        If partes.Length = 2 Then
            If Not Integer.TryParse(partes(1), puerto) OrElse puerto <= 0 OrElse puerto > 65535 Then
                Return False
            End If
        End If

        Dim ip As System.Net.IPAddress = Nothing
        If Not System.Net.IPAddress.TryParse(partes(0), ip) Then Return False
        If ip.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then Return False

        host = partes(0)
        Return True
    End Function

    ' ----------------------------------------------------------------------
    '  IMPRIMIR
    ' ----------------------------------------------------------------------
    Public Sub Imprimir(ByVal texto As String, ByVal destino As String, Optional ByVal codigoBarras As String = Nothing, Optional ByVal abrirCajon As Boolean = False, Optional ByVal qrTexto As String = Nothing, Optional ByVal logo As Byte() = Nothing, Optional ByVal anchoPuntos As Integer = 384)
        Dim datos As Byte() = ArmarEscPos(texto, codigoBarras, abrirCajon, qrTexto, logo, anchoPuntos)
        Enviar(destino, datos)
    End Sub

    ' ----------------------------------------------------------------------
    '  Comando "abrir cajón" (pulso ESC p 0 25 250 a pin 2); acá aislado
    '  para mandarlo sin imprimir texto (botón Abrir cajón del POS).
    ' ----------------------------------------------------------------------
    Public Sub AbrirCajon(ByVal destino As String)
        Enviar(destino, ComandoAbrirCajon())
    End Sub

    Private Function ComandoAbrirCajon() As Byte()
        Return New Byte() {27, 112, 0, 25, 250}
    End Function

    ' ----------------------------------------------------------------------
    '  Enviar: manda los bytes a la impresora, sea un dispositivo local o
    '  una impresora de red (TCP).
    ' ----------------------------------------------------------------------
    Private Sub Enviar(ByVal destino As String, ByVal bytes As Byte())
        ' The device check goes first, because a path such as /dev/usb/lp0 would fail IP parsing.
        If EsDispositivoLocal(destino) Then
            ' Dispositivo local (USB -> /dev/usb/lp0): se escribe en otro hilo
            ' con tope de espera, y diagnóstico claro si la impresora no acepta
            ' a tiempo.
            Dim [error] As Exception = Nothing
            ' The write runs on a pool task, so a blocked Write cannot hold the caller longer than
            ' the limit.
            Dim hilo As Task = Task.Run(Sub()
                                            Try
                                                ' FileMode.Open requires the device node to already
                                                ' exist; nothing is created.
                                                Using fs As New FileStream(destino.Trim(), FileMode.Open, FileAccess.Write)
                                                    fs.Write(bytes, 0, bytes.Length)
                                                    fs.Flush()
                                                End Using
                                            Catch ex As Exception
                                                ' The exception comes back through a captured
                                                ' variable, which is read only after Wait returns
                                                ' true.
                                                [error] = ex
                                            End Try
                                        End Sub)
            If Not hilo.Wait(SegundosDeEsperaDispositivo * 1000) Then
                Throw New InvalidOperationException(
                    "La impresora " & destino & " no acepto el ticket en " & CStr(SegundosDeEsperaDispositivo) & " segundos. " &
                    "Casi siempre es PAPEL AGOTADO o la TAPA ABIERTA: pon papel, cierra la tapa y vuelve a imprimir. " &
                    "(La venta y el corte ya quedaron guardados.)")
            End If
            If [error] IsNot Nothing Then
                Throw New InvalidOperationException(
                    "No se pudo escribir en la impresora " & destino & ": " & [error].Message &
                    ". Revisa que este encendida y que el servicio tenga permiso sobre el dispositivo (en Linux suele ser el grupo 'lp').")
            End If
            Exit Sub
        End If

        Dim host As String = Nothing
        Dim puerto As Integer
        If Not PartirDestino(destino, host, puerto) Then
            Throw New InvalidOperationException("'" & destino & "' no es una direccion IP de impresora valida.")
        End If

        Using cliente As New TcpClient()
            cliente.SendTimeout = SegundosDeEspera * 1000
            cliente.ReceiveTimeout = SegundosDeEspera * 1000
            Try
                ' Send and receive timeouts do not cover connecting, so the connect gets its own
                ' 5000 ms limit.
                If Not cliente.ConnectAsync(host, puerto).Wait(SegundosDeEspera * 1000) Then
                    Throw New InvalidOperationException(
                        "La impresora " & host & ":" & puerto & " no contesto en " & SegundosDeEspera & " segundos. " &
                        "Revisa que este encendida y en la misma red.")
                End If
            Catch ex As AggregateException
                Throw New InvalidOperationException(
                    "No se pudo conectar con la impresora " & host & ":" & puerto & ". " &
                    ex.GetBaseException().Message)
            End Try

            Using stream As NetworkStream = cliente.GetStream()
                stream.Write(bytes, 0, bytes.Length)
                stream.Flush()
            End Using
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    '  QrEscPos: código QR nativo ESC/POS (GS ( k), modelo 2, corrección M,
    '  centrado.
    ' ----------------------------------------------------------------------
    Private Function QrEscPos(ByVal texto As String, Optional ByVal puntos As Integer = 6) As Byte()
        ' Empty or blank text emits nothing at all, not even the centering command.
        If String.IsNullOrWhiteSpace(texto) Then Return New Byte() {}
        ' Text goes through ASoloAscii first, so every character becomes exactly one byte.
        Dim datos As Byte() = Encoding.ASCII.GetBytes(ASoloAscii(texto))
        ' The stored length also counts the three bytes 49 80 48 after pL pH. Text of 20
        ' characters gives 23, so pL is 23 and pH is 0.
        Dim len As Integer = datos.Length + 3
        Dim b As New List(Of Byte)
        b.AddRange(New Byte() {27, 97, 1})          ' centrar
        b.AddRange(New Byte() {29, 40, 107, 4, 0, 49, 65, 50, 0}) ' modelo 2
        b.AddRange(New Byte() {29, 40, 107, 3, 0, 49, 67, CByte(Math.Max(1, Math.Min(16, puntos)))}) ' tamano
        b.AddRange(New Byte() {29, 40, 107, 3, 0, 49, 69, 49}) ' correccion M
        b.AddRange(New Byte() {29, 40, 107, CByte(len And 255), CByte((len >> 8) And 255), 49, 80, 48})
        b.AddRange(datos)
        b.AddRange(New Byte() {29, 40, 107, 3, 0, 49, 81, 48}) ' imprimir
        b.AddRange(Encoding.ASCII.GetBytes(vbCrLf))
        b.AddRange(New Byte() {27, 97, 0})
        Return b.ToArray()
    End Function


    ' ----------------------------------------------------------------------
    '  LogoEscPos: convierte un PNG (bytes) a imagen raster ESC/POS
    '  (GS v 0). Decodifica el PNG a mano con System.IO.Compression
    '  (ZLibStream): no depende de System.Drawing.Bitmap, que solo existe
    '  en Windows. Soporta PNG RGB/RGBA/escala de grises/indexado/gris+alfa,
    '  sin entrelazar, lo escala a una cuarta parte del ancho de impresión
    '  (mínimo 64 puntos) y lo pasa a blanco y negro por umbral fijo (165).
    '  Cualquier archivo inesperado -> sin bytes: el ticket imprime SIN logo
    '  en vez de fallar la venta.
    ' ----------------------------------------------------------------------
    Private Function LogoEscPos(ByVal datosImagen As Byte(), ByVal anchoPuntos As Integer) As Byte()
        If datosImagen Is Nothing OrElse datosImagen.Length = 0 Then Return New Byte() {}
        Try
            Dim anchoOrig As Integer = 0
            Dim altoOrig As Integer = 0
            Dim gris As Byte() = LeerPngAGris(datosImagen, anchoOrig, altoOrig)
            ' Checking for zero width also protects the divisions by anchoOrig below.
            If gris Is Nothing OrElse anchoOrig = 0 Then Return New Byte() {}

            ' Ancho de banda en puntos: la cuarta parte del área imprimible
            ' para no robarle el ancho al texto; múltiplo de 8 (un bit por punto).
            Dim bandaPuntos As Integer = Math.Max(64, anchoPuntos \ 4)
            ' With anchoPuntos 384 the band is 96 dots. A 300-px-wide PNG becomes 96 dots (12
            ' bytes per row), and a 50-px one becomes 48 dots. The result is never below 8 dots.
            Dim anchoLogo As Integer = Math.Max(8, (Math.Min(bandaPuntos, anchoOrig) \ 8) * 8)
            ' Keeps the aspect ratio: a 300x150 image at 96 dots wide becomes 48 rows.
            Dim altoLogo As Integer = Math.Max(1, CInt(altoOrig * (anchoLogo / anchoOrig)))
            Dim bytesPorFila As Integer = anchoLogo \ 8

            Dim bits = New List(Of Byte)
            bits.AddRange(New Byte() {27, 97, 1})       ' centrar
            bits.AddRange(New Byte() {29, 118, 48, 0})  ' GS v 0, modo 0
            ' GS v 0 takes width in bytes and height in dots, each as a low byte then a high byte.
            bits.AddRange(New Byte() {CByte(bytesPorFila And 255), CByte((bytesPorFila >> 8) And 255)})
            bits.AddRange(New Byte() {CByte(altoLogo And 255), CByte((altoLogo >> 8) And 255)})

            For y As Integer = 0 To altoLogo - 1
                ' Nearest-neighbour sampling. When enlarging, CInt can round up to the source
                ' size, which the bounds test below catches.
                Dim origenY As Integer = CInt(y * altoOrig / altoLogo)
                For xb As Integer = 0 To bytesPorFila - 1
                    Dim bite As Integer = 0
                    For b As Integer = 0 To 7
                        Dim origenX As Integer = CInt((xb * 8 + b) * anchoOrig / anchoLogo)
                        If origenX < anchoOrig AndAlso origenY < altoOrig AndAlso gris(origenY * anchoOrig + origenX) < 165 Then
                            ' Bit 7 is the leftmost dot of each byte.
                            bite = bite Or (1 << (7 - b))   ' oscuro = imprime
                        End If
                    Next
                    bits.Add(CByte(bite))
                Next
            Next

            bits.AddRange(Encoding.ASCII.GetBytes(vbCrLf))
            bits.AddRange(New Byte() {27, 97, 0})       ' alinear izquierda
            Return bits.ToArray()
        Catch
            ' Cualquier rareza del PNG (formato no soportado, datos truncados)
            ' -> sin logo, y el ticket sigue: la venta y el corte son lo que importa.
            Return New Byte() {}
        End Try
    End Function

    ' Decodifica un PNG (sin entrelazar; gamma ignorada) y entrega su
    ' luminancia compuesta sobre blanco (lo transparente imprime como
    ' blanco). Inflate con ZLibStream para todo el cuerpo y filtros
    ' estándar SUB/UP/AVG/PAETH por cada línea.
    Private Function LeerPngAGris(ByVal png As Byte(), ByRef ancho As Integer, ByRef alto As Integer) As Byte()
        ' The signature (8 bytes) plus a full IHDR chunk (4 length + 4 type + 13 data + 4 CRC)
        ' needs at least 33 bytes.
        If png.Length < 33 OrElse png(0) <> &H89 Then Return Nothing
        Dim pos As Integer = 8
        Dim bitProf As Integer = 0, tipo As Integer = -1, canales As Integer = 0
        Dim paleta As Byte() = Nothing, alfaPaleta As Byte() = Nothing
        Dim idats As New List(Of Byte)
        While pos + 8 <= png.Length
            ' The chunk length is big-endian. A length with the high bit set comes out negative as
            ' Integer, and the next check rejects it.
            Dim tam As Integer = (CInt(png(pos)) << 24) Or (CInt(png(pos + 1)) << 16) Or (CInt(png(pos + 2)) << 8) Or CInt(png(pos + 3))
            Dim tipoBloque As String = Encoding.ASCII.GetString(png, pos + 4, 4)
            Dim datosPos As Integer = pos + 8
            ' A chunk that claims to run past the end stops the scan instead of throwing. Whatever
            ' was collected so far is still decoded.
            If tam < 0 OrElse datosPos + tam > png.Length Then Exit While
            If tipoBloque = "IHDR" Then
                ancho = (CInt(png(datosPos)) << 24) Or (CInt(png(datosPos + 1)) << 16) Or (CInt(png(datosPos + 2)) << 8) Or CInt(png(datosPos + 3))
                alto = (CInt(png(datosPos + 4)) << 24) Or (CInt(png(datosPos + 5)) << 16) Or (CInt(png(datosPos + 6)) << 8) Or CInt(png(datosPos + 7))
                bitProf = png(datosPos + 8)
                tipo = png(datosPos + 9)
                If png(datosPos + 12) <> 0 Then Return Nothing   ' entrelazado: no soportado
                Select Case tipo
                    Case 0 : canales = 1 : If Not {1, 2, 4, 8}.Contains(bitProf) Then Return Nothing
                    Case 3 : canales = 1 : If Not {1, 2, 4, 8}.Contains(bitProf) Then Return Nothing
                    Case 2 : canales = 3 : If bitProf <> 8 Then Return Nothing
                    Case 4 : canales = 2 : If bitProf <> 8 Then Return Nothing
                    Case 6 : canales = 4 : If bitProf <> 8 Then Return Nothing
                    Case Else : Return Nothing
                End Select
            ElseIf tipoBloque = "PLTE" Then
                ReDim paleta(tam - 1)
                Array.Copy(png, datosPos, paleta, 0, tam)
            ElseIf tipoBloque = "tRNS" AndAlso tipo = 3 Then
                ReDim alfaPaleta(tam - 1)
                Array.Copy(png, datosPos, alfaPaleta, 0, tam)
            ElseIf tipoBloque = "IDAT" Then
                ' IDAT chunks are the pieces of one zlib stream. They must all be joined before
                ' inflating, because one compressed block may be split across chunks.
                For i As Integer = 0 To tam - 1
                    idats.Add(png(datosPos + i))
                Next
            ElseIf tipoBloque = "IEND" Then
                Exit While
            End If
            ' Skips the 4-byte CRC after the chunk data. The CRC is never checked.
            pos = datosPos + tam + 4
        End While
        If ancho <= 0 OrElse alto <= 0 OrElse canales = 0 OrElse idats.Count = 0 Then Return Nothing
        If tipo = 3 AndAlso (paleta Is Nothing OrElse paleta.Length < 3) Then Return Nothing

        Dim raw As Byte()
        Using ms As New MemoryStream(idats.ToArray())
            ' ZLibStream rather than DeflateStream, because IDAT data carries the 2-byte zlib
            ' header and the trailing checksum.
            Using zl = Net48Compat.ZLibStream(ms, System.IO.Compression.CompressionMode.Decompress)
                Using salida As New MemoryStream()
                    zl.CopyTo(salida)
                    raw = salida.ToArray()
                End Using
            End Using
        End Using

        Dim bitsPixel As Integer = canales * bitProf
        ' Filters work on whole bytes, so at depths below 8 bits the "left" neighbour is the
        ' previous byte. RGBA 8-bit gives 4, and 2-bit gray gives 1.
        Dim bytesPixel As Integer = Math.Max(1, bitsPixel \ 8)
        ' For example, 100 pixels at 1 bit make (100+7)\8 = 13 bytes. The filter-type byte comes
        ' before them in the raw data.
        Dim bytesLinea As Integer = (ancho * bitsPixel + 7) \ 8   ' ancho de la fila filtrada
        Dim mascara As Integer = (1 << bitProf) - 1
        Dim salida2 As Byte() = New Byte(ancho * alto - 1) {}
        ' lineaPrev starts all zero, which is what Up, Average and Paeth expect for the row above
        ' the first row.
        Dim lineaPrev(bytesLinea - 1) As Byte, lineaCur(bytesLinea - 1) As Byte
        Dim idx As Integer = 0

        ' Composites over white: alpha 0 gives 255 and alpha 255 keeps lum. With lum 0 and alfa
        ' 128: (0 + 255*127)\255 = 127.
        Dim lumSobreBlanco = Function(lum As Integer, alfa As Integer) (lum * alfa + 255 * (255 - alfa)) \ 255

        For y As Integer = 0 To alto - 1
            ' Rows beyond the end of the inflated data keep the value 0 in the output.
            If idx >= raw.Length Then Exit For
            Dim filtro As Byte = raw(idx) : idx += 1
            For i As Integer = 0 To bytesLinea - 1
                ' A short last row is padded with zeros instead of throwing.
                Dim actual As Integer = If(idx < raw.Length, raw(idx), 0) : idx += 1
                Dim izq As Integer = If(i >= bytesPixel, lineaCur(i - bytesPixel), 0)
                Dim arriba As Integer = lineaPrev(i)
                Dim arribaIzq As Integer = If(i >= bytesPixel, lineaPrev(i - bytesPixel), 0)
                ' Filter 0 (None) and unknown filter values leave the byte as read.
                Select Case filtro
                    Case 1 : actual += izq                                      ' Sub
                    Case 2 : actual += arriba                                   ' Up
                    ' The sum is halved before wrapping. With izq 200 and arriba 100 the result is
                    ' 150, not 44.
                    Case 3 : actual += (izq + arriba) \ 2                       ' Average
                    Case 4                                                      ' Paeth
                        Dim p As Integer = izq + arriba - arribaIzq
                        Dim pa As Integer = Math.Abs(p - izq), pb As Integer = Math.Abs(p - arriba), pc As Integer = Math.Abs(p - arribaIzq)
                        ' The tie order is left, then above, then upper-left. Changing it changes
                        ' the decoded pixels.
                        actual += If(pa <= pb AndAlso pa <= pc, izq, If(pb <= pc, arriba, arribaIzq))
                End Select
                ' Reconstruction is modulo 256, so 200 + 100 stores 44.
                lineaCur(i) = CByte(actual And 255)
            Next
            For x As Integer = 0 To ancho - 1
                Dim lum As Integer
                If bitProf < 8 Then
                    Dim posBit As Integer = x * bitProf
                    ' Pixels are packed from the most significant bit. At 2 bits, x=5 gives posBit
                    ' 10, byte 1 and shift 8-2-2=4.
                    Dim v As Integer = (CInt(lineaCur(posBit \ 8)) >> (8 - bitProf - posBit Mod 8)) And mascara
                    If tipo = 3 Then
                        lum = LumDePaleta(paleta, alfaPaleta, v, lumSobreBlanco)
                    Else
                        ' Scales gray up to 0..255. At 2 bits, v=1 gives 85 and v=3 gives 255.
                        lum = (v * 255) \ mascara
                    End If
                Else
                    Dim px As Integer = x * bytesPixel
                    Select Case tipo
                        Case 3 : lum = LumDePaleta(paleta, alfaPaleta, lineaCur(px), lumSobreBlanco)
                        Case 0 : lum = lineaCur(px)
                        Case 4 : lum = lumSobreBlanco(lineaCur(px), lineaCur(px + 1))
                        ' The integer weights add up to 1000, so white stays 255 and the result
                        ' stays within 0..255.
                        Case 2 : lum = (lineaCur(px) * 299 + lineaCur(px + 1) * 587 + lineaCur(px + 2) * 114) \ 1000
                        Case Else : lum = lumSobreBlanco((lineaCur(px) * 299 + lineaCur(px + 1) * 587 + lineaCur(px + 2) * 114) \ 1000, lineaCur(px + 3))
                    End Select
                End If
                salida2(y * ancho + x) = CByte(Math.Max(0, Math.Min(255, lum)))
            Next
            Array.Copy(lineaCur, lineaPrev, bytesLinea)
        Next
        Return salida2
    End Function

    Private Function LumDePaleta(ByVal paleta As Byte(), ByVal alfaPaleta As Byte(), ByVal indice As Integer, ByVal sobreBlanco As Func(Of Integer, Integer, Integer)) As Integer
        ' An index outside the palette prints as white instead of throwing.
        If indice * 3 + 2 >= paleta.Length Then Return 255
        Dim lum As Integer = (paleta(indice * 3) * 299 + paleta(indice * 3 + 1) * 587 + paleta(indice * 3 + 2) * 114) \ 1000
        ' Entries past the end of the tRNS table are opaque.
        Dim alfa As Integer = If(alfaPaleta IsNot Nothing AndAlso indice < alfaPaleta.Length, CInt(alfaPaleta(indice)), 255)
        Return sobreBlanco(lum, alfa)
    End Function
    Private Function BytesDeTexto(ByVal v As String) As Byte()
        ' LF becomes CRLF. Text that already had CRLF first turns into CR CR LF, and the second
        ' Replace folds it back: "a\r\nb" -> "a\r\r\nb" -> "a\r\nb".
        Return Encoding.ASCII.GetBytes(ASoloAscii(If(v, "")).Replace(vbLf, vbCrLf).Replace(vbCr & vbCr & vbLf, vbCrLf))
    End Function

    ' ----------------------------------------------------------------------
    '  ARMAR EL FLUJO ESC/POS
    ' ----------------------------------------------------------------------
    ' Marcadores por línea:
    '   [[G]]   línea en DOBLE ANCHO y DOBLE ALTO
    '   [[M]]   línea en DOBLE ALTO — p. ej. el monto final
    '   [[A]]   línea en DOBLE ALTO
    Public Function ArmarEscPos(ByVal texto As String, ByVal codigoBarras As String, Optional ByVal abrirCajon As Boolean = False, Optional ByVal qrTexto As String = Nothing, Optional ByVal logo As Byte() = Nothing, Optional ByVal anchoPuntos As Integer = 384) As Byte()
        Dim bytes As New List(Of Byte)()

        ' Separa las directivas de la plantilla del cuerpo del ticket:
        ' Item1 es el cuerpo e Item3 pide todo el cuerpo en negritas.
        Dim directivas = PlantillaTicketPos.LeerDirectiva(texto)
        Dim cuerpoParaImprimir As String = directivas.Item1

        ' ESC @ resets size, bold and alignment left over from earlier jobs.
        bytes.AddRange(New Byte() {27, 64})       ' inicializar
        ' The pulse goes right after reset, so the drawer opens before any paper moves.
        If abrirCajon Then bytes.AddRange(ComandoAbrirCajon()) ' cajon ANTES del papel

        ' Logo: si la plantilla trae el marcador [[LOGO]], el texto previo se
        ' imprime antes y el logo sale en ese punto; sin marcador, el logo
        ' arranca el ticket.
        Dim marcadorLogoPlantilla As String = "[[LOGO]]"
        Dim ponerLogo As Boolean = logo IsNot Nothing AndAlso logo.Length > 0
        Dim tramoAntesLogo As String = cuerpoParaImprimir
        ' Only the first [[LOGO]] marker is used; any later one prints as literal text.
        If cuerpoParaImprimir.Contains(marcadorLogoPlantilla) Then
            Dim pos As Integer = cuerpoParaImprimir.IndexOf(marcadorLogoPlantilla, StringComparison.Ordinal)
            tramoAntesLogo = cuerpoParaImprimir.Substring(0, pos)
            Dim tramoDespues As String = cuerpoParaImprimir.Substring(pos + marcadorLogoPlantilla.Length).TrimStart(ChrW(13), ChrW(10))
            If tramoAntesLogo <> "" Then
                If directivas.Item3 Then bytes.AddRange(New Byte() {27, 69, 1})   ' negrita global ON
                AgregarTramoConMarcadores(bytes, tramoAntesLogo)
                If directivas.Item3 Then bytes.AddRange(New Byte() {27, 69, 0})   ' cierra negrita global
            End If
            ' The marker is removed from the text even when no logo is given.
            If ponerLogo Then bytes.AddRange(LogoEscPos(logo, anchoPuntos))
            cuerpoParaImprimir = tramoDespues
        ElseIf ponerLogo Then
            ' Sin marcador: el logo arranca el ticket (default).
            bytes.AddRange(LogoEscPos(logo, anchoPuntos))
        End If

        ' Bold covers only the body text, not the logo, barcode or QR code.
        If directivas.Item3 Then bytes.AddRange(New Byte() {27, 69, 1})   ' negrita global ON

        ' Trailing LFs are trimmed because the CRLF sent next ends the last line.
        AgregarTramoConMarcadores(bytes, cuerpoParaImprimir.Replace(vbCrLf, vbLf).TrimEnd(CChar(vbLf)))

        If directivas.Item3 Then bytes.AddRange(New Byte() {27, 69, 0})   ' cierra negrita global

        bytes.AddRange(Encoding.ASCII.GetBytes(vbCrLf))

        If Not String.IsNullOrWhiteSpace(codigoBarras) Then
            Dim cb As String = ASoloAscii(codigoBarras.Trim())
            bytes.AddRange(New Byte() {29, 104, 80}) ' GS h 80  -> altura 80 puntos
            bytes.AddRange(New Byte() {29, 119, 2})  ' GS w 2   -> ancho
            bytes.AddRange(New Byte() {29, 72, 2})   ' GS H 2   -> numeros abajo
            Dim datosCb As Byte() = Encoding.ASCII.GetBytes("{B" & cb)
            ' "{B" selects CODE128 set B, and the length byte counts those 2 characters: "12345"
            ' gives 7.
            bytes.AddRange(New Byte() {29, 107, 73, CByte(datosCb.Length)}) ' GS k 73
            bytes.AddRange(datosCb)
            bytes.AddRange(Encoding.ASCII.GetBytes(vbCrLf))
        End If

        If Not String.IsNullOrWhiteSpace(qrTexto) Then
            bytes.AddRange(QrEscPos(qrTexto, 6))
        End If

        ' Avance y corte en todas las impresoras. El corte requiere
        ' guillotina; las que no la tienen ignoran el comando.
        bytes.AddRange(New Byte() {27, 100, 4})  ' avanza 4 lineas
        bytes.AddRange(New Byte() {29, 86, 66, 0}) ' Corte parcial (con guillotina)

        Return bytes.ToArray()
    End Function

    ' Emits a piece of the body honouring the [[G]]/[[M]]/[[A]] line markers; plain text keeps
    ' its own line breaks as written. CRLF is normalized first. Markers must be at the very start
    ' of a line and are case-sensitive; buffered plain lines are sent before a size change, so
    ' they print at normal size and in order. [[G]] is GS ! 17 (width and height x2), [[M]] and
    ' [[A]] GS ! 1 (height x2), and GS ! 0 goes back to normal.
    Private Sub AgregarTramoConMarcadores(ByVal bytes As List(Of Byte), ByVal tramo As String)
        Dim lineas As String() = tramo.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
        Dim sb As New StringBuilder()
        For i As Integer = 0 To lineas.Length - 1
            Dim linea As String = lineas(i)
            Dim tamano As Integer = -1
            Dim marca As String = ""
            If linea.StartsWith("[[G]]", StringComparison.Ordinal) Then
                tamano = 17 : marca = "[[G]]"
            ElseIf linea.StartsWith("[[M]]", StringComparison.Ordinal) Then
                tamano = 1 : marca = "[[M]]"
            ElseIf linea.StartsWith("[[A]]", StringComparison.Ordinal) Then
                tamano = 1 : marca = "[[A]]"
            End If
            If tamano >= 0 Then
                If sb.Length > 0 Then
                    bytes.AddRange(BytesDeTexto(sb.ToString()))
                    sb.Clear()
                End If
                bytes.AddRange(New Byte() {29, 33, CByte(tamano)})
                bytes.AddRange(BytesDeTexto(linea.Substring(marca.Length) & vbLf))
                bytes.AddRange(New Byte() {29, 33, 0})
            Else
                sb.Append(linea)
                If i < lineas.Length - 1 Then sb.Append(vbLf)
            End If
        Next
        If sb.Length > 0 Then bytes.AddRange(BytesDeTexto(sb.ToString()))
    End Sub

    ''' <summary>
    ''' Input must not be null; callers pass If(v, "") or a trimmed value. Each character maps to
    ''' exactly one character, so the length is unchanged.
    ''' </summary>
    Private Function ASoloAscii(ByVal v As String) As String
        Dim sb As New StringBuilder(v.Length)
        For Each c In v
            Select Case c
                Case "à"c, "á"c, "â"c, "ä"c : sb.Append("a"c)
                Case "è"c, "é"c, "ê"c, "ë"c : sb.Append("e"c)
                Case "ì"c, "í"c, "î"c, "ï"c : sb.Append("i"c)
                Case "ò"c, "ó"c, "ô"c, "ö"c : sb.Append("o"c)
                Case "ù"c, "ú"c, "û"c, "ü"c : sb.Append("u"c)
                Case "À"c, "Á"c, "Â"c, "Ä"c : sb.Append("A"c)
                Case "È"c, "É"c, "Ê"c, "Ë"c : sb.Append("E"c)
                Case "Ì"c, "Í"c, "Î"c, "Ï"c : sb.Append("I"c)
                Case "Ò"c, "Ó"c, "Ô"c, "Ö"c : sb.Append("O"c)
                Case "Ù"c, "Ú"c, "Û"c, "Ü"c : sb.Append("U"c)
                Case "ñ"c : sb.Append("n"c)
                Case "Ñ"c : sb.Append("N"c)
                Case "°"c : sb.Append("o"c)
                Case Else
                    If c >= " "c AndAlso c <= "~"c Then
                        sb.Append(c)
                    ElseIf c = vbCr OrElse c = vbLf OrElse c = vbTab Then
                        sb.Append(c)
                    Else
                        ' Any other character becomes a space, so Encoding.ASCII never has to
                        ' substitute one.
                        sb.Append(" "c)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function
End Module

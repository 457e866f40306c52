Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Serilog
Imports Tesseract

''' <summary>
''' El cliente manda una foto o un PDF de su comprobante de pago. Aqui se
''' lee, se casa con la cuenta real de la empresa, se deja el archivo en
''' wha_comprobantes y se decide que hacer con el.
'''
''' La decision solo puede ser uno de estos estados:
'''   PROPUESTO      Sabemos quien es, ligamos la cuenta y proponemos la
'''                  aplicacion; el cliente la confirma con "si".
'''   APLICADO       El cobro quedo registrado al confirmarse.
'''   POR_REVISAR    Algo no quedo redondo; una persona lo toma desde el
'''                  panel. Se le explica al cliente, NO se descarta.
'''   RECHAZADO      Ya se habia cobrado ese mismo archivo o referencia.
''' </summary>
Public Module ComprobantePagoPos

#Region "Estados y origenes"

    Public Const EstadoPorLeer As String = "POR_LEER"
    Public Const EstadoAplicado As String = "APLICADO"
    Public Const EstadoPorRevisar As String = "POR_REVISAR"
    Public Const EstadoRechazado As String = "RECHAZADO"
    Public Const EstadoConciliado As String = "CONCILIADO"
    Public Const EstadoPropuesto As String = "PROPUESTO"

    Public Const OrigenImagen As String = "IMAGEN"
    Public Const OrigenPdfTexto As String = "PDF_TEXTO"
    Public Const OrigenPdfImagen As String = "PDF_IMAGEN"

#End Region

#Region "Patrones de lectura"

    ' El importe casi siempre viene pegado a un simbolo de moneda. Los
    ' miles se separan con coma o espacio (1,000.00).
    Private ReadOnly RxMonto As New Regex("(?:\$\s*(\d{1,3}(?:[,\s]\d{3})*(?:\.\d{2})?)|(\d{1,3}(?:[,\s]\d{3})+(?:\.\d{2})?|\d+\.\d{2}))",
                                          RegexOptions.Compiled)

    ' Cuentas que los bancos ensenian: tarjeta, cuenta o CLABE, tiras de
    ' 4 a 20 digitos.
    Private ReadOnly RxDigitos As New Regex("\d{4,20}", RegexOptions.Compiled)

    ' La clave de rastreo del SPEI es la prueba de que el deposito realmente
    ' se hizo. La buscamos explicita y luego tomamos un folio generico cuya
    ' palabra clave este cerca.
    Private ReadOnly RxRastreo As New Regex("clave\s*(?:de\s*)?rastreo\D{0,30}?\b((?=[A-Z0-9]{6,40}\b)[A-Z0-9]*\d[A-Z0-9]*)\b",
                                            RegexOptions.IgnoreCase Or RegexOptions.Compiled)
    Private ReadOnly RxReferencia As New Regex("(?:referencia|\bref\.?|folio|n[uú]mero\s+de\s+operaci[oó]n|no\.?\s*de\s*operaci[oó]n|autorizaci[oó]n)\D{0,30}?\b((?=[A-Z0-9]{4,40}\b)[A-Z0-9]*\d[A-Z0-9]*)\b",
                                               RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ' Fechas que ensena el comprobante. "07/05/26", "07-may-2026", "7 de mayo de 2026".
    Private ReadOnly RxFechaNumerica As New Regex("(\d{1,2})[/\-\.](\d{1,2})[/\-\.](\d{2,4})", RegexOptions.Compiled)
    Private ReadOnly RxFechaLetra As New Regex("(\d{1,2})[\s/\-]*(?:de\s+)?([a-záéíóúñ]{3,10})\.?[\s/\-]*(?:de\s+|del\s+)?(\d{2,4})",
                                               RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Private ReadOnly PalabrasImporteFuerte() As String = {"monto", "importe", "cantidad", "enviaste", "transferiste",
                                                          "pagaste", "deposito", "depósito", "abono", "pago por",
                                                          "se envio", "se envió", "importe depositado", "efectivo recibido"}
    Private ReadOnly PalabrasImporteDebil() As String = {"total", "pago"}
    Private ReadOnly PalabrasNoImporte() As String = {"saldo", "disponible", "comision", "comisión", "iva",
                                                      "limite", "límite", "credito", "crédito", "anterior",
                                                      "liquidar", "minimo", "mínimo", "pago total", "total comision",
                                                      "total comisión", "total a pagar", "propina", "cargo por servicio"}

    ' Como vienen los bancos en los comprobantes (en minusculas y sin acentos).
    Private ReadOnly Alias_Bancos As New Dictionary(Of String, String) From {
        {"bancomer", "BBVA"}, {"bbva", "BBVA"},
        {"banamex", "Citibanamex"}, {"citibanamex", "Citibanamex"},
        {"santander", "Santander"}, {"banorte", "Banorte"}, {"hsbc", "HSBC"},
        {"scotiabank", "Scotiabank"}, {"banregio", "Banregio"},
        {"bajio", "Banco del Bajio"}, {"inbursa", "Inbursa"},
        {"afirme", "Afirme"}, {"azteca", "Banco Azteca"},
        {"bancoppel", "BanCoppel"}, {"mifel", "Mifel"},
        {"multiva", "Multiva"}, {"compartamos", "Compartamos"},
        {"actinver", "Actinver"}, {"intercam", "Intercam"},
        {"cibanco", "CIBanco"},
        {"nu mexico", "Nu"}, {"nubank", "Nu"},
        {"mercado pago", "Mercado Pago"}, {"spin", "Spin by OXXO"},
        {"klar", "Klar"}, {"hey banco", "Hey Banco"},
        {"stp", "STP"}, {"banbajio", "Banco del Bajio"}
    }

    ' Los numeros que el cliente escribe en su mensaje ("del 227").
    Private ReadOnly RxDigitosCortos As New Regex("\d{2,10}", RegexOptions.Compiled)

    ' Folios que vienen escritos en el comprobante: "factura 31",
    ' "remision 162". El numero se casa mas abajo contra el folio real del
    ' documento.
    Private ReadOnly RxFolioAnunciado As New Regex("(?:factura|remisi[oó]n|remision|folio|concepto|nota)\D{0,20}?\b([A-Z]{0,3}[\s\-]?\d{2,10})\b",
                                                   RegexOptions.IgnoreCase Or RegexOptions.Compiled)

#End Region

#Region "Recepcion"

    ''' <summary>
    ''' Punto de entrada. Lo llama el webhook con el archivo ya descargado.
    ''' No se le cuelga nada al cliente: si algo truena aqui adentro, el
    ''' archivo se queda en POR_REVISAR para que una persona lo vea, y al
    ''' cliente se le da un mensaje generico.
    ''' </summary>
    Public Function Recibir(empresaId As Integer, telefono As String, waMessageId As String,
                            mediaId As String, tipoMime As String, contenido As Byte(), Optional mensaje As String = "") As RecepcionDTO
        Dim r As New RecepcionDTO

        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()

                r.Id = Guardar(cn, empresaId, telefono, waMessageId, mediaId, tipoMime, contenido)
                If r.Id = 0 Then
                    ' Ya habiamos recibido ese mismo mensaje y su archivo.
                    r.Repetido = True
                    Return r
                End If

                Dim leido = LeerYCasar(cn, empresaId, contenido, tipoMime)
                GrabarLectura(cn, r.Id, leido)

                ' Buscar al cliente por su telefono.
                r.ClienteId = BuscarClienteId(cn, empresaId, telefono)

                r.Importe = leido.Importe
                r.Estado = Decidir(cn, empresaId, r.Id, r.ClienteId, leido, mensaje)
                r.SaldoNuevo = SaldoDelCliente(cn, r.ClienteId)
                r.RequiereAtencion = (r.Estado = EstadoPorRevisar)
                r.MensajeParaCliente = ArmarRespuesta(r, leido)
            End Using

        Catch ex As Exception
            Log.Error(ex, "Comprobante de pago: fallo atendiendo el de {Telefono}", telefono)
            If r.Id > 0 Then MarcarPorRevisar(r.Id, "El sistema no pudo procesarlo: " & ex.Message)
            r.Estado = EstadoPorRevisar
            r.RequiereAtencion = True
            r.MensajeParaCliente = "Recibimos tu comprobante. Lo esta revisando una persona del equipo y te confirmamos."
        End Try

        Return r
    End Function

    ''' <summary>Lo que se le contesta al cliente en WhatsApp.</summary>
    Private Function ArmarRespuesta(r As RecepcionDTO, leido As ComprobanteLeidoDTO) As String
        Dim cuando As String = If(leido.Fecha.HasValue, " del " & leido.Fecha.Value.ToString("dd/MM"), "")

        Select Case r.Estado
            Case EstadoPropuesto
                Return ValorTexto(leido.Campos, "propuesta")

            Case EstadoAplicado
                Dim msj As New StringBuilder
                msj.Append("Recibimos tu pago de ").Append(FormatoPos.Moneda(r.Importe)).Append(cuando).Append(".").Append(vbLf)
                If r.SaldoNuevo > 0 Then
                    msj.Append("Tu saldo queda en ").Append(FormatoPos.Moneda(r.SaldoNuevo)).Append(".").Append(vbLf)
                Else
                    msj.Append("Con esto quedas al corriente. Gracias.").Append(vbLf)
                End If
                msj.Append(vbLf).Append("Si el importe no es correcto, contestanos aqui mismo.")
                Return msj.ToString

            Case EstadoRechazado
                Return "Ese pago ya lo teniamos aplicado, no lo cobramos dos veces." &
                       If(r.SaldoNuevo > 0, vbLf & "Tu saldo es " & FormatoPos.Moneda(r.SaldoNuevo) & ".", vbLf & "No tienes saldo pendiente con nosotros.")

            Case Else
                Return "Recibimos tu comprobante" & cuando & ". Lo esta revisando una persona del equipo y te confirmamos en cuanto quede aplicado."
        End Select
    End Function

    Private Function SaldoDelCliente(cn As NpgsqlConnection, clienteId As Integer) As Decimal
        If clienteId <= 0 Then Return 0D
        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(saldo),0) FROM ven_documentos WHERE cliente_id=@c AND estatus='ABIERTO' AND saldo > 0", cn)
            cmd.Parameters.AddWithValue("@c", clienteId)
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function Guardar(cn As NpgsqlConnection, empresaId As Integer, telefono As String, waMessageId As String,
                             mediaId As String, tipoMime As String, contenido As Byte()) As Long
        Using cmd As New NpgsqlCommand(
            "INSERT INTO wha_comprobantes (empresa_id, telefono, wa_message_id, media_id, tipo_mime, archivo, sha256, estado) " &
            "VALUES (@e,@t,@w,@m,@mime,@a,@sha,'POR_LEER') ON CONFLICT DO NOTHING RETURNING id", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", If(telefono, ""))
            cmd.Parameters.AddWithValue("@w", If(waMessageId, ""))
            cmd.Parameters.AddWithValue("@m", If(mediaId, ""))
            cmd.Parameters.AddWithValue("@mime", If(tipoMime, ""))
            cmd.Parameters.AddWithValue("@a", If(contenido IsNot Nothing, CObj(contenido), DBNull.Value))
            cmd.Parameters.AddWithValue("@sha", Huella(contenido))
            Dim reg = cmd.ExecuteScalar()
            Return If(reg Is Nothing OrElse reg Is DBNull.Value, 0L, Convert.ToInt64(reg))
        End Using
    End Function

    Private Sub GrabarLectura(cn As NpgsqlConnection, id As Long, leido As ComprobanteLeidoDTO)
        Using cmd As New NpgsqlCommand(
            "UPDATE wha_comprobantes " &
            "SET origen=@o, motor=@mo, texto_ocr=@tx, campos=@cp::jsonb, " &
            "banco_leido=@b, cuenta_leida=@cu, importe_leido=@im, " &
            "fecha_leida=@fe, referencia_leida=@re, confianza=@cf, repositorio_id=@rp " &
            "WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@o", leido.Origen)
            cmd.Parameters.AddWithValue("@mo", leido.Motor)
            cmd.Parameters.AddWithValue("@tx", If(leido.Texto, ""))
            cmd.Parameters.AddWithValue("@cp", leido.Campos.ToJsonString(Nothing))
            cmd.Parameters.AddWithValue("@b", Recortar(leido.Banco, 60))
            cmd.Parameters.AddWithValue("@cu", Recortar(leido.CuentaLeida, 40))
            cmd.Parameters.AddWithValue("@im", leido.Importe)
            cmd.Parameters.AddWithValue("@fe", If(leido.Fecha.HasValue, CType(leido.Fecha.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@re", Recortar(leido.Referencia, 60))
            cmd.Parameters.AddWithValue("@cf", CDec(leido.Confianza))
            cmd.Parameters.AddWithValue("@rp", leido.RepositorioId)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "Lectura en varios modos del OCR"

    ''' <summary>
    ''' Una sola pasada del OCR puede leer mal el comprobante. Esta funcion lo
    ''' vuelve a leer en modos distintos del motor y se queda con la lectura
    ''' de mayor confianza.
    '''
    ''' Modos de lectura, en el orden en que se prueban:
    '''   imagen, PSM 3   automatico; mejor fuera de angulo, con sombras o
    '''                   marca de agua.
    '''   imagen, PSM 6   bloque uniforme; bueno para texto derecho y con
    '''                   buena iluminacion.
    '''
    ''' Un PDF se lee una sola vez: el modo del OCR no cambia su texto.
    ''' </summary>
    Public Function LeerYCasar(cn As NpgsqlConnection, empresaId As Integer, contenido As Byte(), tipoMime As String) As ComprobanteLeidoDTO
        Dim sw As Stopwatch = Stopwatch.StartNew()

        Dim cuentas = ObtenerCuentasPropias(cn, empresaId)
        Dim nombresBanco = ObtenerNombresDeBanco(cn)

        Dim mejor As ComprobanteLeidoDTO = Nothing

        For Each modo In New PageSegMode() {PageSegMode.Auto, PageSegMode.SingleBlock}
            Dim candidato = Leer(contenido, tipoMime, modo)
            Interpretar(candidato, cuentas, nombresBanco)
            candidato.Campos("modo_ocr") = modo.ToString

            If mejor Is Nothing OrElse candidato.Confianza > mejor.Confianza Then
                mejor = candidato
            End If

            ' Lo que no es imagen no cambia con el modo del OCR: basta con
            ' la primera pasada.
            If candidato.Origen <> OrigenImagen Then Exit For
        Next

        sw.Stop()
        mejor.Campos("milisegundos") = CType(sw.ElapsedMilliseconds, JsonNode)

        Return mejor
    End Function

#End Region

#Region "Lectura del archivo"

    ''' <summary>
    ''' Saca el texto del comprobante. Aqui no decide nada con el contexto de
    ''' la empresa; solo lee. El matching con las cuentas propias se hace en
    ''' Interpretar despues, para poder calificar todo junto.
    ''' </summary>
    Public Function Leer(contenido As Byte(), tipoMime As String, Optional modo As PageSegMode = PageSegMode.Auto) As ComprobanteLeidoDTO
        Dim r As New ComprobanteLeidoDTO

        If contenido Is Nothing OrElse contenido.Length = 0 Then
            r.Motivo = "El archivo llego vacio."
            Return r
        End If

        If EsPdf(contenido, tipoMime) Then
            Dim texto As String = ""
            Try
                ' Los PDFs de comprobante suelen traer el texto embebido,
                ' asi que no hace falta convertir a imagen para leerlos.
                texto = ConstanciaFiscalPos.TextoVisualDePdf(contenido)
            Catch ex As Exception
                Log.Warning(ex, "Comprobante: no se pudo abrir el PDF")
            End Try

            If TieneLetras(texto) Then
                r.Origen = OrigenPdfTexto
                r.Motor = "PDFPIG"
                r.Texto = texto
                r.ConfianzaOcr = 100
            Else
                ' PDF escaneado o sin nada: hay que verlo a ojo. Pasa al
                ' panel para que lo revise una persona.
                r.Origen = OrigenPdfImagen
                r.Motor = ""
                r.Motivo = "El PDF viene escaneado (sin texto): hay que verlo a ojo."
            End If
            Return r
        End If

        r.Origen = OrigenImagen
        Try
            Dim conf As Integer = 0
            r.Texto = TextoDeImagen(contenido, conf, modo)
            r.Motor = "TESSERACT"
            r.ConfianzaOcr = conf
        Catch ex As Exception
            Log.Error(ex, "Comprobante: el OCR no pudo leer la imagen")
            r.Motivo = "El lector de imagenes no esta disponible en este servidor."
        End Try
        Return r
    End Function

    Private Function TextoDeImagen(contenido As Byte(), ByRef confianza As Integer, modo As PageSegMode) As String
        Dim tessdata As String = RutaTessdata()

        ' Los modelos de idioma se toman de la carpeta tessdata del programa.
        Using motor As New TesseractEngine(tessdata, "spa+eng", EngineMode.Default)
            ' Conservar los espacios entre palabras para que los campos de
            ' un renglon no se junten.
            motor.SetVariable("preserve_interword_spaces", "1")

            Dim intermedios As New List(Of Pix)
            Try
                Dim original As Pix = Pix.LoadFromMemory(contenido)
                Dim listo As Pix = Preparar(original, intermedios)

                Using pagina As Page = motor.Process(listo, modo)
                    confianza = CInt(pagina.GetMeanConfidence() * 100F)
                    Return pagina.GetText()
                End Using
            Finally
                For Each img In intermedios
                    Try : DirectCast(img, IDisposable).Dispose() : Catch : End Try
                Next
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Alista la imagen para que Tesseract pase bien: quita el color, endereza
    ''' lo que este chueco, si es chiquita la agranda (lo mas importante
    ''' para que las cantidades se lean) y la binariza por bloques.
    ''' </summary>
    Private Function Preparar(original As Pix, intermedios As List(Of Pix)) As Pix
        intermedios.Add(original)
        Dim actual As Pix = original

        Try
            If actual.Depth > 8 Then
                Dim gris As Pix = actual.ConvertRGBToGray()
                intermedios.Add(gris) : actual = gris
            End If
        Catch
        End Try

        Try
            Dim recto As Pix = actual.Deskew()
            If recto IsNot Nothing Then intermedios.Add(recto) : actual = recto
        Catch
        End Try

        Try
            If actual.Width > 0 AndAlso actual.Width < 1600 Then
                Dim factor As Single = CSng(Math.Min(4.0, 1600.0 / actual.Width))
                If factor > 1.05F Then
                    Dim mayor As Pix = actual.Scale(factor, factor)
                    intermedios.Add(mayor) : actual = mayor
                End If
            End If
        Catch
        End Try

        Try
            ' Umbral adaptativo (Otsu) bloque por bloque, nunca uno solo
            ' para la foto entera, que con texto casi blanco la deja vacia.
            Dim umbral As Pix = actual.BinarizeOtsuAdaptiveThreshold(200, 200, 10, 10, 0.1F)
            If umbral IsNot Nothing Then intermedios.Add(umbral) : actual = umbral
        Catch
        End Try

        Return actual
    End Function

    Private Function RutaTessdata() As String
        Return Path.Combine(AppContext.BaseDirectory, "database", "tessdata")
    End Function

    Private Function EsPdf(contenido As Byte(), tipoMime As String) As Boolean
        If (If(tipoMime, "")).ToLowerInvariant.Contains("pdf") Then Return True
        Return contenido.Length > 4 AndAlso contenido(0) = &H25 AndAlso contenido(1) = &H50 AndAlso contenido(2) = &H44 AndAlso contenido(3) = &H46
    End Function

    Private Function TieneLetras(texto As String) As Boolean
        If String.IsNullOrWhiteSpace(texto) Then Return False
        Return texto.Count(Function(c) Char.IsLetterOrDigit(c)) >= 20
    End Function

#End Region

#Region "Interpretacion"

    ''' <summary>
    ''' Saca del texto el monto, el banco, la cuenta, la fecha y la
    ''' referencia, y califica cada cosa. La interpretacion se separa de
    ''' Leer porque la misma foto se lee varias veces y hay que sacar todos
    ''' los datos en cada pasada.
    ''' </summary>
    Public Sub Interpretar(r As ComprobanteLeidoDTO, cuentas As List(Of CuentaPropiaDTO), nombresBanco As List(Of String))
        If String.IsNullOrWhiteSpace(r.Texto) Then
            If r.Motivo = "" Then r.Motivo = "No se pudo sacar texto del archivo."
            Return
        End If

        Dim renglones = r.Texto.Replace(vbCr, "").Split(ControlChars.Lf)

        LeerImporte(r, renglones)
        CasarCuentaPropia(r, cuentas)
        LeerBanco(r, nombresBanco)
        LeerFecha(r)
        LeerReferencia(r)
        Calificar(r)

        ' Se guarda lo leido y su calificacion, para entender despues lo
        ' que se hizo.
        r.Campos("importe") = CType(r.Importe, JsonNode)
        r.Campos("importe_confianza") = CType(r.ImporteConfianza, JsonNode)
        r.Campos("banco") = CType(r.Banco, JsonNode)
        r.Campos("cuenta") = CType(r.CuentaLeida, JsonNode)
        r.Campos("repositorio_id") = CType(r.RepositorioId, JsonNode)
        r.Campos("fecha") = CType(If(r.Fecha.HasValue, r.Fecha.Value.ToString("yyyy-MM-dd"), ""), JsonNode)
        r.Campos("referencia") = CType(r.Referencia, JsonNode)
        ' Estas dos son distintas a proposito: confianza_ocr es que tan
        ' claro salio el texto; confianza es la calificacion de todo lo
        ' leido.
        r.Campos("confianza_ocr") = CType(r.ConfianzaOcr, JsonNode)
        r.Campos("confianza") = CType(r.Confianza, JsonNode)
    End Sub

    ''' <summary>
    ''' Cada monto del texto se califica por las palabras de su renglon y de
    ''' los renglones vecinos: si es monto, importe, deposito, total o pago,
    ''' suma; si es saldo, comision, propina o IVA, resta. Un simbolo "$"
    ''' tambien suma. Gana el de mayor puntaje; en empate, el primero. Si el
    ''' segundo empata con otro monto distinto, la confianza baja a 30. La
    ''' confianza del OCR pone el techo.
    ''' </summary>
    Private Sub LeerImporte(r As ComprobanteLeidoDTO, renglones() As String)
        Dim lineas As New List(Of String)
        For Each renglon In renglones
            Dim limpio = If(renglon, "").Trim
            If limpio <> "" Then lineas.Add(limpio)
        Next
        If lineas.Count = 0 Then Exit Sub

        Dim candidatos = 0
        Dim mejor = 0D
        Dim mejorPuntaje = Integer.MinValue
        Dim segundo = 0D
        Dim segundoPuntaje = Integer.MinValue

        For i = 0 To lineas.Count - 1
            Dim renglon = lineas(i).ToLowerInvariant
            Dim anterior = If(i > 0, lineas(i - 1).ToLowerInvariant, "")
            Dim siguiente = If(i < lineas.Count - 1, lineas(i + 1).ToLowerInvariant, "")

            For Each m As Match In RxMonto.Matches(lineas(i))
                Dim texto = (If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value)).Replace(",", "").Replace(" ", "")
                Dim monto As Decimal
                If Decimal.TryParse(texto, NumberStyles.Any, CultureInfo.InvariantCulture, monto) AndAlso monto > 0 Then
                    Dim puntaje = 0

                    If PalabrasImporteFuerte.Any(Function(p) renglon.Contains(p)) Then puntaje += 45
                    If PalabrasImporteFuerte.Any(Function(p) anterior.Contains(p)) Then puntaje += 30
                    If PalabrasImporteFuerte.Any(Function(p) siguiente.Contains(p)) Then puntaje += 15
                    If PalabrasImporteDebil.Any(Function(p) renglon.Contains(p)) Then puntaje += 20
                    If PalabrasImporteDebil.Any(Function(p) anterior.Contains(p)) Then puntaje += 12

                    If PalabrasNoImporte.Any(Function(p) renglon.Contains(p)) Then puntaje -= 70
                    If PalabrasNoImporte.Any(Function(p) anterior.Contains(p)) Then puntaje -= 50
                    If PalabrasNoImporte.Any(Function(p) siguiente.Contains(p)) Then puntaje -= 25

                    If m.Value.Contains("$") Then puntaje += 10

                    candidatos += 1
                    If puntaje > mejorPuntaje Then
                        segundo = mejor : segundoPuntaje = mejorPuntaje
                        mejor = monto : mejorPuntaje = puntaje
                    ElseIf puntaje > segundoPuntaje Then
                        segundo = monto : segundoPuntaje = puntaje
                    End If
                End If
            Next
        Next

        If mejorPuntaje = Integer.MinValue Then Exit Sub
        r.Importe = mejor
        r.Campos("importe_candidatos") = CType(candidatos, JsonNode)

        If candidatos = 1 Then
            r.ImporteConfianza = If(mejorPuntaje < 0, 45, 90)
        Else
            Dim margen = If(segundoPuntaje = Integer.MinValue, 999, mejorPuntaje - segundoPuntaje)
            If mejorPuntaje >= 40 AndAlso margen >= 30 Then
                r.ImporteConfianza = 95
            ElseIf mejorPuntaje >= 40 Then
                r.ImporteConfianza = 60
            ElseIf margen >= 30 Then
                r.ImporteConfianza = 55
            Else
                r.ImporteConfianza = 30
            End If
            If margen = 0 AndAlso segundo <> mejor Then r.ImporteConfianza = 30
        End If

        If r.ConfianzaOcr > 0 Then
            Dim techo = If(r.ConfianzaOcr >= 90, 95, If(r.ConfianzaOcr >= 80, 60, 40))
            If r.ImporteConfianza > techo Then
                r.ImporteConfianza = techo
                r.Campos("importe_techo_por_ocr") = CType(techo, JsonNode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Busca en el repositorio financiero el numero de la cuenta que se
    ''' encuentre en el comprobante. Las empresas registran cada cuenta bajo
    ''' un alias ("CH01 nu", "Cha01 nu"), asi que no podemos compararle el
    ''' nombre. Casamos por CLABE o numero de cuenta, completo o por sus
    ''' ultimos cuatro digitos.
    ''' </summary>
    Private Sub CasarCuentaPropia(r As ComprobanteLeidoDTO, cuentas As List(Of CuentaPropiaDTO))
        If cuentas Is Nothing OrElse cuentas.Count = 0 Then
            r.Motivo = Unir(r.Motivo, "No hay cuentas de banco registradas contra las que casar el deposito.")
            Return
        End If

        ' Cada tira de digitos del comprobante.
        Dim digitos = RxDigitos.Matches(r.Texto).Cast(Of Match).Select(Function(m) m.Value).ToList
        If digitos.Count = 0 Then
            r.Motivo = Unir(r.Motivo, "El comprobante no ensena ningun numero de cuenta.")
            Return
        End If

        Dim porCompletoListo = New List(Of CuentaPropiaDTO)
        Dim porUltimos4Listo = New List(Of CuentaPropiaDTO)

        For Each cta In cuentas
            Dim numerosCuenta As New List(Of String)
            Dim clabeSoloNumeros = SoloDigitos(cta.Clabe)
            If clabeSoloNumeros.Length >= 6 Then numerosCuenta.Add(clabeSoloNumeros)
            Dim cuentaSoloNumeros = SoloDigitos(cta.NumeroCuenta)
            If cuentaSoloNumeros.Length >= 6 Then numerosCuenta.Add(cuentaSoloNumeros)
            numerosCuenta = numerosCuenta.Distinct.ToList
            If numerosCuenta.Count = 0 Then Continue For

            If numerosCuenta.Any(Function(n) digitos.Any(Function(d) d = n OrElse d.Contains(n))) Then
                porCompletoListo.Add(cta)
            Else
                Dim ultimos4 = numerosCuenta.Select(Function(n) n.Substring(n.Length - 4)).Distinct.ToList
                If ultimos4.Any(Function(u) digitos.Any(Function(d) d.Length <= 6 AndAlso d.EndsWith(u))) Then
                    porUltimos4Listo.Add(cta)
                End If
            End If
        Next

        If porCompletoListo.Count = 1 Then
            r.RepositorioId = porCompletoListo(0).Id
            r.RepositorioNombre = porCompletoListo(0).Nombre
            Dim n = SoloDigitos(porCompletoListo(0).Clabe)
            r.CuentaLeida = If(n.Length >= 6, porCompletoListo(0).Clabe, porCompletoListo(0).NumeroCuenta)
            r.Campos("cuenta_casada_por") = CType("COMPLETA", JsonNode)
            Return
        ElseIf porCompletoListo.Count > 1 Then
            r.Motivo = Unir(r.Motivo, "El texto casa con " & porCompletoListo.Count.ToString & " de nuestras cuentas.")
            Return
        End If

        If porUltimos4Listo.Count = 1 Then
            r.RepositorioId = porUltimos4Listo(0).Id
            r.RepositorioNombre = porUltimos4Listo(0).Nombre
            Dim n = SoloDigitos(porUltimos4Listo(0).Clabe)
            If n.Length < 4 Then n = SoloDigitos(porUltimos4Listo(0).NumeroCuenta)
            r.CuentaLeida = "****" & n.Substring(n.Length - 4)
            r.Campos("cuenta_casada_por") = CType("ULTIMOS4", JsonNode)
            Return
        ElseIf porUltimos4Listo.Count > 1 Then
            r.Motivo = Unir(r.Motivo, "Dos de nuestras cuentas terminan en los mismos digitos: hay que elegir a mano.")
            Return
        End If

        r.Motivo = Unir(r.Motivo, "La cuenta de destino no es ninguna de las nuestras.")
    End Sub

    Private Sub LeerBanco(r As ComprobanteLeidoDTO, nombresBanco As List(Of String))
        Dim texto As New StringBuilder(Normalizar(r.Texto))

        ' Se intenta primero contra el catalogo de bancos.
        For Each nombre In If(nombresBanco, New List(Of String)())
            Dim objetivo = Normalizar(nombre)
            If objetivo.Length >= 4 AndAlso texto.ToString.Contains(objetivo) Then
                r.Banco = nombre
                Return
            End If
        Next

        ' Despues, con los alias mas comunes de los bancos.
        For Each par In Alias_Bancos
            If texto.ToString.Contains(par.Key) Then
                r.Banco = par.Value
                Return
            End If
        Next
    End Sub

    Private Sub LeerFecha(r As ComprobanteLeidoDTO)
        ' "07/05/26", "07-05-2026", "07.05.2026"
        For Each m As Match In RxFechaNumerica.Matches(r.Texto)
            Dim anio = CInt(m.Groups(3).Value)
            If anio < 100 Then anio += 2000
            Dim fecha = ArmarFecha(anio, CInt(m.Groups(2).Value), CInt(m.Groups(1).Value))
            If fecha.HasValue Then
                r.Fecha = fecha
                Return
            End If
        Next

        ' "07-may-2026", "7 de mayo de 2026"
        For Each m As Match In RxFechaLetra.Matches(r.Texto)
            Dim mes = MesPorNombre(m.Groups(2).Value)
            If mes = 0 Then Continue For
            Dim anio = CInt(m.Groups(3).Value)
            If anio < 100 Then anio += 2000
            Dim fecha = ArmarFecha(anio, mes, CInt(m.Groups(1).Value))
            If fecha.HasValue Then
                r.Fecha = fecha
                Return
            End If
        Next
    End Sub

    Private Function ArmarFecha(anio As Integer, mes As Integer, dia As Integer) As Date?
        If mes < 1 OrElse mes > 12 Then Return Nothing
        If dia < 1 OrElse dia > 31 Then Return Nothing
        If anio < 2000 OrElse anio > Date.Today.Year + 1 Then Return Nothing
        Try
            Dim fecha As New Date(anio, mes, dia)
            If fecha > Date.Today.AddDays(1) Then Return Nothing
            Return fecha
        Catch
            Return Nothing
        End Try
    End Function

    Private Function MesPorNombre(nombre As String) As Integer
        Dim clave = Normalizar(nombre)
        Dim meses = {"enero", "febrero", "marzo", "abril", "mayo", "junio",
                     "julio", "agosto", "septiembre", "octubre", "noviembre", "diciembre"}
        For i = 0 To meses.Length - 1
            If clave.StartsWith(meses(i).Substring(0, 3)) Then Return i + 1
        Next
        Return 0
    End Function

    ''' <summary>
    ''' La clave de rastreo del SPEI es prueba de que el deposito realmente
    ''' se hizo, por eso se busca primero la clave explicita y despues un
    ''' folio generico con su palabra clave cerquita. Sin una referencia, un
    ''' importe igual a otro cobrado el mismo dia ya no se puede descartar.
    ''' </summary>
    Private Sub LeerReferencia(r As ComprobanteLeidoDTO)
        Dim m = RxRastreo.Match(r.Texto)
        If m.Success Then
            r.Referencia = m.Groups(1).Value.Trim.ToUpperInvariant
            r.Campos("referencia_tipo") = CType("RASTREO", JsonNode)
            Return
        End If

        m = RxReferencia.Match(r.Texto)
        If m.Success Then
            r.Referencia = m.Groups(1).Value.Trim.ToUpperInvariant
            r.Campos("referencia_tipo") = CType("REFERENCIA", JsonNode)
        End If
    End Sub

    ''' <summary>
    ''' Que tan confiable es lo leido y si esta completo. Los principales
    ''' datos para el cobro son el importe y la cuenta, porque la fecha y la
    ''' referencia las pone el banco y pueden no estar. Un texto que el OCR
    ''' leyo con poca confianza baja la calificacion.
    ''' </summary>
    Private Sub Calificar(r As ComprobanteLeidoDTO)
        Dim puntos = 0
        If r.Importe > 0 Then puntos += CInt(r.ImporteConfianza * 0.45)
        If r.RepositorioId > 0 Then puntos += If(ValorTexto(r.Campos, "cuenta_casada_por") = "COMPLETA", 35, 25)
        If r.Banco <> "" Then puntos += 10
        If r.Fecha.HasValue Then puntos += 10
        If r.Referencia <> "" Then puntos += 5

        If r.ConfianzaOcr > 0 AndAlso r.ConfianzaOcr < 70 Then puntos = CInt(puntos * 0.7)

        r.Confianza = Math.Max(0, Math.Min(100, puntos))

        If r.Importe <= 0 Then r.Motivo = Unir(r.Motivo, "No se pudo leer el monto.")
        If r.Banco = "" Then r.Motivo = Unir(r.Motivo, "No se reconocio el banco.")
        If Not r.Fecha.HasValue Then r.Motivo = Unir(r.Motivo, "No se pudo leer la fecha.")
    End Sub

#End Region

#Region "Decision"

    ''' <summary>
    ''' Decide el estado del archivo en wha_comprobantes. Las pruebas de
    ''' archivo repetido, importe, referencia y cliente van antes que la
    ''' propuesta, no despues.
    ''' </summary>
    Private Function Decidir(cn As NpgsqlConnection, empresaId As Integer, id As Long, clienteId As Integer,
                             leido As ComprobanteLeidoDTO, mensaje As String) As String
        Dim motivo As String = leido.Motivo

        ' Un archivo identico (misma huella binaria) al que ya se aplico no
        ' se cobra otra vez.
        Dim duplicado = YaLlegoEsteArchivo(cn, empresaId, HuellaDe(cn, id), id)
        If duplicado > 0 Then
            Actualizar(cn, id, EstadoRechazado, "Ese mismo comprobante ya se aplico (renglon " & duplicado.ToString & ").", clienteId)
            Return EstadoRechazado
        End If

        ' El cliente, el importe o la cuenta no se saben: no hay nada seguro
        ' a lo que se le pueda aplicar.
        If clienteId <= 0 Then motivo = Unir(motivo, "El telefono no esta ligado a ningun cliente.")

        ' Si el importe cuadra con lo que el cliente debe, un monto leido con
        ' poca seguridad todavia se puede proponer.
        Dim cuadraConSaldo = CuadraConLoQueDebe(clienteId, leido.Importe)
        If cuadraConSaldo Then leido.Campos("cuadra_con_saldo") = CType(True, JsonNode)

        If leido.ImporteConfianza < 60 AndAlso Not cuadraConSaldo Then motivo = Unir(motivo, "El monto no se leyo con seguridad y no cuadra con ningun documento abierto.")
        If leido.ImporteConfianza < 30 Then motivo = Unir(motivo, "El monto no se leyo con seguridad.")
        If Not leido.TieneLoIndispensable Then motivo = Unir(motivo, "Falta el monto o la cuenta de destino.")

        If leido.Referencia <> "" Then
            If YaSeCobro(cn, empresaId, leido.Referencia, id) Then
                Actualizar(cn, id, EstadoRechazado, "Ese deposito ya se habia aplicado (referencia " & leido.Referencia & ").", clienteId)
                Return EstadoRechazado
            End If
        Else
            ' Sin referencia, el mismo importe de la misma cuenta del mismo
            ' cliente no se descarta, pero se pone a la vista del que revisa.
            If ParecidoAUnoYaCobrado(cn, empresaId, clienteId, leido.Importe, leido.Fecha, leido.RepositorioId, id) Then
                motivo = Unir(motivo, "Ya se aplico un pago igual del mismo cliente ese dia: confirmar que no es el mismo dos veces.")
            End If
        End If

        Dim tope = TopeAutomatico(cn, empresaId)
        If tope > 0 AndAlso leido.Importe > tope Then
            motivo = Unir(motivo, "Pasa del tope para aplicar solo (" & FormatoPos.Moneda(tope) & ").")
        End If

        If motivo <> "" OrElse Not AutoAplicar(cn, empresaId) Then
            Actualizar(cn, id, EstadoPorRevisar, motivo, clienteId)
            Return EstadoPorRevisar
        End If

        ' Hay cliente, el monto se leyo bien, la referencia no es la de un
        ' cobro ya hecho y no hay pendientes. Se propone y se le pide
        ' confirmacion al cliente en WhatsApp.
        Dim propuesta As String = ""
        Dim estado = Proponer(cn, id, clienteId, leido, mensaje, propuesta)
        If estado = EstadoPropuesto Then leido.Campos("propuesta") = CType(propuesta, JsonNode)
        Return estado
    End Function

    ''' <summary>
    ''' Reparte el importe de un comprobante sobre los documentos abiertos
    ''' del cliente, empezando por el que haya pedido el cliente (si lo
    ''' pidio) y siguiendo por los mas viejos. Lo que sobre despues de
    ''' cubrir los documentos queda en "sobra" y mas adelante pasa a
    ''' anticipo.
    ''' </summary>
    Private Function Repartir(clienteId As Integer, importe As Decimal, mensaje As String, textoComprobante As String, ByRef motivo As String,
                              ByRef sobra As Decimal, ByRef detalle As List(Of String)) As List(Of Tuple(Of Long, Decimal))
        Dim cobros As New List(Of Tuple(Of Long, Decimal))
        detalle = New List(Of String)
        sobra = importe

        Dim abiertos = CxCPos.ObtenerDocumentosAbiertosCliente(clienteId)
        If abiertos Is Nothing OrElse abiertos.Count = 0 Then Return cobros

        ' Lo que el cliente anuncio manda primero: "del 227" se cobra ahi
        ' aunque un documento mas viejo ande atrasado. Si lo que dijo casa
        ' con mas de un documento, ya no se adivina.
        Dim anunciado = DocumentoQuePideElCliente(abiertos, mensaje, textoComprobante, importe, motivo)
        If motivo <> "" Then Return cobros

        Dim orden As New List(Of DocumentoAbiertoDTO)
        If anunciado IsNot Nothing Then orden.Add(anunciado)
        orden.AddRange(abiertos.Where(Function(d) anunciado Is Nothing OrElse d.DocumentoId <> anunciado.DocumentoId).OrderBy(Function(x) x.Fecha))

        For Each d In orden
            If sobra <= 0 Then Exit For
            Dim paga = Math.Min(sobra, d.Saldo)
            If paga <= 0 Then Continue For
            cobros.Add(Tuple.Create(d.DocumentoId, paga))
            sobra -= paga
            Dim quedaSaldo = d.Saldo - paga
            detalle.Add("• " & d.Folio & "  " & FormatoPos.Moneda(paga) &
                        If(quedaSaldo > 0, "  (queda " & FormatoPos.Moneda(quedaSaldo) & ")", "  (queda saldada)"))
        Next
        Return cobros
    End Function

    ''' <summary>
    ''' Deja armada en wha_comprobantes la propuesta y el mensaje de
    ''' confirmacion. El cliente contesta "si" y se aplica. La propuesta no
    ''' guarda cobros: si se guardaran y el cliente nunca contestara,
    ''' quedaria dinero apartado sin aplicar.
    ''' </summary>
    Private Function Proponer(cn As NpgsqlConnection, id As Long, clienteId As Integer,
                              leido As ComprobanteLeidoDTO, mensaje As String, ByRef texto As String) As String
        Dim motivo As String = ""
        Dim sobra As Decimal = 0
        Dim detalle As List(Of String) = Nothing
        Dim cobros = Repartir(clienteId, leido.Importe, mensaje, leido.Texto, motivo, sobra, detalle)

        If motivo <> "" Then
            Actualizar(cn, id, EstadoPorRevisar, motivo, clienteId)
            Return EstadoPorRevisar
        End If

        If cobros.Count = 0 AndAlso sobra <= 0 Then
            Actualizar(cn, id, EstadoPorRevisar, "No hay a que documento aplicarlo.", clienteId)
            Return EstadoPorRevisar
        End If

        Dim msj As New StringBuilder
        msj.Append("Recibimos tu pago de ").Append(FormatoPos.Moneda(leido.Importe))
        If leido.Fecha.HasValue Then msj.Append(" del ").Append(leido.Fecha.Value.ToString("dd/MM"))
        msj.Append(".").Append(vbLf).Append(vbLf)
        msj.Append("Lo aplicamos asi:").Append(vbLf)
        For Each renglon In detalle
            msj.Append(renglon).Append(vbLf)
        Next
        If sobra > 0 Then
            msj.Append("• A tu favor  ").Append(FormatoPos.Moneda(sobra)).Append("  (queda como anticipo)").Append(vbLf)
        End If
        msj.Append(vbLf).Append("¿Esta bien?")
        texto = msj.ToString

        Using cmd As New NpgsqlCommand("UPDATE wha_comprobantes SET estado=@e, cliente_id=@c, motivo_revision='', " &
                                       "campos=COALESCE(campos,'{}'::jsonb) || jsonb_build_object('mensaje', @msg::text) WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@e", EstadoPropuesto)
            cmd.Parameters.AddWithValue("@msg", If(mensaje, ""))
            cmd.Parameters.AddWithValue("@c", clienteId)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using

        Return EstadoPropuesto
    End Function

#End Region

#Region "Confirmacion del cliente"

    ''' <summary>
    ''' El cliente dijo que si. Rehace el reparto con los documentos abiertos
    ''' de este momento, registra el cobro por transferencia y lo que sobre
    ''' lo manda a anticipo.
    ''' </summary>
    Public Function ConfirmarYAplicar(empresaId As Integer, comprobanteId As Long, ByRef aviso As String) As Decimal
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()

                ' --- Releer el comprobante guardado -------------------
                Dim clienteId As Integer = 0
                Dim repositorioId As Integer = 0
                Dim importe As Decimal = 0
                Dim referencia As String = ""
                Dim bancoLeido As String = ""
                Dim estado As String = ""
                Dim mensajeGuardado As String = ""
                Dim textoOcr As String = ""

                Using cmd As New NpgsqlCommand(
                    "SELECT cliente_id, repositorio_id, importe_leido, COALESCE(referencia_leida,''), COALESCE(banco_leido,''), estado, " &
                    "COALESCE(campos->>'mensaje',''), COALESCE(texto_ocr,'') " &
                    "FROM wha_comprobantes WHERE id=@id AND empresa_id=@e", cn)
                    cmd.Parameters.AddWithValue("@id", comprobanteId)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then
                            aviso = "No encuentro ese comprobante."
                            Return -1
                        End If
                        clienteId = dr.GetInt32(0)
                        repositorioId = dr.GetInt32(1)
                        importe = dr.GetDecimal(2)
                        referencia = dr.GetString(3)
                        bancoLeido = dr.GetString(4)
                        estado = dr.GetString(5)
                        mensajeGuardado = dr.GetString(6)
                        textoOcr = dr.GetString(7)
                    End Using
                End Using

                If estado = EstadoAplicado OrElse estado = EstadoConciliado Then
                    aviso = ""
                    Return SaldoDelCliente(cn, clienteId)
                End If

                If estado <> EstadoPropuesto Then
                    aviso = "Ya lo esta revisando una persona del equipo."
                    Return -1
                End If

                ' Se toma el comprobante antes de escribir nada: otra
                ' confirmacion del mismo ya no lo encuentra propuesto.
                Using cmd As New NpgsqlCommand("UPDATE wha_comprobantes SET estado=@e WHERE id=@id AND empresa_id=@emp AND estado=@p", cn)
                    cmd.Parameters.AddWithValue("@e", EstadoAplicado)
                    cmd.Parameters.AddWithValue("@id", comprobanteId)
                    cmd.Parameters.AddWithValue("@emp", empresaId)
                    cmd.Parameters.AddWithValue("@p", EstadoPropuesto)
                    If cmd.ExecuteNonQuery() = 0 Then
                        aviso = ""
                        Return SaldoDelCliente(cn, clienteId)
                    End If
                End Using

                ' --- Rehacer el reparto -------------------------------
                ' Entre la propuesta y la confirmacion pudieron cerrarse o
                ' abrirse documentos. Mejor repartirlo ya aqui que confiar
                ' en la vista vieja de hace un rato.
                Dim motivo As String = ""
                Dim sobra As Decimal = 0
                Dim detalle As List(Of String) = Nothing
                Dim cobros = Repartir(clienteId, importe, mensajeGuardado, textoOcr, motivo, sobra, detalle)
                If motivo <> "" Then
                    Actualizar(cn, comprobanteId, EstadoPorRevisar, motivo, clienteId)
                    aviso = "Ya lo esta revisando una persona del equipo."
                    Return -1
                End If

                ' --- Prerrequisitos para escribirlo -------------------
                Dim formaPagoId = FormaPagoTransferencia(cn, empresaId)
                If formaPagoId <= 0 Then
                    Actualizar(cn, comprobanteId, EstadoPorRevisar, "No hay forma de pago TRA (Transferencia) configurada.", clienteId)
                    aviso = "Recibimos tu confirmacion. Una persona del equipo termina de aplicarlo."
                    Return -1
                End If

                Dim cuenta = LeerCuenta(cn, repositorioId)
                Dim usuarioId = UsuarioAutomatico(cn)

                ' Lo que alcanzo documentos se registra como cobro; si no
                ' alcanzo a ninguno no hay cobro, y lo que sobra se aparta
                ' como anticipo.
                Dim monto = importe - sobra
                Dim docCobro As Long = 0

                If cobros.Count > 0 AndAlso monto > 0 Then
                    Dim pago As New PagoDTO With {
                        .FormaPagoId = formaPagoId,
                        .Importe = monto,
                        .Referencia = If(referencia <> "", referencia, "WHATSAPP " & comprobanteId.ToString),
                        .Banco = bancoLeido,
                        .Terminal = ""
                    }
                    docCobro = CxCPos.RegistrarCobro(clienteId, cuenta.SucursalId, usuarioId,
                                                     New List(Of PagoDTO) From {pago}, cobros,
                                                     Nothing, repositorioId, Nothing, Nothing, Nothing, False, 0, False)
                End If

                If sobra > 0 Then
                    CobranzaOperacionesPos.RegistrarAnticipo(FamiliaCobranza.Cliente, clienteId, cuenta.SucursalId, usuarioId,
                                                             sobra, "Anticipo por deposito recibido por WhatsApp" &
                                                             If(referencia <> "", " (ref. " & referencia & ")", ""), formaPagoId, Nothing, repositorioId, Nothing)
                End If

                Using cmd As New NpgsqlCommand("UPDATE wha_comprobantes SET estado=@e, documento_cobro_id=@d, importe_aplicado=@i, motivo_revision='' WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@e", EstadoAplicado)
                    cmd.Parameters.AddWithValue("@d", docCobro)
                    cmd.Parameters.AddWithValue("@i", importe)
                    cmd.Parameters.AddWithValue("@id", comprobanteId)
                    cmd.ExecuteNonQuery()
                End Using

                aviso = ""
                Return SaldoDelCliente(cn, clienteId)
            End Using

        Catch ex As Exception
            Log.Error(ex, "Comprobante {Id}: fallo al confirmar y aplicar", comprobanteId)
            MarcarPorRevisar(comprobanteId, "No se pudo aplicar al confirmar: " & ex.Message)
            aviso = "Recibimos tu confirmacion. Una persona del equipo termina de aplicarlo."
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' La persona del equipo lo revisa desde el panel y elige el cliente.
    ''' Se deja lista la propuesta y se regresa el texto para mandarle al
    ''' cliente por WhatsApp.
    ''' </summary>
    Public Function AsignarCliente(empresaId As Integer, comprobanteId As Long, clienteId As Integer,
                                   usuarioId As Integer, ByRef textoParaCliente As String) As String
        textoParaCliente = ""
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()

                Dim telefono As String = ""
                Using cmd As New NpgsqlCommand("SELECT telefono FROM wha_comprobantes WHERE id=@id AND empresa_id=@e", cn)
                    cmd.Parameters.AddWithValue("@id", comprobanteId)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    Dim fila = cmd.ExecuteScalar()
                    If fila Is Nothing Then Return EstadoPorRevisar
                    telefono = Convert.ToString(fila)
                End Using

                Using cmd As New NpgsqlCommand(
                    "UPDATE wha_comprobantes SET cliente_id=@c, usuario_reviso=@u, revisado_at=CURRENT_TIMESTAMP " &
                    "WHERE id=@id AND empresa_id=@e", cn)
                    cmd.Parameters.AddWithValue("@c", clienteId)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.Parameters.AddWithValue("@id", comprobanteId)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.ExecuteNonQuery()
                End Using

                ' Con el numero ya revisado a ojo, ese telefono queda ligado
                ' a ese cliente para el futuro.
                If telefono <> "" Then
                    WhatsAppPos.GrabarConsentimiento(cn, empresaId, "CLIENTE", clienteId, telefono, telefono,
                                                     "ACEPTADO", "COMPROBANTE", "Asignado desde el panel de comprobantes", usuarioId)
                End If

                ' Releer con ese cliente ya elegido (el reparto depende de
                ' sus documentos) y dejar lista la propuesta para que el
                ' cliente la confirme.
                Dim leido = ReleerLoGuardado(cn, comprobanteId)
                If leido Is Nothing Then Return EstadoPorRevisar
                Return Proponer(cn, comprobanteId, clienteId, leido, "", textoParaCliente)
            End Using

        Catch ex As Exception
            Log.Error(ex, "Comprobante {Id}: fallo al asignar cliente", comprobanteId)
            Return EstadoPorRevisar
        End Try
    End Function

    ''' <summary>Trae el deposito ya leido, para volver a repartirlo.</summary>
    Private Function ReleerLoGuardado(cn As NpgsqlConnection, comprobanteId As Long) As ComprobanteLeidoDTO
        Using cmd As New NpgsqlCommand(
            "SELECT importe_leido, COALESCE(banco_leido,''), COALESCE(referencia_leida,''), fecha_leida, repositorio_id, COALESCE(texto_ocr,'')" &
            " FROM wha_comprobantes WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", comprobanteId)
            Using dr = cmd.ExecuteReader
                If Not dr.Read Then Return Nothing
                Dim r As New ComprobanteLeidoDTO With {
                    .Importe = dr.GetDecimal(0),
                    .Banco = dr.GetString(1),
                    .Referencia = dr.GetString(2),
                    .Fecha = If(dr.IsDBNull(3), CType(Nothing, Date?), dr.GetDateTime(3)),
                    .RepositorioId = dr.GetInt32(4),
                    .Texto = dr.GetString(5)
                }
                Return r
            End Using
        End Using
    End Function

    ''' <summary>El cliente dijo que no: la propuesta pasa a revision.</summary>
    Public Sub RechazarPropuesta(empresaId As Integer, comprobanteId As Long)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("UPDATE wha_comprobantes SET estado=@e, motivo_revision=@m WHERE id=@id AND empresa_id=@emp", cn)
                    cmd.Parameters.AddWithValue("@e", EstadoPorRevisar)
                    cmd.Parameters.AddWithValue("@m", "El cliente dice que va a otra nota.")
                    cmd.Parameters.AddWithValue("@id", comprobanteId)
                    cmd.Parameters.AddWithValue("@emp", empresaId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Log.Warning(ex, "Comprobante {Id}: no se pudo marcar el rechazo", comprobanteId)
        End Try
    End Sub

    ''' <summary>
    ''' Las propuestas que el cliente no confirmo en las horas indicadas
    ''' pasan a revision; el comprobante no debe quedar congelado ahi.
    ''' </summary>
    Public Function CaducarPropuestas(Optional horas As Integer = 24) As Integer
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("UPDATE wha_comprobantes SET estado=@nuevo, motivo_revision=@m " &
                    "WHERE estado=@viejo AND GREATEST(created_at, COALESCE(revisado_at, created_at)) < CURRENT_TIMESTAMP - make_interval(hours => @h)", cn)
                    cmd.Parameters.AddWithValue("@nuevo", EstadoPorRevisar)
                    cmd.Parameters.AddWithValue("@m", "El cliente no confirmo la propuesta.")
                    cmd.Parameters.AddWithValue("@viejo", EstadoPropuesto)
                    cmd.Parameters.AddWithValue("@h", horas)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Log.Warning(ex, "No se pudieron caducar las propuestas de pago")
            Return 0
        End Try
    End Function

#End Region

#Region "Piezas compartidas"

    ''' <summary>
    ''' Cuando el cliente escribe al mandar su comprobante ("del 227"), lo
    ''' que escribe manda. El numero que dijo, y los folios escritos en el
    ''' comprobante, se casan contra los folios REALES de los documentos
    ''' abiertos del cliente; si solo casa con uno, ese documento se cobra
    ''' primero aunque haya otro mas viejo atrasado. De todos modos la
    ''' propuesta la confirma el cliente.
    ''' </summary>
    Private Function DocumentoQuePideElCliente(abiertos As List(Of DocumentoAbiertoDTO), mensaje As String,
                                               textoComprobante As String, importe As Decimal, ByRef motivo As String) As DocumentoAbiertoDTO
        If abiertos Is Nothing OrElse abiertos.Count = 0 Then Return Nothing

        Dim pedidos As New List(Of String)
        For Each m As Match In RxDigitosCortos.Matches(If(mensaje, ""))
            pedidos.Add(m.Value)
        Next
        ' Los folios escritos en el comprobante tambien son pista.
        For Each m As Match In RxFolioAnunciado.Matches(If(textoComprobante, ""))
            pedidos.Add(SoloDigitos(m.Groups(1).Value))
        Next

        ' Un numero que coincida con el importe del comprobante es el
        ' importe, no un documento.
        Dim porElImporte = SoloDigitos(importe.ToString("0"))
        pedidos = pedidos.Where(Function(p) p <> "" AndAlso p.Length >= 2 AndAlso p <> porElImporte).Distinct.ToList
        If pedidos.Count = 0 Then Return Nothing

        Dim casan As New List(Of DocumentoAbiertoDTO)
        For Each d In abiertos
            Dim numero = SoloDigitos(d.Folio)
            If numero.Length < 2 Then Continue For
            Dim cola = numero.TrimStart("0"c)
            If pedidos.Any(Function(p) p.TrimStart("0"c) = cola) Then casan.Add(d)
        Next

        If casan.Count = 1 Then Return casan(0)

        If casan.Count > 1 Then motivo = Unir(motivo, "Lo que escribio casa con " & casan.Count.ToString & " documentos: hay que elegir cual.")
        Return Nothing
    End Function

    Public Function ObtenerCuentasPropias(cn As NpgsqlConnection, empresaId As Integer) As List(Of CuentaPropiaDTO)
        Dim r As New List(Of CuentaPropiaDTO)

        Using cmd As New NpgsqlCommand(
            "SELECT r.id, r.codigo, r.nombre, COALESCE(r.clabe,''), COALESCE(r.numero_cuenta,''), " &
            "       COALESCE(r.sucursal_id,0), COALESCE(b.nombre,'') " &
            "  FROM tes_repositorios_financieros r " &
            "  LEFT JOIN cat_bancos b ON b.clave_sat::text = LEFT(regexp_replace(COALESCE(r.clabe,''), '[^0-9]', '', 'g'), 3) " &
            " WHERE r.empresa_id=@e AND r.tipo='BANCO' AND r.activo=true", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    r.Add(New CuentaPropiaDTO With {
                        .Id = dr.GetInt32(0),
                        .Codigo = dr.GetString(1),
                        .Nombre = dr.GetString(2),
                        .Clabe = dr.GetString(3),
                        .NumeroCuenta = dr.GetString(4),
                        .SucursalId = dr.GetInt32(5),
                        .BancoCatalogo = dr.GetString(6)
                    })
                End While
            End Using
        End Using

        Return r
    End Function

    Private Function ObtenerNombresDeBanco(cn As NpgsqlConnection) As List(Of String)
        Dim r As New List(Of String)
        Try
            Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_bancos WHERE activo=true", cn)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        r.Add(dr.GetString(0))
                    End While
                End Using
            End Using
        Catch ex As Exception
            Log.Warning(ex, "Comprobante: no se pudo leer cat_bancos")
        End Try
        Return r
    End Function

    Private Function LeerCuenta(cn As NpgsqlConnection, repositorioId As Integer) As CuentaPropiaDTO
        Using cmd As New NpgsqlCommand(
            "SELECT id, codigo, nombre, COALESCE(clabe,''), COALESCE(numero_cuenta,''), " &
            "COALESCE(sucursal_id, (SELECT MIN(id) FROM tes_sucursales WHERE activo=true), 1) " &
            "FROM tes_repositorios_financieros WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", repositorioId)
            Using dr = cmd.ExecuteReader
                If Not dr.Read Then Return New CuentaPropiaDTO With {.SucursalId = 1}
                Return New CuentaPropiaDTO With {
                    .Id = dr.GetInt32(0), .Codigo = dr.GetString(1), .Nombre = dr.GetString(2),
                    .Clabe = dr.GetString(3), .NumeroCuenta = dr.GetString(4), .SucursalId = dr.GetInt32(5)
                }
            End Using
        End Using
    End Function

    Private Function FormaPagoTransferencia(cn As NpgsqlConnection, empresaId As Integer) As Integer
        Using cmd As New NpgsqlCommand("SELECT id FROM cat_formas_pago WHERE empresa_id=@e AND codigo='TRA'::citext AND activo=true LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim o = cmd.ExecuteScalar()
            Return If(o Is Nothing OrElse o Is DBNull.Value, 0, Convert.ToInt32(o))
        End Using
    End Function

    ''' <summary>
    ''' Usuario "whatsapp" (inactivo, nadie hace login con el) al que quedan
    ''' asignados los cobros automaticos, para separarlos de los que hizo
    ''' una persona del equipo. Se crea si no existe.
    ''' </summary>
    Private Function UsuarioAutomatico(cn As NpgsqlConnection) As Integer
        Using cmd As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE usuario='whatsapp'::citext LIMIT 1", cn)
            Dim o = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso o IsNot DBNull.Value Then Return Convert.ToInt32(o)
        End Using

        Using cmd As New NpgsqlCommand("INSERT INTO sis_usuarios (nombre, usuario, password_hash, activo, sucursal_id, acceso_todas_sucursales) " &
            "VALUES ('WhatsApp (cobros automaticos)', 'whatsapp', @p, false, (SELECT COALESCE(MIN(id),1) FROM tes_sucursales), true) RETURNING id", cn)
            cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(Guid.NewGuid.ToString()))
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function BuscarClienteId(cn As NpgsqlConnection, empresaId As Integer, telefono As String) As Integer
        Dim c = WhatsAppConversacionPos.BuscarClientePorTelefono(cn, empresaId, telefono)
        Return If(c Is Nothing, 0, c.Id)
    End Function

    Private Function YaSeCobro(cn As NpgsqlConnection, empresaId As Integer, referencia As String, exceptoId As Long) As Boolean
        Using cmd As New NpgsqlCommand("SELECT 1 FROM wha_comprobantes WHERE empresa_id=@e AND referencia_leida=@r AND id <> @id AND estado IN ('APLICADO','CONCILIADO') LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@r", referencia)
            cmd.Parameters.AddWithValue("@id", exceptoId)
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Que un mismo archivo se mande dos veces no quiere decir dos cobros; y
    ''' si llegara con una referencia distinta, la prueba de que es la misma
    ''' foto la da el archivo mismo, bit por bit. Se guarda su huella (SHA-256)
    ''' y, de haber sido aplicado antes, se sabe en cual renglon, asi ya no
    ''' se vuelve a cobrar.
    ''' </summary>
    Private Function Huella(contenido As Byte()) As String
        If contenido Is Nothing OrElse contenido.Length = 0 Then Return ""
        Try
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                Dim bytes = sha.ComputeHash(contenido)
                Dim sb As New StringBuilder(64)
                For Each b In bytes : sb.Append(b.ToString("x2")) : Next
                Return sb.ToString
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Function HuellaDe(cn As NpgsqlConnection, id As Long) As String
        Using cmd As New NpgsqlCommand("SELECT COALESCE(sha256,'') FROM wha_comprobantes WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            Return Convert.ToString(If(cmd.ExecuteScalar(), ""))
        End Using
    End Function

    Private Function YaLlegoEsteArchivo(cn As NpgsqlConnection, empresaId As Integer, sha As String, exceptoId As Long) As Long
        If sha = "" Then Return 0
        Using cmd As New NpgsqlCommand(
            "SELECT id FROM wha_comprobantes WHERE empresa_id=@e AND sha256=@s AND id <> @id " &
            "AND estado IN ('APLICADO','CONCILIADO') ORDER BY id LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@s", sha)
            cmd.Parameters.AddWithValue("@id", exceptoId)
            Dim r = cmd.ExecuteScalar()
            Return If(r Is Nothing OrElse r Is DBNull.Value, 0L, Convert.ToInt64(r))
        End Using
    End Function

    ''' <summary>
    ''' Que el importe del comprobante cierre algo con lo que el cliente de
    ''' verdad debe: un documento suyo, varios de los mas viejos juntos o su
    ''' saldo total. Es el indicio fuerte de que el importe es el abono de
    ''' algo concreto.
    ''' </summary>
    Private Function CuadraConLoQueDebe(clienteId As Integer, importe As Decimal) As Boolean
        If clienteId <= 0 OrElse importe <= 0 Then Return False
        Try
            Dim abiertos = CxCPos.ObtenerDocumentosAbiertosCliente(clienteId)
            If abiertos Is Nothing OrElse abiertos.Count = 0 Then Return False

            ' Un solo documento cuyo saldo sea el cobro exacto.
            If abiertos.Any(Function(d) d.Saldo = importe) Then Return True

            ' O un puñado de ellos, los mas viejos primero, que juntos
            ' sumen el cobro.
            Dim acum As Decimal = 0
            For Each d In abiertos.OrderBy(Function(x) x.Fecha)
                acum += d.Saldo
                If acum = importe Then Return True
                If acum > importe Then Exit For
            Next

            ' O el saldo total del cliente.
            Return abiertos.Sum(Function(d) d.Saldo) = importe
        Catch ex As Exception
            Log.Warning(ex, "Comprobante: no se pudo cotejar el importe contra el saldo del cliente {Cliente}", clienteId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sin referencia no se puede probar que sea otro deposito, pero si ya
    ''' se aplico el mismo importe, a la misma cuenta, del mismo cliente y
    ''' del mismo dia, se avisa al que revisa.
    ''' </summary>
    Private Function ParecidoAUnoYaCobrado(cn As NpgsqlConnection, empresaId As Integer, clienteId As Integer,
                                           importe As Decimal, fecha As Date?, repositorioId As Integer, exceptoId As Long) As Boolean
        If clienteId <= 0 OrElse importe <= 0 OrElse Not fecha.HasValue Then Return False
        Using cmd As New NpgsqlCommand(
            "SELECT 1 FROM wha_comprobantes WHERE empresa_id=@e AND cliente_id=@c AND importe_leido=@i " &
            "AND fecha_leida=@f AND repositorio_id=@r AND id <> @id AND estado IN ('APLICADO','CONCILIADO') LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@c", clienteId)
            cmd.Parameters.AddWithValue("@i", importe)
            cmd.Parameters.AddWithValue("@f", fecha.Value)
            cmd.Parameters.AddWithValue("@r", repositorioId)
            cmd.Parameters.AddWithValue("@id", exceptoId)
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    Private Function TopeAutomatico(cn As NpgsqlConnection, empresaId As Integer) As Decimal
        Return LeerConfigDecimal(cn, empresaId, "tope_auto_pago")
    End Function

    ''' <summary>
    ''' Si no esta definido, se aplica de forma automatica.
    ''' </summary>
    Private Function AutoAplicar(cn As NpgsqlConnection, empresaId As Integer) As Boolean
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(auto_aplicar_pagos, true) FROM wha_config WHERE empresa_id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim v = cmd.ExecuteScalar()
                Return v Is Nothing OrElse v Is DBNull.Value OrElse Convert.ToBoolean(v)
            End Using
        Catch
            Return True
        End Try
    End Function

    Private Function LeerConfigDecimal(cn As NpgsqlConnection, empresaId As Integer, columna As String) As Decimal
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(" & columna & ", 0) FROM wha_config WHERE empresa_id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse v Is DBNull.Value, 0D, Convert.ToDecimal(v))
            End Using
        Catch
            Return 0D
        End Try
    End Function

    Private Sub Actualizar(cn As NpgsqlConnection, id As Long, estado As String, motivo As String, clienteId As Integer)
        Using cmd As New NpgsqlCommand("UPDATE wha_comprobantes SET estado=@e, motivo_revision=@m, cliente_id=@c WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@e", estado)
            cmd.Parameters.AddWithValue("@m", Recortar(motivo, 200))
            cmd.Parameters.AddWithValue("@c", clienteId)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub MarcarPorRevisar(id As Long, motivo As String)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("UPDATE wha_comprobantes SET estado=@e, motivo_revision=@m WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@e", EstadoPorRevisar)
                    cmd.Parameters.AddWithValue("@m", Recortar(motivo, 200))
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    Private Function SoloDigitos(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sb As New StringBuilder(s.Length)
        For Each c In s
            If Char.IsDigit(c) Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

    Private Function Normalizar(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sinAcentos = s.ToLowerInvariant.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder(sinAcentos.Length)
        For Each c In sinAcentos
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString
    End Function

    Private Function Unir(actual As String, agregar As String) As String
        If String.IsNullOrWhiteSpace(actual) Then Return agregar
        If actual.Contains(agregar) Then Return actual
        Return actual & " " & agregar
    End Function

    Private Function Recortar(s As String, largo As Integer) As String
        Dim v = If(s, "")
        Return If(v.Length > largo, v.Substring(0, largo), v)
    End Function

    Private Function ValorTexto(o As JsonObject, clave As String) As String
        Return If(o Is Nothing OrElse Not o.ContainsKey(clave) OrElse o(clave) Is Nothing, "", o(clave).ToString)
    End Function

#End Region

#Region "Estructuras"

    Public Class ComprobanteLeidoDTO
        Public Property Origen As String = OrigenImagen             ' IMAGEN, PDF_TEXTO, PDF_IMAGEN
        Public Property Motor As String = ""                       ' TESSERACT, PDFPIG
        Public Property Texto As String = ""
        Public Property ConfianzaOcr As Integer
        Public Property Importe As Decimal
        Public Property ImporteConfianza As Integer               ' 0..100
        Public Property Banco As String = ""
        Public Property CuentaLeida As String = ""
        Public Property RepositorioId As Integer
        Public Property RepositorioNombre As String = ""
        Public Property Fecha As Date?
        Public Property Referencia As String = ""
        Public Property Confianza As Integer                      ' 0..100
        Public Property Motivo As String = ""
        Public Property Campos As New JsonObject
        Public ReadOnly Property TieneLoIndispensable As Boolean
            Get
                Return Importe > 0 AndAlso RepositorioId > 0
            End Get
        End Property
    End Class

    Public Class CuentaPropiaDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Clabe As String = ""
        Public Property NumeroCuenta As String = ""
        Public Property SucursalId As Integer
        Public Property BancoCatalogo As String = ""
    End Class

    Public Class RecepcionDTO
        Public Property Id As Long
        Public Property Estado As String = ""
        Public Property ClienteId As Integer
        Public Property Importe As Decimal
        Public Property SaldoNuevo As Decimal
        Public Property MensajeParaCliente As String = ""
        Public Property RequiereAtencion As Boolean
        Public Property Repetido As Boolean
    End Class

#End Region

End Module

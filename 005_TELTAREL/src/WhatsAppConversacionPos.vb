Public Module WhatsAppConversacionPos
    ' =========================================================================
    ' =       Conversación de WhatsApp — facturar por chat                 =
    ' =========================================================================
    ' El hilo multi-mensaje que convierte los botones en algo vivo. El cliente
    ' entra por el mostrador; aquí escucha, pregunta y deja la factura hecha.
    '
    '   1. Llega el folio del ticket (desde el menú, el botón del recibo o porque
    '      lo escribió). Lo buscamos en las ventas de la empresa.
    '   2. Si encontramos el ticket y el cliente ya está identificado por el
    '      teléfono con sus datos fiscales completos, le preguntamos si le facturamos
    '      a ese RFC y confirma con un botón. Si no, le pedimos la Constancia de
    '      Situación Fiscal (ahí vienen el RFC, la razón social y el código postal).
    '   3. Facturamos solo cuando ya tenemos todo: ticket, RFC, razón social y
    '      código postal vigente.
    '
    ' El avance vive en la conversación (tabla wha_conversaciones, columnas
    ' `estado` y `datos`), así que sobrevive si el cliente tarda y escribe después.
    ' =========================================================================

    Public Const EstadoLibre As String = ""
    Public Const EstadoMenu As String = "MENU"
    Public Const EstadoEsperaFolio As String = "FACT_FOLIO"            ' ya eligió facturar; le pedimos el folio
    Public Const EstadoConfirmaRfc As String = "FACT_CONFIRMA_RFC"     ' cliente conocido; confirmar el RFC del ticket
    Public Const EstadoEsperaConstancia As String = "FACT_CONSTANCIA"  ' le pedimos la constancia en PDF
    Public Const EstadoEsperaRfc As String = "FACT_RFC"                ' quiere otro RFC; teclea el RFC
    Public Const EstadoEsperaRazon As String = "FACT_RAZON"            ' capturamos el RFC, falta la razón social
    Public Const EstadoEsperaCp As String = "FACT_CP"                  ' falta el código postal
    Public Const EstadoEsperaRegimen As String = "FACT_REGIMEN"        ' falta el régimen fiscal
    Public Const EstadoEsperaUso As String = "FACT_USO"                ' falta el uso de CFDI
    Public Const EstadoConfirmaPago As String = "PAGO_CONFIRMA"        ' propusimos aplicar un comprobante; el cliente confirma

    Private ReadOnly RxRfc As New System.Text.RegularExpressions.Regex("^[A-ZÑ&]{3,4}[0-9]{6}[A-Z0-9]{3}$", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Compiled)
    ' Folio con letras opcionales: "12635", "T12635", "T-12635", "T 12635".
    Private ReadOnly RxFolio As New System.Text.RegularExpressions.Regex("\b([A-Z]{0,4})[\s\-]?0*([0-9]{1,10})", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Compiled)
    Private ReadOnly RxCp As New System.Text.RegularExpressions.Regex("^[0-9]{5}$", System.Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' Punto de entrada desde el webhook. Según el estado de la conversación manda el
    ''' mensaje al paso que toca del flujo de facturación, de pagos o del menú.
    ''' </summary>
    Public Sub Procesar(ByVal empresaId As Integer, ByVal telefono As String, ByVal texto As String,
                        Optional ByVal idInteractivo As String = "", Optional ByVal mediaId As String = "",
                        Optional ByVal tipoMime As String = "", Optional ByVal waMessageId As String = "")
        Try
            Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()

                ' Entrada: si pulsó un botón o eligió un ítem de la lista del menú
                ' usamos su identificador (es fiel); si escribió, usamos el texto.
                Dim entrada As String = If(idInteractivo, "").Trim()
                If entrada = "" Then entrada = If(texto, "").Trim()

                ' Si la conversación está marcada para atención humana, el bot se hace
                ' a un lado y no contesta: el asesor lleva la conversación. Solo "baja"
                ' sigue actuando aunque la cosa esté en humano.
                Dim enHumano As Boolean = EnAtencionHumana(cn, empresaId, telefono)

                Dim estado As String = LeerEstado(cn, empresaId, telefono)
                Dim datos As System.Text.Json.Nodes.JsonObject = LeerDatos(cn, empresaId, telefono)

                ' Llegó un archivo. Durante el flujo de facturación se toma como la
                ' constancia; fuera de él, como comprobante de pago.
                If Not String.IsNullOrWhiteSpace(mediaId) Then
                    If estado = EstadoEsperaConstancia OrElse estado = EstadoEsperaRfc OrElse
                       estado = EstadoEsperaRazon OrElse estado = EstadoEsperaCp OrElse
                       estado = EstadoEsperaRegimen OrElse estado = EstadoEsperaUso Then
                        PasoConstancia(cn, empresaId, telefono, mediaId, datos)
                    Else
                        PasoComprobantePago(cn, empresaId, telefono, mediaId, tipoMime, waMessageId, entrada, enHumano)
                    End If
                    Return
                End If

                ' Una persona esta atendiendo: el bot no contesta nada (solo "baja").
                If enHumano AndAlso Not EsPalabraDeBaja(entrada) Then Return

                ' Baja / alta de recordatorios (estan en la letra chica del menu). Se
                ' atienden aqui, antes del flujo de facturacion, porque llegan por texto libre.
                If EsPalabraDeBaja(entrada) Then
                    WhatsAppPos.GrabarConsentimiento(cn, empresaId, "CLIENTE", 0, telefono, telefono, "BAJA", "WHATSAPP", _
                                         "El usuario escribio: " & entrada, 0)
                    WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
                        "Listo, no volveras a recibir mensajes nuestros. Si algun dia quieres reactivarlos, escribenos ALTA.")
                    LimpiarEstado(cn, empresaId, telefono)
                    Return
                End If
                If EsPalabraDeAlta(entrada) Then
                    WhatsAppPos.GrabarConsentimiento(cn, empresaId, "CLIENTE", 0, telefono, telefono, "ACEPTADO", "WHATSAPP", _
                                         "El usuario escribio: " & entrada, 0)
                    WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Listo, quedaste dado de alta.")
                    LimpiarEstado(cn, empresaId, telefono)
                    Return
                End If

                Select Case estado

                    Case EstadoEsperaFolio
                        PasoFolio(cn, empresaId, telefono, entrada, datos)

                    Case EstadoConfirmaRfc
                        PasoConfirmaRfc(cn, empresaId, telefono, entrada, datos)

                    Case EstadoEsperaConstancia
                        ' No mando archivo sino texto: vemos si es un RFC o le repetimos la indicacion.
                        PasoSinConstancia(cn, empresaId, telefono, entrada, datos)

                    Case EstadoEsperaRfc
                        PasoRfc(cn, empresaId, telefono, entrada, datos)

                    Case EstadoEsperaRazon
                        PasoRazon(cn, empresaId, telefono, entrada, datos)

                    Case EstadoEsperaCp
                        PasoCp(cn, empresaId, telefono, entrada, datos)

                    Case EstadoEsperaRegimen
                        PasoRegimen(cn, empresaId, telefono, entrada, datos)

                    Case EstadoEsperaUso
                        PasoUso(cn, empresaId, telefono, entrada, datos)

                    Case EstadoConfirmaPago
                        PasoConfirmaPago(cn, empresaId, telefono, entrada, datos)

                    Case Else
                        PasoInicial(cn, empresaId, telefono, entrada, datos)

                End Select
            End Using
        Catch ex As Exception
            Serilog.Log.Error(ex, "WhatsApp: error procesando el mensaje entrante de {Telefono}", telefono)
            Try
                Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
                    cn.Open()
                    WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Tuvimos un problema al procesar tu mensaje. Ya avisamos a alguien; intenta de nuevo en unos minutos.")
                    LimpiarEstado(cn, empresaId, telefono)
                End Using
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Lo que toca cuando escribe algo sin haber facturado todavia: saluda con el menú.
    ''' Si ya eligió "factura" podemos ir directo a buscar su ticket.
    ''' </summary>
    Private Sub PasoInicial(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                            ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)

        ' Facturar va directo (es el alivio inmediato).
        If entrada = "OPC_FACTURA" OrElse MencionaFactura(entrada) Then
            Dim doc = BuscarTicket(cn, empresaId, entrada)
            If doc Is Nothing Then
                GuardarEstado(cn, empresaId, telefono, EstadoEsperaFolio, datos)
                WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
                    "Con gusto te facturamos." & vbLf & vbLf &
                    "Mandame el *folio de tu ticket* (viene arriba, junto a la fecha).")
                Return
            End If
            If doc.Motivo <> "" Then
                LimpiarEstado(cn, empresaId, telefono)
                WhatsAppPos.ResponderTexto(cn, empresaId, telefono, doc.Motivo)
                Return
            End If
            datos("documento_id") = doc.Id
            ContinuarConDatosFiscales(cn, empresaId, telefono, doc, datos)
            Return
        End If

        If entrada = "OPC_ESTADO" Then
            EnviarEstadoDeCuenta(cn, empresaId, telefono)
            Return
        End If

        If entrada = "OPC_PAGO" Then
            ' "Me van a pagar hoy": le damos a donde mandar el dinero, de forma clara.
            LimpiarEstado(cn, empresaId, telefono)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, TextoParaPagar(cn, empresaId))
            Return
        End If

        If entrada = "OPC_ASESOR" Then
            LimpiarEstado(cn, empresaId, telefono)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Listo, en un momento te contesta una persona de " & NombreEmpresa(cn, empresaId) & ".")
            MarcarParaAtencionHumana(cn, empresaId, telefono)
            Return
        End If

        ' Saludo y menú. Las opciones dependen del flujo del canal: la sucursal de
        ' cobranza no factura por aquí, su menú es pago-céntrico.
        Dim flujo As String = FlujoDelCanal(cn, empresaId, telefono)
        GuardarEstado(cn, empresaId, telefono, EstadoMenu, datos)
        Dim opciones As New List(Of KeyValuePair(Of String, String))
        Dim cuerpo As String = ""
        Select Case flujo
            Case "COBRANZA"
                opciones.Add(New KeyValuePair(Of String, String)("OPC_ESTADO", "Mi estado de cuenta"))
                opciones.Add(New KeyValuePair(Of String, String)("OPC_PAGO", "Reportar un pago"))
                opciones.Add(New KeyValuePair(Of String, String)("OPC_ASESOR", "Hablar con alguien"))
                cuerpo = vbLf & "Para reportar un pago, mandame la *foto de tu comprobante*."
            Case "FACTURACION"
                opciones.Add(New KeyValuePair(Of String, String)("OPC_FACTURA", "Quiero mi factura"))
                opciones.Add(New KeyValuePair(Of String, String)("OPC_ESTADO", "Mi estado de cuenta"))
                opciones.Add(New KeyValuePair(Of String, String)("OPC_ASESOR", "Hablar con alguien"))
            Case Else
                opciones.Add(New KeyValuePair(Of String, String)("OPC_FACTURA", "Quiero mi factura"))
                opciones.Add(New KeyValuePair(Of String, String)("OPC_ESTADO", "Mi estado de cuenta"))
                opciones.Add(New KeyValuePair(Of String, String)("OPC_ASESOR", "Hablar con alguien"))
        End Select
        WhatsAppPos.ResponderMenu(cn, empresaId, telefono, NombreEmpresa(cn, empresaId) & vbLf & "¿En que te podemos ayudar?" & cuerpo, opciones, "Ver opciones")
    End Sub

    Private Sub PasoFolio(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                          ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        If entrada.Trim("*"c).Equals("asesor", StringComparison.OrdinalIgnoreCase) Then
            PasoInicial(cn, empresaId, telefono, "OPC_ASESOR", datos)
            Return
        End If
        Dim doc = BuscarTicket(cn, empresaId, entrada)
        If doc Is Nothing Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
                "No encontre un ticket con ese folio. Revisa que sea el numero que viene arriba del ticket y mandamelo otra vez, o escribe *asesor* si prefieres que te ayude una persona.")
            Return
        End If
        If doc.Motivo <> "" Then
            ' Hay motivo de no-factura: explicamos la situacion de forma clara.
            LimpiarEstado(cn, empresaId, telefono)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, doc.Motivo)
            Return
        End If
        datos("documento_id") = doc.Id
        ContinuarConDatosFiscales(cn, empresaId, telefono, doc, datos)
    End Sub

    ''' <summary>
    ''' Ya tenemos el ticket. Si el cliente está identificado por su teléfono y tiene
    ''' sus datos fiscales completos, la alternativa rápida es que facture a ese RFC.
    ''' Si no, le pedimos la Constancia de Situación Fiscal.
    ''' </summary>
    Private Sub ContinuarConDatosFiscales(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String, ByVal doc As TicketDTO, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim cliente = BuscarClientePorTelefono(cn, empresaId, telefono)
        If cliente IsNot Nothing AndAlso cliente.EstaCompleto Then
            ' Cliente conocido y completo: confirmamos su RFC en vez de pedir la constancia.
            datos("cliente_id") = cliente.Id
            GuardarEstado(cn, empresaId, telefono, EstadoConfirmaRfc, datos)
            Dim opc As New List(Of KeyValuePair(Of String, String))
            opc.Add(New KeyValuePair(Of String, String)("SI", "Si, facturar"))
            opc.Add(New KeyValuePair(Of String, String)("OTRO", "Otro RFC"))
            WhatsAppPos.ResponderMenu(cn, empresaId, telefono, _
                "Ticket " & doc.FolioTexto & " por " & FormatoPos.Moneda(doc.Total) & "." & vbLf & vbLf &
                "¿Lo facturo a *" & cliente.Rfc & "* (" & cliente.RazonSocial & ")?", opc, "Ver opciones")
            Return
        End If
        ' Sin datos fiscales (o incompletos): la mejor ruta va por la constancia en PDF.
        GuardarEstado(cn, empresaId, telefono, EstadoEsperaConstancia, datos)
        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
            "Ticket " & doc.FolioTexto & " por " & FormatoPos.Moneda(doc.Total) & "." & vbLf & vbLf & _
            "Mandame el *PDF de tu Constancia de Situacion Fiscal* y de ahi saco todos tus datos." & vbLf & vbLf & _
            "Si no la tienes a la mano, escribe tu *RFC* y te voy preguntando lo demas.")
    End Sub

    ''' <summary>
    ''' Recibe la constancia en PDF y saca de ella el RFC, la razon social, el CP y el
    ''' regimen. Si falta alguno, salta al paso que lo captura; si estan todos, timbra
    ''' (o pide el folio si todavia no hay ticket). Si no se puede leer, vuelve a pedirla.
    ''' </summary>
    Private Sub PasoConstancia(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                               ByVal mediaId As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim tipoMime As String = ""
        Dim bytes() As Byte = WhatsAppPos.DescargarMedia(empresaId, mediaId, tipoMime)
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No pude abrir ese archivo. Mandame el *PDF* de tu Constancia de Situacion Fiscal, o escribe tu *RFC* y te voy preguntando lo demas.")
            Return
        End If
        ' Solo PDF: de una imagen no se leen bien los datos.
        If Not (If(tipoMime, "")).Contains("pdf") Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Necesito la constancia en *PDF* (no foto ni captura de pantalla): de la imagen no puedo leer los datos. Si prefieres, escribe tu *RFC*.")
            Return
        End If

        Dim cf As ConstanciaFiscalPos.ConstanciaFiscalDTO
        Try
            cf = ConstanciaFiscalPos.LeerConstanciaDesdeBytes(bytes)
        Catch ex As Exception
            Serilog.Log.Warning(ex, "WhatsApp: no se pudo leer la constancia de {Telefono}", telefono)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Ese PDF no parece una Constancia de Situacion Fiscal del SAT. Mandame la correcta o escribe tu *RFC*.")
            Return
        End Try

        If cf.Rfc = "" OrElse Not RxRfc.IsMatch(cf.Rfc) Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Pude abrir el PDF pero no encontre el RFC. ¿Es la Constancia de Situacion Fiscal del SAT? Si prefieres, escribe tu *RFC* directamente.")
            Return
        End If

        ' Guardamos los datos que trae la constancia (rfc, razon social, cp, regimen)
        datos("rfc") = cf.Rfc.ToUpperInvariant()
        datos("razon_social") = cf.NombreCompleto.ToUpperInvariant()
        datos("cp") = cf.CodigoPostal
        Dim regimen As String = ""
        If cf.RegimenesActivos.Count > 0 Then regimen = ConstanciaFiscalServerPos.ResolverClaveRegimen(cf.RegimenesActivos(0))
        datos("regimen") = regimen

        ' Si falta algo, saltamos al paso que lo captura.
        If datos("razon_social").ToString() = "" Then
            GuardarEstado(cn, empresaId, telefono, EstadoEsperaRazon, datos)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Lei tu RFC (" & datos("rfc").ToString() & ") pero no la razon social. Mandamela, por favor.")
            Return
        End If
        If datos("cp").ToString() = "" Then
            GuardarEstado(cn, empresaId, telefono, EstadoEsperaCp, datos)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Lei tus datos pero no el codigo postal. Mandame los 5 digitos, por favor.")
            Return
        End If
        If regimen = "" Then
            GuardarEstado(cn, empresaId, telefono, EstadoEsperaRegimen, datos)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Lei tus datos. Solo falta confirmar el regimen fiscal.")
            EnviarListaRegimenes(cn, empresaId, telefono, datos("rfc").ToString())
            Return
        End If

        ' Todo completo. Sin uso de CFDI capturado, asumimos G03.
        If ValorTexto(datos, "uso_cfdi") = "" Then
            datos("uso_cfdi") = "G03"
        End If

        ' Si ya hay ticket, timbramos directo; si no hay ticket pendiente, le pedimos el folio.
        Dim docId As Long = ValorLong(datos, "documento_id")
        If docId = 0 Then
            GuardarEstado(cn, empresaId, telefono, EstadoEsperaFolio, datos)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
                "Ya tengo tus datos fiscales (" & datos("rfc").ToString() & "). Ahora mandame el *folio del ticket* que quieres facturar.")
            Return
        End If

        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
            "Perfecto, saque tus datos de la constancia:" & vbLf & _
            "RFC: " & datos("rfc").ToString() & vbLf & _
            datos("razon_social").ToString() & vbLf & _
            "CP " & datos("cp").ToString() & " · Regimen " & regimen)
        Timbrar(cn, empresaId, telefono, datos)
    End Sub

    ''' <summary>
    ''' Recibe la foto/PDF de un comprobante de pago y lo registra. Si una persona ya
    ''' atiende el hilo, solo acusa recibo y lo deja para ella; si se propuso a qué nota
    ''' aplicarlo, le pedimos al cliente que lo confirme.
    ''' </summary>
    Private Sub PasoComprobantePago(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                                      ByVal mediaId As String, ByVal tipoMime As String, ByVal waMessageId As String, ByVal mensaje As String, Optional ByVal modoManual As Boolean = False)
        Dim mimeOut As String = If(tipoMime, "")
        Dim bytes() As Byte = WhatsAppPos.DescargarMedia(empresaId, mediaId, mimeOut)

        If bytes Is Nothing OrElse bytes.Length = 0 Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No pude abrir ese archivo. ¿Me lo reenvias como imagen o PDF?")
            Return
        End If

        Dim rec = ComprobantePagoPos.Recibir(empresaId, telefono, waMessageId, mediaId, mimeOut, bytes, mensaje)
        If rec.Repetido Then Return

        ' Una persona atiende el hilo: acusamos recibo y se lo dejamos a ella.
        If modoManual Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Recibimos tu comprobante. Lo esta revisando una persona del equipo y te confirmamos.")
            MarcarParaAtencionHumana(cn, empresaId, telefono)
            Return
        End If

        ' Hay una propuesta de aplicacion: el cliente la confirma con un boton.
        If rec.Estado = "PROPUESTO" Then
            Dim datosLocales As New System.Text.Json.Nodes.JsonObject
            datosLocales("comprobante_id") = rec.Id
            GuardarEstado(cn, empresaId, telefono, EstadoConfirmaPago, datosLocales)
            WhatsAppPos.ResponderMenu(cn, empresaId, telefono, rec.MensajeParaCliente, _
                New List(Of KeyValuePair(Of String, String))() From {
                    New KeyValuePair(Of String, String)("PAGO_SI", "Si, esta bien"),
                    New KeyValuePair(Of String, String)("PAGO_NO", "Va a otra nota")
                }, "Ver opciones")
            Return
        End If

        If rec.MensajeParaCliente <> "" Then WhatsAppPos.ResponderTexto(cn, empresaId, telefono, rec.MensajeParaCliente)

        If rec.RequiereAtencion Then MarcarParaAtencionHumana(cn, empresaId, telefono)
    End Sub

    ''' <summary>
    ''' Turno para que el cliente confirme si aplicamos el comprobante como se propuso
    ''' o si lo revisa una persona.
    ''' </summary>
    Private Sub PasoConfirmaPago(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                                 ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim comprobanteId As Long = 0
        If datos IsNot Nothing AndAlso datos.ContainsKey("comprobante_id") Then
            Long.TryParse(datos("comprobante_id").ToString(), comprobanteId)
        End If

        If comprobanteId <= 0 Then
            LimpiarEstado(cn, empresaId, telefono)
            PasoInicial(cn, empresaId, telefono, entrada, New System.Text.Json.Nodes.JsonObject())
            Return
        End If

        ' CASO 1: Dijo que NO (va a otra nota)
        If entrada = "PAGO_NO" OrElse EsNegacion(entrada) Then
            ComprobantePagoPos.RechazarPropuesta(empresaId, comprobanteId)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Gracias por avisar. Una persona del equipo lo aplica a la nota que corresponde y te confirma.")
            MarcarParaAtencionHumana(cn, empresaId, telefono)
            LimpiarEstado(cn, empresaId, telefono)
            Return
        End If

        ' CASO 2: Dijo que SI
        If entrada = "PAGO_SI" OrElse EsAfirmacion(entrada) Then
            Dim msgNotificacion As String = ""
            Dim saldoPendiente As Decimal = ComprobantePagoPos.ConfirmarYAplicar(empresaId, comprobanteId, msgNotificacion)

            If saldoPendiente < 0 Then
                ' No se pudo aplicar: lo termina una persona.
                WhatsAppPos.ResponderTexto(cn, empresaId, telefono, If(msgNotificacion <> "", msgNotificacion, "Recibimos tu confirmacion. Una persona del equipo termina de aplicarlo."))
                MarcarParaAtencionHumana(cn, empresaId, telefono)
            ElseIf saldoPendiente > 0 Then
                ' Aplicado, pero todavia queda saldo.
                Dim respuestaSaldoRestante = "Listo, ya lo tomamos en cuenta." & vbLf & _
                                             "Tu saldo queda en " & FormatoPos.Moneda(saldoPendiente) & "." & vbLf & vbLf & _
                                             "Queda pendiente de validacion con el banco. Si hubiera alguna diferencia te avisamos."
                WhatsAppPos.ResponderTexto(cn, empresaId, telefono, respuestaSaldoRestante)
            Else
                ' Aplicado y sin saldo: queda al corriente.
                WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Listo, ya lo tomamos en cuenta. Con esto quedas al corriente." & vbLf & vbLf & _
                                 "Queda pendiente de validacion con el banco. Si hubiera alguna diferencia te avisamos.")
            End If
            LimpiarEstado(cn, empresaId, telefono)
            Return
        End If

        ' Caso 3: Respondió algo raro, le entregamos a una persona.
        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Con gusto. Una persona del equipo te contesta en un momento.")
        MarcarParaAtencionHumana(cn, empresaId, telefono)
        LimpiarEstado(cn, empresaId, telefono)
    End Sub

    Private Function EsAfirmacion(ByVal t As String) As Boolean
        Dim a = (If(t, "")).Trim().ToLowerInvariant()
        Return a = "si" OrElse a = "sí" OrElse a = "ok" OrElse a = "correcto" OrElse
               a = "esta bien" OrElse a = "está bien" OrElse a = "asi es" OrElse a = "así es"
    End Function

    Private Function EsNegacion(ByVal t As String) As Boolean
        Dim a = (If(t, "")).Trim().ToLowerInvariant()
        Return a = "no" OrElse a.StartsWith("no,") OrElse a.StartsWith("no ")
    End Function

    ''' <summary>
    ''' El cliente estaba confirmando el RFC que ya teniamos: o facturamos a ese RFC,
    ''' o pide OTRO y le pedimos que lo teclee.
    ''' </summary>
    Private Sub PasoConfirmaRfc(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                                  ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        If entrada.Equals("OTRO", StringComparison.OrdinalIgnoreCase) OrElse entrada.StartsWith("no", StringComparison.OrdinalIgnoreCase) Then
            GuardarEstado(cn, empresaId, telefono, EstadoEsperaRfc, datos)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Va. Mandame el *RFC* al que quieres la factura.")
            Return
        End If

        ' Confirmó: timbramos con el cliente ya identificado.
        Timbrar(cn, empresaId, telefono, datos)
    End Sub

    Private Sub PasoSinConstancia(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                                  ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim rfc As String = entrada.Replace(" ", "").Replace("-", "").ToUpperInvariant()
        If RxRfc.IsMatch(rfc) Then
            ' Mando su RFC directamente: seguimos por el paso del RFC.
            PasoRfc(cn, empresaId, telefono, entrada, datos)
        Else
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
                "Necesito el *PDF de tu Constancia de Situacion Fiscal* (la descargas del portal del SAT), o tu *RFC* si prefieres que te vaya preguntando los demas datos.")
        End If
    End Sub

    Private Sub PasoRfc(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                         ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim rfc As String = entrada.Replace(" ", "").Replace("-", "").ToUpperInvariant()
        If Not RxRfc.IsMatch(rfc) Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, _
                "Ese RFC no tiene el formato del SAT. Deben ser 12 caracteres (empresa) o 13 (persona), por ejemplo *XAXX010101000*. Mandamelo otra vez, por favor.")
            Return
        End If
        datos("rfc") = rfc

        ' Vemos si ya tenemos registrado un cliente con ese RFC
        Dim cliente = BuscarClientePorRfc(cn, empresaId, rfc)
        If cliente IsNot Nothing AndAlso cliente.EstaCompleto Then
            datos("cliente_id") = cliente.Id
            Timbrar(cn, empresaId, telefono, datos)   ' Cliente completo: directo a timbrar
            Return
        End If
        If cliente IsNot Nothing Then datos("cliente_id") = cliente.Id

        GuardarEstado(cn, empresaId, telefono, EstadoEsperaRazon, datos)
        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Gracias. Ahora mandame la *razon social*, tal como viene en tu constancia de situacion fiscal (sin el regimen de capital: sin S.A. de C.V.).")
    End Sub

    Private Sub PasoRazon(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                          ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        If entrada.Length < 3 Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Necesito la razon social completa, por favor.")
            Return
        End If
        datos("razon_social") = entrada.ToUpperInvariant()
        GuardarEstado(cn, empresaId, telefono, EstadoEsperaCp, datos)
        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Va. Ahora el *codigo postal* de tu domicilio fiscal (5 digitos).")
    End Sub

    Private Sub PasoCp(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                       ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim cp As String = New String(entrada.Where(Function(c) Char.IsDigit(c)).ToArray())
        If Not RxCp.IsMatch(cp) Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "El codigo postal son 5 digitos. Mandamelo otra vez.")
            Return
        End If
        datos("cp") = cp
        GuardarEstado(cn, empresaId, telefono, EstadoEsperaRegimen, datos)
        EnviarListaRegimenes(cn, empresaId, telefono, datos("rfc").ToString())
    End Sub

    Private Sub PasoRegimen(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                            ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim clave As String = LimpiarClave(entrada)
        If Not ExisteEnCatalogo(cn, "cat_sat_regimen_fiscal", clave) Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No reconoci ese regimen. Elige uno de la lista, por favor.")
            EnviarListaRegimenes(cn, empresaId, telefono, datos("rfc").ToString())
            Return
        End If
        datos("regimen") = clave
        GuardarEstado(cn, empresaId, telefono, EstadoEsperaUso, datos)
        EnviarListaUsos(cn, empresaId, telefono, datos("rfc").ToString())
    End Sub

    Private Sub PasoUso(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                        ByVal entrada As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim clave As String = LimpiarClave(entrada)
        If Not ExisteEnCatalogo(cn, "cat_sat_uso_cfdi", clave) Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No reconoci ese uso de CFDI. Elige uno de la lista, por favor.")
            EnviarListaUsos(cn, empresaId, telefono, datos("rfc").ToString())
            Return
        End If
        datos("uso_cfdi") = clave
        Timbrar(cn, empresaId, telefono, datos)
    End Sub

    ''' <summary>
    ''' Tenemos todo. Timbramos la factura y, si sale, le mandamos su PDF y el XML
    ''' para el contador.
    ''' </summary>
    Private Sub Timbrar(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Dim docId As Long = ValorLong(datos, "documento_id")
        If docId = 0 Then
            LimpiarEstado(cn, empresaId, telefono)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Se me perdio el folio del ticket. Mandamelo otra vez, por favor.")
            Return
        End If

        Dim clienteId As Integer = 0
        If ValorTexto(datos, "rfc") <> "" Then clienteId = CrearOActualizarCliente(cn, empresaId, datos, telefono)
        If clienteId = 0 Then clienteId = CInt(ValorLong(datos, "cliente_id"))
        If clienteId = 0 Then
            LimpiarEstado(cn, empresaId, telefono)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No pude registrar tus datos fiscales. Pasa por caja o escribe *asesor* y te ayudamos.")
            Return
        End If

        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Estoy generando tu factura, dame unos segundos...")

        Try
            ' Amarramos el cliente y el uso de CFDI al ticket antes de timbrar.
            AsignarClienteYUso(cn, docId, clienteId, ValorTexto(datos, "uso_cfdi"))
            Dim r = FacturacionElectronicaPos.TimbrarDocumento(docId, 0)
            If Not r.Exitoso Then
                LimpiarEstado(cn, empresaId, telefono)
                WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "El SAT rechazo la factura: " & If(r.MensajeError, "motivo no especificado") & vbLf & vbLf & _
                    "Revisa tus datos fiscales y vuelve a intentarlo, o escribe *asesor*.")
                Return
            End If

            EnviarComprobantes(cn, empresaId, telefono, docId, r)
            LimpiarEstado(cn, empresaId, telefono)
            ' Quedó la factura hecha: registramos su consentimiento para recibir sus comprobantes.
            WhatsAppPos.GrabarConsentimiento(cn, empresaId, "CLIENTE", clienteId, telefono, telefono,
                                 "ACEPTADO", "AUTOFACTURA", "Pidio su factura por WhatsApp y acepto recibir sus comprobantes.", 0)

        Catch ex As Exception
            Serilog.Log.Error(ex, "WhatsApp: fallo la autofacturacion del documento {Doc}", docId)
            LimpiarEstado(cn, empresaId, telefono)
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No pude generar la factura: " & ex.Message & vbLf & vbLf & "Escribe *asesor* y te ayudamos.")
        End Try
    End Sub

    ''' <summary>
    ''' Manda la factura (PDF con el UUID del SAT) acompañada de su XML.
    ''' </summary>
    Private Sub EnviarComprobantes(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String, _
                                   ByVal documentoId As Long, ByVal r As FacturacionElectronicaPos.ResultadoTimbradoDTO)
        Dim nombre As String = "Factura-" & If(r.Uuid, documentoId.ToString())

        If Not String.IsNullOrWhiteSpace(r.PdfBase64) Then
            Try
                WhatsAppPos.ResponderDocumento(cn, empresaId, telefono, Convert.FromBase64String(r.PdfBase64), nombre & ".pdf", "application/pdf", "Aqui esta tu factura. UUID: " & r.Uuid)
            Catch ex As Exception
                Serilog.Log.Warning(ex, "WhatsApp: no se pudo mandar el PDF de la factura {Doc}", documentoId)
            End Try
        End If

        If Not String.IsNullOrWhiteSpace(r.Xml) Then
            Try
                WhatsAppPos.ResponderDocumento(cn, empresaId, telefono, System.Text.Encoding.UTF8.GetBytes(r.Xml), nombre & ".xml", "text/xml", "Este es el XML para tu contador.")
            Catch ex As Exception
                Serilog.Log.Warning(ex, "WhatsApp: no se pudo mandar el XML de la factura {Doc}", documentoId)
            End Try
        End If

        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "Listo. Gracias por tu compra.")
    End Sub

    ''' <summary>
    ''' Amarra el cliente y el uso CFDI al documento justo antes de timbrar.
    ''' </summary>
    Private Sub AsignarClienteYUso(ByVal cn As Npgsql.NpgsqlConnection, ByVal documentoId As Long, ByVal clienteId As Integer, ByVal usoCfdi As String)
        Using cmd As New Npgsql.NpgsqlCommand("UPDATE ven_documentos SET cliente_id=@c" & _
                If(String.IsNullOrWhiteSpace(usoCfdi), "", ", uso_cfdi=@u") & _
                " WHERE id=@id AND cfdi_uuid IS NULL AND estatus <> 'CANCELADO'", cn)
            cmd.Parameters.AddWithValue("@c", clienteId)
            If Not String.IsNullOrWhiteSpace(usoCfdi) Then cmd.Parameters.AddWithValue("@u", usoCfdi)
            cmd.Parameters.AddWithValue("@id", documentoId)
            If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Ese ticket ya no se puede facturar (ya esta timbrado o cancelado).")
        End Using
    End Sub

    ' ---------------------------------------------------------------------------
    ' Acceso a datos
    ' ---------------------------------------------------------------------------

    Public Class TicketDTO
        Public Property Id As Long
        Public Property FolioTexto As String = ""
        Public Property Total As Decimal
        Public Property Fecha As Date
        Public Property Motivo As String = ""
    End Class

    Public Class ClienteFiscalDTO
        Public Property Id As Integer
        Public Property Rfc As String = ""
        Public Property RazonSocial As String = ""
        Public Property Cp As String = ""
        Public Property Regimen As String = ""
        Public ReadOnly Property EstaCompleto As Boolean
            Get
                Return Rfc <> "" AndAlso RazonSocial <> "" AndAlso Cp <> "" AndAlso Regimen <> ""
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Encuentra el ticket a facturar por su folio, con o sin serie ("T-12671" o "12671").
    ''' Si hay varios, toma el mas reciente. Si no se puede facturar, deja el motivo.
    ''' </summary>
    Public Function BuscarTicket(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal texto As String) As TicketDTO
        Dim match = RxFolio.Match(If(texto, ""))
        If Not match.Success Then Return Nothing

        Dim serie As String = match.Groups(1).Value.ToUpperInvariant()
        Dim folio As Long
        If Not Long.TryParse(match.Groups(2).Value, folio) OrElse folio = 0 Then Return Nothing

        Dim filtroSerie As String = If(serie = "", "", " AND UPPER(COALESCE(d.serie,''))=@s")
        ' Solo cargos de venta. Avisamos de cualquier rechazo con motivo.
        Using cmd As New Npgsql.NpgsqlCommand("SELECT d.id, COALESCE(d.serie,''), d.folio, d.total, d.fecha, d.cfdi_uuid, d.estatus, EXISTS (SELECT 1 FROM ven_documentos_global_detalle g WHERE g.documento_id=d.id) " & _
                "FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id " & _
                "INNER JOIN sis_sucursales su ON su.id=d.sucursal_id " & _
                "WHERE su.empresa_id=@e AND d.folio=@f" & filtroSerie & _
                " AND td.genero='VENTA' AND td.naturaleza='CARGO' ORDER BY d.fecha DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@f", folio)
            If filtroSerie <> "" Then cmd.Parameters.AddWithValue("@s", serie)
            Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Dim t As New TicketDTO With {.Id = dr.GetInt64(0), .FolioTexto = (dr.GetString(1) & "-" & dr.GetInt64(2)).TrimStart("-"c), .Total = dr.GetDecimal(3), .Fecha = dr.GetDateTime(4)}
                Dim uuid As String = If(dr.IsDBNull(5), "", dr.GetString(5))
                Dim estatus As String = dr.GetString(6)
                Dim estaEnGlobal As Boolean = Convert.ToBoolean(dr.GetValue(7))
                If uuid <> "" Then
                    t.Motivo = "Ese ticket ya tiene factura (UUID " & uuid & "). Si no te llego, escribe *asesor*."
                ElseIf estatus = "CANCELADO" Then
                    t.Motivo = "Ese ticket esta cancelado, no se puede facturar."
                ElseIf estaEnGlobal Then
                    t.Motivo = "Ese ticket ya entro en una factura global del mes. Escribe *asesor* y lo revisamos."
                ElseIf t.Fecha.Date < Date.Today.AddDays(-DiasParaFacturar(cn, empresaId)) Then
                    ' Plazo vencido.
                    t.Motivo = "Ese ticket es del " & t.Fecha.ToString(FormatoPos.FormatoFecha) & " y ya paso el plazo para facturarlo. Escribe *asesor* si necesitas ayuda."
                End If
                Return t
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Días que le damos al cliente para facturar un ticket, según la config de WhatsApp de
    ''' la empresa (wha_config.dias_autofactura). Si nunca se configuró, 30.
    ''' </summary>
    Private Function DiasParaFacturar(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer) As Integer
        Try
            Using cmd As New Npgsql.NpgsqlCommand("SELECT dias_autofactura FROM wha_config WHERE empresa_id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim d = cmd.ExecuteScalar()
                If d IsNot Nothing AndAlso Not IsDBNull(d) AndAlso Convert.ToInt32(d) > 0 Then Return Convert.ToInt32(d)
            End Using
        Catch
        End Try
        Return 30
    End Function

    ''' <summary>
    ''' El flujo del canal por el que entró el hilo (wha_canales.flujo). La sucursal de
    ''' cobranza no factura por WhatsApp, asi que su menu no debe ofrecerlo; cada flujo
    ''' manda. GENERAL si algo falla o no hay canal.
    ''' </summary>
    Friend Function FlujoDelCanal(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String) As String
        Try
            Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(k.flujo,'GENERAL') " & _
               "FROM wha_conversaciones c   JOIN wha_canales k ON k.id = c.canal_id " & _
               " WHERE c.empresa_id=@e AND c.telefono=@t LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@t", telefono)
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso v IsNot DBNull.Value Then Return v.ToString()
            End Using
        Catch ex As Exception
            Serilog.Log.Debug(ex, "WhatsApp: no se pudo leer el flujo del canal")
        End Try
        Return "GENERAL"
    End Function

    ''' <summary>
    ''' El mensaje de "a donde mandar el dinero" para quien ya decidió pagar. Toma las
    ''' cuentas bancarias activas de la empresa con CLABE (tes_repositorios_financieros).
    ''' Si no hay ninguna, solo le pide el comprobante cuando pague.
    ''' </summary>
    Friend Function TextoParaPagar(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer) As String
        Dim s As New System.Text.StringBuilder()
        s.AppendLine("*Para pagar*")
        Dim hay As Boolean = False
        Try
            Using cmd As New Npgsql.NpgsqlCommand("SELECT r.nombre, COALESCE(r.clabe,''), COALESCE(r.numero_cuenta,'')   FROM tes_repositorios_financieros r  WHERE r.empresa_id=@e AND r.activo=true AND r.tipo='BANCO'    AND COALESCE(r.clabe,'') <> '' ORDER BY r.id", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        hay = True
                        s.AppendLine()
                        s.AppendLine(dr.GetString(0))
                        s.AppendLine("CLABE: " & dr.GetString(1))
                        If dr.GetString(2) <> "" Then s.AppendLine("Cuenta: " & dr.GetString(2))
                    End While
                End Using
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "WhatsApp: no se pudieron leer las cuentas para pagar")
        End Try
        If Not hay Then
            s.Clear()
        End If
        s.AppendLine()
        s.AppendLine("Cuando lo hagas, mandame aqui la *foto de tu comprobante* y lo aplico a tus notas mas antiguas.")
        Return s.ToString().Trim()
    End Function

    ''' <summary>
    ''' Si la conversación está marcada para atención humana (wha_conversaciones.requiere_atencion).
    ''' En ese caso el bot ya no debe contestar: deja que el asesor lleve la conversación.
    ''' </summary>
    Friend Function EnAtencionHumana(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String) As Boolean
        Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(requiere_atencion,false) FROM wha_conversaciones WHERE empresa_id=@e AND telefono=@t LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            Dim r = cmd.ExecuteScalar()
            Return r IsNot Nothing AndAlso r IsNot DBNull.Value AndAlso Convert.ToBoolean(r)
        End Using
    End Function

    ''' <summary>
    ''' Nombre de la empresa para el propio WhatsApp (saludo y menú). Sale de su fila en
    ''' tes_empresas. Si no tiene nombre, cadena vacía para no romper el mensaje.
    ''' </summary>
    Friend Function NombreEmpresa(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer) As String
        Try
            Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(NULLIF(nombre,''),'') FROM tes_empresas WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim n = cmd.ExecuteScalar()
                If n IsNot Nothing AndAlso n IsNot DBNull.Value Then Return n.ToString().Trim()
            End Using
        Catch ex As Exception
            Serilog.Log.Debug(ex, "WhatsApp: no se pudo leer el nombre de la empresa")
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Busca un cliente ya dado de alta al que pueda pertenecer este teléfono: o porque
    ''' dio su consentimiento por este mismo chat, o porque su teléfono o teléfono 2
    ''' está registrado en alguno de sus clientes. Si el teléfono está en varias razones
    ''' sociales, toma la que trae RFC cargado. Es para recibir los datos de la factura
    ''' ya cargados, asi no repregunta lo de siempre.
    ''' </summary>
    Friend Function BuscarClientePorTelefono(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String) As ClienteFiscalDTO
        Using cmd As New Npgsql.NpgsqlCommand("SELECT c.id, COALESCE(c.rfc,''), COALESCE(NULLIF(c.razon_social,''), c.nombre), COALESCE(NULLIF(c.cp_fiscal,''), c.codigo_postal, ''), COALESCE(c.regimen_fiscal,'') FROM cat_clientes c WHERE c.empresa_id=@e AND c.activo=true AND (  c.id = (SELECT w.destinatario_id FROM wha_consentimiento w WHERE w.empresa_id=@e AND w.telefono=@t           AND w.destinatario_tipo='CLIENTE' AND w.destinatario_id > 0 LIMIT 1)   OR regexp_replace(COALESCE(c.telefono,''), '[^0-9]', '', 'g') = @d   OR regexp_replace(COALESCE(c.telefono2,''), '[^0-9]', '', 'g') = @d) ORDER BY (COALESCE(c.rfc,'') <> '') DESC LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            Dim digitos As String = If(telefono.StartsWith("52") AndAlso telefono.Length = 12, telefono.Substring(2), telefono)
            cmd.Parameters.AddWithValue("@d", digitos)
            Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Return New ClienteFiscalDTO With {
                    .Id = dr.GetInt32(0),
                    .Rfc = dr.GetString(1),
                    .RazonSocial = dr.GetString(2),
                    .Cp = dr.GetString(3),
                    .Regimen = dr.GetString(4)
                }
            End Using
        End Using
    End Function

    Private Function BuscarClientePorRfc(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal rfc As String) As ClienteFiscalDTO
        Using cmd As New Npgsql.NpgsqlCommand("SELECT c.id, COALESCE(c.rfc,''), COALESCE(NULLIF(c.razon_social,''), c.nombre), COALESCE(NULLIF(c.cp_fiscal,''), c.codigo_postal, ''), COALESCE(c.regimen_fiscal,'') FROM cat_clientes c WHERE c.empresa_id=@e AND c.rfc=@r::citext AND c.activo=true LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@r", rfc)
            Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Return Nothing
                Return New ClienteFiscalDTO With {
                    .Id = dr.GetInt32(0),
                    .Rfc = dr.GetString(1),
                    .RazonSocial = dr.GetString(2),
                    .Cp = dr.GetString(3),
                    .Regimen = dr.GetString(4)
                }
            End Using
        End Using
    End Function

    Private Function CrearOActualizarCliente(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer,
                                             ByVal datos As System.Text.Json.Nodes.JsonObject, ByVal telefono As String) As Integer
        Dim rfc As String = ValorTexto(datos, "rfc")
        Dim razon As String = ValorTexto(datos, "razon_social")
        Dim cp As String = ValorTexto(datos, "cp")
        Dim regimen As String = ValorTexto(datos, "regimen")
        Dim uso As String = ValorTexto(datos, "uso_cfdi")
        If rfc = "" OrElse razon = "" OrElse cp = "" OrElse regimen = "" Then Return 0

        Dim digitos As String = If(telefono.StartsWith("52") AndAlso telefono.Length = 12, telefono.Substring(2), telefono)
        Using cmd As New Npgsql.NpgsqlCommand("INSERT INTO cat_clientes (empresa_id, codigo, nombre, rfc, razon_social, cp_fiscal, codigo_postal, regimen_fiscal, uso_cfdi_default, telefono, activo) " & _
            "VALUES (@e,@cod,@n,@r,@rz,@cp,@cp,@rg,@uso,@tel,true) " & _
            "ON CONFLICT (empresa_id, codigo) DO UPDATE SET rfc=@r, razon_social=@rz, cp_fiscal=@cp, regimen_fiscal=@rg, uso_cfdi_default=COALESCE(NULLIF(@uso,''), cat_clientes.uso_cfdi_default), telefono=COALESCE(NULLIF(cat_clientes.telefono,''), @tel), updated_at=CURRENT_TIMESTAMP RETURNING id", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@cod", rfc)
            cmd.Parameters.AddWithValue("@n", razon)
            cmd.Parameters.AddWithValue("@r", rfc)
            cmd.Parameters.AddWithValue("@rz", razon)
            cmd.Parameters.AddWithValue("@cp", cp)
            cmd.Parameters.AddWithValue("@rg", regimen)
            cmd.Parameters.AddWithValue("@uso", uso)
            cmd.Parameters.AddWithValue("@tel", digitos)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Manda la lista de regímenes fiscales que aplican a persona moral (RFC de 12) o
    ''' física, con los más usados por los clientes arriba.
    ''' </summary>
    Private Sub EnviarListaRegimenes(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String, ByVal rfc As String)
        Dim esMoral As Boolean = (rfc.Length = 12)
        Dim opciones = LeerCatalogo(cn, "cat_sat_regimen_fiscal", esMoral)
        WhatsAppPos.ResponderMenu(cn, empresaId, telefono, "Elige tu *regimen fiscal* (viene en tu constancia).", opciones, "Regimen fiscal")
    End Sub

    Private Sub EnviarListaUsos(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String, ByVal rfc As String)
        Dim esMoral As Boolean = (rfc.Length = 12)
        Dim opciones = LeerCatalogo(cn, "cat_sat_uso_cfdi", esMoral)
        WhatsAppPos.ResponderMenu(cn, empresaId, telefono, "¿Para que vas a usar la factura?", opciones, "Uso de CFDI")
    End Sub

    ''' <summary>
    ''' Lee hasta 10 claves activas del catálogo que aplican al tipo de persona, ordenadas
    ''' por cuántos clientes las usan en cat_clientes.
    ''' </summary>
    Private Function LeerCatalogo(ByVal cn As Npgsql.NpgsqlConnection, ByVal tabla As String, ByVal esMoral As Boolean) _
    As List(Of KeyValuePair(Of String, String))
        Dim lista As New List(Of KeyValuePair(Of String, String))
        Dim colUso As String = If(tabla = "cat_sat_regimen_fiscal", "regimen_fiscal", "uso_cfdi_default")
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT c.clave, c.descripcion, (SELECT COUNT(*) FROM cat_clientes cl WHERE cl." & colUso & "=c.clave) AS usos " & _
            "FROM " & tabla & " c WHERE c.activo=true AND " & If(esMoral, "c.aplica_moral=true", "c.aplica_fisica=true") & " " & _
            "ORDER BY usos DESC, c.clave LIMIT 10", cn)
            Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    ' El texto lleva la clave al frente: "601 General de Ley..."
                    lista.Add(New KeyValuePair(Of String, String)(dr.GetString(0), dr.GetString(0) & " " & dr.GetString(1)))
                End While
            End Using
        End Using
        Return lista
    End Function

    Private Function ExisteEnCatalogo(ByVal cn As Npgsql.NpgsqlConnection, ByVal tabla As String, ByVal clave As String) As Boolean
        If clave = "" Then Return False
        Using cmd As New Npgsql.NpgsqlCommand("SELECT 1 FROM " & tabla & " WHERE clave=@c::citext AND activo=true", cn)
            cmd.Parameters.AddWithValue("@c", clave)
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Se queda con lo que va antes del primer espacio: de "601 General de Ley" queda
    ''' "601". En mayúsculas y sin espacios alrededor.
    ''' </summary>
    Private Function LimpiarClave(ByVal entrada As String) As String
        Dim clave As String = (If(entrada, "")).Trim().ToUpperInvariant()
        Dim i As Integer = clave.IndexOf(" "c)
        If i > 0 Then clave = clave.Substring(0, i)
        Return clave
    End Function

    ''' <summary>
    ''' Manda el estado de cuenta del cliente ligado al teléfono: sus documentos abiertos
    ''' con saldo (hasta 15, los más próximos a vencer) y el total.
    ''' </summary>
    Private Sub EnviarEstadoDeCuenta(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String)
        LimpiarEstado(cn, empresaId, telefono)

        Dim cliente = BuscarClientePorTelefono(cn, empresaId, telefono)
        If cliente Is Nothing Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No encuentro una cuenta ligada a este numero. Escribe *asesor* y con gusto te ayudamos.")
            Return
        End If

        Dim s As New System.Text.StringBuilder()
        Dim total As Decimal = 0D
        Dim docs As Integer = 0

        Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(d.serie,''), d.folio, d.fecha, d.fecha_vencimiento, d.saldo " & _
            "FROM ven_documentos d WHERE d.cliente_id=@c AND d.estatus='ABIERTO' AND d.saldo > 0 " & _
            "ORDER BY d.fecha_vencimiento NULLS LAST, d.folio LIMIT 15", cn)
            cmd.Parameters.AddWithValue("@c", cliente.Id)
            Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    docs += 1
                    Dim saldo As Decimal = dr.GetDecimal(4)
                    total += saldo
                    Dim vence As String = If(dr.IsDBNull(3), "sin vencimiento", dr.GetDateTime(3).ToString(FormatoPos.FormatoFecha))
                    s.AppendLine("• " & (dr.GetString(0) & "-" & dr.GetInt64(1)).TrimStart("-"c) & "  " & FormatoPos.Moneda(saldo) & "  vence " & vence)
                End While
            End Using
        End Using

        If docs = 0 Then
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "No tienes saldo pendiente con nosotros. Gracias, " & cliente.RazonSocial & "." & vbLf & vbLf & "Si acabas de pagar y no se ve reflejado, mandame aqui la *foto de tu comprobante*.")
            Return
        End If

        WhatsAppPos.ResponderTexto(cn, empresaId, telefono, "*Estado de cuenta*" & vbLf & cliente.RazonSocial & vbLf & vbLf & s.ToString() & vbLf & "*Total: " & FormatoPos.Moneda(total) & "*" & If(docs >= 15, vbLf & vbLf & "(se muestran los 15 mas proximos a vencer)", "") & vbLf & vbLf & "Si ya pagaste, mandame aqui la *foto de tu comprobante* y lo aplico.")
    End Sub

    Private Sub MarcarParaAtencionHumana(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String)
        Using cmd As New Npgsql.NpgsqlCommand("UPDATE wha_conversaciones SET requiere_atencion=true, updated_at=CURRENT_TIMESTAMP WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function LeerEstado(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String) As String
        Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(estado,'') FROM wha_conversaciones WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
        End Using
    End Function

    Private Function LeerDatos(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String) As System.Text.Json.Nodes.JsonObject
        Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(datos::text,'{}') FROM wha_conversaciones WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            Dim v = cmd.ExecuteScalar()
            Try
                Dim obj = TryCast(System.Text.Json.Nodes.JsonNode.Parse( _
                    If(v Is Nothing OrElse IsDBNull(v), "{}", v.ToString())), System.Text.Json.Nodes.JsonObject)
                Return If(obj, New System.Text.Json.Nodes.JsonObject())
            Catch
                Return New System.Text.Json.Nodes.JsonObject()
            End Try
        End Using
    End Function

    Private Sub GuardarEstado(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String,
                              ByVal estado As String, ByVal datos As System.Text.Json.Nodes.JsonObject)
        Using cmd As New Npgsql.NpgsqlCommand("UPDATE wha_conversaciones SET estado=@es, datos=@d::jsonb, updated_at=CURRENT_TIMESTAMP WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@es", estado)
            cmd.Parameters.AddWithValue("@d", If(datos Is Nothing, New System.Text.Json.Nodes.JsonObject(), datos).ToJsonString(Nothing))
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub LimpiarEstado(ByVal cn As Npgsql.NpgsqlConnection, ByVal empresaId As Integer, ByVal telefono As String)
        GuardarEstado(cn, empresaId, telefono, EstadoLibre, New System.Text.Json.Nodes.JsonObject())
    End Sub

    ''' <summary>
    ''' Reinicia las conversaciones que llevan más de 2 horas detenidas a medio flujo.
    ''' Devuelve cuántas reinició.
    ''' </summary>
    Public Function CaducarConversaciones() As Integer
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("UPDATE wha_conversaciones SET estado='', datos='{}'::jsonb, updated_at=CURRENT_TIMESTAMP WHERE COALESCE(estado,'') <> '' AND updated_at < CURRENT_TIMESTAMP - INTERVAL '2 hours'", cn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ' ---------------------------------------------------------------------------
    ' Utilidades del mensaje
    ' ---------------------------------------------------------------------------

    Private Function MencionaFactura(ByVal texto As String) As Boolean
        Dim s As String = (If(texto, "")).ToLowerInvariant()
        Return s.Contains("factur") OrElse s.Contains("cfdi") OrElse s.Contains("ticket") OrElse s.Contains("comprobante")
    End Function

    ''' <summary>
    ''' Detecta una palabra de "no me marquen más". Ejemplos: "BAJA", "STOP".
    ''' </summary>
    Private Function EsPalabraDeBaja(ByVal texto As String) As Boolean
        Dim t As String = (If(texto, "")).Trim().ToUpperInvariant()
        Return t = "BAJA" OrElse t = "STOP" OrElse t = "CANCELAR SUSCRIPCION" OrElse t = "NO MOLESTAR" OrElse t = "DARME DE BAJA"
    End Function

    ''' <summary>
    ''' Detecta el "ALTA" para volver a recibir mensajes.
    ''' </summary>
    Private Function EsPalabraDeAlta(ByVal texto As String) As Boolean
        Dim t As String = (If(texto, "")).Trim().ToUpperInvariant()
        Return t = "ALTA" OrElse t = "SUSCRIBIR" OrElse t = "ACEPTO"
    End Function

    Private Function ValorTexto(ByVal datos As System.Text.Json.Nodes.JsonObject, ByVal clave As String) As String
        If datos Is Nothing OrElse Not datos.ContainsKey(clave) OrElse datos(clave) Is Nothing Then Return ""
        Return datos(clave).ToString()
    End Function

    Private Function ValorLong(ByVal datos As System.Text.Json.Nodes.JsonObject, ByVal clave As String) As Long
        Dim v As Long
        Return If(Long.TryParse(ValorTexto(datos, clave), v), v, 0L)
    End Function

End Module

Imports Npgsql
Imports System.Net.Http
Imports System.Text
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports System.Text.RegularExpressions

Partial Public Module FacturacionElectronicaPos

    ' ------------------------------------------------------------------
    '  NODO CARTA PORTE
    '  Si el documento NO esta ligado a un embarque, devuelve Nothing y el
    '  CFDI se crea como factura normal.
    '  Si esta ligado, el origen/destino se captura en el modulo Embarque;
    '  aqui solo se lee lo ya capturado.
    ' ------------------------------------------------------------------
    Private Function ObtenerNodoCartaPorte(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                           documentoId As Long, renglones As List(Of RenglonCfdiDTO),
                                           fechaDocumento As Date) As Object
        ' --- 1) ¿Hay embarque ligado? --------------------------------------------------
        Dim embarqueId As Integer?
        ' Only one linked shipment is used, so a document linked to several shipments gets the
        ' Carta Porte of just one of them.
        Using cmd As New NpgsqlCommand("SELECT embarque_id FROM log_embarques_documentos WHERE documento_id=@id LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
            embarqueId = Convert.ToInt32(o)
        End Using

        ' --- 2) El vehiculo y el chofer del embarque ------------------------------------
        Dim vehiculoId, choferId As Integer
        Using cmd As New NpgsqlCommand("SELECT vehiculo_id, chofer_id FROM log_embarques WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", embarqueId.Value)
            Using r = cmd.ExecuteReader()
                ' A link to a shipment row that does not exist also returns Nothing, and the
                ' document is stamped as a normal invoice. A missing vehicle or driver throws
                ' instead.
                If Not r.Read() Then Return Nothing
                vehiculoId = r.GetInt32(0) : choferId = r.GetInt32(1)
            End Using
        End Using
        Dim placa As String = "", configVehicular As String = "", permisoSctTipo As String = "", permisoSctNumero As String = "",
            aseguradora As String = "", polizaNum As String = "", anio As Integer = 0, pesoBruto As Decimal = 0
        ' COALESCE turns missing optional columns into '' or 0, which is what the
        ' IsNullOrWhiteSpace checks below test. An empty insurer or policy is not checked and is
        ' sent as empty text.
        Using cmd As New NpgsqlCommand("SELECT placa, COALESCE(anio,0), COALESCE(config_vehicular_clave,''), COALESCE(permiso_sct_tipo,''), COALESCE(permiso_sct_numero,''), COALESCE(aseguradora,''), COALESCE(numero_poliza,''), peso_bruto_vehicular FROM log_vehiculos WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", vehiculoId)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("El vehiculo del embarque no fue encontrado.")
                placa = r.GetString(0) : anio = r.GetInt32(1) : configVehicular = r.GetString(2) : permisoSctTipo = r.GetString(3)
                permisoSctNumero = r.GetString(4) : aseguradora = r.GetString(5) : polizaNum = r.GetString(6)
                pesoBruto = r.GetDecimal(7)
            End Using
        End Using
        ' --- Validar los datos que el SAT exige antes de enviar a Facturama: el error
        ' se muestra antes y no se gasta un timbre en una solicitud que sera rechazada.
        If String.IsNullOrWhiteSpace(configVehicular) Then
            Throw New InvalidOperationException("El vehiculo del embarque no tiene 'Config. vehicular' capturada (Logistica > Vehiculos) -- obligatorio para Carta Porte.")
        End If
        If String.IsNullOrWhiteSpace(permisoSctTipo) OrElse String.IsNullOrWhiteSpace(permisoSctNumero) Then
            Throw New InvalidOperationException("El vehiculo del embarque no tiene permiso SCT capturado (Logistica > Vehiculos) -- obligatorio para Carta Porte.")
        End If

        Dim nombreChofer As String = "", choferRfc As String = "", choferLicencia As String = "", choferTipoFigura As String = ""
        Using cmd As New NpgsqlCommand("SELECT nombre, COALESCE(rfc,''), COALESCE(licencia_numero,''), tipo_figura_clave FROM log_choferes WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", choferId)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("El chofer del embarque no fue encontrado.")
                nombreChofer = r.GetString(0) : choferRfc = r.GetString(1)
                choferLicencia = r.GetString(2) : choferTipoFigura = r.GetString(3)
            End Using
        End Using
        If String.IsNullOrWhiteSpace(choferRfc) Then
            Throw New InvalidOperationException("El chofer del embarque no tiene RFC capturado (Logistica > Choferes) -- el SAT rechaza el CFDI de inmediato sin esto (obligatorio desde Carta Porte 3.0).")
        End If

        ' --- 3) Ubicaciones (origen/destino capturados en el modulo Embarque) ----------
        Dim ubicaciones As New List(Of Object)
        Dim hayOrigen As Boolean = False, hayDestino As Boolean = False
        ' Sorting tipo_ubicacion DESC puts the 'ORIGEN' rows before the 'DESTINO' rows, and orden
        ' then keeps each group in capture order, so origins lead the Ubicaciones list.
        Using cmd As New NpgsqlCommand("SELECT tipo_ubicacion, orden, rfc, codigo_postal, distancia_recorrida " &
                                       "FROM log_embarques_ubicaciones WHERE embarque_id=@id ORDER BY tipo_ubicacion DESC, orden", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", embarqueId.Value)
            Using r = cmd.ExecuteReader()
                Do While r.Read()
                    Dim tipo = r.GetString(0), orden = r.GetInt32(1), rfcUbic = r.GetString(2), dom = r.GetString(3)
                    ' Any type other than 'ORIGEN' counts as a destination here and is labelled
                    ' "Destino" below.
                    If tipo = "ORIGEN" Then hayOrigen = True Else hayDestino = True
                    ' IDUbicacion: prefijo "OR" o "DE" segun el TipoUbicacion + 6 digitos (OR000001).
                    Dim idUbic As String = (If(tipo = "ORIGEN", "OR", "DE")) & orden.ToString("000000")
                    ' Every location carries the same date and time, the document date, with no
                    ' time zone offset.
                    Dim ubic As New Dictionary(Of String, Object) From {
                        {"TipoUbicacion", If(tipo = "ORIGEN", "Origen", "Destino")},
                        {"IDUbicacion", idUbic},
                        {"RFCRemitenteDestinatario", rfcUbic},
                        {"FechaHoraSalidaLlegada", fechaDocumento.ToString("yyyy-MM-ddTHH:mm:ss")},
                        {"Domicilio", New With {.Pais = "MEX", .CodigoPostal = dom}}
                    }
                    ' The key is added only when a distance was captured; otherwise
                    ' DistanciaRecorrida is absent from the JSON, not zero.
                    If Not r.IsDBNull(4) Then ubic("DistanciaRecorrida") = r.GetDecimal(4)
                    ubicaciones.Add(ubic)
                Loop
            End Using
        End Using
        ' Carta Porte exige al menos un Origen y un Destino: se valida aqui para que el
        ' usuario corrija el embarque antes de timbrar.
        If Not hayOrigen OrElse Not hayDestino Then
            Throw New InvalidOperationException("El embarque necesita al menos un Origen y un Destino capturados (Logistica > Embarque) para poder timbrar Carta Porte.")
        End If

        ' --- 4) Mercancias (los renglones ya capturados para el CFDI) --------
        Dim mercancias As New List(Of Object)

        ' --- En Carta Porte cada mercancia requiere clave SAT, clave de unidad SAT y peso;
        ' la clave generica "01010101" no se acepta. Se valida AQUI para que la falla
        ' aparezca como un mensaje claro ANTES de enviar a Facturama.
        Dim faltantes As New List(Of String)
        For Each a In renglones
            Dim incIds As New List(Of String)
            ' The generic key "01010101" is rejected even though it is not empty.
            If String.IsNullOrWhiteSpace(a.ClaveProdServSat) OrElse a.ClaveProdServSat = "01010101" Then incIds.Add("clave SAT")
            If String.IsNullOrWhiteSpace(a.ClaveUnidadSat) Then incIds.Add("clave de unidad SAT")
            ' The check is on the product, so a zero quantity fails as well as a missing weight.
            If a.PesoUnitarioKg * a.Cantidad <= 0 Then incIds.Add("peso en kg")
            If incIds.Count > 0 Then
                faltantes.Add($"{a.Descripcion} (falta {String.Join(", ", incIds)})")
            End If
        Next
        If faltantes.Count > 0 Then
            ' Only the first ten incomplete rows are named in the message.
            Throw New InvalidOperationException("No se puede timbrar la Carta Porte: hay mercancia sin los datos que exige el nodo BienesTransp." & vbCrLf &
                                                " - " & String.Join(vbCrLf & " - ", faltantes.Take(10)) & vbCrLf &
                                                vbCrLf & "Capturalos en Catalogos > Articulos (clave SAT, clave de unidad y peso).")
        End If

        For Each a In renglones
            ' El peso de cada renglon es el peso unitario por la cantidad
            Dim pesoRenglon = Math.Round(a.PesoUnitarioKg * a.Cantidad, 3)
            ' The boolean flag is sent as the text "Si" or "No".
            mercancias.Add(New With {
                .BienesTransp = a.ClaveProdServSat,
                .Cantidad = a.Cantidad,
                .ClaveUnidad = a.ClaveUnidadSat,
                .PesoEnKg = pesoRenglon,
                .MaterialPeligroso = If(a.MaterialPeligroso, "Si", "No")})
        Next
        ' Autotransporte: permiso SCT, identificacion vehicular y seguros del vehiculo.
        Return New Dictionary(Of String, Object) From {
            {"TranspInternac", "No"},
            {"Ubicaciones", ubicaciones},
            {"Mercancias", New With {
                .UnidadPeso = "KGM",
                .Mercancia = mercancias,
                .Autotransporte = New With {
                    .PermSCT = permisoSctTipo,
                    .NumPermisoSCT = permisoSctNumero,
                    .IdentificacionVehicular = New With {.ConfigVehicular = configVehicular, .PesoBrutoVehicular = pesoBruto, .PlacaVM = placa, .AnioModeloVM = anio},
                    .Seguros = New With {.AseguraRespCivil = aseguradora, .PolizaRespCivil = polizaNum}}}},
            {"FiguraTransporte", New List(Of Object) From {
                New With {.TipoFigura = choferTipoFigura, .RFCFigura = choferRfc, .NumLicencia = choferLicencia, .NombreFigura = nombreChofer}
            }}
        }
    End Function

    ' ------------------------------------------------------------------
    '  CONDICIONES DE PAGO PARA EL PDF (solo presentacion)
    '  "CRÉDITO A 30 DÍAS, VENCE 02/06/26" si el cliente tiene plazo de credito;
    '  "CRÉDITO" si no lo tiene. El vencimiento se lee del documento
    '  (d.fecha_vencimiento) con el plazo del cliente como respaldo. No toca el
    '  CFDI.
    ' ------------------------------------------------------------------
    Private Function CondicionesPagoCredito(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As String
        Try
            ' The due date stored on the document wins. Without it, the invoice date plus the
            ' client's term is used, for example day 3 plus 30 days.
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(c.plazo_credito_dias, 0), " &
                "       COALESCE(d.fecha_vencimiento, d.fecha::date + COALESCE(c.plazo_credito_dias, 0)) " &
                "  FROM ven_documentos d LEFT JOIN cat_clientes c ON c.id = d.cliente_id WHERE d.id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using r = cmd.ExecuteReader()
                    ' A missing document returns Nothing. A document without a client gets term 0
                    ' through the LEFT JOIN and shows plain "CRÉDITO".
                    If Not r.Read() Then Return Nothing
                    Dim plazo As Integer = Convert.ToInt32(r(0))
                    ' This covers both zero and negative terms.
                    If plazo <= 0 Then Return "CRÉDITO"
                    ' Fecha de la factura + plazo = fecha de vencimiento
                    Dim vence As Date = Convert.ToDateTime(r(1))
                    ' InvariantCulture keeps the date text independent of the machine's regional
                    ' settings. A one-day term reads "CRÉDITO A 1 DÍA".
                    Return "CRÉDITO A " & plazo & If(plazo = 1, " DÍA", " DÍAS") & ", VENCE " & vence.ToString(FormatoPos.FormatoFecha, System.Globalization.CultureInfo.InvariantCulture)
                End Using
            End Using
        Catch
            Return Nothing   ' el PDF solo muestra crédito; ante cualquier falla se omite
        End Try
    End Function

    ' ------------------------------------------------------------------
    '  Timbrado directo contra el API Web de Facturama
    ' ------------------------------------------------------------------
    Private Function EnviarAFacturama(cn As NpgsqlConnection, emisor As DatosEmisorDTO, payloadJson As String, Optional documentoId As Long = 0) As ResultadoTimbradoDTO
        ' CONTROL DE COSTOS: Facturama cobra por timbre, se autoriza antes de enviar.
        Dim autTbr = TimbresPos.Autorizar(emisor.Rfc, TimbresPos.EsProduccion(emisor.FacturamaModo), "FACTURA")
        ' This is checked before any HTTP call, so a denied request never reaches Facturama and
        ' records no consumption.
        If Not autTbr.Permitido Then Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = autTbr.Mensaje}

        Dim sePego As Boolean = False   ' hubo respuesta que registrar
        Try
            Using http As New HttpClient()
                ' Modo sandbox/produccion segun la configuracion del emisor
                http.BaseAddress = New Uri(ObtenerBaseUrl(emisor.FacturamaModo))

                ' Auth Basic con las credenciales del API Web (Configuracion de empresa) -- NO con el CSD
                Dim credenciales As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(emisor.FacturamaUsuario & ":" & emisor.FacturamaApiKey))
                http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", credenciales)

                Dim content = New StringContent(payloadJson, Encoding.UTF8, "application/json")

                ' The call blocks the calling thread until Facturama answers; the client is
                ' created and disposed on every call.
                Dim response = http.PostAsync("/api-lite/3/cfdis", content).GetAwaiter().GetResult()
                Dim body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                ' From here on, a later exception (bad JSON, download, PDF) skips the status-0
                ' record in the catch, so one call is never recorded as consumption twice.
                sePego = True                                           ' ya hubo respuesta
                ' The body is stored only for failed responses; a successful call records an empty
                ' detail.
                TimbresPos.RegistrarConsumo(emisor.EmpresaId, emisor.Rfc, "FACTURA",
                    TimbresPos.EsProduccion(emisor.FacturamaModo), CInt(response.StatusCode),
                    If(response.IsSuccessStatusCode, "", body), 0)

                If Not response.IsSuccessStatusCode Then
                    Return New ResultadoTimbradoDTO With {
                        .Exitoso = False,
                        .MensajeError = "Facturama rechazo el timbrado (" & CType(response.StatusCode, Integer) & "): " & body
                    }
                End If

                Dim facturamaId As String
                ' A success status with a body that is not JSON throws here and ends in the outer
                ' catch as a communication error, after the consumption was already recorded.
                Using doc = JsonDocument.Parse(body)
                    Dim raiz = doc.RootElement
                    Dim idEl As JsonElement
                    facturamaId = If(raiz.TryGetProperty("Id", idEl), idEl.GetString(), "")
                End Using

                If String.IsNullOrWhiteSpace(facturamaId) Then
                    Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = "Facturama devolvio un timbrado sin Id: " & body}
                End If

                ' Se descarga el XML timbrado y el PDF se dibuja localmente. Si el PDF
                ' falla, el timbrado no se pierde: solo se registra en la bitacora.
                Dim xmlTimbrado As String = ObtenerArchivoCfdi(http, "xml", facturamaId)
                Dim pdfBase64 As String = ""
                If Not String.IsNullOrWhiteSpace(xmlTimbrado) Then
                    Try
                        Using cnPdf = Conexion.ObtenerConexion()
                            cnPdf.Open()
                            Dim pdf As Byte()
                            Try
                                ' With documentoId 0 (the default) the document layout is skipped
                                ' and the system template (id 0) is drawn directly.
                                pdf = If(documentoId > 0, FormatoImpresoPos.PdfDeCfdi(cnPdf, xmlTimbrado, emisor.EmpresaId, documentoId), Nothing)
                            Catch
                                pdf = Nothing        ' layout del documento roto -> plantilla de sistema
                            End Try
                            ' If the system template also fails, the outer catch logs it and
                            ' pdfBase64 stays "", and the stamp result is still returned.
                            If pdf Is Nothing Then pdf = FormatoImpresoPos.PdfDeCfdi(cnPdf, xmlTimbrado, emisor.EmpresaId, 0)
                            pdfBase64 = Convert.ToBase64String(pdf)
                        End Using
                    Catch ex As Exception
                        ' Logging runs in its own Try so a log failure cannot discard a stamp that
                        ' already succeeded.
                        Try
                            Bitacora.RegistrarBitacora("CFDI_PDF_FALLO", "ven_documentos", CInt(documentoId),
                                                       "No se pudo dibujar el PDF del CFDI: " & ex.Message)
                        Catch
                        End Try
                    End Try
                End If

                Dim uuid As String = ""
                If Not String.IsNullOrWhiteSpace(xmlTimbrado) Then
                    ' The match stays inside the TimbreFiscalDigital tag because [^>]* cannot
                    ' cross a '>', and \b stops a longer attribute name that merely ends in UUID
                    ' from matching. The value must be in double quotes.
                    Dim mUuid As Match = Regex.Match(xmlTimbrado, "TimbreFiscalDigital[^>]*\bUUID=""([^""]+)""")
                    If mUuid.Success Then uuid = mUuid.Groups(1).Value
                End If
                If String.IsNullOrWhiteSpace(uuid) Then
                    ' Facturama has already issued the stamp at this point, so the stamp is
                    ' consumed even though the result reports failure. The Facturama Id in the
                    ' message links both sides. This is also reached when the XML download
                    ' returned "".
                    Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = "El CFDI se timbro (Facturama Id " & facturamaId & ") pero no se pudo extraer el UUID fiscal del XML."}
                End If

                Return New ResultadoTimbradoDTO With {
                    .Exitoso = True, .Uuid = uuid, .FacturamaId = facturamaId, .Xml = xmlTimbrado, .PdfBase64 = pdfBase64
                }
            End Using
        Catch ex As Exception
            ' Si no hubo respuesta (timeout/caida de red), se registra el intento
            ' con status 0 para poder conciliar.
            If Not sePego Then
                TimbresPos.RegistrarConsumo(emisor.EmpresaId, emisor.Rfc, "FACTURA",
                    TimbresPos.EsProduccion(emisor.FacturamaModo), 0, ex.Message, 0)
            End If
            Return New ResultadoTimbradoDTO With {.Exitoso = False, .MensajeError = "Error de comunicacion con Facturama: " & ex.Message}
        End Try
    End Function

    ' Descarga un archivo del CFDI: el XML se regresa decodificado, los demas
    ' formatos en Base64.
    Private Function ObtenerArchivoCfdi(http As HttpClient, formato As String, cfdiId As String) As String
        Dim response = http.GetAsync($"/api/Cfdi/{formato}/issuedLite/{cfdiId}").GetAwaiter().GetResult()
        ' A non-success status or a body without Content yields "", which the caller treats as no
        ' XML.
        If Not response.IsSuccessStatusCode Then Return ""
        Dim body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        Using doc = JsonDocument.Parse(body)
            Dim cEl As JsonElement
            If Not doc.RootElement.TryGetProperty("Content", cEl) Then Return ""
            Dim base64 = cEl.GetString()
            ' Only "xml" is decoded, as UTF-8. Invalid Base64 throws to the caller's catch.
            If formato = "xml" Then Return Encoding.UTF8.GetString(Convert.FromBase64String(base64))
            Return base64
        End Using
    End Function

    ' ------------------------------------------------------------------
    '  CONFIGURACION DEL CSD: se sube directo a Facturama
    ' ------------------------------------------------------------------
    ' El certificado y la llave deben venir ya en Base64 (binario crudo del .cer/.key)
    Public Function CargarCsdFacturama(empresaId As Integer, certificadoBase64 As String,
                                       llaveBase64 As String, contrasenaLlave As String) As ResultadoCsdDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            Dim rfc As String
            Using cmd As New NpgsqlCommand("SELECT rfc FROM tes_empresas WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim o = cmd.ExecuteScalar()
                rfc = If(o Is Nothing OrElse IsDBNull(o), "", o.ToString())
            End Using

            If String.IsNullOrWhiteSpace(rfc) Then
                Return New ResultadoCsdDTO With {.Exitoso = False, .MensajeError = "La empresa no tiene RFC capturado -- guarda el RFC antes de cargar el CSD."}
            End If

            Dim facturamaUsuario As String
            Dim facturamaApiKey As String
            Dim facturamaModo As String
            ' The Facturama credentials come from the single system row id=1, not from the company
            ' passed in; only the RFC is per company.
            Using cmd As New NpgsqlCommand("SELECT facturama_usuario, facturama_api_key, facturama_modo FROM sis_empresa_configuracion WHERE id=1", cn)
                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then
                        Return New ResultadoCsdDTO With {.Exitoso = False, .MensajeError = "No hay configuracion de sistema."}
                    End If
                    facturamaUsuario = If(r.IsDBNull(0), "", r.GetString(0))
                    facturamaApiKey = If(r.IsDBNull(1), "", r.GetString(1))
                    facturamaModo = If(r.IsDBNull(2), "", r.GetString(2))
                End Using
            End Using

            If String.IsNullOrWhiteSpace(facturamaUsuario) OrElse String.IsNullOrWhiteSpace(facturamaApiKey) Then
                Return New ResultadoCsdDTO With {.Exitoso = False, .MensajeError = "No hay credenciales de Facturama capturadas (Sistema > Configuracion de empresa)."}
            End If

            Try
                Using http As New HttpClient()
                    http.BaseAddress = New Uri(ObtenerBaseUrl(facturamaModo))

                    Dim credenciales As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(facturamaUsuario & ":" & facturamaApiKey))
                    http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", credenciales)

                    Dim body As New Dictionary(Of String, Object) From {
                        {"Rfc", rfc},
                        {"Certificate", certificadoBase64},
                        {"PrivateKey", llaveBase64},
                        {"PrivateKeyPassword", contrasenaLlave}
                    }
                    Dim content = New StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json")

                    Dim response = http.PostAsync("/api-lite/csds", content).GetAwaiter().GetResult()
                    Dim respuesta = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    If Not response.IsSuccessStatusCode Then
                        Return New ResultadoCsdDTO With {.Exitoso = False, .MensajeError = "Facturama rechazo el CSD (" & CType(response.StatusCode, Integer) & "): " & respuesta}
                    End If
                End Using
            Catch ex As Exception
                Return New ResultadoCsdDTO With {.Exitoso = False, .MensajeError = "Error de comunicacion con Facturama: " & ex.Message}
            End Try

            ' This is reached only after Facturama accepted the CSD. Every failure path above
            ' returns first, so the load date is never set for a rejected certificate.
            Using cmd As New NpgsqlCommand("UPDATE tes_empresas SET csd_cargado_fecha=NOW() WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.ExecuteNonQuery()
            End Using

            Return New ResultadoCsdDTO With {.Exitoso = True}
        End Using
    End Function

    ' ------------------------------------------------------------------
    '  Obtener PDF del CFDI (sirve al boton 'Imprimir' en Ventas/Cobranza).
    '  Se dibuja con la plantilla del documento (PdfDeCfdi); si falla y hay un
    '  PDF guardado, se regresa ese.
    '  Retorno: Nothing si el documento no existe o aun no tiene CFDI ni PDF
    '  guardado; lanza la excepcion si tiene XML pero no se pudo dibujar.
    ' ------------------------------------------------------------------
    Public Function ObtenerCfdiPdf(documentoId As Long) As Byte()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim pdf As Byte() = Nothing
            Dim xmlTimbrado As String = Nothing
            Dim empresaId As Integer = 0
            Dim pdfNuevo As Byte()
            Using cmd As New NpgsqlCommand(
                "SELECT d.cfdi_pdf, d.cfdi_xml, COALESCE(s.empresa_id, 1) " &
                "FROM ven_documentos d LEFT JOIN sis_sucursales s ON s.id = d.sucursal_id WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Return Nothing   ' documento inexistente
                    If Not r.IsDBNull(0) Then pdf = DirectCast(r(0), Byte())
                    If Not r.IsDBNull(1) Then xmlTimbrado = r.GetString(1)
                    empresaId = Convert.ToInt32(r(2))
                End Using
            End Using
            If String.IsNullOrWhiteSpace(xmlTimbrado) Then
                ' Sin CFDI: un PDF ya guardado se regresa tal cual; sin nada, Nothing.
                Return If(pdf IsNot Nothing AndAlso pdf.Length > 0, pdf, Nothing)
            End If

            ' Se dibuja siempre, no se regresa el PDF guardado: asi un cambio de tema o
            ' logo se refleja tambien en facturas anteriores.
            Try
                pdfNuevo = FormatoImpresoPos.PdfDeCfdi(cn, xmlTimbrado, empresaId, documentoId)
            Catch ex As Exception
                Try
                    Bitacora.RegistrarBitacora("CFDI_PDF_FALLO", "ven_documentos", CInt(documentoId),
                                               "No se pudo dibujar el PDF del CFDI: " & ex.Message)
                Catch
                End Try
                ' On a drawing failure a stored PDF is still returned, so printing keeps working
                ' with the older layout.
                If pdf IsNot Nothing AndAlso pdf.Length > 0 Then Return pdf
                ' Un documento CON XML timbrado que no se puede imprimir es un fallo, no un
                ' "sin timbrar": el llamador lo muestra como tal.
                Throw
            End Try
            If pdf Is Nothing OrElse pdf.Length = 0 Then
                ' Solo se guarda si el documento aun no tenia PDF.
                Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET cfdi_pdf=@pdf WHERE id=@id AND cfdi_pdf IS NULL", cn)
                    cmd.Parameters.AddWithValue("@pdf", pdfNuevo)
                    cmd.Parameters.AddWithValue("@id", documentoId)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Return pdfNuevo
        End Using
    End Function

    ' El XML TIMBRADO del documento con su UUID, folio y el RFC del receptor.
    ' Xml = Nothing si el documento aun no tiene CFDI (timbrar primero).
    Public Function ObtenerCfdiXml(documentoId As Long) As (Xml As String, Uuid As String, Folio As String, ClienteRfc As String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT d.cfdi_xml, COALESCE(d.cfdi_uuid,''), COALESCE(d.folio::text,''), COALESCE(c.rfc,'') " &
                "FROM ven_documentos d LEFT JOIN cat_clientes c ON c.id = d.cliente_id WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using r = cmd.ExecuteReader()
                    ' A missing document and a document without XML both give Xml = Nothing, with
                    ' empty strings in the other fields.
                    If Not r.Read() OrElse r.IsDBNull(0) Then Return (Nothing, "", "", "")
                    Return (r.GetString(0), r.GetString(1), r.GetString(2), r.GetString(3))
                End Using
            End Using
        End Using
    End Function

    ' ------------------------------------------------------------------
    '  AVISO "Facturas que no se timbraron"
    '  Cuenta las facturas del usuario de los ultimos 30 dias que quedaron sin
    '  timbrar y tienen registrado el motivo del error; las mas antiguas salen
    '  de la ventana por si solas.
    ' ------------------------------------------------------------------
    Public Function AvisoSinTimbrar(usuarioId As Integer) As AvisoSinTimbrarDTO
        Dim a As New AvisoSinTimbrarDTO()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Se filtra por USUARIO (no por sucursal): cada vendedor ve solo sus
            ' propias facturas pendientes.
            Using cmd As New NpgsqlCommand("
SELECT d.id, COALESCE(d.serie,'') || COALESCE(d.folio::text,''), COALESCE(c.nombre,'Publico en general'), d.cfdi_ultimo_error
  FROM ven_documentos d LEFT JOIN cat_clientes c ON c.id = d.cliente_id
 WHERE d.usuario_id = @u AND d.estatus <> 'CANCELADO' AND COALESCE(d.cfdi_uuid,'') = ''
   AND d.cfdi_ultimo_error IS NOT NULL AND d.fecha >= NOW() - INTERVAL '30 days'
 ORDER BY d.cfdi_error_fecha DESC", cn)
                ' The 30-day window is measured on the document date, not on the error date.
                ' Cancelled documents and documents that have a UUID never appear. The folio is
                ' serie plus folio with no separator: serie "A" and folio 125 give "A125".
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using r = cmd.ExecuteReader()
                    ' Every row is counted but only the first five are kept. Rows come newest
                    ' error first, so Documentos(0) is the latest failure.
                    While r.Read()
                        a.Cantidad += 1
                        If a.Documentos.Count < 5 Then
                            a.Documentos.Add(New AvisoSinTimbrarDocDTO With {
                                .DocumentoId = r.GetInt64(0), .Folio = r.GetString(1),
                                .Cliente = r.GetString(2), .Motivo = r.GetString(3)})
                        End If
                    End While
                End Using
            End Using
        End Using
        ' With zero pending invoices Mensaje is not set.
        If a.Cantidad = 1 Then
            Dim d = a.Documentos(0)
            a.Mensaje = "No se timbro la factura " & d.Folio & " de " & d.Cliente & ": " & d.Motivo &
                        " Avisa a quien factura para darle seguimiento."
        ElseIf a.Cantidad > 1 Then
            a.Mensaje = "No se timbraron " & a.Cantidad & " de tus facturas (" &
                        String.Join(", ", a.Documentos.Select(Function(x) x.Folio)) &
                        If(a.Cantidad > a.Documentos.Count, "...", "") &
                        "). Ultimo motivo: " & a.Documentos(0).Motivo &
                        " Revisalas en Fiscal > Panel de facturas."
        End If
        Return a
    End Function

End Module

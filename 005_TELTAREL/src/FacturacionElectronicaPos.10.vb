' Gives the carta porte web interface the company issuer, stamping and cancellation through
' Facturama, and supplies CFDI helpers: SQL fragments over the five per-line tax slots, the names
' of those slots, the issuer node and withholding rules. Each public entry opens its own Npgsql
' connection and reads the issuer with ObtenerDatosEmisor by empresaId. When Facturama is called,
' CompletarCredencialesFacturama runs on that issuer first. RetencionDeCaptura builds
' RenglonCfdiDTO lines from captured amounts and passes them to AplicarReglasRetencion, which
' fills each line's Retenciones list and returns the total withheld.
Imports System.Data.Common
Imports Npgsql

Partial Public Module FacturacionElectronicaPos

    ''' <summary>
    ''' Datos del emisor que pide la interfaz web de la carta porte
    ''' (RFC, nombre, regimen fiscal, domicilio fiscal completo),
    ''' mas un ultimo valor que en el POS no se usa (se mantiene en cero).
    ''' </summary>
    ''' <remarks>Fachada para el modulo de carta porte: no duplica la
    ''' consulta del emisor, reutiliza ObtenerDatosEmisor.</remarks>
    Friend Function EmisorCartaPorte(empresaId As Integer, Optional emisorId As Integer = 0) _
        As (Rfc As String, Nombre As String, RegimenFiscal As String, CodigoPostal As String,
            Direccion As String, Ciudad As String, Estado As String, Aux As Integer)
        ' The issuer is looked up only by empresaId, on a connection opened here and disposed at
        ' End Using, with no transaction.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim emisor As DatosEmisorDTO = ObtenerDatosEmisor(cn, Nothing, empresaId)
            ' Only the RFC is normalized: Nothing becomes empty, then it is trimmed and
            ' upper-cased. The other fields go through as read, and the last item is the constant
            ' 0.
            Return ((If(emisor.Rfc, "").Trim().ToUpperInvariant(), emisor.Nombre, emisor.RegimenFiscal,
                     emisor.CodigoPostal, emisor.Direccion, emisor.Ciudad, emisor.Estado, 0))
        End Using
    End Function

    ''' <summary>La carta porte se timbra con la serie y folio genericos
    ''' de la empresa: por eso nunca hay serie de carta porte.</summary>
    Friend Function SerieCartaPorteEmisor(emisorId As Integer) As String
        Return ""
    End Function

    ''' <summary>Timbra un JSON de carta porte armado por la interfaz web
    ''' contra el emisor de la empresa (Facturama).</summary>
    Friend Function TimbrarJsonCartaPorte(empresaId As Integer, payloadJson As String, Optional emisorId As Integer = 0) _
        As ResultadoTimbradoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim emisor As DatosEmisorDTO = ObtenerDatosEmisor(cn, Nothing, empresaId)
            ' Credentials are filled on the same emisor object before sending, because the send
            ' uses that object to reach Facturama.
            CompletarCredencialesFacturama(cn, Nothing, emisor)
            Return EnviarAFacturama(cn, emisor, payloadJson, 0L)
        End Using
    End Function

    ''' <summary>Cancela un CFDI con carta porte ya timbrado contra
    ''' Facturama. Si la carta porte se timbro con un RFC y la empresa hoy
    ''' factura con otro RFC, el caso se rechaza desde aqui (se cancela
    ''' desde el portal del SAT).</summary>
    Friend Function CancelarCfdiCartaPorte(
        empresaId As Integer,
        emisorId As Integer,
        emisorRfc As String,
        facturamaId As String,
        motivo As String,
        uuidSustitucion As String) As ResultadoTimbradoDTO

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim emisor As DatosEmisorDTO = ObtenerDatosEmisor(cn, Nothing, empresaId)
            ' The RFC check runs before credentials are loaded, so a mismatch returns without any
            ' request. Both sides are trimmed and compared without case, so " abc010101xyz"
            ' matches "ABC010101XYZ". A blank emisorRfc skips the check entirely.
            If Not String.IsNullOrWhiteSpace(emisorRfc) Then
                If Not String.Equals((If(emisor.Rfc, "").Trim()), emisorRfc.Trim(),
                                     StringComparison.OrdinalIgnoreCase) Then
                    Return New ResultadoTimbradoDTO With {.Exitoso = False,
                        .MensajeError = $"La carta porte se timbro con el RFC {emisorRfc} y la empresa " &
                                        $"hoy es {emisor.Rfc}: cancelala desde el portal del SAT."}
                End If
            End If
            CompletarCredencialesFacturama(cn, Nothing, emisor)
            Return EnviarCancelacionAFacturama(emisor, facturamaId, motivo, uuidSustitucion)
        End Using
    End Function

    ''' <summary>DELETE en la API lite de Facturama con ?motive= y, si se
    ''' sustituye, uuidReplacement. Si el estado devuelto sigue siendo
    ''' "active", el CFDI no se cancelo (tiene documentos relacionados).</summary>
    Private Function EnviarCancelacionAFacturama(
        emisor As DatosEmisorDTO,
        facturamaId As String,
        motivo As String,
        uuidSustitucion As String) As ResultadoTimbradoDTO
        Try
            ' A new client is created for each cancellation and disposed when the Using block
            ' ends.
            Using client As New System.Net.Http.HttpClient()
                client.BaseAddress = New Uri(ObtenerBaseUrl(emisor.FacturamaModo))
                ' Basic authentication uses the Base64 of the UTF-8 bytes of "usuario:apikey".
                Dim credencial As String = Convert.ToBase64String(
                    Text.Encoding.UTF8.GetBytes(emisor.FacturamaUsuario & ":" & emisor.FacturamaApiKey))
                client.DefaultRequestHeaders.Authorization =
                    New Net.Http.Headers.AuthenticationHeaderValue("Basic", credencial)

                ' The Facturama id is escaped as a path segment. The uuidReplacement parameter is
                ' appended only when a substitute UUID is given.
                Dim ruta As String = "/api-lite/cfdis/" & Uri.EscapeDataString(facturamaId) &
                                     "?motive=" & motivo
                If Not String.IsNullOrWhiteSpace(uuidSustitucion) Then
                    ruta &= "&uuidReplacement=" & Uri.EscapeDataString(uuidSustitucion)
                End If

                Dim request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Delete, ruta)
                ' These calls block synchronously on the async API. Any exception they raise, such
                ' as a network failure, falls into the Catch below and comes back as a failed
                ' result.
                Dim response = client.SendAsync(request).GetAwaiter().GetResult()
                Dim responseText As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                ' A non-2xx reply becomes a failure that carries the numeric status code and the
                ' raw body.
                If Not response.IsSuccessStatusCode Then
                    Return New ResultadoTimbradoDTO With {.Exitoso = False,
                        .MensajeError = $"Facturama rechazo la cancelacion ({CInt(response.StatusCode)}): {responseText}"}
                End If

                Using doc As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(responseText)
                    Dim root = doc.RootElement
                    Dim statusProp As System.Text.Json.JsonElement
                    ' A missing Status property reads as "", which is not "active", so the call
                    ' counts as a success. On success the status text is returned in MensajeError,
                    ' and the caller can read it there.
                    Dim status As String = If(root.TryGetProperty("Status", statusProp), statusProp.GetString(), "")
                    If status = "active" Then
                        Return New ResultadoTimbradoDTO With {.Exitoso = False,
                            .MensajeError = "Facturama no pudo cancelar el CFDI (tiene documentos relacionados)."}
                    End If
                    Return New ResultadoTimbradoDTO With {.Exitoso = True,
                        .FacturamaId = facturamaId, .MensajeError = status}
                End Using
            End Using
        Catch ex As Exception
            ' Every exception in the block lands here, including a JSON parse failure on a body
            ' that is not JSON.
            Return New ResultadoTimbradoDTO With {.Exitoso = False,
                .MensajeError = "Error de comunicacion con Facturama: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' True for any tax type other than IVA and RETENCION (compared without case) whose factor is
    ''' not Exento. An empty or Nothing tipo gives False, and a Nothing tipoFactor counts as not
    ''' exempt.
    ''' </summary>
    Private Function EsOtroTrasladado(tipo As String, tipoFactor As String) As Boolean
        If String.IsNullOrEmpty(tipo) Then Return False
        If String.Equals(tipo, "IVA", StringComparison.OrdinalIgnoreCase) Then Return False
        If String.Equals(tipo, "RETENCION", StringComparison.OrdinalIgnoreCase) Then Return False
        Return Not String.Equals(tipoFactor, "Exento", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Emits five LEFT JOINs aliased k1..k5 so rows with empty slots are kept. Slot 1 reads the
    ''' column impuesto_id and slots 2 to 5 read impuesto2_id..impuesto5_id. For alias "r" it starts
    ''' " LEFT JOIN cat_impuestos k1 ON k1.id = r.impuesto_id". SqlOtrosTrasladadosRenglon depends
    ''' on these aliases.
    ''' </summary>
    Private Function SqlJoinsImpuestosRenglon(aliasRenglon As String) As String
        Dim sb As New Text.StringBuilder()
        For i As Integer = 1 To 5
            sb.Append($" LEFT JOIN cat_impuestos k{i} ON k{i}.id = {aliasRenglon}.impuesto{If(i = 1, "", i.ToString())}_id")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds a parenthesized sum of the five slot amounts whose joined tax is neither IVA nor
    ''' RETENCION and whose factor is not Exento. A NULL tipo_factor is read as 'Tasa' and a NULL
    ''' amount as 0. An unjoined slot has a NULL tipo, so the NOT IN test is not true and the slot
    ''' adds 0.
    ''' </summary>
    Private Function SqlOtrosTrasladadosRenglon(aliasRenglon As String) As String
        Dim partes As New List(Of String)
        For i As Integer = 1 To 5
            partes.Add($"CASE WHEN k{i}.tipo NOT IN ('IVA','RETENCION') AND COALESCE(k{i}.tipo_factor,'Tasa') <> 'Exento' THEN COALESCE({aliasRenglon}.impuesto{If(i = 1, "", i.ToString())}_importe,0) ELSE 0 END")
        Next
        Return "(" & String.Join(" + ", partes) & ")"
    End Function

    ''' <summary>
    ''' Returns five names, defaulting to IMPUESTO1..IMPUESTO5. Only rows with slot 1 to 5 and a
    ''' non-empty nombre override a default, so a row with slot 7 is ignored. If a slot repeats, the
    ''' last row read wins.
    ''' </summary>
    Private Function ObtenerNombresCasillasImpuesto(cn As NpgsqlConnection, tx As NpgsqlTransaction, empresaId As Integer) As String()
        Dim nombres(4) As String
        For i = 0 To 4
            nombres(i) = $"IMPUESTO{i + 1}"
        Next
        Using cmd As New NpgsqlCommand("SELECT slot, nombre FROM tes_empresas_impuestos WHERE empresa_id=@e", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim slot As Integer = dr.GetInt32(0)
                    If slot >= 1 AndAlso slot <= 5 AndAlso Not dr.IsDBNull(1) AndAlso dr.GetString(1) <> "" Then
                        nombres(slot - 1) = dr.GetString(1)
                    End If
                End While
            End Using
        End Using
        Return nombres
    End Function


    ''' <summary>
    ''' Rfc and Nombre must not be Nothing, because both are upper-cased directly.
    ''' </summary>
    Private Function IssuerFacturama(emisor As DatosEmisorDTO) As Dictionary(Of String, Object)
        Dim issuer As New Dictionary(Of String, Object) From {
            {"FiscalRegime", emisor.RegimenFiscal},
            {"Rfc", emisor.Rfc.ToUpperInvariant()},
            {"Name", emisor.Nombre.ToUpperInvariant()}
        }
        Dim calle = (If(emisor.Direccion, "")).Trim()
        ' The Address node is added only when the street is non-blank. The street is cut to 100
        ' characters, so a 130-character street keeps its first 100. Municipality, State and
        ' ZipCode are added only when non-blank, and the country is fixed to MEX.
        If calle <> "" Then
            Dim addr As New Dictionary(Of String, Object) From {
                {"Street", calle.Substring(0, Math.Min(100, calle.Length))},
                {"Country", "MEX"}
            }
            If Not String.IsNullOrWhiteSpace(emisor.Ciudad) Then addr("Municipality") = emisor.Ciudad.Trim()
            If Not String.IsNullOrWhiteSpace(emisor.Estado) Then addr("State") = emisor.Estado.Trim()
            If Not String.IsNullOrWhiteSpace(emisor.CodigoPostal) Then addr("ZipCode") = emisor.CodigoPostal.Trim()
            issuer("Address") = addr
        End If
        Return issuer
    End Function

    Private Function AplicarReglasRetencion(
        cn As NpgsqlConnection, tx As NpgsqlTransaction,
        renglones As List(Of RenglonCfdiDTO), cfdiType As String,
        clienteRfc As String, clienteRegimen As String,
        esFacturaGlobal As Boolean, esPublico As Boolean) As Decimal
        If esPublico Then Return 0
        If cfdiType <> "I" AndAlso cfdiType <> "E" Then Return 0

        ' to_regclass yields NULL when the table does not exist, so a database without
        ' fis_reglas_retencion returns 0 instead of failing the query.
        Using chk As New NpgsqlCommand("SELECT to_regclass('fis_reglas_retencion') IS NOT NULL", cn, tx)
            If Not CBool(chk.ExecuteScalar()) Then Return 0
        End Using
        Dim reglas = RetencionesPos.LeerReglas(cn, tx).Where(Function(x) x.Activo).ToList()
        If reglas.Count = 0 Then Return 0

        Dim totalRet As Decimal = 0
        For Each rg In renglones
            ' Retenciones is cleared first, so calling this twice on the same lines does not
            ' double the entries. Only lines with ObjetoImpuesto "02" can carry withholdings.
            rg.Retenciones.Clear()
            If rg.ObjetoImpuesto <> "02" Then Continue For
            ' Item4 holds the tax type and Item5 the factor. ivaR sums the non-exempt IVA amounts,
            ' each rounded to cents, and tasaIva takes the highest of their rates.
            Dim tivaImps = rg.Impuestos.Where(Function(i) String.Equals(i.Item4, "IVA", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(i.Item5, "Exento", StringComparison.OrdinalIgnoreCase)).ToList()
            Dim ivaR As Decimal = tivaImps.Sum(Function(i) Math.Round(i.Item3, 2, MidpointRounding.AwayFromZero))
            Dim tasaIva As Decimal = If(tivaImps.Count > 0, tivaImps.Max(Function(i) i.Item2), 0D)
            Dim res = RetencionesPos.EvaluarConReglas(reglas, New RetencionesPos.ConsultaRetencionDTO With {
                .Operacion = "VENTA", .RfcRetenedor = clienteRfc, .RfcContraparte = clienteRfc, .RegimenContraparte = clienteRegimen,
                .ClaveSat = rg.ClaveProdServSat, .Importe = rg.Subtotal, .Iva = ivaR})
            For Each rt In res.Retenciones
                Dim esIva = String.Equals(rt.Impuesto, "IVA", StringComparison.OrdinalIgnoreCase)
                ' When a rule's base is IVA, its rate is scaled by the IVA rate and rounded to 6
                ' decimals. For example, 0.16 × 0.666667 gives 0.106667. IVA withholdings use
                ' BaseIva as the base and all others use Subtotal, so a BaseIva of 1000 at
                ' 0.106667 withholds 106.67.
                Dim tasa = If(String.Equals(rt.Base, "IVA", StringComparison.OrdinalIgnoreCase),
                            Math.Round(tasaIva * rt.Tasa, 6, MidpointRounding.AwayFromZero), rt.Tasa)
                Dim baseR = Math.Round(If(esIva, rg.BaseIva, rg.Subtotal), 2, MidpointRounding.AwayFromZero)
                ' A zero or negative rate or base adds nothing, so credit amounts below zero never
                ' produce a withholding.
                If tasa <= 0 OrElse baseR <= 0 Then Continue For
                Dim impR = Math.Round(baseR * tasa, 2, MidpointRounding.AwayFromZero)
                rg.Retenciones.Add((rt.Impuesto.ToUpperInvariant(), tasa, baseR, impR, rt.Codigo))
                totalRet += impR
            Next
        Next
        ' These checks run after the lines are filled. A thrown exception leaves Retenciones
        ' populated on the caller's list.
        If totalRet > 0 AndAlso esFacturaGlobal Then
            Throw New InvalidOperationException($"Una regla de retencion prendida aplica a esta factura de tickets ({totalRet:N2}), y la retencion en facturas de varios tickets todavia no esta soportada. Facturala desde su documento.")
        End If
        If totalRet > 0 AndAlso cfdiType = "E" Then
            Throw New InvalidOperationException($"Esta nota de credito llevaria retencion ({totalRet:N2}) y la nota de credito con retencion todavia no esta soportada: avisa a soporte antes de timbrarla.")
        End If
        Return totalRet
    End Function

    Public Function RetencionDeCaptura(req As RetencionCapturaRequestDTO) As RetencionCapturaDTO
        Dim resultado As New RetencionCapturaDTO()
        ' With no request or no lines, only Motivo is set and no query runs.
        If req Is Nothing OrElse req.Renglones Is Nothing OrElse req.Renglones.Count = 0 Then
            resultado.Motivo = "Sin renglones."
            Return resultado
        End If

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Without a client, the generic RFC and regime 616 are used. An id that is not found
            ' throws instead of falling back to these defaults.
            Dim rfcReceptor = "XAXX010101000"
            Dim regimenReceptor = "616"
            If req.ClienteId.HasValue AndAlso req.ClienteId.Value > 0 Then
                Using cmdCli As New NpgsqlCommand("SELECT COALESCE(rfc,''), COALESCE(regimen_fiscal,'') FROM cat_clientes WHERE id=@c", cn)
                    cmdCli.Parameters.AddWithValue("@c", req.ClienteId.Value)
                    Using dr = cmdCli.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException($"Cliente {req.ClienteId.Value} no encontrado.")
                        rfcReceptor = dr.GetString(0).Trim()
                        regimenReceptor = dr.GetString(1).Trim()
                    End Using
                End Using
            End If
            ' An empty or generic RFC is passed as esPublico, so AplicarReglasRetencion returns 0
            ' for it right away.
            Dim esGenerico = rfcReceptor = "" OrElse String.Equals(rfcReceptor, "XAXX010101000", System.StringComparison.OrdinalIgnoreCase)

            Dim renglones As New List(Of RenglonCfdiDTO)()
            For Each r In req.Renglones
                ' A missing article, or one with an empty key, keeps clave 01010101. A missing
                ' article also leaves objImp empty.
                Dim clave = "01010101"
                Dim objImp = ""
                Using cmd As New NpgsqlCommand("SELECT COALESCE(clave_prod_serv_sat,''), COALESCE(objeto_impuesto,'') FROM cat_articulos WHERE id=@a", cn)
                    cmd.Parameters.AddWithValue("@a", r.ArticuloId)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then
                            If dr.GetString(0) <> "" Then clave = dr.GetString(0)
                            objImp = dr.GetString(1)
                        End If
                    End Using
                End Using
                Dim rg As New RenglonCfdiDTO With {
                    .ClaveProdServSat = clave,
                    .Subtotal = r.Importe,
                    .Total = r.Importe + r.Iva + r.Ieps,
                    .ObjetoImpuesto = objImp
                }
                ' The IVA base includes IEPS. For example, importe 100, IEPS 8 and IVA 17.28 give
                ' a base of 108 and a rate of |17.28/108| = 0.16. IEPS is added with rate 0
                ' because only its amount is captured.
                Dim baseImp As Decimal = r.Importe + r.Ieps
                If r.Iva <> 0 AndAlso baseImp <> 0 Then
                    rg.Impuestos.Add(("IVA", Math.Round(Math.Abs(r.Iva / baseImp), 6), CDec(r.Iva), "IVA", "Tasa"))
                End If
                If r.Ieps <> 0 Then
                    rg.Impuestos.Add(("IEPS", 0D, CDec(r.Ieps), "IEPS", "Tasa"))
                End If
                rg.BaseIva = baseImp
                ' Stored objects "03" and "04" are kept. Any other value becomes "02" when the
                ' line has a tax, or FormaEfectivoSat otherwise.
                If objImp <> "03" AndAlso objImp <> "04" Then
                    rg.ObjetoImpuesto = If(rg.Impuestos.Count > 0, "02", FormaEfectivoSat)
                End If
                renglones.Add(rg)
            Next

            ' The preview always evaluates as type "I" and never as a global invoice, so neither
            ' exception in AplicarReglasRetencion can be raised here.
            resultado.Total = AplicarReglasRetencion(cn, Nothing, renglones, "I", rfcReceptor, regimenReceptor, False, esGenerico)

            For Each rg In renglones
                For Each rt In rg.Retenciones
                    ' Each detail line shows the rate as a percentage with up to four decimals.
                    ' For example, 0.106667 appears as "10.6667%", followed by the rule code, the
                    ' base and the amount, formatted with the current culture.
                    resultado.Detalle.Add($"{rt.Item1} {rt.Item2 * 100D:0.####}% ({rt.Item5}) sobre {rt.Item3:N2} = {rt.Item4:N2}")
                Next
            Next
            ' A zero total is explained in this order: a generic receiver, then a receiver that
            ' TipoPersona does not classify as MORAL, then no active rule matching the concepts.
            If resultado.Total = 0D Then
                resultado.Motivo = If(esGenerico, "Publico en general: no se retiene.",
                                      If(RetencionesPos.TipoPersona(rfcReceptor) <> "MORAL", "El cliente no es persona moral: no retiene.",
                                         "Ninguna regla de retencion prendida aplica a estos conceptos."))
            End If
        End Using
        Return resultado
    End Function

End Module

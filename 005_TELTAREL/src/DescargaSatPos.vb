' Client for the SAT bulk CFDI download web services, built around an e.firma certificate and its
' encrypted private key. Every public operation opens the signature with AbrirFirma, reads the RFC
' from the certificate, signs an XML request and posts it with Llamar. SolicitarDescarga,
' VerificarSolicitud and DescargarPaquete each call ObtenerToken first, so every call
' authenticates again and opens the firma twice. The intended order is to request, then poll
' verification with the returned IdSolicitud until it finishes, then download each IdsPaquetes
' entry.
Imports System.Net.Http
Imports System.Numerics
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml

Public Module DescargaSatPos

    '==== DTOs =========================================================
    Public Class FirmaDTO
        ''' <summary>
        ''' DER bytes of the certificate, loaded directly by the X509Certificate2 constructor.
        ''' </summary>
        Public Property Cer As Byte()
        ''' <summary>
        ''' Encrypted PKCS#8 private key bytes, decrypted with Contrasena encoded as UTF-8.
        ''' </summary>
        Public Property Key As Byte()
        Public Property Contrasena As String
    End Class

    Public Class SolicitudDTO
        Public Property IdSolicitud As String = ""
        Public Property CodEstatus As String = ""
        Public Property Mensaje As String = ""
        Public ReadOnly Property Aceptada As Boolean
            Get
                ' Acceptance is judged only by a non-blank IdSolicitud, so a response with an
                ' error CodEstatus but no id is reported as not accepted.
                Return Not String.IsNullOrWhiteSpace(IdSolicitud)
            End Get
        End Property
    End Class

    Public Class VerificacionDTO
        Public Property CodEstatus As String = ""
        Public Property EstadoSolicitud As String = ""
        Public Property CodigoEstadoSolicitud As String = ""
        Public Property NumeroCFDIs As String = ""
        Public Property Mensaje As String = ""
        Public Property Paquetes As New List(Of String)
        Public ReadOnly Property Terminada As Boolean
            Get
                ' Only the exact text "3" counts as finished; values are compared as strings, so "
                ' 3" or an empty value is neither finished nor in progress.
                Return EstadoSolicitud = "3"
            End Get
        End Property
        Public ReadOnly Property EnProceso As Boolean
            Get
                ' "1" and "2" are treated as still running; any other value, including empty,
                ' makes both Terminada and EnProceso false.
                Return EstadoSolicitud = "1" OrElse EstadoSolicitud = "2"
            End Get
        End Property
    End Class

    Public Class PaqueteDTO
        Public Property IdPaquete As String = ""
        Public Property CodEstatus As String = ""
        Public Property Mensaje As String = ""
        Public Property Contenido As Byte()
    End Class

    '==== Constantes ===================================================
    Public ReadOnly UrlAutenticacion As String =
        If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "https://cfdidescargamasivasolicitud.clouda.sat.gob.mx") & "/Autenticacion/Autenticacion.svc"
    ''' <summary>
    ''' When TELTAREL_SAT_URL is set, all four services share that one base, including the download
    ''' service whose default host differs from the other three.
    ''' </summary>
    Public ReadOnly UrlSolicitud As String =
        If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "https://cfdidescargamasivasolicitud.clouda.sat.gob.mx") & "/SolicitaDescargaService.svc"
    Public ReadOnly UrlVerificacion As String =
        If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "https://cfdidescargamasivasolicitud.clouda.sat.gob.mx") & "/VerificaSolicitudDescargaService.svc"
    Public ReadOnly UrlDescarga As String =
        If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "https://cfdidescargamasiva.clouda.sat.gob.mx") & "/DescargaMasivaService.svc"
    Public Const NsDescarga As String = "http://DescargaMasivaTerceros.sat.gob.mx"


    ''' <summary>
    ''' The returned certificate carries the private key and is owned by the caller; every caller
    ''' here disposes it with Using.
    ''' </summary>
    Public Function AbrirFirma(f As FirmaDTO) As X509Certificate2
        Using csd = New X509Certificate2(f.Cer), llave = RSA.Create()
        Try
            ' A null password is sent as an empty string, so a missing password fails like a wrong
            ' one and lands in the catch below.
            Net48Compat.ImportEncryptedPkcs8PrivateKey(llave, Encoding.UTF8.GetBytes(If(f.Contrasena, "")), f.Key)
        Catch ex As CryptographicException
            Throw New InvalidOperationException(
                "No se pudo abrir la llave de la e.firma. Casi siempre es la contrasena; " &
            "revisa tambien que el archivo sea el .key de la FIEL y no el del CSD.", ex)
        End Try
        Return csd.CopyWithPrivateKey(llave)
        End Using
    End Function

    ' Busca en ASN.1 el valor del atributo 2.5.4.45 dentro de la parte Subject
    ' leida en crudo. Esquiva la forma en que .NET mapea los OID desconocidos.
    Private Function ValorSubjectPorOid(cert As X509Certificate2,
                                        oid As String) As String
        Try
            Dim dn = cert.SubjectName.RawData
            ' Scans the raw DER bytes of the subject for the encoded OID header; the upper bound
            ' keeps the reads of the tag and length bytes that follow inside the array.
            For i As Integer = 0 To dn.Length - 9
                ' secuencia: 06 03 55 04 2D  (OID 2.5.4.45 codificado)
                If dn(i) = &H6 AndAlso dn(i + 1) = &H3 AndAlso
               dn(i + 2) = &H55 AndAlso dn(i + 3) = &H4 AndAlso dn(i + 4) = &H2D Then
                    ' ASN.1 tag 0x1E is BMPString, which is decoded as UTF-16 big-endian below;
                    ' every other tag is read as UTF-8.
                    Dim tipo As Byte = dn(i + 5)           ' 13 = PrintableString
                    Dim lon As Integer = dn(i + 6)
                    Dim ini As Integer = i + 7
                    ' In long form the low seven bits give how many length octets follow, for
                    ' example 0x81 0x0D means one octet and a length of 13.
                    If lon >= &H80 Then      ' longitud en forma larga
                        Dim octetosLong = lon And &H7F
                        lon = 0
                        For k As Integer = 0 To octetosLong - 1
                            lon = lon * 256 + dn(ini + k)
                        Next
                        ini += octetosLong
                    End If
                    ' A declared length that runs past the end of the buffer is skipped, and the
                    ' scan continues looking for a later match.
                    If ini + lon <= dn.Length Then
                        Dim crudo = If(tipo = &H1E,
                                   Encoding.BigEndianUnicode.GetString(dn, ini, lon),
                                   Encoding.UTF8.GetString(dn, ini, lon))
                        ' A veces trae basura tipo "AAA010101AAA / UUID"
                        Dim partes = crudo.Trim().Split("/"c)(0).Trim()
                        ' Only 12 or 13 characters pass, the two RFC lengths; anything else keeps
                        ' scanning instead of returning.
                        If partes.Length >= 12 AndAlso partes.Length <= 13 Then
                            Return partes.ToUpperInvariant()
                        End If
                    End If
                End If
            Next
        Catch
        End Try
        ' Reached when nothing matched or any exception was swallowed, so callers test for an
        ' empty string rather than catching.
        Return ""
    End Function

    ' RFC de un certificado de la e.firma. El SAT usa el campo "x500UniqueIdentifier".
    Public Function RfcDeLaFirma(cert As X509Certificate2) As String
        ' El SAT deja el RFC en el OID 2.5.4.45: prueba primero por ahi.
        Dim rfc = ValorSubjectPorOid(cert, "2.5.4.45")
        ' An empty result from the raw scan falls through to parsing the textual subject.
        If rfc <> "" Then Return rfc
        ' Si no, busca por nombre de atributo (lo entiende cuando viene nombrado).
        Dim nombres = {"OID.2.5.4.45=", "2.5.4.45=", "X500UNIQUEIDENTIFIER=", "SERIALNUMBER="}
        ' The outer loop is over prefixes, so a match on an OID name anywhere in the subject wins
        ' over SERIALNUMBER even if SERIALNUMBER appears earlier.
        For Each nombre In nombres
            ' Splitting on commas assumes no value contains a comma; quotes are stripped
            ' afterwards.
            For Each parte In cert.Subject.Split(","c)
                Dim p = parte.Trim()
                If p.StartsWith(nombre, StringComparison.OrdinalIgnoreCase) Then
                    Dim valor = p.Substring(nombre.Length).Trim().Trim(""""c)
                    ' En SERIALNUMBER puede venir "RFC / CURP"; dejamos el RFC.
                    Dim soloRfc = valor.Split("/"c)(0).Trim()
                    If soloRfc.Length >= 12 AndAlso soloRfc.Length <= 13 Then
                        Return soloRfc.ToUpperInvariant()
                    End If
                End If
            Next
        Next
        Return ""
    End Function

    '==== Autenticacion =================================================

    Public Function ObtenerToken(f As FirmaDTO) As String
        Using csd As X509Certificate2 = AbrirFirma(f)
            Dim ahora = DateTime.UtcNow
            ' The timestamp is valid for five minutes from now in UTC, and both times use the same
            ' millisecond Z format.
            Dim vence = ahora.AddMinutes(5)
            Dim formato = "yyyy-MM-ddTHH:mm:ss.fffZ"

            Dim solicitud = "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" " &
            "xmlns:u=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"">" &
            "<s:Header><o:Security s:mustUnderstand=""1"" " &
            "xmlns:o=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"">" &
            "<u:Timestamp u:Id=""_0"">" &
                "<u:Created>" & ahora.ToString(formato) & "</u:Created>" &
                "<u:Expires>" & vence.ToString(formato) & "</u:Expires>" &
            "</u:Timestamp>" &
            "<o:BinarySecurityToken u:Id=""uuid-" & Guid.NewGuid().ToString() & "-1"" " &
               "ValueType=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3"" " &
               "EncodingType=""http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary"">" &
            Convert.ToBase64String(csd.RawData) & "</o:BinarySecurityToken>" &
            "</o:Security></s:Header>" &
            "<s:Body><Autentica xmlns=""http://DescargaMasivaTerceros.gob.mx""/></s:Body>" &
            "</s:Envelope>"

            ' PreserveWhitespace keeps the text exactly as built, so the signed bytes match what
            ' is sent.
            Dim xmlSol = New XmlDocument() With {.PreserveWhitespace = True}
            xmlSol.LoadXml(solicitud)

            ' Only the Timestamp with Id _0 is signed; the signature is appended inside the
            ' Security header.
            Dim firmada As String = FirmarTimestamp(xmlSol, csd)
            ' Authentication sends no Authorization header because the token is empty, and it uses
            ' the namespace without sat in it, unlike the other services.
            Dim respuesta As String = Llamar(
            UrlAutenticacion,
            "http://DescargaMasivaTerceros.gob.mx/IAutenticacion/Autentica",
            firmada, "")

            Dim xmlRes = New XmlDocument()
        xmlRes.LoadXml(respuesta)
        Dim ns = New XmlNamespaceManager(xmlRes.NameTable)
        ns.AddNamespace("d", "http://DescargaMasivaTerceros.gob.mx")
            Dim nodo = xmlRes.SelectSingleNode("//d:AutenticaResult", ns)
            If nodo Is Nothing OrElse String.IsNullOrWhiteSpace(nodo.InnerText) Then
                Throw New InvalidOperationException(
                "El SAT no devolvio token. Respuesta: " &
                Left(respuesta, 400))
            End If

            ' The token is returned already formatted as the Authorization header value that
            ' Llamar passes through unchanged.
            Return "WRAP access_token=""" & nodo.InnerText & """"
        End Using
    End Function


    Private Function FirmarTimestamp(doc As XmlDocument, cert As X509Certificate2) As String
        ' FirmaWsSecurity is needed because the base SignedXml cannot resolve the namespaced u:Id
        ' that the reference points to.
        Dim signed = New FirmaWsSecurity(doc)
        signed.SigningKey = cert.GetRSAPrivateKey()
        ' Exclusive canonicalization is applied to both SignedInfo and the referenced Timestamp,
        ' with RSA-SHA1 and a SHA1 digest.
        signed.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"
        signed.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"
        Dim referencia = New Reference("#_0")
        referencia.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"
        referencia.AddTransform(New XmlDsigExcC14NTransform())
        signed.AddReference(referencia)
        Dim ki = New KeyInfo()
        ki.AddClause(New KeyInfoX509Data(cert))
        signed.KeyInfo = ki
        signed.ComputeSignature()

        Dim security = doc.GetElementsByTagName(
        "Security", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")(0)
        ' GetXml produces the Signature element, which is imported into this document and added as
        ' the last child of Security.
        security.AppendChild(doc.ImportNode(signed.GetXml(), True))
        Return doc.OuterXml
    End Function

    '==== Solicitud, verificacion y descarga ============================

    Public Function SolicitarDescarga(f As FirmaDTO, desde As DateTime, hasta As DateTime,
                                  Optional emitidos As Boolean = True,
                                  Optional tipo As String = "CFDI",
                                  Optional estadoComprobante As String = Nothing) _
                              As SolicitudDTO
        Using csd As X509Certificate2 = AbrirFirma(f)
            Dim rfc As String = RfcDeLaFirma(csd)
            ' The RFC is required here because it fills both RfcSolicitante and the issuer or
            ' receiver attribute.
            If rfc = "" Then Throw New InvalidOperationException(
            "No se pudo leer el RFC de la e.firma.")

            Dim metodo As String = If(emitidos,
                                  "SolicitaDescargaEmitidos",
                                  "SolicitaDescargaRecibidos")
            Dim formato = "yyyy-MM-ddTHH:mm:ss"
            ' An explicit estadoComprobante always wins; otherwise issued requests send no
            ' EstadoComprobante attribute (the empty string drops it below) and received requests
            ' send Vigente.
            Dim estado As String = If(estadoComprobante,
                                  (If(emitidos, "", "Vigente")))

            ' Dates are written without a time zone suffix, so the Kind of desde and hasta is
            ' ignored; values go through EscaparAtributo so quotes cannot break the attribute.
            Dim atributos As String =
            "FechaInicial=""" & desde.ToString(formato) & """ " &
            "FechaFinal=""" & hasta.ToString(formato) & """ " &
            "RfcSolicitante=""" & EscaparAtributo(rfc) & """ " &
            "TipoSolicitud=""" & EscaparAtributo(tipo) & """ " &
            (If(estado = "", "", "EstadoComprobante=""" & EscaparAtributo(estado) & """ ")) &
            (If(emitidos, "RfcEmisor=""" & EscaparAtributo(rfc) & """", "RfcReceptor=""" & EscaparAtributo(rfc) & """"))

            Dim envolvente As String =
            "<des:solicitud xmlns:des=""http://DescargaMasivaTerceros.sat.gob.mx"" " &
            atributos & "></des:solicitud>"

            Dim xmlSol = New XmlDocument() With {.PreserveWhitespace = True}
            xmlSol.LoadXml(envolvente)
            ' The signature must be added before wrapping, since it covers only this solicitud
            ' element and is then copied into the SOAP body with it.
            FirmarEnvolvente(xmlSol, csd)

            Dim respuesta As String = Llamar(
            UrlSolicitud,
            "http://DescargaMasivaTerceros.sat.gob.mx/ISolicitaDescargaService/" & metodo,
            Envolver(metodo, xmlSol.DocumentElement.OuterXml),
            ObtenerToken(f))

            ' Resultado throws when the expected result element is missing, so the DTO is only
            ' built from a real response node.
            Dim nodo = Resultado(respuesta, metodo & "Result")
            Return New SolicitudDTO With {
            .IdSolicitud = Atributo(nodo, "IdSolicitud"),
            .CodEstatus = Atributo(nodo, "CodEstatus"),
            .Mensaje = Atributo(nodo, "Mensaje")
        }
        End Using
    End Function


    ''' <summary>
    ''' Unlike SolicitarDescarga, an empty RFC is not checked here and is sent as an empty
    ''' RfcSolicitante.
    ''' </summary>
    Public Function VerificarSolicitud(f As FirmaDTO, idSolicitud As String) As VerificacionDTO
        Using csd As X509Certificate2 = AbrirFirma(f)
            Dim rfc As String = RfcDeLaFirma(csd)

            Dim envolvente As String =
            "<des:solicitud xmlns:des=""http://DescargaMasivaTerceros.sat.gob.mx"" " &
            "IdSolicitud=""" & EscaparAtributo(idSolicitud) & """ " &
            "RfcSolicitante=""" & EscaparAtributo(rfc) & """></des:solicitud>"

            Dim xmlSol = New XmlDocument() With {.PreserveWhitespace = True}
            xmlSol.LoadXml(envolvente)
            FirmarEnvolvente(xmlSol, csd)

            Dim respuesta As String = Llamar(
            UrlVerificacion,
            "http://DescargaMasivaTerceros.sat.gob.mx/IVerificaSolicitudDescargaService/VerificaSolicitudDescarga",
            Envolver("VerificaSolicitudDescarga", xmlSol.DocumentElement.OuterXml),
            ObtenerToken(f))

            Dim nodo = Resultado(respuesta, "VerificaSolicitudDescargaResult")
            Dim dto = New VerificacionDTO With {
            .CodEstatus = Atributo(nodo, "CodEstatus"),
            .EstadoSolicitud = Atributo(nodo, "EstadoSolicitud"),
            .CodigoEstadoSolicitud = Atributo(nodo, "CodigoEstadoSolicitud"),
            .NumeroCFDIs = Atributo(nodo, "NumeroCFDIs"),
            .Mensaje = Atributo(nodo, "Mensaje")
        }
        ' Each IdsPaquetes child with text becomes one package id; the list stays empty until the
        ' request has finished.
        For Each hijo As XmlNode In nodo.ChildNodes
            If hijo.LocalName = "IdsPaquetes" AndAlso
             Not String.IsNullOrWhiteSpace(hijo.InnerText) Then
                dto.Paquetes.Add(hijo.InnerText.Trim())
            End If
        Next
        Return dto
        End Using
    End Function


    ''' <summary>
    ''' A missing respuesta or Paquete node does not throw; the DTO comes back with empty status
    ''' fields or a Nothing Contenido.
    ''' </summary>
    Public Function DescargarPaquete(f As FirmaDTO, idPaquete As String) As PaqueteDTO
        Using csd As X509Certificate2 = AbrirFirma(f)
            Dim rfc As String = RfcDeLaFirma(csd)

            Dim envolvente As String =
            "<des:peticionDescarga xmlns:des=""http://DescargaMasivaTerceros.sat.gob.mx"" " &
            "IdPaquete=""" & EscaparAtributo(idPaquete) & """ RfcSolicitante=""" & EscaparAtributo(rfc) & """></des:peticionDescarga>"

            Dim xmlSol = New XmlDocument() With {.PreserveWhitespace = True}
            xmlSol.LoadXml(envolvente)
            FirmarEnvolvente(xmlSol, csd)

            Dim respuesta As String = Llamar(
            UrlDescarga,
            "http://DescargaMasivaTerceros.sat.gob.mx/IDescargaMasivaTercerosService/Descargar",
            Envolver("PeticionDescargaMasivaTercerosEntrada", xmlSol.DocumentElement.OuterXml),
            ObtenerToken(f))

            Dim xmlRes = New XmlDocument()
        xmlRes.LoadXml(respuesta)
        ' The requested id is echoed back because the response is not read for it.
        Dim dto = New PaqueteDTO With {.IdPaquete = idPaquete}
        Dim nodoRes = xmlRes.SelectSingleNode("//*[local-name()='respuesta']")
        If nodoRes IsNot Nothing Then
            dto.CodEstatus = Atributo(nodoRes, "CodEstatus")
            dto.Mensaje = Atributo(nodoRes, "Mensaje")
        End If
        Dim nodoPaq = xmlRes.SelectSingleNode("//*[local-name()='Paquete']")
        ' Blank package text leaves Contenido as Nothing, so callers should check it before using
        ' the bytes.
        If nodoPaq IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(nodoPaq.InnerText) Then
            ' El paquete viene en Base64
            dto.Contenido = Convert.FromBase64String(nodoPaq.InnerText.Trim())
        End If
        Return dto
        End Using
    End Function


    ''' <summary>
    ''' Builds an enveloped signature over the whole document, meaning an empty URI plus the
    ''' enveloped transform, which excludes the Signature element itself from the digest.
    ''' </summary>
    Private Sub FirmarEnvolvente(doc As XmlDocument, cert As X509Certificate2)
        Dim signed = New SignedXml(doc)
        signed.SigningKey = cert.GetRSAPrivateKey()
        ' Inclusive C14N is used here, unlike the exclusive form in FirmarTimestamp.
        signed.SignedInfo.CanonicalizationMethod = "http://www.w3.org/TR/2001/REC-xml-c14n-20010315"
        signed.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"
        Dim referencia = New Reference("")
        referencia.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"
        referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        signed.AddReference(referencia)
        Dim x509data = New KeyInfoX509Data()
        ' The issuer serial is written in decimal and the certificate itself is also embedded in
        ' KeyInfo.
        x509data.AddIssuerSerial(cert.IssuerName.Name, SerieDecimal(cert))
        x509data.AddCertificate(cert)
        Dim ki = New KeyInfo()
        ki.AddClause(x509data)
        signed.KeyInfo = ki
        signed.ComputeSignature()
        ' The signature becomes the last child of the root element, so its OuterXml already
        ' includes it when Envolver is called.
        doc.DocumentElement.AppendChild(doc.ImportNode(signed.GetXml(), True))
    End Sub

    ''' <summary>
    ''' GetSerialNumber returns little-endian bytes; an extra zero high byte keeps BigInteger from
    ''' reading them as negative, for example {0x80} becomes {0x80,0x00}, which gives 128 instead of
    ''' -128.
    ''' </summary>
    Private Function SerieDecimal(cert As X509Certificate2) As String
        Dim raw = cert.GetSerialNumber()
        Dim positivo(raw.Length) As Byte
        Array.Copy(raw, positivo, raw.Length)
        Return New BigInteger(positivo).ToString()
    End Function

    Private Function EscaparAtributo(valor As String) As String
        ' Escapes ampersands, angle brackets and both quote characters; Nothing becomes an empty
        ' string.
        Return SecurityElement.Escape(If(valor, ""))
    End Function

    ''' <summary>
    ''' The method name is used unescaped as the element name inside the body, and contenido is
    ''' inserted as raw XML.
    ''' </summary>
    Private Function Envolver(metodo As String, contenido As String) As String
        Return "<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/"" " &
           "xmlns:des=""http://DescargaMasivaTerceros.sat.gob.mx""><s:Header/>" &
           "<s:Body><des:" & metodo & ">" & contenido &
           "</des:" & metodo & "></s:Body></s:Envelope>"
    End Function

    Private Function Resultado(texto As String, nombre As String) As XmlNode
        Dim xml = New XmlDocument()
        xml.LoadXml(texto)
        ' Matching by local-name ignores namespaces, so the first element anywhere with that name
        ' is returned.
        Dim nodo = xml.SelectSingleNode("//*[local-name()='" & nombre & "']")
        If nodo Is Nothing Then
            Throw New InvalidOperationException(
            "El SAT no devolvio " & nombre & ". Respuesta: " & Left(texto, 600))
        End If
        Return nodo
    End Function

    Private Function Atributo(nodo As XmlNode, nombre As String) As String
        ' A missing node or attribute gives an empty string, so DTO fields are never Nothing.
        If nodo Is Nothing OrElse nodo.Attributes Is Nothing Then Return ""
        Dim a = nodo.Attributes(nombre)
        Return If(a Is Nothing, "", a.Value)
    End Function

    Private Function Llamar(url As String, accion As String,
                        cuerpo As String, token As String) As String
        ' A fresh client is used and disposed on each call, with a five-minute timeout for large
        ' responses.
        Dim hc As New HttpClient With {.Timeout = TimeSpan.FromMinutes(5)}
        Using hc
            Dim req As New HttpRequestMessage(HttpMethod.Post, url) With {
            .Content = New StringContent(cuerpo, Encoding.UTF8, "text/xml")}
            ' TryAddWithoutValidation is used because the WRAP token format would fail the strict
            ' Authorization header parsing.
            req.Headers.TryAddWithoutValidation("SOAPAction", accion)
            If Not String.IsNullOrEmpty(token) Then
                req.Headers.TryAddWithoutValidation("Authorization", token)
            End If
            ' Blocks synchronously on the async calls, so every public function here runs
            ' synchronously.
            Dim resp = hc.SendAsync(req).GetAwaiter().GetResult()
            Dim contenido = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            ' Non-success statuses throw with the first 600 characters of the body; SOAP faults
            ' returned with a success status go on to XML parsing.
            If Not resp.IsSuccessStatusCode Then
                Throw New InvalidOperationException(
                "El SAT contesto " & CInt(resp.StatusCode) & ": " & Left(contenido, 600))
            End If
            Return contenido
        End Using
    End Function

End Module

''' <summary>
''' SignedXml subclass used only for the WS-Security timestamp signature.
''' </summary>
Friend NotInheritable Class FirmaWsSecurity
    Inherits SignedXml

    Private Const Wsu As String =
    "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd"

    Public Sub New(documento As XmlDocument)
        MyBase.New(documento)
    End Sub

    ''' <summary>
    ''' Falls back to a lookup by the WS-Security utility Id attribute, which the base method does
    ''' not match because it is namespaced; idValor is placed inside a quoted XPath literal.
    ''' </summary>
    Public Overrides Function GetIdElement(documento As XmlDocument,
                                       idValor As String) As XmlElement
        Dim nodo = MyBase.GetIdElement(documento, idValor)
        If nodo IsNot Nothing Then Return nodo
        If documento Is Nothing OrElse String.IsNullOrEmpty(idValor) Then Return Nothing
        Dim ns As New XmlNamespaceManager(documento.NameTable)
        ns.AddNamespace("u", Wsu)
        Return TryCast(documento.SelectSingleNode(
        "//*[@u:Id='" & idValor & "']", ns), XmlElement)
    End Function

End Class

' Checks an invoice's status with the SAT CFDI query service, starting either from a printed query
' expression or from a complete CFDI XML. ConsultarXml parses the XML, reads the issuer and
' receiver RFCs, total, seal and stamp UUID, builds the expression with Expresion and hands it to
' Consultar. Consultar wraps the expression in a SOAP envelope, posts it synchronously through the
' shared HttpClient and reads the reply fields by local name. Parse, HTTP and reply problems come
' back as text in Fallo rather than as exceptions.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Xml

Public Module ConsultaCfdiSatPos
    ''' <summary>
    ''' The base address comes from TELTAREL_SAT_URL when that variable is set and is read once,
    ''' when the module initialises.
    ''' </summary>
    Private ReadOnly Url As String = If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "https://consultaqr.facturaelectronica.sat.gob.mx") & "/ConsultaCFDIService.svc"
    Private Const Accion As String = "http://tempuri.org/IConsultaCFDIService/Consulta"
    ''' <summary>
    ''' A single client serves every call, and a call that runs past 20 seconds throws inside
    ''' Consultar's Try.
    ''' </summary>
    Private ReadOnly Http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}

    ''' <summary>
    ''' Every field starts as an empty string, and a non-empty Fallo marks a query that failed or
    ''' returned no Estado.
    ''' </summary>
    Public Class EstatusSatDTO
        Public Property Estado            As String = ""
        Public Property CodigoEstatus     As String = ""
        Public Property EsCancelable      As String = ""
        Public Property EstatusCancelacion As String = ""
        Public Property Fallo             As String = ""
    End Class

    Public Function Expresion(rfcEmisor As String, rfcReceptor As String, total As String, uuid As String, sello As String) As String
        Dim selloBreve As String = If(sello, "").Trim()
        ' Only the last 8 characters of the seal are sent; for example an 11-character seal
        ' "XYZ12345678" becomes Substring(3) = "12345678", while shorter seals pass whole.
        If selloBreve.Length > 8 Then selloBreve = selloBreve.Substring(selloBreve.Length - 8)
        ' RFCs are trimmed, upper-cased and get "&" turned into "&amp;"; the total is only
        ' trimmed.
        Dim escapar As Func(Of String, String) = Function(s As String) If(s, "").Trim().ToUpperInvariant().Replace("&", "&amp;")
        ' The total goes out exactly as it appears in the attribute, so "1500.00" stays "1500.00",
        ' and the UUID is only trimmed and upper-cased.
        Return "?re=" & escapar(rfcEmisor) & "&rr=" & escapar(rfcReceptor) & "&tt=" & If(total, "").Trim() &
            "&id=" & If(uuid, "").Trim().ToUpperInvariant() & "&fe=" & selloBreve
    End Function

    Public Function ConsultarXml(xml As String) As EstatusSatDTO
        Dim d As New XmlDocument()
        Try
            d.LoadXml(xml)
        Catch ex As Exception
            Return New EstatusSatDTO With {.Fallo = "El XML no se puede leer: " & ex.Message}
        End Try
        Dim raiz  As XmlElement   = d.DocumentElement
        Dim emisor As XmlNode     = Primero(raiz, "Emisor")
        Dim recep As XmlNode      = Primero(raiz, "Receptor")
        ' The stamp is searched anywhere in the document by namespace, and the UUID is taken from
        ' the first match.
        Dim ns    As XmlNodeList  = d.GetElementsByTagName("TimbreFiscalDigital", "http://www.sat.gob.mx/TimbreFiscalDigital")
        Dim uid As String = If(ns.Count > 0, Atr(ns(0), "UUID"), "")
        ' Nodes that lack an Rfc attribute are not rejected here; they give empty strings in the
        ' expression.
        If uid = "" OrElse emisor Is Nothing OrElse recep Is Nothing Then
            Return New EstatusSatDTO With {.Fallo = "Al XML le falta el UUID, el emisor o el receptor."}
        End If
        Return Consultar(Expresion(Atr(emisor, "Rfc"), Atr(recep, "Rfc"), Atr(raiz, "Total"), uid, Atr(raiz, "Sello")))
    End Function

    Public Function Consultar(expresionImpresa As String) As EstatusSatDTO
        Dim res As New EstatusSatDTO()
        ' The expression sits inside CDATA, so its "&" separators need no further escaping in the
        ' envelope.
        Dim sobre As String =
            "<soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/"" xmlns:tem=""http://tempuri.org/""><soapenv:Header/><soapenv:Body><tem:Consulta><tem:expresionImpresa><![CDATA[" &
            expresionImpresa & "]]></tem:expresionImpresa></tem:Consulta></soapenv:Body></soapenv:Envelope>"
        Try
            Using msg As New HttpRequestMessage(HttpMethod.Post, Url)
                msg.Headers.TryAddWithoutValidation("SOAPAction", Accion)
                msg.Content = New StringContent(sobre, Encoding.UTF8, "text/xml")
                ' The async calls are blocked on, which holds the calling thread for up to the
                ' client timeout.
                Using r As HttpResponseMessage = Http.SendAsync(msg).GetAwaiter().GetResult()
                    ' The body is read before the status check, but on a non-success status it is
                    ' discarded.
                    Dim cuerpo As String = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    If Not r.IsSuccessStatusCode Then
                        res.Fallo = "El SAT contesto " & CInt(r.StatusCode) & "."
                        Return res
                    End If
                    Dim d As New XmlDocument()
                    ' A reply that is not well-formed XML throws here and is reported by the Catch
                    ' below.
                    d.LoadXml(cuerpo)
                    res.CodigoEstatus   = ValorDe(d, "CodigoEstatus")
                    res.Estado          = ValorDe(d, "Estado")
                    res.EsCancelable    = ValorDe(d, "EsCancelable")
                    res.EstatusCancelacion = ValorDe(d, "EstatusCancelacion")
                    ' When no Estado arrives, the code status text becomes the failure message if
                    ' there is one.
                    If res.Estado = "" Then res.Fallo = If(res.CodigoEstatus <> "", res.CodigoEstatus, "El SAT no devolvio el estado.")
                End Using
            End Using
        Catch ex As Exception
            ' GetBaseException digs down to the innermost exception, so the message shows the root
            ' cause.
            res.Fallo = "No se pudo consultar al SAT: " & ex.GetBaseException().Message
        End Try
        Return res
    End Function

    Private Function ValorDe(d As XmlDocument, ByVal local As String) As String
        ' Every element is scanned in document order regardless of namespace, and the first
        ' local-name match wins.
        For Each n As XmlNode In d.GetElementsByTagName("*")
            If n.LocalName = local Then Return n.InnerText.Trim()
        Next
        Return ""
    End Function

    Private Function Primero(padre As XmlNode, ByVal local As String) As XmlNode
        If padre Is Nothing Then Return Nothing
        ' Only direct children are checked, so Emisor and Receptor must sit right under the root.
        For Each n As XmlNode In padre.ChildNodes
            If n.LocalName = local Then Return n
        Next
        Return Nothing
    End Function

    Private Function Atr(n As XmlNode, ByVal nombre As String) As String
        ' Lookup is by qualified attribute name, and a missing node or attribute gives "".
        If n Is Nothing OrElse n.Attributes Is Nothing OrElse n.Attributes(nombre) Is Nothing Then Return ""
        Return n.Attributes(nombre).Value
    End Function
End Module

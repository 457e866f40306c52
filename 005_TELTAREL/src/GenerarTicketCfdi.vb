' Builds a point-of-sale ticket for a stamped CFDI stored in ven_documentos, either as a 48-column
' text file for the ticket printer or as an 80 mm wide PDF. Both public entry points read the XML
' by document id over one open connection. They pass the XML and that connection, which is also
' used for SAT catalog lookups, to Construir. Construir turns the XML into a flat list of Renglon
' rows plus the SAT verification URL. LineasTexto and Envolver turn each row into fixed-width
' lines, while GenerarPdf calls Pintar twice: first only to measure the total height, then to draw
' on a page cut to that height.
Imports System.Text
Imports Npgsql
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf

Public Module GenerarTicketCfdi
    ' Ticket de punto de venta (80 mm). El mismo nucleo sirve para dos salidas:
    '   - PdfParaDocumento : PDF de 80 mm basado en texto, no es una impresion
    '     de la hoja carta. Es el archivo que se baja/guarda.
    '   - TextoParaDocumento : el mismo contenido como texto fijo a 48 columnas
    '     (sin graficos) para la impresora de tickets.
    Public Const Columnas As Integer = 48
    Public Const AnchoPdf As Double = 226.77 ' 226.77 pt = 80 mm

    ''' <summary>
    ''' Margin in points. Pintar uses it as the left edge and as the starting y, and GenerarPdf adds
    ''' it once more below the content when it sizes the page.
    ''' </summary>
    Private Const MargenPdf As Double = 8
    ''' <summary>
    ''' Side of the square QR in points. Pintar always reserves this height plus 8 points after the
    ''' rows, whether or not a QR is drawn.
    ''' </summary>
    Private Const LadoQrPdf As Double = 118

    ''' <summary>
    ''' Result of the text path: the ticket text and, separately, the verification URL from
    ''' Construir. The text itself holds no QR.
    ''' </summary>
    Public Class TicketCfdiDTO
        Public Property Texto As String
        Public Property Qr As String
    End Class

    ''' <summary>
    ''' The kind decides how LineasTexto and Pintar lay out a row. Par, Derecha and Total use both
    ''' Etiqueta and Valor, Chico uses only Valor, Separador and Blanco use neither, and the rest
    ''' use only Etiqueta.
    ''' </summary>
    Friend Enum TipoRenglon
        Titulo      ' titulo centrado, grande, envuelto
        Centro      ' centrado, envuelto
        Separador   ' guiones separadores, sin texto
        Par         ' "Etiqueta: valor" — la etiqueta va en negrita
        Derecha     ' etiqueta a la izquierda y valor pegado a la derecha
        Texto       ' texto normal alineado a la izquierda, envuelto
        Chico       ' texto pequeno cortado por caracteres (sellos / cadenas)
        Total       ' etiqueta y valor en grande
        Blanco      ' linea en blanco
    End Enum

    ''' <summary>
    ''' One logical row of the ticket, independent of the output. Both strings start as "" so the
    ''' renderers can read Length without null checks. Negrita only picks the PDF font; LineasTexto
    ''' ignores it.
    ''' </summary>
    Friend Class Renglon
        Public Tipo As TipoRenglon
        Public Etiqueta As String = ""
        Public Valor As String = ""
        Public Negrita As Boolean
    End Class

    ''' <summary>
    ''' Returns Nothing when the document has no stored XML (no row, NULL or blank). The connection
    ''' stays open through GenerarTexto because Construir queries the SAT catalogs with it.
    ''' </summary>
    Public Function TextoParaDocumento(documentoId As Long) As TicketCfdiDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim xml As String = LeerXml(cn, documentoId)
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing
            Return GenerarTexto(cn, xml)
        End Using
    End Function

    ''' <summary>
    ''' Same flow as TextoParaDocumento, but returns the PDF bytes, or Nothing when there is no XML
    ''' to render.
    ''' </summary>
    Public Function PdfParaDocumento(documentoId As Long) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim xml As String = LeerXml(cn, documentoId)
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing
            Return GenerarPdf(cn, xml)
        End Using
    End Function

    Private Function LeerXml(cn As NpgsqlConnection, documentoId As Long) As String
        Using cmd As New NpgsqlCommand("SELECT cfdi_xml FROM ven_documentos WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Dim v = cmd.ExecuteScalar()
            ' ExecuteScalar yields Nothing when no row matches and DBNull when the column is NULL.
            ' Both become Nothing, so each caller needs only one blank check.
            Return If(v Is Nothing OrElse IsDBNull(v), Nothing, v.ToString())
        End Using
    End Function

    ''' <summary>
    ''' A label or value passed as Nothing is stored as "", which keeps the Renglon rule that both
    ''' strings are non-null.
    ''' </summary>
    Private Function Nuevo(tipo As TipoRenglon, Optional etiqueta As String = "",
                           Optional valor As String = "", Optional negrita As Boolean = False) As Renglon
        Return New Renglon With {.Tipo = tipo, .Etiqueta = If(etiqueta, ""),
                                 .Valor = If(valor, ""), .Negrita = negrita}
    End Function

    ' Arma todos los renglones del ticket y la URL de verificacion del SAT. Un
    ' renglon es informacion y los dos motores (PDF en 80 mm y texto a 48
    ' columnas) lo pintan cada uno a su manera.
    ' Se usa lo que viene en el XML (todo lo que trajo el comprobante).
    Friend Function Construir(cn As NpgsqlConnection, xmlCfdi As String) _
            As (List(Of Renglon), String)
        ' The namespaces and every formatting helper come from GenerarPdfCfdi, so a change there
        ' also changes this ticket.
        Dim n As XNamespace = GenerarPdfCfdi.nsCfdi
        Dim n_tfd As XNamespace = GenerarPdfCfdi.nsTfd
        Dim n_pago As XNamespace = GenerarPdfCfdi.nsPago20
        Dim A = Function(e As XElement, name As String) GenerarPdfCfdi.Atrib(e, name)
        ' m prefixes "$" to MonedaCfdi's 2-decimal text. Every money row below goes through it
        ' except the unit price, which calls MonedaCfdi with 4 decimals.
        Dim m = Function(v As String) "$" & GenerarPdfCfdi.MonedaCfdi(v, 2)
        ' XDocument.Parse throws on malformed XML, and nothing here catches it. emisor, receptor
        ' and complemento are Nothing when those elements are absent.
        Dim xml As XElement = XDocument.Parse(xmlCfdi).Root
        Dim emisor As XElement = xml.Element(n + "Emisor")
        Dim receptor As XElement = xml.Element(n + "Receptor")
        Dim complemento As XElement = xml.Element(n + "Complemento")
        ' The ?. leaves tfd as Nothing when there is no Complemento, instead of throwing here.
        Dim tfd As XElement = complemento?.Element(n_tfd + "TimbreFiscalDigital")
        Dim tipo As String = A(xml, "TipoDeComprobante")

        Dim renglones As New List(Of Renglon)
        ' The order of rows added below is the printed order in both outputs: header, issuer,
        ' receiver, fiscal data, body (payments or concepts), totals, stamp and seals.
        renglones.Add(Nuevo(TipoRenglon.Titulo, GenerarPdfCfdi.TituloPorTipo(tipo)))
        ' Serie and Folio are joined and trimmed. With only Folio "125" the row reads "Serie y
        ' folio: 125", and with neither attribute the row is left out.
        Dim serieFolio As String = (A(xml, "Serie") & " " & A(xml, "Folio")).Trim()
        If serieFolio <> "" Then renglones.Add(Nuevo(TipoRenglon.Centro, "Serie y folio: " & serieFolio, negrita:=True))
        renglones.Add(Nuevo(TipoRenglon.Separador))
        renglones.Add(Nuevo(TipoRenglon.Centro, A(emisor, "Nombre"), negrita:=True))
        renglones.Add(Nuevo(TipoRenglon.Centro, "RFC: " & A(emisor, "Rfc")))
        renglones.Add(Nuevo(TipoRenglon.Par, "Régimen fiscal",
            GenerarPdfCfdi.CatDesc(cn, "cat_sat_regimen_fiscal", A(emisor, "RegimenFiscal"), Nothing)))
        renglones.Add(Nuevo(TipoRenglon.Par, "Lugar de expedición (CP)", A(xml, "LugarExpedicion")))
        renglones.Add(Nuevo(TipoRenglon.Separador))
        renglones.Add(Nuevo(TipoRenglon.Texto, "RECEPTOR", negrita:=True))
        renglones.Add(Nuevo(TipoRenglon.Texto, A(receptor, "Nombre"), negrita:=True))
        renglones.Add(Nuevo(TipoRenglon.Par, "RFC", A(receptor, "Rfc")))
        renglones.Add(Nuevo(TipoRenglon.Par, "Régimen fiscal",
            GenerarPdfCfdi.CatDesc(cn, "cat_sat_regimen_fiscal", A(receptor, "RegimenFiscalReceptor"), Nothing)))
        renglones.Add(Nuevo(TipoRenglon.Par, "Domicilio fiscal (CP)", A(receptor, "DomicilioFiscalReceptor")))
        renglones.Add(Nuevo(TipoRenglon.Par, "Uso del CFDI",
            GenerarPdfCfdi.CatDesc(cn, "cat_sat_uso_cfdi", A(receptor, "UsoCFDI"), Nothing)))
        If A(receptor, "ResidenciaFiscal") <> "" Then
            renglones.Add(Nuevo(TipoRenglon.Par, "Residencia fiscal",
                A(receptor, "ResidenciaFiscal") & " NumRegIdTrib " & A(receptor, "NumRegIdTrib")))
        End If
        renglones.Add(Nuevo(TipoRenglon.Separador))
        renglones.Add(Nuevo(TipoRenglon.Par, "Folio fiscal (UUID)", A(tfd, "UUID")))
        renglones.Add(Nuevo(TipoRenglon.Par, "Fecha de emisión", GenerarPdfCfdi.FechaCfdi(A(xml, "Fecha"))))
        renglones.Add(Nuevo(TipoRenglon.Par, "Tipo de comprobante",
            tipo & " - " & GenerarPdfCfdi.DescripcionTipo(tipo)))
        renglones.Add(Nuevo(TipoRenglon.Par, "No. de certificado del emisor", A(xml, "NoCertificado")))
        renglones.Add(Nuevo(TipoRenglon.Par, "Exportación", GenerarPdfCfdi.DescExportacion(A(xml, "Exportacion"))))
        Dim moneda As String = A(xml, "Moneda")
        renglones.Add(Nuevo(TipoRenglon.Par, "Moneda",
            GenerarPdfCfdi.CatDesc(cn, "cat_sat_moneda", moneda, GenerarPdfCfdi.DescMoneda(moneda))))
        ' The exchange rate is shown only when present and the currency is neither MXN nor XXX.
        ' Moneda "USD" with TipoCambio "17.05" adds the row; Moneda "MXN" with TipoCambio "1" does
        ' not.
        If A(xml, "TipoCambio") <> "" AndAlso moneda <> "MXN" AndAlso moneda <> "XXX" Then
            renglones.Add(Nuevo(TipoRenglon.Par, "Tipo de cambio", A(xml, "TipoCambio")))
        End If
        ' Form and method of payment are skipped for tipo "P". For those receipts the form of
        ' payment is printed for each payment in the body instead.
        If tipo <> "P" Then
            renglones.Add(Nuevo(TipoRenglon.Par, "Forma de pago",
                GenerarPdfCfdi.CatDesc(cn, "cat_sat_forma_pago", A(xml, "FormaPago"), Nothing)))
            renglones.Add(Nuevo(TipoRenglon.Par, "Método de pago", GenerarPdfCfdi.DescMetodoPago(A(xml, "MetodoPago"))))
        End If
        If A(xml, "CondicionesDePago") <> "" Then renglones.Add(Nuevo(TipoRenglon.Par, "Condiciones de pago", A(xml, "CondicionesDePago")))
        Dim infoGlobal As XElement = xml.Element(n + "InformacionGlobal")
        If infoGlobal IsNot Nothing Then
            renglones.Add(Nuevo(TipoRenglon.Par, "Información global",
                "Periodicidad " & GenerarPdfCfdi.DescPeriodicidad(A(infoGlobal, "Periodicidad")) &
                " - Meses " & A(infoGlobal, "Meses") & " - Año " & A(infoGlobal, "Año")))
        End If
        ' Adds one Par row per CfdiRelacionados group. The relation type description goes in the
        ' label, and all related UUIDs, joined by single spaces, form the value, which wraps when
        ' long.
        For Each rel In xml.Elements(n + "CfdiRelacionados")
            renglones.Add(Nuevo(TipoRenglon.Par,
                "CFDI relacionados (" & GenerarPdfCfdi.DescTipoRelacion(cn, A(rel, "TipoRelacion")) & ")",
                String.Join(" ", rel.Elements(n + "CfdiRelacionado").Select(Function(x) A(x, "UUID")))))
        Next
        renglones.Add(Nuevo(TipoRenglon.Separador))

        If tipo = "P" Then
            ' CFDI de pagos: en lugar de conceptos, cada pago. Un renglon
            ' "PAGO" negrita deja claro que cada bloque es un pago (puede haber
            ' mas de uno cuando se paga en varias fechas o partes).
            Dim pagos As XElement = complemento?.Element(n_pago + "Pagos")
            ' Without a Pagos element the payment body stays empty and the ticket continues with
            ' the stamp data.
            If pagos IsNot Nothing Then
                For Each pago In pagos.Elements(n_pago + "Pago")
                    renglones.Add(Nuevo(TipoRenglon.Texto, "PAGO", negrita:=True))
                    renglones.Add(Nuevo(TipoRenglon.Par, "Fecha de pago",
                        GenerarPdfCfdi.FechaCfdi(A(pago, "FechaPago"))))
                    renglones.Add(Nuevo(TipoRenglon.Par, "Forma de pago",
                        GenerarPdfCfdi.CatDesc(cn, "cat_sat_forma_pago", A(pago, "FormaDePagoP"), Nothing)))
                    ' The exchange-rate suffix appears only when TipoCambioP is present and
                    ' MonedaP is not MXN.
                    renglones.Add(Nuevo(TipoRenglon.Par, "Moneda del pago",
                        A(pago, "MonedaP") & If(A(pago, "TipoCambioP") <> "" AndAlso A(pago, "MonedaP") <> "MXN",
                            " - Tipo de cambio " & A(pago, "TipoCambioP"), "")))
                    renglones.Add(Nuevo(TipoRenglon.Derecha, "Monto del pago", m(A(pago, "Monto")), negrita:=True))
                    If A(pago, "NumOperacion") <> "" Then renglones.Add(Nuevo(TipoRenglon.Par, "Número de operación", A(pago, "NumOperacion")))
                    For Each dr In pago.Elements(n_pago + "DoctoRelacionado")
                        renglones.Add(Nuevo(TipoRenglon.Blanco))
                        renglones.Add(Nuevo(TipoRenglon.Par, "Documento relacionado", A(dr, "IdDocumento")))
                        ' The inner Trim drops the space when Serie or Folio is missing, and the
                        ' outer Trim drops leading spaces when both are missing. No Serie/Folio,
                        ' parcialidad 2 and ObjetoImpDR "02" give "Parcialidad 2  Obj. imp. 02".
                        renglones.Add(Nuevo(TipoRenglon.Par, "Serie/folio",
                            ((A(dr, "Serie") & " " & A(dr, "Folio")).Trim() &
                             "  Parcialidad " & A(dr, "NumParcialidad") & "  Obj. imp. " & A(dr, "ObjetoImpDR")).Trim()))
                        renglones.Add(Nuevo(TipoRenglon.Derecha, "Saldo anterior", m(A(dr, "ImpSaldoAnt"))))
                        renglones.Add(Nuevo(TipoRenglon.Derecha, "Importe pagado", m(A(dr, "ImpPagado"))))
                        renglones.Add(Nuevo(TipoRenglon.Derecha, "Saldo insoluto", m(A(dr, "ImpSaldoInsoluto"))))
                    Next
                    renglones.Add(Nuevo(TipoRenglon.Separador))
                Next
                Dim totPag As XElement = pagos.Element(n_pago + "Totales")
                If totPag IsNot Nothing Then
                    ' The two IVA 16% rows depend only on the base attribute being present. No
                    ' other totals from the payment complement are printed besides
                    ' MontoTotalPagos.
                    If A(totPag, "TotalTrasladosBaseIVA16") <> "" Then
                        renglones.Add(Nuevo(TipoRenglon.Derecha, "Base IVA 16%", m(A(totPag, "TotalTrasladosBaseIVA16"))))
                        renglones.Add(Nuevo(TipoRenglon.Derecha, "IVA 16%", m(A(totPag, "TotalTrasladosImpuestoIVA16"))))
                    End If
                    renglones.Add(Nuevo(TipoRenglon.Total, "PAGOS", m(A(totPag, "MontoTotalPagos"))))
                    renglones.Add(Nuevo(TipoRenglon.Separador))
                End If
            End If
        Else
            ' Un renglon por concepto (clave y cantidad en una linea, el importe
            ' a la derecha; las tasas de traslado y las posibles retenciones
            ' aparecen amarradas al concepto) y al final los totales y el
            ' importe con letra.
            renglones.Add(Nuevo(TipoRenglon.Derecha, "CANT. UNIDAD x P. UNITARIO", "IMPORTE", negrita:=True))
            ' The column header row has already been added. Each concept then yields its
            ' description, a quantity line with the amount at the right, a SAT key line, optional
            ' discount and tax lines, and a blank row.
            Dim conceptos As XElement = xml.Element(n + "Conceptos")
            If conceptos IsNot Nothing Then
                For Each con In conceptos.Elements(n + "Concepto")
                    ' The unit text is the unit key plus the Unidad attribute, or the catalog
                    ' description when Unidad is empty, trimmed. Key "H87" with Unidad "Pieza"
                    ' gives "H87 Pieza".
                    Dim unidad As String =
                        (A(con, "ClaveUnidad") & " " & If(A(con, "Unidad") <> "", A(con, "Unidad"),
                        GenerarPdfCfdi.CatSoloDesc(cn, "cat_sat_clave_unidad", A(con, "ClaveUnidad")))).Trim()
                    renglones.Add(Nuevo(TipoRenglon.Texto, A(con, "Descripcion"), negrita:=True))
                    renglones.Add(Nuevo(TipoRenglon.Derecha,
                        GenerarPdfCfdi.Cantidad(A(con, "Cantidad")) & " " & unidad & " x $" & GenerarPdfCfdi.MonedaCfdi(A(con, "ValorUnitario"), 4),
                        m(A(con, "Importe"))))
                    renglones.Add(Nuevo(TipoRenglon.Texto,
                        "Clave SAT " & A(con, "ClaveProdServ") &
                        If(A(con, "NoIdentificacion") <> "", "  No. ident. " & A(con, "NoIdentificacion"), "") &
                        "  Obj. imp. " & A(con, "ObjetoImp")))
                    Dim desc As Decimal
                    ' The discount row is added only when Descuento parses, in invariant culture,
                    ' to a nonzero number. An absent, unparsable or zero value adds nothing.
                    If Decimal.TryParse(A(con, "Descuento"), Globalization.NumberStyles.Any,
                                        Globalization.CultureInfo.InvariantCulture, desc) AndAlso desc <> 0 Then
                        renglones.Add(Nuevo(TipoRenglon.Derecha, "Descuento", "-" & m(A(con, "Descuento"))))
                    End If
                    ' Each tax line from the shared helper becomes its own Texto row, with " · "
                    ' replaced by two spaces.
                    For Each impRen In GenerarPdfCfdi.LineasImpuestosConcepto(con)
                        renglones.Add(Nuevo(TipoRenglon.Texto, impRen.Replace(" · ", "  ")))
                    Next
                    renglones.Add(Nuevo(TipoRenglon.Blanco))
                Next
            End If
            ' Carta porte: cada ubicacion con su RFC y domicilio; las
            ' mercancias, cada bien con su clave SAT.
            Dim cp As XElement = complemento?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CartaPorte")
            ' Carta porte elements are matched by local name only, so the namespace of the
            ' complement does not matter. Both heading rows are added whenever CartaPorte exists,
            ' even with no locations or goods under it.
            If cp IsNot Nothing Then
                renglones.Add(Nuevo(TipoRenglon.Texto, "CARTA PORTE - UBICACIONES", negrita:=True))
                Dim ubs As XElement = cp.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Ubicaciones")
                If ubs IsNot Nothing Then
                    For Each u In ubs.Elements().Where(Function(e) e.Name.LocalName = "Ubicacion")
                        Dim dom As XElement = u.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Domicilio")
                        renglones.Add(Nuevo(TipoRenglon.Texto,
                            A(u, "TipoUbicacion") & ": " & A(u, "RFCRemitenteDestinatario") & " - " &
                            A(dom, "Municipio") & ", " & A(dom, "Estado") & " CP " & A(dom, "CodigoPostal")))
                    Next
                End If
                renglones.Add(Nuevo(TipoRenglon.Texto, "CARTA PORTE - MERCANCÍAS", negrita:=True))
                Dim merc As XElement = cp.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Mercancias")
                If merc IsNot Nothing Then
                    For Each mer In merc.Elements().Where(Function(e) e.Name.LocalName = "Mercancia")
                        renglones.Add(Nuevo(TipoRenglon.Texto,
                            A(mer, "BienesTransp") & " - " & A(mer, "Descripcion") &
                            " (" & A(mer, "Cantidad") & " " & A(mer, "ClaveUnidad") & ")"))
                    Next
                End If
            End If
            renglones.Add(Nuevo(TipoRenglon.Separador))

            ' Totales y el importe con letra.
            renglones.Add(Nuevo(TipoRenglon.Derecha, "Subtotal", m(A(xml, "SubTotal"))))
            ' Unlike the per-concept discount, the document discount is printed whenever the
            ' attribute is non-empty, including a value of zero.
            If A(xml, "Descuento") <> "" Then renglones.Add(Nuevo(TipoRenglon.Derecha, "Descuento", "-" & m(A(xml, "Descuento"))))
            Dim impXml As XElement = xml.Element(n + "Impuestos")
            If impXml IsNot Nothing Then
                ' The If(...) substitutes an empty sequence when Traslados is absent, so the loop
                ' then runs zero times.
                For Each trasl In If(impXml.Element(n + "Traslados")?.Elements(n + "Traslado"), Enumerable.Empty(Of XElement))
                    ' Exempt transfers print a fixed "$0.00" instead of reading Importe.
                    If A(trasl, "TipoFactor") = "Exento" Then
                        renglones.Add(Nuevo(TipoRenglon.Derecha, GenerarPdfCfdi.NombreImpuesto(A(trasl, "Impuesto")) & " exento", "$0.00"))
                    Else
                        renglones.Add(Nuevo(TipoRenglon.Derecha,
                            GenerarPdfCfdi.NombreImpuesto(A(trasl, "Impuesto")) & GenerarPdfCfdi.DetalleTasa(trasl),
                            m(A(trasl, "Importe"))))
                    End If
                Next
                ' Withholdings are shown as negative amounts, with "-" placed before the "$".
                For Each reten In If(impXml.Element(n + "Retenciones")?.Elements(n + "Retencion"), Enumerable.Empty(Of XElement))
                    renglones.Add(Nuevo(TipoRenglon.Derecha, "Retención " & GenerarPdfCfdi.NombreImpuesto(A(reten, "Impuesto")), "-" & m(A(reten, "Importe"))))
                Next
            End If
            renglones.Add(Nuevo(TipoRenglon.Total, "TOTAL", m(A(xml, "Total"))))
            ' The total in words uses the document currency read earlier.
            renglones.Add(Nuevo(TipoRenglon.Texto, GenerarPdfCfdi.ImporteConLetra(A(xml, "Total"), moneda)))
            renglones.Add(Nuevo(TipoRenglon.Separador))
        End If

        ' Certificacion (timbre fiscal digital) y sellos.
        renglones.Add(Nuevo(TipoRenglon.Par, "No. de certificado del SAT", A(tfd, "NoCertificadoSAT")))
        renglones.Add(Nuevo(TipoRenglon.Par, "Fecha de certificación", GenerarPdfCfdi.FechaCfdi(A(tfd, "FechaTimbrado"))))
        renglones.Add(Nuevo(TipoRenglon.Par, "RFC del proveedor de certificación", A(tfd, "RfcProvCertif")))
        renglones.Add(Nuevo(TipoRenglon.Blanco))
        renglones.Add(Nuevo(TipoRenglon.Texto, "Sello digital del CFDI:", negrita:=True))
        renglones.Add(Nuevo(TipoRenglon.Chico, valor:=A(tfd, "SelloCFD")))
        renglones.Add(Nuevo(TipoRenglon.Texto, "Sello digital del SAT:", negrita:=True))
        renglones.Add(Nuevo(TipoRenglon.Chico, valor:=A(tfd, "SelloSAT")))
        renglones.Add(Nuevo(TipoRenglon.Texto, "Cadena original del complemento de certificación digital del SAT:", negrita:=True))
        ' The seals and the original chain are Chico rows. The text output cuts them every 48
        ' characters and the PDF splits them by characters, since a seal has no spaces to wrap on.
        renglones.Add(Nuevo(TipoRenglon.Chico, valor:=GenerarPdfCfdi.ArmarCadenaOriginalTfd(tfd)))
        renglones.Add(Nuevo(TipoRenglon.Separador))
        renglones.Add(Nuevo(TipoRenglon.Centro, "Este documento es una representación impresa de un CFDI."))

        ' The verification URL is built from the total, both RFCs, the UUID and the seal. It is
        ' returned beside the rows and becomes the QR in the PDF or TicketCfdiDTO.Qr in the text
        ' result.
        Dim qr As String = GenerarPdfCfdi.ArmarUrlVerificacion(
            A(xml, "Total"), A(emisor, "Rfc"), A(receptor, "Rfc"), A(tfd, "UUID"), A(tfd, "SelloCFD"))
        Return (renglones, qr)
    End Function

    Public Function GenerarTexto(cn As NpgsqlConnection, xmlCfdi As String) As TicketCfdiDTO
        Dim datos = Construir(cn, xmlCfdi)
        Dim sb As New StringBuilder()
        ' Fila directiva para la impresora de tickets: ancho, fuente normal y escala 1.
        sb.Append("#TELTAREL-TICKET").Append(" ancho=").Append(Columnas).Append(" negrita=0 escala=1").Append(vbLf)
        ' Item1 is the row list and Item2 the verification URL from Construir's tuple. The
        ' directive header line above always comes first, and every row line below is ended by LF.
        For Each r In datos.Item1
            For Each linea In LineasTexto(r)
                sb.Append(linea).Append(vbLf)
            Next
        Next
        ' TrimEnd removes every trailing LF, so the result has no final newline, and any blank
        ' lines at the very end are dropped as well.
        Return New TicketCfdiDTO With {.Texto = sb.ToString().TrimEnd(ControlChars.Lf), .Qr = datos.Item2}
    End Function

    ' Lineas de texto fijo con las que se pinta un renglon en el archivo del
    ' ticket. Los titulos y totales que caben a letra doble llevan la marca [[G]].
    Friend Function LineasTexto(r As Renglon) As List(Of String)
        ' Returns at least one line for every kind except Chico with an empty value, which yields
        ' none.
        Dim out As New List(Of String)()
        Select Case r.Tipo
            Case TipoRenglon.Separador
                out.Add(New String("-"c, Columnas))
            Case TipoRenglon.Blanco
                out.Add("")
            Case TipoRenglon.Titulo
                ' ancho 24: la mitad de columnas a letra doble.
                For Each l In Envolver(r.Etiqueta, 24)
                    ' Each wrapped title line is centered in 24 columns and marked [[G]]. Envolver
                    ' cuts any word longer than 24, so no marked line is wider than 24.
                    out.Add("[[G]]" & Centrar(l, 24))
                Next
            Case TipoRenglon.Total
                ' The +1 guarantees a space between label and value. "TOTAL" (5) with "$1,234.56"
                ' (9) needs 15 ≤ 24 columns, giving "[[G]]TOTAL" followed by the value padded to
                ' 19, 24 characters in all.
                Dim col As Integer = 24
                ' When the row does not fit, it is written at normal width: "PAGOS" with a
                ' 20-character value needs 26 > 24, so the value is padded to 43. Math.Max keeps
                ' at least one column for labels of 48 characters or more.
                If r.Etiqueta.Length + 1 + r.Valor.Length <= col Then
                    out.Add("[[G]]" & r.Etiqueta & r.Valor.PadLeft(col - r.Etiqueta.Length))
                Else
                    ' No cabe a letra doble: va en ancho normal.
                    out.Add(r.Etiqueta & r.Valor.PadLeft(Math.Max(1, Columnas - r.Etiqueta.Length)))
                End If
            Case TipoRenglon.Centro
                For Each l In Envolver(r.Etiqueta, Columnas)
                    out.Add(Centrar(l, Columnas))
                Next
            Case TipoRenglon.Texto
                out.AddRange(Envolver(r.Etiqueta, Columnas))
            Case TipoRenglon.Chico
                Dim s As String = If(r.Valor, "")
                ' Cuts the value every 48 characters with no word logic. A 100-character value
                ' gives lines of 48, 48 and 4 characters.
                For i As Integer = 0 To s.Length - 1 Step Columnas
                    out.Add(s.Substring(i, Math.Min(Columnas, s.Length - i)))
                Next
            Case TipoRenglon.Par
                ' An empty value prints just "Etiqueta:". Otherwise label and value share one line
                ' when "Etiqueta: valor" fits in 48 columns; if not, the joined string is wrapped,
                ' so the value may start on the label's line.
                If String.IsNullOrWhiteSpace(r.Valor) Then
                    out.Add(r.Etiqueta & ":")
                Else
                    Dim uno As String = r.Etiqueta & ": " & r.Valor
                    If uno.Length <= Columnas Then
                        out.Add(uno)
                    Else
                        ' No cabe en una linea: se envuelve completo.
                        out.AddRange(Envolver(uno, Columnas))
                    End If
                End If
            Case TipoRenglon.Derecha
                ' colMax keeps at least one space between label and value. With Valor "$10.00" (6
                ' characters) it is 41, so a label of up to 41 characters shares the line and the
                ' value ends at column 48.
                Dim colMax As Integer = Columnas - r.Valor.Length - 1
                If r.Etiqueta.Length <= colMax Then
                    out.Add(r.Etiqueta & r.Valor.PadLeft(Columnas - r.Etiqueta.Length))
                Else
                    ' A longer label is wrapped to the full width, and all its lines except the
                    ' last go out alone. The value is attached to the last line when that line
                    ' fits within colMax.
                    Dim ls As List(Of String) = Envolver(r.Etiqueta, Columnas)
                    Dim ultima As String = ls.Last()
                    out.AddRange(ls.Take(ls.Count - 1))
                    If ultima.Length <= colMax Then
                        out.Add(ultima & r.Valor.PadLeft(Columnas - ultima.Length))
                    Else
                        ' Otherwise the value gets its own line, right-aligned to 48 columns.
                        out.Add(ultima)
                        out.Add(r.Valor.PadLeft(Columnas))
                    End If
                End If
        End Select
        Return out
    End Function

    Private Function Centrar(texto As String, ancho As Integer) As String
        ' Pads only on the left and never truncates. "ABC" in 10 columns gets (10-3)\2 = 3 leading
        ' spaces and no trailing ones.
        If texto.Length >= ancho Then Return texto
        Return New String(" "c, (ancho - texto.Length) \ 2) & texto
    End Function

    ''' <summary>
    ''' Greedy word wrap on single spaces: words are joined while the line stays within ancho. "uno
    ''' dos tres" at width 7 gives "uno dos" and "tres".
    ''' </summary>
    Friend Function Envolver(texto As String, ancho As Integer) As List(Of String)
        Dim lineas As New List(Of String)()
        Dim actual As String = ""
        For Each p As String In If(texto, "").Split(" "c)
            ' Repeated spaces produce empty tokens, which are skipped, so runs of spaces collapse
            ' to one.
            If p = "" Then Continue For
            If actual = "" Then
                actual = p
            ElseIf actual.Length + 1 + p.Length <= ancho Then
                actual &= " " & p
            Else
                lineas.Add(actual)
                actual = p
            End If
            ' A single word longer than ancho is split here. "ABCDEFGHIJ" at width 4 emits "ABCD"
            ' and "EFGH" and keeps "IJ" as the current line for the next word.
            Do While actual.Length > ancho
                lineas.Add(actual.Substring(0, ancho))
                actual = actual.Substring(ancho)
            Loop
        Next
        ' Empty or Nothing input still returns one empty line, which lets LineasTexto's Derecha
        ' case call Last() on any result.
        If actual <> "" OrElse lineas.Count = 0 Then lineas.Add(actual)
        Return lineas
    End Function

    ' Dibuja el ticket en un PDF de 80 mm de ancho hecho de texto (las letras
    ' se quedan como texto y el archivo es chico). Primero mide el alto en una
    ' pagina de prueba y luego dibuja en una pagina de ese alto.
    Public Function GenerarPdf(cn As NpgsqlConnection, xmlCfdi As String) As Byte()
        ' FuentesPdf.Asegurar runs before Pintar creates any XFont.
        FuentesPdf.Asegurar()
        Dim datos = Construir(cn, xmlCfdi)
        ' alto comes from a throwaway document with a 14000-point page. That document is discarded
        ' and only the measured height is kept.
        Dim alto As Double
        Using doc As New PdfDocument()
            Dim pagBase As PdfPage = doc.AddPage()
            pagBase.Width = XUnit.FromPoint(AnchoPdf)
            pagBase.Height = XUnit.FromPoint(14000)
            Using gBase As XGraphics = XGraphics.FromPdfPage(pagBase)
                alto = Pintar(gBase, datos.Item1, datos.Item2, dibujar:=False)
            End Using
        End Using

        Using doc As New PdfDocument()
            doc.Info.Title = "CFDI ticket 80 mm"
            Dim pag As PdfPage = doc.AddPage()
            pag.Width = XUnit.FromPoint(AnchoPdf)
            ' The final height adds MargenPdf as a bottom margin to alto, which already includes
            ' the top margin, and is capped at 14400 points.
            pag.Height = XUnit.FromPoint(Math.Min(14400, alto + MargenPdf))
            Using g As XGraphics = XGraphics.FromPdfPage(pag)
                Pintar(g, datos.Item1, datos.Item2, dibujar:=True)
            End Using
            Using ms As New System.IO.MemoryStream()
                ' Passing False as the second argument keeps the MemoryStream open, so ToArray can
                ' read it right after.
                doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ' Dibuja los renglones a 80 mm con fuentes proporcionales (Arial) y
    ' devuelve el alto total. Con dibujar en falso no imprime, solo mide. Usa
    ' las funciones de envoltura y el QR de GenerarPdfCfdi.
    Private Function Pintar(g As XGraphics, renglones As List(Of Renglon),
                            qr As String, dibujar As Boolean) As Double
        ' The font sizes go with the fixed steps below: 8.6 points per regular line, 13 per title
        ' line, 6.4 per seal line and 14 per total row.
        Dim fReg As New XFont("Arial", 6.8, XFontStyleEx.Regular)
        Dim fNeg As New XFont("Arial", 6.8, XFontStyleEx.Bold)
        Dim fTitulo As New XFont("Arial", 10.5, XFontStyleEx.Bold)
        Dim fChico As New XFont("Arial", 5.2, XFontStyleEx.Regular)
        Dim izquierda As Double = MargenPdf
        ' The usable width is AnchoPdf minus MargenPdf on both sides: 226.77 - 2 × 8 = 210.77.
        Dim anchoUtil As Double = 210.77
        Dim y As Double = MargenPdf
        ' These three helpers draw only when dibujar is True, but the wrap and measure calls
        ' around them run in both passes. As a result both passes advance y the same way, and the
        ' measured height matches the drawn page.
        Dim Txt = Sub(t As String, f As XFont, px As Double, py As Double)
                      If dibujar Then g.DrawString(t, f, XBrushes.Black, New XPoint(px, py))
                  End Sub
        Dim Derecha = Sub(t As String, f As XFont, py As Double)
                          If dibujar Then g.DrawString(t, f, XBrushes.Black, New XPoint(izquierda + anchoUtil - g.MeasureString(t, f).Width, py))
                      End Sub
        ' Derecha ends text at the right edge, 218.77 points, by subtracting the measured width.
        ' Centro clamps its left offset at 0 for text wider than anchoUtil.
        Dim Centro = Sub(t As String, f As XFont, py As Double)
                         If dibujar Then g.DrawString(t, f, XBrushes.Black, New XPoint(izquierda + Math.Max(0, (anchoUtil - g.MeasureString(t, f).Width) / 2), py))
                     End Sub

        ' y is the top of the next row. Each case draws at a baseline offset below y and then
        ' advances y by the row's height.
        For Each r In renglones
            Dim f As XFont = If(r.Negrita, fNeg, fReg)
            Select Case r.Tipo
                Case TipoRenglon.Separador
                    ' A separator is a dashed gray 0.5-point line at y+3 and takes 6 points.
                    If dibujar Then g.DrawLine(New XPen(XColor.FromArgb(150, 150, 150), 0.5) With {.DashStyle = XDashStyle.Dash}, izquierda, y + 3, izquierda + anchoUtil, y + 3)
                    y += 6
                Case TipoRenglon.Blanco
                    y += 4
                Case TipoRenglon.Titulo
                    For Each l In GenerarPdfCfdi.EnvolverPorPalabras(g, r.Etiqueta, fTitulo, anchoUtil)
                        Centro.Invoke(l, fTitulo, y + 10)
                        y += 13
                    Next
                Case TipoRenglon.Total
                    ' Totals put label and value on one line in the title font, with no wrapping
                    ' or width check.
                    Txt.Invoke(r.Etiqueta, fTitulo, izquierda, y + 10)
                    Derecha.Invoke(r.Valor, fTitulo, y + 10)
                    y += 14
                Case TipoRenglon.Centro
                    For Each l In GenerarPdfCfdi.EnvolverPorPalabras(g, r.Etiqueta, f, anchoUtil)
                        Centro.Invoke(l, f, y + 6.5)
                        y += 8.6
                    Next
                Case TipoRenglon.Texto
                    For Each l In GenerarPdfCfdi.EnvolverPorPalabras(g, r.Etiqueta, f, anchoUtil)
                        Txt.Invoke(l, f, izquierda, y + 6.5)
                        y += 8.6
                    Next
                Case TipoRenglon.Chico
                    ' Seal text is split by characters in the small font, with 2 extra points
                    ' after the block.
                    For Each l In GenerarPdfCfdi.EnvolverPorCaracteres(g, r.Valor, fChico, anchoUtil)
                        Txt.Invoke(l, fChico, izquierda, y + 5)
                        y += 6.4
                    Next
                    y += 2
                Case TipoRenglon.Par
                    ' The label is always bold, whatever Negrita says. The value follows on the
                    ' same line when both widths together fit 210.77; otherwise the label keeps
                    ' its own line and the value wraps below at full width.
                    Dim etq As String = r.Etiqueta & ": "
                    Dim anchoEtq As Double = g.MeasureString(etq, fNeg).Width
                    Txt.Invoke(etq, fNeg, izquierda, y + 6.5)
                    If String.IsNullOrWhiteSpace(r.Valor) Then
                        y += 8.6
                    ElseIf anchoEtq + g.MeasureString(r.Valor, fReg).Width <= anchoUtil Then
                        Txt.Invoke(r.Valor, fReg, izquierda + anchoEtq, y + 6.5)
                        y += 8.6
                    Else
                        y += 8.6
                        For Each l In GenerarPdfCfdi.EnvolverPorPalabras(g, r.Valor, fReg, anchoUtil)
                            Txt.Invoke(l, fReg, izquierda, y + 6.5)
                            y += 8.6
                        Next
                    End If
                Case TipoRenglon.Derecha
                    ' The label wraps into the width left after the value and a 6-point gap, never
                    ' narrower than 40 points. The value is drawn only beside the last label line.
                    Dim vW As Double = g.MeasureString(r.Valor, f).Width
                    Dim ls As List(Of String) = GenerarPdfCfdi.EnvolverPorPalabras(g, r.Etiqueta, f, Math.Max(40, anchoUtil - vW - 6))
                    For i As Integer = 0 To ls.Count - 1
                        Txt.Invoke(ls(i), f, izquierda, y + 6.5)
                        If i = ls.Count - 1 Then Derecha.Invoke(r.Valor, f, y + 6.5)
                        y += 8.6
                    Next
            End Select
        Next
        ' El QR es un renglon mas del ticket.
        y += 4
        ' The QR is drawn only for a non-empty URL, centered with its left edge at 8 + (210.77 -
        ' 118) / 2 ≈ 54.4 points.
        If dibujar AndAlso Not String.IsNullOrEmpty(qr) Then _
            GenerarPdfCfdi.DibujarQr(g, qr, izquierda + (anchoUtil - LadoQrPdf) / 2, y, LadoQrPdf)
        ' Both passes count the QR's space even when no QR is drawn, so the content always ends
        ' 126 points (4 + 118 + 4) below the last row.
        y += LadoQrPdf + 4
        ' The returned y includes the top margin; GenerarPdf adds the bottom one.
        Return y
    End Function
End Module

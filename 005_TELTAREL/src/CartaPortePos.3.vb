' Turns the text of a stamped carta porte XML into a CartaPorteDTO in memory and writes nothing.
' The helpers match elements by local name across the whole subtree, so namespace prefixes and
' nesting depth do not matter. Missing elements or attributes read as empty text or zero instead
' of failing. LeerXml reads the header, parties, taxes, concepts, locations, goods, vehicle,
' insurance, trailers and driver in that order. It also fixes swapped insurance fields and assigns
' ClaseTraslado or ClaseFlete.
Partial Public NotInheritable Class CartaPortePos

    ''' <summary>
    ''' Searches every descendant, not just direct children, and returns an empty sequence for a
    ''' Nothing parent so calls can be chained on absent elements.
    ''' </summary>
    Private Shared Function XHijos(x As XElement, nombre As String) As IEnumerable(Of XElement)
        If x Is Nothing Then Return Enumerable.Empty(Of XElement)()
        Return x.Descendants().Where(Function(e) e.Name.LocalName = nombre)
    End Function

    Private Shared Function XUno(x As XElement, nombre As String) As XElement
        Return XHijos(x, nombre).FirstOrDefault()
    End Function

    ''' <summary>
    ''' A missing element or attribute gives "", so ToUpperInvariant and comparisons after it never
    ''' meet Nothing.
    ''' </summary>
    Private Shared Function XAt(x As XElement, atributo As String) As String
        If x Is Nothing Then Return ""
        Return If(CStr(x.Attribute(atributo)), "").Trim()
    End Function

    ''' <summary>
    ''' Text that cannot be parsed, including "", gives 0. The invariant culture makes "1.16" read
    ''' as 1.16 whatever the machine's locale.
    ''' </summary>
    Private Shared Function XDec(s As String) As Decimal
        Dim v As Decimal
        Decimal.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ' Lee a memoria el XML timbrado de una carta, sin escribir nada.
    Public Shared Function LeerXml(xml As String) As CartaPorteDTO
        ' XDocument.Parse throws on malformed XML. Only a document without a CartaPorte element
        ' returns Nothing.
        Dim f = XDocument.Parse(xml).Root
        Dim c = XUno(f, "CartaPorte")
        If c Is Nothing Then Return Nothing
        Dim em = XUno(f, "Emisor")
        Dim rc = XUno(f, "Receptor")
        Dim td = XUno(f, "TimbreFiscalDigital")
        Dim d As New CartaPorteDTO() With {
            .OrigenDato = "ASPEL",
            .Estatus = "TIMBRADA",
            .Tipo = XAt(f, "TipoDeComprobante"),
            .Serie = XAt(f, "Serie"),
            .Folio = XAt(f, "Folio"),
            .Uuid = XAt(td, "UUID").ToUpperInvariant(),
            .IdCcp = XAt(c, "IdCCP"),
            .EmisorRfc = XAt(em, "Rfc").ToUpperInvariant(),
            .EmisorNombre = XAt(em, "Nombre"),
            .ReceptorRfc = XAt(rc, "Rfc").ToUpperInvariant(),
            .ReceptorNombre = XAt(rc, "Nombre"),
            .ReceptorRegimen = XAt(rc, "RegimenFiscalReceptor"),
            .ReceptorCp = XAt(rc, "DomicilioFiscalReceptor"),
            .ReceptorUsoCfdi = XAt(rc, "UsoCFDI"),
            .Subtotal = XDec(XAt(f, "SubTotal")),
            .Total = XDec(XAt(f, "Total")),
            .MetodoPago = XAt(f, "MetodoPago"),
            .FormaPago = XAt(f, "FormaPago")}
        Dim fechaDt As Date
        ' An unparsable Fecha leaves d.Fecha at whatever the DTO sets by default.
        If Date.TryParse(XAt(f, "Fecha"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaDt) Then d.Fecha = fechaDt
        ' Only a direct child Impuestos of the root is taken, so tax nodes nested under each
        ' Concepto are not summed twice. Within it, only entries with Impuesto "002" are summed.
        Dim imp = f.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Impuestos")
        If imp IsNot Nothing Then
            d.Iva = XHijos(imp, "Traslado").Where(Function(e) XAt(e, "Impuesto") = "002").Sum(Function(e) XDec(XAt(e, "Importe")))
            d.IvaRetenido = XHijos(imp, "Retencion").Where(Function(e) XAt(e, "Impuesto") = "002").Sum(Function(e) XDec(XAt(e, "Importe")))
        End If
        d.Concepto = String.Join(" / ", XHijos(f, "Concepto").Select(Function(e) XAt(e, "Descripcion")))
        ' Tipo T, o un importe simbolico sin IVA retenido, es traslado; lo demas es flete.
        Dim sinImporte = d.Total <= 1.5D
        d.Clase = If(d.Tipo = "T" OrElse (sinImporte AndAlso d.IvaRetenido = 0D), ClaseTraslado, ClaseFlete)
        For Each u In XHijos(c, "Ubicacion")
            Dim dom = XUno(u, "Domicilio")
            Dim fu As Date
            ' A missing or bad date leaves fu at Date's default value instead of failing the read.
            Date.TryParse(XAt(u, "FechaHoraSalidaLlegada"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fu)
            d.Ubicaciones.Add(New UbicacionCartaPorteDTO() With {
                .Tipo = XAt(u, "TipoUbicacion"),
                .Rfc = XAt(u, "RFCRemitenteDestinatario").ToUpperInvariant(),
                .Nombre = XAt(u, "NombreRemitenteDestinatario"),
                .CodigoPostal = XAt(dom, "CodigoPostal"),
                .Estado = XAt(dom, "Estado"),
                .Municipio = XAt(dom, "Municipio"),
                .Localidad = XAt(dom, "Localidad"),
                .Colonia = XAt(dom, "Colonia"),
                .Calle = XAt(dom, "Calle"),
                .NumeroExterior = XAt(dom, "NumeroExterior"),
                .FechaHora = fu,
                .Km = XDec(XAt(u, "DistanciaRecorrida"))})
        Next
        For Each m In XHijos(c, "Mercancia")
            d.Mercancias.Add(New MercanciaCartaPorteDTO() With {
                .ClaveSat = XAt(m, "BienesTransp"),
                .Descripcion = XAt(m, "Descripcion"),
                .ClaveUnidad = If(XAt(m, "ClaveUnidad") = "", "KGM", XAt(m, "ClaveUnidad")),
                .Cantidad = XDec(XAt(m, "Cantidad")),
                .PesoKg = XDec(XAt(m, "PesoEnKg")),
                .MaterialPeligroso = XAt(m, "MaterialPeligroso").StartsWith("S", StringComparison.OrdinalIgnoreCase),
                .ClaveMaterialPeligroso = XAt(m, "CveMaterialPeligroso"),
                .Embalaje = XAt(m, "Embalaje")})
        Next
        Dim val = XUno(c, "Autotransporte")
        Dim iv = XUno(c, "IdentificacionVehicular")
        Dim se = XUno(c, "Seguros")
        d.PermSct = XAt(val, "PermSCT")
        d.NumPermisoSct = XAt(val, "NumPermisoSCT")
        d.Placa = NormalizarPlaca(XAt(iv, "PlacaVM"))
        d.ConfigVehicular = XAt(iv, "ConfigVehicular")
        ' A missing or non-numeric year leaves AnioModelo at 0.
        Integer.TryParse(XAt(iv, "AnioModeloVM"), d.AnioModelo)
        d.PesoBrutoVehicular = XDec(XAt(iv, "PesoBrutoVehicular"))
        d.Aseguradora = XAt(se, "AseguraRespCivil")
        d.Poliza = XAt(se, "PolizaRespCivil")
        ' Cuando la aseguradora es puro numero y la poliza trae letras, los dos datos
        ' estan cruzados y se acomodan a su lugar.
        If d.Aseguradora <> "" AndAlso d.Aseguradora.All(Function(ch) Char.IsDigit(ch)) AndAlso
           d.Poliza.Any(Function(ch) Char.IsLetter(ch)) Then
            Dim cambio = d.Aseguradora
            d.Aseguradora = d.Poliza
            d.Poliza = cambio
        End If
        d.Aseguradora = d.Aseguradora.ToUpperInvariant()
        For Each r In XHijos(c, "Remolque")
            d.Remolques.Add(New RemolqueCartaPorteDTO() With {
                .Subtipo = XAt(r, "SubTipoRem"),
                .Placa = NormalizarPlaca(XAt(r, "Placa"))})
        Next
        ' Takes the first figure of type "01". With none, chofer is Nothing and the three fields
        ' below come out empty.
        Dim chofer = XHijos(c, "TiposFigura").FirstOrDefault(Function(e) XAt(e, "TipoFigura") = "01")
        d.ChoferRfc = XAt(chofer, "RFCFigura").ToUpperInvariant()
        d.ChoferNombre = XAt(chofer, "NombreFigura")
        d.ChoferLicencia = XAt(chofer, "NumLicencia")
        Return d
    End Function

End Class

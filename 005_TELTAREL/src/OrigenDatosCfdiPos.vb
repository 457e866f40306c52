' Turns a stamped CFDI 4.0 XML into an OrigenDatosDocumento: a case-insensitive dictionary of flat
' keys (Campos) plus named row lists (Listas) that the document designer's templates read. Armar
' does the XML work and a few catalog and company lookups on the open Npgsql connection, and calls
' LeerNomina12 last, because that routine reads keys Armar has already written. ArmarDeDocumento
' and ArmarDeTimbreNomina load the XML from a sales document or a payroll stamp, call Armar, then
' add or overwrite the non-fiscal keys. Vocabulario and VocabularioNomina list the key names the
' designer offers, grouped, and are kept apart from the filling code.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Xml.Linq
Imports Npgsql
Imports TELTAREL.GenerarPdfCfdi
Imports TELTAREL.OrigenDatosDocumentoPos
Imports Serilog

''' <summary>
''' Siembra el OrigenDatosDocumento con los datos del XML del CFDI 4.0 timbrado,
''' con las mismas claves de campo que el vocabulario del editor, para que un
''' mismo diseño valga para factura normal, global, complemento de pago, nota de
''' crédito, nómina y carta porte.
''' </summary>
Public Module OrigenDatosCfdiPos

    ''' <summary>
    ''' Fixed legend copied into the leyenda_cfdi key by Armar.
    ''' </summary>
    Public Const LeyendaCfdi As String = "Este documento es una representación impresa de un CFDI."

    ''' <summary>
    ''' Namespace of the payroll 1.2 complement; LeerNomina12 looks for the Nomina element and all
    ''' of its children under it.
    ''' </summary>
    Public ReadOnly nsNomina12 As XNamespace = "http://www.sat.gob.mx/nomina12"

    ''' <summary>
    ''' Classifies raw XML without building the whole data source: it reads TipoDeComprobante and
    ''' whether InformacionGlobal exists, and then uses the same rules as FamiliaDe.
    ''' </summary>
    Public Function FamiliaDeXml(xml As String) As String
        ' Any parse failure (malformed or empty text) is swallowed and reported as plain
        ' "FACTURA", so callers always get a family name.
        Try
            Dim c As XElement = XDocument.Parse(xml).Root
            Return FamiliaDe(Atrib(c, "TipoDeComprobante"), c.Element(nsCfdi + "InformacionGlobal") IsNot Nothing)
        Catch
            Return "FACTURA"
        End Try
    End Function

    ''' <summary>
    ''' Maps the comprobante type letter to a family: P, E and N each get their own family, and
    ''' every other letter (including I, T or an empty value) is a regular or global invoice. For
    ''' example, a lowercase "p" is upper-cased to "P" and gives "COMPLEMENTO_PAGO", and "I" with
    ''' InformacionGlobal present gives "FACTURA_GLOBAL".
    ''' </summary>
    Public Function FamiliaDe(tipoComprobante As String, tieneInformacionGlobal As Boolean) As String
        ' A Nothing type is treated as "" so the comparison cannot throw, and upper-casing with
        ' the invariant culture makes the match independent of letter case.
        Select Case (If(tipoComprobante, "")).ToUpperInvariant()
            Case "P" : Return "COMPLEMENTO_PAGO"
            Case "E" : Return "NOTA_CREDITO"
            Case "N" : Return "NOMINA_CFDI"
            Case Else : Return If(tieneInformacionGlobal, "FACTURA_GLOBAL", "FACTURA")
        End Select
    End Function

    ''' <summary>
    ''' Arma, desde el documento de venta ya timbrado, el origen completo que lleva
    ''' el editor: los datos del XML del timbrado más el encabezado de la sucursal,
    ''' las observaciones, el usuario y el documento interno, que no vienen en el XML.
    ''' Si se pasa el XML se usa ese (es el ya descargado del timbrado); si no, se lee
    ''' de la fila. La empresa que se pasa a Armar es la de la sucursal del documento.
    ''' </summary>
    Public Function ArmarDeDocumento(cn As NpgsqlConnection, documentoId As Long,
            Optional xmlDado As String = Nothing) As OrigenDatosDocumento
        ' Defaults to use if the row lacks a value: xml stays Nothing so the later blank check
        ' catches a row with no stamped XML.
        Dim xml As String = Nothing, suc As Integer, empId As Integer, obsHtml As String = "",
            usuario As String = "", estatus As String = "", documentoInterno As String = ""
        ' La empresa sale de la sucursal del documento. El tipo y el folio del interno
        ' salen del catálogo y la numeración de las series, para que en el PDF aparezca
        ' con su serie ("Nota de venta C 937") y no un UUID.
        Using cmd As New NpgsqlCommand("SELECT d.cfdi_xml, d.sucursal_id, COALESCE(s.empresa_id,0), COALESCE(d.observaciones,''), COALESCE(u.nombre,''), " &
                "COALESCE(d.cfdi_estatus,''), COALESCE(td.nombre,'') || ' ' || " & FolioDocumento.FragmentoSql("d") & " " &
                "FROM ven_documentos d " &
                "LEFT JOIN sis_sucursales s ON s.id = d.sucursal_id " &
                "LEFT JOIN sis_usuarios u ON u.id = d.usuario_id " &
                "LEFT JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "WHERE d.id=@id", cn)
            ' The id is bound as a parameter rather than concatenated into the SQL text.
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using r = cmd.ExecuteReader(CommandBehavior.Default)
                ' A missing row is a hard error here, unlike ArmarDeTimbreNomina, which returns
                ' Nothing.
                If Not r.Read() Then Throw New InvalidOperationException("Documento no encontrado: " & CStr(documentoId))
                If Not r.IsDBNull(0) Then xml = r.GetString(0)
                ' A document without a branch gives suc = 0, which later skips the branch header
                ' lookup.
                suc = If(r.IsDBNull(1), 0, r.GetInt32(1))
                ' COALESCE in the query turns a missing branch or company into 0, so no null check
                ' is needed before GetInt32.
                empId = r.GetInt32(2)
                obsHtml = r.GetString(3)
                usuario = r.GetString(4)
                estatus = r.GetString(5)
                ' Trim removes the separator space the query always inserts, so an empty type name
                ' does not leave a leading blank.
                documentoInterno = r.GetString(6).Trim()
            End Using
        End Using
        ' XML passed by the caller wins over the stored column whenever it is not blank.
        If Not String.IsNullOrWhiteSpace(xmlDado) Then xml = xmlDado
        ' With neither a stored nor a passed XML there is nothing to render, so the call stops
        ' before Armar.
        If String.IsNullOrWhiteSpace(xml) Then Throw New InvalidOperationException("Este documento no tiene un CFDI timbrado.")
        ' Company 0 means the branch had none (or there was no branch); the session's active
        ' company is used instead, so Armar always gets a non-zero id to look up.
        If empId = 0 Then empId = Sesion.EmpresaActivaId
        ' Armar builds every fiscal key and list first; the lines below only add or overwrite
        ' values, so this order matters.
        Dim o = Armar(cn, xml, empId)
        ' Records the sales document id on the result after Armar, which does not set it.
        o.DocumentoId = documentoId
        ' d is the same dictionary object as o.Campos, so writes through d change the returned
        ' data.
        Dim d = o.Campos
        ' El encabezado de la sucursal (sucursal, domicilio, teléfono) no viene en el
        ' XML y se llena de la sucursal del documento.
        If suc > 0 Then
            ' Any failure while reading the branch header is swallowed: the three keys are then
            ' simply not written, and the rest of the data source still gets built.
            Try
                ' Case-insensitive so the keys read below match whatever casing
                ' LlenarEncabezadoDeSucursal uses.
                Dim encabezado As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                TicketServerPos.LlenarEncabezadoDeSucursal(cn, suc, encabezado)
                ' Only these three header keys are copied; anything else the helper writes into
                ' encabezado is ignored.
                For Each k In New String() {"sucursal", "domicilio", "telefono"}
                    Dim v As String = Nothing
                    ' Keys the helper did not supply are skipped; a Nothing value is stored as "".
                    If encabezado.TryGetValue(k, v) Then d(k) = If(v, "")
                Next
            Catch
            End Try
        End If
        ' El pie es no fiscal: no viene en el XML del CFDI y se toma del documento.
        d("observaciones") = obsHtml
        ' Overwrites nothing from the XML; these keys come only from the database row.
        d("usuario") = usuario
        ' Holds the trimmed "type name + folio" text built by the query.
        d("documento_interno") = documentoInterno
        ' Las observaciones de cada partida no son fiscales y no vienen en el XML: se
        ' toman de los renglones del documento, alineadas con los conceptos del XML por
        ' su orden, para que salgan como subrenglón bajo cada partida.
        Try
            ' One entry per detail row, read in renglon order so position i matches the i-th
            ' concept in the XML.
            Dim obsRows As New List(Of String)
            Using c3 = New NpgsqlCommand("SELECT COALESCE(observaciones,'') FROM ven_documentos_detalle " &
                "WHERE documento_id=@id ORDER BY renglon", cn)
                c3.Parameters.AddWithValue("@id", documentoId)
                Using q3 = c3.ExecuteReader(CommandBehavior.Default)
                    While q3.Read()
                        obsRows.Add(q3.GetString(0))
                    End While
                End Using
            End Using
            Dim conceptos As List(Of Dictionary(Of String, String)) = Nothing
            ' Observations are copied only when the counts match exactly; with a mismatch, such as
            ' 3 XML concepts and 4 detail rows, every concept keeps the empty
            ' observaciones_partida that Armar set.
            If o.Listas.TryGetValue("conceptos", conceptos) AndAlso conceptos.Count = obsRows.Count Then
                ' Pairs by index: detail row 0 goes to concept 1, row 1 to concept 2, and so on.
                For i = 0 To conceptos.Count - 1
                    conceptos(i)("observaciones_partida") = obsRows(i).Trim()
                Next
            End If
        Catch ex As Exception
            ' Unlike the branch header, a failure here is logged with the document id before it is
            ' ignored.
            Log.Warning(ex, "No se leyeron las observaciones de las partidas del documento {Documento}", documentoId)
        End Try
        ' The status banner is set only for a "CANCELADO" status in any letter case; any other
        ' status clears the key that Armar left empty.
        d("estatus") = If(estatus.ToUpperInvariant() = "CANCELADO",
            "*** CFDI CANCELADO ANTE EL SAT ***", "")
        Return o
    End Function

    ''' <summary>Lee el XML 4.0 timbrado y da su origen de datos: las llaves planas
    ''' del documento (mismo alfabeto que el de las ventas no fiscales, con los
    ''' datos del timbre) y sus listas: conceptos, impuestos, relacionados, pagos,
    ''' carta porte y nómina.</summary>
    Public Function Armar(cn As NpgsqlConnection, xml As String, empresaId As Integer) As OrigenDatosDocumento
        ' Builds the whole data source from the XML: flat keys in Campos, row lists in Listas,
        ' with several SAT descriptions looked up through cn.
        Dim doc As XDocument
        Try
            ' Parse errors are rethrown as ArgumentException with the parser's message, so callers
            ' see one exception type for unreadable input.
            doc = XDocument.Parse(xml)
        Catch ex As Exception
            Throw New ArgumentException("El XML no se puede leer: " & ex.Message)
        End Try
        Dim nsCfdi = GenerarPdfCfdi.nsCfdi
        Dim nsTfd = GenerarPdfCfdi.nsTfd
        Dim nsPago = GenerarPdfCfdi.nsPago20
        Dim comp = doc.Root
        ' The root must be cfdi:Comprobante in the CFDI 4.0 namespace held by
        ' GenerarPdfCfdi.nsCfdi; any other root, including an older version's namespace, is
        ' rejected.
        If comp Is Nothing OrElse comp.Name <> nsCfdi + "Comprobante" Then
            Throw New ArgumentException("No es un CFDI 4.0 (falta cfdi:Comprobante del namespace http://www.sat.gob.mx/cfd/4).")
        End If

        ' Local shortcut for GenerarPdfCfdi.Atrib; it is also called with elements that may be
        ' Nothing here (tfd, global_, receptor), and every result is stored directly as a key
        ' value.
        Dim at = Function(e As XElement, a As String) GenerarPdfCfdi.Atrib(e, a)
        ' Money formatter used throughout: a blank or whitespace amount gives "" instead of a
        ' formatted zero, so optional totals such as Descuento stay empty when absent.
        Dim m = Function(v As String) If(String.IsNullOrWhiteSpace(v), "", GenerarPdfCfdi.MonedaCfdi(v))

        Dim emisor = comp.Element(nsCfdi + "Emisor")
        Dim receptor = comp.Element(nsCfdi + "Receptor")
        Dim complemento = comp.Element(nsCfdi + "Complemento")
        ' The null-conditional makes tfd Nothing when there is no Complemento, instead of
        ' throwing.
        Dim tfd = complemento?.Element(nsTfd + "TimbreFiscalDigital")
        Dim tipo = at(comp, "TipoDeComprobante")
        Dim global_ = comp.Element(nsCfdi + "InformacionGlobal")

        ' EsCfdi marks this source as fiscal; the company id is stored for later use by the
        ' result's consumers.
        Dim o As New OrigenDatosDocumentoPos.OrigenDatosDocumento With {.EsCfdi = True, .EmpresaId = empresaId}
        o.Familia = FamiliaDe(tipo, global_ IsNot Nothing)
        ' TipoCodigo is set to the same text as Familia.
        o.TipoCodigo = o.Familia
        Dim d = o.Campos

        d("empresa") = at(emisor, "Nombre")
        d("rfc") = at(emisor, "Rfc")

        ' El correo y la página web de la empresa tienen que decir lo mismo que en las
        ' ventas no fiscales: salen de la ficha de la empresa (tes_empresas.correo y
        ' .pagina_web); si están vacíos salen vacíos.
        Try
            Using c2 As New NpgsqlCommand("SELECT COALESCE(correo,''), COALESCE(pagina_web,'') FROM tes_empresas WHERE id=@e", cn)
                c2.Parameters.AddWithValue("@e", empresaId)
                Using r2 = c2.ExecuteReader(CommandBehavior.Default)
                    If r2.Read() Then
                        d("correo_empresa") = r2.GetString(0)
                        d("web_empresa") = r2.GetString(1)
                    End If
                End Using
            End Using
        Catch
        End Try

        ' One title string feeds both titulo_cfdi and its alias tipo.
        Dim titulo = GenerarPdfCfdi.TituloPorTipo(tipo)
        d("titulo_cfdi") = titulo
        d("tipo") = titulo                    ' alias: el editor también ofrecía {tipo}
        d("version") = at(comp, "Version")
        d("serie") = at(comp, "Serie")
        d("folio_cfdi") = at(comp, "Folio")
        ' Serie and folio joined with a space and trimmed, e.g. Serie "A" with Folio "937" gives
        ' "A 937", Serie "" with Folio "937" gives "937", and both empty give "".
        Dim serieFolio = (at(comp, "Serie") & " " & at(comp, "Folio")).Trim()
        d("serie_folio") = serieFolio
        d("folio") = serieFolio               ' alias: clave {folio} del editor
        Dim fechaEmision = at(comp, "Fecha")
        d("fecha_emision") = GenerarPdfCfdi.FechaCfdi(fechaEmision)
        Dim dtFecha As Date
        ' The Fecha attribute is parsed with the invariant culture; on success fecha uses the
        ' app's date format and hora is 24-hour HH:mm.
        If Date.TryParse(fechaEmision, CultureInfo.InvariantCulture, DateTimeStyles.None, dtFecha) Then
            d("fecha") = dtFecha.ToString(FormatoPos.FormatoFecha)
            d("hora") = dtFecha.ToString("HH:mm")
        Else
            ' When the text cannot be parsed, the raw attribute goes into fecha and hora is left
            ' empty, so both keys always exist.
            d("fecha") = fechaEmision
            d("hora") = ""
        End If
        d("uuid") = at(tfd, "UUID")
        d("no_certificado") = at(comp, "NoCertificado")
        d("tipo_comprobante_clave") = tipo
        ' Type with its description, e.g. "I - " followed by DescripcionTipo's text; an empty type
        ' gives "" rather than a lone " - ".
        d("tipo_comprobante") = If(tipo = "", "", tipo & " - " & GenerarPdfCfdi.DescripcionTipo(tipo))
        d("exportacion") = GenerarPdfCfdi.DescExportacion(at(comp, "Exportacion"))
        Dim moneda = at(comp, "Moneda")
        d("moneda_clave") = moneda
        ' Unlike the other CatDesc calls, this one passes DescMoneda's text as a fourth argument.
        d("moneda") = GenerarPdfCfdi.CatDesc(cn, "cat_sat_moneda", moneda, GenerarPdfCfdi.DescMoneda(moneda))
        ' The exchange rate is shown only when the attribute is present and the currency is
        ' neither MXN nor XXX; otherwise the key is "".
        d("tipo_cambio") = If(at(comp, "TipoCambio") <> "" AndAlso moneda <> "MXN" AndAlso moneda <> "XXX", at(comp, "TipoCambio"), "")
        d("forma_pago_clave") = at(comp, "FormaPago")
        d("forma_pago") = GenerarPdfCfdi.CatDesc(cn, "cat_sat_forma_pago", at(comp, "FormaPago"))
        d("metodo_pago_clave") = at(comp, "MetodoPago")
        d("metodo_pago") = GenerarPdfCfdi.DescMetodoPago(at(comp, "MetodoPago"))
        d("condiciones_pago") = at(comp, "CondicionesDePago")
        d("lugar_expedicion") = at(comp, "LugarExpedicion")
        ' Copies the payment method key (e.g. PUE), not its description.
        d("condicion") = d("metodo_pago_clave")   ' alias: 'condicion' era la llave del PDF

        d("emisor_nombre") = at(emisor, "Nombre")
        d("emisor_rfc") = at(emisor, "Rfc")
        d("emisor_regimen_clave") = at(emisor, "RegimenFiscal")
        d("emisor_regimen") = GenerarPdfCfdi.CatDesc(cn, "cat_sat_regimen_fiscal", at(emisor, "RegimenFiscal"))
        d("receptor_nombre") = at(receptor, "Nombre")
        d("receptor_rfc") = at(receptor, "Rfc")
        d("receptor_regimen_clave") = at(receptor, "RegimenFiscalReceptor")
        d("receptor_regimen") = GenerarPdfCfdi.CatDesc(cn, "cat_sat_regimen_fiscal", at(receptor, "RegimenFiscalReceptor"))
        d("receptor_cp") = at(receptor, "DomicilioFiscalReceptor")
        d("uso_cfdi_clave") = at(receptor, "UsoCFDI")
        d("uso_cfdi") = GenerarPdfCfdi.CatDesc(cn, "cat_sat_uso_cfdi", at(receptor, "UsoCFDI"))
        ' Filled only when ResidenciaFiscal is present; NumRegIdTrib is then appended even if it
        ' is empty.
        d("receptor_residencia") = If(at(receptor, "ResidenciaFiscal") = "", "",
            at(receptor, "ResidenciaFiscal") & " · NumRegIdTrib " & at(receptor, "NumRegIdTrib"))
        ' Las llaves de contraparte permiten que una misma plantilla sirva para venta y
        ' compra. Por ahora sólo existe la venta, así que la contraparte es el receptor
        ' y la etiqueta dice "Receptor".
        d("contraparte_etiqueta") = "Receptor"
        ' These aliases copy the string values now; setting receptor_nombre again later would not
        ' change them.
        d("cliente") = d("receptor_nombre")               ' alias: clave {cliente} del editor
        d("contraparte_razon_social") = d("receptor_nombre")
        d("contraparte_rfc") = d("receptor_rfc")
        d("contraparte_cp") = d("receptor_cp")

        ' Every information-global key is written even without InformacionGlobal, so templates can
        ' reference them on any CFDI.
        d("global_periodicidad") = If(global_ Is Nothing, "", GenerarPdfCfdi.DescPeriodicidad(at(global_, "Periodicidad")))
        d("global_meses") = at(global_, "Meses")
        d("global_anio") = at(global_, "Año")
        ' Combined line, e.g. "Periodicidad <desc> · Meses 01 · Año 2024"-style text built from
        ' the three keys above; empty when there is no InformacionGlobal.
        d("informacion_global") = If(global_ Is Nothing, "",
            "Periodicidad " & d("global_periodicidad") & " · Meses " & d("global_meses") & " · Año " & d("global_anio"))

        ' CFDI relacionados: un renglón por cada grupo de relación.
        Dim relacionados As New List(Of Dictionary(Of String, String))
        ' One row per CfdiRelacionados group, not per UUID: a group with two CfdiRelacionado
        ' children gives one row whose uuids is "uuid1, uuid2".
        For Each re In comp.Elements(nsCfdi + "CfdiRelacionados")
            relacionados.Add(Fila({"tipo_relacion", GenerarPdfCfdi.DescTipoRelacion(cn, at(re, "TipoRelacion"))},
                {"tipo_relacion_clave", at(re, "TipoRelacion")}, {"uuids", String.Join(", ", re.Elements(nsCfdi + "CfdiRelacionado").[Select](Function(x) at(x, "UUID")))}))
        Next
        ' The list is stored even when empty, so a {#relacionados} block simply renders no rows.
        o.Listas("relacionados") = relacionados

        ' Conceptos: mismo orden que la tabla de conceptos del PDF
        Dim conceptos As New List(Of Dictionary(Of String, String))
        ' 1-based running number, written to each concept's consecutivo key.
        Dim c As Integer = 0
        ' A missing Conceptos element gives an empty sequence instead of a null reference.
        For Each it In If(comp.Element(nsCfdi + "Conceptos")?.Elements(nsCfdi + "Concepto"), Enumerable.Empty(Of XElement)())
            c += 1
            Dim uniClave = at(it, "ClaveUnidad")
            ' The XML's Unidad text is preferred; only when it is empty is the description looked
            ' up in the unit catalog by ClaveUnidad.
            Dim uniDesc = If(at(it, "Unidad") <> "", at(it, "Unidad"), GenerarPdfCfdi.CatSoloDesc(cn, "cat_sat_clave_unidad", uniClave))
            ' Los traslados y retenciones del renglón, uno por línea.
            Dim imp As List(Of String) = GenerarPdfCfdi.LineasImpuestosConcepto(it)
            ' Fila builds each row as a case-insensitive dictionary; codigo and precio repeat
            ' no_identificacion and valor_unitario under the editor's older names.
            conceptos.Add(Fila({"consecutivo", c.ToString()},
                {"clave_prod_serv", at(it, "ClaveProdServ")},
                {"no_identificacion", at(it, "NoIdentificacion")},
                {"codigo", at(it, "NoIdentificacion")},
                {"cantidad", GenerarPdfCfdi.Cantidad(at(it, "Cantidad"))},
                {"clave_unidad", uniClave},
                {"unidad_nombre", uniDesc},
                {"unidad", (uniClave & " " & uniDesc).Trim()},
                {"descripcion", at(it, "Descripcion")},
                {"valor_unitario", GenerarPdfCfdi.MonedaCfdi(at(it, "ValorUnitario"), 4)},      ' 4 decimales: lo que trae el XML
                {"precio", GenerarPdfCfdi.MonedaCfdi(at(it, "ValorUnitario"), 4)},      ' alias: {^conceptos.precio}
                {"descuento", m(at(it, "Descuento"))},
                {"importe", m(at(it, "Importe"))},
                {"objeto_imp", at(it, "ObjetoImp")},                                        ' objeto de impuesto del concepto
                {"impuestos_concepto", String.Join(vbLf, imp)},                    ' traslados/retenciones del renglón, uno por línea
                {"observaciones_partida", ""}))     ' no viene en el XML; se llena de los renglones del documento
        Next
        ' Stored before ArmarDeDocumento runs, which later fills observaciones_partida in these
        ' same dictionaries.
        o.Listas("conceptos") = conceptos
        ' piezas counts concept rows, not the sum of their quantities: three concepts of 10 units
        ' each give "3".
        d("piezas") = conceptos.Count.ToString("N0", FormatoPos.Proveedor)

        d("subtotal") = m(at(comp, "SubTotal"))
        d("descuento") = m(at(comp, "Descuento"))
        d("total") = m(at(comp, "Total"))
        ' The amount in words is left empty for payment complements (type P) and is computed from
        ' the raw Total and the currency for every other type.
        d("importe_letra") = If(tipo = "P", "", GenerarPdfCfdi.ImporteConLetra(at(comp, "Total"), moneda))

        ' Los impuestos en dos formas: la lista plana (para el {#impuestos}) y
        ' las agrupadas por clase (traslados y retenciones). Cada impuesto sale en su
        ' propia fila con su nombre y su tasa; el exento sale con importe 0.00 y la
        ' retención sale en negativo en el importe con texto.
        Dim impuestos As New List(Of Dictionary(Of String, String))
        ' Kept apart so templates can print transfers and withholdings in separate blocks while
        ' {#impuestos} shows both.
        Dim traslados As New List(Of Dictionary(Of String, String))
        Dim retenciones As New List(Of Dictionary(Of String, String))
        ' Despite the name, this is the comprobante-level Impuestos node, holding both Traslados
        ' and Retenciones.
        Dim tras = comp.Element(nsCfdi + "Impuestos")
        ' Written before the Nothing check, so both totals exist (possibly empty) even without an
        ' Impuestos node.
        d("total_trasladados") = m(at(tras, "TotalImpuestosTrasladados"))
        d("total_retenidos") = m(at(tras, "TotalImpuestosRetenidos"))
        If tras IsNot Nothing Then
            For Each t In If(tras.Element(nsCfdi + "Traslados")?.Elements(nsCfdi + "Traslado"), Enumerable.Empty(Of XElement)())
                Dim nom = GenerarPdfCfdi.NombreImpuesto(at(t, "Impuesto"))
                ' Exact, case-sensitive match on the TipoFactor text "Exento".
                Dim exento = at(t, "TipoFactor") = "Exento"
                ' An exempt transfer shows tasa "Exento", label "<name> exento" and importe
                ' "0.00"; otherwise the label appends the untrimmed DetalleTasa text to the name
                ' while tasa stores it trimmed.
                Dim filaImp = Fila({"impuesto", nom},
                    {"tasa", If(exento, "Exento", GenerarPdfCfdi.DetalleTasa(t).Trim())},
                    {"etiqueta", If(exento, nom & " exento", nom & GenerarPdfCfdi.DetalleTasa(t))},
                    {"base", m(at(t, "Base"))},
                    {"importe", If(exento, "0.00", m(at(t, "Importe")))},
                    {"importe_texto", "$" & If(exento, "0.00", m(at(t, "Importe")))},
                    {"clase", "Traslado"})
                ' The same dictionary object goes into both lists, so a later change to a row in
                ' one list shows up in the other.
                traslados.Add(filaImp)
                impuestos.Add(filaImp)
            Next
            For Each rt In If(tras.Element(nsCfdi + "Retenciones")?.Elements(nsCfdi + "Retencion"), Enumerable.Empty(Of XElement)())
                Dim nom = GenerarPdfCfdi.NombreImpuesto(at(rt, "Impuesto"))
                ' Withholdings have no rate or base; importe stays unsigned and only importe_texto
                ' carries the minus, e.g. "-$16.16".
                Dim filaImp = Fila({"impuesto", nom},
                    {"tasa", ""},
                    {"etiqueta", "Retención " & nom},
                    {"base", ""},
                    {"importe", m(at(rt, "Importe"))},
                    {"importe_texto", "-$" & m(at(rt, "Importe"))},
                    {"clase", "Retención"})
                ' Shared object again: this row is both in retenciones and in impuestos.
                retenciones.Add(filaImp)
                impuestos.Add(filaImp)
            Next
        End If
        o.Listas("impuestos") = impuestos
        o.Listas("traslados") = traslados
        o.Listas("retenciones") = retenciones
        ' The impuestos key holds only the transferred total; withholdings are not subtracted.
        d("impuestos") = d("total_trasladados")

        ' Complemento de pagos: los pagos y los documentos que cada uno respalda.
        Dim pagos As New List(Of Dictionary(Of String, String))
        Dim doctos As New List(Of Dictionary(Of String, String))
        ' Nothing both when there is no Complemento and when it has no pago20 Pagos element.
        Dim pagosCte = complemento?.Element(nsPago + "Pagos")
        If pagosCte IsNot Nothing Then
            ' 1-based payment counter; every related document row stores it in "pago" to show
            ' which payment it belongs to.
            Dim cp = 0
            For Each pg In pagosCte.Elements(nsPago + "Pago")
                cp += 1
                Dim monedaP = at(pg, "MonedaP")
                pagos.Add(Fila({"pago", cp.ToString()},
                    {"fecha_pago", GenerarPdfCfdi.FechaCfdi(at(pg, "FechaPago"))},
                    {"forma_pago", GenerarPdfCfdi.CatDesc(cn, "cat_sat_forma_pago", at(pg, "FormaDePagoP"))},
                    {"formapago", GenerarPdfCfdi.CatDesc(cn, "cat_sat_forma_pago", at(pg, "FormaDePagoP"))},    ' alias legado
                    {"moneda_pago", monedaP & If(at(pg, "TipoCambioP") <> "" AndAlso monedaP <> "MXN",
                                                   " · Tipo de cambio " & at(pg, "TipoCambioP"), "")},
                    {"monto", m(at(pg, "Monto"))},
                    {"importe", m(at(pg, "Monto"))},                                                ' alias legado
                    {"num_operacion", at(pg, "NumOperacion")},
                    {"referencia", at(pg, "NumOperacion")}))                                        ' alias legado
                ' Related documents of all payments go into one flat doctos list, in document
                ' order, tied to their payment only by the pago number.
                For Each dr In pg.Elements(nsPago + "DoctoRelacionado")
                    doctos.Add(Fila({"pago", cp.ToString()},     ' a qué pago pertenece este documento
                        {"uuid", at(dr, "IdDocumento")},
                        {"serie_folio", (at(dr, "Serie") & " " & at(dr, "Folio")).Trim()},
                        {"parcialidad", at(dr, "NumParcialidad")},
                        {"saldo_anterior", m(at(dr, "ImpSaldoAnt"))},
                        {"importe_pagado", m(at(dr, "ImpPagado"))},
                        {"saldo_insoluto", m(at(dr, "ImpSaldoInsoluto"))},
                        {"objeto_imp", at(dr, "ObjetoImpDR")}))
                Next
            Next
            ' Totales may be absent; the keys below are then filled from at(pt, ...) with pt
            ' Nothing.
            Dim pt = pagosCte.Element(nsPago + "Totales")
            d("pagos_monto_total") = m(at(pt, "MontoTotalPagos"))
            ' The IVA 16% summary appears only when TotalTrasladosBaseIVA16 is present, as "Base
            ' $<base> · IVA 16% $<tax>".
            d("pagos_iva16") = If(at(pt, "TotalTrasladosBaseIVA16") = "", "",
                "Base $" & m(at(pt, "TotalTrasladosBaseIVA16")) & " · IVA 16% $" & m(at(pt, "TotalTrasladosImpuestoIVA16")))
        Else
            ' Without a payment complement both keys are still written as "", so templates always
            ' find them.
            d("pagos_monto_total") = ""
            d("pagos_iva16") = ""
        End If
        ' Both lists are stored even when empty, like the other lists.
        o.Listas("pagos") = pagos
        o.Listas("doctos") = doctos

        ' Carta Porte: un renglón de texto por cada ubicación y por cada mercancía, en
        ' su propia lista. Los elementos se buscan por su nombre local, sin importar la
        ' versión del complemento.
        Dim cpUbic As New List(Of Dictionary(Of String, String))
        Dim cpMerc As New List(Of Dictionary(Of String, String))
        ' Matches by local name only, so any CartaPorte namespace is accepted; only the first such
        ' element is read.
        Dim cartaPorte = complemento?.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "CartaPorte")
        If cartaPorte IsNot Nothing Then
            Dim ubics = cartaPorte.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Ubicaciones")
            ' A missing Ubicaciones element yields an empty sequence, and only children whose
            ' local name is Ubicacion are used.
            For Each u In If(ubics?.Elements().Where(Function(e) e.Name.LocalName = "Ubicacion"), Enumerable.Empty(Of XElement)())
                Dim dom = u.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Domicilio")
                ' Row text shaped as "<TipoUbicacion>: <RFC> -- <Municipio>, <Estado> CP
                ' <CodigoPostal>"; when there is no Domicilio the place parts are read from a
                ' Nothing element.
                cpUbic.Add(Fila({"texto", at(u, "TipoUbicacion") & ": " & at(u, "RFCRemitenteDestinatario") &
                    " -- " & at(dom, "Municipio") & ", " & at(dom, "Estado") & " CP " & at(dom, "CodigoPostal")}))
            Next
            Dim mercs = cartaPorte.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Mercancias")
            For Each merc In If(mercs?.Elements().Where(Function(e) e.Name.LocalName = "Mercancia"), Enumerable.Empty(Of XElement)())
                ' Row text shaped as "<BienesTransp> -- <Descripcion> (<Cantidad> <ClaveUnidad>)",
                ' e.g. a quantity of 2 in unit XBX ends with "(2 XBX)".
                cpMerc.Add(Fila({"texto", at(merc, "BienesTransp") & " -- " & at(merc, "Descripcion") &
                    " (" & at(merc, "Cantidad") & " " & at(merc, "ClaveUnidad") & ")"}))
            Next
        End If
        ' Written even for CFDI without Carta Porte, as empty lists.
        o.Listas("cp_ubicaciones") = cpUbic
        o.Listas("cp_mercancias") = cpMerc

        ' Nómina 1.2: los datos y las listas del complemento, con las mismas claves
        ' que el editor ofrece.
        LeerNomina12(cn, complemento, d, o.Listas, m)

        ' Timbre
        d("fecha_certificacion") = GenerarPdfCfdi.FechaCfdi(at(tfd, "FechaTimbrado"))
        d("rfc_pac") = at(tfd, "RfcProvCertif")
        d("no_certificado_sat") = at(tfd, "NoCertificadoSAT")
        d("sello_cfd") = at(tfd, "SelloCFD")
        d("sello_sat") = at(tfd, "SelloSAT")
        ' The original string of the stamp is built only when a TimbreFiscalDigital exists;
        ' otherwise "".
        d("cadena_original") = If(tfd Is Nothing, "", GenerarPdfCfdi.ArmarCadenaOriginalTfd(tfd))
        ' The verification URL is built from the raw Total, both RFCs, the UUID and the CFD seal.
        d("qr_url") = GenerarPdfCfdi.ArmarUrlVerificacion(
            at(comp, "Total"), at(emisor, "Rfc"), at(receptor, "Rfc"),
            at(tfd, "UUID"), at(tfd, "SelloCFD"))
        d("leyenda_cfdi") = LeyendaCfdi

        ' Armar always leaves the status empty; only ArmarDeDocumento can set the cancellation
        ' banner.
        d("estatus") = ""
        Return o
    End Function

    ''' <summary>
    ''' Las llaves y las listas del complemento de nómina 1.2: encabezado, datos del
    ''' trabajador, percepciones, deducciones, otros pagos, incapacidades y los
    ''' renglones combinados para el editor.
    ''' </summary>
    Private Sub LeerNomina12(cn As NpgsqlConnection, complemento As XElement,
            c As Dictionary(Of String, String), listas As Dictionary(Of String, List(Of Dictionary(Of String, String))),
            m As Func(Of String, String))
        ' Reads the payroll 1.2 complement into keys of c and lists of listas; every key and list
        ' is written even when there is no Nomina element, so templates never miss a key.
        Dim nom As XNamespace = nsNomina12
        Dim at = Function(e As XElement, a As String) GenerarPdfCfdi.Atrib(e, a)
        ' Nothing when the CFDI has no Complemento or no nomina12 Nomina; the reads below then see
        ' Nothing parents.
        Dim nomina = complemento?.Element(nom + "Nomina")
        Dim emi = nomina?.Element(nom + "Emisor")
        Dim rec = nomina?.Element(nom + "Receptor")
        Dim f = Function(v As String) As String
                    Dim d As Date
                    Return If(Date.TryParse(v, CultureInfo.InvariantCulture, DateTimeStyles.None, d), d.ToString(FormatoPos.FormatoFecha), If(v, ""))
                End Function

        ' Encabezado de la nómina
        Dim tipoNom = at(nomina, "TipoNomina")
        ' O and E get their names, e.g. "O - Ordinaria"; any other code keeps the code with an
        ' empty description, such as "X - ".
        c("nomina_tipo") = If(tipoNom = "", "", tipoNom & " - " & If(tipoNom = "O", "Ordinaria", If(tipoNom = "E", "Extraordinaria", "")))
        c("fecha_pago") = f(at(nomina, "FechaPago"))
        c("fecha_inicial_pago") = f(at(nomina, "FechaInicialPago"))
        c("fecha_final_pago") = f(at(nomina, "FechaFinalPago"))
        ' "<start> al <end>" from the already formatted dates, but only when a Nomina element
        ' exists.
        c("periodo_pago") = If(nomina Is Nothing, "", c("fecha_inicial_pago") & " al " & c("fecha_final_pago"))
        c("dias_pagados") = at(nomina, "NumDiasPagados")
        c("total_percepciones") = m(at(nomina, "TotalPercepciones"))
        c("total_deducciones") = m(at(nomina, "TotalDeducciones"))
        c("total_otros_pagos") = m(at(nomina, "TotalOtrosPagos"))
        c("registro_patronal") = at(emi, "RegistroPatronal")

        ' El trabajador
        c("curp") = at(rec, "Curp")
        c("nss") = at(rec, "NumSeguridadSocial")
        c("fecha_inicio_rel_laboral") = f(at(rec, "FechaInicioRelLaboral"))
        ' The attribute name keeps its diaeresis, exactly as it appears in the XML.
        c("antiguedad") = at(rec, "Antigüedad")
        c("tipo_contrato") = at(rec, "TipoContrato")
        c("tipo_jornada") = at(rec, "TipoJornada")
        c("tipo_regimen") = at(rec, "TipoRegimen")
        c("num_empleado") = at(rec, "NumEmpleado")
        c("departamento") = at(rec, "Departamento")
        c("puesto") = at(rec, "Puesto")
        c("riesgo_puesto") = at(rec, "RiesgoPuesto")
        Dim perPago = at(rec, "PeriodicidadPago")
        ' Code with its name, e.g. "04" gives "04 - Quincenal"; an unknown code gives "<code> - ".
        c("periodicidad_pago") = If(perPago = "", "", perPago & " - " & DescPeriodicidadPago(perPago))
        c("banco") = at(rec, "Banco")
        c("cuenta_bancaria") = at(rec, "CuentaBancaria")
        c("salario_base_cot") = m(at(rec, "SalarioBaseCotApor"))
        c("salario_diario_integrado") = m(at(rec, "SalarioDiarioIntegrado"))
        c("clave_ent_fed") = at(rec, "ClaveEntFed")
        ' Relies on Armar having written receptor_nombre before this call.
        c("empleado") = c("receptor_nombre")

        ' Percepciones, sus totales y su lista
        Dim perc = nomina?.Element(nom + "Percepciones")
        ' Totals of the Percepciones node, empty when that node is absent.
        c("total_sueldos") = m(at(perc, "TotalSueldos"))
        c("total_gravado") = m(at(perc, "TotalGravado"))
        c("total_exento") = m(at(perc, "TotalExento"))
        Dim percepciones As New List(Of Dictionary(Of String, String))
        For Each p In If(perc?.Elements(nom + "Percepcion"), Enumerable.Empty(Of XElement))
            ' El importe de cada percepción es gravado más exento. La suma se saca en
            ' Decimal, no en double: así el 13953.75 no sale 13953.750000000002.
            Dim gr As Decimal = 0, ex As Decimal = 0
            ' A missing or unparseable amount leaves the variable at 0, so "1500.50" gravado with
            ' no exento attribute adds up to 1500.50.
            Decimal.TryParse(at(p, "ImporteGravado"), NumberStyles.Any, CultureInfo.InvariantCulture, gr)
            Decimal.TryParse(at(p, "ImporteExento"), NumberStyles.Any, CultureInfo.InvariantCulture, ex)
            percepciones.Add(Fila(
                {"tipo", at(p, "TipoPercepcion")},
                {"clave", at(p, "Clave")},
                {"concepto", at(p, "Concepto")},
                {"gravado", m(at(p, "ImporteGravado"))},
                {"exento", m(at(p, "ImporteExento"))},
                {"importe", GenerarPdfCfdi.MonedaCfdi((gr + ex).ToString(CultureInfo.InvariantCulture))}))
        Next
        ' The list is stored even when empty, as are all the payroll lists below.
        listas("percepciones") = percepciones

        Dim ded = nomina?.Element(nom + "Deducciones")
        ' Deduction totals, empty when there is no Deducciones node.
        c("total_otras_deducciones") = m(at(ded, "TotalOtrasDeducciones"))
        c("total_impuestos_retenidos") = m(at(ded, "TotalImpuestosRetenidos"))
        Dim deducciones As New List(Of Dictionary(Of String, String))
        For Each d1 In If(ded?.Elements(nom + "Deduccion"), Enumerable.Empty(Of XElement))
            deducciones.Add(Fila(
                {"tipo", at(d1, "TipoDeduccion")}, {"clave", at(d1, "Clave")}, {"concepto", at(d1, "Concepto")}, {"importe", m(at(d1, "Importe"))}))
        Next
        listas("deducciones") = deducciones

        ' Los otros pagos, con el subsidio causado que viene en el subsidio al empleo.
        Dim otros As New List(Of Dictionary(Of String, String))
        For Each op In If(nomina?.Element(nom + "OtrosPagos")?.Elements(nom + "OtroPago"), Enumerable.Empty(Of XElement))
            ' Only an OtroPago with a SubsidioAlEmpleo child can yield subsidy text.
            Dim sub_ = op.Element(nom + "SubsidioAlEmpleo")
            otros.Add(Fila(
                {"tipo", at(op, "TipoOtroPago")},
                {"clave", at(op, "Clave")},
                {"concepto", at(op, "Concepto")},
                {"importe", m(at(op, "Importe"))},
                {"subsidio_causado", SubsidioCausado(sub_, m)}))
        Next
        listas("otros_pagos") = otros

        ' Incapacidades
        Dim incapacidades As New List(Of Dictionary(Of String, String))
        ' Each incapacity becomes one row of days, type and amount.
        For Each inc In If(nomina?.Element(nom + "Incapacidades")?.Elements(nom + "Incapacidad"), Enumerable.Empty(Of XElement))
            incapacidades.Add(Fila(
                {"dias", at(inc, "DiasIncapacidad")}, {"tipo", at(inc, "TipoIncapacidad")}, {"importe", m(at(inc, "ImporteMonetario"))}))
        Next
        listas("incapacidades") = incapacidades

        ' Percepciones y otros pagos de un lado, deducciones del otro, uno por renglón,
        ' para el bloque {#renglones_nomina} del editor.
        Dim renglones As New List(Of Dictionary(Of String, String))
        ' Left column: all perceptions in XML order, then all other payments, each labeled "<tipo>
        ' <concepto>", the latter with " (otro pago)" appended.
        Dim percs As List(Of Tuple(Of String, String)) =
            percepciones.Select(Function(p) Tuple.Create(p("tipo") & " " & p("concepto"), p("importe"))).Concat(
                otros.Select(Function(o1) Tuple.Create(o1("tipo") & " " & o1("concepto") & " (otro pago)", o1("importe")))).ToList()
        ' Row count is the longer side: 3 perceptions plus 1 other payment against 2 deductions
        ' give 4 rows, the last two with empty deduction columns; with nothing on either side no
        ' rows are added.
        For i = 0 To Math.Max(percs.Count, deducciones.Count) - 1
            renglones.Add(Fila(
                {"percepcion", If(i < percs.Count, percs(i).Item1.Trim(), "")},
                {"importe_percepcion", If(i < percs.Count, "$" & percs(i).Item2, "")},
                {"deduccion", If(i < deducciones.Count, (deducciones(i)("tipo") & " " & deducciones(i)("concepto")).Trim(), "")},
                {"importe_deduccion", If(i < deducciones.Count, "$" & deducciones(i)("importe"), "")}))
        Next
        listas("renglones_nomina") = renglones

        ' Needs total from Armar; the comprobante total is taken as the net pay.
        c("neto") = c("total")    ' el total del comprobante ya es el neto a pagar
    End Sub

    ''' <summary>El subsidio causado del otro pago de subsidio al empleo, como texto.
    ''' Vacío si no hay.</summary>
    Private Function SubsidioCausado(sub_ As XElement, m As Func(Of String, String)) As String
        ' Takes an optional SubsidioAlEmpleo element; no element gives "".
        If sub_ Is Nothing Then Return ""
        Dim causado = GenerarPdfCfdi.Atrib(sub_, "SubsidioCausado")
        Dim v As Decimal
        ' A missing, unparseable or zero SubsidioCausado also gives "", so "0.00" prints nothing.
        If Not Decimal.TryParse(causado, NumberStyles.Any, CultureInfo.InvariantCulture, v) OrElse v = 0D Then Return ""
        ' The original attribute text is formatted, not the parsed Decimal.
        Return "Subsidio causado $" & m(causado)
    End Function

    ''' <summary>
    ''' Maps the payment periodicity code to its name; any code not listed, including an empty one,
    ''' gives "".
    ''' </summary>
    Private Function DescPeriodicidadPago(clave As String) As String
        Select Case clave
            Case "01" : Return "Diario"
            Case "02" : Return "Semanal"
            Case "03" : Return "Catorcenal"
            Case "04" : Return "Quincenal"
            Case "05" : Return "Mensual"
            Case "06" : Return "Bimestral"
            Case "07" : Return "Unidad obra"
            Case "08" : Return "Comisión"
            Case "09" : Return "Precio alzado"
            Case "10" : Return "Decenal"
            Case "99" : Return "Otra periodicidad"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Loads a payroll stamp's XML and user, builds the data source with Armar, and records the
    ''' stamp id and user; returns Nothing when the stamp is not found or fails the branch filter.
    ''' </summary>
    Public Function ArmarDeTimbreNomina(cn As NpgsqlConnection, timbreId As Long) As OrigenDatosDocumento
        ' Both default to "", which the COALESCE in the query also guarantees for null columns.
        Dim xml = "", usuario = ""
        ' Branch filter fragment from the session for the prenomina's sucursal_id; empty means no
        ' restriction.
        Dim sc = Sesion.FragmentoFiltroSucursales("p.sucursal_id")
        Using cmd As New NpgsqlCommand("SELECT COALESCE(t.xml,''), COALESCE(t.usuario,'') " &
            "FROM nom_fiscal_timbres t LEFT JOIN nom_prenominas p ON p.id = t.prenomina_id " &
            "WHERE t.id=@id" & If(sc = "", "", " AND (p.sucursal_id IS NULL OR " & sc.Substring(6)), cn)
            cmd.Parameters.AddWithValue("@id", timbreId)
            Using r = cmd.ExecuteReader(CommandBehavior.Default)
                ' Unlike ArmarDeDocumento, a missing or filtered-out row is not an error here.
                If Not r.Read() Then Return Nothing
                xml = r.GetString(0) : usuario = r.GetString(1)
            End Using
        End Using
        ' A stamp row whose XML column is empty or null stops here, before Armar.
        If xml = "" Then Throw New InvalidOperationException("Ese recibo de nómina no tiene el XML timbrado.")
        ' Uses the session's active company, raised to 1 when that id is 0 or less.
        Dim o = Armar(cn, xml, Math.Max(1, Sesion.EmpresaActivaId))
        o.DocumentoId = timbreId
        ' Overwrites nothing fiscal; usuario is not filled by Armar.
        o.Campos("usuario") = usuario
        Return o
    End Function

    ''' <summary>
    ''' Builds one row from key/value pairs: each inner array's first item is the key and its second
    ''' the value, a Nothing value becomes "", and a repeated key keeps its last value.
    ''' </summary>
    Private Function Fila(ParamArray pares As String()()) As Dictionary(Of String, String)
        ' Case-insensitive, so templates may write {Importe} or {importe} for the same cell.
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In pares : d(p(0)) = If(p(1), "") : Next
        Return d
    End Function

    ''' <summary>
    ''' El vocabulario de llaves del CFDI 4.0 para el diseñador de documentos:
    ''' grupo, clave y su explicación. Para ofrecer una llave nueva basta agregar
    ''' un renglón.
    ''' </summary>
    Public Function Vocabulario() As List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
        ' Produces the designer's list of fields in the order they are added; it describes keys
        ' only and does not check them against Armar's output, and aliases such as folio, cliente
        ' or precio are filled but not listed.
        Dim li As New List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
        ' Shared helper that appends one DTO per call, keeping group, key name and explanation
        ' together.
        Dim a As Action(Of String, String, String) =
            Sub(grupo, nombre, que) li.Add(New OrigenDatosDocumentoPos.CampoVocabularioDTO() With {
                .Grupo = grupo, .Nombre = nombre, .Descripcion = que})

        ' Group names in braces such as "{#conceptos}" name a list; the other groups hold flat
        ' keys.
        a("Comprobante", "titulo_cfdi", "FACTURA, NOTA DE CRÉDITO, COMPLEMENTO DE PAGO o CARTA PORTE (según el XML)")
        a("Comprobante", "serie_folio", "Serie y folio del CFDI")
        a("Comprobante", "uuid", "Folio fiscal (UUID) del timbre")
        a("Comprobante", "fecha_emision", "Fecha y hora de emisión dd/MM/aaaa HH:mm:ss")
        a("Comprobante", "fecha", "Fecha de emisión dd/MM/aaaa")
        a("Comprobante", "hora", "Hora de emisión HH:mm")
        a("Comprobante", "no_certificado", "No. de certificado del emisor")
        a("Comprobante", "tipo_comprobante", "Tipo de comprobante con descripción (I - Ingreso)")
        a("Comprobante", "exportacion", "Exportación con descripción")
        a("Comprobante", "moneda", "Moneda con descripción (MXN - Peso Mexicano)")
        a("Comprobante", "tipo_cambio", "Tipo de cambio (vacío en MXN)")
        a("Comprobante", "forma_pago", "Forma de pago con descripción")
        a("Comprobante", "metodo_pago", "Método de pago con descripción (PUE / PPD)")
        a("Comprobante", "condiciones_pago", "Condiciones de pago")
        a("Comprobante", "lugar_expedicion", "Lugar de expedición (CP)")
        a("Comprobante", "informacion_global", "Información global (factura global): periodicidad, meses, año")

        a("Emisor", "emisor_nombre", "Nombre del emisor")
        a("Emisor", "emisor_rfc", "RFC del emisor")
        a("Emisor", "emisor_regimen", "Régimen fiscal del emisor con descripción")

        a("Receptor", "receptor_nombre", "Nombre del receptor")
        a("Receptor", "receptor_rfc", "RFC del receptor")
        a("Receptor", "receptor_regimen", "Régimen fiscal del receptor con descripción")
        a("Receptor", "receptor_cp", "Domicilio fiscal del receptor (CP)")
        a("Receptor", "uso_cfdi", "Uso del CFDI con descripción")
        a("Receptor", "receptor_residencia", "Residencia fiscal y NumRegIdTrib (extranjeros)")

        a("Totales", "subtotal", "Subtotal")
        a("Totales", "descuento", "Descuento (vacío si no hay)")
        a("Totales", "total", "Total")
        a("Totales", "total_trasladados", "Total de impuestos trasladados")
        a("Totales", "total_retenidos", "Total de impuestos retenidos")
        a("Totales", "importe_letra", "El total con letra")

        a("Timbre", "fecha_certificacion", "Fecha y hora de certificación")
        a("Timbre", "rfc_pac", "RFC del proveedor de certificación")
        a("Timbre", "no_certificado_sat", "No. de certificado del SAT")
        a("Timbre", "leyenda_cfdi", "«Este documento es una representación impresa de un CFDI.»")

        ' No fiscales (en el XML no vienen, pero son las mismas llaves que usa
        ' el PDF de las ventas no fiscales: la plantilla que las usa vale
        ' para los dos).
        a("No fiscal (de la base)", "empresa", "Nombre del emisor (igual que emisor_nombre)")
        a("No fiscal (de la base)", "domicilio", "Domicilio de la sucursal que emitió")
        a("No fiscal (de la base)", "telefono", "Teléfono de la sucursal")
        a("No fiscal (de la base)", "correo_empresa", "Correo de la empresa")
        a("No fiscal (de la base)", "web_empresa", "Página web de la empresa")
        a("No fiscal (de la base)", "observaciones", "Observaciones del documento de venta")
        a("No fiscal (de la base)", "usuario", "Quién capturó")
        a("No fiscal (de la base)", "documento_interno", "Tipo y folio del documento de venta interno")

        ' Keys read inside a {#conceptos} block, one row per concept, matching the names Armar
        ' puts in each row.
        a("{#conceptos}", "consecutivo", "1, 2, 3...")
        a("{#conceptos}", "clave_prod_serv", "Clave de producto o servicio SAT")
        a("{#conceptos}", "no_identificacion", "No. de identificación (código del artículo)")
        a("{#conceptos}", "cantidad", "Cantidad")
        a("{#conceptos}", "clave_unidad", "Clave de unidad SAT")
        a("{#conceptos}", "unidad", "Clave de unidad y su nombre (E48 Unidad de servicio)")
        a("{#conceptos}", "descripcion", "Descripción")
        a("{#conceptos}", "valor_unitario", "Valor unitario (hasta 4 decimales, como lo trae el XML)")
        a("{#conceptos}", "descuento", "Descuento del concepto")
        a("{#conceptos}", "importe", "Importe")
        a("{#conceptos}", "objeto_imp", "Objeto de impuesto")
        a("{#conceptos}", "impuestos_concepto", "Traslados y retenciones del concepto, uno por renglón")
        a("{#conceptos}", "observaciones_partida", "Observaciones de la partida (no fiscal, de la captura); para el subrenglon")

        ' Both transfers and withholdings appear in this block; importe_texto carries the sign.
        a("{#impuestos}", "etiqueta", "IVA 16% / IVA exento / Retención ISR")
        a("{#impuestos}", "importe_texto", "$206.90 o -$16.16 (la retención resta)")
        a("{#impuestos}", "impuesto", "IVA, ISR, IEPS")
        a("{#impuestos}", "tasa", "16% o Exento")
        a("{#impuestos}", "importe", "Importe sin signo")

        a("{#relacionados}", "tipo_relacion", "Tipo de relación con descripción")
        a("{#relacionados}", "uuids", "UUID relacionados, separados por coma")

        a("{#pagos}", "fecha_pago", "Fecha del pago")
        a("{#pagos}", "forma_pago", "Forma de pago con descripción")
        a("{#pagos}", "moneda_pago", "Moneda del pago (y tipo de cambio)")
        a("{#pagos}", "monto", "Monto del pago")
        a("{#pagos}", "num_operacion", "Número de operación")

        ' pago ties each related document to its payment's 1-based number.
        a("{#doctos}", "uuid", "UUID de la factura pagada")
        a("{#doctos}", "serie_folio", "Serie y folio de la factura pagada")
        a("{#doctos}", "parcialidad", "Número de parcialidad")
        a("{#doctos}", "saldo_anterior", "Saldo anterior")
        a("{#doctos}", "importe_pagado", "Importe pagado")
        a("{#doctos}", "saldo_insoluto", "Saldo insoluto")
        a("{#doctos}", "objeto_imp", "Objeto de impuesto del documento")
        a("{#doctos}", "pago", "A qué pago pertenece (1, 2...)")

        ' Flat keys, empty when the CFDI has no payment complement.
        a("Totales de pagos", "pagos_monto_total", "Monto total de los pagos")
        a("Totales de pagos", "pagos_iva16", "Base e IVA 16% de los pagos")

        Return li
    End Function

    ''' <summary>
    ''' El vocabulario de la nómina CFDI 4.0: el del comprobante, el emisor y el
    ''' receptor son los mismos de cualquier CFDI (sin los bloques de pagos, doctos
    ''' e impuestos), más el encabezado de la nómina, los datos del trabajador y
    ''' sus listas.
    ''' </summary>
    Public Function VocabularioNomina() As List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
        ' Starts from the general vocabulary and then adds the payroll groups, so any change to
        ' Vocabulario also reaches this list.
        Dim li As New List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
        ' Groups are removed by prefix; the plain "Totales" group stays because it does not start
        ' with "Totales de pagos".
        li.AddRange(Vocabulario().Where(
            Function(x) Not x.Grupo.StartsWith("{#pagos}") AndAlso Not x.Grupo.StartsWith("{#doctos}") AndAlso
                        Not x.Grupo.StartsWith("Totales de pagos") AndAlso Not x.Grupo.StartsWith("{#impuestos}")))
        ' Same appending helper as in Vocabulario, writing into this list.
        Dim a As Action(Of String, String, String) =
            Sub(grupo, nombre, que) li.Add(New OrigenDatosDocumentoPos.CampoVocabularioDTO() With {
                .Grupo = grupo, .Nombre = nombre, .Descripcion = que})

        ' Payroll header keys, filled by LeerNomina12.
        a("Nómina", "nomina_tipo", "Tipo de nómina (O - Ordinaria / E - Extraordinaria)")
        ' Only the payroll fecha_pago key is offered here; the {#pagos} group with the same key
        ' name was filtered out above.
        a("Nómina", "fecha_pago", "Fecha de pago")
        a("Nómina", "fecha_inicial_pago", "Inicio del periodo pagado")
        a("Nómina", "fecha_final_pago", "Fin del periodo pagado")
        a("Nómina", "periodo_pago", "Del … al …")
        a("Nómina", "dias_pagados", "Número de días pagados")
        a("Nómina", "periodicidad_pago", "Periodicidad (04 - Quincenal)")
        a("Nómina", "total_percepciones", "Total de percepciones")
        a("Nómina", "total_deducciones", "Total de deducciones")
        a("Nómina", "total_otros_pagos", "Total de otros pagos")
        a("Nómina", "total_gravado", "Total gravado")
        a("Nómina", "total_exento", "Total exento")
        a("Nómina", "total_impuestos_retenidos", "ISR retenido")
        a("Nómina", "total_otras_deducciones", "Otras deducciones")
        a("Nómina", "neto", "Neto (el total del comprobante)")
        a("Nómina", "registro_patronal", "Registro patronal")

        ' Worker data keys, each read from the nomina12 Receptor.
        a("Trabajador", "empleado", "Nombre (el del receptor)")
        a("Trabajador", "num_empleado", "No. de empleado")
        a("Trabajador", "curp", "CURP")
        a("Trabajador", "nss", "Número de seguridad social")
        a("Trabajador", "puesto", "Puesto")
        a("Trabajador", "departamento", "Departamento")
        a("Trabajador", "fecha_inicio_rel_laboral", "Inicio de la relación laboral")
        a("Trabajador", "antiguedad", "Antigüedad (formato del SAT: P52W)")
        a("Trabajador", "tipo_contrato", "Tipo de contrato (clave SAT)")
        a("Trabajador", "tipo_jornada", "Tipo de jornada (clave SAT)")
        a("Trabajador", "tipo_regimen", "Tipo de régimen (clave SAT)")
        a("Trabajador", "riesgo_puesto", "Riesgo del puesto")
        a("Trabajador", "salario_base_cot", "Salario base de cotización")
        a("Trabajador", "salario_diario_integrado", "Salario diario integrado")
        a("Trabajador", "clave_ent_fed", "Entidad federativa")
        a("Trabajador", "banco", "Banco")
        a("Trabajador", "cuenta_bancaria", "Cuenta bancaria")

        ' Per-row keys of the perception list; importe is the Decimal sum computed in
        ' LeerNomina12.
        a("{#percepciones}", "tipo", "Tipo de percepción SAT")
        a("{#percepciones}", "clave", "Clave interna")
        a("{#percepciones}", "concepto", "Concepto")
        a("{#percepciones}", "gravado", "Importe gravado")
        a("{#percepciones}", "exento", "Importe exento")
        a("{#percepciones}", "importe", "Gravado + exento")

        a("{#deducciones}", "tipo", "Tipo de deducción SAT")
        a("{#deducciones}", "clave", "Clave interna")
        a("{#deducciones}", "concepto", "Concepto")
        a("{#deducciones}", "importe", "Importe")

        ' The clave key that LeerNomina12 writes for other payments is not offered here.
        a("{#otros_pagos}", "tipo", "Tipo de otro pago SAT")
        a("{#otros_pagos}", "concepto", "Concepto")
        a("{#otros_pagos}", "importe", "Importe")
        a("{#otros_pagos}", "subsidio_causado", "Subsidio al empleo causado")

        ' Un renglón por percepción u otro pago en el lado izquierdo y la
        ' deducción en el derecho.
        a("{#renglones_nomina}", "percepcion", "Percepción u otro pago (lado izquierdo)")
        a("{#renglones_nomina}", "importe_percepcion", "Su importe, con $")
        a("{#renglones_nomina}", "deduccion", "Deducción (lado derecho)")
        a("{#renglones_nomina}", "importe_deduccion", "Su importe, con $")

        ' Rows of the incapacities list.
        a("{#incapacidades}", "dias", "Días de incapacidad")
        a("{#incapacidades}", "tipo", "Tipo de incapacidad")
        a("{#incapacidades}", "importe", "Importe monetario")

        Return li
    End Function

End Module

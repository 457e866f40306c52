' Runs end-to-end CFDI scenarios against a real server process. EntornoCfdi builds the run's
' environment once: a database named by process id, three stub HTTP services (PAC, SAT, portal) on
' loopback ports, a test certificate made with openssl, and a copy of the server pointed at all of
' them. Each test first calls EntornoCfdi.Preparar, which returns False when TELTAREL_TEST_PG is
' unset, so the test ends without checking anything. Tests then seed rows directly through
' Conexion and drive the server through Api or Bytes with the admin's bearer token. After the
' class, the FinCfdi fixture calls Terminar, which kills the server and drops the database and the
' temp folder.
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>The CFDI jobs through the server's API from the admin's session, against the PAC, SAT and
''' portal stand-ins (stubs/pac, stubs/sat, stubs/portal) hosted here on free loopback ports; the server makes its
''' database as it starts.</summary>
<Collection("BaseDeDatos")>
Public Class FacturacionTests
    Implements IClassFixture(Of FinCfdi)

    <Fact>
    Public Sub Ticket_SeFacturaYTimbraYDaSuPdfYXml()
        ' Every test calls Preparar because other tests in the same collection, such as
        ' EsquemaTests, point Conexion at their own databases. The heavy setup still runs only on
        ' the first call.
        If Not EntornoCfdi.Preparar() Then Return
        ' The ticket is 100 plus 16% VAT, so the invoice total is 116.00, the value asserted in
        ' the XML below.
        Dim r = EntornoCfdi.Facturada(100D)
        Dim id = r.GetProperty("documentoId").GetInt64()
        ' This uses Bytes rather than Api because these two routes return raw XML and PDF bodies,
        ' not JSON.
        Dim xml = Text.Encoding.UTF8.GetString(EntornoCfdi.Bytes("GET", "/api/facturacion/" & id & "/cfdi-xml"))
        Assert.Contains("UUID=""" & r.GetProperty("uuid").GetString() & """", xml)
        Assert.Contains("Total=""116.00""", xml)
        Dim pdf = EntornoCfdi.Bytes("GET", "/api/facturacion/" & id & "/cfdi-pdf")
        ' The PDF is checked only by its first four ASCII bytes, the header that every PDF file
        ' starts with.
        Assert.Equal("%PDF", Text.Encoding.ASCII.GetString(pdf, 0, 4))
    End Sub

    <Fact>
    Public Sub Factura_SeCancelaAnteElPacConLaFichaDelSupervisor()
        If Not EntornoCfdi.Preparar() Then Return
        Dim id = EntornoCfdi.Facturada(100D).GetProperty("documentoId").GetInt64()
        ' The supervisor authorization is bound to the operation, the table and this document's
        ' id. The returned ficha is what the cancel request must carry.
        Dim ficha = EntornoCfdi.Api("POST", "/api/sesion/autorizar-supervisor", New With {.Usuario = "admin", .Password = "TeltaRel2026", .Operacion = "CANCELAR_CFDI", .Entidad = "ven_documentos", .EntidadId = id.ToString()}).GetProperty("ficha").GetString()
        Dim c = EntornoCfdi.Api("POST", "/api/facturacion/cancelar", New With {.DocumentoId = id, .Motivo = "02", .UsuarioId = EntornoCfdi.AdminId, .Ficha = ficha})
        Assert.True(c.GetProperty("exitoso").GetBoolean(), c.GetProperty("mensajeError").GetString())
        ' Besides the server's success flag, the stored cfdi_estatus is read directly to confirm
        ' that the cancellation was saved.
        Assert.Equal("CANCELADO", EntornoCfdi.Valor("SELECT cfdi_estatus FROM ven_documentos WHERE id=" & id))
    End Sub

    <Fact>
    Public Sub FacturaGlobal_DeTicketsDePublicoEnGeneralSeTimbra()
        If Not EntornoCfdi.Preparar() Then Return
        ' Both tickets pass Nothing as client, so their cliente_id is NULL. The global invoice is
        ' created first and stamped in a separate call.
        Dim globalId = EntornoCfdi.Api("POST", "/api/facturacion/factura-global", New With {.TicketIds = {EntornoCfdi.Ticket(Nothing, 50D), EntornoCfdi.Ticket(Nothing, 30D)}, .UsuarioId = EntornoCfdi.AdminId}).GetProperty("documentoId").GetInt64()
        Dim r = EntornoCfdi.Api("POST", "/api/facturacion/timbrar", New With {.DocumentoId = globalId, .UsuarioId = EntornoCfdi.AdminId})
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensajeError").GetString())
        Dim xml = r.GetProperty("xml").GetString()
        Assert.Contains("InformacionGlobal", xml)
        Assert.Contains("Rfc=""XAXX010101000""", xml)
        ' Totals: 50 + 8.00 VAT = 58.00 and 30 + 4.80 VAT = 34.80, together 92.80.
        Assert.Contains("Total=""92.80""", xml)
    End Sub

    <Fact>
    Public Sub FacturaGlobal_NoTomaUnTicketCancelado()
        If Not EntornoCfdi.Preparar() Then Return
        Dim cancelado = EntornoCfdi.Ticket(Nothing, 40D)
        ' Valor is used here only to run the UPDATE, and its scalar result is ignored.
        EntornoCfdi.Valor("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=" & cancelado)
        ' A non-success status makes Bytes fail its Assert, and ThrowsAny catches that assertion
        ' exception. So any rejection by the server satisfies this line.
        Assert.ThrowsAny(Of Exception)(Sub() EntornoCfdi.Api("POST", "/api/facturacion/factura-global", New With {.TicketIds = {cancelado}, .UsuarioId = EntornoCfdi.AdminId}))
        ' Confirms that the rejected request left no global-detail row pointing at the cancelled
        ' ticket.
        Assert.Equal("0", EntornoCfdi.Valor("SELECT count(*) FROM ven_documentos_global_detalle WHERE documento_id=" & cancelado))
    End Sub

    <Fact>
    Public Sub ComplementoDePago_DeUnaFacturaTimbradaSeTimbra()
        If Not EntornoCfdi.Preparar() Then Return
        ' 200 plus 16% VAT gives a 232 invoice, which the payment inserted below settles in full.
        Dim factura = EntornoCfdi.Facturada(200D)
        Dim cobro As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The payment document (type DE0101, status APLICADO, total 232) is inserted directly,
            ' with the same client and admin user as the invoice.
            cobro = CLng(EntornoCfdi.Escalar(cn, "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, cliente_id, usuario_id, moneda_id, fecha, total, estatus) SELECT id, 1, 1, " & EntornoCfdi.ClienteId & ", " & EntornoCfdi.AdminId & ", 1, now(), 232, 'APLICADO' FROM ven_tipos_documento WHERE codigo='DE0101' RETURNING id"))
            EntornoCfdi.Ejecutar(cn, "INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe, recibido) SELECT " & cobro & ", id, 232, 232 FROM cat_formas_pago WHERE clave_sat='03'")
            ' This application row links the payment to the stamped invoice. The complement is
            ' built from such links, which is why the invoice UUID must appear in its XML.
            EntornoCfdi.Ejecutar(cn, "INSERT INTO cxc_documentos_aplicaciones (documento_pago_id, documento_cargo_id, importe_aplicado, fecha, usuario_id) VALUES (" & cobro & ", " & factura.GetProperty("documentoId").GetInt64() & ", 232, now(), " & EntornoCfdi.AdminId & ")")
        End Using
        Dim r = EntornoCfdi.Api("POST", "/api/facturacion/timbrar-complemento-pago", New With {.DocumentoCobroId = cobro, .UsuarioId = EntornoCfdi.AdminId})
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensajeError").GetString())
        Assert.Contains("TipoDeComprobante=""P""", r.GetProperty("xml").GetString())
        Assert.Contains(factura.GetProperty("uuid").GetString(), r.GetProperty("xml").GetString())
    End Sub

    ''' <summary>A payment receipt relating 200 documents, and a Carta Porte of 200 goods: each needs more than
    ''' two sheets, so the PDF takes a third sheet instead of drawing its rows past the bottom of the first.</summary>
    <Fact>
    Public Sub ComplementosLargos_PasanDeHoja()
        ' No server is needed here, so Preparar is skipped and the connection goes to the database
        ' named in TELTAREL_TEST_PG itself.
        If String.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")) Then Return
        ' Each related document gets a fresh GUID and its index as folio. Two hundred of them
        ' overflow two sheets.
        Dim docs = String.Concat(Enumerable.Range(1, 200).Select(Function(i) $"<pago20:DoctoRelacionado IdDocumento=""{Guid.NewGuid()}"" Folio=""{i}"" NumParcialidad=""1"" ImpSaldoAnt=""10"" ImpPagado=""10"" ImpSaldoInsoluto=""0"" ObjetoImpDR=""01""/>"))
        Dim pago = "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" xmlns:pago20=""http://www.sat.gob.mx/Pagos20"" TipoDeComprobante=""P"" Total=""0""><cfdi:Complemento><pago20:Pagos>" &
            "<pago20:Pago FechaPago=""2025-01-01T00:00:00"" FormaDePagoP=""03"" MonedaP=""MXN"" Monto=""2000"">" & docs & "</pago20:Pago></pago20:Pagos></cfdi:Complemento></cfdi:Comprobante>"
        Dim bienes = String.Concat(Enumerable.Range(1, 200).Select(Function(i) $"<cartaporte31:Mercancia BienesTransp=""10101500"" Descripcion=""Bien {i}"" Cantidad=""1"" ClaveUnidad=""H87""/>"))
        Dim cartaPorte = "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/4"" xmlns:cartaporte31=""http://www.sat.gob.mx/CartaPorte31"" TipoDeComprobante=""T"" Total=""0""><cfdi:Complemento><cartaporte31:CartaPorte>" &
            "<cartaporte31:Mercancias>" & bienes & "</cartaporte31:Mercancias></cartaporte31:CartaPorte></cfdi:Complemento></cfdi:Comprobante>"
        Using cn As New NpgsqlConnection(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
            cn.Open()
            For Each comprobante In {pago, cartaPorte}
                ' GenerarPdfCfdi.Generar is called directly with hand-built XML, with no stamping
                ' step.
                Using ms As New MemoryStream(GenerarPdfCfdi.Generar(cn, comprobante, 1))
                    ' Import mode is enough to count pages. Three or more pages means the rows
                    ' were carried onto new sheets.
                    Assert.True(PdfSharp.Pdf.IO.PdfReader.Open(ms, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import).PageCount >= 3)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ReciboDeNomina_DeUnaPrenominaCerradaSeTimbra()
        If Not EntornoCfdi.Preparar() Then Return
        Dim prenomina, empleado As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Payroll stamping needs its own emitter configuration. It uses the same RFC as the
            ' test certificate so the uploaded CSD matches.
            EntornoCfdi.Ejecutar(cn, "INSERT INTO nom_fiscal_config (activo, es_default, rfc_emisor, nombre_emisor, regimen_fiscal_emisor, codigo_postal_expedicion, registro_patronal, serie, forma_pago, facturama_usuario, facturama_password, facturama_sandbox) " &
                "VALUES (true, true, '" & EntornoCfdi.Rfc & "', 'ESCUELA KEMPER URGATE', '601', '42501', 'B5510768108', 'N', '99', 'prueba', 'clave', true)")
            empleado = CInt(EntornoCfdi.Escalar(cn, "INSERT INTO nom_empleados (empresa_id, sucursal_id, nombre, apellido, rfc, curp, nss, fecha_ingreso, sueldo, tipo_pago, activo) VALUES (1, 1, 'XOCHILT', 'CASAS CHAVEZ', 'CACX7605101P8', 'CACX760510MGTSHC04', '10087654321', '2020-01-06', 350, 'SEMANAL', true) RETURNING id"))
            EntornoCfdi.Ejecutar(cn, "INSERT INTO nom_fiscal_empleados (empleado_id, activo, cfdi_use, codigo_postal, contrato_tipo_sat, regime_type, regimen_fiscal_receptor, riesgo_puesto, tipo_jornada, unionizado, entidad_federativa) VALUES (" & empleado & ", true, 'CN01', '36257', '01', '02', '605', '1', '01', false, 'GUA')")
            ' The pre-payroll covers the last seven days and is already CERRADA, the state this
            ' test stamps from.
            prenomina = CInt(EntornoCfdi.Escalar(cn, "INSERT INTO nom_prenominas (sucursal_id, fecha_inicio, fecha_fin, estado) VALUES (1, current_date - 6, current_date, 'CERRADA') RETURNING id"))
            ' A daily wage of 350 × 7 days = 2450, which is the net here and the Total asserted
            ' below.
            EntornoCfdi.Ejecutar(cn, "INSERT INTO nom_prenomina_detalle (prenomina_id, empleado_id, sucursal_id, sueldo_base, tipo_pago, dias_trabajados, neto) VALUES (" & prenomina & ", " & empleado & ", 1, 2450, 'SEMANAL', 7, 2450)")
        End Using
        ' The employee's contribution base is registered through the API before stamping.
        EntornoCfdi.Api("POST", "/api/nomina/fiscal/sbc", New With {.EmpleadoId = empleado, .Sbc = 366.5D, .VigenteDesde = New Date(2020, 1, 6)})
        Dim r = EntornoCfdi.Api("POST", "/api/nomina/fiscal/timbrar?prenominaId=" & prenomina & "&empleadoId=" & empleado)
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensajeError").GetString())
        ' The stored XML is fetched by the timbreId that the stamping call returned. This route
        ' wraps it in a JSON valor property.
        Dim xml = EntornoCfdi.Api("GET", "/api/nomina/fiscal/timbres/" & r.GetProperty("timbreId").GetInt64() & "/xml").GetProperty("valor").GetString()
        Assert.Contains("TipoDeComprobante=""N""", xml)
        Assert.Contains("Total=""2450.00""", xml)
    End Sub

    <Fact>
    Public Sub EstatusSat_DeUnUuidTimbradoYGuardadoEsVigente()
        If Not EntornoCfdi.Preparar() Then Return
        Dim uuid = EntornoCfdi.Facturada(120D).GetProperty("uuid").GetString()
        ' The stamped CFDI reaches the company's archive through the bulk download, as in the program.
        EntornoCfdi.Api("POST", "/api/sat/archivo/guardar", New With {.PaquetesBase64 = {Convert.ToBase64String(EntornoCfdi.Descargar())}, .RfcPropio = EntornoCfdi.Rfc})
        ' Two checks must both pass: the status request for the archived UUID must count it as
        ' vigente, and its fis_cfdi_descargados row must be updated.
        Dim e = EntornoCfdi.Api("POST", "/api/sat/archivo/estatus", New With {.Uuids = {uuid}})
        Assert.True(e.GetProperty("vigentes").GetInt32() = 1, e.ToString())
        Assert.Equal("Vigente", EntornoCfdi.Valor("SELECT estatus FROM fis_cfdi_descargados WHERE uuid='" & uuid & "'"))
    End Sub

    <Fact>
    Public Sub ArchivoSat_ElPaqueteGuardadoSeListaConSusImpuestos()
        If Not EntornoCfdi.Preparar() Then Return
        ' 150 plus 16% VAT gives 24 of transferred tax and none withheld, the two sums asserted
        ' below.
        Dim uuid = EntornoCfdi.Facturada(150D).GetProperty("uuid").GetString()
        EntornoCfdi.Api("POST", "/api/sat/archivo/guardar", New With {.PaquetesBase64 = {Convert.ToBase64String(EntornoCfdi.Descargar())}, .RfcPropio = EntornoCfdi.Rfc})
        ' The list as ClienteApiFacturacion.ListarArchivoCfdi asks for it.
        Dim lista = EntornoCfdi.Api("GET", "/api/sat/archivo?desde=" & Date.Today.AddDays(-1).ToString("yyyy-MM-dd") & "&hasta=" & Date.Today.AddDays(1).ToString("yyyy-MM-dd") & "&tipo=EMITIDO")
        ' Single fails the test when the UUID is absent or listed more than once. The match
        ' ignores letter case.
        Dim cfdi = lista.EnumerateArray().Single(Function(c) String.Equals(c.GetProperty("uuid").GetString(), uuid, StringComparison.OrdinalIgnoreCase))
        Assert.Equal(24D, cfdi.GetProperty("impuestosTrasladados").GetDecimal())
        Assert.Equal(0D, cfdi.GetProperty("impuestosRetenidos").GetDecimal())
        ' The download's request stands among the archive's ranges.
        Assert.Contains(EntornoCfdi.Api("GET", "/api/sat/archivo/rangos?tipo=EMITIDO").EnumerateArray(), Function(r) r.GetProperty("desde").GetDateTime() = Date.Today.AddDays(-1))
    End Sub

    <Fact>
    Public Sub DescargaMasiva_SeSolicitaYSuPaqueteTraeLosCfdiEmitidos()
        If Not EntornoCfdi.Preparar() Then Return
        Dim uuid = EntornoCfdi.Facturada(80D).GetProperty("uuid").GetString()
        ' The downloaded package is a zip whose entries are named by UUID plus .xml. The freshly
        ' stamped invoice must be one of them.
        Using zip As New IO.Compression.ZipArchive(New MemoryStream(EntornoCfdi.Descargar()))
            Assert.Contains(zip.Entries, Function(x) x.Name = uuid & ".xml")
        End Using
    End Sub

    <Fact>
    Public Sub Rfc_SeValidaEnElSatConElCodigoDeLaImagen()
        If Not EntornoCfdi.Preparar() Then Return
        ' The client's RFC is the one listed in padron.txt by Preparar, so the SAT stub knows it.
        Dim c = EntornoCfdi.Api("POST", "/api/clientes/validacion-sat/captcha", New With {.ClienteId = EntornoCfdi.ClienteId})
        Dim token = c.GetProperty("token").GetString()
        ' Checks the second byte of the decoded image against a fixed value.
        Assert.Equal(&H50, Convert.FromBase64String(c.GetProperty("imagenBase64").GetString())(1))
        ' A wrong code must come back as captchaIncorrecto without spending the token, since the
        ' same token is answered again below.
        Assert.True(EntornoCfdi.Api("POST", "/api/clientes/validacion-sat/captcha/responder", New With {.Token = token, .Captcha = "11111"}).GetProperty("captchaIncorrecto").GetBoolean())
        ' Captcha is the code Preparar wrote to captcha.txt, which the SAT stub reads.
        Dim r = EntornoCfdi.Api("POST", "/api/clientes/validacion-sat/captcha/responder", New With {.Token = token, .Captcha = EntornoCfdi.Captcha})
        Assert.True(r.GetProperty("validado").GetBoolean(), r.GetProperty("mensaje").GetString())
        ' sat_validado_en must be filled in. A NULL would come back as an empty string from
        ' Convert.ToString.
        Assert.NotEqual("", EntornoCfdi.Valor("SELECT sat_validado_en FROM cat_clientes WHERE id=" & EntornoCfdi.ClienteId))
    End Sub

    <Fact>
    Public Sub CatalogoSat_DeProductosYServiciosSeCargaDelAnexo20()
        If Not EntornoCfdi.Preparar() Then Return
        ' The catalogue file the SAT publishes, as the run gives it to the stand-in (xlsx content).
        Dim celdas = Function(v As String()) String.Concat(v.Select(Function(x) "<c t=""inlineStr""><is><t>" & x & "</t></is></c>"))
        ' The five parts make a minimal spreadsheet package: content types, package relationships,
        ' a workbook with one sheet named c_ClaveProdServ, the workbook's relationship, and the
        ' sheet itself in inline strings.
        Dim partes As New Dictionary(Of String, String) From {
            {"[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
            {"_rels/.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
            {"xl/workbook.xml", "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""c_ClaveProdServ"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
            {"xl/worksheets/sheet1.xml", "<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData><row>" & celdas({"c_ClaveProdServ", "Descripción", "Incluir IVA trasladado"}) &
                "</row><row>" & celdas({"14111500", "Papel de imprenta y papel de escribir", "Sí"}) & "</row><row>" & celdas({"01010101", "No existe en el catálogo", "Opcional"}) & "</row></sheetData></worksheet>"}}
        ' CarpetaSat is the folder the SAT stub works from, so a file under documentos there is
        ' what the server fetches.
        Directory.CreateDirectory(Path.Combine(EntornoCfdi.CarpetaSat, "documentos"))
        ' The file keeps an .xls name but holds the zip-based spreadsheet parts written below.
        Using zip = IO.Compression.ZipFile.Open(Path.Combine(EntornoCfdi.CarpetaSat, "documentos", "catCFDI_V_4_20260101.xls"), IO.Compression.ZipArchiveMode.Create)
            For Each p In partes
                Using w As New StreamWriter(zip.CreateEntry(p.Key).Open())
                    w.Write(p.Value)
                End Using
            Next
        End Using
        ' CStr(Nothing) gives the anonymous type a String property, so UrlDirecta is sent as an
        ' explicit null.
        Dim r = EntornoCfdi.Api("POST", "/api/catalogos-sat/actualizar-prod-serv", New With {.UrlDirecta = CStr(Nothing)})
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensaje").GetString())
        ' The sheet has one header row and two key rows. A count of 2 therefore means the header
        ' was not loaded as a key.
        Assert.Equal(2, r.GetProperty("clavesCargadas").GetInt32())
    End Sub

    <Fact>
    Public Sub TablasFiscales_SeAgreganLasDelPortalUnaVez()
        If Not EntornoCfdi.Preparar() Then Return
        ' The portal stub serves the tablas-fiscales.json written by Preparar. It holds a single
        ' item, hence one table added.
        Dim r = EntornoCfdi.Api("POST", "/api/nomina/fiscal/tablas/actualizar")
        Assert.Equal("nueva", r.GetProperty("estado").GetString())
        Assert.Equal(1, r.GetProperty("agregadas").GetInt32())
        ' Confirms that the item's daily value landed in the UMA table with its effective date.
        Assert.Equal("1", EntornoCfdi.Valor("SELECT count(*) FROM nom_fiscal_uma_valores WHERE vigente_desde='2031-02-01' AND valor_diario=117.31"))
        ' A second call with the same package adds nothing and reports the tables as current.
        Assert.Equal("al_dia", EntornoCfdi.Api("POST", "/api/nomina/fiscal/tablas/actualizar").GetProperty("estado").GetString())
    End Sub

    <Fact>
    Public Sub Csd_ConContrasenaEquivocadaDaElErrorDelCodigo()
        If Not EntornoCfdi.Preparar() Then Return
        ' The certificate is uploaded again with a key password other than the one it was
        ' encrypted with.
        Dim r = EntornoCfdi.CargarCsd("otra")
        Assert.False(r.GetProperty("exitoso").GetBoolean())
        ' Only the message prefix is fixed; the rest comes from the PAC stub's response.
        Assert.StartsWith("Facturama rechazo el CSD (400): ", r.GetProperty("mensajeError").GetString())
    End Sub

    <Fact>
    Public Sub LimiteDeEfectivo_EnUnaBaseNuevaEsElDeFabrica()
        If Not EntornoCfdi.Preparar() Then Return
        ' The setup configures no cash limit, so 2000 is the value a new database starts with.
        Assert.Equal(2000D, EntornoCfdi.Api("GET", "/api/facturacion/limite-efectivo").GetProperty("limite").GetDecimal())
    End Sub

    <Fact>
    Public Sub OperacionRepetida_ConElMismoIntentoDaLaRespuestaGuardada()
        If Not EntornoCfdi.Preparar() Then Return
        ' The same anonymous body, holding one ticket id, is sent twice.
        Dim cuerpo = New With {.TicketIds = {EntornoCfdi.Ticket(Nothing, 20D)}, .UsuarioId = EntornoCfdi.AdminId}
        ' The intent key travels in the X-TELTAREL-Intento header. A repeat with it must get the
        ' stored answer rather than create a second global invoice.
        Dim intento = Guid.NewGuid().ToString()
        Dim primera = EntornoCfdi.Api("POST", "/api/facturacion/factura-global", cuerpo, intento).GetProperty("documentoId").GetInt64()
        Assert.Equal(primera, EntornoCfdi.Api("POST", "/api/facturacion/factura-global", cuerpo, intento).GetProperty("documentoId").GetInt64())
    End Sub

End Class

''' <summary>
''' xUnit creates this fixture once for FacturacionTests and disposes it after the class's last
''' test. That is when the shared server and database are torn down.
''' </summary>
Public Class FinCfdi
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        EntornoCfdi.Terminar()
    End Sub
End Class

''' <summary>
''' Holds the state the whole run shares: ids and flags filled by Preparar, the server process, its
''' URL, and the HTTP client carrying the admin token.
''' </summary>
Friend Module EntornoCfdi
    ''' <summary>
    ''' The emitter RFC goes into the company row, the payroll configuration and the certificate
    ''' subject, so all three agree.
    ''' </summary>
    Friend Const Rfc As String = "EKU9003173C9"
    ''' <summary>
    ''' The key file is encrypted with this password in CrearCsd. CargarCsd succeeds with it, and
    ''' the wrong-password test expects failure with any other.
    ''' </summary>
    Friend Const Contrasena As String = "12345678a"
    Friend Const Captcha As String = "48213"
    ''' <summary>
    ''' Preparar fills these from the rows it inserts. Ticket and the client tests read them.
    ''' </summary>
    Friend ClienteId, ArticuloId As Integer
    ''' <summary>
    ''' The DER certificate bytes and encrypted key bytes, read back from the files CrearCsd writes.
    ''' </summary>
    Friend Cer, Key As Byte()
    ''' <summary>
    ''' Set only after the whole setup succeeds. If the first Preparar fails partway, the next
    ''' test's call repeats the setup.
    ''' </summary>
    Private listo As Boolean
    ' A database of this run's own: runs side by side don't drop each other's.
    Private ReadOnly nombre As String = "teltarel_cfdi_" & Environment.ProcessId

    Private Function Servidor() As String
        Return Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
    End Function

    ''' <summary>
    ''' Binding port 0 lets the OS assign a free loopback port. The port is read, then released for
    ''' the caller to bind.
    ''' </summary>
    Friend Function PuertoLibre() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>False without TELTAREL_TEST_PG. Points Conexion at this database on every call.</summary>
    Friend Function Preparar() As Boolean
        If String.IsNullOrWhiteSpace(Servidor()) Then Return False
        ' Host, port and credentials come from TELTAREL_TEST_PG; only the database name is
        ' replaced with this run's.
        Dim b As New NpgsqlConnectionStringBuilder(Servidor()) With {.Database = nombre}
        ' Loaded first, so a configuration file beside the tests can't take its place later.
        Conexion.CargarConfiguracionConexion()
        Conexion.Server = b.Host : Conexion.Puerto = b.Port.ToString() : Conexion.Usuario = b.Username
        Conexion.Password = b.Password : Conexion.BaseDatos = b.Database : Conexion.EsquemaEmpresa = "emp01"
        Conexion.ConfigurarComoServidor()
        ' Conexion is re-pointed above even on later calls. From here on, the setup runs only
        ' once.
        If listo Then Return True
        Using cn As New NpgsqlConnection(Servidor())
            cn.Open()
            ' WITH (FORCE) drops the database even if a leftover session from an earlier run is
            ' still connected.
            Ejecutar(cn, "DROP DATABASE IF EXISTS " & nombre & " WITH (FORCE)")
        End Using
        ' A GUID-named temp folder holds the stubs' files and the server copy. Terminar deletes
        ' it.
        datos = Path.Combine(Path.GetTempPath(), "teltarel-cfdi-" & Guid.NewGuid().ToString("N"))
        ' Each stub starts on its own free port. Its URL goes into an environment variable, which
        ' ArrancarServidor later hands to the server process.
        Dim pac = TELTAREL.Stubs.Pac.Crear(PuertoLibre(), Path.Combine(datos, "pac"))
        pac.StartAsync().GetAwaiter().GetResult()
        Environment.SetEnvironmentVariable("TELTAREL_PAC_URL", pac.Urls.First())
        ' What the SAT stand-in knows: the taxpayer register and the code its captcha image shows.
        File.WriteAllLines(Path.Combine(datos, "pac", "padron.txt"), {"URE180429TM6|UNIVERSIDAD ROBOTICA ESPANOLA|65000"})
        File.WriteAllText(Path.Combine(datos, "pac", "captcha.txt"), Captcha)
        ' The SAT stub shares the pac folder, so it reads the padron.txt and captcha.txt written
        ' just before it starts.
        Dim sat = TELTAREL.Stubs.Sat.Crear(PuertoLibre(), Path.Combine(datos, "pac"))
        sat.StartAsync().GetAwaiter().GetResult()
        Environment.SetEnvironmentVariable("TELTAREL_SAT_URL", sat.Urls.First())
        ' The maker's portal: stamp balance (starts with none) and the tax-table package the run gives.
        Directory.CreateDirectory(Path.Combine(datos, "portal"))
        ' One UMA item is the whole tax-table package. TablasFiscales_SeAgreganLasDelPortalUnaVez
        ' expects exactly this one addition and its daily value.
        File.WriteAllText(Path.Combine(datos, "portal", "tablas-fiscales.json"), "{""version"":""2031.1"",""items"":[{""tabla"":""uma"",""vigente_desde"":""2031-02-01"",""contenido"":{""valor_diario"":117.31,""valor_mensual"":3566.22,""valor_anual"":42794.64}}]}")
        Dim portal = TELTAREL.Stubs.Portal.Crear(PuertoLibre(), Path.Combine(datos, "portal"))
        portal.StartAsync().GetAwaiter().GetResult()
        Environment.SetEnvironmentVariable("TELTAREL_PORTAL", portal.Urls.First())
        ' Both portal variables point at the same stub.
        Environment.SetEnvironmentVariable("TELTAREL_PORTAL_TIMBRES", portal.Urls.First())
        ' CrearCsd must run before CargarCsd below, which needs Cer and Key. It also runs before
        ' the server starts.
        CrearCsd(datos)
        ' The server makes the database as it starts (base, then each module's structures and seeds).
        ArrancarServidor(datos)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The server created and seeded the database when it started, so these statements
            ' adjust its rows. Company id 1 gets the PAC credentials and sandbox mode.
            Ejecutar(cn, "UPDATE sis_empresa_configuracion SET facturama_usuario='prueba', facturama_api_key='clave', facturama_modo='SANDBOX' WHERE id=1")
            Ejecutar(cn, "UPDATE tes_empresas SET nombre_fiscal='ESCUELA KEMPER URGATE', rfc='" & Rfc & "', regimen_fiscal='601', codigo_postal='42501' WHERE id=1")
            ' The client's RFC, regime and postal code are the ones invoicing and RFC validation
            ' will use.
            ClienteId = CInt(Escalar(cn, "INSERT INTO cat_clientes (empresa_id, nombre, rfc, regimen_fiscal, cp_fiscal, uso_cfdi_default, activo) VALUES (1, 'UNIVERSIDAD ROBOTICA ESPANOLA', 'URE180429TM6', '601', '65000', 'G03', true) RETURNING id"))
            ' The article carries the same product key that the catalogue test loads. Ticket uses
            ' it as its only line.
            ArticuloId = CInt(Escalar(cn, "INSERT INTO cat_articulos (empresa_id, codigo, descripcion, clave_prod_serv_sat, clave_unidad_sat, objeto_impuesto, activo) VALUES (1, 'A1', 'Cuaderno', '14111500', 'H87', '02', true) RETURNING id"))
        End Using
        ' If this upload fails, the Assert throws and listo stays False.
        Dim csd = CargarCsd(Contrasena)
        Assert.True(csd.GetProperty("exitoso").GetBoolean(), csd.GetProperty("mensajeError").GetString())
        listo = True
        Return True
    End Function

    ''' <summary>A CSD like the SAT's: RFC in the subject (2.5.4.45), DER .cer, encrypted PKCS#8 DER .key.</summary>
    Private Sub CrearCsd(carpeta As String)
        ' Runs openssl in the given folder and fails the test with openssl's standard error when
        ' the exit code is nonzero.
        Dim correr = Sub(args As String)
                         Dim p = Process.Start(New ProcessStartInfo("openssl", args) With {.WorkingDirectory = carpeta, .RedirectStandardError = True})
                         p.WaitForExit()
                         Assert.True(p.ExitCode = 0, p.StandardError.ReadToEnd())
                     End Sub
        ' Makes a self-signed RSA 2048 certificate with an unencrypted PEM key, a fixed serial,
        ' and the RFC under x500UniqueIdentifier in the subject.
        correr("req -x509 -newkey rsa:2048 -nodes -set_serial 0x3330303031303030303030353030303033343136 -keyout k.pem -out c.pem -days 365 -subj ""/CN=ESCUELA KEMPER URGATE/x500UniqueIdentifier=" & Rfc & """")
        ' Converts the PEM certificate to DER, the .cer form.
        correr("x509 -in c.pem -outform DER -out c.cer")
        ' Re-encodes the private key as PKCS#8 DER, encrypted with AES-256-CBC under Contrasena.
        correr("pkcs8 -topk8 -in k.pem -outform DER -v2 aes-256-cbc -passout pass:" & Contrasena & " -out c.key")
        Cer = File.ReadAllBytes(Path.Combine(carpeta, "c.cer")) : Key = File.ReadAllBytes(Path.Combine(carpeta, "c.key"))
    End Sub

''' <summary>A paid point-of-sale ticket (VS0201) of one article with 16% VAT.</summary>
    Friend Function Ticket(clienteId As Integer?, subtotal As Decimal) As Long
        ' Math.Round on a Decimal rounds midpoints to even by default. For a subtotal of 100, the
        ' VAT is exactly 16.00.
        Dim iva = Math.Round(subtotal * 0.16D, 2)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The folio is the highest existing folio plus one, across all documents. The ticket
            ' is saved as fully paid (saldo 0, LIQUIDADO), and its document type is looked up by
            ' code VS0201.
            Dim id = CLng(Escalar(cn, "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, cliente_id, usuario_id, moneda_id, tipo_cambio, fecha, subtotal, descuento_total, impuesto_total, total, saldo, estatus, cfdi_metodo_pago, cfdi_forma_pago) " &
                "SELECT id, 1, (SELECT COALESCE(MAX(folio),0)+1 FROM ven_documentos), " & If(clienteId.HasValue, clienteId.Value.ToString(), "NULL") & ", " & AdminId & ", 1, 1, now(), " & subtotal & ", 0, " & iva & ", " & (subtotal + iva) & ", 0, 'LIQUIDADO', 'PUE', '01' FROM ven_tipos_documento WHERE codigo='VS0201' RETURNING id"))
            ' The single detail line repeats the header amounts: quantity 1, unit price and net
            ' equal to the subtotal, a 0.16 rate, and a line total of subtotal plus VAT.
            Ejecutar(cn, "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, cantidad, precio_unitario, importe_neto, descuento_importe, impuesto_id, impuesto_importe, impuesto_tasa, total_linea) VALUES (" &
                id & ", 1, " & ArticuloId & ", 'A1', 'Cuaderno', 1, " & subtotal & ", " & subtotal & ", 0, 1, " & iva & ", 0.16, " & (subtotal + iva) & ")")
            Return id
        End Using
    End Function

    Private proceso As Process
    Private datos As String

    ''' <summary>
    ''' The SAT stub's working folder, which is also the PAC stub's. The catalogue test drops its
    ''' file here.
    ''' </summary>
    Friend ReadOnly Property CarpetaSat As String
        Get
            Return Path.Combine(datos, "pac")
        End Get
    End Property

    ''' <summary>Stops the server and drops this run's database and folder.</summary>
    Friend Sub Terminar()
        ' Nothing was started if TELTAREL_TEST_PG was unset or setup failed before launch, so
        ' there is nothing to clean up.
        If proceso Is Nothing Then Return
        ' Kill(True) ends the whole process tree. The code then waits up to ten seconds before
        ' deleting the folder that holds the server's files.
        proceso.Kill(True)
        proceso.WaitForExit(10000)
        Directory.Delete(datos, True)
        Using cn As New NpgsqlConnection(Servidor())
            cn.Open()
            Ejecutar(cn, "DROP DATABASE IF EXISTS " & nombre & " WITH (FORCE)")
        End Using
    End Sub
    ''' <summary>
    ''' One client serves the whole run. ArrancarServidor puts the bearer token in its default
    ''' headers, so every later call is authenticated.
    ''' </summary>
    Private ReadOnly http As New Net.Http.HttpClient()
    Friend Url As String
    Friend AdminId As Integer

    ''' <summary>The server (a copy of Servidor/ beside the tests) on this database and a free port,
    ''' pointed at the stand-ins, logged in as the factory admin.</summary>
    Private Sub ArrancarServidor(datos As String)
        ' The server build is copied out of the test output so its appsettings can be rewritten
        ' without touching the original.
        Dim origen = Path.Combine(AppContext.BaseDirectory, "Servidor")
        Dim carpeta = Path.Combine(datos, "servidor")
        For Each f In Directory.GetFiles(origen, "*", SearchOption.AllDirectories)
            Dim destino = Path.Combine(carpeta, Path.GetRelativePath(origen, f))
            Directory.CreateDirectory(Path.GetDirectoryName(destino))
            File.Copy(f, destino)
        Next
        Dim puerto = PuertoLibre()
        Url = "http://127.0.0.1:" & puerto
        Dim b As New NpgsqlConnectionStringBuilder(Servidor()) With {.Database = nombre}
        ' The copied production settings are edited in place: the Conexion section gets this run's
        ' database, and Kestrel's HTTP endpoint gets the chosen port.
        Dim config = Text.Json.Nodes.JsonNode.Parse(File.ReadAllText(Path.Combine(carpeta, "appsettings.Production.json")))
        config("Conexion") = New Text.Json.Nodes.JsonObject From {{"Host", b.Host}, {"Puerto", CStr(b.Port)}, {"Usuario", b.Username}, {"Password", b.Password}, {"BaseDatos", b.Database}}
        config("Kestrel")("Endpoints")("Http")("Url") = Url
        File.WriteAllText(Path.Combine(carpeta, "appsettings.Production.json"), config.ToJsonString())
        Dim psi As New ProcessStartInfo("dotnet", "TELTAREL.Server.dll") With {.WorkingDirectory = carpeta, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' The child process receives the stubs' URLs from this process's environment, where
        ' Preparar set them.
        For Each v In {"TELTAREL_PAC_URL", "TELTAREL_SAT_URL", "TELTAREL_PORTAL", "TELTAREL_PORTAL_TIMBRES"}
            psi.Environment(v) = Environment.GetEnvironmentVariable(v)
        Next
        ' The HTTPS listener gets another port found free here.
        psi.Environment("TELTAREL_PUERTO_HTTPS") = CStr(PuertoLibre())
        proceso = Process.Start(psi)
        ' Output is read asynchronously so the redirected pipes keep draining while the server
        ' runs.
        proceso.BeginOutputReadLine() : proceso.BeginErrorReadLine()
        ' Waits up to 180 seconds for the HTTP port to accept a connection, retrying every 200 ms.
        Dim limite = Date.Now.AddSeconds(180)
        Do
            Try
                Using c As New TcpClient("127.0.0.1", puerto)
                End Using
                Exit Do
            Catch ex As SocketException When Date.Now < limite AndAlso Not proceso.HasExited
                Threading.Thread.Sleep(200)
            End Try
        Loop
        ' Logs in as the factory admin. The token and the user id from contexto are kept for all
        ' later calls.
        Dim sesion = Api("POST", "/api/sesion/login", New With {.Usuario = "admin", .Password = "TeltaRel2026"})
        http.DefaultRequestHeaders.Authorization = New Net.Http.Headers.AuthenticationHeaderValue("Bearer", sesion.GetProperty("token").GetString())
        AdminId = sesion.GetProperty("contexto").GetProperty("usuarioActualID").GetInt32()
    End Sub

    ''' <summary>Calls the server; the answer must be 200, and JSON here.</summary>
    Friend Function Api(metodo As String, ruta As String, Optional cuerpo As Object = Nothing, Optional intento As String = Nothing) As Text.Json.JsonElement
        ' Clone returns an element that does not depend on the parsed document, so callers can
        ' keep it.
        Return Text.Json.JsonDocument.Parse(Text.Encoding.UTF8.GetString(Bytes(metodo, ruta, cuerpo, intento))).RootElement.Clone()
    End Function

    ''' <summary>With <paramref name="intento"/>, the request carries it as the client's X-TELTAREL-Intento.</summary>
    Friend Function Bytes(metodo As String, ruta As String, Optional cuerpo As Object = Nothing, Optional intento As String = Nothing) As Byte()
        ' The route is appended to Url, the server's loopback address and port.
        Using req As New Net.Http.HttpRequestMessage(New Net.Http.HttpMethod(metodo), Url & ruta)
            ' JsonContent uses the web serializer defaults, so the anonymous types' property names
            ' go out camel-cased.
            If cuerpo IsNot Nothing Then req.Content = Net.Http.Json.JsonContent.Create(cuerpo)
            If intento IsNot Nothing Then req.Headers.Add("X-TELTAREL-Intento", intento)
            Using r = http.Send(req)
                ' The body is read before the status check so that a failure message can include
                ' it.
                Dim datos = r.Content.ReadAsByteArrayAsync().Result
                ' IsSuccessStatusCode accepts any 2xx status.
                Assert.True(r.IsSuccessStatusCode, metodo & " " & ruta & ": " & CInt(r.StatusCode) & " " & Text.Encoding.UTF8.GetString(datos))
                Return datos
            End Using
        End Using
    End Function

    Friend Function CargarCsd(contrasenaLlave As String) As Text.Json.JsonElement
        Return Api("POST", "/api/facturacion/cargar-csd", New With {.EmpresaId = 1, .CertificadoBase64 = Convert.ToBase64String(Cer), .LlaveBase64 = Convert.ToBase64String(Key), .ContrasenaLlave = contrasenaLlave})
    End Function

    Friend Function Facturada(subtotal As Decimal) As Text.Json.JsonElement
        ' Invoices one new ticket for the run's client. A failed invoicing call fails the calling
        ' test here.
        Dim r = Api("POST", "/api/facturacion/factura-tickets", New With {.TicketIds = {Ticket(ClienteId, subtotal)}, .UsuarioId = AdminId})
        Assert.True(r.GetProperty("exitoso").GetBoolean(), r.GetProperty("mensajeError").GetString())
        Return r
    End Function

    ''' <summary>Bulk download of today's issued CFDIs with the e.firma (the test CSD): request,
    ''' verify, and the one package's zip.</summary>
    Friend Function Descargar() As Byte()
        ' The test CSD also serves as the e.firma. The same three fields go into each of the three
        ' requests.
        Dim firma = New With {.CerBase64 = Convert.ToBase64String(Cer), .KeyBase64 = Convert.ToBase64String(Key), .Contrasena = Contrasena}
        ' The range runs from yesterday to tomorrow, so today's stamped invoices fall inside it.
        ' ArchivoSat_ElPaqueteGuardadoSeListaConSusImpuestos later looks for this Desde among the
        ' archive's ranges.
        Dim s = Api("POST", "/api/sat/descarga/solicitar", New With {firma.CerBase64, firma.KeyBase64, firma.Contrasena, .Desde = Date.Today.AddDays(-1), .Hasta = Date.Today.AddDays(1), .Emitidos = True})
        Dim v = Api("POST", "/api/sat/descarga/verificar", New With {firma.CerBase64, firma.KeyBase64, firma.Contrasena, .IdSolicitud = s.GetProperty("idSolicitud").GetString()})
        ' Verification must report state "3" before a package id is read. Only the first package
        ' is fetched.
        Assert.Equal("3", v.GetProperty("estadoSolicitud").GetString())
        Dim p = Api("POST", "/api/sat/descarga/paquete", New With {firma.CerBase64, firma.KeyBase64, firma.Contrasena, .IdPaquete = v.GetProperty("paquetes")(0).GetString()})
        ' codEstatus must be "5000". The package arrives base64-encoded and is returned as zip
        ' bytes.
        Assert.Equal("5000", p.GetProperty("codEstatus").GetString())
        Return Convert.FromBase64String(p.GetProperty("contenidoBase64").GetString())
    End Function

    ''' <summary>
    ''' Opens a fresh connection for each call. A NULL or missing row comes back as an empty string.
    ''' </summary>
    Friend Function Valor(sql As String) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Convert.ToString(Escalar(cn, sql))
        End Using
    End Function

    Friend Sub Ejecutar(cn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Function Escalar(cn As NpgsqlConnection, sql As String) As Object
        Using cmd As New NpgsqlCommand(sql, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function
End Module

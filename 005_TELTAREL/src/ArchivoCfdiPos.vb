Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports Npgsql
Imports Serilog

''' <summary>
''' Archivo de CFDI: toma los XML descargados del SAT y los guarda en la base
''' separados como EMITIDOS (los que emitio el RFC propio) y RECIBIDOS.
'''
''' Es diferente de todo lo del SAT: lo del SAT es del GOBIERNO (por internet);
''' esto es de la EMPRESA (desde su computadora). El control de quien es el
''' emitido y quien el recibido es el RFC propio configurado en Empresa.
''' </summary>
Public Module ArchivoCfdiPos

    ''' <summary>
    ''' The timbre is searched in this fixed namespace anywhere in the document, independent of the
    ''' root's namespace used for Emisor, Receptor and the rest. Only the first TimbreFiscalDigital
    ''' found is used.
    ''' </summary>
    Private Const TimbreNs As String = "http://www.sat.gob.mx/TimbreFiscalDigital"

    ' Pedazo del SQL que detecta si un CFDI archivado "esta en el sistema".
    ' Se reutiliza tal cual en Listar y Panorama para que el criterio sea el
    ' mismo y nunca se desfase. Se incrusta entre "FROM fis_cfdi_descargados d"
    ' y "WHERE ...", asi que va pegado en ambos lados por espacios. Devuelve
    ' dos alias: s.doc (cruce por sello fiscal) y c.doc (compra probable), cada
    ' uno con el documento con que se cruza o NULL si no hay. Va al lado derecho
    ' de un LEFT JOIN LATERAL, no es un UDF separada.
    '
    ' Jerarquia, en este orden:
    '   1) Sello del timbre: d.uuid igual al cfdi_uuid de un documento del sistema
    '      emitido, al uuid de una nomina timbrada o al evento de un movimiento
    '      timbrado. Es un hecho fiscal, no una aproximacion.
    '   2) Coincidencia probable: una compra del mismo RFC por el mismo total
    '      con fecha cerca. Es solo probable, la debe confirmar un humano.
    '   3) NO.
    Private Const SqlEnSistema As String =
        " LEFT JOIN LATERAL (
              SELECT x.doc FROM (
                SELECT COALESCE(v.serie,'') || '-' || v.folio::text AS doc FROM ven_documentos v
                 WHERE v.cfdi_uuid IS NOT NULL AND upper(v.cfdi_uuid) = d.uuid
                UNION ALL
                SELECT 'Nomina ' || t.uuid FROM nom_fiscal_timbres t WHERE upper(t.uuid) = d.uuid
                UNION ALL
                SELECT 'CFDI ' || m.evento FROM fis_movimientos_cfdi m WHERE upper(m.cfdi_uuid) = d.uuid
              ) x LIMIT 1) s ON true
          LEFT JOIN LATERAL (
              SELECT COALESCE(v.serie,'') || '-' || v.folio::text AS doc
                FROM ven_documentos v
                JOIN ven_tipos_documento tv ON tv.id = v.tipo_documento_id
                JOIN cat_proveedores p ON p.id = v.proveedor_id
               WHERE s.doc IS NULL AND d.tipo = 'RECIBIDO' AND tv.genero = 'COMPRA' AND v.estatus <> 'CANCELADO'
                 AND upper(COALESCE(p.rfc,'')) = d.rfc_emisor AND abs(v.total - d.total) <= 1
                 AND v.fecha BETWEEN d.fecha - interval '20 days' AND d.fecha + interval '45 days'
               ORDER BY abs(extract(epoch FROM v.fecha - d.fecha)) LIMIT 1) c ON true "

    ' Expresion que reduce las dos columnas del pedazo de arriba al resultado
    ' final de tres estados: SI = sello fiscal, PROBABLE = mismo RFC y total,
    ' NO = no esta en el sistema.
    Private Const SqlEnSistemaValor As String =
        "CASE WHEN s.doc IS NOT NULL THEN 'SI' WHEN c.doc IS NOT NULL THEN 'PROBABLE' ELSE 'NO' END"

    ''' <summary>Que tan al dia debe estar un rango ya terminado. El semaforo
    ''' de <see cref="Huecos"/> le resta estos dias al ultimo rango para que un
    ''' rango recien descargado no se marque como cubierto: el SAT aun puede
    ''' retrasar comprobantes.</summary>
    Public Const DiasDeAsentamiento As Integer = 3

    ''' <summary>Tope de comprobantes que se consultan uno por uno en el
    ''' SAT. Cada consulta es un viaje (decenas de segundos), no se desata
    ''' nunca de golpe.</summary>
    Public Const TopeConsultaEstatus As Integer = 50

#Region " === GUARDAR === "

    ''' <summary>Lo que dejo el guardado de los paquetes de descarga. En
    ''' <see cref="Avisos"/> quedan los XML que no se pudieron leer o guardar.</summary>
    Public Class ResumenGuardadoDTO
        Public Property Comprobantes As Integer
        Public Property Nuevos As Integer
        Public Property Actualizados As Integer
        Public Property Emitidos As Integer
        Public Property Recibidos As Integer
        Public Property Conceptos As Integer
        Public Property Avisos As New List(Of String)
    End Class

    ''' <summary>
    ''' Toma los paquetes (.zip) descargados del SAT y guarda cada CFDI en la
    ''' base. El propio determina si es EMITIDO (el RFC emisor del XML es el
    ''' propio) o RECIBIDO. Se guarda el XML CRUDO junto con sus datos
    ''' principales y el detalle de conceptos.
    ''' </summary>
    Public Function GuardarPaquetes(paquetes As IEnumerable(Of Byte()), rfcPropio As String,
                                    empresaId As Integer) As ResumenGuardadoDTO

        ' The RFC is trimmed and upper-cased to match the upper-cased RFC emisor. A blank RFC
        ' fails before any connection is opened.
        Dim r As New ResumenGuardadoDTO
        Dim mio = (If(rfcPropio, "")).Trim().ToUpperInvariant()
        If mio = "" Then Throw New ArgumentException(
            "Falta el RFC propio: sin el no se puede saber que factura es emitida y cual recibida.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' A null list, or a null or empty package, is treated as nothing to load.
            For Each paquete In If(paquetes, New List(Of Byte()))
                If paquete Is Nothing OrElse paquete.Length = 0 Then Continue For
                Using ms As New MemoryStream(paquete)
                    ' A package that is not a valid zip throws out of this method. CFDIs from
                    ' earlier packages and entries are already written by then, since each
                    ' statement runs on its own with no transaction.
                    Using zip As New ZipArchive(ms, ZipArchiveMode.Read)
                        For Each entrada In zip.Entries
                            ' Entries that do not end in .xml are skipped without an aviso, so
                            ' they do not show in the summary.
                            If Not entrada.Name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then Continue For

                            Dim doc As New XmlDocument()
                            Dim crudo As String
                            ' A read or XML parse failure becomes a single aviso with the entry
                            ' name, and the entry is skipped.
                            Try
                                Using stream = entrada.Open()
                                    Using sr As New StreamReader(stream)
                                        crudo = sr.ReadToEnd()
                                    End Using
                                End Using
                                doc.LoadXml(crudo)
                            Catch
                                r.Avisos.Add("No se pudo leer " & entrada.Name)
                                Continue For
                            End Try

                            ' An error in one CFDI is recorded as an aviso, so the rest of the
                            ' package still loads.
                            Try
                                Guardar(cn, doc, crudo, mio, empresaId, r)
                            Catch ex As Exception
                                r.Avisos.Add(entrada.Name & ": " & ex.Message)
                            End Try
                        Next
                    End Using
                End Using
            Next
        End Using
        Return r
    End Function

    Private Sub Guardar(cn As NpgsqlConnection, doc As XmlDocument, crudo As String,
                        mio As String, empresaId As Integer, r As ResumenGuardadoDTO)

        Dim comp = doc.DocumentElement
        ' Without a root element the entry is dropped silently, with no aviso and no counter.
        If comp Is Nothing Then Exit Sub

        ' Emisor, Receptor, Conceptos and Impuestos are looked up in the root's own namespace,
        ' whatever that namespace is.
        Dim ns = comp.NamespaceURI
        ' Sin UUID no hay timbre y por lo tanto no hay CFDI que registrar.
        Dim timbres = doc.GetElementsByTagName("TimbreFiscalDigital", TimbreNs)
        ' The UUID is stored trimmed and upper-case, and every lookup in this module upper-cases
        ' its input the same way. The cross-check SQL compares upper(...) of the other tables
        ' against d.uuid exactly as stored. If the UUID were stored in any other case, no CFDI
        ' would ever read as SI.
        Dim uuid = If(timbres.Count > 0 AndAlso timbres(0).Attributes("UUID") IsNot Nothing,
            timbres(0).Attributes("UUID").Value.Trim().ToUpperInvariant(), "")
        If uuid = "" Then
            r.Avisos.Add("Comprobante sin UUID (sin timbre fiscal): no se guarda.")
            Exit Sub
        End If

        Dim emisor = Hijo(comp, ns, "Emisor")
        Dim receptor = Hijo(comp, ns, "Receptor")
        ' Without Emisor or Receptor in the root's namespace the CFDI is dropped silently, with no
        ' aviso and no counter.
        If emisor Is Nothing OrElse receptor Is Nothing Then
            Exit Sub
        End If

        ' RFCs are stored upper-case. The probable-purchase match compares upper(p.rfc) with
        ' d.rfc_emisor as stored, so it would miss on any other case.
        Dim rfcEmisor = Atr(emisor, "Rfc").Trim().ToUpperInvariant()
        Dim rfcReceptor = Atr(receptor, "Rfc").Trim().ToUpperInvariant()

        ' El tipo lo decide el propio: si la empresa es el emisor, va a emitidos
        Dim tipo = If(rfcEmisor = mio, "EMITIDO", "RECIBIDO")
        ' These counters go up before the insert runs. A CFDI whose insert then fails still counts
        ' in Comprobantes and in Emitidos or Recibidos, but in neither Nuevos nor Actualizados.
        r.Comprobantes += 1
        If tipo = "EMITIDO" Then
            r.Emitidos += 1
        Else
            r.Recibidos += 1
        End If

        Dim fecha As Date
        ' An unreadable Fecha is stored as Date.MinValue instead of rejecting the CFDI. Such a row
        ' never passes a Desde filter.
        If Not Date.TryParse(Atr(comp, "Fecha"), CultureInfo.InvariantCulture, DateTimeStyles.None, fecha) Then
            fecha = Date.MinValue
        End If

        Dim nuevo As Boolean
        Dim cfdiId As Long

        ' On conflict, only the names, version, tax totals, xml, estatus and fecha_descarga are
        ' refreshed. Tipo, RFCs, fecha, serie, folio and amounts keep the values of the first
        ' load. Estatus is always sent as NULL, so the COALESCE keeps whatever the SAT status
        ' query already wrote. In PostgreSQL, xmax = 0 holds only for a freshly inserted row,
        ' which is how Nuevos is told apart from Actualizados.
        Using cmd As New NpgsqlCommand("INSERT INTO fis_cfdi_descargados
                (empresa_id, uuid, tipo, rfc_emisor, nombre_emisor, rfc_receptor, nombre_receptor,
                 fecha, serie, folio, tipo_comprobante, metodo_pago, forma_pago, uso_cfdi, moneda,
                 tipo_cambio, subtotal, descuento, total, estatus, xml, version, impuestos_trasladados,
                 impuestos_retenidos)
             VALUES (@e, @u, @t, @re, @ne, @rr, @nr, @f, @s, @fo, @tc, @mp, @fp, @uso, @mon,
                     @tcam, @sub, @desc, @tot, @est, @xml, @ver, @itras, @iret)
             ON CONFLICT (empresa_id, uuid) DO UPDATE SET
                 nombre_emisor = EXCLUDED.nombre_emisor,
                 version = EXCLUDED.version,
                 impuestos_trasladados = EXCLUDED.impuestos_trasladados,
                 impuestos_retenidos = EXCLUDED.impuestos_retenidos,
                 nombre_receptor = EXCLUDED.nombre_receptor,
                 estatus = COALESCE(EXCLUDED.estatus, fis_cfdi_descargados.estatus),
                 xml = EXCLUDED.xml,
                 fecha_descarga = CURRENT_TIMESTAMP
             RETURNING id, (xmax = 0) AS era_nuevo", cn)

            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@u", uuid)
            cmd.Parameters.AddWithValue("@t", tipo)
            cmd.Parameters.AddWithValue("@re", rfcEmisor)
            cmd.Parameters.AddWithValue("@ne", Recortar(Atr(emisor, "Nombre"), 300))
            cmd.Parameters.AddWithValue("@rr", rfcReceptor)
            cmd.Parameters.AddWithValue("@nr", Recortar(Atr(receptor, "Nombre"), 300))
            cmd.Parameters.AddWithValue("@f", fecha)
            cmd.Parameters.AddWithValue("@s", Recortar(Atr(comp, "Serie"), 25))
            cmd.Parameters.AddWithValue("@fo", Recortar(Atr(comp, "Folio"), 40))
            cmd.Parameters.AddWithValue("@tc", Recortar(Atr(comp, "TipoDeComprobante"), 2))
            cmd.Parameters.AddWithValue("@mp", Recortar(Atr(comp, "MetodoPago"), 10))
            cmd.Parameters.AddWithValue("@fp", Recortar(Atr(comp, "FormaPago"), 10))
            cmd.Parameters.AddWithValue("@uso", Recortar(Atr(receptor, "UsoCFDI"), 10))
            cmd.Parameters.AddWithValue("@mon", Recortar(Atr(comp, "Moneda"), 10))
            ' TipoCambio is the only amount kept as NULL when absent. The other amounts below
            ' become 0 when missing or unreadable.
            Dim tc = Num(Atr(comp, "TipoCambio"))
            cmd.Parameters.AddWithValue("@tcam", If(tc.HasValue, CObj(tc.Value), DBNull.Value))
            cmd.Parameters.AddWithValue("@sub", Num(Atr(comp, "SubTotal")).GetValueOrDefault())
            cmd.Parameters.AddWithValue("@desc", Num(Atr(comp, "Descuento")).GetValueOrDefault())
            cmd.Parameters.AddWithValue("@tot", Num(Atr(comp, "Total")).GetValueOrDefault())
            ' El estatus lo pone la consulta al SAT, el XML no lo trae
            cmd.Parameters.AddWithValue("@est", DBNull.Value)
            cmd.Parameters.AddWithValue("@xml", crudo)
            ' This is only the comprobante-level Impuestos node. When it is absent, both tax
            ' totals are stored as 0.
            Dim imp = Hijo(comp, ns, "Impuestos")
            cmd.Parameters.AddWithValue("@ver", Recortar(Atr(comp, "Version"), 5))
            cmd.Parameters.AddWithValue("@itras", Num(Atr(imp, "TotalImpuestosTrasladados")).GetValueOrDefault())
            cmd.Parameters.AddWithValue("@iret", Num(Atr(imp, "TotalImpuestosRetenidos")).GetValueOrDefault())

            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Exit Sub
                cfdiId = rd.GetInt64(0)
                nuevo = rd.GetBoolean(1)
            End Using
        End Using

        If nuevo Then r.Nuevos += 1 Else r.Actualizados += 1

        ' Se reconstruye el detalle de conceptos a partir del XML crudo
        Using cmd As New NpgsqlCommand("DELETE FROM fis_cfdi_conceptos WHERE cfdi_id = @id", cn)
            cmd.Parameters.AddWithValue("@id", cfdiId)
            cmd.ExecuteNonQuery()
        End Using

        Dim nodoConceptos = Hijo(comp, ns, "Conceptos")
        If nodoConceptos IsNot Nothing Then
            ' Only direct children whose local name is Concepto count; whitespace, comments and
            ' other nodes are skipped.
            For Each nodo As XmlNode In nodoConceptos.ChildNodes
                If nodo.LocalName <> "Concepto" Then Continue For
                Using cmd As New NpgsqlCommand("INSERT INTO fis_cfdi_conceptos
                    (cfdi_id, clave_prod_serv, no_identificacion, descripcion, cantidad, clave_unidad,
                     unidad, valor_unitario, importe, descuento, objeto_impuesto, tasa_iva)
                 VALUES (@c, @cps, @noi, @d, @cant, @cu, @un, @vu, @imp, @desc, @obj, @tasa)", cn)
                    cmd.Parameters.AddWithValue("@c", cfdiId)
                    cmd.Parameters.AddWithValue("@cps", Recortar(Atr(nodo, "ClaveProdServ"), 20))
                    cmd.Parameters.AddWithValue("@noi", Recortar(Atr(nodo, "NoIdentificacion"), 100))
                    cmd.Parameters.AddWithValue("@d", Recortar(Atr(nodo, "Descripcion"), 1000))
                    cmd.Parameters.AddWithValue("@cant", Num(Atr(nodo, "Cantidad")).GetValueOrDefault())
                    cmd.Parameters.AddWithValue("@cu", Recortar(Atr(nodo, "ClaveUnidad"), 20))
                    cmd.Parameters.AddWithValue("@un", Recortar(Atr(nodo, "Unidad"), 50))
                    cmd.Parameters.AddWithValue("@vu", Num(Atr(nodo, "ValorUnitario")).GetValueOrDefault())
                    cmd.Parameters.AddWithValue("@imp", Num(Atr(nodo, "Importe")).GetValueOrDefault())
                    cmd.Parameters.AddWithValue("@desc", Num(Atr(nodo, "Descuento")).GetValueOrDefault())
                    cmd.Parameters.AddWithValue("@obj", Recortar(Atr(nodo, "ObjetoImp"), 5))
                    ' NULL when no IVA traslado carries a readable TasaOCuota.
                    Dim tasa = TasaDeTraslado(nodo)
                    cmd.Parameters.AddWithValue("@tasa", If(tasa.HasValue, CObj(tasa.Value), DBNull.Value))
                    cmd.ExecuteNonQuery()
                End Using
                r.Conceptos += 1
            Next
        End If
    End Sub

#End Region

#Region " === LISTADOS === "

    ''' <summary>Una fila de la tabla de CFDIs archivados.</summary>
    Public Class CfdiGuardadoDTO
        Public Property Id As Long
        Public Property Uuid As String = ""
        Public Property Tipo As String = ""
        Public Property RfcEmisor As String = ""
        Public Property NombreEmisor As String = ""
        Public Property RfcReceptor As String = ""
        Public Property NombreReceptor As String = ""
        ''' <summary>
        ''' Date.MinValue when the XML Fecha could not be read.
        ''' </summary>
        Public Property Fecha As Date
        Public Property Serie As String = ""
        Public Property Folio As String = ""
        Public Property TipoComprobante As String = ""
        Public Property Moneda As String = ""
        Public Property Subtotal As Decimal
        Public Property Descuento As Decimal
        Public Property Total As Decimal
        Public Property Estatus As String = ""
        Public Property Conceptos As Integer
        Public Property MetodoPago As String = ""
        Public Property FormaPago As String = ""
        Public Property UsoCfdi As String = ""
        ''' <summary>
        ''' NULL when the XML has no TipoCambio, whereas the other amounts fall back to 0.
        ''' </summary>
        Public Property TipoCambio As Decimal?
        Public Property ImpuestosTrasladados As Decimal
        Public Property ImpuestosRetenidos As Decimal
        Public Property Version As String = ""
        Public Property FechaEstatus As Date?
        Public Property FechaDescarga As Date?
        ''' <summary>Si el CFDI esta dado de alta en el sistema: SI / PROBABLE / NO.</summary>
        Public Property EnSistema As String = "NO"
        ''' <summary>El documento del sistema o el concepto de nomina con el que
        ''' se cruza el CFDI. Vacio si no hay cruce.</summary>
        Public Property DocumentoSistema As String = ""
    End Class

    ''' <summary>Filtros de consulta sobre lo archivado localmente. Reemplaza la
    ''' lista de argumentos posicionales, que con tantos campos opcionales se
    ''' prestaba a errores.</summary>
    Public Class FiltroArchivoDTO
        Public Property Desde As Date?
        Public Property Hasta As Date?
        ''' <summary>
        ''' Compared after upper-casing, so EMITIDO or RECIBIDO may be given in any case.
        ''' </summary>
        Public Property Tipo As String = ""
        ''' <summary>Coincidencia sobre RFC, nombres, UUID o folio.</summary>
        Public Property Filtro As String = ""
        Public Property TipoComprobante As String = ""
        Public Property FormaPago As String = ""
        Public Property MetodoPago As String = ""
        ''' <summary>VIGENTE / CANCELADO / NO_ENCONTRADO / SIN_CONSULTAR. Vacio = todos.</summary>
        Public Property Estatus As String = ""
        ''' <summary>SI / PROBABLE / NO. Vacio = todos.</summary>
        Public Property EnSistema As String = ""
        ''' <summary>
        ''' Listar raises any value below 1 to 1.
        ''' </summary>
        Public Property Tope As Integer = 500
    End Class

    ''' <summary>Sale de los filtros. Vacio, todo.</summary>
    Public Function Listar(empresaId As Integer, desde As Date?, hasta As Date?,
                           tipo As String, filtro As String, Optional tope As Integer = 500) As List(Of CfdiGuardadoDTO)
        ' The positional form is mapped onto FiltroArchivoDTO, and the other filters stay empty.
        Return Listar(empresaId, New FiltroArchivoDTO With {
            .Desde = desde, .Hasta = hasta, .Tipo = tipo, .Filtro = filtro, .Tope = tope})
    End Function

    Public Function Listar(empresaId As Integer, f As FiltroArchivoDTO) As List(Of CfdiGuardadoDTO)
        ' A null filter lists everything, newest first, up to 500 rows.
        If f Is Nothing Then f = New FiltroArchivoDTO()
        Dim r As New List(Of CfdiGuardadoDTO)
        Dim where As New System.Text.StringBuilder()
        If f.Desde.HasValue Then where.Append(" AND d.fecha >= @desde")
        If f.Hasta.HasValue Then where.Append(" AND d.fecha < @hasta")
        If Not String.IsNullOrWhiteSpace(f.Tipo) Then where.Append(" AND d.tipo = @tipo")
        If Not String.IsNullOrWhiteSpace(f.TipoComprobante) Then where.Append(" AND d.tipo_comprobante = @tc")
        If Not String.IsNullOrWhiteSpace(f.FormaPago) Then where.Append(" AND d.forma_pago = @fp")
        If Not String.IsNullOrWhiteSpace(f.MetodoPago) Then where.Append(" AND d.metodo_pago = @mp")
        ' The status filters match by prefix of the text written by ConsultarEstatus.
        ' SIN_CONSULTAR looks at fecha_estatus instead, so a CFDI whose queries have all failed
        ' stays in it. Any other value applies no status filter at all.
        Select Case (If(f.Estatus, "")).Trim().ToUpperInvariant()
            Case "VIGENTE" : where.Append(" AND d.estatus ILIKE 'vigente%'")
            Case "CANCELADO" : where.Append(" AND d.estatus ILIKE 'cancel%'")
            Case "NO_ENCONTRADO" : where.Append(" AND d.estatus ILIKE 'no encontrado%'")
            Case "SIN_CONSULTAR" : where.Append(" AND d.fecha_estatus IS NULL")
        End Select
        If Not String.IsNullOrWhiteSpace(f.Filtro) Then
            where.Append(" AND (d.rfc_emisor ILIKE @f OR d.rfc_receptor ILIKE @f
                              OR d.nombre_emisor ILIKE @f OR d.nombre_receptor ILIKE @f
                              OR d.uuid ILIKE @f OR d.folio ILIKE @f)")
        End If

        ' El filtro se aplica sobre la columna calculada del cruce. Si por la
        ' jerarquia de prioridades un CFDI queda como PROBABLE, filtrar por "SI"
        ' no debe mostrarlo: el capturista confiaria en el listado y asumiria
        ' que esta bien registrado.
        Dim ensis = (If(f.EnSistema, "")).Trim().ToUpperInvariant()
        ' The en_sistema filter sits in the outer query because a column alias cannot be used in
        ' the WHERE of the SELECT that defines it. The LIMIT applies after that filter, newest
        ' first. In the sello branch of SqlEnSistema there is no ORDER BY, so when several
        ' documents match one UUID, which of them shows in doc_sistema is not fixed. The probable
        ' match accepts a total within 1 either way: 1000.00 matches 999.20 or 1000.90, but not
        ' 1001.50. It also requires a purchase dated from 20 days before to 45 days after the
        ' CFDI, and takes the nearest one in time.
        Dim sql = "SELECT * FROM (
               SELECT d.id, d.uuid, d.tipo, d.rfc_emisor, COALESCE(d.nombre_emisor,'') ne,
                      d.rfc_receptor, COALESCE(d.nombre_receptor,'') nr, d.fecha, COALESCE(d.serie,'') se,
                      COALESCE(d.folio,'') fo, COALESCE(d.tipo_comprobante,'') tc, COALESCE(d.moneda,'') mo,
                      d.subtotal, d.descuento, d.total, COALESCE(d.estatus,'') es,
                      (SELECT COUNT(*) FROM fis_cfdi_conceptos k WHERE k.cfdi_id = d.id) conceptos,
                      COALESCE(d.metodo_pago,'') mp, COALESCE(d.forma_pago,'') fp, COALESCE(d.uso_cfdi,'') uso,
                      d.tipo_cambio, d.impuestos_trasladados, d.impuestos_retenidos, COALESCE(d.version,'') ver,
                      d.fecha_estatus, d.fecha_descarga,
                      " & SqlEnSistemaValor & " en_sistema, COALESCE(s.doc, c.doc, '') doc_sistema
                 FROM fis_cfdi_descargados d" & SqlEnSistema & "
                WHERE d.empresa_id = @e" & where.ToString() & "
             ) q" & If(ensis <> "", " WHERE q.en_sistema = @ens", "") & "
             ORDER BY q.fecha DESC LIMIT @tope"

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                If f.Desde.HasValue Then cmd.Parameters.AddWithValue("@desde", f.Desde.Value.Date)
                ' The parameter is the next midnight and the test is strict, so the whole Hasta
                ' day is included; a CFDI at 23:59 on that day still appears.
                If f.Hasta.HasValue Then cmd.Parameters.AddWithValue("@hasta", f.Hasta.Value.Date.AddDays(1))
                If Not String.IsNullOrWhiteSpace(f.Tipo) Then cmd.Parameters.AddWithValue("@tipo", f.Tipo.Trim().ToUpperInvariant())
                If Not String.IsNullOrWhiteSpace(f.TipoComprobante) Then cmd.Parameters.AddWithValue("@tc", f.TipoComprobante.Trim().ToUpperInvariant())
                If Not String.IsNullOrWhiteSpace(f.FormaPago) Then cmd.Parameters.AddWithValue("@fp", f.FormaPago.Trim())
                If Not String.IsNullOrWhiteSpace(f.MetodoPago) Then cmd.Parameters.AddWithValue("@mp", f.MetodoPago.Trim().ToUpperInvariant())
                ' The text goes between % wildcards without escaping, so a % or _ typed by the
                ' user also acts as a wildcard.
                If Not String.IsNullOrWhiteSpace(f.Filtro) Then cmd.Parameters.AddWithValue("@f", "%" & f.Filtro.Trim() & "%")
                ' Ensis is upper-cased to compare with SI, PROBABLE or NO; any other text returns
                ' no rows.
                If ensis <> "" Then cmd.Parameters.AddWithValue("@ens", ensis)
                ' A Tope of zero or less still returns one row.
                cmd.Parameters.AddWithValue("@tope", Math.Max(1, f.Tope))
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' These indexes follow the SELECT list order and must change with it.
                        r.Add(New CfdiGuardadoDTO With {
                            .Id = rd.GetInt64(0), .Uuid = rd.GetString(1), .Tipo = rd.GetString(2),
                            .RfcEmisor = rd.GetString(3), .NombreEmisor = rd.GetString(4),
                            .RfcReceptor = rd.GetString(5), .NombreReceptor = rd.GetString(6),
                            .Fecha = rd.GetDateTime(7), .Serie = rd.GetString(8), .Folio = rd.GetString(9),
                            .TipoComprobante = rd.GetString(10), .Moneda = rd.GetString(11),
                            .Subtotal = rd.GetDecimal(12), .Descuento = rd.GetDecimal(13),
                            .Total = rd.GetDecimal(14), .Estatus = rd.GetString(15),
                            .Conceptos = CInt(rd.GetInt64(16)),
                            .MetodoPago = rd.GetString(17), .FormaPago = rd.GetString(18),
                            .UsoCfdi = rd.GetString(19),
                            .TipoCambio = If(rd.IsDBNull(20), CType(Nothing, Decimal?), rd.GetDecimal(20)),
                            .ImpuestosTrasladados = rd.GetDecimal(21), .ImpuestosRetenidos = rd.GetDecimal(22),
                            .Version = rd.GetString(23),
                            .FechaEstatus = If(rd.IsDBNull(24), CType(Nothing, Date?), rd.GetDateTime(24)),
                            .FechaDescarga = If(rd.IsDBNull(25), CType(Nothing, Date?), rd.GetDateTime(25)),
                            .EnSistema = rd.GetString(26), .DocumentoSistema = rd.GetString(27)})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Un concepto archivado, listo para pintarse en la tabla de detalle.</summary>
    Public Class ConceptoGuardadoDTO
        Public Property ClaveProdServ As String = ""
        Public Property NoIdentificacion As String = ""
        Public Property Descripcion As String = ""
        Public Property Cantidad As Decimal
        Public Property ClaveUnidad As String = ""
        Public Property Unidad As String = ""
        Public Property ValorUnitario As Decimal
        Public Property Importe As Decimal
        Public Property Descuento As Decimal
        Public Property ObjetoImpuesto As String = ""
        Public Property TasaIva As Decimal?
    End Class

    ''' <summary>Los conceptos de un CFDI archivado, leidos del detalle ya
    ''' desglosado que <see cref="Guardar"/> dejo en la base (no del XML crudo).</summary>
    Public Function Conceptos(empresaId As Integer, uuid As String) As List(Of ConceptoGuardadoDTO)
        Dim r As New List(Of ConceptoGuardadoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(c.clave_prod_serv,''), COALESCE(c.no_identificacion,''), COALESCE(c.descripcion,''),
                        c.cantidad, COALESCE(c.clave_unidad,''), COALESCE(c.unidad,''),
                        c.valor_unitario, c.importe, c.descuento, COALESCE(c.objeto_impuesto,''), c.tasa_iva
                 FROM fis_cfdi_conceptos c
                 JOIN fis_cfdi_descargados d ON d.id = c.cfdi_id
                 WHERE d.empresa_id = @e AND d.uuid = @u
                 ORDER BY c.id", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                ' A null uuid becomes '' and matches nothing, giving an empty list.
                cmd.Parameters.AddWithValue("@u", (If(uuid, "")).Trim().ToUpperInvariant())
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Add(New ConceptoGuardadoDTO With {
                            .ClaveProdServ = rd.GetString(0), .NoIdentificacion = rd.GetString(1),
                            .Descripcion = rd.GetString(2), .Cantidad = rd.GetDecimal(3),
                            .ClaveUnidad = rd.GetString(4), .Unidad = rd.GetString(5),
                            .ValorUnitario = rd.GetDecimal(6), .Importe = rd.GetDecimal(7),
                            .Descuento = rd.GetDecimal(8), .ObjetoImpuesto = rd.GetString(9),
                            .TasaIva = If(rd.IsDBNull(10), CType(Nothing, Decimal?), rd.GetDecimal(10))})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>El XML crudo de un CFDI archivado. Vacio si no existe.</summary>
    Public Function ObtenerXml(empresaId As Integer, uuid As String) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(xml,'') FROM fis_cfdi_descargados WHERE empresa_id = @e AND uuid = @u", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@u", (If(uuid, "")).Trim().ToUpperInvariant())
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse v Is DBNull.Value, "", CStr(v))
            End Using
        End Using
    End Function

#End Region

#Region " === PANORAMA === "

    ''' <summary>
    ''' Cifras generales de lo archivado de la empresa, en conteos, en montos y
    ''' en fechas, NO en porcentajes: los % los calcula quien las muestra. El
    ''' panorama se arma de lo que ya se guardo de los XML, en UNA sola consulta,
    ''' sin ir al SAT.
    ''' </summary>
    Public Class PanoramaDTO
        Public Property Emitidos As Integer
        Public Property Recibidos As Integer
        Public Property Cancelados As Integer
        Public Property TotalEmitido As Decimal
        Public Property TotalRecibido As Decimal
        Public Property Desde As Date?
        Public Property Hasta As Date?
        ' Lo que desequilibra la conciliacion: las cancelaciones y los que aun
        ' no se han consultado al SAT (sin estatus conocido).
        Public Property EmitidosCancelados As Integer
        Public Property RecibidosCancelados As Integer
        Public Property SinConsultar As Integer
        ' CFDIs no cancelados que no estan dados de alta en el sistema, en
        ' conteo y traducidos a dinero.
        Public Property EmitidosNoEnSistema As Integer
        Public Property TotalEmitidoNoEnSistema As Decimal
        Public Property RecibidosNoEnSistema As Integer
        Public Property TotalRecibidoNoEnSistema As Decimal
        ' Recibidos sin sello fiscal pero con una compra que les pasa muy cerca
        ' en RFC y monto: todavia hay que confirmar cual documento corresponde.
        Public Property RecibidosProbables As Integer
        ' Impuestos trasladados de los CFDIs no cancelados, por tipo.
        Public Property ImpuestosTrasladadosEmitidos As Decimal
        Public Property ImpuestosTrasladadosRecibidos As Decimal
    End Class

    ''' <summary>Las cifras en conteos, montos y fechas de todo lo archivado.</summary>
    Public Function Panorama(empresaId As Integer) As PanoramaDTO
        ' Without dates the whole archive of the empresa is summarised.
        Return Panorama(empresaId, Nothing, Nothing)
    End Function

    Public Function Panorama(empresaId As Integer, desde As Date?, hasta As Date?) As PanoramaDTO
        Dim p As New PanoramaDTO
        Dim where As String = ""
        If desde.HasValue Then where &= " AND d.fecha >= @desde"
        If hasta.HasValue Then where &= " AND d.fecha < @hasta"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Es is COALESCEd to '' so that NOT es ILIKE 'cancel%' is true for CFDIs never
            ' queried. With a raw NULL estatus that test would be NULL and would drop those CFDIs
            ' from every not-cancelled figure. With no matching rows the aggregates still return
            ' one row: counts and COALESCEd sums are 0, while MIN and MAX are NULL. The column
            ' order is the one read by index below.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FILTER (WHERE tipo='EMITIDO'),
                        COUNT(*) FILTER (WHERE tipo='RECIBIDO'),
                        COUNT(*) FILTER (WHERE es ILIKE 'cancel%'),
                        COALESCE(SUM(total) FILTER (WHERE tipo='EMITIDO'), 0),
                        COALESCE(SUM(total) FILTER (WHERE tipo='RECIBIDO'), 0),
                        MIN(fecha), MAX(fecha),
                        COUNT(*) FILTER (WHERE tipo='EMITIDO' AND es ILIKE 'cancel%'),
                        COUNT(*) FILTER (WHERE tipo='RECIBIDO' AND es ILIKE 'cancel%'),
                        COUNT(*) FILTER (WHERE fecha_estatus IS NULL),
                        COUNT(*) FILTER (WHERE tipo='EMITIDO' AND en_sistema='NO' AND NOT es ILIKE 'cancel%'),
                        COALESCE(SUM(total) FILTER (WHERE tipo='EMITIDO' AND en_sistema='NO' AND NOT es ILIKE 'cancel%'), 0),
                        COUNT(*) FILTER (WHERE tipo='RECIBIDO' AND en_sistema='NO' AND NOT es ILIKE 'cancel%'),
                        COALESCE(SUM(total) FILTER (WHERE tipo='RECIBIDO' AND en_sistema='NO' AND NOT es ILIKE 'cancel%'), 0),
                        COUNT(*) FILTER (WHERE tipo='RECIBIDO' AND en_sistema='PROBABLE'),
                        COALESCE(SUM(impuestos_trasladados) FILTER (WHERE tipo='EMITIDO' AND NOT es ILIKE 'cancel%'), 0),
                        COALESCE(SUM(impuestos_trasladados) FILTER (WHERE tipo='RECIBIDO' AND NOT es ILIKE 'cancel%'), 0)
                 FROM (SELECT d.tipo, d.total, d.fecha, d.fecha_estatus, d.impuestos_trasladados, COALESCE(d.estatus,'') es,
                              " & SqlEnSistemaValor & " en_sistema
                         FROM fis_cfdi_descargados d" & SqlEnSistema & "
                        WHERE d.empresa_id = @e" & where & ") q", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                If desde.HasValue Then cmd.Parameters.AddWithValue("@desde", desde.Value.Date)
                ' As in Listar, the next midnight with a strict test includes the whole Hasta day.
                If hasta.HasValue Then cmd.Parameters.AddWithValue("@hasta", hasta.Value.Date.AddDays(1))
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        p.Emitidos = CInt(rd.GetInt64(0))
                        p.Recibidos = CInt(rd.GetInt64(1))
                        p.Cancelados = CInt(rd.GetInt64(2))
                        p.TotalEmitido = rd.GetDecimal(3)
                        p.TotalRecibido = rd.GetDecimal(4)
                        If Not rd.IsDBNull(5) Then p.Desde = rd.GetDateTime(5)
                        If Not rd.IsDBNull(6) Then p.Hasta = rd.GetDateTime(6)
                        p.EmitidosCancelados = CInt(rd.GetInt64(7))
                        p.RecibidosCancelados = CInt(rd.GetInt64(8))
                        p.SinConsultar = CInt(rd.GetInt64(9))
                        p.EmitidosNoEnSistema = CInt(rd.GetInt64(10))
                        p.TotalEmitidoNoEnSistema = rd.GetDecimal(11)
                        p.RecibidosNoEnSistema = CInt(rd.GetInt64(12))
                        p.TotalRecibidoNoEnSistema = rd.GetDecimal(13)
                        ' Unlike the NoEnSistema figures, this count also includes cancelled
                        ' CFDIs.
                        p.RecibidosProbables = CInt(rd.GetInt64(14))
                        p.ImpuestosTrasladadosEmitidos = rd.GetDecimal(15)
                        p.ImpuestosTrasladadosRecibidos = rd.GetDecimal(16)
                    End If
                End Using
            End Using
        End Using
        Return p
    End Function

#End Region

#Region " === SOLICITUDES Y HUECOS === "

    ''' <summary>Una solicitud al SAT y su estado.</summary>
    Public Class RangoSatDTO
        Public Property Id As Long
        Public Property Tipo As String = ""
        Public Property Desde As Date
        Public Property Hasta As Date
        Public Property Estado As String = ""
        Public Property IdSolicitud As String = ""
        Public Property Comprobantes As Integer
        Public Property FechaSolicitud As Date
        Public Property FechaTerminada As Date?
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>Se anota que un rango se mando pedir al SAT.</summary>
    Public Sub RegistrarSolicitud(empresaId As Integer, tipo As String, desde As Date, hasta As Date,
                                  idSolicitud As String, usuarioId As Integer?)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO fis_sat_rangos (empresa_id, tipo, desde, hasta, id_solicitud, estado, usuario_id)
                 VALUES (@e, @t, @d, @h, @s, 'SOLICITADA', @u)", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@t", NormalizarTipo(tipo))
                ' Only the date part is kept, because Huecos works in whole inclusive days.
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date)
                ' A missing idSolicitud is stored as ''. TerminarSolicitud ignores blank ids, so
                ' such a row stays SOLICITADA and never covers anything in Huecos.
                cmd.Parameters.AddWithValue("@s", If(idSolicitud, ""))
                cmd.Parameters.AddWithValue("@u", If(usuarioId.HasValue, CObj(usuarioId.Value), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Se anota el resultado final de una solicitud ya resuelta: TERMINADA,
    ''' o ERROR con su mensaje si se recibe un texto de error.</summary>
    Public Sub TerminarSolicitud(empresaId As Integer, idSolicitud As String, comprobantes As Integer,
                                 Optional errorTexto As String = Nothing)
        If String.IsNullOrWhiteSpace(idSolicitud) Then Exit Sub
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Updates every row of the empresa with that id. If none was registered, nothing
            ' changes and no error is raised. Comprobantes is written on ERROR as well.
            Using cmd As New NpgsqlCommand("UPDATE fis_sat_rangos SET estado = @est, comprobantes = @c, mensaje = @m, fecha_terminada = CURRENT_TIMESTAMP
                  WHERE empresa_id = @e AND id_solicitud = @s", cn)
                cmd.Parameters.AddWithValue("@est", If(String.IsNullOrWhiteSpace(errorTexto), "TERMINADA", "ERROR"))
                cmd.Parameters.AddWithValue("@c", comprobantes)
                cmd.Parameters.AddWithValue("@m", If(String.IsNullOrWhiteSpace(errorTexto), CObj(DBNull.Value),
                    Left(errorTexto, 500)))
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@s", idSolicitud.Trim())
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Las solicitudes de la empresa, de todos los estados, las mas
    ''' recientes primero (hasta 200).</summary>
    Public Function Rangos(empresaId As Integer, Optional tipo As String = Nothing) As List(Of RangoSatDTO)
        Dim r As New List(Of RangoSatDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The 200-row cap also bounds what Huecos can see.
            Using cmd As New NpgsqlCommand("SELECT id, tipo, desde, hasta, estado, COALESCE(id_solicitud,''), comprobantes, fecha_solicitud,
                        fecha_terminada, COALESCE(mensaje,'')
                   FROM fis_sat_rangos WHERE empresa_id = @e" &
                  If(String.IsNullOrWhiteSpace(tipo), "", " AND tipo = @t") & "
                  ORDER BY fecha_solicitud DESC LIMIT 200", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                If Not String.IsNullOrWhiteSpace(tipo) Then cmd.Parameters.AddWithValue("@t", NormalizarTipo(tipo))
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Add(New RangoSatDTO With {
                            .Id = rd.GetInt64(0), .Tipo = rd.GetString(1), .Desde = rd.GetDateTime(2),
                            .Hasta = rd.GetDateTime(3), .Estado = rd.GetString(4), .IdSolicitud = rd.GetString(5),
                            .Comprobantes = rd.GetInt32(6), .FechaSolicitud = rd.GetDateTime(7),
                            .FechaTerminada = If(rd.IsDBNull(8), CType(Nothing, Date?), rd.GetDateTime(8)),
                            .Mensaje = rd.GetString(9)})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Un hueco del calendario: un periodo sin rango cubierto, base de
    ''' las alertas y del semaforo del archivo.</summary>
    Public Class HuecoDTO
        Public Property Desde As Date
        Public Property Hasta As Date
    End Class

    ''' <summary>Los periodos dentro de [desde, hasta] sin ningun rango cubierto.
    ''' Se calcula contra las solicitudes, no contra una marca puesta a mano que
    ''' se queda vieja.</summary>
    Public Function Huecos(empresaId As Integer, tipo As String, desde As Date, hasta As Date) As List(Of HuecoDTO)
        ' Solo cuentan los rangos TERMINADOS, y cubren hasta su fin o, como
        ' maximo, hasta el dia en que terminaron menos el margen de asentamiento.
        Dim cubiertos As New List(Of (Desde As Date, Hasta As Date))
        ' Rangos returns only the 200 most recent requests, so a finished range older than those
        ' covers nothing and its days come back as a gap. An empty tipo lets ranges of both tipos
        ' count as cover.
        For Each rg In Rangos(empresaId, tipo)
            If rg.Estado = "TERMINADA" Then
                ' A TERMINADA row without FechaTerminada uses its request date as the reference
                ' for the margin.
                Dim ref = If(rg.FechaTerminada, rg.FechaSolicitud).Date
                Dim margen = ref.AddDays(-DiasDeAsentamiento)
                ' Coverage ends at the earlier of the range end and the finish day minus
                ' DiasDeAsentamiento. For example, a range for days 1 to 31 that finished on day 2
                ' of the next month covers only days 1 to 30, because day 2 minus 3 days is day
                ' 30. Day 31 stays a gap. Had it finished on day 20 of the next month, it would
                ' cover all 31 days.
                Dim cubreHasta = If(margen < rg.Hasta.Date, margen, rg.Hasta.Date)
                ' A range finished less than DiasDeAsentamiento days after its own start covers
                ' nothing yet, and is left out.
                If cubreHasta >= rg.Desde.Date Then cubiertos.Add((rg.Desde.Date, cubreHasta))
            End If
        Next
        Return RestarRangos(desde.Date, hasta.Date, cubiertos)
    End Function

    ''' <summary>Resta lo cubierto de la ventana pedida y devuelve los pedazos
    ''' que sobran, en orden.</summary>
    Public Function RestarRangos(desde As Date, hasta As Date,
                                 cubiertos As List(Of (Desde As Date, Hasta As Date))) As List(Of HuecoDTO)
        Dim resultado As New List(Of HuecoDTO)
        ' An inverted window yields no gaps rather than an error.
        If hasta < desde Then Return resultado
        ' The covered ranges are swept in start order with a cursor on the first day not yet
        ' covered, and all bounds are inclusive days. For example, window 1..30 with covered
        ' 5..10, 8..15 and 20..40 gives gaps 1..4 and 16..19. The overlapping 8..15 only pushes
        ' the cursor on to 16.
        Dim cursor = desde
        For Each c In cubiertos.OrderBy(Function(x) x.Desde)
            If c.Hasta < cursor Then Continue For
            If c.Desde > hasta Then Exit For
            If c.Desde > cursor Then resultado.Add(New HuecoDTO With {
                .Desde = cursor, .Hasta = If(c.Desde.AddDays(-1) < hasta, c.Desde.AddDays(-1), hasta)})
            ' The cursor only moves forward, so a covered range nested inside an earlier one
            ' changes nothing.
            If c.Hasta.AddDays(1) > cursor Then cursor = c.Hasta.AddDays(1)
            If cursor > hasta Then Exit For
        Next
        ' With nothing covered, the whole window comes back as a single gap.
        If cursor <= hasta Then resultado.Add(New HuecoDTO With {.Desde = cursor, .Hasta = hasta})
        Return resultado
    End Function

    ''' <summary>
    ''' Any text starting with EMIT or RECIB is accepted, such as 'emitidos' or 'Recibida'. Anything
    ''' else passes through only trimmed and upper-cased.
    ''' </summary>
    Private Function NormalizarTipo(tipo As String) As String
        Dim t = (If(tipo, "")).Trim().ToUpperInvariant()
        If t.StartsWith("EMIT") Then Return "EMITIDO"
        If t.StartsWith("RECIB") Then Return "RECIBIDO"
        Return t
    End Function

#End Region

#Region " === ESTATUS SAT === "

    ''' <summary>Resultado de pedirle el estatus de sus comprobantes al SAT.</summary>
    Public Class ResultadoEstatusDTO
        Public Property Consultados As Integer
        Public Property Vigentes As Integer
        Public Property Cancelados As Integer
        Public Property NoEncontrados As Integer
        Public Property Fallidos As Integer
        Public Property Avisos As New List(Of String)
    End Class

    ''' <summary>
    ''' Le pregunta al SAT el estatus de una lista de UUIDs y lo guarda junto
    ''' con la fecha de la consulta. La cancelacion solo se puede saber del lado
    ''' del SAT, por eso existe esta consulta.
    ''' </summary>
    Public Function ConsultarEstatus(empresaId As Integer, uuids As IEnumerable(Of String)) As ResultadoEstatusDTO
        Dim r As New ResultadoEstatusDTO
        ' No se pide mas que TopeConsultaEstatus de una vez: cada consulta es un
        ' viaje al SAT (decenas de segundos).
        Dim lista = (If(uuids, New List(Of String)())).Where(Function(s) Not String.IsNullOrWhiteSpace(s)) _
                    .Select(Function(s) s.Trim().ToUpperInvariant()) _
                    .Distinct().Take(TopeConsultaEstatus).ToList()
        If lista.Count = 0 Then Return r

        For Each uuid In lista
            ' A UUID with no stored XML counts as Fallido but not as Consultado.
            Dim xml = ObtenerXml(empresaId, uuid)
            If xml = "" Then
                r.Fallidos += 1
                r.Avisos.Add(uuid & ": sin XML guardado")
                Continue For
            End If

            Dim est = ConsultaCfdiSatPos.ConsultarXml(xml)
            r.Consultados += 1
            ' A failed query leaves the row untouched, so fecha_estatus keeps its previous value.
            If est.Fallo <> "" Then
                r.Fallidos += 1
                ' The cap counts avisos of every cause, including the missing-XML ones above,
                ' which themselves are never capped.
                If r.Avisos.Count < 10 Then r.Avisos.Add(uuid & ": " & est.Fallo)
                Continue For
            End If
            ' The counters go by prefix. A state that matches none of them is still stored but
            ' counted nowhere.
            If est.Estado.StartsWith("Vigente", StringComparison.OrdinalIgnoreCase) Then r.Vigentes += 1
            If est.Estado.StartsWith("Cancel", StringComparison.OrdinalIgnoreCase) Then r.Cancelados += 1
            If est.Estado.StartsWith("No Encontrado", StringComparison.OrdinalIgnoreCase) Then r.NoEncontrados += 1

            ' One connection per UUID, opened only after the SAT has answered, so no connection is
            ' held during the slow query.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("UPDATE fis_cfdi_descargados SET estatus = @est, fecha_estatus = CURRENT_TIMESTAMP
                      WHERE empresa_id = @e AND uuid = @u", cn)
                    ' The status is cut to 20 characters. Listar and Panorama test this text by
                    ' its prefix ('vigente', 'cancel', 'no encontrado'), so their filters work
                    ' only while the stored text keeps those starts.
                    cmd.Parameters.AddWithValue("@est", Left(est.Estado, 20))
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.Parameters.AddWithValue("@u", uuid)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Next
        Return r
    End Function

    ''' <summary>El PDF del CFDI archivado. Si el comprobante es EMITIDO se pasa
    ''' la empresa al formato; si es RECIBIDO, 0. Nothing si no existe.</summary>
    Public Function Pdf(empresaId As Integer, uuid As String) As Byte()
        Dim tipo As String = "", cruda As String = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT tipo, COALESCE(xml,'') FROM fis_cfdi_descargados WHERE empresa_id = @e AND uuid = @u", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@u", (If(uuid, "")).Trim().ToUpperInvariant())
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    tipo = rd.GetString(0)
                    cruda = rd.GetString(1)
                End Using
            End Using
            If cruda = "" Then Return Nothing
            ' The connection stays open here because the PDF builder receives it.
            Return FormatoImpresoPos.PdfDeCfdiArchivado(cn, cruda, If(tipo = "EMITIDO", empresaId, 0))
        End Using
    End Function

#End Region

#Region " === OPCIONES DE LOS FILTROS === "

    ''' <summary>Una opcion de los combos de filtro: clave y descripcion.</summary>
    Public Class OpcionDTO
        Public Property Clave As String = ""
        Public Property Descripcion As String = ""
    End Class

    Public Class OpcionesArchivoDTO
        Public Property TiposComprobante As New List(Of OpcionDTO)
        Public Property FormasPago As New List(Of OpcionDTO)
        Public Property MetodosPago As New List(Of OpcionDTO)
        Public Property Estatus As New List(Of OpcionDTO)
        Public Property EnSistema As New List(Of OpcionDTO)
    End Class

    Public Function Opciones() As OpcionesArchivoDTO
        Dim r As New OpcionesArchivoDTO
        ' Los tipos de comprobante del SAT; la descripcion sale de GenerarPdfCfdi.
        For Each clave In {"I", "E", "P", "N", "T"}
            r.TiposComprobante.Add(New OpcionDTO With {
                .Clave = clave, .Descripcion = GenerarPdfCfdi.DescripcionTipo(clave)})
        Next
        ' Los metodos de pago son fijos del catalogo oficial: PUE una sola
        ' exhibicion, PPD en parcialidades o diferido.
        r.MetodosPago.Add(New OpcionDTO With {.Clave = "PUE", .Descripcion = "Pago en una sola exhibicion"})
        r.MetodosPago.Add(New OpcionDTO With {.Clave = "PPD", .Descripcion = "Pago en parcialidades o diferido"})
        r.Estatus.Add(New OpcionDTO With {.Clave = "VIGENTE", .Descripcion = "Vigente"})
        r.Estatus.Add(New OpcionDTO With {.Clave = "CANCELADO", .Descripcion = "Cancelado"})
        r.Estatus.Add(New OpcionDTO With {.Clave = "NO_ENCONTRADO", .Descripcion = "No encontrado en el SAT"})
        r.Estatus.Add(New OpcionDTO With {.Clave = "SIN_CONSULTAR", .Descripcion = "Sin consultar"})
        ' Las tres respuestas sobre si un CFDI archivado esta en el sistema. El
        ' probable solo indica que hay una compra del mismo RFC y casi del mismo
        ' monto; un humano tiene que confirmar la ligacion.
        r.EnSistema.Add(New OpcionDTO With {.Clave = "SI", .Descripcion = "Si esta en el sistema"})
        r.EnSistema.Add(New OpcionDTO With {.Clave = "PROBABLE", .Descripcion = "Probable (compra del mismo RFC y total)"})
        r.EnSistema.Add(New OpcionDTO With {.Clave = "NO", .Descripcion = "No esta en el sistema"})
        ' Las formas de pago se leen de su tabla maestra del SAT; si falla, el
        ' combo queda vacio y solo se registra el aviso.
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT clave, descripcion FROM cat_sat_forma_pago " &
                                               "WHERE COALESCE(activo,true) ORDER BY clave", cn)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            r.FormasPago.Add(New OpcionDTO With {.Clave = rd.GetString(0), .Descripcion = rd.GetString(1)})
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Log.Warning(ex, "No se pudo leer el catalogo SAT de formas de pago para los filtros del archivo fiscal")
        End Try
        Return r
    End Function

#End Region

#Region " === XML: AYUDANTES === "

    ''' <summary>
    ''' Returns the first direct child with that local name and namespace, or Nothing when there is
    ''' none.
    ''' </summary>
    Private Function Hijo(padre As XmlNode, ns As String, nombre As String) As XmlNode
        For Each n As XmlNode In padre.ChildNodes
            If n.LocalName = nombre AndAlso n.NamespaceURI = ns Then Return n
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A missing node or attribute gives '', so callers can chain Hijo and Atr without null checks.
    ''' Attribute names are case-sensitive.
    ''' </summary>
    Private Function Atr(n As XmlNode, nombre As String) As String
        If n Is Nothing OrElse n.Attributes Is Nothing Then Return ""
        Dim a = n.Attributes(nombre)
        Return If(a Is Nothing, "", a.Value)
    End Function

    ''' <summary>
    ''' Parses with the invariant culture, so '.' is the decimal point and ',' a thousands
    ''' separator: '1,234.50' reads as 1234.50. NumberStyles.Any also accepts signs, parentheses and
    ''' exponents. Returns Nothing when the text is empty or unreadable.
    ''' </summary>
    Private Function Num(texto As String) As Decimal?
        Dim v As Decimal
        If Decimal.TryParse(texto, NumberStyles.Any, CultureInfo.InvariantCulture, v) Then Return v
        Return Nothing
    End Function

    ''' <summary>
    ''' Trims, turns an empty value into NULL rather than '', and cuts to the column width: a
    ''' 30-character Serie keeps its first 25. The readers COALESCE the NULLs back to ''.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As Object
        Dim t = (If(texto, "")).Trim()
        If t = "" Then Return DBNull.Value
        Return If(t.Length > largo, t.Substring(0, largo), t)
    End Function

    ''' <summary>La tasa del traslado de IVA (impuesto 002) del concepto.
    ''' Nothing si el concepto no la trae.</summary>
    Private Function TasaDeTraslado(concepto As XmlNode) As Decimal?
        ' Matches Impuestos, Traslados and Traslado by local name only, and returns the first IVA
        ' rate that parses.
        For Each n As XmlNode In concepto.ChildNodes
            If n.LocalName <> "Impuestos" Then Continue For
            For Each t As XmlNode In n.ChildNodes
                If t.LocalName <> "Traslados" Then Continue For
                For Each tr As XmlNode In t.ChildNodes
                    If tr.LocalName = "Traslado" AndAlso Atr(tr, "Impuesto") = "002" Then
                        Dim v = Num(Atr(tr, "TasaOCuota"))
                        If v.HasValue Then Return v
                    End If
                Next
            Next
        Next
        Return Nothing
    End Function

#End Region

End Module

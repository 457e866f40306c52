' Reads SAT CFDI XML files out of zip packages, gathers the counterparties and line items they
' contain, and creates the missing ones as clients, suppliers and catalog articles for one
' company. AnalizarPaquetes opens every .xml entry and hands each parsed document to
' LeerComprobante. LeerComprobante accumulates into three case-insensitive dictionaries keyed by
' RFC or by a sale/purchase-prefixed description, and MarcarLoQueYaExiste then flags what the
' database already holds. The entries picked from that analysis come back through Importar.
' Importar first makes sure the needed lines and units exist and maps IVA rates to tax ids, then
' saves each record through the client, supplier and article modules. Each database step in this
' module opens its own connection.
Imports System.IO.Compression
Imports System.StringComparer
Imports System.Xml
Imports Npgsql

''' <summary>
''' Importador de CFDI (XML): toma paquetes SAT (.zip), saca los clientes,
''' proveedores y articulos que aparecen en los comprobantes y los da de alta
''' en el sistema, marcando los que ya existen.
''' </summary>
Public Module ImportarCfdiSatPos

    ''' <summary>
    ''' Namespace the stamp element must carry to be found; only its UUID attribute is read, to
    ''' detect the same comprobante appearing twice.
    ''' </summary>
    Private Const TimbreNs As String = "http://www.sat.gob.mx/TimbreFiscalDigital"
    ''' <summary>
    ''' Key under which exempt IVA taxes are stored in the ImpuestosPorTasa map, kept apart from
    ''' numeric rate keys such as "0.16", which LlaveTasa can never produce as this text.
    ''' </summary>
    Private Const LlaveExento As String = "EXENTO"

#Region "DTOs"

    ''' <summary>
    ''' One counterparty aggregated by RFC; Veces counts the comprobantes it appeared in, and the
    ''' text fields keep the last non-empty value seen.
    ''' </summary>
    Public Class ContribuyenteCfdiDTO
        Public Property Rfc As String = ""
        Public Property Nombre As String = ""
        Public Property RegimenFiscal As String = ""
        Public Property CpFiscal As String = ""
        Public Property UsoCfdi As String = ""
        Public Property Veces As Integer
        ''' <summary>
        ''' Set by MarcarLoQueYaExiste from the RFC; Importar skips any entry that has it set.
        ''' </summary>
        Public Property YaExiste As Boolean
    End Class

    ''' <summary>
    ''' One concept aggregated by normalized description, kept separately for sales and for
    ''' purchases, so the same text can yield two entries that differ only in EsVenta.
    ''' </summary>
    Public Class ArticuloCfdiDTO
        Public Property Descripcion As String = ""
        Public Property ClaveProdServ As String = ""
        Public Property ClaveUnidad As String = ""
        Public Property ObjetoImpuesto As String = ""
        ''' <summary>
        ''' Holds the last ValorUnitario that parsed; earlier appearances are overwritten.
        ''' </summary>
        Public Property ValorUnitario As Decimal
        ''' <summary>Tasa de IVA del concepto; Nothing si es exento.</summary>
        Public Property TasaIva As Decimal?
        Public Property IvaExento As Boolean
        Public Property Veces As Integer
        ''' <summary>True si el comprobante donde aparecio fue venta (emitido).</summary>
        Public Property EsVenta As Boolean
        Public Property YaExiste As Boolean
        ''' <summary>Linea sugerida (FamiliasSatPos) para organizar el catalogo.</summary>
        Public Property Linea As String = "GENERAL"
        ''' <summary>Aparece como gasto recurrente (servicio) — no va al catalogo.</summary>
        Public Property EsGasto As Boolean
    End Class

    ''' <summary>
    ''' Comprobantes counts distinct documents processed and Repetidos those skipped for a UUID
    ''' already seen; Emitidos plus Recibidos cover only documents that had both Emisor and
    ''' Receptor.
    ''' </summary>
    Public Class AnalisisCfdiDTO
        Public Property Comprobantes As Integer
        Public Property Emitidos As Integer
        Public Property Recibidos As Integer
        Public Property Repetidos As Integer
        Public Property Clientes As New List(Of ContribuyenteCfdiDTO)
        Public Property Proveedores As New List(Of ContribuyenteCfdiDTO)
        Public Property Articulos As New List(Of ArticuloCfdiDTO)
        Public Property Avisos As New List(Of String)
    End Class

    ''' <summary>
    ''' Counts records actually created; Omitidos holds one readable line per skipped or failed
    ''' item.
    ''' </summary>
    Public Class ResultadoImportacionCfdiDTO
        Public Property ClientesNuevos As Integer
        Public Property ProveedoresNuevos As Integer
        Public Property ArticulosNuevos As Integer
        Public Property Omitidos As New List(Of String)
    End Class

    ''' <summary>Lo que el usuario marco para importar (ya revisado en pantalla).</summary>
    Public Class ImportarCfdiRequestDTO
        Public Property EmpresaId As Integer
        Public Property Clientes As New List(Of ContribuyenteCfdiDTO)
        Public Property Proveedores As New List(Of ContribuyenteCfdiDTO)
        Public Property Articulos As New List(Of ArticuloCfdiDTO)
    End Class

#End Region

#Region "Analisis de paquetes"

    ''' <summary>
    ''' Packages are processed in the order given and entries in zip order, which matters because
    ''' later comprobantes overwrite names, keys and prices of earlier ones. Null or empty packages
    ''' are skipped, only entries whose name ends in .xml (any case) are parsed, and a file that
    ''' fails to load becomes a warning instead of stopping the run.
    ''' </summary>
    Public Function AnalizarPaquetes(paquetes As IEnumerable(Of Byte()),
                                     rfcPropio As String, empresaId As Integer) As AnalisisCfdiDTO
        Dim a As New AnalisisCfdiDTO()
        ' The own RFC is trimmed and upper-cased once here; Nothing becomes an empty string.
        Dim mio = (If(rfcPropio, "")).Trim().ToUpperInvariant()
        ' UUIDs seen so far, shared across all packages so a comprobante repeated in two downloads
        ' is counted once.
        Dim vistos As New HashSet(Of String)(OrdinalIgnoreCase)

        Dim clientes As New Dictionary(Of String, ContribuyenteCfdiDTO)(OrdinalIgnoreCase)
        Dim proveedores As New Dictionary(Of String, ContribuyenteCfdiDTO)(OrdinalIgnoreCase)
        Dim articulos As New Dictionary(Of String, ArticuloCfdiDTO)(OrdinalIgnoreCase)

        For Each paquete In paquetes
            If paquete Is Nothing OrElse paquete.Length = 0 Then Continue For
            Using ms As New IO.MemoryStream(paquete)
                Using z As New ZipArchive(ms, ZipArchiveMode.Read)
                    For Each entrada In z.Entries
                        If Not entrada.Name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then Continue For
                        Dim doc As New XmlDocument()
                        Try
                            Using s = entrada.Open()
                                doc.Load(s)
                            End Using
                        Catch
                            a.Avisos.Add("No se pudo leer " & entrada.Name)
                            Continue For
                        End Try
                        LeerComprobante(doc, mio, vistos, a, clientes, proveedores, articulos)
                    Next
                End Using
            End Using
        Next

        ' Results are copied out sorted: counterparties by name, articles by appearance count
        ' descending and then by description, so the most frequent items come first.
        a.Clientes.AddRange(clientes.Values.OrderBy(Function(c) c.Nombre))
        a.Proveedores.AddRange(proveedores.Values.OrderBy(Function(c) c.Nombre))
        a.Articulos.AddRange(articulos.Values.OrderByDescending(Function(x) x.Veces).
                                              ThenBy(Function(x) x.Descripcion))
        ' Runs after the lists are filled, because it flags the entries in a.Clientes,
        ' a.Proveedores and a.Articulos rather than the dictionaries.
        MarcarLoQueYaExiste(a, empresaId)
        Return a
    End Function

    ''' <summary>
    ''' Adds one parsed comprobante into the shared counters and dictionaries owned by
    ''' AnalizarPaquetes.
    ''' </summary>
    Private Sub LeerComprobante(doc As XmlDocument, mio As String, vistos As HashSet(Of String),
                                a As AnalisisCfdiDTO,
                                clientes As Dictionary(Of String, ContribuyenteCfdiDTO),
                                proveedores As Dictionary(Of String, ContribuyenteCfdiDTO),
                                articulos As Dictionary(Of String, ArticuloCfdiDTO))
        Dim raiz = doc.DocumentElement
        If raiz Is Nothing Then Return
        ' Emisor, Receptor and Conceptos are looked up in the root's own namespace, so they must
        ' share it with the root element.
        Dim ns = raiz.NamespaceURI

        ' Idempotencia.
        Dim timbres = doc.GetElementsByTagName("TimbreFiscalDigital", TimbreNs)
        ' A document without a stamp or without a UUID gets an empty uuid and is never treated as
        ' repeated.
        Dim uuid = If(timbres.Count > 0 AndAlso timbres(0).Attributes("UUID") IsNot Nothing,
                      timbres(0).Attributes("UUID").Value, "")
        ' HashSet.Add returns False for a UUID already present; such a document is counted only in
        ' Repetidos.
        If uuid <> "" AndAlso Not vistos.Add(uuid) Then
            a.Repetidos += 1 : Return
        End If
        ' Counted before the Emisor/Receptor check, so Comprobantes can exceed Emitidos plus
        ' Recibidos.
        a.Comprobantes += 1

        Dim emisor = Hijo(raiz, ns, "Emisor")
        Dim receptor = Hijo(raiz, ns, "Receptor")
        If emisor Is Nothing OrElse receptor Is Nothing Then Return
        ' Direction is decided only by the issuer RFC matching the own RFC, ignoring case; every
        ' other document counts as received.
        Dim emitidoPorMi = String.Equals(Atr(emisor, "Rfc"), mio, StringComparison.OrdinalIgnoreCase)
        If emitidoPorMi Then a.Emitidos += 1 Else a.Recibidos += 1

        ' Contraparte = el otro lado de la venta/compra.
        Dim otro = If(emitidoPorMi, receptor, emisor)
        ' Sales feed the client dictionary with the receiver's data, and purchases feed the
        ' supplier dictionary with the issuer's data.
        Dim destino = If(emitidoPorMi, clientes, proveedores)
        Dim rfc = Atr(otro, "Rfc").Trim().ToUpperInvariant()
        ' A counterparty without RFC is not recorded, but the document's concepts are still read
        ' below.
        If rfc <> "" Then
            Dim c As ContribuyenteCfdiDTO = Nothing
            If Not destino.TryGetValue(rfc, c) Then
                c = New ContribuyenteCfdiDTO() With {.Rfc = rfc}
                destino(rfc) = c
            End If
            c.Veces += 1
            ' Only non-empty attributes overwrite, so a later document lacking a name keeps the
            ' earlier one.
            If Atr(otro, "Nombre") <> "" Then c.Nombre = Atr(otro, "Nombre").Trim()
            If emitidoPorMi Then
                ' Datos fiscales del cliente que vienen en el receptor.
                If Atr(otro, "RegimenFiscalReceptor") <> "" Then c.RegimenFiscal = Atr(otro, "RegimenFiscalReceptor")
                If Atr(otro, "DomicilioFiscalReceptor") <> "" Then c.CpFiscal = Atr(otro, "DomicilioFiscalReceptor")
                If Atr(otro, "UsoCFDI") <> "" Then c.UsoCfdi = Atr(otro, "UsoCFDI")
            ElseIf Atr(otro, "RegimenFiscal") <> "" Then
                c.RegimenFiscal = Atr(otro, "RegimenFiscal")
            End If
        End If

        ' Articulos (conceptos), separados por venta o compra.
        Dim conceptos = Hijo(raiz, ns, "Conceptos")
        If conceptos Is Nothing Then Return
        ' Children are matched by local name only, regardless of their namespace.
        For Each concepto As XmlNode In conceptos.ChildNodes
            If concepto.LocalName <> "Concepto" Then Continue For
            Dim descripcion = Normalizar(Atr(concepto, "Descripcion"))
            If descripcion = "" Then Continue For
            ' Example: a sale with Descripcion "Coca  cola<tab>600ml" becomes "COCA COLA 600ML"
            ' and the key "V|COCA COLA 600ML", while the same text on a purchase keys as "C|COCA
            ' COLA 600ML".
            Dim llave = (If(emitidoPorMi, "V|", "C|")) & descripcion
            Dim art As ArticuloCfdiDTO = Nothing
            If Not articulos.TryGetValue(llave, art) Then
                art = New ArticuloCfdiDTO() With {.Descripcion = descripcion, .EsVenta = emitidoPorMi}
                articulos(llave) = art
            End If
            art.Veces += 1
            If Atr(concepto, "ClaveProdServ") <> "" Then art.ClaveProdServ = Atr(concepto, "ClaveProdServ")
            If Atr(concepto, "ClaveUnidad") <> "" Then art.ClaveUnidad = Atr(concepto, "ClaveUnidad")
            If Atr(concepto, "ObjetoImp") <> "" Then art.ObjetoImpuesto = Atr(concepto, "ObjetoImp")
            Dim valor As Decimal
            ' Parsed with invariant culture so the XML decimal point reads the same on any machine
            ' locale; a value that fails to parse leaves the previous price in place.
            If Decimal.TryParse(Atr(concepto, "ValorUnitario"), Globalization.NumberStyles.Any,
                                Globalization.CultureInfo.InvariantCulture, valor) Then art.ValorUnitario = valor
            Dim exento As Boolean
            Dim tasa = TasaDeTraslado(concepto, exento)
            ' A found rate clears an exempt flag left by an earlier appearance; when neither a
            ' rate nor an exemption is found, both values from before are kept.
            If tasa.HasValue Then
                art.TasaIva = tasa : art.IvaExento = False
            End If
            If exento Then
                art.IvaExento = True : art.TasaIva = Nothing
            End If
            ' The line and the expense flag are recomputed on every appearance from the latest
            ' ClaveProdServ.
            Dim fam = FamiliasSatPos.DeClave(art.ClaveProdServ)
            art.Linea = fam.Linea
            art.EsGasto = fam.EsGasto
        Next
    End Sub

    ''' <summary>Tasa del traslado IVA del concepto; marca si es exento.</summary>
    Private Function TasaDeTraslado(concepto As XmlNode, ByRef exento As Boolean) As Decimal?
        ' Walks Impuestos, Traslados and Traslado children by local name and stops at the first
        ' traslado with Impuesto "002" that is either exempt or has a parsable TasaOCuota; a
        ' traslado whose rate does not parse is passed over.
        exento = False
        For Each h As XmlNode In concepto.ChildNodes
            If h.LocalName <> "Impuestos" Then Continue For
            For Each hd As XmlNode In h.ChildNodes
                If hd.LocalName <> "Traslados" Then Continue For
                For Each t As XmlNode In hd.ChildNodes
                    If t.LocalName <> "Traslado" Then Continue For
                    If Atr(t, "Impuesto") <> "002" Then Continue For
                    If String.Equals(Atr(t, "TipoFactor"), "Exento", StringComparison.OrdinalIgnoreCase) Then
                        exento = True : Return Nothing
                    End If
                    Dim v As Decimal
                    If Decimal.TryParse(Atr(t, "TasaOCuota"), Globalization.NumberStyles.Any,
                                        Globalization.CultureInfo.InvariantCulture, v) Then Return v
                Next
            Next
        Next
        ' Nothing with exento still False means no usable IVA traslado was found.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first direct child with the given local name and namespace, or Nothing; deeper
    ''' descendants are not searched.
    ''' </summary>
    Private Function Hijo(padre As XmlNode, ns As String, nombre As String) As XmlNode
        For Each n As XmlNode In padre.ChildNodes
            If n.LocalName = nombre AndAlso n.NamespaceURI = ns Then Return n
        Next
        Return Nothing
    End Function

    Private Function Atr(n As XmlNode, nombre As String) As String
        ' A missing node, attribute collection or attribute all give an empty string, so callers
        ' compare against "" without null checks.
        If n Is Nothing OrElse n.Attributes Is Nothing Then Return ""
        Dim a = n.Attributes(nombre)
        Return If(a Is Nothing, "", a.Value)
    End Function

    ''' <summary>Compacta espacios y mayusculas para que las descripciones se junten.</summary>
    Private Function Normalizar(texto As String) As String
        If texto Is Nothing Then Return ""
        ' Splits on spaces, tabs, CR and LF and rejoins with single spaces, then upper-cases
        ' invariantly and keeps at most 200 characters; for instance "  tornillo<CR><LF> 1/4 "
        ' gives "TORNILLO 1/4".
        Dim partes = texto.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr,
                                             ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Dim r = String.Join(" ", partes).Trim().ToUpperInvariant()
        Return If(r.Length > 200, r.Substring(0, 200), r)
    End Function

    ''' <summary>
    ''' Loads every RFC or description of the company once per catalog and flags the entries by set
    ''' lookup, so it costs three queries however many items were found. Clients and suppliers match
    ''' by RFC ignoring case, and articles match their normalized description against the trimmed,
    ''' upper-cased stored description.
    ''' </summary>
    Private Sub MarcarLoQueYaExiste(a As AnalisisCfdiDTO, empresaId As Integer)
        Using c = Conexion.ObtenerConexion()
            c.Open()

            Dim rs As New HashSet(Of String)(OrdinalIgnoreCase)
            Using cmd As New NpgsqlCommand(
                "SELECT UPPER(COALESCE(rfc,'')) FROM cat_clientes WHERE empresa_id=@e", c)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using r = cmd.ExecuteReader(CommandBehavior.Default)
                    While r.Read() : rs.Add(r.GetString(0)) : End While
                End Using
            End Using
            For Each x In a.Clientes : x.YaExiste = rs.Contains(x.Rfc) : Next

            Dim ps As New HashSet(Of String)(OrdinalIgnoreCase)
            Using cmd As New NpgsqlCommand(
                "SELECT UPPER(COALESCE(rfc,'')) FROM cat_proveedores WHERE empresa_id=@e", c)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using r = cmd.ExecuteReader(CommandBehavior.Default)
                    While r.Read() : ps.Add(r.GetString(0)) : End While
                End Using
            End Using
            For Each x In a.Proveedores : x.YaExiste = ps.Contains(x.Rfc) : Next

            Dim ar As New HashSet(Of String)(OrdinalIgnoreCase)
            Using cmd As New NpgsqlCommand(
                "SELECT UPPER(TRIM(COALESCE(descripcion,''))) FROM cat_articulos WHERE empresa_id=@e", c)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using r = cmd.ExecuteReader(CommandBehavior.Default)
                    While r.Read() : ar.Add(r.GetString(0)) : End While
                End Using
            End Using
            For Each x In a.Articulos : x.YaExiste = ar.Contains(x.Descripcion) : Next
        End Using
    End Sub

#End Region

#Region "Importar (alta real)"

    ''' <summary>
    ''' Takes the entries produced by AnalizarPaquetes after the user's selection; YaExiste is read
    ''' as sent, and items with it set are skipped. Lines and units are ensured before any article
    ''' is saved because LineaDe and UnidadDe read the maps built here.
    ''' </summary>
    Public Function Importar(req As ImportarCfdiRequestDTO) As ResultadoImportacionCfdiDTO
        Dim r As New ResultadoImportacionCfdiDTO()
        Dim unidades = MapaPorCodigo("cat_unidades_medida", req.EmpresaId)
        Dim impuestos = ImpuestosPorTasa(req.EmpresaId)
        Dim lineas = AsegurarLineas(req.Articulos, req.EmpresaId)
        ' AsegurarUnidades adds new codes into the same map loaded above and returns it.
        unidades = AsegurarUnidades(req.Articulos, req.EmpresaId, unidades)

        For Each c In req.Clientes
            ' Skipped items are reported, not created; an empty RFC is reported the same way.
            If c.YaExiste OrElse c.Rfc = "" Then
                r.Omitidos.Add("Cliente " & c.Rfc & " (ya existe)") : Continue For
            End If
            ' The second item of the tuple returned by GuardarCliente is read as the duplicate
            ' flag; the client code is passed empty.
            Dim dup = ClientesPos.GuardarCliente(New ClienteGuardarDTO() With {
                .EmpresaId = req.EmpresaId, .Codigo = "",
                .Nombre = c.Nombre, .RazonSocial = c.Nombre, .Rfc = c.Rfc,
                .RegimenFiscal = c.RegimenFiscal, .CpFiscal = c.CpFiscal,
                .UsoCfdiDefault = c.UsoCfdi, .Activo = True}).Item2
            If dup Then r.Omitidos.Add("Cliente " & c.Rfc & " (duplicado)") Else r.ClientesNuevos += 1
        Next

        For Each p In req.Proveedores
            If p.YaExiste OrElse p.Rfc = "" Then
                r.Omitidos.Add("Proveedor " & p.Rfc & " (ya existe)") : Continue For
            End If
            Dim dup = ProveedoresPos.GuardarProveedor(New ProveedorGuardarDTO() With {
                .EmpresaId = req.EmpresaId, .Codigo = "", .Nombre = p.Nombre,
                .Rfc = p.Rfc, .Activo = True}).Item2
            If dup Then r.Omitidos.Add("Proveedor " & p.Rfc & " (duplicado)") Else r.ProveedoresNuevos += 1
        Next

        ' Articles are saved one by one; a failure in one is recorded in Omitidos and the loop
        ' goes on with the next.
        For Each a In req.Articulos
            If a.YaExiste OrElse a.Descripcion = "" Then
                r.Omitidos.Add("Articulo " & a.Descripcion & " (ya existe)") : Continue For
            End If
            If a.EsGasto Then
                ' Servicio recurrente (luz/agua/etc.) — no es un articulo del catalogo.
                r.Omitidos.Add("Articulo " & a.Descripcion & " (es gasto, no catalogo)") : Continue For
            End If
            ' Nothing when the concept carried no usable IVA or when the company has no matching
            ' active tax.
            Dim impId = ImpuestoDe(a.TasaIva, a.IvaExento, impuestos)
            ' Only sales carry a selling price; purchases pass 0 here and use the unit value as
            ' cost instead. Example: a purchase at 10.1234567 gives valor 0 and a cost computed
            ' from 10.123457, while a sale at the same value gives a price computed from 10.123457
            ' and a cost of 0.
            Dim valor = If(a.EsVenta, Math.Round(a.ValorUnitario, 6), 0D)
            Dim precio As Decimal
            Dim costo As Decimal
            Using c = Conexion.ObtenerConexion() : c.Open()
                ' The factor is built with the article's tax id in the first of five slots and the
                ' rest Nothing, on a fresh connection for each article.
                Dim f = ImpuestosPos.FactorDe(c, Nothing, New Integer?() {impId, Nothing, Nothing, Nothing, Nothing})
                precio = f.NetoUnitario(valor)
                costo = If(a.EsVenta, 0D, f.NetoUnitario(Math.Round(a.ValorUnitario, 6)))
            End Using
            Dim dto As New ArticuloGuardarDTO() With {
                .EmpresaId = req.EmpresaId, .Codigo = "", .Descripcion = a.Descripcion,
                .ClaveProdServSat = a.ClaveProdServ, .ClaveUnidadSat = a.ClaveUnidad,
                .ObjetoImpuesto = If(a.ObjetoImpuesto = "", "02", a.ObjetoImpuesto),
                .UnidadBaseId = UnidadDe(a.ClaveUnidad, unidades),
                .LineaId = LineaDe(a.Linea, lineas),
                .ImpuestoId = impId, .Precio1 = precio, .CostoUltimo = costo,
                .CostoPromedio = costo, .PermiteFraccion = True, .Activo = True}
            Try
                ' The short name is best effort: a name longer than 80 characters is cut, and any
                ' error leaves it empty instead of stopping the import.
                Dim nc = NombreCortoPos.SugerirParaAlta(a.Descripcion, req.EmpresaId)
                dto.NombreCorto = If(nc IsNot Nothing AndAlso nc.Length > 80, nc.Substring(0, 80), nc)
            Catch : dto.NombreCorto = ""
            End Try
            Try
                ' The returned id is what AsegurarEscalaGeneral needs to attach the general price
                ' range.
                Dim idArt = ArticulosPos.GuardarArticulo(dto, False)
                ' Red de seguridad: toda venta guardada deja un precio en la
                ' "tarifa general".
                If a.EsVenta AndAlso valor > 0 Then AsegurarEscalaGeneral(idArt, valor)
                ' Counted only after both the save and the price range succeed; an exception from
                ' either lands in Omitidos with its message.
                r.ArticulosNuevos += 1
            Catch ex As Exception
                r.Omitidos.Add("Articulo " & a.Descripcion & ": " & ex.Message)
            End Try
        Next
        Return r
    End Function

    ''' <summary>
    ''' Se asegura de que cada linea sugerida exista en el catalogo Lineas del
    ''' negocio (cat_lineas_articulo) y regresa codigo -> id.
    ''' </summary>
    Private Function AsegurarLineas(articulos As List(Of ArticuloCfdiDTO),
                                    empresaId As Integer) As Dictionary(Of String, Integer)
        ' Starts from the existing code-to-id map and inserts only the distinct, not yet known
        ' lines needed by articles not flagged YaExiste, including those later skipped as
        ' expenses; a null line counts as GENERAL.
        Dim lineas = MapaPorCodigo("cat_lineas_articulo", empresaId)
        Dim nuevos = articulos.Where(Function(a) Not a.YaExiste).
                               Select(Function(a) If(a.Linea, "GENERAL")).
                               Distinct(OrdinalIgnoreCase).
                               Where(Function(l) Not lineas.ContainsKey(l)).ToList()
        If nuevos.Count = 0 Then Return lineas
        Using c = Conexion.ObtenerConexion() : c.Open()
            For Each codigo In nuevos
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO cat_lineas_articulo (empresa_id, codigo, descripcion, activo) VALUES " &
                    "(@e, @c, @d, true) ON CONFLICT DO NOTHING RETURNING id", c)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    cmd.Parameters.AddWithValue("@d", Titulo(codigo))
                    ' With ON CONFLICT DO NOTHING a conflicting row returns no id, so
                    ' ExecuteScalar gives Nothing and that code stays out of the map; LineaDe will
                    ' then return Nothing for it.
                    Dim res = cmd.ExecuteScalar()
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then
                        lineas(codigo) = Convert.ToInt32(res)
                    End If
                End Using
            Next
        End Using
        Return lineas
    End Function

    ''' <summary>Capitaliza un codigo de linea para mostrarlo ("BEBIDAS" -> "Bebidas").</summary>
    Private Function Titulo(codigo As String) As String
        ' Codes of four characters or fewer are kept as given, and longer ones keep the first
        ' letter and lower-case the rest, so "GENERAL" becomes "General" while "GAS" stays "GAS".
        If codigo.Length <= 4 Then Return codigo
        Return codigo.Substring(0, 1) & codigo.Substring(1).ToLowerInvariant()
    End Function

    Private Function LineaDe(linea As String, lineas As Dictionary(Of String, Integer)) As Integer?
        Dim id As Integer
        ' A null line looks up GENERAL, and a code absent from the map yields Nothing rather than
        ' an error.
        Return If(lineas.TryGetValue(If(linea, "GENERAL"), id), CType(id, Integer?), Nothing)
    End Function

    Private Function MapaPorCodigo(tabla As String, empresaId As Integer) As Dictionary(Of String, Integer)
        ' Reads codigo and id for one company into a case-insensitive map; if two rows share a
        ' code ignoring case, the row read last wins.
        Dim r As New Dictionary(Of String, Integer)(OrdinalIgnoreCase)
        Using c = Conexion.ObtenerConexion() : c.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT codigo, id FROM " & tabla & " WHERE empresa_id=@e", c)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using rd = cmd.ExecuteReader(CommandBehavior.Default)
                    While rd.Read() : r(rd.GetString(0)) = rd.GetInt32(1) : End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Garantiza que el articulo tenga al menos un rango general (todas las
    ''' sucursales) en la lista "PUBLICO".
    ''' No pisa rangos que ya existan.
    ''' </summary>
    Private Sub AsegurarEscalaGeneral(articuloId As Integer, precio As Decimal)
        ' The INSERT ... SELECT inserts nothing when the article's company has no PUBLICO list or
        ' when a general range for that list already exists, so a second call adds no row. The
        ' range covers quantities 0 to 999999.999999 with a NULL sucursal_id, the form the summary
        ' calls the range for all branches.
        Using c = Conexion.ObtenerConexion() : c.Open()
            Using cmd As New NpgsqlCommand(
                "INSERT INTO cat_articulo_precios_rango " &
                "(articulo_id, sucursal_id, lista_precio_id, limite_inferior, limite_superior, precio, activo) " &
                "SELECT @a, NULL, l.id, 0, 999999.999999, @p, true " &
                "  FROM cat_listas_precios l " &
                "  JOIN cat_articulos a ON a.id = @a AND a.empresa_id = l.empresa_id " &
                " WHERE l.codigo = 'PUBLICO'::citext " &
                "   AND NOT EXISTS (SELECT 1 FROM cat_articulo_precios_rango r " &
                "                    WHERE r.articulo_id = @a AND r.sucursal_id IS NULL " &
                "                      AND r.lista_precio_id = l.id)", c)
                cmd.Parameters.AddWithValue("@a", articuloId)
                cmd.Parameters.AddWithValue("@p", precio)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Traduce la clave de unidad del SAT al codigo de unidad del sistema.</summary>
    Private Function CodigoUnidad(claveSat As String) As String
        ' Maps SAT unit keys to five system codes, ignoring case and surrounding spaces; any
        ' unlisted or empty key becomes "Pz".
        Select Case (If(claveSat, "")).Trim().ToUpperInvariant()
            Case "ACT", "E48", "ANN" : Return "Act"
            Case "KGM", "GRM" : Return "Kg"
            Case "LTR", "MLT" : Return "Lt"
            Case "MTR", "CMT", "MTK", "MTQ" : Return "Mt"
            Case Else : Return "Pz"
        End Select
    End Function

    Private Function UnidadDe(claveSat As String, unidades As Dictionary(Of String, Integer)) As Integer?
        Dim id As Integer
        ' Falls back to the "Pz" unit when the mapped code has no id, and gives Nothing only if
        ' "Pz" is missing too.
        If unidades.TryGetValue(CodigoUnidad(claveSat), id) Then Return id
        If unidades.TryGetValue("Pz", id) Then Return id
        Return Nothing
    End Function

    Private Function AsegurarUnidades(articulos As List(Of ArticuloCfdiDTO),
                                      empresaId As Integer,
                                      unidades As Dictionary(Of String, Integer)) As Dictionary(Of String, Integer)
        ' Descriptions for new units; every code CodigoUnidad can return has an entry, so those
        ' codes never use the code itself as a description.
        Dim nombres As New Dictionary(Of String, String)(OrdinalIgnoreCase) From {
            {"Act", "Actividad (servicios, anticipos y pagos)"},
            {"Pz", "Pieza"}, {"Kg", "Kilogramo"}, {"Lt", "Litro"}, {"Mt", "Metro"}}
        ' Only units needed by articles not flagged YaExiste are created, and the map passed in is
        ' updated in place and returned.
        Dim nuevos = articulos.Where(Function(x) Not x.YaExiste).
                               Select(Function(x) CodigoUnidad(x.ClaveUnidad)).
                               Distinct(OrdinalIgnoreCase).
                               Where(Function(u) Not unidades.ContainsKey(u)).ToList()
        If nuevos.Count = 0 Then Return unidades
        Using c = Conexion.ObtenerConexion() : c.Open()
            For Each codigo In nuevos
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO cat_unidades_medida (empresa_id, codigo, descripcion, permite_decimales, activo) " &
                    "VALUES (@e, @c, @d, true, true) ON CONFLICT DO NOTHING RETURNING id", c)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    cmd.Parameters.AddWithValue("@d", If(nombres.ContainsKey(codigo), nombres(codigo), codigo))
                    Dim res = cmd.ExecuteScalar()
                    ' As with lines, a conflicting insert returns no id and the code stays
                    ' unmapped, so UnidadDe falls back to "Pz".
                    If res IsNot Nothing AndAlso Not IsDBNull(res) Then unidades(codigo) = Convert.ToInt32(res)
                End Using
            Next
        End Using
        Return unidades
    End Function

    Private Function LlaveTasa(tasa As Decimal) As String
        ' Trailing zeros are dropped so stored and XML rates meet on the same text: 0.160000 gives
        ' "0.16" and 0.000000 gives "0", with up to six decimals kept.
        Return tasa.ToString("0.######", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Mapa de "llave de tasa" -> id de impuesto activo (IVA).</summary>
    Private Function ImpuestosPorTasa(empresaId As Integer) As Dictionary(Of String, Integer)
        ' Reads only active IVA taxes whose factor is Tasa or Exento (NULL counted as Tasa), with
        ' a non-negative rate and a code not ending in INC. Codes IVA16, IVA0, IVA8 and EXENTO
        ' sort first, then rows go by id, and the ContainsKey check keeps the first id per key, so
        ' those codes win over other taxes with the same rate.
        Dim r As New Dictionary(Of String, Integer)(OrdinalIgnoreCase)
        Using c = Conexion.ObtenerConexion() : c.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT tasa, COALESCE(tipo_factor,'Tasa'), id FROM cat_impuestos " &
                " WHERE empresa_id=@e AND activo AND tipo='IVA' AND tasa >= 0 AND codigo NOT ILIKE '%INC'" &
                "   AND COALESCE(tipo_factor,'Tasa') IN ('Tasa','Exento')" &
                " ORDER BY (codigo IN ('IVA16','IVA0','IVA8','EXENTO')) DESC, id", c)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using rd = cmd.ExecuteReader(CommandBehavior.Default)
                    While rd.Read()
                        ' Every exempt row shares the EXENTO key, whatever rate it stores.
                        Dim llave = If(rd.GetString(1) = "Exento", LlaveExento,
                                       LlaveTasa(rd.GetDecimal(0)))
                        If Not r.ContainsKey(llave) Then r(llave) = rd.GetInt32(2)
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    Private Function ImpuestoDe(tasa As Decimal?, exento As Boolean,
                                impuestos As Dictionary(Of String, Integer)) As Integer?
        Dim llave As String
        ' Exemption takes precedence over a rate; with neither, the article gets no tax id.
        If exento Then
            llave = LlaveExento
        ElseIf tasa.HasValue Then
            llave = LlaveTasa(tasa.Value)
        Else
            Return Nothing
        End If
        Dim id As Integer
        Return If(impuestos.TryGetValue(llave, id), CType(id, Integer?), Nothing)
    End Function

#End Region

End Module

' Collects everything a POS document PDF needs from PostgreSQL into one OrigenDatosDocumento, made
' of flat text fields keyed by name plus named lists of rows. Vocabulario publishes the field and
' list names a template may use, and Armar fills the matching keys. Armar runs its queries one
' after another on one connection: the header with its counterparty, the company contact data, the
' detail rows, the taxes grouped by name and rate, and the payments. It also keeps each row's
' article id in order, so the caller can pass them to FotosDeArticulos for pictures. LogoEmpresa
' reads the logo separately, using the EmpresaId that Armar resolved.
Imports Npgsql

''' <summary>
''' Origen de datos del formato PDF POS. Mucho mas simple que el de
''' GenerarPDFEntidad.OrigenDatos porque un documento de POS es el
''' mismo en todas las empresas: una cotizacion o una remision se
''' ven igual en todos lados. Los datos salen de las mismas tablas
''' que la caja y la vista preliminar.
''' </summary>
Public Module OrigenDatosDocumentoPos

    ''' <summary>
    ''' Result of Armar: the text fields and row lists a template binds to, plus ids needed to fetch
    ''' images afterwards.
    ''' </summary>
    Public Class OrigenDatosDocumento
        Public Property DocumentoId As Long
        Public Property TipoCodigo As String = ""
        Public Property Familia As String = ""
        ''' <summary>
        ''' Company that owns the document's branch, or the active session company when the branch
        ''' has none (see Armar).
        ''' </summary>
        Public Property EmpresaId As Integer
        ''' <summary>
        ''' Case-insensitive keys, so a template asking for "Folio" or "folio" gets the same value;
        ''' every value is already formatted text.
        ''' </summary>
        Public Property Campos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Armar fills the keys "partidas", "impuestos" and "pagos", matching the "{#...}" groups
        ''' in Vocabulario; each row is its own case-insensitive field dictionary.
        ''' </summary>
        Public Property Listas As New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Articulo de cada partida, en orden, para bajarle su foto.</summary>
        Public Property ArticulosDePartidas As New List(Of Integer)
        Public Property EsCfdi As Boolean
    End Class

    ''' <summary>Un campo del vocabulario, con lo necesario para mostrarlo.</summary>
    Public Class CampoVocabularioDTO
        Public Property Grupo As String = ""
        Public Property Nombre As String = ""
        Public Property Descripcion As String = ""
    End Class

    ''' <summary>
    ''' La lista de campos que se pueden poner en un PDF POS. Es la
    ''' misma para todos los documentos; cada documento toma de aqui
    ''' lo que le sirve.
    ''' </summary>
    Public Function Vocabulario() As List(Of CampoVocabularioDTO)
        ' Builds the list in the order fields are added here, so a caller showing it gets groups
        ' in this order.
        Dim l As New List(Of CampoVocabularioDTO)
        ' Small helper that adds one entry; g is the group, n the key Armar writes into Campos or
        ' into a list row, que the text shown to the user.
        Dim a = Sub(g As String, n As String, que As String)
                    l.Add(New CampoVocabularioDTO With {.Grupo = g, .Nombre = n, .Descripcion = que})
                End Sub

        ' Plain fields under Empresa, Documento, Contraparte and Dinero go into Campos; the braced
        ' groups further down are keys inside each row of Listas.
        a("Empresa", "empresa", "Razon social de la empresa que emite")
        a("Empresa", "sucursal", "Sucursal (vacia si se llama igual que la empresa)")
        a("Empresa", "domicilio", "Domicilio de la sucursal")
        a("Empresa", "telefono", "Telefono de la sucursal")
        a("Empresa", "rfc", "RFC de la empresa")
        a("Empresa", "correo_empresa", "Correo de la empresa")
        a("Empresa", "web_empresa", "Pagina web de la empresa")

        a("Documento", "tipo", "Nombre del tipo de documento (COTIZACION, REMISION...)")
        a("Documento", "folio", "Folio con su serie")
        a("Documento", "fecha", "Fecha dd/MM/aaaa")
        a("Documento", "hora", "Hora HH:mm")
        a("Documento", "vencimiento", "Fecha de vencimiento (en una cotizacion, hasta cuando vale)")
        a("Documento", "vigencia_dias", "Dias entre la fecha y el vencimiento")
        a("Documento", "moneda", "Codigo de la moneda (MXN, USD)")
        a("Documento", "condicion", "CONTADO o CREDITO (solo documentos que generan saldo)")
        a("Documento", "usuario", "Quien capturo")
        a("Documento", "caja", "Caja del turno, si paso por caja")
        a("Documento", "surtidor", "Quien surtio")
        a("Documento", "almacen", "Almacen")
        a("Documento", "referencia", "Documento del que se jalo (tipo y folio)")
        a("Documento", "observaciones", "Observaciones del documento")
        a("Documento", "direccion_entrega", "Direccion de entrega (si se envia a domicilio)")
        a("Documento", "fecha_envio", "Fecha de envio")
        a("Documento", "estatus", "Leyenda de estatus (*** DOCUMENTO CANCELADO ***), vacia si esta vigente")

        a("Contraparte", "contraparte_etiqueta", "Cliente o Proveedor")
        a("Contraparte", "cliente", "Nombre del cliente o del proveedor (el del ticket)")
        a("Contraparte", "proveedor", "Nombre del proveedor (vacio en ventas)")
        a("Contraparte", "contraparte_codigo", "Clave del cliente o proveedor")
        a("Contraparte", "contraparte_razon_social", "Razon social")
        a("Contraparte", "contraparte_rfc", "RFC (vacio si es generico)")
        a("Contraparte", "contraparte_domicilio", "Calle, colonia y poblacion")
        a("Contraparte", "contraparte_cp", "Codigo postal")
        a("Contraparte", "contraparte_telefono", "Telefono")
        a("Contraparte", "contraparte_correo", "Correo")
        a("Contraparte", "contraparte_dias_credito", "Plazo de credito en dias")

        a("Dinero", "subtotal", "Subtotal")
        a("Dinero", "descuento", "Descuento (vacio si no hay)")
        a("Dinero", "impuestos", "Total de impuestos")
        a("Dinero", "total", "Total")
        a("Dinero", "saldo", "Saldo pendiente (vacio si no hay)")
        a("Dinero", "importe_letra", "El total con letra")
        a("Dinero", "piezas", "Renglones del documento")
        a("Dinero", "kilos", "Kilos (solo lo que se pesa)")
        a("Dinero", "cobrado", "Suma de los pagos")

        ' Keys of each row in Listas("partidas"); a template repeats its block once per detail
        ' row.
        a("{#partidas}", "consecutivo", "1, 2, 3...")
        a("{#partidas}", "codigo", "Clave del articulo")
        a("{#partidas}", "descripcion", "Descripcion del renglon")
        a("{#partidas}", "nombre_corto", "Nombre corto del articulo (o la descripcion si no tiene)")
        a("{#partidas}", "detalle", "Texto largo del articulo (Comentarios de su ficha)")
        a("{#partidas}", "cantidad", "Cantidad")
        a("{#partidas}", "unidad", "Unidad del renglon")
        a("{#partidas}", "equivalencia", "Equivalencia en unidad base (x 25 = 75 KG)")
        a("{#partidas}", "precio", "Precio unitario")
        a("{#partidas}", "descuento_pct", "Descuento %")
        a("{#partidas}", "descuento_renglon", "Descuento del renglon en importe")
        a("{#partidas}", "impuesto_renglon", "Impuestos del renglon")
        a("{#partidas}", "importe_neto", "Importe antes de impuestos")
        a("{#partidas}", "importe", "Importe del renglon con impuestos")
        a("{#partidas}", "paquete", "Paquete del que salio")
        a("{#partidas}", "promocion", "Promocion que lo genero")

        ' The "importe" key appears in three groups; it does not clash because each group's rows
        ' are separate dictionaries.
        a("{#impuestos}", "impuesto", "Nombre del impuesto")
        a("{#impuestos}", "tasa", "Tasa en %")
        a("{#impuestos}", "importe", "Importe de ese impuesto")
        a("{#pagos}", "formapago", "Forma de pago")
        a("{#pagos}", "referencia", "Referencia")
        a("{#pagos}", "importe", "Importe aplicado")

        Return l
    End Function

    ''' <summary>
    ''' Toma los datos que necesita una hoja para documentos de POS:
    ''' tipo y folio, fecha y hora, moneda y totales, importe con
    ''' letra, el cliente o proveedor, los renglones, los impuestos
    ''' y los pagos. La lectura es la misma que usan la caja y la vista
    ''' preliminar, asi el PDF sale igual que todo lo demas.
    ''' </summary>
    Public Function Armar(cn As NpgsqlConnection, documentoId As Long) As OrigenDatosDocumento
        ' Throws InvalidOperationException if the id has no header row, and nothing is returned in
        ' that case.
        Dim o As New OrigenDatosDocumento With {.DocumentoId = documentoId}
        Dim c = o.Campos

        ' Holds afecta_cxc_cxp (column 5), which decides whether "condicion" is printed.
        Dim esCfdI As Boolean = False
        Dim sucursalId As Integer
        Dim fecha As Date
        Dim vence As Date?
        Dim subtotal, descuento, impuestos, total, saldo As Decimal
        Dim estatus As String = ""
        ' Default used only until the header is read; the query already falls back to 'MXN' when
        ' the document has no currency.
        Dim monedaCod As String = "MXN"
        ' One row per document: type data, totals, names of user, cash box, dispatcher and
        ' warehouse, the referenced document, and counterparty data. The provider columns are
        ' preferred over the client ones in every COALESCE, and "Publico en general" is used when
        ' neither exists.
        Using c1 = New NpgsqlCommand("SELECT td.codigo, td.nombre, COALESCE(td.genero,''), COALESCE(td.naturaleza,''), COALESCE(td.afecta_inventario,false)," & vbLf &
            "       COALESCE(td.afecta_cxc_cxp,false), COALESCE(td.proceso_negocio,''), COALESCE(td.orden_proceso,0)," & vbLf &
            "       d.serie, d.folio, d.fecha, d.fecha_vencimiento, d.subtotal, d.descuento_total, d.impuesto_total, d.total, COALESCE(d.saldo,0), d.estatus," & vbLf &
            "       COALESCE(sm.codigo::text,'MXN'), d.sucursal_id, COALESCE(s.empresa_id,0), COALESCE(d.observaciones,'')," & vbLf &
            "       COALESCE(u.nombre,''), COALESCE(cj.codigo::text,''), COALESCE(su.nombre,''), COALESCE(a.nombre,'')," & vbLf &
            "       COALESCE(d.direccion_entrega,''), d.fecha_envio," & vbLf &
            "       CASE WHEN rf.id IS NULL THEN '' ELSE COALESCE(rtd.nombre,'') || ' ' || " & FolioDocumento.FragmentoSql("rf") & " END," & vbLf &
            "       (d.proveedor_id IS NOT NULL)," & vbLf &
            "       COALESCE(pr.nombre, c.nombre, 'Publico en general'), COALESCE(pr.codigo::text, c.codigo::text, '')," & vbLf &
            "       COALESCE(pr.razon_social, c.razon_social, ''), COALESCE(pr.rfc::text, c.rfc::text, '')," & vbLf &
            "       CASE WHEN pr.id IS NOT NULL THEN concat_ws(', ', NULLIF(pr.direccion1,''), NULLIF(pr.direccion2,''), NULLIF(pr.poblacion,''), NULLIF(pr.estado,''))" & vbLf &
            "            ELSE concat_ws(', ', NULLIF(c.calle_numero,''), NULLIF(c.colonia,''), NULLIF(c.poblacion,''), NULLIF(c.estado,'')) END," & vbLf &
            "       COALESCE(pr.codigo_postal, c.codigo_postal, ''), COALESCE(pr.telefono, c.telefono, ''), COALESCE(pr.email, c.email, '')," & vbLf &
            "       COALESCE(pr.plazo_credito_dias, c.plazo_credito_dias, 0)" & vbLf &
            "FROM ven_documentos d" & vbLf &
            "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbLf &
            "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbLf &
            "LEFT JOIN sis_monedas sm ON sm.id = d.moneda_id" & vbLf &
            "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbLf &
            "LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id" & vbLf &
            "LEFT JOIN cat_almacenes a ON a.id = d.almacen_id" & vbLf &
            "LEFT JOIN sis_usuarios u ON u.id = d.usuario_id" & vbLf &
            "LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id" & vbLf &
            "LEFT JOIN cat_cajas cj ON cj.id = cs.caja_id" & vbLf &
            "LEFT JOIN cat_surtidores su ON su.id = d.surtidor_id" & vbLf &
            "LEFT JOIN ven_documentos rf ON rf.id = d.documento_referencia_id" & vbLf &
            "LEFT JOIN ven_tipos_documento rtd ON rtd.id = rf.tipo_documento_id" & vbLf &
            "WHERE d.id=@id", cn)
            c1.Parameters.AddWithValue("@id", documentoId)
            Using r = c1.ExecuteReader()
                ' Each reader sits in its own Using and is closed before the next command, because
                ' one Npgsql connection runs only one open reader at a time.
                If Not r.Read() Then Throw New InvalidOperationException("Documento no encontrado: " & documentoId)
                o.TipoCodigo = r.GetString(0)
                c("tipo") = r.GetString(1).ToUpperInvariant()
                ' The family is derived from the type's gender, nature, inventory and receivable
                ' flags, business process and process order (columns 2 to 7), not from its code.
                o.Familia = FormatoImpresoPos.FamiliaPorEfectos(r.GetString(2), r.GetString(3),
                    r.GetBoolean(4), r.GetBoolean(5), r.GetString(6), Convert.ToInt32(r.GetValue(7)))
                esCfdI = r.GetBoolean(5)
                ' A document with no series passes an empty series to the folio formatter.
                c("folio") = FolioDocumento.Formatear(If(r.IsDBNull(8), "", r.GetString(8)), r.GetInt64(9))
                fecha = r.GetDateTime(10)
                If Not r.IsDBNull(11) Then vence = r.GetDateTime(11)
                subtotal = r.GetDecimal(12) : descuento = r.GetDecimal(13) : impuestos = r.GetDecimal(14)
                total = r.GetDecimal(15) : saldo = r.GetDecimal(16) : estatus = r.GetString(17)
                monedaCod = r.GetString(18)
                sucursalId = r.GetInt32(19)
                o.EmpresaId = r.GetInt32(20)
                c("observaciones") = r.GetString(21)
                c("usuario") = r.GetString(22)
                c("caja") = r.GetString(23)
                c("surtidor") = r.GetString(24)
                c("almacen") = r.GetString(25)
                c("direccion_entrega") = r.GetString(26)
                c("fecha_envio") = If(r.IsDBNull(27), "", r.GetDateTime(27).ToString(FormatoPos.FormatoFecha))
                ' Trimmed because when the referenced type has no name, the concatenation starts
                ' with the space that separates type and folio.
                c("referencia") = r.GetString(28).Trim
                Dim esProveedor = r.GetBoolean(29)
                c("contraparte_etiqueta") = If(esProveedor, "Proveedor", "Cliente")
                c("cliente") = r.GetString(30)
                ' "cliente" always carries the counterparty name, whichever side it is;
                ' "proveedor" repeats it only for purchase documents.
                c("proveedor") = If(esProveedor, r.GetString(30), "")
                c("contraparte_codigo") = r.GetString(31)
                c("contraparte_razon_social") = r.GetString(32)
                c("contraparte_rfc") = TicketServerPos.RfcParaImprimir(r.GetString(33))
                c("contraparte_domicilio") = r.GetString(34)
                c("contraparte_cp") = r.GetString(35)
                c("contraparte_telefono") = r.GetString(36)
                c("contraparte_correo") = r.GetString(37)
                Dim diasCredito = Convert.ToInt32(r.GetValue(38))
                ' A term of 0 days prints as empty, not as "0".
                c("contraparte_dias_credito") = If(diasCredito > 0, diasCredito.ToString, "")
            End Using
        End Using
        ' Adds the branch header fields into the same dictionary; the "logo" key is then dropped
        ' because the logo is read as bytes by LogoEmpresa.
        TicketServerPos.LlenarEncabezadoDeSucursal(cn, sucursalId, c)
        c.Remove("logo")
        ' The header query returns 0 when the branch has no company, so the active session company
        ' is used instead.
        If o.EmpresaId = 0 Then o.EmpresaId = Sesion.EmpresaActivaId

        ' trae el correo y la pagina web de la empresa
        Using c1 = New NpgsqlCommand("SELECT COALESCE(correo,''), COALESCE(pagina_web,'') FROM tes_empresas WHERE id=@e", cn)
            c1.Parameters.AddWithValue("@e", o.EmpresaId)
            Using r = c1.ExecuteReader()
                ' If the company row is missing, correo_empresa and web_empresa are simply not
                ' added to Campos.
                If r.Read Then
                    c("correo_empresa") = r.GetString(0)
                    c("web_empresa") = r.GetString(1)
                End If
            End Using
        End Using

        c("fecha") = fecha.ToString(FormatoPos.FormatoFecha)
        ' A time of exactly midnight is taken as a date without time and prints an empty hour; a
        ' time such as 14:05 prints "14:05".
        c("hora") = If(fecha.TimeOfDay = TimeSpan.Zero, "", fecha.ToString("HH:mm"))
        c("vencimiento") = If(vence.HasValue, vence.Value.ToString(FormatoPos.FormatoFecha), "")
        ' Days between the two dates, ignoring time of day: a due date 15 days after the issue
        ' date gives 15; a due date on the same day or earlier gives 0, which prints as empty.
        Dim dias As Integer = If(vence.HasValue, CInt((vence.Value.Date - fecha.Date).TotalDays), 0)
        c("vigencia_dias") = If(dias > 0, dias.ToString, "")
        c("moneda") = monedaCod
        c("subtotal") = FormatoPos.Moneda(subtotal)
        c("descuento") = If(descuento <> 0, FormatoPos.Moneda(descuento), "")
        c("impuestos") = FormatoPos.Moneda(impuestos)
        c("total") = FormatoPos.Moneda(total)
        c("saldo") = If(saldo > 0, FormatoPos.Moneda(saldo), "")
        ' The absolute total is passed as an invariant-culture string so the decimal separator is
        ' always a dot; a total of -250.50 is spelled as 250.50.
        c("importe_letra") = GenerarPdfCfdi.ImporteConLetra(Math.Abs(total).ToString(System.Globalization.CultureInfo.InvariantCulture), monedaCod)
        ' Only documents that affect receivables or payables with a positive total get a
        ' condition: total 100 with balance 40 gives CREDITO, with balance 0 gives CONTADO, and a
        ' total of 0 gives empty.
        c("condicion") = If(esCfdI AndAlso total > 0, If(saldo > 0, "CREDITO", "CONTADO"), "")
        ' Any status other than exactly "CANCELADO" leaves the legend empty.
        c("estatus") = If(estatus = "CANCELADO", "*** DOCUMENTO CANCELADO ***", "")

        ' ___________ partidas
        Dim partidas As New List(Of Dictionary(Of String, String))
        Dim kg As Decimal
        ' Detail rows in renglon order. The five tax amounts are added into one per-row tax value,
        ' and the short name falls back to the row description when it is blank.
        Using c1 = New NpgsqlCommand("SELECT dd.codigo_articulo, dd.descripcion_articulo, dd.cantidad, COALESCE(u.codigo::text,''), dd.precio_unitario," & vbLf &
            "       dd.descuento_pct, COALESCE(dd.descuento_importe,0)," & vbLf &
            "       COALESCE(dd.impuesto_importe,0)+COALESCE(dd.impuesto2_importe,0)+COALESCE(dd.impuesto3_importe,0)+COALESCE(dd.impuesto4_importe,0)+COALESCE(dd.impuesto5_importe,0)," & vbLf &
            "       COALESCE(dd.importe_neto,0), dd.total_linea, dd.factor_conversion, COALESCE(ub.codigo::text,'')," & vbLf &
            "       COALESCE(NULLIF(trim(a.nombre_corto),''), dd.descripcion_articulo), COALESCE(a.comentarios,'')," & vbLf &
            "       COALESCE(k.codigo::text,''), COALESCE(pm.nombre,''), dd.articulo_id" & vbLf &
            "FROM ven_documentos_detalle dd" & vbLf &
            "LEFT JOIN cat_unidades_medida u ON u.id = dd.unidad_id" & vbLf &
            "LEFT JOIN cat_articulos a ON a.id = dd.articulo_id" & vbLf &
            "LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" & vbLf &
            "LEFT JOIN cat_articulos k ON k.id = dd.kit_articulo_id" & vbLf &
            "LEFT JOIN ven_promociones pm ON pm.id = dd.promocion_id" & vbLf &
            "WHERE dd.documento_id=@id ORDER BY dd.renglon", cn)
            c1.Parameters.AddWithValue("@id", documentoId)
            Using r = c1.ExecuteReader()
                Dim renglon = 0
                While r.Read()
                    ' The consecutive number counts rows as read, so it stays 1, 2, 3... even if
                    ' the stored renglon values skip numbers.
                    renglon += 1
                    Dim cantidad = r.GetDecimal(2)
                    Dim factor As Decimal? = If(r.IsDBNull(10), New Decimal?(), r.GetDecimal(10))
                    ' Code of the article's base unit, not of the row's unit.
                    Dim eq As String = r.GetString(11)
                    Dim equivalencia As String = ""
                    ' Printed only when the factor exceeds 1 and a base unit exists: quantity 3,
                    ' factor 25, base KG gives about "x 25 = 75 KG".
                    If factor.HasValue AndAlso factor.Value > 1 AndAlso eq <> "" Then
                        equivalencia = "x " & FormatoPos.CantidadPrecisa(factor.Value) & " = " &
                            FormatoPos.CantidadPrecisa(cantidad * factor.Value) & " " & eq
                    End If
                    ' Weight is added up for articles whose base unit starts with KG: 3 bags with
                    ' factor 25 add 75; with no factor, or a factor of 0 or less, the quantity 3
                    ' is added as it is.
                    If eq.StartsWith("KG", StringComparison.OrdinalIgnoreCase) Then
                        ' si se pesa y se vende por bulto, se van a KILOS
                        kg += cantidad * If(factor.HasValue AndAlso factor.Value > 0, factor.Value, 1D)
                    End If
                    partidas.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                        {"consecutivo", renglon.ToString},
                        {"codigo", r.GetString(0)},
                        {"descripcion", r.GetString(1)},
                        {"cantidad", FormatoPos.CantidadPrecisa(cantidad)},
                        {"unidad", r.GetString(3)},
                        {"precio", FormatoPos.Moneda(r.GetDecimal(4))},
                        {"descuento_pct", If(r.GetDecimal(5) <> 0, r.GetDecimal(5).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture), "")},
                        {"descuento_renglon", If(r.GetDecimal(6) <> 0, FormatoPos.Moneda(r.GetDecimal(6)), "")},
                        {"impuesto_renglon", FormatoPos.Moneda(r.GetDecimal(7))},
                        {"importe_neto", FormatoPos.Moneda(r.GetDecimal(8))},
                        {"importe", FormatoPos.Moneda(r.GetDecimal(9))},
                        {"equivalencia", equivalencia},
                        {"nombre_corto", r.GetString(12)},
                        {"detalle", r.GetString(13).Trim},
                        {"paquete", r.GetString(14)},
                        {"promocion", r.GetString(15)}})
                    ' Kept in the same order as partidas, so position i in this list is the
                    ' article of row i.
                    o.ArticulosDePartidas.Add(r.GetInt32(16))
                End While
            End Using
        End Using
        o.Listas("partidas") = partidas
        ' Counts detail rows, not units sold; five rows of 10 pieces each give "5".
        c("piezas") = partidas.Count.ToString("N0", FormatoPos.Proveedor)
        ' Empty when no row is weighed.
        c("kilos") = If(kg > 0, FormatoPos.CantidadPrecisa(kg), "")

        ' ___________ impuestos
        Dim listaImpuestos As New List(Of Dictionary(Of String, String))
        ' The subquery turns the five tax slots of each row into separate rows. The inner join
        ' drops empty slots, and the grouping adds equal taxes across rows. Groups that add up to
        ' zero are left out, and the list is sorted by tax name.
        Using c1 = New NpgsqlCommand("SELECT i.nombre, COALESCE(i.tasa,0), SUM(x.importe)" & vbLf &
            "FROM (SELECT impuesto_id id, impuesto_importe importe FROM ven_documentos_detalle WHERE documento_id=@id" & vbLf &
            "      UNION ALL SELECT impuesto2_id, impuesto2_importe FROM ven_documentos_detalle WHERE documento_id=@id" & vbLf &
            "      UNION ALL SELECT impuesto3_id, impuesto3_importe FROM ven_documentos_detalle WHERE documento_id=@id" & vbLf &
            "      UNION ALL SELECT impuesto4_id, impuesto4_importe FROM ven_documentos_detalle WHERE documento_id=@id" & vbLf &
            "      UNION ALL SELECT impuesto5_id, impuesto5_importe FROM ven_documentos_detalle WHERE documento_id=@id) x" & vbLf &
            "INNER JOIN cat_impuestos i ON i.id = x.id" & vbLf &
            "GROUP BY i.nombre, i.tasa HAVING SUM(x.importe) <> 0 ORDER BY i.nombre", cn)
            c1.Parameters.AddWithValue("@id", documentoId)
            Using r = c1.ExecuteReader()
                While r.Read()
                    Dim tasa = r.GetDecimal(1)
                    ' Rates of magnitude 1 or less are read as fractions and shown as percent:
                    ' 0.16 gives 16, while 16 stays 16; the sign is dropped when printing.
                    Dim tp = If(Math.Abs(tasa) <= 1D, tasa * 100D, tasa)
                    listaImpuestos.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                        {"impuesto", r.GetString(0)},
                        {"tasa", Math.Abs(tp).ToString("0.##", System.Globalization.CultureInfo.InvariantCulture)},
                        {"importe", FormatoPos.Moneda(r.GetDecimal(2))}})
                End While
            End Using
        End Using
        o.Listas("impuestos") = listaImpuestos

        ' ___________ pagos
        Dim pagos As New List(Of Dictionary(Of String, String))
        Dim cobrado As Decimal
        ' Payments in the order they were stored.
        Using c1 = New NpgsqlCommand("SELECT fp.nombre, dp.importe, COALESCE(dp.referencia,'') FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id=@id ORDER BY dp.id", cn)
            c1.Parameters.AddWithValue("@id", documentoId)
            Using r = c1.ExecuteReader()
                While r.Read()
                    cobrado += r.GetDecimal(1)
                    pagos.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                        {"formapago", r.GetString(0)},
                        {"importe", FormatoPos.Moneda(r.GetDecimal(1))},
                        {"referencia", r.GetString(2)}})
                End While
            End Using
        End Using
        o.Listas("pagos") = pagos
        ' No payments gives an empty field, while payments that add up to zero still print the
        ' amount.
        c("cobrado") = If(pagos.Count > 0, FormatoPos.Moneda(cobrado), "")

        Return o
    End Function

    ''' <summary>Las fotos de varios articulos, de un jalon.</summary>
    Public Function FotosDeArticulos(cn As NpgsqlConnection, ids As IEnumerable(Of Integer)) As Dictionary(Of Integer, Byte())
        Dim d As New Dictionary(Of Integer, Byte())
        ' Ids of 0 or less are discarded and repeats removed, so each article is queried once.
        Dim arr = (From i In ids Where i > 0).Distinct.ToArray
        ' Returns the empty dictionary without a query when nothing is left.
        If arr.Length = 0 Then Return d
        ' The array is sent as one parameter and matched with ANY. Articles without an image, or
        ' not found, are absent from the result, so callers must check that the key exists.
        Using c1 = New NpgsqlCommand("SELECT id, imagen_contenido FROM cat_articulos WHERE id = ANY(@ids) AND imagen_contenido IS NOT NULL", cn)
            c1.Parameters.AddWithValue("@ids", arr)
            Using r = c1.ExecuteReader
                While r.Read
                    d(r.GetInt32(0)) = CType(r.GetValue(1), Byte())
                End While
            End Using
        End Using
        Return d
    End Function

    ''' <summary>El logo de la empresa, si lo pueden ver. Si no, vacio.</summary>
    Public Function LogoEmpresa(cn As NpgsqlConnection, empresaId As Integer) As Byte()
        ' Any error while reading is swallowed and gives Nothing, the same result as a missing
        ' company or a NULL logo.
        Try
            Using c1 = New NpgsqlCommand("SELECT logo FROM tes_empresas WHERE id=@id", cn)
                c1.Parameters.AddWithValue("@id", empresaId)
                Dim v = c1.ExecuteScalar
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return CType(v, Byte())
            End Using
        Catch
        End Try
        Return Nothing
    End Function

End Module

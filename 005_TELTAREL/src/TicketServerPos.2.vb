Imports Npgsql

Partial Public Module TicketServerPos

    ''' <summary>
    ''' Construye el texto plano (idéntico al que se imprimiría) de un ticket
    ''' ya registrado, siguiendo las líneas reales del documento. El ancho de
    ''' papel es el de la caja de la sesión del documento. Con
    ''' <paramref name="leyenda"/> se agrega una leyenda al pie.
    ''' <paramref name="marcarDevuelto"/> marca los artículos devueltos y
    ''' produce el soporte de devolución.
    ''' </summary>
    Public Function ConstruirTextoTicket(documentoId As Long, Optional leyenda As String = Nothing,
                                         Optional marcarDevuelto As Boolean = False) As String
        ' Registro estructurado al mismo tiempo que el texto (misma lectura de
        ' cifras, sin duplicarla), para la capa de plantillas: las partidas y
        ' pagos, y los datos del documento tal como se imprimen aquí.
        Dim docDatos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' The partidas and pagos tables are always present, even when empty, so templates can
        ' iterate them without checking.
        Dim tablas As New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
        tablas("partidas") = New List(Of Dictionary(Of String, String))
        tablas("pagos") = New List(Of Dictionary(Of String, String))
        ' These counters take rows from both the sale detail and the inventory movements. Only one
        ' of the two sources ever produces rows for a given document.
        Dim totalRenglones As Integer = 0
        Dim totalKg As Decimal = 0
        ' El ancho de papel lo dicta la caja del cobro. Se fija como alcance
        ' para todo el armado (se restaura al salir, aun si hay error).
        Using AlcanceAncho(AnchoDeCajaSesionDeDocumento(documentoId))

            ' One connection serves every query below and is opened inside the width scope, so all
            ' output uses the same paper width.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()

                Dim sb As New System.Text.StringBuilder()

                ' --- Datos del documento ---
                Dim tipoCodigo, tipoNombre, sucursal, cliente, usuario, serie, estatus As String
                Dim folio As Long
                Dim suc As Integer
                Dim fecha As DateTime
                Dim subtotal, descuento, impuestos, total, saldo As Decimal
                Dim domSuc, telSuc, cfdiUuid, genero As String
                Dim almacen As String = "", observaciones As String = "", proveedor As String = "", surtidor As String = ""
                Dim dtTicket As String = "VENTA"
                Dim tieneCliente As Boolean
                Dim esDevolucion As Boolean
                Dim esCompra As Boolean
                Dim usaAlmacen As Boolean   ' el género afecta almacén (inventario, maquila, producción, logística)
                Dim esMaquila As Boolean    ' servicio: partidas sin precios
                Dim esProduccion As Boolean ' movimiento de almacén con costo (orden de producción)
                Using cmdH As New NpgsqlCommand("SELECT td.codigo, td.nombre, s.nombre, COALESCE(c.nombre,'Publico en general'), u.nombre, d.folio, d.serie, d.fecha, d.subtotal, d.descuento_total, d.impuesto_total, d.total, d.saldo, d.estatus, s.id, COALESCE(s.domicilio,''), COALESCE(s.telefono,''), COALESCE(d.cfdi_uuid,''), d.cliente_id,
       COALESCE(td.genero,''), COALESCE(a.nombre,''), COALESCE(d.observaciones,''), COALESCE(pv.nombre,''), COALESCE(td.afecta_inventario, FALSE), COALESCE(sur.nombre,''), COALESCE(td.naturaleza,'')
FROM ven_documentos d
LEFT JOIN cat_proveedores pv ON pv.id = d.proveedor_id
LEFT JOIN cat_surtidores sur ON sur.id = d.surtidor_id
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
INNER JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_almacenes a ON a.id = d.almacen_id
WHERE d.id=@id", cn)
                    cmdH.Parameters.AddWithValue("@id", documentoId)
                    Using dr = cmdH.ExecuteReader()
                        ' A missing document throws before anything is built, so callers never get
                        ' a partial ticket.
                        If Not dr.Read() Then Throw New InvalidOperationException("Documento no encontrado: " & documentoId)
                        tipoCodigo = dr.GetString(0) : tipoNombre = dr.GetString(1) : sucursal = dr.GetString(2)
                        cliente = dr.GetString(3) : usuario = dr.GetString(4) : folio = dr.GetInt64(5)
                        serie = dr.GetString(6) : fecha = dr.GetDateTime(7) : subtotal = dr.GetDecimal(8)
                        descuento = dr.GetDecimal(9) : impuestos = dr.GetDecimal(10) : total = dr.GetDecimal(11)
                        saldo = dr.GetDecimal(12) : estatus = dr.GetString(13) : suc = dr.GetInt32(14)
                        domSuc = dr.GetString(15) : telSuc = dr.GetString(16) : cfdiUuid = dr.GetString(17)
                        tieneCliente = Not dr.IsDBNull(18)
                        genero = dr.GetString(19)
                        ' INVENTARIO always uses the warehouse. MAQUILA, PRODUCCION and LOGISTICA
                        ' use it only when the document type has afecta_inventario set (column
                        ' 23). Any other género, such as DEVOLUCION or COMPRA, never does.
                        usaAlmacen = (genero = "INVENTARIO") OrElse (dr.GetBoolean(23) AndAlso (genero = "MAQUILA" OrElse genero = "PRODUCCION" OrElse genero = "LOGISTICA"))
                        esMaquila = (usaAlmacen AndAlso genero = "MAQUILA")
                        esProduccion = (usaAlmacen AndAlso genero = "PRODUCCION")
                        ' These read the same column 19 as genero, so a document is at most one of
                        ' return, purchase or warehouse movement. The genre names are compared
                        ' exactly, so the case matters.
                        esDevolucion = (dr.GetString(19) = "DEVOLUCION") : esCompra = (dr.GetString(19) = "COMPRA")
                        ' Tipo de plantilla del ticket según el género del documento;
                        ' los movimientos de almacén se separan por su naturaleza.
                        dtTicket = If(marcarDevuelto OrElse esDevolucion, "VALE_DEVOLUCION",
                                      If(esCompra, "COMPRA",
                                      If(usaAlmacen AndAlso genero = "PRODUCCION", "PRODUCCION",
                                      If(usaAlmacen AndAlso genero = "MAQUILA", "MAQUILA",
                                      If(usaAlmacen,
                                         If(dr.GetString(25) = "CARGO", "ENTRADA_INVENTARIO", "SALIDA_INVENTARIO"),
                                         "VENTA")))))
                        proveedor = dr.GetString(22)
                        surtidor = dr.GetString(24)
                        almacen = dr.GetString(20)
                        observaciones = dr.GetString(21)
                    End Using
                End Using

                Dim folioTxt As String = FolioDocumento.Formatear(serie, folio)

                ' Datos de la empresa, incluida la razón social
                Dim empresaNombre As String = "", empresaRfc As String = "", razonSocial As String = ""
                ' An empty company name or RFC falls back to the general configuration. With no
                ' configuration row the three values stay empty and their header lines are
                ' skipped.
                Using cmdE As New NpgsqlCommand("SELECT COALESCE(NULLIF(e.nombre,''), c.nombre, ''), COALESCE(NULLIF(e.rfc,''), c.rfc, ''), COALESCE(e.nombre_fiscal,'') FROM sis_empresa_configuracion c LEFT JOIN tes_empresas e ON e.id = (SELECT empresa_id FROM sis_sucursales WHERE id=@suc) LIMIT 1", cn)
                    cmdE.Parameters.AddWithValue("@suc", suc)
                    Using drE = cmdE.ExecuteReader()
                        If drE.Read() Then
                            empresaNombre = drE.GetString(0) : empresaRfc = RfcParaImprimir(drE.GetString(1)) : razonSocial = drE.GetString(2).Trim()
                        End If
                    End Using
                End Using

                ' Datos estructurados para la capa de plantillas (la misma
                ' información que se imprime abajo).
                docDatos("logo") = If(EmpresaTieneLogo(cn, suc), "[[LOGO]]", "")
                docDatos("empresa") = empresaNombre.ToUpperInvariant()
                docDatos("nombre_fiscal") = razonSocial.ToUpperInvariant()
                docDatos("sucursal") = SucursalParaImprimir(empresaNombre, sucursal).ToUpperInvariant()
                docDatos("domicilio") = domSuc
                docDatos("telefono") = telSuc
                docDatos("rfc") = empresaRfc
                docDatos("tipo") = tipoNombre.ToUpperInvariant()
                docDatos("folio") = folioTxt
                docDatos("fecha") = fecha.ToString("dd/MM/yyyy")
                docDatos("hora") = fecha.ToString("HH:mm")
                docDatos("usuario") = usuario
                Using cmdCj As New NpgsqlCommand("SELECT COALESCE(c.codigo::text,'') FROM ven_documentos d LEFT JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE d.id=@id", cn)
                    cmdCj.Parameters.AddWithValue("@id", documentoId)
                    ' When there is no cash session or register, this stores an empty string
                    ' rather than failing.
                    docDatos("caja") = Convert.ToString(cmdCj.ExecuteScalar())
                End Using
                docDatos("cliente") = cliente
                ' El cliente se clasifica sin tomar en cuenta los acentos.
                Dim clienteEsPublico As Boolean = (String.IsNullOrWhiteSpace(cliente) OrElse
                                                   SinAcentosTicket(cliente).Trim().ToUpperInvariant().StartsWith("PUBLICO EN GENERAL"))
                docDatos("cliente_registrado") = If(clienteEsPublico, "", cliente)
                docDatos("cliente_publico") = If(clienteEsPublico, cliente, "")
                docDatos("surtidor") = surtidor
                docDatos("proveedor") = proveedor
                docDatos("almacen") = almacen
                docDatos("observaciones") = observaciones

                ' --- Encabezado (NEGOCIO / SUCURSAL / Dirección / Tel / RFC / TIPO / Folio / Fecha / Atendió) ---
                If empresaNombre <> "" Then sb.AppendLine(empresaNombre.ToUpperInvariant())
                ' The line prints only when SucursalParaImprimir gives a non-empty value, but the
                ' text printed is the branch name itself.
                If SucursalParaImprimir(empresaNombre, sucursal) <> "" Then sb.AppendLine(sucursal.ToUpperInvariant())
                If domSuc <> "" Then sb.AppendLine(domSuc)
                If telSuc <> "" Then sb.AppendLine("Tel. " & telSuc)
                If empresaRfc <> "" Then sb.AppendLine("RFC: " & empresaRfc)
                sb.AppendLine(tipoNombre.ToUpperInvariant())
                sb.AppendLine("Folio: " & folioTxt)
                sb.AppendLine("Fecha: " & fecha.ToString("dd/MM/yyyy HH:mm"))
                sb.AppendLine("Atendio: " & usuario)

                ' Warehouse movements and purchases show provider, warehouse and notes. A return
                ' with a provider shows only the first two. Everything else shows the customer.
                If usaAlmacen OrElse esCompra Then
                    ' Movimientos de almacén y compra van a PROVEEDOR.
                    If proveedor <> "" Then sb.AppendLine("Proveedor: " & proveedor)
                    If almacen <> "" Then sb.AppendLine("Almacen: " & almacen)
                    If observaciones <> "" Then sb.AppendLine("Obs.: " & observaciones)
                ElseIf esDevolucion AndAlso proveedor <> "" Then
                    ' La devolución SALE a proveedor.
                    sb.AppendLine("Proveedor: " & proveedor)
                    If almacen <> "" Then sb.AppendLine("Almacen: " & almacen)
                Else
                    ' Cliente; el surtidor va en un renglón aparte si existe.
                    sb.AppendLine("Cliente: " & cliente)
                    If surtidor <> "" Then sb.AppendLine("Surtio: " & surtidor)
                End If
                sb.AppendLine(Separador("-"c))

                ' --- Artículos ---
                ' Un movimiento de almacén sin detalle de venta pero con
                ' movimientos de inventario se lista desde los movimientos.
                Dim faltaMovimientosInv As Boolean = False
                If usaAlmacen Then
                    ' This is true only when the document has no sale detail rows and at least one
                    ' inventory movement. Only then are the items listed from
                    ' inv_movimientos_inventario.
                    Using cmdSin As New NpgsqlCommand("SELECT NOT EXISTS (SELECT 1 FROM ven_documentos_detalle WHERE documento_id=@id) AND EXISTS (SELECT 1 FROM inv_movimientos_inventario WHERE documento_id=@id)", cn)
                        cmdSin.Parameters.AddWithValue("@id", documentoId)
                        faltaMovimientosInv = Convert.ToBoolean(cmdSin.ExecuteScalar())
                    End Using
                End If

                ' Without prices the header drops the Importe column and the totals become a row
                ' count instead of money.
                Dim articulosSinPrecioTotal As Boolean = (faltaMovimientosInv OrElse esMaquila)
                ' Costo total del trabajo de producción (suma de los costos de los movimientos).
                Dim costoTrabajo As Decimal = 0
                sb.AppendLine(If(articulosSinPrecioTotal,
                                 "Cant  Descripcion",
                                 "Cant  Descripcion              Importe"))
                ' Total de ahorro por precio de VOLUMEN: lo que se dejó de pagar
                ' respecto al precio_lista_base. Va al pie, después del TOTAL.
                Dim ahorroVolumen As Decimal = 0
                ' Marca del soporte de devolución.
                If marcarDevuelto Then
                    ' The support banner goes above the item rows, so it prints even when the
                    ' document has no rows.
                    sb.AppendLine(Separador("*"c))
                    sb.AppendLine("*** SOPORTE DE DEVOLUCION ***")
                    sb.AppendLine(Separador("*"c))
                End If
                Using cmdD As New NpgsqlCommand("SELECT d.cantidad, d.descripcion_articulo, d.total_linea, d.precio_unitario, d.precio_lista_base, COALESCE(u.codigo,'') unidad, d.cantidad_devuelta, COALESCE(d.factor_conversion,1), COALESCE(ub.codigo,'') unidad_base FROM ven_documentos_detalle d LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id LEFT JOIN cat_articulos ar ON ar.id = d.articulo_id LEFT JOIN cat_unidades_medida ub ON ub.id = ar.unidad_base_id WHERE d.documento_id=@id ORDER BY d.renglon", cn)
                    cmdD.Parameters.AddWithValue("@id", documentoId)
                    Using dr = cmdD.ExecuteReader()
                        While dr.Read()
                            ' u.codigo: la unidad del renglón.
                            Dim cantidad As Decimal = dr.GetDecimal(0), descripcion As String = dr.GetString(1)
                            Dim importe As Decimal = dr.GetDecimal(2), precio As Decimal = dr.GetDecimal(3), unidad As String = dr.GetString(5)
                            ' Factor para pasar la cantidad a unidades base. Sin
                            ' factor válido queda como Decimal.One.
                            Dim factorRenglon As Decimal = If(dr.IsDBNull(7), Decimal.One, dr.GetDecimal(7))
                            ' Together with the NULL check above, factorRenglon is always positive
                            ' from here on.
                            If factorRenglon <= 0 Then factorRenglon = Decimal.One
                            totalRenglones += 1
                            ' Kilos: cantidad en unidades base cuando la unidad base es KG.
                            If Not dr.IsDBNull(8) AndAlso dr.GetString(8).StartsWith("KG", StringComparison.OrdinalIgnoreCase) Then totalKg += cantidad * factorRenglon
                            ' Valores estructurados (sin recortes propios de la forma
                            ' texto: la plantilla decide). En maquila se omiten los
                            ' precios, como sale impreso.
                            tablas("partidas").Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                {"cantidad", FormatoPos.CantidadPrecisa(cantidad)},
                                {"unidad", unidad},
                                {"descripcion", descripcion},
                                {"precio", If(esMaquila, "", FormatoPos.Moneda(precio))},
                                {"importe", If(esMaquila, "", FormatoPos.Moneda(importe))},
                                {"devuelto", If(Not dr.IsDBNull(6) AndAlso dr.GetDecimal(6) > 0 AndAlso marcarDevuelto <> False, "      >> DEVUELTO: " & dr.GetDecimal(6).ToString("0.###") & " <<", "")}
                            })
                            ' The priced layout cuts descriptions to 24 characters to leave room
                            ' for the amount. The layouts without prices allow 30.
                            Dim desc As String = If(descripcion.Length > 24, descripcion.Substring(0, 24), descripcion)
                            If esMaquila Then
                                ' Maquila: SIN precios, sólo cantidades a trabajar.
                                sb.AppendLine(cantidad.ToString("0.###").PadRight(6) & If(descripcion.Length > 30, descripcion.Substring(0, 30), descripcion))
                                If unidad.Length > 0 Then
                                    sb.AppendLine("      " & cantidad.ToString("0.###") & " " & unidad)
                                End If
                                ' Con factor de conversión se agrega la cantidad en unidades base.
                                If factorRenglon <> Decimal.One AndAlso Not dr.IsDBNull(8) AndAlso dr.GetString(8) <> "" Then
                                    sb.AppendLine("      = " & (cantidad * factorRenglon).ToString("N2") & " " & dr.GetString(8))
                                End If
                            Else
                                ' The amount is right-aligned with ColumnaDobleAlineada on the
                                ' same line as quantity and description.
                                sb.AppendLine(ColumnaDobleAlineada(cantidad.ToString("0.###").PadRight(6) & desc, importe.ToString("N2")))
                                ' Marca de artículos devueltos en el soporte de devolución.
                                If marcarDevuelto AndAlso Not dr.IsDBNull(6) AndAlso dr.GetDecimal(6) > 0 Then
                                    sb.AppendLine("      >> DEVUELTO: " & dr.GetDecimal(6).ToString("0.###") & " <<")
                                End If
                                ' Detalle del precio: cantidad, unidad del renglón y precio unitario.
                                Dim unidadBase As String = dr.GetString(5)
                                sb.AppendLine("      " & cantidad.ToString("0.###") & If(unidadBase.Length > 0, " " & unidadBase, "") & " x " & precio.ToString("N2"))
                                ' Movimiento de almacén con factor de conversión: la
                                ' cantidad en unidades base y el precio por unidad base.
                                If usaAlmacen AndAlso factorRenglon <> Decimal.One AndAlso Not dr.IsDBNull(8) AndAlso dr.GetString(8) <> "" Then
                                    ' For example, 2 units at 250.00 with factor 12.5 print "=
                                    ' 25.00 KG a 20.00/KG".
                                    sb.AppendLine("      = " & (cantidad * factorRenglon).ToString("N2") & " " & dr.GetString(8) & " a " & (precio / factorRenglon).ToString("N2") & "/" & dr.GetString(8))
                                End If
                                ' Ahorro por precio de volumen respecto al precio de lista.
                                If Not dr.IsDBNull(4) Then
                                    Dim precioLista As Decimal = dr.GetDecimal(4)
                                    ' Sólo hay ahorro si el precio de lista es mayor que el cobrado.
                                    If precioLista > precio Then
                                        ' Savings are rounded per line before they are summed. For
                                        ' example, list price 12.50, charged 11.00 and quantity 3
                                        ' give 4.50.
                                        Dim ahorro As Decimal = Math.Round((precioLista - precio) * cantidad, 2)
                                        If ahorro > 0 Then
                                            ahorroVolumen += ahorro
                                            sb.AppendLine(ColumnaDobleAlineada("  Ahorro:", ahorro.ToString("N2")))
                                        End If
                                    End If
                                End If
                            End If
                        End While
                    End Using
                End Using
                ' Movimiento de almacén sin detalle: las partidas salen de los
                ' movimientos de inventario del documento.
                If faltaMovimientosInv Then

                    Using cmdT As New NpgsqlCommand("SELECT m.cantidad, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), COALESCE(ub.codigo,''), COALESCE(a.presentacion_factor,1), m.naturaleza, COALESCE(ac.nombre,'')," &
                           "        m.cantidad_unidad_original, COALESCE(uc.codigo,''), m.costo_unitario" &
                           " FROM inv_movimientos_inventario m" &
                           " JOIN cat_articulos a ON a.id = m.articulo_id" &
                           " LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id" &
                           " LEFT JOIN cat_unidades_medida uc ON uc.id = m.unidad_id" &
                           " LEFT JOIN cat_almacenes ac ON ac.id = m.almacen_contraparte_id" &
                           " WHERE m.documento_id=@id ORDER BY m.id", cn)
                        cmdT.Parameters.AddWithValue("@id", documentoId)
                        Using dr = cmdT.ExecuteReader()
                            While dr.Read()
                                Dim cantBase As Decimal = dr.GetDecimal(0), artNombre As String = dr.GetString(1)
                                Dim unidadBase As String = dr.GetString(2), factor As Decimal = dr.GetDecimal(3)
                                Dim contra As String = dr.GetString(5)
                                ' Renglón registrado en doble unidad: cantidad y etiqueta originales.
                                Dim dobleUnidad As Boolean = (Not dr.IsDBNull(6) AndAlso dr.GetString(7) <> "" AndAlso dr.GetString(7) <> unidadBase)
                                Dim cant As Decimal = If(dobleUnidad, dr.GetDecimal(6), cantBase)
                                Dim unidad As String = If(dobleUnidad, dr.GetString(7), unidadBase)
                                totalRenglones += 1
                                ' presentacion_factor converts the base quantity to kg. For
                                ' example, 4 with factor 25 shows "(100 kg)". A factor of 1 shows
                                ' nothing.
                                Dim convKg As String = If(factor <> 1, " (" & FormatoPos.CantidadPrecisa(cantBase * factor) & " kg)", "")
                                Dim equivDoble As String = If(dobleUnidad, " (= " & FormatoPos.CantidadPrecisa(cantBase) & " " & unidadBase & ")", "")
                                tablas("partidas").Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                    {"cantidad", FormatoPos.CantidadPrecisa(cant)},
                                    {"unidad", unidad},
                                    {"descripcion", artNombre},
                                    {"precio", ""},
                                    {"importe", (convKg & equivDoble).Trim()},
                                    {"devuelto", ""}
                                })
                                sb.AppendLine(cant.ToString("0.###").PadRight(6) & If(artNombre.Length > 30, artNombre.Substring(0, 30), artNombre))
                                sb.AppendLine("      " & cant.ToString("0.###") & If(unidad <> "", " " & unidad, "") & convKg & equivDoble)
                                ' Producción: cada movimiento lleva su costo unitario y
                                ' el costo del renglón va a la derecha.
                                If esProduccion Then
                                    Dim costoUnit As Decimal = dr.GetDecimal(8)
                                    ' The cost uses the base quantity, not the displayed one, and
                                    ' each line is rounded before it is summed. For example, 10 ×
                                    ' 3.456 gives 34.56.
                                    Dim costoLinea As Decimal = Math.Round(cantBase * costoUnit, 2)
                                    costoTrabajo += costoLinea
                                    sb.AppendLine(ColumnaDobleAlineada("      Costo " & costoUnit.ToString("N2") & "/" & unidadBase, costoLinea.ToString("N2")))
                                End If
                                ' Movements with naturaleza SALIDA say where the goods go. Any
                                ' other value says where they come from.
                                If contra <> "" Then sb.AppendLine("      " & If(dr.GetString(4) = "SALIDA", "Va a: ", "Viene de: ") & contra)
                            End While
                        End Using
                    End Using
                End If

                sb.AppendLine(Separador("-"c))

                ' --- Totales ---
                If articulosSinPrecioTotal Then
                    ' Sin precios: renglones y, en producción, el costo total del
                    ' trabajo y la merma si la hubiera.
                    sb.AppendLine(ColumnaDobleAlineada("Renglones:", totalRenglones.ToString()))
                    If esProduccion Then
                        sb.AppendLine(ColumnaDobleAlineada("COSTO TOTAL:", costoTrabajo.ToString("N2")))
                        ' ExecuteScalar keeps only the first matching order's merma. With no
                        ' matching order it returns Nothing and the line is skipped.
                        Using cmdMer As New NpgsqlCommand("SELECT COALESCE(merma_kg,0) FROM pro_ordenes_produccion WHERE documento_salida_id=@id OR documento_entrada_id=@id", cn)
                            cmdMer.Parameters.AddWithValue("@id", documentoId)
                            Dim mermaTotal = cmdMer.ExecuteScalar()
                            If mermaTotal IsNot Nothing AndAlso Not IsDBNull(mermaTotal) AndAlso Convert.ToDecimal(mermaTotal) > 0 Then
                                sb.AppendLine(ColumnaDobleAlineada("Merma:", FormatoPos.CantidadPrecisa(Convert.ToDecimal(mermaTotal)) & " kg"))
                            End If
                        End Using
                    End If
                Else
                    sb.AppendLine(ColumnaDobleAlineada("Subtotal:", subtotal.ToString("N2")))
                    ' The discount line is hidden at exactly zero, but taxes always print.
                    If descuento <> 0 Then sb.AppendLine(ColumnaDobleAlineada("Descuento:", descuento.ToString("N2")))
                    sb.AppendLine(ColumnaDobleAlineada("Impuestos:", impuestos.ToString("N2")))
                    sb.AppendLine(ColumnaDobleAlineada("TOTAL:", total.ToString("N2")))
                End If
                ' Savings only accumulate in the priced layout, so this never prints for layouts
                ' without prices.
                If ahorroVolumen > 0 Then
                    sb.AppendLine(ColumnaDobleAlineada("Ahorro por volumen:", ahorroVolumen.ToString("N2")))
                End If

                ' Devolución: el documento de origen, lo entregado en efectivo, lo
                ' aplicado a cuenta, el vale generado y lo que queda por resolver,
                ' más el bloque de firmas.
                If esDevolucion Then
                    Dim notaNeutra As String = ""
                    Using cmdNC As New NpgsqlCommand("SELECT o.serie, o.folio FROM ven_documentos d JOIN ven_documentos o ON o.id = d.documento_referencia_id WHERE d.id=@id", cn)
                        cmdNC.Parameters.AddWithValue("@id", documentoId)
                        Using drNC = cmdNC.ExecuteReader()
                            ' A NULL serie is passed as an empty string. With no referenced
                            ' document the line is skipped.
                            If drNC.Read() Then notaNeutra = FolioDocumento.Formatear(If(drNC.IsDBNull(0), "", drNC.GetString(0)), drNC.GetInt64(1))
                        End Using
                    End Using
                    ' A return counts as going to a supplier whenever the document has a provider
                    ' name. That changes the labels, the application table and the signature
                    ' captions.
                    Dim devAProveedor As Boolean = (proveedor <> "")
                    Dim efectivoFisico As Decimal
                    Using cmdCj As New NpgsqlCommand("SELECT COALESCE(SUM(importe),0) FROM ven_caja_movimientos WHERE documento_id=@id AND naturaleza='EGRESO'", cn)
                        cmdCj.Parameters.AddWithValue("@id", documentoId)
                        efectivoFisico = Convert.ToDecimal(cmdCj.ExecuteScalar())
                    End Using
                    Dim aplicadoCta As Decimal
                    ' Returns to a supplier sum the payables applications, and all others sum the
                    ' receivables applications, both by documento_pago_id.
                    Using cmdAp As New NpgsqlCommand("SELECT COALESCE(SUM(importe_aplicado),0) FROM " & If(devAProveedor, "cxp_documentos_aplicaciones", "cxc_documentos_aplicaciones") & " WHERE documento_pago_id=@id", cn)
                        cmdAp.Parameters.AddWithValue("@id", documentoId)
                        aplicadoCta = Convert.ToDecimal(cmdAp.ExecuteScalar())
                    End Using
                    Dim alValeDev As Decimal = 0, alValeDevSaldo As Decimal = 0, valeDevVence As DateTime? = Nothing
                    Dim devolvio As Decimal = 0, devFormaPago As String = ""
                    If Not devAProveedor Then
                        ' Vale generado por la devolución y lo regresado por forma de pago.
                        Using cmdDV As New NpgsqlCommand("SELECT d.vale_importe, d.vale_importe - COALESCE((SELECT SUM(dp.importe) FROM ven_documentos_pagos dp JOIN ven_documentos v ON v.id=dp.documento_id WHERE dp.documento_vale_id=d.id AND v.estatus<>'CANCELADO'),0), d.vale_vence,
       COALESCE((SELECT -SUM(p.importe) FROM ven_documentos_pagos p WHERE p.documento_id=d.id AND p.importe<0),0),
       COALESCE((SELECT fp.nombre FROM ven_documentos_pagos p JOIN cat_formas_pago fp ON fp.id=p.forma_pago_id WHERE p.documento_id=d.id AND p.importe<0 LIMIT 1),'')
  FROM ven_documentos d WHERE d.id=@id", cn)
                            cmdDV.Parameters.AddWithValue("@id", documentoId)
                            Using drDV = cmdDV.ExecuteReader()
                                If drDV.Read() Then
                                    alValeDev = drDV.GetDecimal(0) : alValeDevSaldo = drDV.GetDecimal(1)
                                    valeDevVence = If(drDV.IsDBNull(2), CType(Nothing, DateTime?), CType(drDV.GetDateTime(2), DateTime?))
                                    devolvio = drDV.GetDecimal(3) : devFormaPago = drDV.GetString(4)
                                End If
                            End Using
                        End Using
                    End If
                    ' Lo que queda del total devuelto sin entregar ni aplicar.
                    Dim resuelto As Decimal = Math.Max(0D,
                        Math.Abs(total) - efectivoFisico - aplicadoCta - alValeDev - devolvio)
                    sb.AppendLine(Separador("-"c))
                    If notaNeutra <> "" Then
                        sb.AppendLine((If(devAProveedor, "De la compra: ", "Del ticket: ")) & notaNeutra)
                    End If
                    If observaciones <> "" Then sb.AppendLine(observaciones)
                    ' Totals of returns may be stored as negatives, so the absolute value is
                    ' printed.
                    sb.AppendLine(ColumnaDobleAlineada("TOTAL DEVUELTO:", Math.Abs(total).ToString("N2")))
                    If efectivoFisico > 0 Then sb.AppendLine(ColumnaDobleAlineada("Efectivo entregado:", efectivoFisico.ToString("N2")))
                    If aplicadoCta > 0 Then sb.AppendLine(ColumnaDobleAlineada(If(devAProveedor, "Aplicado a su saldo:", "Abonado a su cuenta:"), aplicadoCta.ToString("N2")))
                    If devolvio > 0 Then sb.AppendLine(ColumnaDobleAlineada("Regresado a " & devFormaPago & ":", devolvio.ToString("N2")))
                    ' Residues of half a cent or less are treated as settled.
                    If resuelto > 0.005D Then sb.AppendLine(ColumnaDobleAlineada(If(devAProveedor, "Por resolver (reembolso/NC):", "Devolver en terminal:"), resuelto.ToString("N2")))
                    ' Bloque del vale y su vigencia, sólo si hay vale.
                    If alValeDev > 0 Then
                        sb.AppendLine(Separador("="c))
                        sb.AppendLine("*** VALE DE CAMBIO ***")
                        ' El folio del vale es el de la propia devolución.
                        sb.AppendLine("Folio del vale: " & FolioDocumento.Formatear(serie, folio))
                        sb.AppendLine(ColumnaDobleAlineada("Vale por:", alValeDev.ToString("N2")))
                        ' Renglón «Le queda» SÓLO si ya se consumió algo.
                        If alValeDevSaldo < alValeDev - 0.005D Then
                            sb.AppendLine(ColumnaDobleAlineada("Le queda:", Math.Max(0D, alValeDevSaldo).ToString("N2")))
                        End If
                        ' Vigencia: con fecha o sin ella (vale_vence = NULL).
                        sb.AppendLine(If(valeDevVence.HasValue, "Vigente hasta el " & valeDevVence.Value.ToString("dd/MM/yyyy"), "Sin fecha de vencimiento"))
                        sb.AppendLine("Paga en cualquier caja: presente este ticket.")
                    End If
                    sb.AppendLine(Separador("="c))
                    ' Bloque de firmas.
                    sb.AppendLine("")
                    sb.AppendLine("")
                    ' The signature line is the paper width minus 2, but never shorter than 20.
                    ' For example, a width of 32 gives 30 underscores.
                    sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
                    sb.AppendLine(If(devAProveedor, "Entrega (almacen)", "Recibe (cliente)"))
                    sb.AppendLine("")
                    sb.AppendLine("")
                    sb.AppendLine(New String("_"c, Math.Max(20, AnchoTicket - 2)))
                    sb.AppendLine(If(devAProveedor, "Recibe (proveedor)", "Autoriza"))
                    If Not String.IsNullOrWhiteSpace(leyenda) Then
                        sb.AppendLine(Separador("="c))
                        sb.AppendLine(leyenda.Trim().ToUpperInvariant())
                    End If
                    ' A return always ends here as plain text, even with marcarDevuelto, so the
                    ' payments block and templates are never reached. The enclosing Using still
                    ' restores the width.
                    ConstruirTextoTicket = AjustarAlAncho(sb.ToString())
                    Exit Function
                End If
                ' Movimientos de almacén y compras: sin formas de pago, con
                ' bloque de firmas; en maquila también la firma del maquilador.
                If usaAlmacen OrElse esCompra Then
                    ' Saldo por pagar al proveedor (compras).
                    If esCompra AndAlso saldo > 0 Then sb.AppendLine(ColumnaDobleAlineada("Saldo por pagar:", saldo.ToString("N2")))
                    ' In a single-line If, both statements after Then depend on the condition.
                    If estatus = "CANCELADO" Then sb.AppendLine(Separador("="c)) : sb.AppendLine("*** DOCUMENTO CANCELADO ***")
                    sb.AppendLine(Separador("="c))
                    sb.AppendLine("")
                    sb.AppendLine("")
                    ' Unlike the return block, these signature lines are fixed at 30 characters
                    ' whatever the paper width.
                    sb.AppendLine("______________________________")
                    sb.AppendLine(If(esCompra, "Recibe (almacen)", "Firma de quien autoriza"))
                    If esMaquila Then
                        ' Firma del maquilador.
                        sb.AppendLine("")
                        sb.AppendLine("")
                        sb.AppendLine("______________________________")
                        sb.AppendLine("Firma del maquilador")
                        If proveedor <> "" Then sb.AppendLine(proveedor)
                    End If
                    If Not String.IsNullOrWhiteSpace(leyenda) Then
                        sb.AppendLine(Separador("="c))
                        sb.AppendLine(leyenda.Trim().ToUpperInvariant())
                    End If
                    ' Warehouse movements and purchases also return here as plain text, without
                    ' payments or templates.
                    ConstruirTextoTicket = AjustarAlAncho(sb.ToString())
                    Exit Function
                End If

                ' --- Formas de pago ---
                sb.AppendLine(Separador("-"c))
                sb.AppendLine("Forma de pago:")
                ' Acumuladores de cobro: lo cobrado, lo recibido físicamente y,
                ' de ahí, el cambio.
                Dim sumCobrado As Decimal = 0, sumRecibido As Decimal = 0
                Dim huboPagos As Boolean = False
                Using cmdPg As New NpgsqlCommand("SELECT fp.nombre, dp.importe, dp.referencia, COALESCE(dp.recibido,0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE dp.documento_id=@id", cn)
                    cmdPg.Parameters.AddWithValue("@id", documentoId)
                    Using drPg = cmdPg.ExecuteReader()
                        While drPg.Read()
                            Dim formaPago As String = drPg.GetString(0)
                            Dim importe As Decimal = drPg.GetDecimal(1)
                            Dim pagoRef As String = If(drPg.IsDBNull(2), "", drPg.GetString(2))
                            Dim pagoRec As Decimal = If(drPg.IsDBNull(3), Decimal.Zero, drPg.GetDecimal(3))
                            sb.AppendLine(ColumnaDobleAlineada(formaPago & If(String.IsNullOrEmpty(pagoRef), "", " (" & pagoRef & ")"), importe.ToString("N2")))
                            ' Received counts a payment at least at its amount, so payments with
                            ' no recorded received cash add nothing to the change. For example,
                            ' cash 150 received as 200 plus card 50 gives Cobrado 200, Recibido
                            ' 250 and Cambio 50.
                            sumCobrado += importe : sumRecibido += Math.Max(pagoRec, importe) : huboPagos = True
                            tablas("pagos").Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                                {"formapago", formaPago},
                                {"referencia", pagoRef},
                                {"importe", FormatoPos.Moneda(importe)}
                            })
                        End While
                    End Using
                End Using
                ' Bloque condensado de efectivo: cobrado / recibido / cambio.
                If huboPagos Then
                    sb.AppendLine(ColumnaDobleAlineada("Cobrado:", sumCobrado.ToString("N2")))
                    sb.AppendLine(ColumnaDobleAlineada("Recibido:", sumRecibido.ToString("N2")))
                    sb.AppendLine(ColumnaDobleAlineada("Cambio:", Math.Max(Decimal.Zero, sumRecibido - sumCobrado).ToString("N2")))
                End If
                ' Any positive pending balance is shown, whatever the status.
                If saldo > 0 Then
                    sb.AppendLine(Separador("-"c))
                    sb.AppendLine(ColumnaDobleAlineada("Saldo pendiente:", saldo.ToString("N2")))
                End If
                If estatus = "CANCELADO" Then
                    sb.AppendLine(Separador("="c)) : sb.AppendLine("*** DOCUMENTO CANCELADO ***")
                ElseIf estatus = "PENDIENTE_PAGO" Then
                    sb.AppendLine(Separador("="c)) : sb.AppendLine("*** PENDIENTE DE PAGO ***")
                    sb.AppendLine("Presente este ticket en caja para pagar.")
                End If

                ' --- Soporte de devolución ---
                ' Cierra con la leyenda (o "SOPORTE DE DEVOLUCION") y sale por la
                ' capa de plantillas si hay una; si no, en texto plano.
                If marcarDevuelto Then
                    ' Without a legend the support closes with "SOPORTE DE DEVOLUCION". A given
                    ' legend is trimmed and upper-cased.
                    Dim leyendaD As String = If(String.IsNullOrWhiteSpace(leyenda),
                                                "SOPORTE DE DEVOLUCION", leyenda.Trim().ToUpperInvariant())
                    ' Plantilla del tipo del ticket; si no hay, la de VENTA.
                    Dim plantillaDev As PlantillaTicketPos.PlantillaTicketDTO =
                            PlantillaTicketPos.Obtener(dtTicket, Sesion.EmpresaActivaId)
                    ' If there is no template for the ticket type, the VENTA template is used.
                    ' With neither, the plain text is returned.
                    If plantillaDev Is Nothing Then plantillaDev = PlantillaTicketPos.Obtener("VENTA", Sesion.EmpresaActivaId)
                    If plantillaDev IsNot Nothing Then
                        ' Totals are filled first, and the keys set after this call then take
                        ' precedence for this support.
                        LlenarTotalesPlantilla(docDatos, subtotal, descuento, impuestos, total, ahorroVolumen, saldo, huboPagos, sumCobrado, sumRecibido, totalRenglones, totalKg)
                        ' total_devuelto: la suma de las devoluciones vigentes del
                        ' documento; total_neto: el total menos lo devuelto.
                        Dim yaDev As Decimal = 0
                        ' This is the sum of the absolute totals of non-cancelled returns that
                        ' reference this document. For example, a total of 1000 with 300 returned
                        ' gives total_neto 700.
                        Using cmdYa As New NpgsqlCommand("SELECT COALESCE(SUM(ABS(d.total)),0) FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id WHERE d.documento_referencia_id=@id AND t.genero='DEVOLUCION' AND COALESCE(d.estatus,'') <> 'CANCELADO'", cn)
                            cmdYa.Parameters.AddWithValue("@id", documentoId)
                            yaDev = Convert.ToDecimal(cmdYa.ExecuteScalar())
                        End Using
                        docDatos("total_devuelto") = FormatoPos.Moneda(yaDev)
                        docDatos("total_neto") = FormatoPos.Moneda(total - yaDev)
                        ' Cancelled takes priority over the support status in the template.
                        docDatos("estatus") = If(estatus = "CANCELADO", "*** DOCUMENTO CANCELADO ***", "*** SOPORTE DE DEVOLUCION ***")
                        docDatos("leyenda") = leyendaD
                        ' The support never carries the invoice request.
                        docDatos("factura") = ""
                        ConstruirTextoTicket = PlantillaTicketPos.Render(plantillaDev, docDatos, tablas)
                    Else
                        sb.AppendLine(Separador("="c))
                        sb.AppendLine(leyendaD)
                        ConstruirTextoTicket = AjustarAlAncho(sb.ToString())
                    End If
                    Exit Function
                End If

                ' --- Pie ---
                ' Si todas las partidas son al costo por empresa hermana, se
                ' agrega el aviso a la leyenda.
                Dim alCostoHermana As Boolean
                ' COUNT(*) > 0 keeps a document with no detail rows from being flagged, since
                ' bool_and over no rows is NULL. Any row with a different precio_origen makes the
                ' result false.
                Using cmdC As New NpgsqlCommand("SELECT COUNT(*) > 0 AND bool_and(COALESCE(precio_origen,'') = 'COSTO_HERMANA') FROM ven_documentos_detalle WHERE documento_id=@id", cn)
                    cmdC.Parameters.AddWithValue("@id", documentoId)
                    Dim valorHermana = cmdC.ExecuteScalar()
                    alCostoHermana = valorHermana IsNot Nothing AndAlso Not IsDBNull(valorHermana) AndAlso Convert.ToBoolean(valorHermana)
                End Using
                ' The sister-company notice is appended to any existing legend, so it reaches both
                ' the template and the plain text.
                If alCostoHermana Then
                    leyenda = If(String.IsNullOrWhiteSpace(leyenda), "AL COSTO (EMPRESA HERMANA)",
                                 leyenda.Trim() & " - AL COSTO (EMPRESA HERMANA)")
                End If
                ' --- Agradecimiento y solicitud de factura por WhatsApp ---
                ' Sólo si el documento no trae CFDI, no está cancelado, no tiene
                ' cliente asignado y la empresa dio de alta el teléfono donde se
                ' solicita la factura.

                sb.AppendLine(Separador("="c))
                sb.AppendLine("Gracias por su compra")
                ' The invoice request appears only without a CFDI UUID, on a non-cancelled
                ' document, with no customer id on the document.
                If String.IsNullOrWhiteSpace(cfdiUuid) AndAlso estatus <> "CANCELADO" AndAlso Not tieneCliente Then
                    Dim whatsFactura = NumeroWhatsAppEmpresa(cn, suc)
                    If whatsFactura <> "" Then
                        sb.AppendLine(Separador("-"c))
                        sb.AppendLine("       ¿NECESITAS FACTURA?")
                        sb.AppendLine("Escanea el codigo de abajo, o")
                        sb.AppendLine("mandanos por WhatsApp al")
                        sb.AppendLine(WhatsAppPos.TelefonoLegible(whatsFactura))
                        sb.AppendLine("el folio:  " & folioTxt)
                        ' The factura key is set only here, so without a WhatsApp number the
                        ' template gets no such key.
                        docDatos("factura") = "¿Necesitas factura? Manda el folio " & folioTxt & " al " & WhatsAppPos.TelefonoLegible(whatsFactura)
                    End If
                End If

                ' Totales y pagaré para la plantilla.
                LlenarTotalesPlantilla(docDatos, subtotal, descuento, impuestos, total, ahorroVolumen, saldo, huboPagos, sumCobrado, sumRecibido, totalRenglones, totalKg)
                LlenarPagareEnTicket(cn, docDatos, documentoId, suc, sucursal, saldo, estatus, fecha)
                ' Estatus y leyenda para la plantilla.
                docDatos("estatus") = If(estatus = "CANCELADO", "*** DOCUMENTO CANCELADO ***",
                    If(estatus = "PENDIENTE_PAGO", "*** PENDIENTE DE PAGO ***", ""))
                ' A blank legend is sent as an empty string, and any other legend is trimmed and
                ' upper-cased.
                docDatos("leyenda") = If(String.IsNullOrWhiteSpace(leyenda), "", leyenda.Trim().ToUpperInvariant())

                ' Nota del ticket capturada en el documento: se agrega al texto
                ' final, aparte de la leyenda.
                Dim notaAlPie As String = ""
                Using cmdNT As New NpgsqlCommand("SELECT COALESCE(nota_ticket,'') FROM ven_documentos WHERE id=@id", cn)
                    cmdNT.Parameters.AddWithValue("@id", documentoId)
                    Try
                        notaAlPie = Convert.ToString(cmdNT.ExecuteScalar()).Trim()
                    Catch
                    End Try
                End Using
                ' The note is appended after the rendered or plain text, on its own line, and only
                ' when it is non-empty.
                Dim agregarNota As Func(Of String, String) =
                    Function(texto As String) If(notaAlPie = "", texto, texto & notaAlPie & Environment.NewLine)

                ' Plantilla del tipo del ticket, si existe.
                Dim plantilla As PlantillaTicketPos.PlantillaTicketDTO =
                        PlantillaTicketPos.Obtener(dtTicket, Sesion.EmpresaActivaId)
                ' Sin plantilla propia cae a VENTA.
                If plantilla Is Nothing Then plantilla = PlantillaTicketPos.Obtener("VENTA", Sesion.EmpresaActivaId)
                If plantilla IsNot Nothing Then
                    ' Template output is returned without AjustarAlAncho. Only the plain-text
                    ' fallback is fitted to the paper width, together with its note.
                    ConstruirTextoTicket = agregarNota(PlantillaTicketPos.Render(plantilla, docDatos, tablas))
                    Exit Function
                End If

                ' Respaldo en texto plano cuando no hay plantilla: la leyenda va
                ' a mano al pie.
                If Not String.IsNullOrWhiteSpace(leyenda) Then
                    sb.AppendLine(Separador("="c))
                    sb.AppendLine(leyenda.Trim().ToUpperInvariant())
                End If
                ' In the plain-text fallback the note goes inside AjustarAlAncho, so it is fitted
                ' with the rest.
                ConstruirTextoTicket = AjustarAlAncho(agregarNota(sb.ToString()))
            End Using

        End Using
    End Function

End Module

' Manages stock transfers between warehouses as a chain of linked rows in ven_documentos. A
' request (RN0101) is filled by shipments (RS0102), each shipment is received (RE0103) or sent
' back with an incident (RE0104), and a reception can be returned (RS0105); every row points at
' its parent through documento_referencia_id and every line through detalle_referencia_id. Each
' writer opens its own connection and transaction, inserts a header with a per-warehouse folio,
' then for each line inserts the detail, moves stock in base quantity (quantity × factor) and
' credits the parent line converted back to that line's unit. Replication is queued inside the
' transaction and the remote wake-up runs only after commit. The query methods build SQL from
' session filter fragments, and PanelTraspasos, AvisosCaja, GeneracionAvisos and EsperarAvisosCaja
' turn pending quantities into statuses, alerts and a polling signature.
Imports Npgsql

''' <summary>
''' Traspasos POS: solicitud, surtido, recepcion, regreso y devolucion entre almacenes,
''' en dos rieles (EA entre almacenes, MS multisucursal). Cada renglon se guarda en su
''' unidad y factor de conversion, y el inventario se mueve en cantidad base.
''' </summary>
Public Module TraspasosPos

    ''' <summary>
    ''' Value stored in ven_documentos.traspaso_rama. Each writer passes the rail through
    ''' NormalizarRama before the insert, so only this value or RamaMultisucursal ever reaches the
    ''' column.
    ''' </summary>
    Public Const RamaEntreAlmacenes As String = "EA"
    Public Const RamaMultisucursal As String = "MS"

    ''' <summary>Permisos de traspasos desde caja.</summary>
    Public ReadOnly PermisosCaja As String() = {"traMsSolicitud", "traMsSurtir", "traMsRecepcion", "traMsConsulta"}

    ''' <summary>Normaliza el valor del riel de traspaso (EA o MS); cualquier codigo invalido o vacio se toma como MS.</summary>
    Public Function NormalizarRama(rama As String) As String
        ' A null input becomes an empty string and is trimmed, and the comparison ignores case.
        ' For example " ea " and "Ea" give EA, while "", Nothing, "MS" and any unknown code all
        ' give MS.
        If String.Equals((If(rama, "")).Trim(), RamaEntreAlmacenes, StringComparison.OrdinalIgnoreCase) Then Return RamaEntreAlmacenes
        Return RamaMultisucursal
    End Function

    ''' <summary>Riel de traspaso (EA o MS) de un documento.</summary>
    Public Function ObtenerRamaDocumento(documentoId As Long) As String
        ' Opens its own connection with no transaction, so it reads only committed data and never
        ' sees the uncommitted work of a caller.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT traspaso_rama FROM ven_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Dim valor = cmd.ExecuteScalar()
                ' A missing document (ExecuteScalar returns Nothing) and a NULL column are both
                ' treated as MS. This is the same default that NormalizarRama applies to unknown
                ' codes.
                If valor Is Nothing OrElse IsDBNull(valor) Then Return RamaMultisucursal
                Return NormalizarRama(valor.ToString())
            End Using
        End Using
    End Function

    ''' <summary>Crea una solicitud de traspaso y la surte en el mismo acto desde el
    ''' almacen de origen. Devuelve el surtido.</summary>
    Public Function EnviarDirecto(almacenOrigenId As Integer, almacenDestinoId As Integer, usuarioId As Integer,
                                  lineas As List(Of LineaSolicitudTraspasoDTO), observaciones As String, rama As String) As Long
        ' Checked before any database access, so a same-warehouse send writes nothing and opens no
        ' connection.
        If almacenOrigenId = almacenDestinoId Then Throw New InvalidOperationException("El origen y el destino deben ser distintos.")
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("El envio no tiene renglones.")

        ' The two branches are read on a short connection that is closed before anything is
        ' written. CrearSolicitud and RegistrarSurtido below each open their own connection and
        ' transaction.
        Dim sucOrigen As Integer
        Dim sucDestino As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' SucursalDeAlmacen throws when the warehouse row is missing or its sucursal_id is
            ' NULL. A bad origin or destination id therefore fails here, before any request
            ' exists.
            sucOrigen = SucursalDeAlmacen(cn, almacenOrigenId, "origen")
            sucDestino = SucursalDeAlmacen(cn, almacenDestinoId, "destino")
        End Using
        ' The rail is derived only when the caller gives none. If both warehouses belong to branch
        ' 3 the result is EA. If the origin is in branch 3 and the destination in branch 4 the
        ' result is MS. An explicit value is kept as given and normalized later in CrearSolicitud
        ' and RegistrarSurtido.
        If String.IsNullOrWhiteSpace(rama) Then rama = If(sucOrigen = sucDestino, RamaEntreAlmacenes, RamaMultisucursal)
        ' The same text goes to both documents. For example, observaciones " urgente " gives
        ' "Envio directo: urgente", and a blank value gives just "Envio directo".
        Dim obs = "Envio directo" & If(String.IsNullOrWhiteSpace(observaciones), "", ": " & observaciones.Trim())

        ' The request belongs to the warehouse that receives, so it is created with the
        ' destination warehouse and the destination branch. CrearSolicitud commits on its own, so
        ' from this point the request exists even if the shipment below fails.
        Dim solicitudId = CrearSolicitud(almacenDestinoId, sucDestino, usuarioId, lineas, obs, rama)
        ' The request and the shipment are committed in two separate transactions. The Catch below
        ' closes the request so that a failed send does not leave an open request behind.
        Try
            ' Surte automaticamente lo que quedo pendiente.
            Dim lineasSurtidas As New List(Of LineaSurtidoTraspasoDTO)
            ' Reads the pending lines of the request that was just committed. Each row's id
            ' becomes DetalleReferenciaId, so the shipment credits exactly that line. The pending
            ' quantity is expressed in the request line's unit, so its unit_id is copied too, and
            ' RegistrarSurtido resolves the same factor for it.
            For Each row As DataRow In ObtenerLineasPendientesSurtido(solicitudId).Rows
                lineasSurtidas.Add(New LineaSurtidoTraspasoDTO With {
                                   .ArticuloId = Convert.ToInt32(row("articulo_id")),
                                   .Cantidad = Convert.ToDecimal(row("pendiente")),
                                   .UnidadId = If(IsDBNull(row("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(row("unidad_id"))),
                                   .DetalleReferenciaId = Convert.ToInt64(row("id"))})
            Next
            ' The shipment goes out from the origin warehouse and origin branch on the same rail.
            ' The caller receives the shipment id, not the request id.
            Return RegistrarSurtido(almacenOrigenId, sucOrigen, usuarioId, solicitudId, lineasSurtidas, obs, rama)
        Catch
            ' Si el surtido falla, cierra la solicitud recien creada para no dejarla abierta.
            Try
                ' Any error raised while closing the request is swallowed, so the exception that
                ' reaches the caller is always the original shipment failure.
                CerrarSolicitud(solicitudId, usuarioId, "Envio directo no surtido")
            Catch
            End Try
            ' A bare Throw rethrows the shipment exception with its original stack trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Runs on the caller's open connection with no transaction. The etiqueta argument is used only
    ''' to say "origen" or "destino" in the error message.
    ''' </summary>
    Private Function SucursalDeAlmacen(cn As NpgsqlConnection, almacenId As Integer, etiqueta As String) As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM cat_almacenes WHERE id=@a", cn)
            cmd.Parameters.AddWithValue("@a", almacenId)
            Dim valor = cmd.ExecuteScalar()
            If valor Is Nothing OrElse IsDBNull(valor) Then Throw New InvalidOperationException("El almacen " & etiqueta & " no existe o no tiene sucursal.")
            Return Convert.ToInt32(valor)
        End Using
    End Function

    ''' <summary>Crea la solicitud de traspaso (RN0101). El sucursalId es la sucursal del
    ''' almacen solicitante; el almacenSolicitanteId es el almacen destino.</summary>
    Public Function CrearSolicitud(almacenSolicitanteId As Integer, sucursalId As Integer, usuarioId As Integer,
                                   lineas As List(Of LineaSolicitudTraspasoDTO),
                                   observaciones As String, rama As String) As Long
        ' Rejects a null or empty list before a connection is opened.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("La solicitud no tiene renglones.")
        ' Normalized once here, so the raw rail passed down by EnviarDirecto is stored as EA or MS
        ' only.
        rama = NormalizarRama(rama)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The header, every line and the replication record share this transaction. Any
            ' exception in the Try rolls all of them back, so a partly built request never stays
            ' in the table.
            Using tx = cn.BeginTransaction()
                Try
                    ' The document type is looked up by its code inside the transaction. Its Id
                    ' selects the folio sequence and is stored on the header.
                    Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "RN0101", tx)
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    ' The folio is numbered per branch, document type and requesting warehouse.
                    ' Item1 is stored as serie and Item2 as folio, as the insert below shows.
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipo.Id, almacenSolicitanteId)

                    Dim docId As Long
                    ' The request starts ABIERTO and has no parent document. Its line quantities
                    ' are what later shipments credit, through cantidad_referenciada, until
                    ' nothing is pending.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, traspaso_rama, usuario_id, moneda_id, estatus, observaciones) VALUES (@tipo, @suc, @alm, @folio, @serie, @rama, @usr, @mon, 'ABIERTO', @obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipo.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenSolicitanteId)
                        cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1)
                        cmd.Parameters.AddWithValue("@rama", rama)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        ' Blank or whitespace-only observations are stored as NULL instead of an
                        ' empty string.
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CType(observaciones, Object), DBNull.Value))
                        cmd.ExecuteNonQuery()
                        ' The new header id is used by every detail insert below and is also the
                        ' return value.
                        docId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Lines are numbered from 1 in input order. Any invalid line aborts the whole
                    ' request, so the numbering stored in the table never has gaps.
                    Dim renglon = 0
                    For Each linea In lineas
                        ' A zero or negative quantity throws inside the transaction. That rolls
                        ' back the header and every line already inserted.
                        If linea.Cantidad <= 0D Then Throw New InvalidOperationException("Todos los renglones deben tener cantidad mayor a cero.")
                        renglon += 1
                        Dim codigo As String
                        Dim descripcion As String
                        ' The article's code and description are copied onto the line as a
                        ' snapshot. An unknown article id throws and rolls back the request.
                        Using cmdA As New NpgsqlCommand("SELECT codigo, descripcion FROM cat_articulos WHERE id=@a", cn)
                            cmdA.Transaction = tx
                            cmdA.Parameters.AddWithValue("@a", linea.ArticuloId)
                            Using rd = cmdA.ExecuteReader()
                                If Not rd.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & linea.ArticuloId)
                                codigo = rd.GetString(0)
                                descripcion = rd.GetString(1)
                            End Using
                        End Using
                        ' The factor of the captured unit is stored on the line. Surtido later
                        ' reads this stored factor back to convert the quantities it credits into
                        ' this line's unit.
                        Dim factor = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, linea.ArticuloId, linea.UnidadId)
                        ' Transfer lines carry no money, so price, net amount and total are always
                        ' written as zero.
                        Using cmdD As New NpgsqlCommand("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, importe_neto, total_linea) VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@factor,@cant,0,0,0)", cn)
                            cmdD.Transaction = tx
                            cmdD.Parameters.AddWithValue("@doc", docId)
                            cmdD.Parameters.AddWithValue("@ren", renglon)
                            cmdD.Parameters.AddWithValue("@art", linea.ArticuloId)
                            cmdD.Parameters.AddWithValue("@cod", codigo)
                            cmdD.Parameters.AddWithValue("@desc", descripcion)
                            cmdD.Parameters.AddWithValue("@alm", almacenSolicitanteId)
                            ' A line with no unit is stored with a NULL unidad_id rather than a
                            ' default value.
                            cmdD.Parameters.AddWithValue("@uni", If(linea.UnidadId.HasValue, CType(linea.UnidadId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@factor", factor)
                            cmdD.Parameters.AddWithValue("@cant", linea.Cantidad)
                            cmdD.ExecuteNonQuery()
                        End Using
                    Next

                    ' Sella y empuja la solicitud al almacen surtidor remoto, si lo hay.
                    Dim pendSolicitud = SolicitudesTraspasoRemotasPos.Replicar(cn, tx, docId)
                    ' Commit comes after Replicar, so the request and its replication record are
                    ' saved or lost together.
                    tx.Commit()
                    ' The wake-up uses the value Replicar returned and runs only after commit, so
                    ' any remote site that is woken sees committed data.
                    SolicitudesTraspasoRemotasPos.Despertar(pendSolicitud)
                    ' The audit entry is written after commit and records the requesting warehouse
                    ' and the number of lines.
                    Bitacora.RegistrarBitacora("CREAR", "traspaso_solicitud", docId, "Solicitud de traspaso, almacen " & almacenSolicitanteId & ", " & lineas.Count & " renglon(es)")
                    Return docId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Surte una solicitud (RS0102). Cada renglon sale de inventario en el
    ''' almacen surtidor y abona su cantidad en la solicitud de origen. El sucursalId es
    ''' la sucursal del surtidor.</summary>
    Public Function RegistrarSurtido(almacenSurtidorId As Integer, sucursalId As Integer, usuarioId As Integer,
                                     solicitudId As Long, lineas As List(Of LineaSurtidoTraspasoDTO),
                                     observaciones As String, rama As String) As Long
        ' An empty or null list is rejected before any connection or transaction is opened.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("El surtido no tiene renglones.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' The RS0102 type is loaded inside the transaction and checked against the
                    ' referenced request and its inventory effect before anything is inserted.
                    Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "RS0102", tx)
                    MotorDocumentosPos.ValidarDocumentoReferencia(tipo, solicitudId)
                    MotorDocumentosPos.ValidarEfectoInventario(tipo)
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipo.Id, almacenSurtidorId)

                    Dim docId As Long
                    ' The shipment is stored as LIQUIDADO and references the request. Its own
                    ' lines later carry what receptions and returns credit, and any line with
                    ' quantity still uncredited counts as in transit.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, traspaso_rama, usuario_id, moneda_id, documento_referencia_id, estatus, observaciones) VALUES (@tipo, @suc, @alm, @folio, @serie, @rama, @usr, @mon, @ref, 'LIQUIDADO', @obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipo.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenSurtidorId)
                        cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1)
                        ' The rail is normalized here, so a direct caller passing an odd or blank
                        ' code still stores EA or MS.
                        cmd.Parameters.AddWithValue("@rama", NormalizarRama(rama))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@ref", solicitudId)
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CType(observaciones, Object), DBNull.Value))
                        cmd.ExecuteNonQuery()
                        docId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Almacen solicitante, su sitio remoto (si lo tiene) y cabecera de la orden
                    ' que se le encolara para que regenere estas salidas.
                    Dim almacenSolicitud = 0
                    ' Finds the requesting warehouse. COALESCE turns a NULL into 0, and a missing
                    ' row (Nothing) also becomes 0 through the If operator.
                    Using cmdAlm As New NpgsqlCommand("SELECT COALESCE(almacen_id,0) FROM ven_documentos WHERE id=@s", cn, tx)
                        cmdAlm.Parameters.AddWithValue("@s", solicitudId)
                        almacenSolicitud = Convert.ToInt32(If(cmdAlm.ExecuteScalar(), 0))
                    End Using
                    ' The remote site is looked up only for a real warehouse id. When it is
                    ' Nothing, every remote-order step below is skipped.
                    Dim sitioRemoto = If(almacenSolicitud > 0, OrdenesRemotasPos.SitioRemotoDeAlmacen(cn, tx, almacenSolicitud), Nothing)
                    ' The remote order header is built before the loop and collects one line per
                    ' shipped line. Its text joins the serie and the folio, for example "Surtido "
                    ' + serie + folio, plus ". observaciones" when those are given.
                    Dim cabOrden As New OrdenInventarioRemotaDTO With {.Tipo = "TRASPASO", .AlmacenId = almacenSolicitud, .Observaciones = "Surtido " & folio.Item1 & folio.Item2 & If(String.IsNullOrWhiteSpace(observaciones), "", ". " & observaciones)}
                    ' Shipment lines are numbered from 1 independently of the request's own
                    ' numbering.
                    Dim renglon = 0
                    For Each linea In lineas
                        ' A non-positive quantity throws and rolls back the header, earlier lines
                        ' and their stock exits.
                        If linea.Cantidad <= 0D Then Throw New InvalidOperationException("Todos los renglones deben tener cantidad mayor a cero.")
                        renglon += 1
                        Dim codigo As String
                        Dim descripcion As String
                        Using cmdA As New NpgsqlCommand("SELECT codigo, descripcion FROM cat_articulos WHERE id=@a", cn)
                            cmdA.Transaction = tx
                            cmdA.Parameters.AddWithValue("@a", linea.ArticuloId)
                            Using rd = cmdA.ExecuteReader()
                                If Not rd.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & linea.ArticuloId)
                                codigo = rd.GetString(0)
                                descripcion = rd.GetString(1)
                            End Using
                        End Using
                        ' The factor comes from the unit chosen for this shipment, which may
                        ' differ from the unit captured on the request line.
                        Dim factor = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, linea.ArticuloId, linea.UnidadId)
                        ' detalle_referencia_id ties this shipment line to the request line it
                        ' fills. Receptions and returns later credit this shipment line through
                        ' the same column.
                        Using cmdD As New NpgsqlCommand("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, importe_neto, total_linea, detalle_referencia_id) VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@factor,@cant,0,0,0,@dref)", cn)
                            cmdD.Transaction = tx
                            cmdD.Parameters.AddWithValue("@doc", docId)
                            cmdD.Parameters.AddWithValue("@ren", renglon)
                            cmdD.Parameters.AddWithValue("@art", linea.ArticuloId)
                            cmdD.Parameters.AddWithValue("@cod", codigo)
                            cmdD.Parameters.AddWithValue("@desc", descripcion)
                            cmdD.Parameters.AddWithValue("@alm", almacenSurtidorId)
                            cmdD.Parameters.AddWithValue("@uni", If(linea.UnidadId.HasValue, CType(linea.UnidadId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@factor", factor)
                            cmdD.Parameters.AddWithValue("@cant", linea.Cantidad)
                            cmdD.Parameters.AddWithValue("@dref", linea.DetalleReferenciaId)
                            cmdD.ExecuteNonQuery()
                            CompatibilidadPg.LastInsertedId(cmdD)
                        End Using
                        ' Salida de inventario del almacen surtidor.
                        Dim cantidadBase = linea.Cantidad * factor
                        ' Stock leaves the filling warehouse in base units. For example, 2 boxes
                        ' with a factor of 12 remove 24 base units. The movement is tied to docId
                        ' and labelled with the type name and the article code.
                        InventarioPos.RegistrarSalida(cn, tx, linea.ArticuloId, almacenSurtidorId, cantidadBase, "SALIDA_TRASPASO_SURTIDO", docId, Nothing, tipo.Nombre & " " & codigo, usuarioId, linea.UnidadId, linea.Cantidad, False, Nothing, False)
                        ' Renglon de la orden de inventario para el sitio remoto, a costo promedio.
                        If sitioRemoto IsNot Nothing Then
                            ' Cost for the remote order is the catalog average cost, read inside
                            ' the transaction, with NULL read as 0.
                            Dim costoOrden As Decimal
                            Using cmdCosto As New NpgsqlCommand("SELECT COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a", cn, tx)
                                cmdCosto.Parameters.AddWithValue("@a", linea.ArticuloId)
                                costoOrden = Convert.ToDecimal(cmdCosto.ExecuteScalar())
                            End Using
                            ' The remote line carries the base quantity, not the captured one, and
                            ' keeps the request line id so it can be matched further below.
                            cabOrden.Lineas.Add(New LineaOrdenRemotaDTO With {.ArticuloId = linea.ArticuloId, .Codigo = codigo, .Cantidad = cantidadBase, .CostoUnitario = costoOrden, .SolicitudDetalleId = linea.DetalleReferenciaId})
                        End If
                        ' Abona la cantidad surtida al renglon en la solicitud de origen,
                        ' convertida a la unidad y factor con que se capturo la solicitud.
                        Dim factorSolicitud As Decimal?
                        Dim unidadSolicitud As Integer?
                        ' Reads the unit and the stored factor of the referenced request line, so
                        ' the credit can be expressed in the unit the request was captured in.
                        Using cmdRef As New NpgsqlCommand("SELECT unidad_id, factor_conversion FROM ven_documentos_detalle WHERE id=@id", cn)
                            cmdRef.Transaction = tx
                            cmdRef.Parameters.AddWithValue("@id", linea.DetalleReferenciaId)
                            Using rd = cmdRef.ExecuteReader()
                                If rd.Read() Then
                                    unidadSolicitud = If(rd.IsDBNull(0), CType(Nothing, Integer?), rd.GetInt32(0))
                                    factorSolicitud = If(rd.IsDBNull(1), CType(Nothing, Decimal?), rd.GetDecimal(1))
                                End If
                            End Using
                        End Using
                        ' Converts the base quantity back into the request line's unit using that
                        ' line's stored factor. For example, 6 pieces shipped against a line
                        ' captured in boxes with a factor of 12 credit 0.5 of a box.
                        Dim abonoBase = InventarioPos.ConvertirDesdeCantidadBaseHistorico(cn, tx, linea.ArticuloId, cantidadBase, unidadSolicitud, factorSolicitud)
                        ' Credits the request line, lowering its pending amount (cantidad −
                        ' cantidad_referenciada). That pending amount is what
                        ' ObtenerLineasPendientesSurtido, the panel and the alerts read.
                        MotorDocumentosPos.ProcesarReferenciaLinea(cn, tx, linea.DetalleReferenciaId, abonoBase)
                        ' Lleva a la orden lo ya referenciado del renglon de la solicitud.
                        If sitioRemoto IsNot Nothing AndAlso cabOrden.Lineas.Count > 0 Then
                            ' Runs after the credit, so the value read is the request line's
                            ' cumulative referenced amount including this shipment.
                            Using cmdRpend As New NpgsqlCommand("SELECT cantidad_referenciada FROM ven_documentos_detalle WHERE id=@id", cn, tx)
                                cmdRpend.Parameters.AddWithValue("@id", linea.DetalleReferenciaId)
                                ' Only the last remote line can belong to the current loop line.
                                ' The id check keeps it from being overwritten when this iteration
                                ' added no remote line.
                                Dim lineaOrden = cabOrden.Lineas(cabOrden.Lineas.Count - 1)
                                If lineaOrden.SolicitudDetalleId = linea.DetalleReferenciaId Then
                                    lineaOrden.SolicitudReferenciada = Convert.ToDecimal(cmdRpend.ExecuteScalar())
                                End If
                            End Using
                        End If
                    Next

                    ' Sella, empuja la solicitud y encola el surtido para el sitio dueno del almacen solicitante.
                    Dim pendSolicitud = SolicitudesTraspasoRemotasPos.Replicar(cn, tx, solicitudId)
                    ' The surtido is queued only when the requesting warehouse has a remote site.
                    ' It is tied to this shipment's docId and to the number of remote lines.
                    If sitioRemoto IsNot Nothing Then OrdenesRemotasPos.Encolar(cn, tx, sitioRemoto, cabOrden, "Traspaso: surtido " & folio.Item1 & folio.Item2 & ", " & cabOrden.Lineas.Count & " renglon(es) para " & sitioRemoto.Almacen, usuarioId, docId)
                    ' The stock exits, the credits, the replication and the queued order are all
                    ' committed at once.
                    tx.Commit()
                    ' Despierta a los sitios remotos sin esperar al ciclo.
                    SolicitudesTraspasoRemotasPos.Despertar(pendSolicitud)
                    ' The remote site is woken only after commit, so it cannot pick up work that
                    ' was later rolled back.
                    If sitioRemoto IsNot Nothing Then SincronizacionPos.DespertarSitio(sitioRemoto.Id)
                    Bitacora.RegistrarBitacora("CREAR", "traspaso_surtido", docId, "Surtido de traspaso, almacen " & almacenSurtidorId & ", solicitud " & solicitudId & ", " & lineas.Count & " renglon(es)")
                    Return docId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Recibe un surtido (RE0103). Cada renglon entra a inventario en el almacen
    ''' receptor a su ultimo costo y abona el pendiente en el renglon surtido.</summary>
    Public Function RegistrarRecepcion(almacenReceptorId As Integer, sucursalId As Integer, usuarioId As Integer,
                                       surtidoId As Long, lineas As List(Of LineaRecepcionTraspasoDTO),
                                       observaciones As String, rama As String) As Long
        ' An empty or null list is rejected before any database work starts.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("La recepcion no tiene renglones.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' The RE0103 type is validated against the referenced shipment before the
                    ' header is written.
                    Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "RE0103", tx)
                    MotorDocumentosPos.ValidarDocumentoReferencia(tipo, surtidoId)
                    MotorDocumentosPos.ValidarEfectoInventario(tipo)
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipo.Id, almacenReceptorId)

                    Dim docId As Long
                    ' The reception is stored as LIQUIDADO in the receiving warehouse and
                    ' references the shipment whose lines it credits.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, traspaso_rama, usuario_id, moneda_id, documento_referencia_id, estatus, observaciones) VALUES (@tipo, @suc, @alm, @folio, @serie, @rama, @usr, @mon, @ref, 'LIQUIDADO', @obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipo.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenReceptorId)
                        cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1)
                        cmd.Parameters.AddWithValue("@rama", NormalizarRama(rama))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@ref", surtidoId)
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CType(observaciones, Object), DBNull.Value))
                        cmd.ExecuteNonQuery()
                        docId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    Dim renglon = 0
                    For Each linea In lineas
                        If linea.Cantidad <= 0D Then Throw New InvalidOperationException("Todos los renglones deben tener cantidad mayor a cero.")
                        renglon += 1
                        Dim codigo As String
                        Dim descripcion As String
                        Dim ultimoCosto As Decimal
                        ' The last cost is read together with the code and description. It becomes
                        ' the unit cost of the incoming stock below.
                        Using cmdA As New NpgsqlCommand("SELECT codigo, descripcion, costo_ultimo FROM cat_articulos WHERE id=@a", cn)
                            cmdA.Transaction = tx
                            cmdA.Parameters.AddWithValue("@a", linea.ArticuloId)
                            Using rd = cmdA.ExecuteReader()
                                If Not rd.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & linea.ArticuloId)
                                codigo = rd.GetString(0)
                                descripcion = rd.GetString(1)
                                ultimoCosto = rd.GetDecimal(2)
                            End Using
                        End Using
                        ' The factor comes from the unit captured on the reception, which may
                        ' differ from the shipment line's unit.
                        Dim factor = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, linea.ArticuloId, linea.UnidadId)
                        Using cmdD As New NpgsqlCommand("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, importe_neto, total_linea, detalle_referencia_id) VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@factor,@cant,0,0,0,@dref)", cn)
                            cmdD.Transaction = tx
                            cmdD.Parameters.AddWithValue("@doc", docId)
                            cmdD.Parameters.AddWithValue("@ren", renglon)
                            cmdD.Parameters.AddWithValue("@art", linea.ArticuloId)
                            cmdD.Parameters.AddWithValue("@cod", codigo)
                            cmdD.Parameters.AddWithValue("@desc", descripcion)
                            cmdD.Parameters.AddWithValue("@alm", almacenReceptorId)
                            cmdD.Parameters.AddWithValue("@uni", If(linea.UnidadId.HasValue, CType(linea.UnidadId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@factor", factor)
                            cmdD.Parameters.AddWithValue("@cant", linea.Cantidad)
                            cmdD.Parameters.AddWithValue("@dref", linea.DetalleReferenciaId)
                            cmdD.ExecuteNonQuery()
                        End Using
                        ' Entrada de inventario a ultimo costo.
                        Dim cantidadBase = linea.Cantidad * factor
                        ' Stock enters the receiving warehouse in base units at the article's last
                        ' cost. For example, 3 packs with a factor of 6 add 18 base units.
                        InventarioPos.RegistrarEntrada(cn, tx, linea.ArticuloId, almacenReceptorId, cantidadBase, ultimoCosto, "ENTRADA_TRASPASO_RECEPCION", docId, Nothing, tipo.Nombre & " " & codigo, usuarioId, linea.UnidadId, linea.Cantidad, False, Nothing)
                        ' Abona la cantidad recibida al renglon en el surtido de origen.
                        Dim factorSurtido As Decimal?
                        Dim unidadSurtido As Integer?
                        ' Reads the unit and stored factor of the shipment line being received, so
                        ' the credit uses the shipment's unit.
                        Using cmdRef As New NpgsqlCommand("SELECT unidad_id, factor_conversion FROM ven_documentos_detalle WHERE id=@id", cn)
                            cmdRef.Transaction = tx
                            cmdRef.Parameters.AddWithValue("@id", linea.DetalleReferenciaId)
                            Using rd = cmdRef.ExecuteReader()
                                If rd.Read() Then
                                    unidadSurtido = If(rd.IsDBNull(0), CType(Nothing, Integer?), rd.GetInt32(0))
                                    factorSurtido = If(rd.IsDBNull(1), CType(Nothing, Decimal?), rd.GetDecimal(1))
                                End If
                            End Using
                        End Using
                        ' The received base quantity is expressed in the shipment line's unit
                        ' before crediting.
                        Dim abonoBase = InventarioPos.ConvertirDesdeCantidadBaseHistorico(cn, tx, linea.ArticuloId, cantidadBase, unidadSurtido, factorSurtido)
                        ' Crediting the shipment line lowers its pending amount. When that reaches
                        ' zero, the line is no longer listed by ObtenerMercanciaEnTransito or
                        ' counted as pending in the panel.
                        MotorDocumentosPos.ProcesarReferenciaLinea(cn, tx, linea.DetalleReferenciaId, abonoBase)
                    Next

                    ' Empuja la recepcion al sitio remoto que corresponda.
                    Dim sitioRecepcion = SolicitudesTraspasoRemotasPos.EmpujarRecepcion(cn, tx, surtidoId, docId)
                    tx.Commit()
                    ' The site is woken only after commit, and only when EmpujarRecepcion returned
                    ' an id.
                    If sitioRecepcion.HasValue Then SincronizacionPos.DespertarSitio(sitioRecepcion.Value)
                    Bitacora.RegistrarBitacora("CREAR", "traspaso_recepcion", docId, "Recepcion de traspaso, almacen " & almacenReceptorId & ", surtido " & surtidoId & ", " & lineas.Count & " renglon(es)")
                    Return docId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Regreso a origen por incidencia (RE0104, motivo FALTANTE o DANADA): la
    ''' mercancia regresa al almacen del surtido como entrada a ultimo costo y queda
    ''' documentado el motivo.</summary>
    Public Function RegistrarRegreso(sucursalId As Integer, usuarioId As Integer,
                                     surtidoId As Long, lineas As List(Of LineaRegresoTraspasoDTO),
                                     motivoIncidencia As String, observaciones As String, rama As String) As Long
        ' An empty or null list is rejected before anything else is checked.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("El regreso no tiene renglones.")
        ' Only the exact uppercase values are accepted. "faltante", "" or Nothing are all
        ' rejected, and Nothing compares as an empty string in Visual Basic.
        If motivoIncidencia <> "FALTANTE" AndAlso motivoIncidencia <> "DANADA" Then
            Throw New InvalidOperationException("Motivo de incidencia invalido: " & motivoIncidencia)
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' The RE0104 type is checked against the shipment before the warehouse is
                    ' looked up.
                    Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "RE0104", tx)
                    MotorDocumentosPos.ValidarDocumentoReferencia(tipo, surtidoId)
                    MotorDocumentosPos.ValidarEfectoInventario(tipo)

                    ' El regreso se liquida en el almacen de origen (el del surtido).
                    Dim almacenOrigenId As Integer
                    ' The warehouse is not a parameter: it is read from the shipment, so the goods
                    ' always go back to the warehouse they left. An unknown shipment id throws.
                    Using cmdA As New NpgsqlCommand("SELECT almacen_id FROM ven_documentos WHERE id=@id", cn)
                        cmdA.Transaction = tx
                        cmdA.Parameters.AddWithValue("@id", surtidoId)
                        Dim v = cmdA.ExecuteScalar()
                        If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("Surtido de origen no encontrado.")
                        almacenOrigenId = Convert.ToInt32(v)
                    End Using
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    ' The folio is numbered under the origin warehouse but with the branch the
                    ' caller passes.
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipo.Id, almacenOrigenId)

                    Dim docId As Long
                    ' The motive is stored on the header. The traceability and incident reports
                    ' split quantities by this column.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, traspaso_rama, usuario_id, moneda_id, documento_referencia_id, estatus, observaciones, motivo_incidencia) VALUES (@tipo, @suc, @alm, @folio, @serie, @rama, @usr, @mon, @ref, 'LIQUIDADO', @obs, @motivo)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipo.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenOrigenId)
                        cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1)
                        cmd.Parameters.AddWithValue("@rama", NormalizarRama(rama))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@ref", surtidoId)
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CType(observaciones, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@motivo", motivoIncidencia)
                        cmd.ExecuteNonQuery()
                        docId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    Dim renglon = 0
                    For Each linea In lineas
                        If linea.Cantidad <= 0D Then Throw New InvalidOperationException("Todos los renglones deben tener cantidad mayor a cero.")
                        renglon += 1
                        Dim codigo As String
                        Dim descripcion As String
                        Dim ultimoCosto As Decimal
                        ' The last cost is read so the returned goods re-enter stock at that cost.
                        Using cmdA As New NpgsqlCommand("SELECT codigo, descripcion, costo_ultimo FROM cat_articulos WHERE id=@a", cn)
                            cmdA.Transaction = tx
                            cmdA.Parameters.AddWithValue("@a", linea.ArticuloId)
                            Using rd = cmdA.ExecuteReader()
                                If Not rd.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & linea.ArticuloId)
                                codigo = rd.GetString(0)
                                descripcion = rd.GetString(1)
                                ultimoCosto = rd.GetDecimal(2)
                            End Using
                        End Using
                        Dim factor = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, linea.ArticuloId, linea.UnidadId)
                        Using cmdD As New NpgsqlCommand("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, importe_neto, total_linea, detalle_referencia_id) VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@factor,@cant,0,0,0,@dref)", cn)
                            cmdD.Transaction = tx
                            cmdD.Parameters.AddWithValue("@doc", docId)
                            cmdD.Parameters.AddWithValue("@ren", renglon)
                            cmdD.Parameters.AddWithValue("@art", linea.ArticuloId)
                            cmdD.Parameters.AddWithValue("@cod", codigo)
                            cmdD.Parameters.AddWithValue("@desc", descripcion)
                            cmdD.Parameters.AddWithValue("@alm", almacenOrigenId)
                            cmdD.Parameters.AddWithValue("@uni", If(linea.UnidadId.HasValue, CType(linea.UnidadId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@factor", factor)
                            cmdD.Parameters.AddWithValue("@cant", linea.Cantidad)
                            cmdD.Parameters.AddWithValue("@dref", linea.DetalleReferenciaId)
                            cmdD.ExecuteNonQuery()
                        End Using
                        ' Entrada al almacen de origen a ultimo costo.
                        Dim cantidadBase = linea.Cantidad * factor
                        ' The movement label includes the motive. For example, "<type name>
                        ' (DANADA) <code>".
                        InventarioPos.RegistrarEntrada(cn, tx, linea.ArticuloId, almacenOrigenId, cantidadBase, ultimoCosto, "ENTRADA_TRASPASO_REGRESO", docId, Nothing, tipo.Nombre & " (" & motivoIncidencia & ") " & codigo, usuarioId, linea.UnidadId, linea.Cantidad, False, Nothing)
                        ' Abona lo regresado al renglon surtido.
                        Dim factorSurtido As Decimal?
                        Dim unidadSurtido As Integer?
                        Using cmdRef As New NpgsqlCommand("SELECT unidad_id, factor_conversion FROM ven_documentos_detalle WHERE id=@id", cn)
                            cmdRef.Transaction = tx
                            cmdRef.Parameters.AddWithValue("@id", linea.DetalleReferenciaId)
                            Using rd = cmdRef.ExecuteReader()
                                If rd.Read() Then
                                    unidadSurtido = If(rd.IsDBNull(0), CType(Nothing, Integer?), rd.GetInt32(0))
                                    factorSurtido = If(rd.IsDBNull(1), CType(Nothing, Decimal?), rd.GetDecimal(1))
                                End If
                            End Using
                        End Using
                        ' Converts the base quantity into the shipment line's unit, the same way a
                        ' reception does.
                        Dim abonoBase = InventarioPos.ConvertirDesdeCantidadBaseHistorico(cn, tx, linea.ArticuloId, cantidadBase, unidadSurtido, factorSurtido)
                        ' Credits the shipment line, so a shipment stops being pending once
                        ' received plus returned quantities cover it.
                        MotorDocumentosPos.ProcesarReferenciaLinea(cn, tx, linea.DetalleReferenciaId, abonoBase)
                    Next

                    ' Commits with no replication or wake-up step, unlike the reception path.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CREAR", "traspaso_regreso", docId, "Regreso a origen (" & motivoIncidencia & "), almacen " & almacenOrigenId & ", surtido " & surtidoId & ", " & lineas.Count & " renglon(es)")
                    Return docId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Devolucion (RS0105) contra una recepcion: cada renglon sale de inventario
    ''' del almacen que devuelve y se abona al renglon de la recepcion.</summary>
    Public Function RegistrarDevolucion(almacenDevuelveId As Integer, sucursalId As Integer, usuarioId As Integer,
                                        recepcionId As Long, lineas As List(Of LineaDevolucionTraspasoDTO),
                                        observaciones As String, rama As String) As Long
        ' An empty or null list is rejected before opening the connection.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("La devolucion no tiene renglones.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' The RS0105 type is validated against the referenced reception.
                    Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "RS0105", tx)
                    MotorDocumentosPos.ValidarDocumentoReferencia(tipo, recepcionId)
                    MotorDocumentosPos.ValidarEfectoInventario(tipo)
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipo.Id, almacenDevuelveId)

                    Dim docId As Long
                    ' The return is stored as LIQUIDADO in the warehouse that gives the goods
                    ' back, and references the reception.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, traspaso_rama, usuario_id, moneda_id, documento_referencia_id, estatus, observaciones) VALUES (@tipo, @suc, @alm, @folio, @serie, @rama, @usr, @mon, @ref, 'LIQUIDADO', @obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipo.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@alm", almacenDevuelveId)
                        cmd.Parameters.AddWithValue("@folio", folio.Item2)
                        cmd.Parameters.AddWithValue("@serie", folio.Item1)
                        cmd.Parameters.AddWithValue("@rama", NormalizarRama(rama))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@ref", recepcionId)
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CType(observaciones, Object), DBNull.Value))
                        cmd.ExecuteNonQuery()
                        docId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    Dim renglon = 0
                    For Each linea In lineas
                        If linea.Cantidad <= 0D Then Throw New InvalidOperationException("Todos los renglones deben tener cantidad mayor a cero.")
                        renglon += 1
                        Dim codigo As String
                        Dim descripcion As String
                        Using cmdA As New NpgsqlCommand("SELECT codigo, descripcion FROM cat_articulos WHERE id=@a", cn)
                            cmdA.Transaction = tx
                            cmdA.Parameters.AddWithValue("@a", linea.ArticuloId)
                            Using rd = cmdA.ExecuteReader()
                                If Not rd.Read() Then Throw New InvalidOperationException("Articulo no encontrado: " & linea.ArticuloId)
                                codigo = rd.GetString(0)
                                descripcion = rd.GetString(1)
                            End Using
                        End Using
                        ' The factor comes from the unit captured on the return itself.
                        Dim factor = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, linea.ArticuloId, linea.UnidadId)
                        Using cmdD As New NpgsqlCommand("INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, almacen_id, unidad_id, factor_conversion, cantidad, precio_unitario, importe_neto, total_linea, detalle_referencia_id) VALUES (@doc,@ren,@art,@cod,@desc,@alm,@uni,@factor,@cant,0,0,0,@dref)", cn)
                            cmdD.Transaction = tx
                            cmdD.Parameters.AddWithValue("@doc", docId)
                            cmdD.Parameters.AddWithValue("@ren", renglon)
                            cmdD.Parameters.AddWithValue("@art", linea.ArticuloId)
                            cmdD.Parameters.AddWithValue("@cod", codigo)
                            cmdD.Parameters.AddWithValue("@desc", descripcion)
                            cmdD.Parameters.AddWithValue("@alm", almacenDevuelveId)
                            cmdD.Parameters.AddWithValue("@uni", If(linea.UnidadId.HasValue, CType(linea.UnidadId.Value, Object), DBNull.Value))
                            cmdD.Parameters.AddWithValue("@factor", factor)
                            cmdD.Parameters.AddWithValue("@cant", linea.Cantidad)
                            cmdD.Parameters.AddWithValue("@dref", linea.DetalleReferenciaId)
                            cmdD.ExecuteNonQuery()
                        End Using
                        ' Salida de inventario del almacen que devuelve.
                        Dim cantidadBase = linea.Cantidad * factor
                        ' Stock leaves the returning warehouse in base units. No cost is passed,
                        ' unlike the incoming movements above.
                        InventarioPos.RegistrarSalida(cn, tx, linea.ArticuloId, almacenDevuelveId, cantidadBase, "SALIDA_TRASPASO_DEVOLUCION", docId, Nothing, tipo.Nombre & " " & codigo, usuarioId, linea.UnidadId, linea.Cantidad, False, Nothing, False)
                        ' Abona lo devuelto al renglon de la recepcion.
                        Dim factorRecepcion As Decimal?
                        Dim unidadRecepcion As Integer?
                        ' Reads the reception line's unit and factor, so the credit is expressed
                        ' in that line's unit.
                        Using cmdRef As New NpgsqlCommand("SELECT unidad_id, factor_conversion FROM ven_documentos_detalle WHERE id=@id", cn)
                            cmdRef.Transaction = tx
                            cmdRef.Parameters.AddWithValue("@id", linea.DetalleReferenciaId)
                            Using rd = cmdRef.ExecuteReader()
                                If rd.Read() Then
                                    unidadRecepcion = If(rd.IsDBNull(0), CType(Nothing, Integer?), rd.GetInt32(0))
                                    factorRecepcion = If(rd.IsDBNull(1), CType(Nothing, Decimal?), rd.GetDecimal(1))
                                End If
                            End Using
                        End Using
                        Dim devueltoBase = InventarioPos.ConvertirDesdeCantidadBaseHistorico(cn, tx, linea.ArticuloId, cantidadBase, unidadRecepcion, factorRecepcion)
                        ' Crediting the reception line records how much of what was received has
                        ' been sent back.
                        MotorDocumentosPos.ProcesarReferenciaLinea(cn, tx, linea.DetalleReferenciaId, devueltoBase)
                    Next

                    ' Commits the header, lines, stock exits and credits together, with no
                    ' replication step.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CREAR", "traspaso_devolucion", docId, "Devolucion de traspaso, almacen " & almacenDevuelveId & ", recepcion " & recepcionId & ", " & lineas.Count & " renglon(es)")
                    Return docId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Cierra una solicitud de traspaso sin mover inventario, anota el motivo
    ''' en las observaciones y replica el cierre al sitio remoto.</summary>
    Public Sub CerrarSolicitud(solicitudId As Long, usuarioId As Integer, motivo As String)
        ' The close runs on a plain connection without a transaction. Replication happens
        ' afterwards on a separate connection.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Verifica estado: si ya esta cerrada o cancelada, avisa.
            Using cmdChk As New NpgsqlCommand("SELECT estatus FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id AND t.codigo='RN0101'", cn)
                cmdChk.Parameters.AddWithValue("@id", solicitudId)
                Dim v = cmdChk.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("Solicitud de traspaso no encontrada.")
                Dim est = v.ToString()
                ' This pre-check only gives a specific message. The guarded UPDATE below is what
                ' actually enforces the state.
                If est = "CANCELADO" OrElse est = "CERRADO" Then Throw New InvalidOperationException("Esa solicitud ya esta " & est.ToLower() & ".")
            End Using
            ' Cierre atomico: UPDATE que verifica el estado en el WHERE para evitar
            ' cierres concurrentes de dos usuarios al mismo tiempo.
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CERRADO', observaciones=CONCAT(COALESCE(observaciones,''), E'\nCerrada: ', @motivo) WHERE id=@id AND estatus NOT IN ('CANCELADO','CERRADO')", cn)
                ' The UPDATE appends a line to the observations. For example, "Envio directo"
                ' becomes "Envio directo", a newline, then "Cerrada: Envio directo no surtido". A
                ' NULL becomes an empty string before the append.
                cmd.Parameters.AddWithValue("@id", solicitudId)
                cmd.Parameters.AddWithValue("@motivo", motivo)
                ' Zero rows means another user closed or cancelled the request between the check
                ' and this update.
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Esa solicitud ya la cerro o cancelo alguien mas.")
            End Using
        End Using
        ' Empuja el cierre al almacen remoto.
        Try
            ' Replication runs only after the close is saved. Its errors are swallowed, so a
            ' failed push never undoes the close or skips the audit entry.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using tx = cn.BeginTransaction()
                    Dim pend = SolicitudesTraspasoRemotasPos.Replicar(cn, tx, solicitudId)
                    tx.Commit()
                    SolicitudesTraspasoRemotasPos.Despertar(pend)
                End Using
            End Using
        Catch
        End Try
        ' The close is logged even when replication failed.
        Bitacora.RegistrarBitacora("CERRAR", "traspaso_solicitud", solicitudId, "Solicitud de traspaso cerrada. Motivo: " & motivo)
    End Sub

    ''' <summary>Cancela un envio de traspaso: cancela cada documento activo ligado al
    ''' envio y luego el envio, que devuelve el producto al almacen de partida. Si la
    ''' solicitud de origen esta cerrada y queda con pendiente, se reabre. Devuelve el
    ''' documento de la cancelacion del envio.</summary>
    Public Function CancelarEnvio(surtidoId As Long, usuarioId As Integer, motivo As String) As Long
        ' A blank reason is rejected before any lookup.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Captura el motivo de la cancelacion.")
        Dim solicitudId As Long
        Dim recepciones As New List(Of Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Verifica el tipo y extrae la solicitud de origen.
            Using cmd As New NpgsqlCommand("SELECT d.documento_referencia_id, d.estatus FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id AND t.codigo='RS0102'", cn)
                cmd.Parameters.AddWithValue("@id", surtidoId)
                Using rd = cmd.ExecuteReader()
                    ' Only RS0102 shipments can be cancelled here. Any other id gets this message.
                    If Not rd.Read() Then Throw New InvalidOperationException("Ese documento no es un envio de traspaso.")
                    ' Cancelling twice is rejected. Other statuses are allowed through.
                    If rd.GetString(1) = "CANCELADO" Then Throw New InvalidOperationException("Ese envio ya estaba cancelado.")
                    ' A NULL parent request is read as 0, which skips the reopening step below.
                    solicitudId = If(rd.IsDBNull(0), 0L, rd.GetInt64(0))
                End Using
            End Using
            ' Captura todos los documentos activos ligados antes de cualquier cancelacion.
            Using cmdR As New NpgsqlCommand("SELECT d.id FROM ven_documentos d WHERE d.documento_referencia_id=@id AND d.estatus<>'CANCELADO' AND d.traspaso_rama IS NOT NULL ORDER BY d.id DESC", cn)
                ' Collects documents that reference this shipment, are not cancelled and have a
                ' rail (its receptions and returns), newest first. The list is read before
                ' anything is cancelled, so later status changes cannot alter it.
                cmdR.Parameters.AddWithValue("@id", surtidoId)
                Using rd = cmdR.ExecuteReader()
                    While rd.Read()
                        recepciones.Add(rd.GetInt64(0))
                    End While
                End Using
            End Using
        End Using

        ' Cancela cada documento ligado al envio, del mas nuevo al mas viejo.
        For Each recepId In recepciones
            ' Each child is cancelled in its own call. If one throws, the loop stops, the ones
            ' already cancelled stay cancelled, and the shipment itself is not cancelled.
            InventarioPos.CancelarMovimiento(recepId, usuarioId, "Se cancela el envio " & surtidoId & ": " & motivo)
        Next
        ' Ahora cancela el envio mismo, que devuelve el producto al almacen de partida.
        Dim docId = InventarioPos.CancelarMovimiento(surtidoId, usuarioId, motivo)
        If solicitudId > 0 Then
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' Reopens the request only if it is CERRADO and at least one line still has
                ' cantidad greater than cantidad_referenciada. An ABIERTO or CANCELADO request is
                ' left unchanged.
                Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='ABIERTO' WHERE id=@id AND estatus='CERRADO' AND EXISTS (SELECT 1 FROM ven_documentos_detalle x WHERE x.documento_id=@id AND x.cantidad - x.cantidad_referenciada > 0)", cn)
                    cmd.Parameters.AddWithValue("@id", solicitudId)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' Empuja la reapertura al almacen remoto.
            Try
                ' Replicates the request state on its own connection and swallows any error, the
                ' same way CerrarSolicitud does.
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    Using tx = cn.BeginTransaction()
                        Dim pend = SolicitudesTraspasoRemotasPos.Replicar(cn, tx, solicitudId)
                        tx.Commit()
                        SolicitudesTraspasoRemotasPos.Despertar(pend)
                    End Using
                End Using
            Catch
            End Try
        End If
        ' The audit entry is written even when replicating the reopened request failed.
        Bitacora.RegistrarBitacora("CANCELAR_ENVIO", "traspaso_envio", surtidoId, "Envio de traspaso cancelado. Motivo: " & motivo)
        Return docId
    End Function

    ''' <summary>Solicitudes de traspaso (RN0101) de una rama en un rango, con su avance.</summary>
    Public Function ObtenerSolicitudes(rama As String, estatus As String, desde As Date, hasta As Date) As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' pedido and surtido add up every line's stored quantity as captured, without
            ' converting units. The upper bound adds one day, so a range where desde and hasta are
            ' the same day covers that whole day.
            Dim sql = "SELECT d.id, d.folio, d.fecha, alm.nombre almacen, d.estatus, d.observaciones, u.nombre usuario,
COALESCE((SELECT SUM(dd.cantidad) FROM ven_documentos_detalle dd WHERE dd.documento_id=d.id),0) pedido,
COALESCE((SELECT SUM(dd.cantidad_referenciada) FROM ven_documentos_detalle dd WHERE dd.documento_id=d.id),0) surtido
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN cat_almacenes alm ON alm.id = d.almacen_id
WHERE td.codigo = 'RN0101' AND d.traspaso_rama = @rama::citext AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' A null or empty estatus means every status is listed.
            If Not String.IsNullOrEmpty(estatus) Then sql &= " AND d.estatus = @est"
            ' Filtra por los almacenes del usuario; las solicitudes ABIERTAS se ven tambien
            ' en la rama MS o en las sucursales del usuario.
            Dim filtroAlm = Sesion.FragmentoFiltroAlmacenes("d.almacen_id")
            ' The session fragments start with " AND ", so "(1=1" + fragment + ")" turns each into
            ' a standalone condition. An empty warehouse fragment adds no restriction.
            If filtroAlm <> "" Then
                Dim filtroSuc = Sesion.FragmentoFiltroSucursales("d.sucursal_id")
                ' Requests outside the user's warehouses still appear when they are ABIERTO and
                ' either belong to the MS rail or to one of the user's branches.
                sql &= " AND ((1=1" & filtroAlm & ") OR (d.estatus = 'ABIERTO' AND (d.traspaso_rama = 'MS' OR (1=1" & filtroSuc & "))))"
            End If
            sql &= " ORDER BY d.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' The rail is normalized and compared through a citext cast, so the comparison
                ' ignores case.
                da.SelectCommand.Parameters.AddWithValue("@rama", NormalizarRama(rama))
                ' .Date drops the time part, so the range always starts at midnight.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not String.IsNullOrEmpty(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Cadena completa de un traspaso: la solicitud (RN0101), todos sus surtidos
    ''' (RS0102), las recepciones (RE0103) o regresos (RE0104) contra cada surtido y las
    ''' devoluciones (RS0105) contra cada recepcion.</summary>
    Public Function ObtenerCadenaSolicitud(solicitudId As Long) As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Collects four levels: the request, documents that reference it (shipments),
            ' documents that reference those (receptions and returns), and one level further
            ' (returns against receptions). All are limited to the TRASPASO_CICLO process. The sol
            ' join supplies the request's branch; an unknown id yields no rows. alcance is
            ' MULTISUCURSAL only when the document's warehouse has a branch that differs from the
            ' request's branch.
            Using da As New NpgsqlDataAdapter("
SELECT d.id, td.codigo tipo, td.orden_proceso,
       " & FolioDocumento.FragmentoSql("d") & " folio,
       d.fecha, d.estatus,
       alm.nombre almacen, COALESCE(sucAlm.nombre,'') sucursal_almacen,
       sucSol.nombre sucursal_solicitud,
       CASE WHEN sucAlm.id IS NOT NULL AND sucAlm.id <> sucSol.id THEN 'MULTISUCURSAL' ELSE 'MULTIALMACEN' END alcance,
       d.documento_referencia_id, d.observaciones, COALESCE(d.motivo_incidencia,'') motivo_incidencia,
       u.nombre usuario
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
INNER JOIN ven_documentos sol ON sol.id = @sol
INNER JOIN sis_sucursales sucSol ON sucSol.id = sol.sucursal_id
INNER JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN cat_almacenes alm ON alm.id = d.almacen_id
LEFT JOIN sis_sucursales sucAlm ON sucAlm.id = alm.sucursal_id
WHERE td.proceso_negocio='TRASPASO_CICLO' AND (
  d.id = @sol
  OR d.documento_referencia_id = @sol
  OR d.documento_referencia_id IN (SELECT id FROM ven_documentos WHERE documento_referencia_id = @sol)
  OR d.documento_referencia_id IN (SELECT id FROM ven_documentos WHERE documento_referencia_id IN (SELECT id FROM ven_documentos WHERE documento_referencia_id = @sol))
)
ORDER BY td.orden_proceso, d.id", cn)
                ' The same parameter is used at every level of the chain.
                da.SelectCommand.Parameters.AddWithValue("@sol", solicitudId)
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Filtro de lo que opera otra sucursal: lo contrario de FragmentoMias.</summary>
    Private Function FragmentoOtrasSucursales(columna As String) As String
        ' Negates the "mine" filter. For example, " AND d.sucursal_id = 5" becomes " AND NOT (1=1
        ' AND d.sucursal_id = 5)". FragmentoMias never returns an empty string, so this always
        ' restricts the results.
        Return " AND NOT (1=1" & FragmentoMias(columna) & ")"
    End Function

    ''' <summary>Filtro de "lo que yo opero": las sucursales de trabajo del usuario; si no
    ''' aplica (administradores o acceso total), la sucursal principal o, sin ella, las
    ''' sucursales de los sitios locales.</summary>
    Private Function FragmentoMias(columna As String) As String
        ' Administrators and users with access to every branch start from an empty filter.
        ' Everyone else starts from their own branch filter, with {0} left as a placeholder for
        ' the column.
        Dim filtro = If(Sesion.EsAdministradorPerfil OrElse Sesion.AccesoTodasSucursales, "", Sesion.FragmentoFiltroSucursales("{0}"))
        If filtro = "" Then
            ' An empty filter falls back to the main branch when one is set. Otherwise it uses the
            ' branches of the sites marked es_local.
            filtro = If(Sesion.SucursalPrincipalID > 0, " AND {0} = " & Sesion.SucursalPrincipalID,
                " AND {0} IN (SELECT ss.sucursal_id FROM sync_sitio_sucursales ss JOIN sync_sitios si ON si.id = ss.sitio_id WHERE si.es_local)")
        End If
        ' String.Format fills every {0} with the column text, which is inserted into the SQL as it
        ' is.
        Return String.Format(filtro, columna)
    End Function

    ''' <summary>Condicion SQL: el documento tiene algun renglon con cantidad pendiente.</summary>
    Private Function SqlConPendiente(alias_ As String) As String
        ' alias_ must name a ven_documentos row in the outer query. A line is pending while its
        ' cantidad exceeds its cantidad_referenciada.
        Return " AND EXISTS (SELECT 1 FROM ven_documentos_detalle xp WHERE xp.documento_id = " & alias_ & ".id AND (xp.cantidad - xp.cantidad_referenciada) > 0)"
    End Function

    ''' <summary>Panel unificado de traspasos de la rama MS (solicitudes y envios): un
    ''' renglon por documento con su estado en lenguaje simple y, si compete a esta
    ''' sucursal, la accion que falta (enviar o recibir).</summary>
    Public Function PanelTraspasos(dias As Integer) As DataTable
        ' Any value below 1 becomes 7 days.
        If dias < 1 Then dias = 7
        ' Alcance: administradores y acceso total usan la sucursal principal (o los sitios
        ' locales); los demas, sus sucursales de trabajo (o la principal como respaldo).
        Dim filtroScopeMaster As String = " AND {0} IN (SELECT ss.sucursal_id FROM sync_sitio_sucursales ss JOIN sync_sitios si ON si.id = ss.sitio_id WHERE si.es_local)"
        Dim filtroScope As String
        ' Administrators and users with access to every branch see the main branch, or the local
        ' sites' branches when no main branch is set.
        If Sesion.EsAdministradorPerfil OrElse Sesion.AccesoTodasSucursales Then
            filtroScope = If(Sesion.SucursalPrincipalID > 0, " AND {0} = " & Sesion.SucursalPrincipalID,
                filtroScopeMaster)
        Else
            ' Other users see their working branches, with the same fallback. Either way
            ' filtroScope is never empty.
            filtroScope = Sesion.FragmentoFiltroSucursales("{0}")
            If filtroScope = "" Then
                filtroScope = If(Sesion.SucursalPrincipalID > 0, " AND {0} = " & Sesion.SucursalPrincipalID,
                    filtroScopeMaster)
            End If
        End If
        ' Los envios solo se restringen al alcance cuando hay sucursal principal.
        Dim filtroScopeCadena As Func(Of String, String) = Function(col) "(1=1" & String.Format(filtroScope, col) & ")"
        ' Shipments are limited to those whose origin or destination branch is in scope only when
        ' a main branch is configured. Without one, shipments of every branch are listed.
        Dim restriccionPrincipal = If(Sesion.SucursalPrincipalID <= 0, "",
            "    AND (" & filtroScopeCadena("almDes.sucursal_id") & " OR " & filtroScopeCadena("almOri.sucursal_id") & ")")
        ' The first half lists MS requests, grouped SOLICITUD when the request's branch is in
        ' scope and PEDIDO otherwise. It counts lines, pending lines, lines with some credit, and
        ' lines with a live, still-pending shipment line. The second half lists active MS
        ' shipments as ENVIO. It reuses the almacen column for 'Me mandan' or 'Yo envie' and the
        ' sucursal column for the other party. The NULL casts keep both halves' column types
        ' aligned.
        Dim sql = "SELECT * FROM (" &
            " SELECT CASE WHEN " & filtroScopeCadena("d.sucursal_id") & " THEN 'SOLICITUD' ELSE 'PEDIDO' END grupo, d.id, " & FolioDocumento.FragmentoSql("d") & " folio, d.fecha," &
            "        COALESCE(s.nombre,'') sucursal, COALESCE(a.nombre,'') almacen, d.estatus," &
            "        (SELECT COUNT(*) FROM ven_documentos_detalle x WHERE x.documento_id=d.id) renglones," &
            "        (SELECT COUNT(*) FROM ven_documentos_detalle x WHERE x.documento_id=d.id AND x.cantidad - x.cantidad_referenciada > 0) pendientes," &
            "        (SELECT COUNT(*) FROM ven_documentos_detalle x WHERE x.documento_id=d.id AND x.cantidad_referenciada > 0) con_envio," &
            "        (SELECT COUNT(*) FROM ven_documentos_detalle x WHERE x.documento_id=d.id AND EXISTS (SELECT 1 FROM ven_documentos_detalle sx" &
            "            JOIN ven_documentos sd ON sd.id=sx.documento_id AND sd.estatus<>'CANCELADO' WHERE sx.detalle_referencia_id=x.id AND sx.cantidad - sx.cantidad_referenciada > 0)) en_camino," &
            "        COALESCE(d.observaciones,'') observaciones, NULL::int destino_almacen_id, NULL::int destino_sucursal_id, ''::text destino_almacen" &
            "   FROM ven_documentos d JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id" &
            "   LEFT JOIN sis_sucursales s ON s.id=d.sucursal_id LEFT JOIN cat_almacenes a ON a.id=d.almacen_id" &
            "  WHERE td.codigo='RN0101' AND d.traspaso_rama='MS'" &
            "    AND (d.fecha >= CURRENT_DATE - @dias OR (d.estatus='ABIERTO'" & SqlConPendiente("d") & "))" &
            " UNION ALL" &
            " SELECT 'ENVIO', sur.id, " & FolioDocumento.FragmentoSql("sur") & ", sur.fecha," &
            "        CASE WHEN " & filtroScopeCadena("almDes.sucursal_id") & " THEN COALESCE(so.nombre,'') ELSE COALESCE(sd2.nombre,'') END," &
            "        CASE WHEN " & filtroScopeCadena("almDes.sucursal_id") & " THEN 'Me mandan' ELSE 'Yo envie' END, sur.estatus," &
            "        (SELECT COUNT(*) FROM ven_documentos_detalle x WHERE x.documento_id=sur.id)," &
            "        (SELECT COUNT(*) FROM ven_documentos_detalle x WHERE x.documento_id=sur.id AND x.cantidad - x.cantidad_referenciada > 0)," &
            "        (SELECT COUNT(*) FROM ven_documentos_detalle x WHERE x.documento_id=sur.id AND x.cantidad_referenciada > 0), 0," &
            "        COALESCE(sur.observaciones,''), almDes.id, almDes.sucursal_id, COALESCE(almDes.nombre,'')::text" &
            "   FROM ven_documentos sur JOIN ven_tipos_documento ts ON ts.id=sur.tipo_documento_id" &
            "   JOIN cat_almacenes almOri ON almOri.id=sur.almacen_id LEFT JOIN sis_sucursales so ON so.id=almOri.sucursal_id" &
            "   JOIN ven_documentos sol ON sol.id=sur.documento_referencia_id JOIN cat_almacenes almDes ON almDes.id=sol.almacen_id" &
            "   LEFT JOIN sis_sucursales sd2 ON sd2.id=almDes.sucursal_id" &
            "  WHERE ts.codigo='RS0102' AND sur.traspaso_rama='MS' AND sur.estatus<>'CANCELADO'" & restriccionPrincipal &
            "    AND (sur.fecha >= CURRENT_DATE - @dias OR EXISTS (SELECT 1 FROM ven_documentos_detalle x WHERE x.documento_id=sur.id AND x.cantidad - x.cantidad_referenciada > 0))" &
            ") t ORDER BY fecha DESC, id DESC"
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' @dias is subtracted from CURRENT_DATE as whole days. With 7, rows from a week
                ' ago onward are kept, plus older ones that are still pending.
                da.SelectCommand.Parameters.AddWithValue("@dias", dias)
                da.Fill(tabla)
            End Using
        End Using
        ' The status and action columns are added after the fill and computed in .NET from the
        ' counters of each row.
        tabla.Columns.Add("estado", GetType(String))
        tabla.Columns.Add("accion", GetType(String))
        For Each fila As DataRow In tabla.Rows
            Dim grupo = CStr(fila("grupo"))
            Dim est = CStr(fila("estatus"))
            Dim renglones = Convert.ToInt64(fila("renglones"))
            Dim pendientes = Convert.ToInt64(fila("pendientes"))
            Dim conEnvio = Convert.ToInt64(fila("con_envio"))
            Dim estado As String
            Dim accion As String = ""
            ' CANCELADO is checked first. Only request rows can be cancelled here, because the
            ' shipment half already excludes cancelled shipments.
            If est = "CANCELADO" Then
                estado = "Cancelado"
            ElseIf grupo = "ENVIO" Then
                ' soyDestino depends on the 'Me mandan' label that the SQL writes into the almacen
                ' column.
                Dim soyDestino = CStr(fila("almacen")) = "Me mandan"
                ' These counts are line counts, not quantities. For a 3-line shipment: 0 pending
                ' gives "Recibido"; 1 pending with 2 credited lines gives "Recibido parcial"; 3
                ' pending with none credited gives "En camino: por recibir" for the destination
                ' and "En camino" for the sender.
                estado = If(pendientes = 0, "Recibido",
                    If(conEnvio > 0, "Recibido parcial",
                    If(soyDestino, "En camino: por recibir", "En camino")))
                ' Only the destination side is offered the RECIBIR action.
                If pendientes > 0 AndAlso soyDestino Then accion = "RECIBIR"
            ElseIf est = "CERRADO" Then
                ' For example, a closed request with 2 pending lines shows "Cerrado (2 sin
                ' enviar)".
                estado = "Cerrado" & If(pendientes > 0, " (" & pendientes & " sin enviar)", "")
            ElseIf grupo = "PEDIDO" Then
                ' For example, a request from another branch with 5 lines, 2 of them pending and
                ' some already shipped, shows "Enviado parcial: faltan 2 de 5" with the ENVIAR
                ' action.
                estado = If(pendientes = 0, "Enviado completo",
                    If(conEnvio > 0, "Enviado parcial: faltan " & pendientes & " de " & renglones, "Por enviar"))
                If pendientes > 0 Then accion = "ENVIAR"
            Else
                ' Rows here are this branch's own requests. They get a status but no action, since
                ' shipping is the other side's job.
                Dim enCamino = Convert.ToInt64(fila("en_camino"))
                ' The order of checks matters. No credited line gives "Esperando envio"; pending
                ' lines give a partial status; otherwise a live shipment line still pending gives
                ' "Enviado: por recibir".
                estado = If(conEnvio = 0, "Esperando envio",
                    If(pendientes > 0, "Enviado parcial: faltan " & pendientes & " de " & renglones,
                    If(enCamino > 0, "Enviado: por recibir", "Enviado completo")))
            End If
            fila("estado") = estado
            fila("accion") = accion
        Next
        Return tabla
    End Function

    ''' <summary>Resumen de traspasos pendientes para la caja: solicitudes de otras
    ''' sucursales por enviar y envios pendientes de recibir en almacenes propios.</summary>
    Public Function PendientesCaja() As PendientesTraspasoCajaDTO
        ' Both counts use one connection, and both are limited to the MS rail.
        Dim res As New PendientesTraspasoCajaDTO()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Solicitudes abiertas de la rama MS de otras sucursales con renglones pendientes.
            Dim sqlSol = "SELECT COUNT(*) FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id " &
                "WHERE td.codigo = 'RN0101' AND d.traspaso_rama = 'MS' AND d.estatus = 'ABIERTO'" & SqlConPendiente("d") & FragmentoOtrasSucursales("d.sucursal_id")
            ' Counts open MS requests from branches outside the user's own that still have at
            ' least one pending line.
            Using cmd As New NpgsqlCommand(sqlSol, cn)
                res.PorEnviar = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' Envios sin recibir hacia almacenes de las sucursales propias.
            Dim sqlRec = "SELECT COUNT(DISTINCT sur.id) " & _
                "FROM ven_documentos_detalle dd " & _
                "INNER JOIN ven_documentos sur ON sur.id = dd.documento_id " & _
                "INNER JOIN ven_tipos_documento tdSur ON tdSur.id = sur.tipo_documento_id AND tdSur.codigo = 'RS0102' " & _
                "INNER JOIN ven_documentos sol ON sol.id = sur.documento_referencia_id " & _
                "INNER JOIN cat_almacenes almDestino ON almDestino.id = sol.almacen_id " & _
                "WHERE sur.estatus <> 'CANCELADO' AND sur.traspaso_rama = 'MS' AND (dd.cantidad - dd.cantidad_referenciada) > 0" & _
                FragmentoMias("almDestino.sucursal_id")
            ' Counts distinct shipments with at least one pending line whose request's warehouse
            ' belongs to one of the user's branches.
            Using cmd As New NpgsqlCommand(sqlRec, cn)
                res.PorRecibir = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Avisos puntuales de traspasos para la caja: solicitudes de otras
    ''' sucursales por enviar y envios por recibir en almacenes propios.</summary>
    Public Function AvisosCaja() As List(Of AvisoTraspasoDTO)
        Dim lista As New List(Of AvisoTraspasoDTO)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Solicitudes abiertas de otras sucursales (RN0101) con renglones pendientes.
            Using cmd As New NpgsqlCommand("SELECT d.id, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(s.nombre,''), d.fecha,
                        (SELECT COUNT(*) FROM ven_documentos_detalle dd WHERE dd.documento_id = d.id AND (dd.cantidad - dd.cantidad_referenciada) > 0)
                   FROM ven_documentos d
                   INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                   LEFT JOIN sis_sucursales s ON s.id = d.sucursal_id
                  WHERE td.codigo = 'RN0101' AND d.traspaso_rama = 'MS' AND d.estatus = 'ABIERTO'" & SqlConPendiente("d") & FragmentoOtrasSucursales("d.sucursal_id") & " ORDER BY d.fecha", cn)
                ' Each alert gets Clase PEDIDO, the folio, the requesting branch and its number of
                ' pending lines, oldest first. COUNT comes back as a 64-bit value and is narrowed
                ' to Integer.
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' The field order here must match the column order of the SELECT above.
                        lista.Add(New AvisoTraspasoDTO With {.Id = rd.GetInt64(0), .Clase = "PEDIDO", .Folio = rd.GetString(1),
                                   .Sucursal = rd.GetString(2), .Fecha = rd.GetDateTime(3),
                                   .Renglones = Convert.ToInt32(rd.GetInt64(4))})
                    End While
                End Using
            End Using

            ' Envios sin recibir hacia almacenes de las sucursales propias.
            Using cmd As New NpgsqlCommand("SELECT sur.id, " & FolioDocumento.FragmentoSql("sur") & ", COALESCE(sucOrigen.nombre,''), sur.fecha, COUNT(*)
                   FROM ven_documentos_detalle dd
                   INNER JOIN ven_documentos sur ON sur.id = dd.documento_id
                   INNER JOIN ven_tipos_documento tdSur ON tdSur.id = sur.tipo_documento_id AND tdSur.codigo = 'RS0102'
                   INNER JOIN cat_almacenes almOrigen ON almOrigen.id = sur.almacen_id
                   LEFT JOIN sis_sucursales sucOrigen ON sucOrigen.id = almOrigen.sucursal_id
                   INNER JOIN ven_documentos sol ON sol.id = sur.documento_referencia_id
                   INNER JOIN cat_almacenes almDestino ON almDestino.id = sol.almacen_id
                  WHERE sur.estatus <> 'CANCELADO' AND sur.traspaso_rama = 'MS' AND (dd.cantidad - dd.cantidad_referenciada) > 0" & FragmentoMias("almDestino.sucursal_id") & "
                  GROUP BY sur.id, sur.serie, sur.folio, sucOrigen.nombre, sur.fecha ORDER BY sur.fecha", cn)
                ' The join keeps only pending detail lines, so COUNT(*) per shipment is its number
                ' of pending lines. The branch shown is the origin's, or an empty string when the
                ' origin has no branch.
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New AvisoTraspasoDTO With {.Id = rd.GetInt64(0), .Clase = "ENVIO", .Folio = rd.GetString(1),
                                   .Sucursal = rd.GetString(2), .Fecha = rd.GetDateTime(3),
                                   .Renglones = Convert.ToInt32(rd.GetInt64(4))})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Firma del estado de los avisos, calculada con el id, los renglones y la
    ''' clase de cada documento. Cualquier cambio en los avisos la mueve.</summary>
    Public Function GeneracionAvisos(avisos As List(Of AvisoTraspasoDTO)) As Long
        ' The signature depends on the order of the list. An empty list returns 17.
        Dim hash As Long = 17L
        For Each aviso As AvisoTraspasoDTO In avisos
            ' Worked example with one PEDIDO alert, Id 10 and Renglones 3: 17·31 = 527, plus 70,
            ' plus 3, gives 600. As ENVIO it would add 1000003, giving 1000603. The modulus keeps
            ' the running value below 1000000007.
            hash = (hash * 31L + aviso.Id * 7L + aviso.Renglones + If(aviso.Clase = "ENVIO", 1000003L, 0L)) Mod 1000000007L
        Next
        Return hash
    End Function

    ''' <summary>La mercancia actualmente EN TRANSITO entre almacenes: todo material
    ''' surtido por un RS0102 no cancelado con renglones aun pendientes. Base del reporte
    ''' de trazabilidad.</summary>
    Public Function ObtenerMercanciaEnTransito() As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Covers both rails. A line is in transit while its quantity is not fully credited,
            ' and pendiente is in the shipment line's unit. The inner joins to branches drop
            ' shipments whose origin or destination warehouse has no branch. dias_en_transito
            ' counts calendar days.
            Dim sql = "
SELECT sur.id surtido_id,
       " & FolioDocumento.FragmentoSql("sur") & " folio,
       CASE WHEN sur.traspaso_rama='MS' THEN 'Multisucursal' ELSE 'Entre almacenes' END rama,
       sur.fecha fecha_surtido, ((NOW())::date - (sur.fecha)::date) dias_en_transito,
       dd.articulo_id, dd.codigo_articulo, dd.descripcion_articulo,
       (dd.cantidad - dd.cantidad_referenciada) pendiente, dd.unidad_id, uni.codigo unidad,
       almOrigen.nombre almacen_origen, sucOrigen.nombre sucursal_origen,
       almDestino.nombre almacen_destino, sucDestino.nombre sucursal_destino,
       almDestino.id almacen_destino_id, sucDestino.id sucursal_destino_id, sur.traspaso_rama rama_codigo,
       CASE WHEN sucOrigen.id <> sucDestino.id THEN 'MULTISUCURSAL' ELSE 'MULTIALMACEN' END alcance
FROM ven_documentos_detalle dd
INNER JOIN ven_documentos sur ON sur.id = dd.documento_id
INNER JOIN ven_tipos_documento tdSur ON tdSur.id = sur.tipo_documento_id AND tdSur.codigo = 'RS0102'
INNER JOIN cat_almacenes almOrigen ON almOrigen.id = sur.almacen_id
INNER JOIN sis_sucursales sucOrigen ON sucOrigen.id = almOrigen.sucursal_id
INNER JOIN ven_documentos sol ON sol.id = sur.documento_referencia_id
INNER JOIN cat_almacenes almDestino ON almDestino.id = sol.almacen_id
INNER JOIN sis_sucursales sucDestino ON sucDestino.id = almDestino.sucursal_id
LEFT JOIN cat_unidades_medida uni ON uni.id = dd.unidad_id
WHERE sur.estatus <> 'CANCELADO' AND (dd.cantidad - dd.cantidad_referenciada) > 0"
            ' The filter is given both the origin and the destination warehouse columns.
            sql &= Sesion.FragmentoFiltroAlmacenes("sur.almacen_id", "sol.almacen_id")
            ' The oldest shipments come first, so the longest-pending goods lead the report.
            sql &= " ORDER BY sur.fecha ASC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Reporte de trazabilidad de traspasos por rango de fechas: por cada
    ''' solicitud sus cantidades pedida, surtida, recibida, faltante y danada, mas lo
    ''' pendiente de surtir.</summary>
    Public Function ObtenerReporteTrazabilidad(desde As Date, hasta As Date) As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Each measure adds up raw line quantities without converting units. surtido covers
            ' non-cancelled shipments; recibido, faltante and danada cover non-cancelled
            ' receptions and returns against those shipments, split by motive. Returns against
            ' receptions (RS0105) are not counted.
            Dim sql = "
SELECT sol.id,
       CASE WHEN sol.traspaso_rama='MS' THEN 'Multisucursal' ELSE 'Entre almacenes' END rama,
       " & FolioDocumento.FragmentoSql("sol") & " folio,
       sol.fecha, sol.estatus,
       COALESCE(almSol.nombre,'') almacen_solicitante, COALESCE(sucSol.nombre,'') sucursal_solicitante,
       uSol.nombre usuario_solicitud,
       COALESCE((SELECT SUM(dd.cantidad) FROM ven_documentos_detalle dd WHERE dd.documento_id=sol.id),0) pedido,
       COALESCE((SELECT SUM(ddx.cantidad) FROM ven_documentos x
               INNER JOIN ven_documentos_detalle ddx ON ddx.documento_id=x.id
               INNER JOIN ven_tipos_documento tdx ON tdx.id=x.tipo_documento_id
               WHERE tdx.codigo='RS0102' AND x.estatus<>'CANCELADO' AND x.documento_referencia_id=sol.id),0) surtido,
       COALESCE((SELECT SUM(ddx.cantidad) FROM ven_documentos x
               INNER JOIN ven_documentos_detalle ddx ON ddx.documento_id=x.id
               INNER JOIN ven_tipos_documento tdx ON tdx.id=x.tipo_documento_id
               WHERE tdx.codigo='RE0103' AND x.estatus<>'CANCELADO'
                 AND x.documento_referencia_id IN (SELECT id FROM ven_documentos WHERE documento_referencia_id=sol.id)),0) recibido,
       COALESCE((SELECT SUM(ddx.cantidad) FROM ven_documentos x
               INNER JOIN ven_documentos_detalle ddx ON ddx.documento_id=x.id
               INNER JOIN ven_tipos_documento tdx ON tdx.id=x.tipo_documento_id
               WHERE tdx.codigo='RE0104' AND x.motivo_incidencia='FALTANTE' AND x.estatus<>'CANCELADO'
                 AND x.documento_referencia_id IN (SELECT id FROM ven_documentos WHERE documento_referencia_id=sol.id)),0) faltante,
       COALESCE((SELECT SUM(ddx.cantidad) FROM ven_documentos x
               INNER JOIN ven_documentos_detalle ddx ON ddx.documento_id=x.id
               INNER JOIN ven_tipos_documento tdx ON tdx.id=x.tipo_documento_id
               WHERE tdx.codigo='RE0104' AND x.motivo_incidencia='DANADA' AND x.estatus<>'CANCELADO'
                 AND x.documento_referencia_id IN (SELECT id FROM ven_documentos WHERE documento_referencia_id=sol.id)),0) danada
FROM ven_documentos sol
INNER JOIN ven_tipos_documento tdsol ON tdsol.id=sol.tipo_documento_id AND tdsol.codigo='RN0101'
INNER JOIN sis_usuarios uSol ON uSol.id=sol.usuario_id
LEFT JOIN cat_almacenes almSol ON almSol.id=sol.almacen_id
LEFT JOIN sis_sucursales sucSol ON sucSol.id=almSol.sucursal_id
WHERE sol.fecha >= @desde AND sol.fecha < (@hasta + INTERVAL '1 DAY')"
            ' Filters on the requesting warehouse only.
            sql &= Sesion.FragmentoFiltroAlmacenes("sol.almacen_id")
            sql &= " ORDER BY sol.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                da.Fill(tabla)
            End Using
        End Using
        ' Columna calculada del pedido aun no surtido (pedido - surtido).
        tabla.Columns.Add("pendiente_surtir", GetType(Decimal))
        For Each fila As DataRow In tabla.Rows
            ' Computed in .NET from the two sums. For example, pedido 10 and surtido 4 give 6. The
            ' result is negative when more was shipped than requested.
            fila("pendiente_surtir") = Convert.ToDecimal(fila("pedido")) - Convert.ToDecimal(fila("surtido"))
        Next
        Return tabla
    End Function

    ''' <summary>Reporte de INCIDENCIAS: los regresos por faltante o danada (RE0104) en un
    ''' rango de fechas, con cada articulo del documento.</summary>
    Public Function ObtenerReporteIncidencias(desde As Date, hasta As Date, Optional motivo As String = Nothing) As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns one row per line of each RE0104 document. almacen_destino holds the header's
            ' warehouse, which RegistrarRegreso sets to the shipment's warehouse.
            Dim sql = "
SELECT reg.id, CASE WHEN reg.traspaso_rama='MS' THEN 'Multisucursal' ELSE 'Entre almacenes' END rama,
       " & FolioDocumento.FragmentoSql("reg") & " folio,
       reg.fecha, reg.estatus, reg.motivo_incidencia motivo,
       COALESCE(alm.nombre,'') almacen_destino, u.nombre usuario, COALESCE(reg.observaciones,'') observaciones,
       dd.codigo_articulo, dd.descripcion_articulo, dd.cantidad, COALESCE(un.codigo,'') unidad
FROM ven_documentos reg
INNER JOIN ven_tipos_documento td ON td.id=reg.tipo_documento_id AND td.codigo='RE0104'
INNER JOIN sis_usuarios u ON u.id=reg.usuario_id
INNER JOIN ven_documentos_detalle dd ON dd.documento_id=reg.id
LEFT JOIN cat_almacenes alm ON alm.id=reg.almacen_id
LEFT JOIN cat_unidades_medida un ON un.id=dd.unidad_id
WHERE reg.fecha >= @desde AND reg.fecha < (@hasta + INTERVAL '1 DAY')"
            ' The motive filter is optional and compared exactly. A null or empty value lists both
            ' motives.
            If Not String.IsNullOrEmpty(motivo) Then sql &= " AND reg.motivo_incidencia = @motivo"
            sql &= Sesion.FragmentoFiltroAlmacenes("reg.almacen_id")
            sql &= " ORDER BY reg.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not String.IsNullOrEmpty(motivo) Then da.SelectCommand.Parameters.AddWithValue("@motivo", motivo)
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Lista los renglones pendientes de un documento, con lo pedido, enviado,
    ''' recibido y por enviar en la unidad del renglon y, si se indica almacen, su
    ''' existencia disponible.</summary>
    Public Function ObtenerLineasPendientesSurtido(ByVal documentoId As Long, Optional ByVal almacenId As Integer? = Nothing) As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Works for a request (no parent line r) or a shipment (r is the request line). For a
            ' shipment, pedido is the request quantity in this line's unit. For example, 2 boxes
            ' with a factor of 12 against a piece line with a factor of 1 give 24. A factor of 0
            ' is treated as 1. existencia is (existencia − apartado) in the line's unit, computed
            ' only when a warehouse is given.
            Dim sql = "SELECT d.id, d.articulo_id, d.codigo_articulo, d.descripcion_articulo, (d.cantidad - d.cantidad_referenciada) pendiente, d.unidad_id, COALESCE(u.codigo, ub.codigo, '') unidad_codigo,
                        ROUND(CASE WHEN r.id IS NULL THEN d.cantidad ELSE r.cantidad * COALESCE(NULLIF(r.factor_conversion,0),1) / COALESCE(NULLIF(d.factor_conversion,0),1) END, 6) pedido,
                        CASE WHEN r.id IS NULL THEN d.cantidad_referenciada ELSE d.cantidad END enviado,
                        CASE WHEN r.id IS NULL THEN 0 ELSE d.cantidad_referenciada END recibido,
                        ROUND(CASE WHEN r.id IS NULL THEN d.cantidad - d.cantidad_referenciada ELSE (r.cantidad - r.cantidad_referenciada) * COALESCE(NULLIF(r.factor_conversion,0),1) / COALESCE(NULLIF(d.factor_conversion,0),1) END, 6) falta_enviar,
                        CASE WHEN @alm IS NULL THEN NULL ELSE ROUND(COALESCE(e.existencia - e.apartado, 0) / COALESCE(NULLIF(d.factor_conversion,0),1), 6) END existencia,
                        (COALESCE(a.tipo_producto,'') IN ('SERVICIO','NO_INVENTARIABLE') OR COALESCE(a.permite_existencia_negativa, FALSE)) sin_limite
                   FROM ven_documentos_detalle d
                   LEFT JOIN cat_unidades_medida u ON u.id = d.unidad_id
                   LEFT JOIN ven_documentos_detalle r ON r.id = d.detalle_referencia_id
                   LEFT JOIN cat_articulos a ON a.id = d.articulo_id
                   LEFT JOIN cat_unidades_medida ub ON ub.id = a.unidad_base_id
                   LEFT JOIN cat_existencias_articulo e ON e.articulo_id = d.articulo_id AND e.almacen_id = @alm
                  WHERE d.documento_id=@id AND (d.cantidad - d.cantidad_referenciada) > 0 ORDER BY d.renglon, d.id"
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand(sql, cn))
                da.SelectCommand.Parameters.AddWithValue("@id", documentoId)
                ' The parameter is given an integer type even when its value is DBNull, so the
                ' same placeholder works both in the IS NULL test and in the join.
                da.SelectCommand.Parameters.Add(New NpgsqlParameter("@alm", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(almacenId.HasValue, CType(almacenId.Value, Object), DBNull.Value)})
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Espera una nueva generacion de avisos de traspaso o el timeout, lo que
    ''' ocurra primero, consultando cada cinco segundos.</summary>
    Public Async Function EsperarAvisosCaja(desde As Long, milisegundos As Integer, ct As Threading.CancellationToken) As Task(Of EsperaTraspasosDTO)
        ' The timeout is measured from the first query. It is checked only after each query, so
        ' the wait can run past milisegundos by up to five seconds plus the query time.
        Dim reloj = Stopwatch.StartNew()
        Dim gen As Long
        Dim avisos As List(Of AvisoTraspasoDTO)
        Do
            avisos = AvisosCaja()
            gen = GeneracionAvisos(avisos)
            ' Returns as soon as the signature differs from desde or the time is up. With 0 or
            ' less, it returns after the first query.
            If gen <> desde OrElse reloj.ElapsedMilliseconds >= milisegundos Then
                Return New EsperaTraspasosDTO With {.Generacion = gen, .Avisos = avisos}
            End If
            Try
                ' With milisegundos set to 12000 and no change, the checks run at about 0, 5, 10
                ' and 15 seconds, so the call returns after about 15 seconds.
                Await Task.Delay(5000, ct)
            Catch ex As OperationCanceledException
                ' Cancellation returns the last snapshot instead of throwing, so the caller always
                ' gets a result.
                Return New EsperaTraspasosDTO With {.Generacion = gen, .Avisos = avisos}
            End Try
        Loop
    End Function

End Module

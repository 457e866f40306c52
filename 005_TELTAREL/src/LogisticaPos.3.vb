' Manages delivery shipments (embarques) in PostgreSQL through Npgsql. It covers registering a
' shipment with its sale documents, trip expenses, third-party freight payable and itinerary,
' adding or removing documents while it is PENDIENTE, moving it through its status sequence, and
' billing its freight as a sale document. Each registering, document or status method opens its
' own connection and runs its statements in one transaction that is rolled back and rethrown on
' error, and writes a log entry once the commit succeeds. Private helpers take the caller's
' connection and transaction so their checks and inserts join that unit of work.
' FaltantesCartaPorteVehiculo, FaltantesCartaPorteChofer and RfcConFormaValida feed both the
' blocking Carta Porte check during registration and the per-concept report in
' ObtenerEstadoCartaPorteEmbarque.
Imports Npgsql

Partial Public Module LogisticaPos

    ''' <summary>
    ''' Registra un embarque de reparto (status PENDIENTE), ligando varios documentos de venta.
    ''' Cada documento solo puede estar en un embarque activo (no cancelado).
    ''' </summary>
    Public Function RegistrarEmbarque(sucursalId As Integer, vehiculoId As Integer, choferId As Integer,
                                      fecha As Date, documentoIds As List(Of Long), observaciones As String,
                                      usuarioId As Integer,
                                      Optional ubicaciones As List(Of UbicacionEmbarqueDTO) = Nothing,
                                      Optional tipoViaje As String = "SOLO_IDA",
                                      Optional transportistaTipo As String = "PROPIO",
                                      Optional proveedorId As Integer? = Nothing,
                                      Optional costoFleteTercero As Decimal = 0,
                                      Optional gastos As List(Of GastoEmbarqueDTO) = Nothing) As Integer
        ' A null or empty document list is rejected before any connection is opened, so no
        ' embarque is created without documents.
        If documentoIds Is Nothing OrElse documentoIds.Count = 0 Then
            Throw New InvalidOperationException("El embarque no tiene documentos.")
        End If

        ' Blank values fall back to the defaults, and the rest are trimmed and upper-cased before
        ' validation, so " ida_vuelta " becomes "IDA_VUELTA". The normalized values are the ones
        ' stored and logged.
        tipoViaje = If(String.IsNullOrWhiteSpace(tipoViaje), "SOLO_IDA", tipoViaje.Trim().ToUpperInvariant())
        transportistaTipo = If(String.IsNullOrWhiteSpace(transportistaTipo), "PROPIO", transportistaTipo.Trim().ToUpperInvariant())
        If tipoViaje <> "SOLO_IDA" AndAlso tipoViaje <> "IDA_VUELTA" Then
            Throw New ArgumentException("Tipo de viaje invalido: " & tipoViaje)
        End If
        If transportistaTipo <> "PROPIO" AndAlso transportistaTipo <> "TERCERO" Then
            Throw New ArgumentException("Tipo de transportista invalido: " & transportistaTipo)
        End If

        ' Later branches key off this flag. TERCERO skips the vehicle, driver and Carta Porte
        ' checks, stores NULL vehicle and driver, and creates a payable for the freight.
        Dim derivadoTercero As Boolean = (transportistaTipo = "TERCERO")

        ' Flotilla propia: requiere vehiculo y chofer. Derivado a tercero: requiere fletero y costo.
        If derivadoTercero Then
            ' For TERCERO the vehicle and driver ids are not checked at all, whatever the caller
            ' passes.
            If Not proveedorId.HasValue Then
                Throw New InvalidOperationException("Un embarque derivado a un tercero necesita el fletero (proveedor).")
            End If
            If costoFleteTercero <= 0 Then
                Throw New InvalidOperationException("Un embarque derivado a un tercero necesita el costo del flete que se le va a pagar.")
            End If
        Else
            ' Zero or negative ids count as missing; existence and availability are checked later
            ' against the database inside the transaction.
            If vehiculoId <= 0 OrElse choferId <= 0 Then
                Throw New InvalidOperationException("Un embarque con flotilla propia necesita vehiculo y chofer.")
            End If
        End If

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Derivar a tercero genera una cuenta por pagar: se exige permiso dedicado.
                    If derivadoTercero AndAlso Not Sesion.UsuarioTienePermiso(cn, usuarioId, "logEmbarqueTercero") Then
                        Throw New InvalidOperationException("No tienes permiso para derivar embarques a un tercero (genera CxP).")
                    End If

                    ' Availability is checked inside the same transaction and before the header
                    ' insert, so a busy vehicle or driver aborts the whole registration with
                    ' nothing written.
                    If Not derivadoTercero Then
                        ' Valida que el vehiculo y el chofer esten disponibles.
                        ValidarVehiculoYChoferDisponibles(cn, tx, vehiculoId, choferId)
                    End If

                    Dim embarqueId As Integer
                    ' The header is inserted as PENDIENTE; its id is needed by every later insert
                    ' and by the text of each payable.
                    Using cmdE As New NpgsqlCommand("INSERT INTO log_embarques " &
                        "(sucursal_id, vehiculo_id, chofer_id, fecha, tipo_viaje, transportista_tipo, proveedor_id, costo_flete_tercero, " &
                        "estatus, observaciones, usuario_id) " &
                        "VALUES (@suc,@veh,@cho,@fecha,@tipoViaje,@transp,@prov,@costo,'PENDIENTE',@obs,@usr)", cn)
                        cmdE.Transaction = tx
                        cmdE.Parameters.AddWithValue("@suc", sucursalId)
                        ' For a third-party trip, vehicle and driver are stored as NULL even if
                        ' ids were passed. ObtenerEstadoCartaPorteEmbarque later reads a NULL
                        ' vehicle as 0 and reports the trip as going with a third party.
                        cmdE.Parameters.AddWithValue("@veh", If(derivadoTercero, DirectCast(DBNull.Value, Object), vehiculoId))
                        cmdE.Parameters.AddWithValue("@cho", If(derivadoTercero, DirectCast(DBNull.Value, Object), choferId))
                        cmdE.Parameters.AddWithValue("@fecha", fecha.Date)
                        cmdE.Parameters.AddWithValue("@tipoViaje", tipoViaje)
                        cmdE.Parameters.AddWithValue("@transp", transportistaTipo)
                        ' The supplier is stored whenever one is given, even for a PROPIO trip,
                        ' while the freight cost is forced to 0 unless the trip is TERCERO.
                        cmdE.Parameters.AddWithValue("@prov", If(proveedorId.HasValue, DirectCast(proveedorId.Value, Object), DirectCast(DBNull.Value, Object)))
                        cmdE.Parameters.AddWithValue("@costo", If(derivadoTercero, costoFleteTercero, 0D))
                        cmdE.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), DirectCast(observaciones.Trim(), Object), DBNull.Value))
                        cmdE.Parameters.AddWithValue("@usr", usuarioId)
                        cmdE.ExecuteNonQuery()
                        ' The new id comes from CompatibilidadPg.LastInsertedId on the same
                        ' command and is narrowed to Integer with CInt.
                        embarqueId = CInt(CompatibilidadPg.LastInsertedId(cmdE))
                    End Using

                    ' Derivar a tercero: genera la CxP del flete.
                    If derivadoTercero Then
                        ' The payable is created through CxPPos on this connection and transaction
                        ' for the full freight cost, with text such as "Flete de terceros -
                        ' embarque #42". Its id is written back so ActualizarEstatusEmbarque can
                        ' cancel it.
                        Dim cxpId As Long = CxPPos.RegistrarCargoProveedor(cn, tx, proveedorId.Value, sucursalId, usuarioId,
                            costoFleteTercero, "Flete de terceros - embarque #" & embarqueId, Nothing, Nothing, Nothing)
                        Using cmdDoc As New NpgsqlCommand("UPDATE log_embarques SET documento_cxp_id=@doc WHERE id=@id", cn)
                            cmdDoc.Transaction = tx
                            cmdDoc.Parameters.AddWithValue("@doc", cxpId)
                            cmdDoc.Parameters.AddWithValue("@id", embarqueId)
                            cmdDoc.ExecuteNonQuery()
                        End Using
                    End If

                    ' Gastos del embarque (carpeta de viaje): combustible, casetas, etc.
                    ' Un gasto con proveedor elegido genera su cargo.
                    If gastos IsNot Nothing Then
                        For Each gto In gastos
                            ' Null entries, blank concepts and amounts of zero or less are skipped
                            ' silently rather than rejected.
                            If gto Is Nothing OrElse String.IsNullOrWhiteSpace(gto.Concepto) OrElse gto.Importe <= 0 Then Continue For
                            Dim gastoId As Integer
                            Using cmdG As New NpgsqlCommand("INSERT INTO log_embarques_gastos " &
                                "(embarque_id, concepto, proveedor_id, importe, observaciones, usuario_id) " &
                                "VALUES (@emb,@con,@prov,@imp,@obs,@usr)", cn)
                                cmdG.Transaction = tx
                                cmdG.Parameters.AddWithValue("@emb", embarqueId)
                                cmdG.Parameters.AddWithValue("@con", gto.Concepto.Trim())
                                cmdG.Parameters.AddWithValue("@prov", If(gto.ProveedorId.HasValue, DirectCast(gto.ProveedorId.Value, Object), DirectCast(DBNull.Value, Object)))
                                cmdG.Parameters.AddWithValue("@imp", gto.Importe)
                                cmdG.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(gto.Observaciones), DirectCast(gto.Observaciones.Trim(), Object), DBNull.Value))
                                cmdG.Parameters.AddWithValue("@usr", usuarioId)
                                cmdG.ExecuteNonQuery()
                                gastoId = CInt(CompatibilidadPg.LastInsertedId(cmdG))
                            End Using
                            ' Only an expense with a supplier gets a payable, for its full amount
                            ' and with text such as "Embarque #42 - Casetas"; that payable id is
                            ' linked back to the expense row. Expenses without a supplier are
                            ' stored with no payable.
                            If gto.ProveedorId.HasValue Then
                                Dim cargoId As Long = CxPPos.RegistrarCargoProveedor(cn, tx, gto.ProveedorId.Value, sucursalId, usuarioId,
                                    gto.Importe, "Embarque #" & embarqueId & " - " & gto.Concepto.Trim(), Nothing, Nothing, Nothing)
                                Using cmdCg As New NpgsqlCommand("UPDATE log_embarques_gastos SET documento_cxp_id=@doc WHERE id=@id", cn)
                                    cmdCg.Transaction = tx
                                    cmdCg.Parameters.AddWithValue("@doc", cargoId)
                                    cmdCg.Parameters.AddWithValue("@id", gastoId)
                                    cmdCg.ExecuteNonQuery()
                                End Using
                            End If
                        Next
                    End If

                    ' Documents are linked one by one through InsertarDocumentoEmbarque, which
                    ' throws if a document is already in a non-cancelled embarque. One failing
                    ' document rolls back the header, payables and expenses as well.
                    For Each dId In documentoIds
                        InsertarDocumentoEmbarque(cn, tx, embarqueId, dId)
                    Next

                    ' Carta Porte: si la unidad de reparto ampara, la mercancia y las
                    ' ubicaciones se resuelven aqui. No se puede crear el embarque si la
                    ' unidad ampara y no esta completa.
                    If Not derivadoTercero AndAlso VehiculoAplicaCartaPorte(cn, tx, vehiculoId) Then
                        ' Every gap is gathered before throwing so the user sees all missing items
                        ' at once. Vehicle and driver items are prefixed to show where each one
                        ' comes from.
                        Dim faltantes As New List(Of String)
                        For Each f In FaltantesCartaPorteVehiculo(cn, tx, vehiculoId)
                            faltantes.Add("Vehiculo: " & f)
                        Next
                        For Each f In FaltantesCartaPorteChofer(cn, tx, choferId)
                            faltantes.Add("Operador: " & f)
                        Next
                        ' Debe haber al menos un origen, un destino, y cada ubicacion
                        ' debe traer RFC con forma valida y codigo postal del domicilio fiscal.
                        Dim uOrigen As Integer = 0, uDestino As Integer = 0, uIncompletas As Integer = 0
                        ' Locations are taken from the parameter, not the database, because they
                        ' are only inserted after this check.
                        If ubicaciones IsNot Nothing Then
                            For Each uCp In ubicaciones
                                ' Any type other than "ORIGEN" counts as a destination. Each
                                ' location with a bad RFC or a blank postal code adds one to the
                                ' incomplete count, even when it fails both tests.
                                If uCp.TipoUbicacion = "ORIGEN" Then uOrigen += 1 Else uDestino += 1
                                If Not RfcConFormaValida(uCp.Rfc) OrElse String.IsNullOrWhiteSpace(uCp.CodigoPostal) Then uIncompletas += 1
                            Next
                        End If
                        ' With no locations at all, both the origin and the destination items are
                        ' reported.
                        If uOrigen = 0 Then faltantes.Add("Ubicaciones: falta al menos un Origen")
                        If uDestino = 0 Then faltantes.Add("Ubicaciones: falta al menos un Destino")
                        If uIncompletas > 0 Then faltantes.Add("Ubicaciones: " & uIncompletas & " sin RFC valido o sin codigo postal")
                        ' Mercancia con datos SAT incompletos para el nodo BienesTransp.
                        Dim mercSinDatos As New List(Of String)
                        ' Lists up to ten distinct articles from the given documents that lack an
                        ' SAT product key, an SAT unit key or a positive weight. The Long ids are
                        ' joined straight into the IN list, and COALESCE turns NULL keys and
                        ' weight into "" or 0 for the checks below.
                        Using cmdMerc As New NpgsqlCommand("
SELECT DISTINCT a.codigo, a.descripcion, COALESCE(a.clave_prod_serv_sat,'') clave, COALESCE(a.clave_unidad_sat,'') unidad, COALESCE(a.peso,0) peso
FROM ven_documentos_detalle dd
INNER JOIN cat_articulos a ON a.id = dd.articulo_id
WHERE dd.documento_id IN (" & String.Join(",", documentoIds) & ")
  AND (COALESCE(a.clave_prod_serv_sat,'')='' OR COALESCE(a.clave_unidad_sat,'')='' OR COALESCE(a.peso,0) <= 0)
ORDER BY a.codigo LIMIT 10", cn)
                            cmdMerc.Transaction = tx
                            Using rMerc As NpgsqlDataReader = cmdMerc.ExecuteReader()
                                While rMerc.Read()
                                    Dim falta As New List(Of String)
                                    ' Columns 2 to 4 are the SAT key, unit key and weight, and
                                    ' each row names only what that article lacks, e.g. "A100
                                    ' (clave SAT, peso)".
                                    If rMerc.GetString(2).Trim() = "" Then falta.Add("clave SAT")
                                    If rMerc.GetString(3).Trim() = "" Then falta.Add("clave de unidad SAT")
                                    If rMerc.GetDecimal(4) <= 0 Then falta.Add("peso")
                                    mercSinDatos.Add(rMerc.GetString(0) & " (" & String.Join(", ", falta) & ")")
                                End While
                            End Using
                        End Using
                        If mercSinDatos.Count > 0 Then faltantes.Add("Mercancia sin datos para el nodo BienesTransp: " & String.Join("; ", mercSinDatos))
                        ' Throwing here lands in the Catch, so the header, payables, expenses and
                        ' document links already written are rolled back together. The message
                        ' puts each item on its own " - " line.
                        If faltantes.Count > 0 Then
                            Throw New InvalidOperationException("Este embarque va en una unidad marcada para Carta Porte y no se puede timbrar asi. Falta:" & vbCrLf & " - " & String.Join(vbCrLf & " - ", faltantes) & vbCrLf & vbCrLf & "Captura lo que falta, o usa una unidad que no ampare con Carta Porte.")
                        End If
                    End If

                    ' Locations are stored only after the check passes. For a TERCERO trip, or a
                    ' vehicle without the Carta Porte flag, they are stored without that check.
                    If ubicaciones IsNot Nothing Then
                        For Each u In ubicaciones
                            Using cmdCp As New NpgsqlCommand("INSERT INTO log_embarques_ubicaciones " &
                                "(embarque_id, tipo_ubicacion, orden, sucursal_id, cliente_id, nombre, rfc, codigo_postal, distancia_recorrida) " &
                                "VALUES (@emb,@tipo,@orden,@suc,@cli,@nom,@rfc,@cp,@dist)", cn)
                                cmdCp.Transaction = tx
                                cmdCp.Parameters.AddWithValue("@emb", embarqueId)
                                cmdCp.Parameters.AddWithValue("@tipo", u.TipoUbicacion)
                                cmdCp.Parameters.AddWithValue("@orden", u.Orden)
                                cmdCp.Parameters.AddWithValue("@suc", If(u.SucursalId.HasValue, DirectCast(u.SucursalId.Value, Object), DirectCast(DBNull.Value, Object)))
                                cmdCp.Parameters.AddWithValue("@cli", If(u.ClienteId.HasValue, DirectCast(u.ClienteId.Value, Object), DirectCast(DBNull.Value, Object)))
                                cmdCp.Parameters.AddWithValue("@nom", If(Not String.IsNullOrWhiteSpace(u.Nombre), DirectCast(u.Nombre.Trim(), Object), DBNull.Value))
                                cmdCp.Parameters.AddWithValue("@rfc", u.Rfc)
                                cmdCp.Parameters.AddWithValue("@cp", u.CodigoPostal)
                                cmdCp.Parameters.AddWithValue("@dist", If(u.DistanciaRecorrida.HasValue, DirectCast(u.DistanciaRecorrida.Value, Object), DBNull.Value))
                                cmdCp.ExecuteNonQuery()
                            End Using
                        Next
                    End If

                    ' The log entry is written only after the commit, summarizing the document
                    ' count, trip type, carrier type and, for TERCERO, the freight with two
                    ' decimals.
                    tx.Commit()
                    RegistrarBitacora("CREAR_EMBARQUE", "embarques", embarqueId, documentoIds.Count & " documentos, " & tipoViaje & ", " & transportistaTipo & If(derivadoTercero, " (flete " & costoFleteTercero.ToString("N2") & ")", ""))
                    Return embarqueId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Ubicaciones del itinerario de un embarque (para re-editarlo).</summary>
    Public Function ObtenerUbicacionesEmbarque(embarqueId As Integer) As DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim dt As New DataTable()
            ' Returns the same columns RegistrarEmbarque inserts, so the caller can rebuild the
            ' itinerary, sorted by location type descending and then by order. It reads on its own
            ' connection without a transaction, and an unknown id gives an empty table.
            Using da As New NpgsqlDataAdapter("SELECT tipo_ubicacion, orden, sucursal_id, cliente_id, nombre, " &
                "rfc, codigo_postal, distancia_recorrida " &
                "FROM log_embarques_ubicaciones WHERE embarque_id=@id ORDER BY tipo_ubicacion DESC, orden", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", embarqueId)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Links one document inside the caller's transaction after checking that it is not in any
    ''' non-cancelled embarque, the current one included. Earlier inserts in the same transaction
    ''' are visible, so a list like {5, 5} passes the first time, throws on the second and rolls
    ''' back the whole registration.
    ''' </summary>
    Private Sub InsertarDocumentoEmbarque(cn As NpgsqlConnection, tx As NpgsqlTransaction, embarqueId As Integer, documentoId As Long)
        Using checkCmd As New NpgsqlCommand("SELECT COUNT(*) FROM log_embarques_documentos ed " &
            "INNER JOIN log_embarques e ON e.id=ed.embarque_id " &
            "WHERE ed.documento_id=@doc AND e.estatus<>'CANCELADO'", cn)
            checkCmd.Transaction = tx
            checkCmd.Parameters.AddWithValue("@doc", documentoId)
            If Convert.ToInt32(checkCmd.ExecuteScalar()) > 0 Then
                Throw New InvalidOperationException("El documento " & documentoId & " ya esta en otro embarque.")
            End If
        End Using

        Using cmd As New NpgsqlCommand("INSERT INTO log_embarques_documentos (embarque_id, documento_id) VALUES (@emb,@doc)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@emb", embarqueId)
            cmd.Parameters.AddWithValue("@doc", documentoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Agrega un documento de venta a un embarque ya registrado (solo PENDIENTE).</summary>
    Public Sub AgregarDocumentoEmbarque(embarqueId As Integer, documentoId As Long, usuarioId As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' The status is checked first inside the transaction; then the new document
                    ' goes through the same duplicate check as at registration.
                    ValidarEmbarquePendiente(cn, tx, embarqueId)
                    InsertarDocumentoEmbarque(cn, tx, embarqueId, documentoId)
                    tx.Commit()
                    RegistrarBitacora("AGREGAR_DOCUMENTO_EMBARQUE", "embarques", embarqueId, "Documento " & documentoId)
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>Quita un documento de venta de un embarque ya registrado (solo PENDIENTE).</summary>
    Public Sub QuitarDocumentoEmbarque(embarqueId As Integer, documentoId As Long, usuarioId As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ValidarEmbarquePendiente(cn, tx, embarqueId)
                    ' Deleting a document that is not linked affects no rows and raises no error,
                    ' and the log entry is still written.
                    Using cmd As New NpgsqlCommand("DELETE FROM log_embarques_documentos WHERE embarque_id=@emb AND documento_id=@doc", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@emb", embarqueId)
                        cmd.Parameters.AddWithValue("@doc", documentoId)
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                    RegistrarBitacora("QUITAR_DOCUMENTO_EMBARQUE", "embarques", embarqueId, "Documento " & documentoId)
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shared guard for adding and removing documents. A missing row makes ExecuteScalar return
    ''' Nothing, which gets its own message, and any status other than "PENDIENTE" is refused by a
    ''' case-sensitive comparison.
    ''' </summary>
    Private Sub ValidarEmbarquePendiente(cn As NpgsqlConnection, tx As NpgsqlTransaction, embarqueId As Integer)
        Using cmd As New NpgsqlCommand("SELECT estatus FROM log_embarques WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", embarqueId)
            Dim est = cmd.ExecuteScalar()
            If est Is Nothing Then Throw New InvalidOperationException("Embarque no encontrado.")
            If est.ToString() <> "PENDIENTE" Then
                Throw New InvalidOperationException("Solo se pueden agregar/quitar documentos mientras el embarque esta PENDIENTE.")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Cambia el estatus de un embarque: PENDIENTE -> EN_RUTA -> ENTREGADO -> RETORNADO.
    ''' Tambien permite CANCELADO desde PENDIENTE/EN_RUTA.
    ''' Un embarque de SOLO IDA cierra en ENTREGADO; solo el de IDA_VUELTA pasa por RETORNADO.
    ''' </summary>
    Public Sub ActualizarEstatusEmbarque(embarqueId As Integer, nuevoEstatus As String, usuarioId As Integer, Optional motivo As String = "")
        ' The new status is checked against the five known values before connecting. The
        ' comparison is case-sensitive, so "en_ruta" is rejected.
        If Not {"PENDIENTE", "EN_RUTA", "ENTREGADO", "RETORNADO", "CANCELADO"}.Contains(nuevoEstatus) Then
            Throw New ArgumentException("Estatus invalido: " & nuevoEstatus)
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim estatusActual As String
                    Dim tipoViaje As String
                    Dim cxpIdEmbarque, ventaIdEmbarque As Long?
                    ' Reads the current status, trip type, linked payable and linked sale document
                    ' in one row; the nullable ids decide the cancellation steps below.
                    Using cmdA As New NpgsqlCommand("SELECT estatus, tipo_viaje, documento_cxp_id, documento_venta_id FROM log_embarques WHERE id=@id", cn)
                        cmdA.Transaction = tx
                        cmdA.Parameters.AddWithValue("@id", embarqueId)
                        Using rA As NpgsqlDataReader = cmdA.ExecuteReader()
                            If Not rA.Read() Then Throw New InvalidOperationException("Embarque no encontrado.")
                            estatusActual = rA.GetString(0)
                            tipoViaje = rA.GetString(1)
                            cxpIdEmbarque = If(rA.IsDBNull(2), CType(Nothing, Long?), rA.GetInt64(2))
                            ventaIdEmbarque = If(rA.IsDBNull(3), CType(Nothing, Long?), rA.GetInt64(3))
                        End Using
                    End Using

                    ' Secuencia lineal de avance. Un viaje SOLO_IDA cierra su servicio al
                    ' entregar; solo el IDA_VUELTA regresa y pasa por el estatus RETORNADO.
                    Dim transicionOk As Boolean =
                        (estatusActual = "PENDIENTE" AndAlso (nuevoEstatus = "EN_RUTA" OrElse nuevoEstatus = "CANCELADO")) OrElse
                        (estatusActual = "EN_RUTA" AndAlso (nuevoEstatus = "ENTREGADO" OrElse nuevoEstatus = "CANCELADO")) OrElse
                        (estatusActual = "ENTREGADO" AndAlso nuevoEstatus = "RETORNADO" AndAlso tipoViaje = "IDA_VUELTA")
                    ' Same-status requests and backward moves fail here. ENTREGADO to RETORNADO on
                    ' a "SOLO_IDA" trip leaves transicionOk False and gets the specific message,
                    ' while EN_RUTA to PENDIENTE gets the generic one.
                    If Not transicionOk Then
                        If nuevoEstatus = "RETORNADO" AndAlso tipoViaje <> "IDA_VUELTA" Then
                            Throw New InvalidOperationException("Este embarque es de SOLO IDA: no tiene retorno que registrar.")
                        End If
                        Throw New InvalidOperationException("No se puede pasar de " & estatusActual & " a " & nuevoEstatus & ".")
                    End If

                    ' Cancelar un embarque revierte gastos y anula la CxP del flete si el
                    ' embarque fue derivado a un tercero. Requiere su propio permiso.
                    If nuevoEstatus = "CANCELADO" Then
                        ' Permission is checked only for cancellation, and only after the
                        ' transition has been accepted.
                        If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "logEmbarqueCancelar") Then
                            Throw New InvalidOperationException("No tienes permiso para cancelar embarques.")
                        End If
                        ' Cancellation is refused while a freight sale document is linked, before
                        ' any expense or payable is touched.
                        If ventaIdEmbarque.HasValue Then
                            Throw New InvalidOperationException("Este embarque ya tiene el flete cobrado con el documento " & ventaIdEmbarque.Value & ". Cancela primero ese documento de venta.")
                        End If
                        ' Revierte los gastos APLICADOS.
                        Dim gastosIds As New List(Of Integer)
                        ' The ids are read into a list, and the reader is closed before
                        ' cancelling, because Npgsql does not run another command on a connection
                        ' while a reader is open.
                        Using cmdGl As New NpgsqlCommand("SELECT id FROM log_embarques_gastos WHERE embarque_id=@id AND estatus='APLICADO'", cn)
                            cmdGl.Transaction = tx
                            cmdGl.Parameters.AddWithValue("@id", embarqueId)
                            Using rGl As NpgsqlDataReader = cmdGl.ExecuteReader()
                                While rGl.Read()
                                    gastosIds.Add(rGl.GetInt32(0))
                                End While
                            End Using
                        End Using
                        ' Each APLICADO expense is cancelled through CancelarGastoEmbarqueInterno
                        ' on the same transaction, with the user's reason passed along.
                        For Each gastoId In gastosIds
                            CancelarGastoEmbarqueInterno(cn, tx, gastoId, usuarioId, motivo)
                        Next
                        ' El flete derivado a tercero deja la CxP anulada.
                        If cxpIdEmbarque.HasValue Then
                            ' The reason is appended to the cancellation note, e.g. "Cancelacion
                            ' de embarque #42. Cliente cancelo".
                            CxPPos.CancelarCargoProveedor(cn, tx, cxpIdEmbarque.Value, usuarioId, "Cancelacion de embarque #" & embarqueId & ". " & motivo)
                        End If
                    End If

                    ' Solo el retorno de un viaje IDA_VUELTA marca la fecha_retorno.
                    Dim sqlUpd = "UPDATE log_embarques SET estatus=@est" &
                        If(nuevoEstatus = "RETORNADO", ", fecha_retorno=NOW()", "") &
                        " WHERE id=@id"
                    ' Only RETORNADO adds fecha_retorno=NOW(); any other status updates the status
                    ' column alone.
                    Using cmdU As New NpgsqlCommand(sqlUpd, cn)
                        cmdU.Transaction = tx
                        cmdU.Parameters.AddWithValue("@est", nuevoEstatus)
                        cmdU.Parameters.AddWithValue("@id", embarqueId)
                        cmdU.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' Logged after the Using blocks, so it is reached only when the commit completed; the
        ' reason is appended when one is given.
        RegistrarBitacora("ACTUALIZAR_ESTATUS_EMBARQUE", "embarques", embarqueId, nuevoEstatus & If(String.IsNullOrWhiteSpace(motivo), "", ". Motivo: " & motivo))
    End Sub

    ''' <summary>Si la unidad ampara sus viajes con Carta Porte (log_vehiculos.aplica_carta_porte).</summary>
    Private Function VehiculoAplicaCartaPorte(cn As NpgsqlConnection, tx As NpgsqlTransaction, vehiculoId As Integer) As Boolean
        ' Callers may pass Nothing as the transaction, as ObtenerEstadoCartaPorteEmbarque does. An
        ' unknown vehicle makes ExecuteScalar return Nothing and the result False, and a NULL flag
        ' becomes false through COALESCE.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(aplica_carta_porte,false) FROM log_vehiculos WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", vehiculoId)
            Dim v = cmd.ExecuteScalar()
            Return v IsNot Nothing AndAlso v IsNot DBNull.Value AndAlso CBool(v)
        End Using
    End Function

    ''' <summary>Lo que le falta a la unidad para el nodo Autotransporte: las mismas reglas que marcan INCOMPLETO en el catalogo de vehiculos.</summary>
    Private Function FaltantesCartaPorteVehiculo(cn As NpgsqlConnection, tx As NpgsqlTransaction, vehiculoId As Integer) As List(Of String)
        Dim falta As New List(Of String)
        ' Text columns are COALESCEd to "" and numbers to 0, so GetString and the conversions see
        ' no DBNull. A value that is blank after trimming, or 0 or less, counts as missing.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(config_vehicular_clave,''), COALESCE(permiso_sct_tipo,''), COALESCE(permiso_sct_numero,''), " &
                                       "COALESCE(aseguradora,''), COALESCE(numero_poliza,''), COALESCE(anio,0), COALESCE(peso_bruto_vehicular,0) FROM log_vehiculos WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", vehiculoId)
            Using rd = cmd.ExecuteReader()
                ' An unknown vehicle returns a single item instead of the field list, so callers
                ' still report a gap.
                If Not rd.Read() Then
                    falta.Add("la unidad no existe")
                    Return falta
                End If
                If rd.GetString(0).Trim() = "" Then falta.Add("configuracion vehicular")
                If rd.GetString(1).Trim() = "" Then falta.Add("tipo de permiso SCT")
                If rd.GetString(2).Trim() = "" Then falta.Add("numero de permiso SCT")
                If rd.GetString(3).Trim() = "" Then falta.Add("aseguradora")
                If rd.GetString(4).Trim() = "" Then falta.Add("numero de poliza")
                ' Year and weight are read through GetValue and Convert, so any numeric column
                ' type is accepted; e.g. anio 0 adds "anio del modelo".
                If Convert.ToInt32(rd.GetValue(5)) <= 0 Then falta.Add("anio del modelo")
                If Convert.ToDecimal(rd.GetValue(6)) <= 0 Then falta.Add("peso bruto vehicular")
            End Using
        End Using
        Return falta
    End Function

    ''' <summary>Lo que le falta al chofer para la FiguraTransporte: RFC valido, licencia y tipo de figura.</summary>
    Private Function FaltantesCartaPorteChofer(cn As NpgsqlConnection, tx As NpgsqlTransaction, choferId As Integer) As List(Of String)
        Dim falta As New List(Of String)
        Using cmd As New NpgsqlCommand("SELECT COALESCE(rfc,''), COALESCE(licencia_numero,''), COALESCE(tipo_figura_clave,'') FROM log_choferes WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", choferId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then
                    falta.Add("el chofer no existe")
                    Return falta
                End If
                ' The driver's RFC uses the same shape test as the locations, so a blank or
                ' 11-character RFC adds "RFC valido". An unknown driver returns one item instead.
                If Not RfcConFormaValida(rd.GetString(0)) Then falta.Add("RFC valido")
                If rd.GetString(1).Trim() = "" Then falta.Add("numero de licencia")
                If rd.GetString(2).Trim() = "" Then falta.Add("tipo de figura")
            End Using
        End Using
        Return falta
    End Function

    ''' <summary>Forma de RFC: 12 (moral) o 13 (fisica) caracteres alfanumericos (Ñ y &amp; cuentan como letra).</summary>
    Public Function RfcConFormaValida(rfc As String) As Boolean
        ' Null becomes "" and outer spaces are dropped, and only length and character kind are
        ' checked. "ABC&12345XY9" (12 characters) passes, "ABC-12345XY9" fails on the hyphen and
        ' "" fails on length; Char.IsLetterOrDigit also accepts other Unicode letters and digits.
        Dim r = If(rfc, "").Trim()
        Return (r.Length = 12 OrElse r.Length = 13) AndAlso r.All(Function(c) Char.IsLetterOrDigit(c) OrElse c = "&"c)
    End Function

    ''' <summary>Tipos de documento de venta con que se cobra el flete de un embarque: los que cargan a la
    ''' cuenta del cliente y no piden documento de referencia. id lleva el codigo, que es lo que se manda al facturar.</summary>
    Public Function ObtenerTiposDocumentoParaFlete() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' id and codigo both carry the type's code as text, and descripcion falls back to the
            ' code when the name is NULL or empty. Results are sorted by process order, then code.
            Using da As New NpgsqlDataAdapter("SELECT codigo::text AS id, codigo::text AS codigo, COALESCE(NULLIF(nombre,''), codigo::text) AS descripcion " &
                "FROM ven_tipos_documento WHERE activo AND genero='VENTA' AND afecta_cxc_cxp AND NOT requiere_documento_referencia " &
                "ORDER BY orden_proceso, codigo", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Articulos de servicio activos (tipo SERVICIO) por codigo o descripcion.</summary>
    Public Function ObtenerArticulosServicio(filtro As String) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' An empty filter matches every active service article. Otherwise the trimmed text is
            ' a case-insensitive substring match on code or description through ILIKE, where % and
            ' _ typed by the user act as wildcards. Sesion.FragmentoFiltroEmpresa appends its
            ' condition on a.empresa_id, and at most 200 rows return.
            Using da As New NpgsqlDataAdapter("SELECT a.id, a.codigo, a.descripcion FROM cat_articulos a " &
                "WHERE a.activo AND a.tipo_producto='SERVICIO' AND (@f = '' OR a.codigo ILIKE '%' || @f || '%' OR a.descripcion ILIKE '%' || @f || '%')" &
                Sesion.FragmentoFiltroEmpresa("a.empresa_id") & " ORDER BY a.descripcion LIMIT 200", cn)
                da.SelectCommand.Parameters.AddWithValue("@f", If(filtro, "").Trim())
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Cobra el flete de un embarque: un documento de venta del tipo elegido al cliente, con un solo
    ''' renglon del articulo de servicio por el importe; el embarque queda ligado a ese documento
    ''' (documento_venta_id) y con su importe_flete. Un embarque cancelado o ya cobrado no se cobra.
    ''' </summary>
    Public Function FacturarFleteEmbarque(embarqueId As Integer, tipoDocumentoCodigo As String, clienteId As Integer,
                                          articuloServicioId As Integer, importe As Decimal, observaciones As String,
                                          usuarioId As Integer) As Long
        ' The amount, document type and client are validated before any database access; the
        ' service article id is not checked here.
        If importe <= 0 Then Throw New InvalidOperationException("Captura el importe del flete.")
        If String.IsNullOrWhiteSpace(tipoDocumentoCodigo) Then Throw New InvalidOperationException("Selecciona el tipo de documento.")
        If clienteId <= 0 Then Throw New InvalidOperationException("Elige el cliente al que se le cobra el flete.")
        Dim sucursalId As Integer, almacenId As Integer, monedaId As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' One query returns the branch, status, linked sale document and that document's
            ' status, plus the lowest-id active warehouse of the branch. That warehouse is used
            ' for the sale line.
            Using cmd As New NpgsqlCommand("SELECT e.sucursal_id, e.estatus, e.documento_venta_id, " &
                "(SELECT d.estatus FROM ven_documentos d WHERE d.id = e.documento_venta_id), " &
                "(SELECT a.id FROM cat_almacenes a WHERE a.sucursal_id = e.sucursal_id AND a.activo ORDER BY a.id LIMIT 1) " &
                "FROM log_embarques e WHERE e.id=@e", cn)
                cmd.Parameters.AddWithValue("@e", embarqueId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("El embarque " & embarqueId & " no existe.")
                    If Convert.ToString(rd.GetValue(1)) = "CANCELADO" Then Throw New InvalidOperationException("El embarque esta cancelado.")
                    ' A linked sale document blocks billing unless its status is CANCELADO; a
                    ' cancelled one allows billing again, and the new document replaces the link.
                    ' If the linked document row is missing, its status reads as "" and billing
                    ' stays blocked.
                    If Not rd.IsDBNull(2) AndAlso Convert.ToString(rd.GetValue(3)) <> "CANCELADO" Then
                        Throw New InvalidOperationException("Este embarque ya tiene el flete cobrado con el documento " & rd.GetValue(2).ToString() & ".")
                    End If
                    If rd.IsDBNull(4) Then Throw New InvalidOperationException("La sucursal del embarque no tiene almacen activo.")
                    sucursalId = rd.GetInt32(0)
                    almacenId = rd.GetInt32(4)
                End Using
            End Using
            ' The default currency is read on this connection with no transaction.
            monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, Nothing)
        End Using
        ' The sale has a single line of quantity 1 priced at the full amount, so an importe of 850
        ' gives one 1 × 850 line of the chosen service article, marked with PrecioOrigen "FLETE".
        Dim linea As New LineaVentaDTO With {.ArticuloId = articuloServicioId, .AlmacenId = almacenId, .Cantidad = 1D,
                                             .PrecioUnitario = importe, .PrecioOrigen = "FLETE"}
        Dim obs = "Flete del embarque " & embarqueId & If(String.IsNullOrWhiteSpace(observaciones), "", ". " & observaciones.Trim())
        ' The sale document is created by DocumentosPos.RegistrarDocumentoVenta with the trimmed
        ' type code and the observation prefixed by the embarque number. The embarque is linked
        ' afterwards on a new connection.
        Dim documentoId = DocumentosPos.RegistrarDocumentoVenta(tipoDocumentoCodigo.Trim(), sucursalId, almacenId, clienteId, usuarioId,
                                                                Nothing, monedaId, New List(Of LineaVentaDTO) From {linea}, Nothing, obs)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' documento_venta_id is what ActualizarEstatusEmbarque checks to refuse cancellation,
            ' and what the check above uses to block a second billing.
            Using cmd As New NpgsqlCommand("UPDATE log_embarques SET documento_venta_id=@d, importe_flete=@i WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                cmd.Parameters.AddWithValue("@i", importe)
                cmd.Parameters.AddWithValue("@e", embarqueId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        RegistrarBitacora("FACTURAR_FLETE", "embarques", embarqueId, "Documento " & documentoId & ", importe " & importe.ToString("N2"))
        Return documentoId
    End Function

    ''' <summary>
    ''' Lo que pide la Carta Porte del embarque, concepto por concepto (Unidad, Operador, Ubicaciones,
    ''' Mercancia) con estado OK, FALTA o NO APLICA y como se arregla. Con las mismas reglas que
    ''' impiden registrar un embarque incompleto.
    ''' </summary>
    Public Function ObtenerEstadoCartaPorteEmbarque(embarqueId As Integer) As DataTable
        Dim dt As New DataTable
        ' The report has three text columns: concept, state and detail.
        dt.Columns.Add("concepto") : dt.Columns.Add("estado") : dt.Columns.Add("detalle")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim vehiculoId As Integer, choferId As Integer
            Using cmd As New NpgsqlCommand("SELECT COALESCE(vehiculo_id,0), COALESCE(chofer_id,0) FROM log_embarques WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", embarqueId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("El embarque " & embarqueId & " no existe.")
                    vehiculoId = rd.GetInt32(0) : choferId = rd.GetInt32(1)
                End Using
            End Using
            ' A NULL vehicle, read as 0, means a third-party trip. Both that case and a vehicle
            ' without the Carta Porte flag yield a single NO APLICA row and no further checks.
            If vehiculoId = 0 OrElse Not VehiculoAplicaCartaPorte(cn, Nothing, vehiculoId) Then
                dt.Rows.Add("Carta Porte", "NO APLICA", If(vehiculoId = 0, "El embarque va con un tercero.", "La unidad no ampara sus viajes con Carta Porte."))
                Return dt
            End If
            ' Each concept becomes one row: OK with an empty detail when nothing is missing,
            ' otherwise FALTA with the items and the hint, e.g. "Falta: aseguradora, numero de
            ' poliza. Capturalo en Vehiculos.".
            Dim agregar = Sub(concepto As String, faltan As List(Of String), comoSeArregla As String)
                              dt.Rows.Add(concepto, If(faltan.Count = 0, "OK", "FALTA"),
                                          If(faltan.Count = 0, "", "Falta: " & String.Join(", ", faltan) & ". " & comoSeArregla))
                          End Sub
            agregar("Unidad", FaltantesCartaPorteVehiculo(cn, Nothing, vehiculoId), "Capturalo en Vehiculos.")
            ' A NULL driver, read as 0, is reported as the missing driver without querying
            ' log_choferes.
            agregar("Operador", If(choferId = 0, New List(Of String) From {"el chofer"}, FaltantesCartaPorteChofer(cn, Nothing, choferId)), "Capturalo en Choferes.")
            Dim ubic As New List(Of String)
            ' Aggregates without GROUP BY return one row, so the Read below has data even with no
            ' locations. array_agg with FILTER yields NULL when nothing matches, and COALESCE
            ' turns that into an empty array.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FILTER (WHERE tipo_ubicacion='ORIGEN'), COUNT(*) FILTER (WHERE tipo_ubicacion<>'ORIGEN'), " &
                "COALESCE(array_agg(COALESCE(rfc,'')) FILTER (WHERE TRIM(COALESCE(codigo_postal,''))=''), '{}'), COALESCE(array_agg(COALESCE(rfc,'')), '{}') " &
                "FROM log_embarques_ubicaciones WHERE embarque_id=@e", cn)
                cmd.Parameters.AddWithValue("@e", embarqueId)
                Using rd = cmd.ExecuteReader()
                    rd.Read()
                    If rd.GetInt64(0) = 0 Then ubic.Add("al menos un Origen")
                    If rd.GetInt64(1) = 0 Then ubic.Add("al menos un Destino")
                    ' Unlike registration, postal-code and RFC gaps are counted separately, so a
                    ' location lacking both adds to both counts. Three locations with one blank
                    ' postal code and two bad RFCs give "1 sin codigo postal" and "2 sin RFC
                    ' valido".
                    Dim sinCp = CType(rd.GetValue(2), String()).Length
                    Dim sinRfc = CType(rd.GetValue(3), String()).Count(Function(r) Not RfcConFormaValida(r))
                    If sinCp > 0 Then ubic.Add(sinCp & " sin codigo postal")
                    If sinRfc > 0 Then ubic.Add(sinRfc & " sin RFC valido")
                End Using
            End Using
            agregar("Ubicaciones", ubic, "Capturalas en el embarque.")
            Dim merc As New List(Of String)
            ' Articles are reached through the documents linked in the database, skipping links
            ' flagged es_flete. It uses the same missing-data rule and ten-code limit as
            ' registration.
            Using cmd As New NpgsqlCommand("SELECT DISTINCT a.codigo FROM log_embarques_documentos ed " &
                "JOIN ven_documentos_detalle dd ON dd.documento_id = ed.documento_id JOIN cat_articulos a ON a.id = dd.articulo_id " &
                "WHERE ed.embarque_id=@e AND NOT COALESCE(ed.es_flete,FALSE) AND (COALESCE(a.clave_prod_serv_sat,'')='' OR COALESCE(a.clave_unidad_sat,'')='' OR COALESCE(a.peso,0) <= 0) " &
                "ORDER BY a.codigo LIMIT 10", cn)
                cmd.Parameters.AddWithValue("@e", embarqueId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        merc.Add(rd.GetString(0))
                    End While
                End Using
            End Using
            ' All missing codes go into one item, e.g. "clave SAT, unidad SAT o peso de A100,
            ' B200", without naming which field each article lacks.
            agregar("Mercancia", If(merc.Count = 0, merc, New List(Of String) From {"clave SAT, unidad SAT o peso de " & String.Join(", ", merc)}), "Capturalo en Articulos.")
        End Using
        Return dt
    End Function

    ''' <summary>Documentos del embarque con su CFDI: estado, UUID, si ya tiene PDF y si la Carta Porte del embarque ya se timbro.</summary>
    Public Function ObtenerDocumentosCartaPorte(embarqueId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Lists each linked document with its folio from FolioDocumento.FragmentoSql, type
            ' name or code, client name or "", CFDI status defaulting to "SIN TIMBRAR", UUID and a
            ' Si/No PDF flag. The carta_porte value depends only on the embarque, so every row
            ' shows "Timbrada" once any TIMBRADA carta exists for it. A document with no matching
            ' type row drops out of the inner join, while a missing client only blanks the name.
            Using da As New NpgsqlDataAdapter("SELECT d.id, " & FolioDocumento.FragmentoSql("d") & " AS folio, COALESCE(t.nombre, t.codigo::text) AS tipo, " &
                "COALESCE(c.nombre,'') AS cliente, COALESCE(d.cfdi_estatus,'SIN TIMBRAR') AS cfdi_estatus, " &
                "CASE WHEN EXISTS (SELECT 1 FROM log_cartas_porte cp WHERE cp.embarque_id=@e AND cp.estatus='TIMBRADA') THEN 'Timbrada' ELSE 'Pendiente' END AS carta_porte, " &
                "CASE WHEN COALESCE(d.cfdi_pdf,'')<>'' THEN 'Si' ELSE 'No' END AS tiene_pdf, COALESCE(d.cfdi_uuid,'') AS cfdi_uuid " &
                "FROM log_embarques_documentos ed JOIN ven_documentos d ON d.id = ed.documento_id " &
                "JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id LEFT JOIN cat_clientes c ON c.id = d.cliente_id " &
                "WHERE ed.embarque_id=@e ORDER BY d.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", embarqueId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module

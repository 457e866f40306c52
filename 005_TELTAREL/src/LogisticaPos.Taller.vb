' Applies workshop orders and maintains two catalogs: external workshops and workshop order
' statuses. AplicarOrdenTaller does all of its work in one transaction. It reads the order header
' and its part lines, creates a parts exit document and one stock exit per line, and may post a
' supplier charge. It then marks the order applied, links each generated document through
' LigarDocumentoOrden and advances the vehicle odometer. ObtenerDocumentosOrdenTaller later reads
' those links back. The catalog functions each open their own connection, validate and normalize
' input, write one row and log the change to Bitacora.
Imports Npgsql

Partial Public Module LogisticaPos

    ''' <summary>Aplica una orden de taller: descuenta refacciones del almacen de refacciones, carga
    ''' el servicio externo a CxP y avanza el odometro del vehiculo. Devuelve el documento de
    ''' salida, o 0 si no llevo refacciones.</summary>
    Public Function AplicarOrdenTaller(ordenId As Integer, usuarioId As Integer) As Long
        ' Every read and write below uses this one transaction, so a failure at any step rolls
        ' back the exit document, the stock exits, the supplier charge and the status change
        ' together, and the exception is rethrown.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim sucursalId As Integer, almacenId As Integer, vehiculoId As Integer
                    Dim estatus As String, descripcion As String
                    Dim kmFinal As Decimal, costoExterno As Decimal
                    Dim proveedorId As Integer?
                    ' The kilometraje read here is the vehicle reading recorded on the order; it
                    ' later moves the vehicle odometer forward. proveedor_id may be NULL.
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id, almacen_refacciones_id, vehiculo_id, estatus, COALESCE(descripcion_servicio,''), kilometraje, costo_servicio_externo, proveedor_id FROM log_ordenes_taller WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                            If Not rd.Read Then Throw New InvalidOperationException("Orden de taller no encontrada.")
                            sucursalId = rd.GetInt32(0) : almacenId = rd.GetInt32(1) : vehiculoId = rd.GetInt32(2)
                            estatus = rd.GetString(3) : descripcion = rd.GetString(4)
                            kmFinal = rd.GetDecimal(5) : costoExterno = rd.GetDecimal(6)
                            ' A NULL supplier is kept as Nothing so the external-cost branch can
                            ' tell "no supplier" apart from a real id.
                            proveedorId = If(rd.IsDBNull(7), CType(Nothing, Integer?), rd.GetInt32(7))
                        End Using
                    End Using
                    ' Only these two status codes block the apply; any other status text on the
                    ' order is accepted as it is.
                    If estatus = "APLICADA" Then Throw New InvalidOperationException("La orden ya estaba aplicada.")
                    If estatus = "CANCELADA" Then Throw New InvalidOperationException("La orden esta cancelada.")
                    ' The permission check is needed only when there is an external cost, and it
                    ' runs before anything is written.
                    If costoExterno > 0 AndAlso Not Sesion.UsuarioTienePermiso(cn, usuarioId, "logTallerServicioExterno") Then
                        Throw New InvalidOperationException("No tienes permiso para aplicar una orden con servicio externo (genera CxP).")
                    End If

                    ' The detail lines are read in renglon order. They drive the stock exits and
                    ' the count written to the log.
                    Dim refacciones As New List(Of (ArticuloId As Integer, Codigo As String, Cantidad As Decimal))
                    Using cmd As New NpgsqlCommand("SELECT articulo_id, codigo_articulo, cantidad FROM log_ordenes_taller_detalle WHERE orden_id=@id ORDER BY renglon", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                            While rd.Read
                                refacciones.Add((rd.GetInt32(0), rd.GetString(1), rd.GetDecimal(2)))
                            End While
                        End Using
                    End Using

                    Dim docSalidaId As Long = 0
                    ' With no part lines, no exit document is created, docSalidaId stays 0 and the
                    ' function returns 0 even if a supplier charge is posted.
                    If refacciones.Count > 0 Then
                        ' The same code "LS0201" names the document type here and the movement
                        ' type passed to RegistrarSalida. The type must pass
                        ' ValidarEfectoInventario before a folio is used.
                        Dim tipoSalida = MotorDocumentosPos.ObtenerTipoDocumento(cn, "LS0201", tx)
                        MotorDocumentosPos.ValidarEfectoInventario(tipoSalida)
                        ' The folio is numbered per branch, document type and warehouse. Item1 is
                        ' written as the series and Item2 as the folio number.
                        Dim folio = DocumentosPos.ObtenerSiguienteFolioPorAlmacen(cn, tx, sucursalId, tipoSalida.Id, almacenId)
                        Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                        ' The exit document is born already LIQUIDADO. Its observations read, for
                        ' order 15 with description "Cambio de balatas", "Orden de taller #15
                        ' Cambio de balatas".
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, almacen_id, folio, serie, usuario_id, moneda_id, estatus, observaciones) " &
                                  "VALUES (@tipo, @suc, @alm, @folio, @serie, @usr, @mon, 'LIQUIDADO', @obs)", cn)
                            cmd.Transaction = tx
                            cmd.Parameters.AddWithValue("@tipo", tipoSalida.Id)
                            cmd.Parameters.AddWithValue("@suc", sucursalId)
                            cmd.Parameters.AddWithValue("@alm", almacenId)
                            cmd.Parameters.AddWithValue("@folio", folio.Item2)
                            cmd.Parameters.AddWithValue("@serie", folio.Item1)
                            cmd.Parameters.AddWithValue("@usr", usuarioId)
                            cmd.Parameters.AddWithValue("@mon", monedaId)
                            cmd.Parameters.AddWithValue("@obs", "Orden de taller #" & ordenId & " " & descripcion)
                            cmd.ExecuteNonQuery()
                            ' The new document id is passed to each stock exit as its reference
                            ' and is later stored on the order.
                            docSalidaId = CompatibilidadPg.LastInsertedId(cmd)
                        End Using
                        ' Each part line becomes one stock exit from the order's parts warehouse.
                        ' If any exit throws, the whole transaction is rolled back.
                        For Each r In refacciones
                            InventarioPos.RegistrarSalida(cn, tx, r.ArticuloId, almacenId, r.Cantidad, "LS0201", docSalidaId, Nothing,
                                            "Orden de taller #" & ordenId & " " & r.Codigo, usuarioId, Nothing, Nothing, False, Nothing, False)
                        Next
                    End If

                    Dim docCxpId As Long = 0
                    ' A missing supplier is only detected after the stock exits are registered.
                    ' The throw still undoes them through the rollback.
                    If costoExterno > 0 Then
                        If proveedorId Is Nothing Then
                            Throw New InvalidOperationException("La orden tiene costo de servicio externo pero no tiene proveedor.")
                        End If
                        ' With an empty description the concept becomes "Orden de taller #15 -
                        ' servicio externo".
                        Dim concepto = "Orden de taller #" & ordenId & " - " & If(descripcion = "", "servicio externo", descripcion)
                        docCxpId = CxPPos.RegistrarCargoProveedor(cn, tx, proveedorId.Value, sucursalId, usuarioId,
                                      costoExterno,
                                      concepto,
                                      Nothing, Nothing, Nothing)
                    End If

                    ' A document id of 0 is stored as NULL, so an order without parts has no
                    ' documento_salida_id and one without external cost has no documento_cxp_id.
                    Using cmd As New NpgsqlCommand("UPDATE log_ordenes_taller SET estatus='APLICADA', fecha_aplicacion=NOW(), documento_salida_id=@doc, documento_cxp_id=@cxp WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@doc", If(docSalidaId > 0, CType(docSalidaId, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@cxp", If(docCxpId > 0, CType(docCxpId, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@id", ordenId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' El historial de documentos: cada documento que la
                    ' orden fue generando, con su rol y el estatus en que se genero.
                    If docSalidaId > 0 Then LigarDocumentoOrden(cn, tx, ordenId, docSalidaId, "SALIDA_REFACCIONES", estatus, usuarioId)
                    ' Both links record estatus as it was read at the start, so the snapshot is
                    ' the order's status just before this call set it to APLICADA.
                    If docCxpId > 0 Then LigarDocumentoOrden(cn, tx, ordenId, docCxpId, "CXP_SERVICIO_EXTERNO", estatus, usuarioId)

                    ' El odometro avanza con el kilometraje de la reparacion.
                    Using cmd As New NpgsqlCommand("UPDATE log_vehiculos SET kilometraje_actual=@km WHERE id=@veh AND @km > kilometraje_actual", cn)
                        ' The odometer only moves forward. With kilometraje_actual 120000 and an
                        ' order reading of 118500 the WHERE matches no row and nothing changes.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@km", kmFinal)
                        cmd.Parameters.AddWithValue("@veh", vehiculoId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The log entry is written after the commit. For three parts and charge 812 it
                    ' reads "3 refaccion(es) consumidas, CxP 812".
                    tx.Commit()
                    Bitacora.RegistrarBitacora("APLICAR_ORDEN_TALLER", "ordenes_taller", ordenId,
                                      refacciones.Count & " refaccion(es) consumidas" & If(docCxpId > 0, ", CxP " & docCxpId, ""))
                    Return docSalidaId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Liga un documento a la orden, con su rol y el estatus en que se genero. El
    ''' estatus al generarlo nunca se sobrescribe: es la foto.</summary>
    Private Sub LigarDocumentoOrden(cn As NpgsqlConnection, tx As NpgsqlTransaction, ordenId As Integer,
                                    documentoId As Long, rol As String, estatusAlGenerar As String, usuarioId As Integer)
        ' ON CONFLICT DO NOTHING skips a link row that conflicts with a table constraint without
        ' raising. An existing link and its estatus_al_generar snapshot are therefore kept, not
        ' replaced.
        Using cmd As New NpgsqlCommand("INSERT INTO log_ordenes_taller_documentos (orden_id, documento_id, rol, estatus_al_generar, usuario_id) " &
                  "VALUES (@o,@d,@r,@e,@u) ON CONFLICT DO NOTHING", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@o", ordenId)
            cmd.Parameters.AddWithValue("@d", documentoId)
            cmd.Parameters.AddWithValue("@r", rol)
            ' A blank status is stored as NULL and a user id of 0 or less is stored as NULL.
            cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(estatusAlGenerar), CType(DBNull.Value, Object), CType(estatusAlGenerar, Object)))
            cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Los documentos (salida, CxP, lo que se agregue) que la orden fue generando,
    ''' con su rol y el estatus en que se genero.</summary>
    Public Function ObtenerDocumentosOrdenTaller(ordenId As Integer) As DataTable
        ' The links are read on a separate connection in link-id order. The inner joins drop any
        ' link whose document or document type row is not found, and the LEFT JOIN gives an empty
        ' supplier name when the document has none.
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT od.documento_id, od.rol, COALESCE(od.estatus_al_generar,'') estatus_al_generar,
td.nombre tipo, d.folio, d.fecha, d.total, d.estatus,
COALESCE(p.nombre,'') proveedor, od.created_at
FROM log_ordenes_taller_documentos od
INNER JOIN ven_documentos d ON d.id=od.documento_id
INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id
LEFT JOIN cat_proveedores p ON p.id=d.proveedor_id
WHERE od.orden_id=@id ORDER BY od.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", ordenId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#Region "Talleres externos"

    ''' <summary>
    ''' The query is built by appending AND clauses after WHERE 1=1, starting with the active
    ''' company's filter fragment, so each optional filter can be added independently.
    ''' </summary>
    Public Function ObtenerTalleresExternos(Optional filtro As String = "", Optional soloActivos As Boolean = True,
                                            Optional soloCarretera As Boolean = False) As DataTable
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A workshop without a supplier shows the explanatory label and proveedor_id 0.
            ' Callers can use that 0 to tell it cannot generate a supplier charge.
            Dim sql As String = "SELECT t.id, t.codigo, t.nombre, COALESCE(p.nombre,'(sin proveedor: no puede generar CxP)') proveedor,
COALESCE(t.telefono,'') telefono, COALESCE(t.contacto,'') contacto, COALESCE(t.ciudad,'') ciudad, COALESCE(t.estado,'') estado,
COALESCE(t.carretera_km,'') carretera_km, COALESCE(t.especialidad,'') especialidad,
CASE WHEN t.atiende_en_carretera=true THEN 'Si' ELSE 'No' END atiende_en_carretera, COALESCE(t.horario,'') horario,
COALESCE(t.direccion,'') direccion, COALESCE(t.observaciones,'') observaciones,
COALESCE(t.proveedor_id,0) proveedor_id, CASE WHEN t.activo=true THEN 'Si' ELSE 'No' END activo
FROM log_talleres_externos t
LEFT JOIN cat_proveedores p ON p.id=t.proveedor_id
WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("t.empresa_id", False)
            If soloActivos Then sql &= " AND t.activo=true"
            If soloCarretera Then sql &= " AND t.atiende_en_carretera=true"
            If Not String.IsNullOrWhiteSpace(filtro) Then
                ' Only the name is compared accent-insensitively and with ILIKE. The other columns
                ' use plain LIKE against the same pattern, so "monterrey" becomes "%monterrey%".
                sql &= " AND (t.codigo LIKE @f OR sin_acentos(t.nombre::text) ILIKE sin_acentos(@f) OR COALESCE(t.ciudad,'') LIKE @f OR COALESCE(t.estado,'') LIKE @f OR COALESCE(t.carretera_km,'') LIKE @f OR COALESCE(t.especialidad,'') LIKE @f)"
            End If
            sql &= " ORDER BY t.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' The parameter is added under the same condition that appended the clause; the
                ' two checks must stay in step or the command will reference a missing @f.
                If Not String.IsNullOrWhiteSpace(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function GuardarTallerExterno(id As Integer, codigo As String, nombre As String,
                                         proveedorId As Integer?, telefono As String, contacto As String,
                                         direccion As String, ciudad As String, estado As String,
                                         carreteraKm As String, especialidad As String,
                                         atiendeEnCarretera As Boolean, horario As String,
                                         observaciones As String, activo As Boolean) As Integer
        ' The code is trimmed and upper-cased before validation, so "  tx-01 " is saved as "TX-01"
        ' and a null or blank code is rejected.
        codigo = If(codigo, "").Trim().ToUpperInvariant()
        If codigo = "" Then Throw New InvalidOperationException("Captura el codigo del taller.")
        If String.IsNullOrWhiteSpace(nombre) Then Throw New InvalidOperationException("Captura el nombre del taller.")

        ' An id of 0 means insert. Any other id updates that row.
        Dim esNuevo As Boolean = (id = 0)
        Dim sql As String = If(esNuevo,
            "INSERT INTO log_talleres_externos (empresa_id,codigo,nombre,proveedor_id,telefono,contacto,direccion,ciudad,estado,carretera_km,especialidad,atiende_en_carretera,horario,observaciones,activo) VALUES (@e,@c,@n,@prov,@tel,@con,@dir,@ciu,@est,@km,@esp,@carr,@hor,@obs,@act)",
            "UPDATE log_talleres_externos SET codigo=@c::citext,nombre=@n,proveedor_id=@prov,telefono=@tel,contacto=@con,direccion=@dir,ciudad=@ciu,estado=@est,carretera_km=@km,especialidad=@esp,atiende_en_carretera=@carr,horario=@hor,observaciones=@obs,activo=@act,updated_at=NOW() WHERE id=@id")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                ' The company is set only on insert from the active session; an update never
                ' changes empresa_id.
                If esNuevo Then cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId) Else cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@c", codigo)
                cmd.Parameters.AddWithValue("@n", nombre.Trim())
                ' A supplier id that is missing, zero or negative is stored as NULL.
                cmd.Parameters.AddWithValue("@prov", If(proveedorId.HasValue AndAlso proveedorId.Value > 0, CType(proveedorId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@tel", TextoONullLocal(telefono))
                cmd.Parameters.AddWithValue("@con", TextoONullLocal(contacto))
                cmd.Parameters.AddWithValue("@dir", TextoONullLocal(direccion))
                cmd.Parameters.AddWithValue("@ciu", TextoONullLocal(ciudad))
                cmd.Parameters.AddWithValue("@est", TextoONullLocal(estado))
                cmd.Parameters.AddWithValue("@km", TextoONullLocal(carreteraKm))
                cmd.Parameters.AddWithValue("@esp", TextoONullLocal(especialidad))
                cmd.Parameters.AddWithValue("@carr", atiendeEnCarretera)
                cmd.Parameters.AddWithValue("@hor", TextoONullLocal(horario))
                cmd.Parameters.AddWithValue("@obs", TextoONullLocal(observaciones))
                cmd.Parameters.AddWithValue("@act", activo)
                cmd.ExecuteNonQuery()

                ' On insert the new id comes from the command just executed; on update the given
                ' id is returned unchanged.
                Dim nid As Integer = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(cmd)), id)
                Bitacora.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "talleres_externos", nid, codigo & " - " & nombre)
                Return nid
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Blank or whitespace text becomes NULL. Anything else is trimmed, so "  Saltillo " is stored
    ''' as "Saltillo".
    ''' </summary>
    Private Function TextoONullLocal(valor As String) As Object
        If String.IsNullOrWhiteSpace(valor) Then Return DBNull.Value
        Return valor.Trim()
    End Function

#End Region

#Region "Catalogo de estatus de orden de taller"

    ''' <summary>
    ''' The self-join resolves each status's precedent name. A status without a precedent shows 0
    ''' and "(cualquiera)". Rows are sorted by orden, then id.
    ''' </summary>
    Public Function ObtenerEstatusOrdenTaller(Optional soloActivos As Boolean = True) As DataTable
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT e.id, e.codigo, e.nombre, e.orden, COALESCE(e.estatus_precedente_id,0) estatus_precedente_id,
COALESCE(p.nombre,'(cualquiera)') precedente, CASE WHEN e.es_sistema=true THEN 'Si' ELSE 'No' END es_sistema, CASE WHEN e.es_final=true THEN 'Si' ELSE 'No' END es_final, CASE WHEN e.activo=true THEN 'Si' ELSE 'No' END activo
FROM log_estatus_orden_taller e
LEFT JOIN log_estatus_orden_taller p ON p.id=e.estatus_precedente_id" &
                                              If(soloActivos, " WHERE e.activo=true", "") & " ORDER BY e.orden, e.id", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function GuardarEstatusOrdenTaller(id As Integer, codigo As String, nombre As String, orden As Integer,
                                              estatusPrecedenteId As Integer?, activo As Boolean) As Integer
        ' Codes are normalized before any check, so " en proceso " becomes "EN_PROCESO".
        codigo = If(codigo, "").Trim().ToUpperInvariant().Replace(" ", "_")
        If codigo = "" Then Throw New InvalidOperationException("Captura el codigo del estado.")
        If String.IsNullOrWhiteSpace(nombre) Then Throw New InvalidOperationException("Captura el nombre del estado.")
        ' The self-precedent check applies only to existing rows, because a new row has no id yet.
        If estatusPrecedenteId.HasValue AndAlso estatusPrecedenteId.Value = id AndAlso id > 0 Then
            Throw New InvalidOperationException("Un estado no puede ser precedente de si mismo.")
        End If

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim esSistema As Boolean = False
            ' For an existing status, a system status must keep its stored code and stay active.
            ' Its name, order and precedent can still change. A missing id throws before anything
            ' is written.
            If id > 0 Then
                Using cmd As New NpgsqlCommand("SELECT es_sistema, codigo FROM log_estatus_orden_taller WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                        If Not rd.Read Then Throw New InvalidOperationException("Estado no encontrado.")
                        esSistema = Convert.ToBoolean(rd.GetValue(0))
                        If esSistema AndAlso rd.GetString(1) <> codigo Then
                            Throw New InvalidOperationException("'" & rd.GetString(1) & "' es un estado de sistema: el motor lo referencia por su codigo, asi que el codigo no se puede cambiar. El nombre si.")
                        End If
                    End Using
                End Using
                If esSistema AndAlso Not activo Then
                    Throw New InvalidOperationException("Un estado de sistema no se puede desactivar: el motor lo necesita. Si no lo usas, dejalo al final del orden.")
                End If
            End If
            ' Dos estados no se pueden esperar mutuamente: quedarian atorados los dos.
            If estatusPrecedenteId.HasValue AndAlso estatusPrecedenteId.Value > 0 AndAlso id > 0 Then
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM log_estatus_orden_taller WHERE id=@prec AND estatus_precedente_id=@id", cn)
                    cmd.Parameters.AddWithValue("@prec", estatusPrecedenteId.Value) : cmd.Parameters.AddWithValue("@id", id)
                    If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                        Throw New InvalidOperationException("Esos dos estados quedarian esperandose entre si (cada uno precedente del otro) y ninguno se podria alcanzar.")
                    End If
                End Using
            End If

            Dim esNuevo As Boolean = (id = 0)
            ' New statuses are always created with es_sistema and es_final false, and the update
            ' never touches those two flags, so neither can be set through this function.
            Dim sql As String = If(esNuevo,
                "INSERT INTO log_estatus_orden_taller (codigo,nombre,orden,estatus_precedente_id,es_sistema,es_final,activo) VALUES (@c,@n,@o,@p,false,false,@a)",
                "UPDATE log_estatus_orden_taller SET codigo=@c::citext, nombre=@n, orden=@o, estatus_precedente_id=@p, activo=@a, updated_at=NOW() WHERE id=@id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@c", codigo)
                cmd.Parameters.AddWithValue("@n", nombre.Trim())
                cmd.Parameters.AddWithValue("@o", orden)
                ' A precedent of 0, a negative value or none is stored as NULL.
                cmd.Parameters.AddWithValue("@p", If(estatusPrecedenteId.HasValue AndAlso estatusPrecedenteId.Value > 0, CType(estatusPrecedenteId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@a", activo)
                If Not esNuevo Then cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()

                Dim nid As Integer = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(cmd)), id)
                Bitacora.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "estatus_orden_taller", nid, codigo & " - " & nombre)
                Return nid
            End Using
        End Using
    End Function

    ''' <summary>
    ''' System statuses cannot be removed. A status still used by orders is only deactivated.
    ''' Otherwise references to it are cleared and the row is deleted. These steps run on one
    ''' connection without a transaction.
    ''' </summary>
    Public Sub EliminarEstatusOrdenTaller(id As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim codigo As String, esSistema As Boolean
            Using cmd As New NpgsqlCommand("SELECT codigo, es_sistema FROM log_estatus_orden_taller WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    If Not rd.Read Then Throw New InvalidOperationException("Estado no encontrado.")
                    codigo = rd.GetString(0) : esSistema = Convert.ToBoolean(rd.GetValue(1))
                End Using
            End Using
            ' The system flag is checked before any usage count or write.
            If esSistema Then Throw New InvalidOperationException("'" & codigo & "' es un estado de sistema y el motor lo necesita: no se puede eliminar.")

            Dim usadas As Integer
            ' Usage is counted by matching the orders' estatus text against this status code, not
            ' by id.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM log_ordenes_taller WHERE estatus=@c", cn)
                cmd.Parameters.AddWithValue("@c", codigo)
                usadas = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            If usadas > 0 Then
                ' Lo usan ordenes: no se borra, se desactiva para ocultarlo.
                Using cmd As New NpgsqlCommand("UPDATE log_estatus_orden_taller SET activo=false, updated_at=NOW() WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
                End Using
                ' The log entry records how many orders used the status to explain why it was
                ' deactivated instead of deleted.
                Bitacora.RegistrarBitacora("DESACTIVAR", "estatus_orden_taller", id, codigo & " (usado por " & usadas & " orden(es), se desactivo en vez de borrarse)")
                Exit Sub
            End If

            ' Other statuses that named this one as precedent are reset to NULL first, so after
            ' the delete they show "(cualquiera)" instead of pointing to a missing id.
            Using cmd As New NpgsqlCommand("UPDATE log_estatus_orden_taller SET estatus_precedente_id=NULL WHERE estatus_precedente_id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("DELETE FROM log_estatus_orden_taller WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
            End Using
            ' The code read at the start is logged, because the row no longer exists at this
            ' point.
            Bitacora.RegistrarBitacora("ELIMINAR", "estatus_orden_taller", id, codigo)
        End Using
    End Sub

#End Region

End Module

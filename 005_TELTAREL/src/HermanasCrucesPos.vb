' Mirrors documents between sister companies of one installation by seeding rows into the other
' company's `sis_hermanas_bandeja` tray, where that company confirms them. Contraparte finds the
' other company's document for one of ours. AlCorregirCostos, AlDevolver and AlAbonar build the
' lines and the total, then hand them to Dejar, which either writes the tray row directly or, for
' a sister with its own server, also queues a push. A thread-local flag, set for a scope through
' Suprimir, makes all three hooks return without doing anything. RevisarRemotas runs outside any
' caller transaction and replays returns from remote sisters that have no tray entry yet.
Imports System.Text.Json
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Cruces entre empresas hermanas. Las devoluciones, los abonos (cobro/pago) y las compras corregidas
''' viajan a la bandeja de la otra empresa, que es quien los confirma.
''' </summary>
Public Module HermanasCrucesPos

    ' Clases que cruzan la frontera.
    Public Const ClaseDevolucionVenta As String = "DEVOLUCION_VENTA"
    Public Const ClaseDevolucionCompra As String = "DEVOLUCION_COMPRA"
    Public Const ClaseCobro As String = "COBRO"
    Public Const ClasePago As String = "PAGO"
    ''' <summary>
    ''' Written only by AlCorregirCostos, and always with actualizar True, so a later correction
    ''' overwrites the earlier tray row and sets it back to pending confirmation.
    ''' </summary>
    Public Const ClaseCompraCorregida As String = "COMPRA_CORREGIDA"

    ''' <summary>Supresion por ambito (hilo): mientras este activo no se generan los comprobantes automaticos.</summary>
    <ThreadStatic>
    Private _suprimido As Boolean

    ''' <summary>
    ''' Intended for a Using block. While the returned object is alive, the three hooks skip their
    ''' automatic seeding on the calling thread only.
    ''' </summary>
    Public Function Suprimir() As IDisposable
        Return New Supresion()
    End Function

    ''' <summary>
    ''' Supports nesting. Each instance remembers the flag as it found it, so disposing an inner
    ''' scope leaves an outer one still suppressing.
    ''' </summary>
    Private Class Supresion
        Implements IDisposable
        Private ReadOnly _antes As Boolean
        Public Sub New()
            ' The prior value must be captured before the flag is set, or disposing a nested scope
            ' would clear suppression for the outer scope too.
            _antes = _suprimido
            _suprimido = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Restores the saved value rather than False, for the same nesting reason.
            _suprimido = _antes
        End Sub
    End Class

    ' =========================================================================
    ' Resolver la contraparte entre sitios/instalaciones
    ' =========================================================================

    Private Function EsquemaValido(e As String) As Boolean
        ' Accepts only a lowercase letter or underscore followed by up to 62 lowercase letters,
        ' digits or underscores. That gives at most 63 characters, the PostgreSQL identifier
        ' limit. Null or empty input fails.
        Return Not String.IsNullOrEmpty(e) AndAlso
               System.Text.RegularExpressions.Regex.IsMatch(e, "^[a-z_][a-z0-9_]{0,62}$")
    End Function

    Private Function Q(esquema As String) As String
        ' The name is wrapped in double quotes so it can be spliced into SQL as a schema
        ' identifier. Callers validate it beforehand with EsquemaValido.
        Return """" & esquema & """"
    End Function

    Private Function HayInstalacionConHermanas(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Boolean
        ' to_regclass yields NULL for a missing relation, so this is False on a single-company
        ' install that lacks the global registry or the link table. In that case every lookup here
        ' stops early.
        Using cmd As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL AND to_regclass('sis_enlaces_empresa') IS NOT NULL", cn, tx)
            Return Convert.ToBoolean(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function EsHermanaActiva(cn As NpgsqlConnection, tx As NpgsqlTransaction, esquema As String) As Boolean
        If Not EsquemaValido(esquema) Then Return False
        ' A sister counts only if it is registered and active, is not the schema this connection
        ' is working in, and already has its own tray table. @e is passed twice, once as a value
        ' and once inside the qualified table name for @t.
        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM global.sis_instalacion_empresas WHERE esquema=@e AND activo) AND @e <> current_schema()
   AND to_regclass(@t) IS NOT NULL", cn, tx)
            cmd.Parameters.AddWithValue("@e", esquema)
            cmd.Parameters.AddWithValue("@t", esquema & ".sis_hermanas_bandeja")
            Return Convert.ToBoolean(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Resuelve, desde el documento propio, cual es el comprobante de la otra empresa con el que se cruza
    ''' el abono.
    ''' </summary>
    ''' <returns>(esquema de la otra empresa, su id de documento, si esta por confirmar). Nothing = no hay
    ''' con quien: instalacion individual, sin sitio maestro, o ninguna hermana la tiene.</returns>
    Public Function Contraparte(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As (Esquema As String, DocumentoId As Long, PorConfirmar As Boolean)?
        ' Without the registry and link tables there can be no counterpart, so the result is
        ' Nothing.
        If Not HayInstalacionConHermanas(cn, tx) Then Return Nothing

        ' La otra empresa crea el suyo desde la bandeja: ahi ya nacio cruzado.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(enlace_origen_esquema,''), enlace_origen_documento_id FROM ven_documentos WHERE id=@d", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId)
            Using dr = cmd.ExecuteReader()
                ' First case: our document was created from the other company's tray. Its origin
                ' schema and origin id point straight at the counterpart, which is already
                ' confirmed.
                If dr.Read() AndAlso dr.GetString(0) <> "" AndAlso Not dr.IsDBNull(1) Then
                    Dim de = dr.GetString(0), dd = dr.GetInt64(1)
                    ' The reader must be closed here because EsHermanaActiva runs another command
                    ' on the same connection, and Npgsql allows only one open reader per
                    ' connection.
                    dr.Close()
                    ' The cast to a nullable tuple gives both branches of If a common type. If the
                    ' origin schema is no longer an active sister, the answer is Nothing and the
                    ' link search below is not tried.
                    Return If(EsHermanaActiva(cn, tx, de), CType((de, dd, False), (String, Long, Boolean)?), Nothing)
                End If
            End Using
        End Using

        ' Buscarla en los enlaces empresa→empresa (sitios remotos y mismo servidor): dejada ya ligada a su
        ' documento, o pendiente por confirmar.
        Dim cand As New List(Of (De As String, Det As Long?, Bande As Long?))
        ' Second case: only links in state GENERADO with a destination schema are considered. They
        ' are ordered by id, so the oldest link wins when several point elsewhere.
        Using cmd As New NpgsqlCommand("SELECT en.esquema_destino, e.documento_destino_id, e.bandeja_destino_id
  FROM sis_enlaces_pendientes e JOIN sis_enlaces_empresa en ON en.id = e.enlace_id
 WHERE e.documento_origen_id=@d AND e.estado='GENERADO' AND COALESCE(en.esquema_destino,'') <> ''
 ORDER BY e.id", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    cand.Add((dr.GetString(0),
                              If(dr.IsDBNull(1), CType(Nothing, Long?), dr.GetInt64(1)),
                              If(dr.IsDBNull(2), CType(Nothing, Long?), dr.GetInt64(2))))
                End While
            End Using
        End Using
        ' A candidate with a destination document is returned at once. Otherwise its tray row in
        ' the sister schema is consulted.
        For Each c In cand
            If Not EsHermanaActiva(cn, tx, c.De) Then Continue For
            If c.Det.HasValue Then Return (c.De, c.Det.Value, False)
            If c.Bande.HasValue Then
                Using cmd As New NpgsqlCommand("SELECT estado, documento_generado_id, clase FROM " & Q(c.De) & ".sis_hermanas_bandeja WHERE id=@b", cn, tx)
                    cmd.Parameters.AddWithValue("@b", c.Bande.Value)
                    Using dr = cmd.ExecuteReader()
                        ' Only rows of class COMPRA_POR_RECIBIR count. CONFIRMADO with a generated
                        ' document gives that id, and POR_CONFIRMAR gives id 0 with PorConfirmar
                        ' True. Any other state falls through to the next candidate.
                        If dr.Read() AndAlso dr.GetString(2) = "COMPRA_POR_RECIBIR" Then
                            If dr.GetString(0) = "CONFIRMADO" AndAlso Not dr.IsDBNull(1) Then Return (c.De, dr.GetInt64(1), False)
                            If dr.GetString(0) = "POR_CONFIRMAR" Then Return (c.De, 0L, True)
                        End If
                    End Using
                End Using
            End If
        Next

        ' Reached when no candidate resolves. Callers treat this as "no sister involved" and skip
        ' seeding.
        Return Nothing
    End Function

    ' =========================================================================
    ' Sembrar la bandeja de la contraparte
    ' =========================================================================

    Private Function DatosDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As (Folio As String, Tipo As String, Total As Decimal)
        ' ABS makes the total positive, so a return with total −250.00 is reported as 250.00. The
        ' tray always receives a magnitude.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(d.serie,''), d.folio, td.nombre, ABS(d.total) FROM ven_documentos d JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@d", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId)
            Using dr = cmd.ExecuteReader()
                ' Throws if the document is missing, which aborts the caller's transaction instead
                ' of seeding a tray row without a folio.
                If Not dr.Read() Then Throw New InvalidOperationException("El documento " & documentoId & " no existe.")
                Return (FolioDocumento.Formatear(dr.GetString(0), dr.GetInt64(1)), dr.GetString(2), dr.GetDecimal(3))
            End Using
        End Using
    End Function

    ''' <summary>Nombre legible de la empresa: la propia sin esquema, o la de ese esquema.</summary>
    Private Function NombreEmpresa(cn As NpgsqlConnection, tx As NpgsqlTransaction, Optional esquema As String = Nothing) As String
        ' With no schema given, the unqualified table resolves in the current schema. The company
        ' name is the one with the lowest id.
        Dim t As String = If(esquema Is Nothing, "tes_empresas", Q(esquema) & ".tes_empresas")
        ' If the company table holds no rows, the schema name itself is used as the display name.
        Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT nombre FROM " & t & " ORDER BY id LIMIT 1), current_schema())", cn, tx)
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Renglones vigentes del documento de la otra empresa, para referenciar la devolucion.</summary>
    Private Function RenglonesAlla(cn As NpgsqlConnection, tx As NpgsqlTransaction, esquema As String, documentoId As Long) _
            As List(Of (DetalleId As Long, ArticuloId As Integer, Codigo As String, UnidadId As Integer?, Precio As Decimal, Vigente As Decimal))
        Dim r As New List(Of (DetalleId As Long, ArticuloId As Integer, Codigo As String, UnidadId As Integer?, Precio As Decimal, Vigente As Decimal))
        ' The remaining quantity is quantity minus what was already returned. A line of 10 with 3
        ' returned yields 7. Codes are upper-cased to match the upper-cased codes read from our
        ' return in AlDevolver.
        Using cmd As New NpgsqlCommand("SELECT dd.id, dd.articulo_id, UPPER(dd.codigo_articulo::text), dd.unidad_id, dd.precio_unitario,
       dd.cantidad - COALESCE(dd.cantidad_devuelta,0)
  FROM " & Q(esquema) & ".ven_documentos_detalle dd WHERE dd.documento_id=@d ORDER BY dd.renglon", cn, tx)
            cmd.Parameters.AddWithValue("@d", documentoId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    r.Add((dr.GetInt64(0), dr.GetInt32(1), dr.GetString(2),
                           If(dr.IsDBNull(3), CType(Nothing, Integer?), dr.GetInt32(3)),
                           dr.GetDecimal(4), dr.GetDecimal(5)))
                End While
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Deja el cruce en la bandeja de la contraparte: por red si tiene servidor propio, directo si
    ''' comparte el servidor.</summary>
    Private Sub Dejar(cn As NpgsqlConnection, tx As NpgsqlTransaction, esquema As String,
                      clase As String, origenDocumentoId As Long, referenciaAlla As Long,
                      renglones As List(Of BandejaRenglonDTO), total As Decimal,
                      Optional actualizar As Boolean = False)
        ' Read first, so a missing origin document fails before anything is written.
        Dim o = DatosDocumento(cn, tx, origenDocumentoId)

        ' Cliente, proveedor, sucursal y almacen del documento de la otra empresa.
        Dim cliAlla As Integer? = Nothing, provAlla As Integer? = Nothing
        Dim sucAlla As Integer? = Nothing, almAlla As Integer? = Nothing
        ' Customer, supplier, branch and warehouse come from the other company's referenced
        ' document, so the tray row carries that company's own ids, not ours.
        Using cmd As New NpgsqlCommand("SELECT cliente_id, proveedor_id, sucursal_id, almacen_id FROM " & Q(esquema) & ".ven_documentos WHERE id=@r", cn, tx)
            cmd.Parameters.AddWithValue("@r", referenciaAlla)
            Using dr = cmd.ExecuteReader()
                ' If the referenced document was deleted there, nothing is seeded and the whole
                ' caller transaction fails.
                If Not dr.Read() Then Throw New InvalidOperationException("El documento de la otra empresa ya no existe.")
                If Not dr.IsDBNull(0) Then cliAlla = dr.GetInt32(0)
                If Not dr.IsDBNull(1) Then provAlla = dr.GetInt32(1)
                If Not dr.IsDBNull(2) Then sucAlla = dr.GetInt32(2)
                If Not dr.IsDBNull(3) Then almAlla = dr.GetInt32(3)
            End Using
        End Using

        ' Entre sitios distintos el sembrado es por red: se encola con la misma llave de la bandeja y se
        ' despierta al sitio. En el mismo servidor se siembra directo.
        Dim sitioRem As Integer? = EnlacesEmpresaPos.SitioRemotoDe(cn, tx, esquema)
        ' The remote path is taken only when the sister has a remote site and the remote-sister
        ' channel setting is on. Otherwise seeding falls through to the direct insert below, even
        ' for a sister that has a site.
        If sitioRem.HasValue AndAlso AjustesServidorPos.LeerCanalHermanaRemota() Then
            Dim esq As String
            Using cmd As New NpgsqlCommand("SELECT current_schema()::text", cn, tx)
                esq = CStr(cmd.ExecuteScalar())
            End Using
            Dim dtoBand As New HermanasBandejaPos.BandejaRemotaDTO With {
                .Clase = clase, .OrigenEsquema = esq, .OrigenEmpresa = NombreEmpresa(cn, tx),
                .OrigenDocumentoId = origenDocumentoId, .OrigenFolio = o.Folio, .OrigenTipo = o.Tipo,
                .ProveedorId = provAlla, .ClienteId = cliAlla,
                .SucursalId = If(sucAlla.HasValue, sucAlla.Value, 0), .AlmacenId = If(almAlla.HasValue, almAlla.Value, 0),
                .Total = total, .Renglones = renglones.Select(Function(r) New HermanasBandejaPos.RenglonRemotoDTO With {
                    .Codigo = If(r.Codigo, ""), .Cantidad = r.Cantidad, .CostoUnitario = r.CostoUnitario, .DescuentoPct = r.DescuentoPct,
                    .DetalleId = r.DetalleId, .DocumentoId = r.DocumentoId, .Importe = r.Importe}).ToList(),
                .ReferenciaDocumentoId = referenciaAlla}
            ' The uid is built from our schema, the origin document and the class, the same three
            ' values as the tray's conflict key.
            dtoBand.Uid = HermanasBandejaPos.UidRemoto(esq, origenDocumentoId, clase)

            ' A local copy of the tray row is kept in state EN_SITIO. A repeat only refreshes its
            ' lines and total, so status fields set since then are kept.
            Using cmd As New NpgsqlCommand("INSERT INTO " & Q(esquema) & ".sis_hermanas_bandeja
  (clase, origen_esquema, origen_empresa, origen_documento_id, origen_folio, origen_tipo, cliente_id, proveedor_id, sucursal_id, almacen_id,
   total, renglones, referencia_documento_id, estado, motivo)
VALUES (@c, current_schema(), @emp, @d, @f, @t, @cli, @prov, @suc, @alm, @tot, @r::jsonb, @ref, 'EN_SITIO', 'Enviado a su servidor; alla se confirma.')
ON CONFLICT (origen_esquema, origen_documento_id, clase) DO UPDATE SET renglones = EXCLUDED.renglones, total = EXCLUDED.total", cn, tx)
                cmd.Parameters.AddWithValue("@c", clase)
                cmd.Parameters.AddWithValue("@emp", dtoBand.OrigenEmpresa)
                cmd.Parameters.AddWithValue("@d", origenDocumentoId)
                cmd.Parameters.AddWithValue("@f", o.Folio)
                cmd.Parameters.AddWithValue("@t", o.Tipo)
                cmd.Parameters.Add(New NpgsqlParameter("@cli", NpgsqlDbType.Integer) With {.Value = If(cliAlla.HasValue, CType(cliAlla.Value, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@prov", NpgsqlDbType.Integer) With {.Value = If(provAlla.HasValue, CType(provAlla.Value, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@suc", NpgsqlDbType.Integer) With {.Value = If(sucAlla.HasValue, CType(sucAlla.Value, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@alm", NpgsqlDbType.Integer) With {.Value = If(almAlla.HasValue, CType(almAlla.Value, Object), DBNull.Value)})
                cmd.Parameters.AddWithValue("@tot", total)
                cmd.Parameters.AddWithValue("@r", JsonSerializer.Serialize(renglones))
                cmd.Parameters.AddWithValue("@ref", referenciaAlla)
                cmd.ExecuteNonQuery()
            End Using
            ' Queues the DTO for the remote site. A repeat for the same site, type and uid
            ' replaces the payload and makes it pending again with no error, so a resend is
            ' retried right away.
            Using cmd As New NpgsqlCommand("INSERT INTO " & Q(esquema) & ".sync_push_pendientes (destino_sitio_id, tipo, uid_doc, payload, estado, proximo_intento)
 VALUES (@s, @tp, @u, @p, 'PENDIENTE', CURRENT_TIMESTAMP)
 ON CONFLICT (destino_sitio_id, tipo, uid_doc) DO UPDATE SET payload=EXCLUDED.payload, estado='PENDIENTE', proximo_intento=CURRENT_TIMESTAMP, ultimo_error=NULL, confirmado_en=NULL", cn, tx)
                cmd.Parameters.AddWithValue("@s", sitioRem.Value)
                cmd.Parameters.AddWithValue("@tp", "BANDEJA_HERMANA")
                cmd.Parameters.AddWithValue("@u", dtoBand.Uid)
                cmd.Parameters.AddWithValue("@p", JsonSerializer.Serialize(dtoBand))
                cmd.ExecuteNonQuery()
            End Using
            ' A failure to wake the site is ignored. The queued row stays PENDIENTE and commits
            ' with the caller's transaction.
            Try : SincronizacionPos.DespertarSitio(sitioRem.Value) : Catch : End Try
            Return
        End If

        ' Direct path. Without actualizar, a second seed of the same origin and class is silently
        ' dropped. With it, the existing row is overwritten and reset to POR_CONFIRMAR with its
        ' resolution fields cleared, so the other company must confirm it again.
        Using cmd As New NpgsqlCommand("INSERT INTO " & Q(esquema) & ".sis_hermanas_bandeja
  (clase, origen_esquema, origen_empresa, origen_documento_id, origen_folio, origen_tipo, cliente_id, proveedor_id, sucursal_id, almacen_id,
   total, renglones, referencia_documento_id)
VALUES (@c, current_schema(), @emp, @d, @f, @t, @cli, @prov, @suc, @alm, @tot, @r::jsonb, @ref)
ON CONFLICT (origen_esquema, origen_documento_id, clase) " &
If(actualizar,
"DO UPDATE SET renglones = EXCLUDED.renglones, total = EXCLUDED.total, origen_folio = EXCLUDED.origen_folio, estado = 'POR_CONFIRMAR',
   documento_generado_id = NULL, resuelto_por_usuario_id = NULL, resuelto_en = NULL, motivo = NULL, created_at = CURRENT_TIMESTAMP",
"DO NOTHING"), cn, tx)
            cmd.Parameters.AddWithValue("@c", clase)
            cmd.Parameters.AddWithValue("@emp", NombreEmpresa(cn, tx))
            cmd.Parameters.AddWithValue("@d", origenDocumentoId)
            cmd.Parameters.AddWithValue("@f", o.Folio)
            cmd.Parameters.AddWithValue("@t", o.Tipo)
            cmd.Parameters.Add(New NpgsqlParameter("@cli", NpgsqlDbType.Integer) With {.Value = If(cliAlla.HasValue, CType(cliAlla.Value, Object), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@prov", NpgsqlDbType.Integer) With {.Value = If(provAlla.HasValue, CType(provAlla.Value, Object), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@suc", NpgsqlDbType.Integer) With {.Value = If(sucAlla.HasValue, CType(sucAlla.Value, Object), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@alm", NpgsqlDbType.Integer) With {.Value = If(almAlla.HasValue, CType(almAlla.Value, Object), DBNull.Value)})
            cmd.Parameters.AddWithValue("@tot", total)
            cmd.Parameters.AddWithValue("@r", JsonSerializer.Serialize(renglones))
            cmd.Parameters.AddWithValue("@ref", referenciaAlla)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' =========================================================================
    ' Puntos de extension (suprimidos mientras se siembra o se cruza una devolucion)
    ' =========================================================================

    ''' <summary>Una compra con costos corregidos: se deja en la bandeja de la otra empresa, sobre su
    ''' documento ya confirmado (se actualiza si ya estaba).</summary>
    Public Sub AlCorregirCostos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                compraId As Long, renglones As List(Of BandejaRenglonDTO))
        ' Returns at once while a suppression scope is active on this thread.
        If _suprimido Then Return
        Dim con = Contraparte(cn, tx, compraId)
        ' Seeds only when the other company has a confirmed document. A pending one (id 0) or no
        ' counterpart leaves nothing to correct there.
        If con.HasValue AndAlso Not con.Value.PorConfirmar AndAlso con.Value.DocumentoId > 0L Then
            ' The total is our purchase's total, as an absolute value. actualizar True overwrites
            ' any earlier correction of the same purchase.
            Dejar(cn, tx, con.Value.Esquema, ClaseCompraCorregida, compraId, con.Value.DocumentoId, renglones, DatosDocumento(cn, tx, compraId).Total, True)
        End If
    End Sub

    ''' <summary>Una DEVOLUCION de compra o de venta: se deja en la bandeja de la otra empresa, casada con
    ''' los renglones de su documento.</summary>
    Public Sub AlDevolver(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                          devolucionId As Long, originalId As Long, esCompra As Boolean)
        ' Returns at once while a suppression scope is active on this thread.
        If _suprimido Then Return
        Dim con = Contraparte(cn, tx, originalId)
        If Not con.HasValue Then Return
        ' Throwing, rather than returning, rolls back the return itself. Our document cannot be
        ' returned while the other company has not yet received it.
        If con.Value.PorConfirmar Then
            Throw New InvalidOperationException("La otra empresa todavia no recibe este documento: no hay nada que devolver alla. Que lo rechace, o cancela el documento.")
        End If

        ' Sus renglones, descontando lo que ya llego devuelto: la devolucion por un concepto dado
        ' acumula su total, asi que la que llegue despues no debe casar sobre lo ya consumido.
        Dim vigentes = RenglonesAlla(cn, tx, con.Value.Esquema, con.Value.DocumentoId)

        ' Renglon original (en el documento propio) de cada articulo.
        Dim renglonPropio As New Dictionary(Of Integer, Integer)
        ' Maps each article to its first line number in our original document. Used as a
        ' positional fallback when codes do not match.
        Using cmd As New NpgsqlCommand("SELECT articulo_id, MIN(renglon) FROM ven_documentos_detalle WHERE documento_id=@o GROUP BY articulo_id", cn, tx)
            cmd.Parameters.AddWithValue("@o", originalId)
            Using dr = cmd.ExecuteReader()
                While dr.Read() : renglonPropio(dr.GetInt32(0)) = dr.GetInt32(1) : End While
            End Using
        End Using

        Dim renglones As New List(Of BandejaRenglonDTO)
        ' Quantities are taken as absolute values because return lines may be stored negative.
        Using cmd As New NpgsqlCommand("SELECT UPPER(codigo_articulo::text), descripcion_articulo, ABS(cantidad), articulo_id FROM ven_documentos_detalle WHERE documento_id=@d ORDER BY renglon", cn, tx)
            cmd.Parameters.AddWithValue("@d", devolucionId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim codigo = dr.GetString(0), cant = dr.GetDecimal(2)
                    ' Preference one: the first line with the same code that still has enough
                    ' remaining quantity. Example: lines A with 5 and A with 2; returning 3 of A
                    ' picks the first line and leaves it at 2.
                    Dim idx = vigentes.FindIndex(Function(x) x.Codigo = codigo AndAlso x.Vigente >= cant)
                    ' Preference two: the first line with the same code regardless of what
                    ' remains. In the example, a second return of 3 of A takes that first line
                    ' again, leaving −1.
                    If idx < 0 Then idx = vigentes.FindIndex(Function(x) x.Codigo = codigo)
                    If idx < 0 AndAlso renglonPropio.ContainsKey(dr.GetInt32(3)) AndAlso renglonPropio(dr.GetInt32(3)) - 1 < vigentes.Count Then
                        idx = renglonPropio(dr.GetInt32(3)) - 1
                    End If
                    If idx < 0 Then
                        Throw New InvalidOperationException("No se puede devolver a la otra empresa: '" & dr.GetString(1) & "' (" & codigo & ") no esta en su documento.")
                    End If
                    Dim v = vigentes(idx)
                    renglones.Add(New BandejaRenglonDTO With {.DetalleId = v.DetalleId, .ArticuloId = v.ArticuloId,
                                                              .UnidadId = v.UnidadId, .Cantidad = cant,
                                                              .CostoUnitario = v.Precio, .Codigo = codigo})
                    ' Remaining quantity is reduced in memory, so later lines of this same return
                    ' do not match against quantity already consumed.
                    vigentes(idx) = (v.DetalleId, v.ArticuloId, v.Codigo, v.UnidadId, v.Precio, v.Vigente - cant)
                End While
            End Using
        End Using
        ' A return with no lines seeds nothing.
        If renglones.Count = 0 Then Return

        Dim signo = DatosDocumento(cn, tx, devolucionId)
        ' The class is mirrored: a return of our purchase is a sales return for the other company,
        ' and the reverse.
        Dim clase = If(esCompra, ClaseDevolucionVenta, ClaseDevolucionCompra)
        Dejar(cn, tx, con.Value.Esquema, clase, devolucionId, con.Value.DocumentoId, renglones, signo.Total)
    End Sub

    ''' <summary>Un cobro o un pago: se deja en la bandeja de cada otra empresa con documentos aplicados. No
    ''' se reenvia un pago que ya cruzo como Deposito.</summary>
    Public Sub AlAbonar(cn As NpgsqlConnection, tx As NpgsqlTransaction, abonoId As Long,
                        aplicaciones As IEnumerable(Of Tuple(Of Long, Decimal)), esPago As Boolean)
        ' A null application list is treated like suppression: nothing is seeded.
        If _suprimido OrElse aplicaciones Is Nothing Then Return
        ' Una aplicacion por cada contraparte de la otra empresa, en su documento (no se mezcla).
        Dim porEsquema As New Dictionary(Of String, List(Of BandejaRenglonDTO))
        For Each ap In aplicaciones
            ' Each application's document is resolved separately. Applications with no
            ' counterpart, or one still pending confirmation, are dropped without error.
            Dim con = Contraparte(cn, tx, ap.Item1)
            If Not con.HasValue OrElse con.Value.PorConfirmar Then Continue For
            If Not porEsquema.ContainsKey(con.Value.Esquema) Then porEsquema(con.Value.Esquema) = New List(Of BandejaRenglonDTO)
            porEsquema(con.Value.Esquema).Add(New BandejaRenglonDTO With {.DocumentoId = con.Value.DocumentoId, .Importe = ap.Item2})
        Next
        For Each par In porEsquema
            ' Only for payments. If this payment already sits in that sister's tray as DEPOSITO,
            ' the sister is skipped so the amount is not crossed twice.
            If esPago Then
                ' Si este pago ya quedo como Deposito en la bandeja de la otra empresa, no se deja de nuevo
                ' (se cruzaria doble).
                Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM " & Q(par.Key) & ".sis_hermanas_bandeja WHERE origen_esquema=current_schema() AND origen_documento_id=@d AND clase='DEPOSITO')", cn, tx)
                    cmd.Parameters.AddWithValue("@d", abonoId)
                    If Convert.ToBoolean(cmd.ExecuteScalar()) Then Continue For
                End Using
            End If
            ' Also mirrored: our payment becomes COBRO there, and our collection becomes PAGO.
            ' Example: applications (101, 500) and (102, 300) resolving to one sister give a
            ' single row totalling 800, referencing the counterpart of 101.
            Dejar(cn, tx, par.Key, If(esPago, ClaseCobro, ClasePago), abonoId, par.Value(0).DocumentoId.Value, par.Value, par.Value.Sum(Function(r) r.Importe))
        Next
    End Sub

    ''' <summary>Barrido de seguridad: las devoluciones de hermanas con servidor PROPIO que llegan por la red
    ''' y no pasaron por el avisador vivo. Las hermanas del mismo servidor las cruza el motor vivo. Devuelve
    ''' las confirmadas.</summary>
    Public Function RevisarRemotas() As Integer
        ' With the remote channel off nothing is scanned, and 0 is returned.
        If Not AjustesServidorPos.LeerCanalHermanaRemota() Then Return 0
        Dim actual As String = Conexion.EsquemaEfectivo

        ' Pending work is collected first with one connection, which is closed before any replay,
        ' so each replay opens its own connection and transaction.
        Dim pend As New List(Of (De As String, Actual As Long, De2 As Long))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
                If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then Return 0
            End Using
            Dim esquemas As New List(Of String)
            Using cmd As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : esquemas.Add(dr.GetString(0)) : End While
                End Using
            End Using
            For Each e In esquemas
                ' Skips our own schema, compared case-insensitively, and any name that fails
                ' validation, because it is spliced into SQL below.
                If String.Equals(e, actual, StringComparison.OrdinalIgnoreCase) OrElse Not EsquemaValido(e) Then Continue For
                ' Solo casa con una hermana de servidor PROPIO: a las del mismo servidor las cruza el
                ' motor vivo.
                If Not EnlacesEmpresaPos.SitioRemotoDe(cn, Nothing, e).HasValue Then Continue For
                ' Devoluciones (total negativo) de documentos que nacieron de esta empresa y que aun no
                ' estan en la bandeja.
                Using cmd As New NpgsqlCommand("SELECT v.id, c.id FROM " & Q(e) & ".ven_documentos v
  JOIN " & Q(e) & ".ven_documentos c ON c.id = v.documento_referencia_id
 WHERE c.enlace_origen_esquema = @actual AND c.estatus <> 'CANCELADO' AND v.estatus <> 'CANCELADO' AND v.total < 0
   AND v.tipo_documento_id = (SELECT id FROM " & Q(e) & ".ven_tipos_documento WHERE codigo = @tipo LIMIT 1)
   AND NOT EXISTS (SELECT 1 FROM sis_hermanas_bandeja b WHERE b.origen_esquema = @e AND b.origen_documento_id = v.id AND b.clase = @clase)
 ORDER BY v.id", cn)
                    ' NOT EXISTS checks our unqualified tray for a DEVOLUCION_VENTA from that
                    ' sister. Since the replay calls AlDevolver with esCompra True, it produces
                    ' exactly that class, so returns already handled do not come back on the next
                    ' run.
                    cmd.Parameters.AddWithValue("@actual", actual)
                    cmd.Parameters.AddWithValue("@tipo", "CS0201")
                    cmd.Parameters.AddWithValue("@e", e)
                    cmd.Parameters.AddWithValue("@clase", ClaseDevolucionVenta)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : pend.Add((e, dr.GetInt64(0), dr.GetInt64(1))) : End While
                    End Using
                End Using
            Next
        End Using

        Dim confirmadas As Integer = 0
        ' Each pending return is replayed inside the EnEsquema scope for the sister, passing the
        ' return and the original it references.
        For Each p In pend
            Try
                Using EnlacesEmpresaPos.EnEsquema(p.De, Sesion.UsuarioActualID)
                    Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                        cn.Open()
                        ' The commit comes last. If AlDevolver throws, the transaction is disposed
                        ' uncommitted and rolled back, and the counter is not increased.
                        Using tx = cn.BeginTransaction()
                            AlDevolver(cn, tx, p.Actual, p.De2, True)
                            tx.Commit()
                        End Using
                    End Using
                End Using
                confirmadas += 1
            Catch ex As Exception
                ' The failure is logged with the sister schema and the message, and the scan moves
                ' on. A failure of the log itself is also swallowed.
                Try : Bitacora.RegistrarBitacora("HERMANA_DEVOLUCION_REMOTA_ERROR", "sis_hermanas_bandeja", p.Actual, p.De & ": " & ex.Message) : Catch : End Try
            End Try
        Next
        ' A summary is logged and arrivals are announced only when at least one replay committed.
        If confirmadas > 0 Then
            Bitacora.RegistrarBitacora("HERMANA_DEVOLUCION_REMOTA", "sis_hermanas_bandeja", 0, confirmadas & " devolucion(es) de hermanas con servidor propio llegaron por confirmar")
            HermanasBandejaPos.AvisarLlegada()
        End If
        ' The count is of replays that committed, not of returns found.
        Return confirmadas
    End Function

    ''' <summary>Lo que de este documento quedo dejado en la bandeja de las hermanas: devoluciones y abonos
    ''' (cobro, pago).</summary>
    Public Function DejadosEnHermanas(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As List(Of (Esquema As String, BandejaId As Long))
        Dim r As New List(Of (Esquema As String, BandejaId As Long))
        ' With no sister installation the result is an empty list, never Nothing.
        If Not HayInstalacionConHermanas(cn, tx) Then Return r
        Dim esquemas As New List(Of String)
        ' Only active schemas other than the current one are candidates. Each is still checked for
        ' a tray table before being queried.
        Using cmd As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo AND esquema <> current_schema()", cn, tx)
            Using dr = cmd.ExecuteReader()
                While dr.Read() : esquemas.Add(dr.GetString(0)) : End While
            End Using
        End Using
        For Each e In esquemas
            If Not EsHermanaActiva(cn, tx, e) Then Continue For
            ' COMPRA_CORREGIDA and DEPOSITO rows are not listed. Only returns and collection or
            ' payment entries seeded from this document are returned, with their tray ids.
            Using cmd As New NpgsqlCommand("SELECT id FROM " & Q(e) & ".sis_hermanas_bandeja WHERE origen_esquema=current_schema() AND origen_documento_id=@d
   AND clase IN ('DEVOLUCION_VENTA','DEVOLUCION_COMPRA','COBRO','PAGO')", cn, tx)
                cmd.Parameters.AddWithValue("@d", documentoId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : r.Add((e, dr.GetInt64(0))) : End While
                End Using
            End Using
        Next
        Return r
    End Function

End Module

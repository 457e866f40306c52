' Stamps transport waybills (carta porte) and maintains the catalogs they draw on: locations,
' receivers, routes, trailers, and goods with the articles mapped to them. Timbrar is the central
' path. It loads a draft, fixes the issuer, validates and recalculates, and assigns a series and
' folio in a short transaction of its own. It then sends the JSON to the stamping service, records
' success or failure in a second transaction and, for a replacement, requests cancellation of the
' replaced waybill. The catalog savers normalize their input, check it against SAT catalog tables,
' and write with upserts keyed by the natural key, so a repeated save updates the row instead of
' duplicating it. Every writer except the route saver logs to Bitacora.
Imports Npgsql

Partial Public NotInheritable Class CartaPortePos

    ''' <summary>Manda a timbrar la carta porte. Si sustituye a otra, la cancela ante el SAT (motivo 01) despues de timbrar esta.</summary>
    Public Shared Function Timbrar(id As Long, usuarioId As Integer, empresaId As Integer, Optional emisorId As Integer = 0) As CartaPorteDTO
        ' Only a BORRADOR can be stamped, so a second call on an already stamped waybill fails and
        ' reports its status, adding the UUID only when one is present.
        Dim d = Detalle(id)
        If d Is Nothing Then Throw New InvalidOperationException("No existe la carta porte " & id & ".")
        If d.Estatus <> "BORRADOR" Then Throw New InvalidOperationException("La carta porte ya esta " & d.Estatus & If(d.Uuid <> "", " (UUID " & d.Uuid & ")", "") & ".")

        ' An emisorId above zero overrides the issuer stored on the draft. Item8 and Item1 of the
        ' returned tuple are written back into d, so validation, the series lookup and the JSON
        ' all use the same issuer.
        Dim em = FacturacionElectronicaPos.EmisorCartaPorte(empresaId, If(emisorId > 0, emisorId, d.EmisorId))
        d.EmisorId = em.Item8
        d.EmisorRfc = em.Item1
        Validar(d, Nothing)
        ' Every missing item goes into one message, one per line with a " - " prefix, so the user
        ' sees all gaps at once instead of fixing them one call at a time.
        If d.Faltantes.Count > 0 Then Throw New InvalidOperationException("Falta para timbrar:" & vbCrLf & " - " & String.Join(vbCrLf & " - ", d.Faltantes))

        Dim cfg = Configuracion()
        ' Amounts are recalculated with the current configuration after validation and before any
        ' folio is assigned or the JSON is built.
        RecalcularImportes(d, cfg)

        Dim json As String
        Dim r As FacturacionElectronicaPos.ResultadoTimbradoDTO
        Dim avisosRepo As List(Of String)
        ' This first connection only prepares the draft and is closed before the remote call, so
        ' no connection stays open while the stamping service responds.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The retry after the service call is attempted only if d.ChoferDomicilio is not
            ' Nothing after this step.
            DomicilioChofer(cn, d, Nothing)
            ' A draft that already has a folio keeps it, so stamping again after a failure reuses
            ' the same number instead of consuming a new one.
            If d.Folio = "" Then
                Dim serieFact = FacturacionElectronicaPos.SerieCartaPorteEmisor(d.EmisorId)
                ' The issuer's own series wins. The configured series is used only when the issuer
                ' lookup returns an empty string.
                d.Serie = If(serieFact <> "", serieFact, cfg.Serie)
                ' Non-digits are stripped from existing folios and the highest number is taken.
                ' Only TELTAREL rows of the same series count. Example: folios "A12" and "15" give
                ' 15, so the next is "16". Folios with no digits are ignored, and an empty series
                ' starts at 1.
                Dim ultimo = Escalar(cn, Nothing, "SELECT max(NULLIF(regexp_replace(folio,'\D','','g'),'')::bigint) FROM log_cartas_porte WHERE origen_dato='TELTAREL' AND serie=@s", "@s", d.Serie)
                d.Folio = ((If(ultimo Is Nothing, 0L, Convert.ToInt64(ultimo))) + 1L).ToString()         'su siguiente consecutivo
                ' The series and folio are committed before stamping, so the number is already
                ' saved on the row even if the stamp then fails.
                Using tx = cn.BeginTransaction()
                    Guardar(cn, tx, d, Nothing, usuarioId)
                    tx.Commit()
                End Using
            End If
        End Using

        ' True builds the JSON with the driver's address. The retry below passes False to leave it
        ' out.
        json = ConstruirJson(d, empresaId, True)
        r = FacturacionElectronicaPos.TimbrarJsonCartaPorte(empresaId, json, d.EmisorId)

        'Si Facturama rechaza solo el domicilio del chofer, se reintenta sin el
        If Not r.Exitoso AndAlso d.ChoferDomicilio IsNot Nothing Then
            ' The retry happens only when the error names FiguraTransporte[0].Domicilio and does
            ' not name any Ubicaciones[ entry. An error that also points at a location is not
            ' retried, because dropping the driver address leaves that part unchanged.
            If If(r.MensajeError, "").Contains("FiguraTransporte[0].Domicilio") Then
                If Not If(r.MensajeError, "").Contains("Ubicaciones[") Then
                    r = FacturacionElectronicaPos.TimbrarJsonCartaPorte(empresaId, ConstruirJson(d, empresaId, False), d.EmisorId)
                    If r.Exitoso Then
                        d.Avisos.Add("Chofer " & d.ChoferNombre & ": Facturama rechazo el domicilio de su ficha; se timbro sin el domicilio del operador. Corrigelo en Logistica > Choferes.")
                        d.ChoferDomicilio = Nothing             'el XML no lleva el domicilio de su ficha
                    End If
                End If
            End If
        End If

        ' The outcome is recorded in a new connection and a single transaction, so the status,
        ' XML, service id and shipment links commit together or not at all.
        Using cn2 = Conexion.ObtenerConexion()
            cn2.Open()
            Using tx2 = cn2.BeginTransaction()
                If r.Exitoso Then
                    d.Estatus = "TIMBRADA"
                    ' The UUID is upper-cased before it is saved, logged and passed as the related
                    ' UUID when the replaced waybill is cancelled.
                    d.Uuid = r.Uuid.ToUpperInvariant()
                    d.Falla = ""
                    ' Aprender shares tx2 with Guardar, so whatever it records is committed only
                    ' together with the stamped waybill.
                    Aprender(cn2, tx2, d, Nothing, Nothing)
                    Guardar(cn2, tx2, d, r.Xml, usuarioId)
                    Using cmd As New NpgsqlCommand("UPDATE log_cartas_porte SET facturama_id=@f WHERE id=@id", cn2, tx2)
                        cmd.Parameters.AddWithValue("@f", CObj(r.FacturamaId))
                        cmd.Parameters.AddWithValue("@id", d.Id)
                        cmd.ExecuteNonQuery()
                    End Using
                    If d.SustituyeId > 0 Then           'la que sustituye toma el viaje de la sustituida
                        ' Both statements act only when the replaced waybill has a shipment.
                        ' Example: if the old waybill is on shipment 7, leg 2, the new one
                        ' receives 7/2 and the old one is set to NULL. If the old one has no
                        ' shipment, neither row changes.
                        Using cmdV As New NpgsqlCommand("UPDATE log_cartas_porte n SET embarque_id=o.embarque_id, tramo_id=o.tramo_id FROM log_cartas_porte o WHERE n.id=@n AND o.id=@o AND o.embarque_id IS NOT NULL; UPDATE log_cartas_porte SET embarque_id=NULL, tramo_id=NULL, updated_at=CURRENT_TIMESTAMP WHERE id=@o AND embarque_id IS NOT NULL", cn2, tx2)
                            cmdV.Parameters.AddWithValue("@n", d.Id)
                            cmdV.Parameters.AddWithValue("@o", d.SustituyeId)
                            cmdV.ExecuteNonQuery()
                        End Using               'la sustituida deja libre su lugar en el viaje
                    End If
                Else
                    ' The failure text falls back to a fixed message when the service gives none,
                    ' and it is cut to 2000 characters. The status stays BORRADOR, so the waybill
                    ' can be stamped again after corrections.
                    d.Falla = If(r.MensajeError, "Facturama no timbro.")
                    If d.Falla.Length > 2000 Then d.Falla = d.Falla.Substring(0, 2000)
                    Guardar(cn2, tx2, d, Nothing, usuarioId)
                End If
                tx2.Commit()
            End Using
        End Using

        ' The log is written after the commit for both outcomes. A failure is then raised to the
        ' caller with the same stored message.
        Bitacora.RegistrarBitacora(If(r.Exitoso, "TIMBRAR", "TIMBRAR_FALLO"), "log_cartas_porte", d.Id, If(r.Exitoso, "Carta porte " & d.Serie & d.Folio & " UUID " & d.Uuid & If(d.SustituyeId > 0, ", sustituye a " & d.SustituyeFolio & " (" & d.SustituyeUuid & ")", ""), d.Falla))
        If Not r.Exitoso Then Throw New InvalidOperationException(d.Falla)

        ' A waybill that replaces nothing is returned as it is, still carrying any warning added
        ' by the retry.
        If d.SustituyeId <= 0 Then Return d
        ' Warnings are copied here because the reloaded waybill returned at the end gets this list
        ' as its Avisos.
        avisosRepo = New List(Of String)(d.Avisos)
        ' Any error while cancelling the replaced waybill is caught and turned into a warning. The
        ' new stamp is already committed and stays valid, and the warning gives the UUID needed to
        ' cancel with reason 01 by hand.
        Try
            Dim viejo = Detalle(d.SustituyeId)
            If viejo IsNot Nothing Then
                ' Only a replaced waybill that is TIMBRADA or CANCELACION_PENDIENTE is sent for
                ' cancellation. In any other status, no request is made and no warning is added.
                If viejo.Estatus = "TIMBRADA" OrElse viejo.Estatus = "CANCELACION_PENDIENTE" Then
                    Dim canc = CancelarSat(d.SustituyeId, "01", d.Uuid, "Sustituida por " & d.Serie & d.Folio, usuarioId, empresaId)          '01: con relacion al nuevo UUID
                    avisosRepo.Add("La carta porte " & d.SustituyeFolio & If(canc.Estatus = "CANCELADA", " quedo cancelada ante el SAT", " quedo con la cancelacion pendiente (el receptor tiene 72 h para aceptarla)") & " (motivo 01, sustituida por esta).")
                End If
            End If
        Catch ex As Exception
            avisosRepo.Add("OJO: la carta porte " & d.SustituyeFolio & " NO se cancelo ante el SAT: " & ex.Message & " Cancelala con motivo 01 y el UUID " & d.Uuid & ".")
        End Try
        ' The waybill is reloaded so the caller sees it as saved after the shipment transfer and
        ' the cancellation.
        Dim cp = Detalle(d.Id)
        cp.Avisos = avisosRepo
        Return cp
    End Function

    ''' <summary>Asigna la mercancia con la que viaja un articulo en la carta porte.</summary>
    Public Shared Sub AsignarMercancia(articulo As String, mercanciaId As Integer, usuarioId As Integer)
        ' The article key is trimmed before saving. The upsert on articulo_clave keeps one goods
        ' row per article, so assigning an article again moves it and records the new user. A user
        ' id of zero or less is stored as NULL.
        If String.IsNullOrWhiteSpace(articulo) OrElse mercanciaId <= 0 Then Throw New ArgumentException("Falta el articulo o la mercancia.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO log_articulo_mercancia_cp (articulo_clave, mercancia_id, usuario_id, updated_at) VALUES (@a, @m, @u, CURRENT_TIMESTAMP) ON CONFLICT (articulo_clave) DO UPDATE SET mercancia_id=EXCLUDED.mercancia_id, usuario_id=EXCLUDED.usuario_id, updated_at=CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@a", articulo.Trim()) : cmd.Parameters.AddWithValue("@m", mercanciaId)
                cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CObj(usuarioId), DBNull.Value)) : cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ACTUALIZAR", "log_articulo_mercancia_cp", mercanciaId, "Articulo " & articulo & " viaja como la mercancia " & mercanciaId)
    End Sub

    ''' <summary>Guarda (o edita) una ubicacion del catalogo.</summary>
    Public Shared Function GuardarUbicacion(u As UbicacionCartaPorteDTO, usuarioId As Integer) As Integer
        If u Is Nothing Then Throw New ArgumentException("Falta el domicilio.")
        ' The RFC is trimmed and upper-cased. The postal code passes through
        ' CartaPorteTexto.KDigitos and must come back with exactly 5 characters.
        u.Rfc = (If(u.Rfc, "")).Trim().ToUpperInvariant()
        u.CodigoPostal = CartaPorteTexto.KDigitos(u.CodigoPostal)
        If u.Rfc.Length <> 12 AndAlso u.Rfc.Length <> 13 Then Throw New ArgumentException("El RFC debe tener 12 o 13 caracteres.")
        If u.CodigoPostal.Length <> 5 Then Throw New ArgumentException("El codigo postal es de 5 digitos.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            CompletarDomicilio(cn, u)           'estado, municipio y localidad de su CP
            ' The name is checked only after CompletarDomicilio. An Estado that is still empty
            ' after that step is reported as a postal code missing from the SAT catalog.
            If String.IsNullOrWhiteSpace(u.Nombre) Then Throw New ArgumentException("Falta el nombre del remitente o destinatario.")
            If u.Estado = "" Then Throw New ArgumentException("El codigo postal " & u.CodigoPostal & " no esta en el catalogo del SAT.")
            u.Nombre = u.Nombre.Trim()
            If u.UbicacionId > 0 Then                     'la edicion
                ' An edit first rejects an RFC and postal code pair already held by another row.
                ' The UPDATE takes state, municipality and locality from cat_sat_codigo_postal,
                ' and it returns nothing when no row matches both the id and the catalog code.
                If Escalar(cn, Nothing, "SELECT 1 FROM log_ubicaciones_cp WHERE rfc=@r AND codigo_postal=@cp AND id<>@i", "@r", u.Rfc, "@cp", u.CodigoPostal, "@i", u.UbicacionId) IsNot Nothing Then Throw New ArgumentException("Ya existe otro domicilio de " & u.Rfc & " con el codigo postal " & u.CodigoPostal & ".")
                If Escalar(cn, Nothing, "UPDATE log_ubicaciones_cp u SET rfc=@r, nombre=@n, codigo_postal=@cp, estado=s.estado, municipio=s.municipio, localidad=s.localidad, colonia=@co, calle=@ca, numero_exterior=@ne, activo=TRUE, updated_at=CURRENT_TIMESTAMP FROM cat_sat_codigo_postal s WHERE s.codigo_postal=@cp AND u.id=@i RETURNING u.id", "@r", u.Rfc, "@n", u.Nombre, "@cp", u.CodigoPostal, "@co", Nulo(u.Colonia), "@ca", Nulo(u.Calle), "@ne", Nulo(u.NumeroExterior), "@i", u.UbicacionId) Is Nothing Then Throw New InvalidOperationException("No existe la ubicacion " & u.UbicacionId & ".")
                Bitacora.RegistrarBitacora("ACTUALIZAR", "log_ubicaciones_cp", u.UbicacionId, u.Rfc & " CP " & u.CodigoPostal & " " & u.Nombre)
                Return u.UbicacionId
            End If
            ' A new location upserts on (rfc, codigo_postal). Saving the same pair again
            ' reactivates the existing row, overwrites its address and returns the existing id
            ' instead of adding a second one.
            Dim ins = Escalar(cn, Nothing, "INSERT INTO log_ubicaciones_cp (rfc, nombre, codigo_postal, estado, municipio, localidad, colonia, calle, numero_exterior, updated_at) VALUES (@r, @n, @cp, @e, @m, @l, @co, @ca, @ne, CURRENT_TIMESTAMP) ON CONFLICT (rfc, codigo_postal) DO UPDATE SET nombre=EXCLUDED.nombre, estado=EXCLUDED.estado, municipio=EXCLUDED.municipio, localidad=EXCLUDED.localidad, colonia=EXCLUDED.colonia, calle=EXCLUDED.calle, numero_exterior=EXCLUDED.numero_exterior, activo=TRUE, updated_at=CURRENT_TIMESTAMP RETURNING id", "@r", u.Rfc, "@n", If(u.Nombre, u.Rfc), "@cp", u.CodigoPostal, "@e", Nulo(u.Estado), "@m", Nulo(u.Municipio), "@l", Nulo(u.Localidad), "@co", Nulo(u.Colonia), "@ca", Nulo(u.Calle), "@ne", Nulo(u.NumeroExterior))
            Bitacora.RegistrarBitacora("ACTUALIZAR", "log_ubicaciones_cp", Convert.ToInt32(ins), u.Rfc & " CP " & u.CodigoPostal)
            Return Convert.ToInt32(ins)
        End Using
    End Function

    ''' <summary>
    ''' All fields are normalized before validation. An empty use code defaults to G03, and the
    ''' regime and use codes must both exist in the SAT catalogs before anything is written.
    ''' </summary>
    Public Shared Sub GuardarReceptor(r As ReceptorCartaPorteDTO, usuarioId As Integer)
        If r Is Nothing Then Throw New ArgumentException("Falta el receptor.")
        r.Rfc = (If(r.Rfc, "")).Trim().ToUpperInvariant()
        r.Nombre = (If(r.Nombre, "")).Trim()
        r.Regimen = (If(r.Regimen, "")).Trim()
        r.CodigoPostal = CartaPorteTexto.KDigitos(r.CodigoPostal)
        r.UsoCfdi = (If(r.UsoCfdi, "")).Trim().ToUpperInvariant()
        If r.Rfc.Length <> 12 AndAlso r.Rfc.Length <> 13 Then Throw New ArgumentException("El RFC debe tener 12 o 13 caracteres.")
        If r.Nombre = "" Then Throw New ArgumentException("Falta el nombre (como viene en la constancia de situacion fiscal, sin S.A. de C.V.).")
        If r.CodigoPostal.Length <> 5 Then Throw New ArgumentException("El codigo postal fiscal es de 5 digitos.")
        If r.UsoCfdi = "" Then r.UsoCfdi = "G03"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If Escalar(cn, Nothing, "SELECT 1 FROM cat_sat_regimen_fiscal WHERE clave=@c", "@c", r.Regimen) Is Nothing Then Throw New ArgumentException("El regimen fiscal '" & r.Regimen & "' no existe en el catalogo del SAT.")
            If Escalar(cn, Nothing, "SELECT 1 FROM cat_sat_uso_cfdi WHERE clave=@c", "@c", r.UsoCfdi) Is Nothing Then Throw New ArgumentException("El uso de CFDI '" & r.UsoCfdi & "' no existe en el catalogo del SAT.")
            ' The upsert is keyed by RFC. A new receiver starts with usos at 0, and an update
            ' leaves the stored usos count untouched.
            Using cmd As New NpgsqlCommand("INSERT INTO log_receptores_cp (rfc, nombre, regimen_fiscal, cp_fiscal, uso_cfdi, usos, updated_at) VALUES (@r, @n, @g, @c, @u, 0, CURRENT_TIMESTAMP) ON CONFLICT (rfc) DO UPDATE SET nombre=EXCLUDED.nombre, regimen_fiscal=EXCLUDED.regimen_fiscal, cp_fiscal=EXCLUDED.cp_fiscal, uso_cfdi=EXCLUDED.uso_cfdi, updated_at=CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@r", r.Rfc) : cmd.Parameters.AddWithValue("@n", r.Nombre) : cmd.Parameters.AddWithValue("@g", r.Regimen) : cmd.Parameters.AddWithValue("@c", r.CodigoPostal) : cmd.Parameters.AddWithValue("@u", r.UsoCfdi)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The log entry uses id 0 because receivers are identified here by RFC, not by a numeric
        ' id.
        Bitacora.RegistrarBitacora("ACTUALIZAR", "log_receptores_cp", 0, "Receptor " & r.Rfc & " " & r.Nombre & " regimen " & r.Regimen & " CP " & r.CodigoPostal & " uso " & r.UsoCfdi)
    End Sub

    ''' <summary>Guarda (o corrige) una ruta del catalogo.</summary>
    Public Shared Sub GuardarRuta(origenId As Integer, destinoId As Integer, km As Decimal)
        ' The kilometers must be above zero. The key (origen_id, destino_id) is ordered, so A to B
        ' and B to A are separate rows with their own km.
        If origenId <= 0 OrElse destinoId <= 0 OrElse km <= 0 Then Throw New ArgumentException("Falta el origen, el destino o los km.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Correcting an existing route overwrites km and sets ultimo_uso to today, but leaves
            ' its usos count as it was.
            Using cmd As New NpgsqlCommand("INSERT INTO log_rutas_cp (origen_id, destino_id, km, usos, ultimo_uso) VALUES (@o, @d, @k, 0, CURRENT_DATE) ON CONFLICT (origen_id, destino_id) DO UPDATE SET km=EXCLUDED.km, ultimo_uso=CURRENT_DATE", cn)
                cmd.Parameters.AddWithValue("@o", origenId) : cmd.Parameters.AddWithValue("@d", destinoId) : cmd.Parameters.AddWithValue("@k", km)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Shared Sub GuardarRemolque(placa As String, subtipo As String, Optional id As Integer = 0)
        ' The plate is compared and stored only in its NormalizarPlaca form, and an empty result
        ' is rejected.
        Dim p = NormalizarPlaca(placa)
        If p = "" Then Throw New ArgumentException("Falta la placa del remolque.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If id > 0 Then                     'la edicion
                ' An edit fails if another trailer already holds the plate. The old plate is read
                ' before the update so the log can show the change as old -> new.
                If Escalar(cn, Nothing, "SELECT 1 FROM log_remolques WHERE placa=@p AND id<>@i", "@p", p, "@i", id) IsNot Nothing Then Throw New ArgumentException("Ya existe otro remolque con la placa " & p & ".")
                Dim vieja = Convert.ToString(Escalar(cn, Nothing, "SELECT placa FROM log_remolques WHERE id=@i", "@i", id))
                If Escalar(cn, Nothing, "UPDATE log_remolques SET placa=@p, subtipo_clave=@s, activo=TRUE, updated_at=CURRENT_TIMESTAMP WHERE id=@i RETURNING id", "@p", p, "@s", Nulo(subtipo), "@i", id) Is Nothing Then Throw New InvalidOperationException("No existe el remolque " & id & ".")
                Bitacora.RegistrarBitacora("ACTUALIZAR", "log_remolques", id, "Remolque " & vieja & " -> " & p & " " & subtipo)
                Return
            End If
            ' Without an id, the upsert on placa reactivates a trailer that already has the plate
            ' and replaces its subtype, instead of failing.
            Using cmd As New NpgsqlCommand("INSERT INTO log_remolques (placa, subtipo_clave, updated_at) VALUES (@p, @s, CURRENT_TIMESTAMP) ON CONFLICT (placa) DO UPDATE SET subtipo_clave=EXCLUDED.subtipo_clave, activo=TRUE, updated_at=CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@p", p) : cmd.Parameters.AddWithValue("@s", Nulo(subtipo))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ACTUALIZAR", "log_remolques", 0, "Remolque " & p & " " & subtipo)
    End Sub

    ''' <summary>Guarda (o edita) una mercancia y los articulos que viajan como ella.</summary>
    Public Shared Function GuardarMercancia(m As MercanciaCatalogoCartaPorteDTO, usuarioId As Integer) As Integer
        If m Is Nothing Then Throw New ArgumentException("Falta la mercancia.")
        m.ClaveSat = (If(m.ClaveSat, "")).Trim() : m.Descripcion = (If(m.Descripcion, "")).Trim()
        ' An empty unit code defaults to KGM before the catalog check.
        m.ClaveUnidad = (If(m.ClaveUnidad, "")).Trim().ToUpperInvariant() : If m.ClaveUnidad = "" Then m.ClaveUnidad = "KGM"
        m.ClaveMaterialPeligroso = (If(m.ClaveMaterialPeligroso, "")).Trim() : m.Embalaje = (If(m.Embalaje, "")).Trim().ToUpperInvariant()
        If m.ClaveSat = "" Then Throw New ArgumentException("Falta la clave SAT (bienes transportados).")
        If m.Descripcion = "" Then Throw New ArgumentException("Falta la descripcion.")
        If Not m.MaterialPeligroso Then                                 'una mercancia que no es peligrosa no lleva clave ni embalaje
            m.ClaveMaterialPeligroso = "" : m.Embalaje = ""
        End If
        ' The comma-separated articles are trimmed, blanks are dropped, and duplicates are removed
        ' without regard to case, keeping the first spelling. Example: "A1, a1,,B2" gives A1 and
        ' B2.
        Dim articulos = New List(Of String)((If(m.Articulos, "")).Split(","c).[Select](Function(a) a.Trim()).Where(Function(a) a <> "").Distinct(StringComparer.OrdinalIgnoreCase))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' All catalog checks run before the transaction opens, so a bad code fails without
            ' touching the goods or article tables.
            If Escalar(cn, Nothing, "SELECT 1 FROM cat_sat_clave_prod_serv WHERE clave=@c", "@c", m.ClaveSat) Is Nothing Then Throw New ArgumentException("La clave SAT '" & m.ClaveSat & "' no existe en el catalogo del SAT.")
            If Escalar(cn, Nothing, "SELECT 1 FROM cat_sat_clave_unidad WHERE clave=@c", "@c", m.ClaveUnidad) Is Nothing Then Throw New ArgumentException("La unidad '" & m.ClaveUnidad & "' no existe en el catalogo del SAT.")
            If m.MaterialPeligroso Then
                If m.ClaveMaterialPeligroso = "" Then Throw New ArgumentException("Material peligroso: falta su clave del SAT.")
                If Escalar(cn, Nothing, "SELECT 1 FROM cat_sat_material_peligroso WHERE clave=@c", "@c", m.ClaveMaterialPeligroso) Is Nothing Then Throw New ArgumentException("La clave de material peligroso '" & m.ClaveMaterialPeligroso & "' no existe en el catalogo del SAT.")
                ' Packaging is optional even for hazardous goods and is checked against the
                ' catalog only when it is given.
                If m.Embalaje <> "" AndAlso Escalar(cn, Nothing, "SELECT 1 FROM cat_sat_embalaje WHERE clave=@c", "@c", m.Embalaje) Is Nothing Then Throw New ArgumentException("El embalaje '" & m.Embalaje & "' no existe en el catalogo del SAT.")
            End If
            ' The goods row and its article links change in one transaction, so they are committed
            ' together.
            Using tx = cn.BeginTransaction()
                Dim id As Integer
                If m.Id > 0 Then                     'la edicion
                    ' The pair of SAT key and description identifies the goods, so an edit cannot
                    ' take a pair already held by another row.
                    If Escalar(cn, tx, "SELECT 1 FROM log_mercancias_cp WHERE clave_sat=@c AND descripcion=@d AND id<>@i", "@c", m.ClaveSat, "@d", m.Descripcion, "@i", m.Id) IsNot Nothing Then Throw New ArgumentException("Ya existe otra mercancia " & m.ClaveSat & " " & m.Descripcion & ".")
                    If Escalar(cn, tx, "UPDATE log_mercancias_cp SET clave_sat=@c, descripcion=@d, clave_unidad=@u, material_peligroso=@mp, clave_material_peligroso=@cm, embalaje=@em, activo=TRUE WHERE id=@i RETURNING id", "@c", m.ClaveSat, "@d", m.Descripcion, "@u", m.ClaveUnidad, "@mp", m.MaterialPeligroso, "@cm", Nulo(m.ClaveMaterialPeligroso), "@em", Nulo(m.Embalaje), "@i", m.Id) Is Nothing Then Throw New InvalidOperationException("No existe la mercancia " & m.Id & ".")
                    id = m.Id
                Else
                    id = Convert.ToInt32(Escalar(cn, tx, "INSERT INTO log_mercancias_cp (clave_sat, descripcion, clave_unidad, material_peligroso, clave_material_peligroso, embalaje, usos) VALUES (@c, @d, @u, @mp, @cm, @em, 0) ON CONFLICT (clave_sat, descripcion) DO UPDATE SET clave_unidad=EXCLUDED.clave_unidad, material_peligroso=EXCLUDED.material_peligroso, clave_material_peligroso=EXCLUDED.clave_material_peligroso, embalaje=EXCLUDED.embalaje, activo=TRUE RETURNING id", "@c", m.ClaveSat, "@d", m.Descripcion, "@u", m.ClaveUnidad, "@mp", m.MaterialPeligroso, "@cm", Nulo(m.ClaveMaterialPeligroso), "@em", Nulo(m.Embalaje)))           'si ya existia, se actualiza
                End If
                Using cmd As New NpgsqlCommand("DELETE FROM log_articulo_mercancia_cp WHERE mercancia_id=@m AND NOT (articulo_clave = ANY(@a))", cn, tx)           'quita los articulos que ya no van con esta mercancia
                    ' An empty article list removes every link of this goods row, because NOT (x =
                    ' ANY of an empty array) is true for every row.
                    cmd.Parameters.AddWithValue("@m", id) : cmd.Parameters.AddWithValue("@a", articulos.ToArray())
                    cmd.ExecuteNonQuery()
                End Using
                ' Each upsert on articulo_clave also moves an article linked to other goods over
                ' to this one, so articles keep a single goods row.
                For Each art In articulos
                    Using cmd2 As New NpgsqlCommand("INSERT INTO log_articulo_mercancia_cp (articulo_clave, mercancia_id, usuario_id, updated_at) VALUES (@a, @m, @u, CURRENT_TIMESTAMP) ON CONFLICT (articulo_clave) DO UPDATE SET mercancia_id=EXCLUDED.mercancia_id, usuario_id=EXCLUDED.usuario_id, updated_at=CURRENT_TIMESTAMP", cn, tx)
                        cmd2.Parameters.AddWithValue("@a", art) : cmd2.Parameters.AddWithValue("@m", id) : cmd2.Parameters.AddWithValue("@u", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
                        cmd2.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
                ' The log is written only after the commit, and it lists the articles that were
                ' kept.
                Bitacora.RegistrarBitacora("ACTUALIZAR", "log_mercancias_cp", id, m.ClaveSat & " " & m.Descripcion & " " & m.ClaveUnidad & If(articulos.Count > 0, " articulos " & String.Join(",", articulos), ""))
                Return id
            End Using
        End Using
    End Function

End Class

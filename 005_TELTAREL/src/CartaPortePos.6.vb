Imports System.Security.Cryptography
Imports Npgsql

Partial Public NotInheritable Class CartaPortePos

    ''' <summary>
    ''' Aviso cuando una carta porte de ingreso trae el articulo del flete (RET o IVA)
    ''' escogido a mano y distinto del que la configuracion le da a su receptor. Sin
    ''' choque regresa una cadena vacia.
    ''' </summary>
    Public Shared Function ChoqueImpuestos(cp As CartaPorteDTO, conf As ConfiguracionCartaPorteDTO) As String
        ' Only income waybills (Tipo "I") whose tax object is not "01" are checked. Everything
        ' else, and a Nothing cp, gives no warning.
        If cp Is Nothing OrElse cp.Tipo <> "I" OrElse cp.ObjetoImp = "01" Then Return ""
        Dim seleccionado As String = If(cp.ArticuloFlete, "").Trim().ToUpperInvariant()
        If seleccionado <> "RET" AndAlso seleccionado <> "IVA" Then Return ""
        If conf Is Nothing Then conf = Configuracion()
        ' The rule is asked with a new DTO that carries only the receiver RFC, so the hand-picked
        ' article on cp plays no part in the effective answer.
        Dim efectivo As String = ArticuloEfectivo(New CartaPorteDTO With {.ReceptorRfc = cp.ReceptorRfc}, conf)
        If efectivo = seleccionado Then Return ""
        '--- El tipo de persona del receptor sale del largo de su RFC.
        Dim tipoPersona As String
        ' Only the trimmed length is looked at: 13 is read as a natural person and 12 as a legal
        ' entity. Any other length, including empty or malformed RFCs, is reported as "sin RFC".
        Select Case If(cp.ReceptorRfc, "").Trim().Length
            Case 13
                tipoPersona = "persona fisica (RFC de 13)"
            Case 12
                tipoPersona = "persona moral (RFC de 12)"
            Case Else
                tipoPersona = "sin RFC"
        End Select
        Dim nombreArticulo = Function(clave As String) clave
        Return "Impuestos: el receptor " & cp.ReceptorNombre & " es " & tipoPersona & " y segun la configuracion lleva " & nombreArticulo(efectivo) & ", pero la carta trae " & nombreArticulo(seleccionado) & " escogido a mano. Deja el articulo del flete en ""Segun el receptor"" (Principal)."
    End Function

    ''' <summary>
    ''' Sustituye una carta porte ya timbrada por otra con datos corregidos: arma la
    ''' corregida como borrador -que habra que revisar y timbrar- y deja en la bitacora de
    ''' cada una el aviso de la otra (relacion 04). Si ya existe el borrador que la
    ''' sustituye, regresa ese.
    ''' </summary>
    Public Shared Function Sustituir(id As Long, usuarioId As Integer) As CartaPorteDTO
        Dim original = Detalle(id)
        If original Is Nothing Then Throw New InvalidOperationException($"No existe la carta porte {id}.")
        Dim folioOriginal As String = (original.Serie & original.Folio).Trim()
        ' A second call returns the same replacement while it is still BORRADOR. Once that
        ' replacement leaves draft, the original cannot be substituted again. This check runs
        ' before the TIMBRADA check on purpose.
        If original.SustituidaPorId > 0 Then
            Dim sust = Detalle(original.SustituidaPorId)
            If sust IsNot Nothing AndAlso sust.Estatus = "BORRADOR" Then Return sust
            Throw New InvalidOperationException($"La carta porte {folioOriginal} ya la sustituye la {original.SustituidaPorFolio}.")
        End If
        If original.Estatus <> "TIMBRADA" Then Throw New InvalidOperationException($"Solo se sustituye una carta porte timbrada; esta esta {original.Estatus}.")
        If Not original.CancelableSat Then Throw New InvalidOperationException($"Esta carta porte se timbro fuera de TELTAREL ({original.OrigenDato}): se sustituye donde se timbro.")
        Dim conf = Configuracion()
        '--- La corregida nace como copia de la original, sin folio, UUID, rastro ni avisos.
        Dim sustituta = Detalle(id)
        ' Folio, UUID, trail and counters are reset so the draft carries nothing of the stamped
        ' document except its data and the link fields below.
        sustituta.Id = 0
        sustituta.Estatus = "BORRADOR"
        sustituta.Serie = ""
        sustituta.Folio = ""
        sustituta.Uuid = ""
        sustituta.IdCcp = ""
        sustituta.Falla = ""
        sustituta.Fecha = DateTime.Now
        sustituta.ArchivoOrigen = ""
        sustituta.Faltantes.Clear()
        sustituta.Avisos.Clear()
        sustituta.Rastro = New List(Of RastroCartaPorteDTO)
        sustituta.Impresiones = 0
        sustituta.Correos = 0
        sustituta.CorreoSugerido = ""
        sustituta.CancelableSat = False
        sustituta.Sustituible = False
        sustituta.SustituidaPorId = 0
        sustituta.SustituidaPorFolio = ""
        sustituta.SustituyeId = id
        sustituta.SustituyeUuid = original.Uuid
        sustituta.SustituyeFolio = folioOriginal
        '--- El articulo del flete manual contra la regla va en el aviso, no en Faltantes: Faltantes bloquea el Guardar y sustituir no debe trabar
        Dim choque As String = ""
        If ChoqueImpuestos(sustituta, conf) <> "" Then
            choque = " La original traia el articulo del flete escogido a mano contra la regla del receptor; la sustituta nace con ""Segun el receptor""."
            ' An empty article is what the warning text calls "Segun el receptor". The check runs
            ' before clearing it, because afterwards there would be nothing left to detect.
            sustituta.ArticuloFlete = ""
        End If
        '--- Los traslados del flete se recalculan ya con esa regla aplicada: la sustituta va congruente.
        If sustituta.Tipo = "I" Then RecalcularImportes(sustituta, conf)
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using tx = conn.BeginTransaction()
                Guardar(conn, tx, sustituta, Nothing, usuarioId)
                tx.Commit()
            End Using
        End Using
        ' Both log entries are written after the commit and outside the transaction, so if logging
        ' fails, the draft stays saved. Both entries use sustituta.Id, which must already hold the
        ' saved id at this point.
        Bitacora.RegistrarBitacora(AccionSustituir, "log_cartas_porte", id, $"Carta porte {folioOriginal} UUID {original.Uuid}: se armo la que la sustituye (borrador {sustituta.Id}).{choque}")
        Bitacora.RegistrarBitacora(AccionSustituir, "log_cartas_porte", sustituta.Id, $"Borrador que sustituye a la carta porte {folioOriginal} (UUID {original.Uuid}, relacion 04).{choque}")
        '--- Se relee tal como quedo grabada y lleva el aviso del articulo del flete.
        Dim borrador = Detalle(sustituta.Id)
        ' The warning is only added to the returned object and to the log text. It is not in the
        ' stored Avisos, which were cleared on the copy. Trim drops the leading space that choque
        ' carries for the log sentence.
        If choque <> "" Then borrador.Avisos.Add(choque.Trim())
        Return borrador
    End Function

    ''' <summary>
    ''' Un catalogo de vehiculos, remolques, choferes, ubicaciones, receptores, rutas o
    ''' mercancias como tabla para escoger (y buscar) en la pantalla. Cada uno trae su
    ''' columna de ultimo uso.
    ''' </summary>
    Public Shared Function Catalogo(nombre As String) As DataTable
        Dim sql As String
        ' The name is matched after trimming and lowercasing. Nothing, or an unknown name, ends in
        ' ArgumentException before any connection is opened.
        Select Case (If(nombre, "")).Trim().ToLowerInvariant()
            Case "vehiculos"
                sql = "SELECT v.id, v.placa, v.numero_economico AS eco, v.config_vehicular_clave AS config, " &
                    "v.anio, v.peso_bruto_vehicular AS peso_bruto, v.permiso_sct_tipo AS permiso, " &
                    "v.permiso_sct_numero AS num_permiso, v.aseguradora, v.numero_poliza AS poliza, " &
                    "r.placa AS remolque, v.ultimo_uso_cp AS ultimo_uso FROM log_vehiculos v " &
                    "LEFT JOIN log_remolques r ON r.id=v.remolque_id WHERE v.activo ORDER BY v.ultimo_uso_cp DESC NULLS LAST, v.placa"
            Case "remolques"
                sql = "SELECT r.id, r.placa, r.subtipo_clave AS subtipo, s.descripcion AS tipo, r.ultimo_uso " &
                    "FROM log_remolques r LEFT JOIN cat_sat_subtipo_remolque s ON s.clave=r.subtipo_clave " &
                    "WHERE r.activo ORDER BY r.ultimo_uso DESC NULLS LAST, r.placa"
            Case "choferes"
                sql = "SELECT id, codigo, nombre, rfc, licencia_numero AS licencia, " &
                    "licencia_vigencia_hasta AS vence, ultimo_uso_cp AS ultimo_uso FROM log_choferes " &
                    "WHERE activo ORDER BY ultimo_uso_cp DESC NULLS LAST, nombre"
            Case "ubicaciones"
                '--- La columna "propia" marca la ubicacion cuyo RFC es de una de las empresas propias.
                sql = "SELECT u.id, u.rfc, u.nombre, u.codigo_postal AS cp, e.descripcion AS estado, " &
                    "m.descripcion AS municipio, u.calle, u.cliente_origen AS cliente, " &
                    "(u.rfc IN (SELECT upper(rfc) FROM tes_empresas WHERE COALESCE(rfc,'')<>'')) AS propia, " &
                    "u.usos, u.ultimo_uso FROM log_ubicaciones_cp u " &
                    "LEFT JOIN cat_sat_estado e ON e.clave=u.estado AND e.pais='MEX' " &
                    "LEFT JOIN cat_sat_municipio m ON m.estado=u.estado AND m.clave=u.municipio " &
                    "WHERE u.activo ORDER BY u.usos DESC, u.nombre"
            Case "receptores"
                '--- Los receptores de carta porte y, ademas, los clientes activos con RFC valido
                '    que aun no son receptores (uno por RFC, el de id mas alto).
                sql = "SELECT * FROM (" &
                    "SELECT rfc::text AS rfc, nombre, regimen_fiscal AS regimen, cp_fiscal AS cp, " &
                    "uso_cfdi AS uso, usos, ultimo_uso FROM log_receptores_cp " &
                    "UNION ALL SELECT * FROM (" &
                    "SELECT DISTINCT ON (UPPER(c.rfc::text)) UPPER(c.rfc::text) AS rfc, " &
                    "COALESCE(NULLIF(c.razon_social,''), c.nombre)::varchar(254) AS nombre, " &
                    "c.regimen_fiscal AS regimen, LEFT(c.cp_fiscal,5)::varchar(5) AS cp, " &
                    "COALESCE(NULLIF(c.uso_cfdi_default,''),'G03')::varchar(4) AS uso, 0 AS usos, " &
                    "NULL::date AS ultimo_uso FROM cat_clientes c " &
                    "WHERE c.activo AND LENGTH(c.rfc::text) IN (12,13) AND UPPER(c.rfc::text) <> 'XAXX010101000' " &
                    "AND NOT EXISTS (SELECT 1 FROM log_receptores_cp r WHERE r.rfc = c.rfc) " &
                    "ORDER BY UPPER(c.rfc::text), c.id DESC) k" &
                    ") t ORDER BY usos DESC, nombre"
            Case "rutas"
                sql = "SELECT r.origen_id, r.destino_id, o.nombre AS origen, o.codigo_postal AS cp_origen, " &
                    "d.nombre AS destino, d.codigo_postal AS cp_destino, r.km, r.usos, r.ultimo_uso " &
                    "FROM log_rutas_cp r JOIN log_ubicaciones_cp o ON o.id=r.origen_id " &
                    "JOIN log_ubicaciones_cp d ON d.id=r.destino_id ORDER BY r.usos DESC"
            Case "mercancias"
                sql = "SELECT m.id, m.clave_sat, m.descripcion, m.clave_unidad AS unidad, " &
                    "m.material_peligroso AS peligroso, m.clave_material_peligroso AS clave_peligroso, " &
                    "m.embalaje, m.usos, m.ultimo_uso, " &
                    "(SELECT string_agg(a.articulo_clave, ', ') FROM log_articulo_mercancia_cp a " &
                    "WHERE a.mercancia_id=m.id) AS articulos FROM log_mercancias_cp m " &
                    "WHERE m.activo ORDER BY m.usos DESC, m.descripcion"
            Case Else
                Throw New ArgumentException("Catalogo desconocido: " & nombre)
        End Select
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            '--- Al catalogo de destinos se agregan antes los clientes como ubicaciones; si eso
            '    falla, queda en la bitacora y el catalogo sale igual.
            If (If(nombre, "")).Trim().ToLowerInvariant() = "ubicaciones" Then
                Try
                    ' Nothing is passed as the transaction, so the materialization is not undone
                    ' along with anything else. Its error is logged under id 0 and the catalog is
                    ' still returned.
                    UbicacionesDeClientesPos.Materializar(conn, Nothing)
                Catch ex As Exception
                    Bitacora.RegistrarBitacora("ERROR", "log_ubicaciones_cp", 0, $"Clientes como destino de carta porte: {ex.Message}")
                End Try
            End If
            Return Consultar(conn, Nothing, sql)
        End Using
    End Function

    ''' <summary>
    ''' Arma una carta porte nueva a partir de un embarque leido del sistema de origen
    ''' configurado (CartaPorteOrigen).
    ''' </summary>
    Public Shared Function DesdeEmbarque(folio As String, usuarioId As Integer, empresaId As Integer) As CartaPorteDTO
        Dim leido = CartaPorteOrigen.Actual.Embarque(folio)
        If leido Is Nothing Then Throw New InvalidOperationException($"No existe el embarque {folio} en {CartaPorteOrigen.Actual.Nombre} (o esta cancelado).")
        Return Armar(leido, usuarioId, empresaId)
    End Function

    ''' <summary>
    ''' Arma una carta porte nueva a partir de un embarque de TELTAREL (o de uno de sus
    ''' tramos): toma su vehiculo y su chofer y solo las remisiones de logistica; una
    ''' remision de otra sucursal no lleva carta porte. La carta queda ligada al embarque.
    ''' </summary>
    Public Shared Function DesdeEmbarqueTeltarel(embarqueId As Integer, usuarioId As Integer, empresaId As Integer, Optional tramoId As Integer = 0) As CartaPorteDTO
        Dim fecha As DateTime
        Dim estatus As String, placa As String, eco As String, ccod As String, crfc As String, cnom As String
        Dim todasLasRemisiones As New List(Of (sucursal As String, folio As String))
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Dim dEmb As DataTable = Consultar(conn, Nothing,
                "SELECT e.fecha, e.estatus, COALESCE(v.placa,'') placa, COALESCE(v.numero_economico,'') eco, " &
                "COALESCE(c.codigo,'') ccod, COALESCE(c.rfc,'') crfc, COALESCE(c.nombre,'') cnom " &
                "FROM log_embarques e LEFT JOIN log_vehiculos v ON v.id=e.vehiculo_id " &
                "LEFT JOIN log_choferes c ON c.id=e.chofer_id WHERE e.id=@id", "@id", embarqueId)
            If dEmb.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el embarque {embarqueId}.")
            Dim embRow = dEmb.Rows(0)
            fecha = CDate(embRow("fecha")) : estatus = Txt(embRow, "estatus")
            placa = Txt(embRow, "placa") : eco = Txt(embRow, "eco")
            ccod = Txt(embRow, "ccod") : crfc = Txt(embRow, "crfc") : cnom = Txt(embRow, "cnom")
            ' Escalar gives Nothing when no row matches, meaning the leg is missing or belongs to
            ' another shipment.
            If tramoId > 0 AndAlso Escalar(conn, Nothing, "SELECT 1 FROM log_embarques_tramos WHERE id=@t AND embarque_id=@id", "@t", tramoId, "@id", embarqueId) Is Nothing Then
                Throw New InvalidOperationException($"El tramo {tramoId} no es del embarque {embarqueId}.")
            End If
            '--- Las remisiones del embarque (o del tramo), segun el origen configurado.
            todasLasRemisiones.AddRange(CartaPorteOrigen.Actual.RemisionesDeEmbarque(conn, Nothing, embarqueId, tramoId))
        End Using
        ' Status is checked only after the connection is closed. A cancelled shipment is still
        ' rejected before any waybill is built.
        If estatus = "CANCELADO" Then Throw New InvalidOperationException($"El embarque {embarqueId} esta cancelado.")
        If todasLasRemisiones.Count = 0 Then Throw New InvalidOperationException($"El embarque {embarqueId} no lleva remisiones de {CartaPorteOrigen.Actual.Nombre}: sin ellas no hay destinatarios ni mercancia para la carta porte.")
        '--- Solo las remisiones de logistica llevan carta porte. Si el embarque no trae
        '    ninguna, se dice con todas las letras.
        Dim bitLogistica As String = CartaPorteOrigen.Actual.SucursalLogistica()
        Dim remisiones = todasLasRemisiones.Where(Function(r) r.sucursal = bitLogistica).ToList()
        If remisiones.Count = 0 Then Throw New InvalidOperationException(
            $"El embarque {embarqueId} solo lleva remisiones de la comercializadora ({String.Join(", ", todasLasRemisiones.Select(Function(x) x.sucursal & "-" & x.folio))}): no lleva carta porte. La carta porte es de las remisiones de logistica (sucursal {bitLogistica} de {CartaPorteOrigen.Actual.Nombre}).")
        Dim leido = CartaPorteOrigen.Actual.DeRemisiones(remisiones)
        ' For example, shipment 57 with leg 3 gives "RPN-57-T3", and without a leg it gives
        ' "RPN-57".
        leido.Folio = PrefijoEmbarqueTeltarel & embarqueId & If(tramoId > 0, "-T" & tramoId, "")   'llave con el embarque
        leido.Fecha = fecha : leido.VehiculoClave = eco : leido.PlacaTractor = placa : leido.ChoferClave = ccod : leido.ChoferRfc = crfc : leido.Chofer = cnom
        '--- Los kilos del embarque son la suma de sus partidas.
        leido.Kilos = leido.Partidas.Sum(Function(p) p.Kilos)
        Dim dto = Armar(leido, usuarioId, empresaId)
        ' If Armar gives Nothing or an unsaved waybill, there is no id to link, so the shipment
        ' link is skipped.
        If dto IsNot Nothing AndAlso dto.Id > 0 Then
            Using conn = Conexion.ObtenerConexion()
                conn.Open()
                ' The update only fires when the waybill is not already tied to this shipment, so
                ' rerunning keeps the stored leg. With a leg of 0, NULLIF turns it into NULL and
                ' the first IDA leg by orden is used, or NULL if there is none. It runs after
                ' Armar on its own connection, so a failure here leaves the waybill saved but
                ' unlinked.
                Using cmd As New NpgsqlCommand("UPDATE log_cartas_porte SET embarque_id=@e, tramo_id=COALESCE(NULLIF(@t,0), (SELECT id FROM log_embarques_tramos WHERE embarque_id=@e AND tipo='IDA' ORDER BY orden LIMIT 1)) WHERE id=@c AND embarque_id IS DISTINCT FROM @e", conn)
                    cmd.Parameters.AddWithValue("@e", embarqueId)
                    cmd.Parameters.AddWithValue("@t", tramoId)
                    cmd.Parameters.AddWithValue("@c", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        Return dto
    End Function

    ''' <summary>
    ''' Arma una carta porte nueva a partir de unas remisiones (SUCURSAL-FOLIO) escogidas a
    ''' mano, con su vehiculo y su chofer si se dan. Solo las remisiones de logistica llevan
    ''' carta porte. El folio es una huella de las remisiones, el vehiculo y el chofer.
    ''' </summary>
    Public Shared Function DesdeRemisiones(remisiones As List(Of String),
                                           vehiculoId As Integer, choferId As Integer, usuarioId As Integer, empresaId As Integer) As CartaPorteDTO
        Dim lista = If(remisiones, New List(Of String))
        ' Entries are trimmed, blanks are dropped, and exact duplicates are removed. The sort
        ' gives the folio hash below a fixed input order.
        Dim remisionesEmbarque = lista.Select(Function(x) If(x, "").Trim()).Where(Function(x) x <> "").Distinct().OrderBy(Function(x) x).ToList()
        If remisionesEmbarque.Count = 0 Then Throw New InvalidOperationException("Escoge al menos una remision.")
        Dim buscadas As New List(Of (sucursal As String, folio As String))
        For Each r In remisionesEmbarque
            ' The split is at the first hyphen, so the folio may itself contain hyphens: "L-12-B"
            ' gives branch "L" and folio "12-B". An entry starting or ending with the hyphen is
            ' rejected.
            Dim g = r.IndexOf("-"c)
            If g <= 0 OrElse g = r.Length - 1 Then Throw New InvalidOperationException("Remision invalida '" & r & "': debe ser SUCURSAL-FOLIO.")
            buscadas.Add((r.Substring(0, g), r.Substring(g + 1)))
        Next
        '--- Solo logistica: se descarta toda remision que no sea de la sucursal de logistica.
        Dim bitLogistica As String = CartaPorteOrigen.Actual.SucursalLogistica()
        ' Delivery notes from other branches are dropped silently here. There is an error only
        ' when none are left.
        Dim encontradas = buscadas.Where(Function(r) r.sucursal = bitLogistica).ToList()
        If encontradas.Count = 0 Then Throw New InvalidOperationException($"Ninguna remision es de logistica (sucursal {bitLogistica} de {CartaPorteOrigen.Actual.Nombre}): solo esas llevan carta porte.")
        Dim ecoVeh As String = "", placaVeh As String = "", codChof As String = "", rfcChof As String = "", nomChof As String = ""
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            If vehiculoId > 0 Then
                Dim dv = Consultar(conn, Nothing, "SELECT COALESCE(numero_economico,'') eco, COALESCE(placa,'') placa FROM log_vehiculos WHERE id=@i", "@i", vehiculoId)
                If dv.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el vehiculo {vehiculoId}.")
                ecoVeh = Txt(dv.Rows(0), "eco")
                placaVeh = Txt(dv.Rows(0), "placa")
            End If
            If choferId > 0 Then
                Dim dc = Consultar(conn, Nothing, "SELECT COALESCE(codigo,'') cod, COALESCE(rfc,'') rfc, COALESCE(nombre,'') nom FROM log_choferes WHERE id=@i", "@i", choferId)
                If dc.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el chofer {choferId}.")
                codChof = Txt(dc.Rows(0), "cod")
                rfcChof = Txt(dc.Rows(0), "rfc")
                nomChof = Txt(dc.Rows(0), "nom")
            End If
        End Using
        Dim leido = CartaPorteOrigen.Actual.DeRemisiones(encontradas)
        ' The key uses only the logistics delivery notes, already trimmed, deduplicated and
        ' sorted, plus the vehicle and driver ids (0 when not given). Picking the same set in
        ' another order gives the same key, for example "L-100|L-101|5|0".
        Dim llave = String.Join("|", encontradas.Select(Function(r) r.sucursal & "-" & r.folio)) & "|" & vehiculoId & "|" & choferId
        Using hasher = SHA1.Create()
            ' The folio is the first 12 uppercase hex characters of the SHA-1 of the key, so it is
            ' always "REM-" plus 12 characters, 16 in all. A different vehicle or driver with the
            ' same delivery notes gives a different folio.
            leido.Folio = "REM-" & BitConverter.ToString(hasher.ComputeHash(Text.Encoding.UTF8.GetBytes(llave))).Replace("-", "").Substring(0, 12)
        End Using
        ' Unlike a shipment, hand-picked delivery notes have no date of their own, so the waybill
        ' takes the current time.
        leido.Fecha = DateTime.Now : leido.VehiculoClave = ecoVeh : leido.PlacaTractor = placaVeh : leido.ChoferClave = codChof : leido.ChoferRfc = rfcChof : leido.Chofer = nomChof
        leido.Kilos = leido.Partidas.Sum(Function(p) p.Kilos)
        Dim dto = Armar(leido, usuarioId, empresaId)
        ' When Armar brings back no delivery notes, the chosen ones are attached and the waybill
        ' is saved again in its own transaction.
        If dto.Remisiones.Count = 0 Then
            dto.Remisiones = encontradas.Select(Function(r) r.sucursal & "-" & r.folio).ToList()
            Using conn = Conexion.ObtenerConexion()
                conn.Open()
                Using tx = conn.BeginTransaction()
                    Guardar(conn, tx, dto, Nothing, usuarioId)
                    tx.Commit()
                End Using
            End Using
        End If
        Return dto
    End Function

End Class

' Implements the carta-first flow for a carta porte: a draft is created blank, remisiones are
' linked to it, and a shipment is generated from it. The carta's state is carried in
' EmbarqueOrigen and Remisiones. EmbarqueOrigen holds either the random MAN- folio or
' PrefijoEmbarqueTeltarel followed by the shipment id. Remisiones holds SUCURSAL-FOLIO keys. Each
' step loads or builds the DTO, persists it with Guardar inside a transaction, and writes the
' Bitacora entry only after commit. Only a BORRADOR carta can take remisiones or produce a
' shipment, and a shipment can be generated once, because its prefix then blocks a second call.
Imports System.Security.Cryptography
Imports Npgsql

Partial Public NotInheritable Class CartaPortePos

    ''' <summary>
    ''' De una carta porte en borrador nace su embarque (RPN-{id}): toma vehiculo,
    ''' chofer y fecha de la carta y carga las facturas (RP-folio) que la carta
    ''' ampara. La carta queda ligada al embarque y a su primer tramo de ida. DB.Tx.
    ''' </summary>
    Public Shared Function GenerarEmbarque(cartaId As Long, sucursalId As Integer, usuarioId As Integer) As Integer
        ' Detalle reloads the carta from the database, so the checks below run against saved state
        ' rather than anything the caller holds.
        Dim dto = Detalle(cartaId)
        If dto Is Nothing Then Throw New InvalidOperationException($"No existe la carta porte {cartaId}.")
        If dto.Estatus <> "BORRADOR" Then _
            Throw New InvalidOperationException($"La carta porte esta {dto.Estatus}: el embarque se genera mientras es borrador.")
        If dto.EmbarqueOrigen.StartsWith(PrefijoEmbarqueTeltarel, StringComparison.Ordinal) Then _
            Throw New InvalidOperationException($"La carta porte ya tiene su embarque ({dto.EmbarqueOrigen}).")
        ' Cartas created by NuevaEnBlanco carry a MAN- folio and may pass without remisiones here.
        ' They still fail at the facturas check below unless an RP- key was linked.
        Dim capturada = dto.EmbarqueOrigen.StartsWith("MAN-", StringComparison.Ordinal)
        If dto.Remisiones.Count = 0 AndAlso Not capturada Then _
            Throw New InvalidOperationException("Esta carta porte no nacio de remisiones ni se capturo en blanco: su embarque ya existe o se captura aparte.")
        If dto.VehiculoId <= 0 Then _
            Throw New InvalidOperationException("Falta la unidad: escoge el vehiculo en la carta porte antes de generar el embarque.")
        If dto.ChoferId <= 0 Then _
            Throw New InvalidOperationException("Falta el chofer: escogelo en la carta porte antes de generar el embarque.")

        ' Los documentos que el viaje carga: las facturas (RP-folio) que la carta
        ' porte ampara, cada una una sola vez.
        Dim facturas = dto.Remisiones.Select(Function(k) k.Split("-"c)).
            Where(Function(p) p.Length = 2 AndAlso p(0) = "RP").Select(Function(p) CLng(p(1))).Distinct().ToList()
        ' facturas keeps only keys that split into exactly two parts with "RP" first,
        ' deduplicated. For example, "RP-105", "RP-105" and "S1-7" yield just [105], while
        ' "RP-1-2" is skipped.
        If facturas.Count = 0 Then _
            Throw New InvalidOperationException("Esta carta porte no ampara documentos de TELTAREL: liga sus remisiones o facturas antes de generar el embarque.")
        ' The shipment is registered through its own call before the transaction below opens, so
        ' rolling back that transaction does not undo it. The date passed is the carta's date with
        ' the time dropped.
        Dim embarqueId = LogisticaPos.RegistrarEmbarque(sucursalId, dto.VehiculoId, dto.ChoferId, dto.Fecha.Date,
                facturas, "Generado desde la carta porte " & cartaId,
                usuarioId, Nothing, "SOLO_IDA", "PROPIO", Nothing, 0D, Nothing)
        ' If the prefix plus id is 42, this replaces the MAN- folio. The prefix check above then
        ' rejects a repeat, and LigarRemisiones parses the 42 back to link later remisiones.
        dto.EmbarqueOrigen = PrefijoEmbarqueTeltarel & embarqueId
        Using c = Conexion.ObtenerConexion()
            c.Open()
            Using t = c.BeginTransaction()
                Guardar(c, t, dto, Nothing, usuarioId)
                ' la carta guarda su embarque y el primer tramo de ida de este.
                Using cmd As New NpgsqlCommand("UPDATE log_cartas_porte SET embarque_id=@e, tramo_id=(SELECT id FROM log_embarques_tramos WHERE embarque_id=@e AND tipo='IDA' ORDER BY orden LIMIT 1) WHERE id=@c", c, t)
                    cmd.Parameters.AddWithValue("@e", embarqueId)
                    cmd.Parameters.AddWithValue("@c", cartaId)
                    ' If the shipment has no IDA tramo, the subquery yields no row and tramo_id is
                    ' set to NULL. The embarque_id is still stored.
                    cmd.ExecuteNonQuery()
                End Using
                ' One commit covers both the Guardar of the new EmbarqueOrigen and the link
                ' update, so the carta never keeps one without the other.
                t.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("MODIFICAR", "log_cartas_porte", cartaId, $"Embarque {embarqueId} generado desde la carta porte")
        Return embarqueId
    End Function

    ''' <summary>
    ''' Creacion en blanco (flujo carta primero): la carta nace como borrador con
    ''' folio MAN-, con el vehiculo, chofer, origen, destino, mercancia y receptor
    ''' escogidos; las remisiones se ligan despues con LigarRemisiones. DB.Tx.
    ''' </summary>
    Public Shared Function NuevaEnBlanco(req As CartaPorteNuevaRequestDTO, usuarioId As Integer, empresaId As Integer) As CartaPorteDTO
        ' A null request behaves as one with all ids at zero, so no catalog row is read and no
        ' destination or mercancia is added.
        If req Is Nothing Then req = New CartaPorteNuevaRequestDTO()
        Dim leido As New EmbarqueCartaPorteLeido()
        Using sha = SHA1.Create()
            ' The folio is the SHA1 of a fresh GUID, written as hex with the dashes stripped and
            ' cut to 12 characters. It therefore differs on every call.
            leido.Folio = "MAN-" & BitConverter.ToString(sha.ComputeHash(Guid.NewGuid().ToByteArray())).Replace("-", "").Substring(0, 12)
        End Using
        leido.Fecha = Date.Now
        Using c = Conexion.ObtenerConexion()
            c.Open()
            ' The vehicle and driver fields are filled only when an id above zero is given. An
            ' unknown id throws before anything is saved.
            If req.VehiculoId > 0 Then
                Dim r = Consultar(c, Nothing, "SELECT COALESCE(numero_economico,'') eco, COALESCE(placa,'') placa FROM log_vehiculos WHERE id=@i", "@i", req.VehiculoId)
                If r.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el vehiculo {req.VehiculoId}.")
                leido.VehiculoClave = Txt(r.Rows(0), "eco")
                leido.PlacaTractor = Txt(r.Rows(0), "placa")
            End If
            If req.ChoferId > 0 Then
                Dim ch = Consultar(c, Nothing, "SELECT COALESCE(codigo,'') cod, COALESCE(rfc,'') rfc, COALESCE(nombre,'') nom FROM log_choferes WHERE id=@i", "@i", req.ChoferId)
                If ch.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el chofer {req.ChoferId}.")
                leido.ChoferClave = Txt(ch.Rows(0), "cod")
                leido.ChoferRfc = Txt(ch.Rows(0), "rfc")
                leido.Chofer = Txt(ch.Rows(0), "nom")
            End If
        End Using
        leido.Kilos = req.PesoKg
        Dim dto = Armar(leido, usuarioId, empresaId)
        ' Any warnings Armar produced are discarded, so a blank carta starts with no Avisos.
        dto.Avisos.Clear()
        Using c = Conexion.ObtenerConexion()
            c.Open()
            Dim origen As UbicacionCartaPorteDTO = Nothing
            ' A chosen origin replaces any origin Armar produced and goes first in the list. It
            ' keeps the earlier origin's time if there was one, otherwise now. Without OrigenId,
            ' Armar's origin, if any, stays.
            If req.OrigenId > 0 Then
                Dim r = Consultar(c, Nothing, "SELECT * FROM log_ubicaciones_cp WHERE id=@i", "@i", req.OrigenId)
                If r.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el origen {req.OrigenId}.")
                Dim u = UbicacionDe(r.Rows(0), "Origen")
                Dim prev = dto.Ubicaciones.FirstOrDefault(Function(e) e.Tipo = "Origen")
                u.FechaHora = If(prev IsNot Nothing, prev.FechaHora, Date.Now)
                dto.Ubicaciones.RemoveAll(Function(e) e.Tipo = "Origen")
                dto.Ubicaciones.Insert(0, u)
                origen = u
            Else
                origen = dto.Ubicaciones.FirstOrDefault(Function(e) e.Tipo = "Origen")
            End If
            ' Destinations are always cleared and are re-added only when DestinoId is given, so
            ' Armar's destination never survives.
            dto.Ubicaciones.RemoveAll(Function(e) e.Tipo = "Destino")
            If req.DestinoId > 0 Then
                Dim r = Consultar(c, Nothing, "SELECT * FROM log_ubicaciones_cp WHERE id=@i", "@i", req.DestinoId)
                If r.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe el destino {req.DestinoId}.")
                Dim u = UbicacionDe(r.Rows(0), "Destino")
                ' Km is looked up only when the origin has a catalog id and a route row exists.
                ' Otherwise u.Km keeps what UbicacionDe set.
                If origen IsNot Nothing AndAlso origen.UbicacionId > 0 Then
                    Dim km = Escalar(c, Nothing, "SELECT km FROM log_rutas_cp WHERE origen_id=@o AND destino_id=@d", "@o", origen.UbicacionId, "@d", u.UbicacionId)
                    If km IsNot Nothing Then u.Km = Convert.ToDecimal(km)
                End If
                Dim salida = If(origen IsNot Nothing, origen.FechaHora, Date.Now)
                ' Arrival is departure plus km/60 rounded up, with a floor of one hour. For
                ' example, 250 km gives ceil(4.17) = 5 hours, and 0 km gives 1 hour.
                u.FechaHora = salida.AddHours(Math.Max(1, Math.Ceiling(CDbl(u.Km) / 60)))
                dto.Ubicaciones.Add(u)
            End If
            ' At most one mercancia results: the catalog item with the weight as its quantity, or
            ' a bare weight line if only PesoKg is positive, or none at all.
            dto.Mercancias.Clear()
            If req.MercanciaId > 0 Then
                Dim r = Consultar(c, Nothing, "SELECT * FROM log_mercancias_cp WHERE id=@i", "@i", req.MercanciaId)
                If r.Rows.Count = 0 Then Throw New InvalidOperationException($"No existe la mercancia {req.MercanciaId}.")
                Dim m = r.Rows(0)
                dto.Mercancias.Add(New MercanciaCartaPorteDTO() With {
                    .MercanciaId = CInt(m("id")), .ClaveSat = Txt(m, "clave_sat"), .Descripcion = Txt(m, "descripcion"),
                    .ClaveUnidad = Txt(m, "clave_unidad"), .MaterialPeligroso = CBool(m("material_peligroso")),
                    .ClaveMaterialPeligroso = Txt(m, "clave_material_peligroso"), .Embalaje = Txt(m, "embalaje"),
                    .Cantidad = req.PesoKg, .PesoKg = req.PesoKg})
            ElseIf req.PesoKg > 0 Then
                dto.Mercancias.Add(New MercanciaCartaPorteDTO() With {.Cantidad = req.PesoKg, .PesoKg = req.PesoKg})
            End If
            dto.Clase = ClaseTraslado
            dto.Tipo = "I"
            dto.Concepto = ClaseFlete
            dto.MetodoPago = "PPD"
            dto.FormaPago = "99"
            ' The RFC is trimmed and uppercased before ReceptorDe resolves it. Without an RFC, the
            ' receptor stays blank with use G03.
            If Not String.IsNullOrWhiteSpace(req.ReceptorRfc) Then
                ReceptorDe(c, dto, New DestinoEmbarqueLeido() With {.Rfc = req.ReceptorRfc.Trim().ToUpperInvariant()})
            Else
                dto.ReceptorRfc = "" : dto.ReceptorNombre = "" : dto.ReceptorRegimen = "" : dto.ReceptorCp = ""
                dto.ReceptorUsoCfdi = "G03"
            End If
            Importes(dto, 0.01D, Not Configuracion().SimbolicoConImpuestos)
            ' Validar runs before the transaction opens, so a validation error leaves nothing
            ' saved.
            Validar(dto, Nothing)
            Using t = c.BeginTransaction()
                Guardar(c, t, dto, Nothing, usuarioId)
                t.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("MODIFICAR", "log_cartas_porte", dto.Id, $"Carta porte en blanco {dto.EmbarqueOrigen} (flujo carta primero)")
        Return dto
    End Function

    ''' <summary>
    ''' Carta primero: liga a una carta en BORRADOR las remisiones (SUCURSAL-FOLIO)
    ''' que amparan el viaje, sumadas a las que ya traiga. Si la carta ya tiene su
    ''' embarque (RPN-), cada remision se liga a el. Si el peso de las remisiones no
    ''' cuadra con el de la carta queda un aviso; lo capturado manda. DB.Tx.
    ''' </summary>
    Public Shared Function LigarRemisiones(cartaId As Long, remisiones As List(Of String), usuarioId As Integer) As CartaPorteDTO
        Dim dto = Detalle(cartaId)
        If dto Is Nothing Then Throw New InvalidOperationException($"No existe la carta porte {cartaId}.")
        If dto.Estatus <> "BORRADOR" Then _
            Throw New InvalidOperationException($"La carta porte esta {dto.Estatus}: solo un borrador admite remisiones.")
        Dim nuevas As New List(Of (String, String))
        ' A null list counts as empty and ends in the "at least one" error below.
        For Each k In If(remisiones, New List(Of String)())
            ' Each key must split into exactly two non-blank parts. A null entry becomes "" and is
            ' rejected, and so are "S1-" and "S1-2-3".
            Dim p = (If(k, "")).Trim().Split("-"c)
            If p.Length <> 2 OrElse p(0).Trim() = "" OrElse p(1).Trim() = "" _
                Then Throw New ArgumentException($"Remision no valida: '{k}' (va SUCURSAL-FOLIO).")
            Dim par = (p(0).Trim(), p(1).Trim())
            ' Repeats within the request and keys already on the carta are skipped. If every key
            ' was a repeat, nuevas is empty and the call throws.
            If Not nuevas.Contains(par) AndAlso Not dto.Remisiones.Contains(p(0).Trim() & "-" & p(1).Trim()) Then nuevas.Add(par)
        Next
        If nuevas.Count = 0 Then Throw New InvalidOperationException("Escoge al menos una remision nueva.")
        ' el origen entrega las remisiones existentes y no canceladas con sus
        ' cantidades; las que no entrega se rechazan.
        Dim foto = CartaPorteOrigen.Actual.FotoRemisiones(nuevas)
        ' Any requested pair that FotoRemisiones did not return fails the whole call, so no
        ' partial link happens.
        Dim rechazadas = nuevas.Where(Function(p) Not foto.Any(Function(f) f.Item1 = p.Item1 AndAlso f.Item2 = p.Item2)).ToList()
        If rechazadas.Count > 0 _
            Then Throw New InvalidOperationException($"Estas remisiones no existen en {CartaPorteOrigen.Actual.Nombre} o estan canceladas: " &
                                                     String.Join(", ", rechazadas.Select(Function(p) p.Item1 & "-" & p.Item2)) & ".")
        Dim embarque = 0
        ' embarque stays 0 when EmbarqueOrigen lacks the prefix (a MAN- carta) or the rest is not
        ' an integer. In that case remisiones attach only to the carta.
        If dto.EmbarqueOrigen.StartsWith(PrefijoEmbarqueTeltarel, StringComparison.Ordinal) Then Integer.TryParse(dto.EmbarqueOrigen.Substring(PrefijoEmbarqueTeltarel.Length), embarque)
        Using c = Conexion.ObtenerConexion()
            c.Open()
            Using t = c.BeginTransaction()
                For Each r In foto
                    ' A non-Nothing result throws inside the transaction, so no remision from this
                    ' call is linked or added.
                    Dim ya = CartaPorteOrigen.Actual.EmbarqueQueLleva(c, t, r.Item1, r.Item2, embarque)
                    If ya IsNot Nothing _
                        Then Throw New InvalidOperationException($"La remision {r.Item1}-{r.Item2} ya va en el embarque {Convert.ToString(ya)}.")
                    ' si la carta ya tiene su embarque, la remision se liga a el.
                    If embarque > 0 Then CartaPorteOrigen.Actual.LigarAEmbarque(c, t, embarque, r, usuarioId)
                    ' Keys are stored in the same SUCURSAL-FOLIO form that GenerarEmbarque later
                    ' splits on '-'.
                    dto.Remisiones.Add(r.Item1 & "-" & r.Item2)
                Next
                ' un desfase de peso entre las remisiones y la carta solo se avisa;
                ' lo capturado manda.
                Dim suma = CartaPorteOrigen.Actual.FotoRemisiones(dto.Remisiones.Select(Function(k) k.Split("-"c)).
                    Where(Function(p) p.Length = 2).Select(Function(p) (p(0), p(1))).ToList()).Sum(Function(f) f.Item7)
                ' suma comes from a second FotoRemisiones call over all of the carta's remisiones,
                ' old and new, using Item7 as the weight. carta is the total mercancia weight.
                Dim carta = dto.Mercancias.Sum(Function(m) m.PesoKg)
                ' The old weight warning is removed first, so at most one current warning remains.
                dto.Avisos.RemoveAll(Function(a) a.StartsWith("Remisiones ligadas", StringComparison.Ordinal))
                If carta > 0 AndAlso Math.Abs(suma - carta) > 0.5D Then _
                    dto.Avisos.Add($"Remisiones ligadas: pesan {suma:N0} kg y la carta dice {carta:N0} kg (lo capturado manda; ajustalo si hace falta).")
                ' The comparison tolerates 0.5 kg and is skipped when the carta has no weight. For
                ' example, 1000.3 against 1000 adds no warning.
                Guardar(c, t, dto, Nothing, usuarioId)
                t.Commit()
            End Using
        End Using
        ' The Bitacora entry lists only the remisiones added by this call.
        Bitacora.RegistrarBitacora("MODIFICAR", "log_cartas_porte", cartaId, "Remisiones ligadas: " & String.Join(", ", nuevas.Select(Function(p) p.Item1 & "-" & p.Item2)))
        ' The carta is re-read after commit, so the caller sees what was saved rather than the
        ' in-memory DTO.
        Return Detalle(cartaId)
    End Function

End Class

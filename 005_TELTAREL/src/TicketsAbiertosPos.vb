Imports Npgsql
Imports System.Text.Json

Public Module TicketsAbiertosPos

    ' Tickets que NO son una venta: quedan en pantalla reservados para seguir
    ' capturando en una venta nueva y cobrarlos en el pedido en que llegue el
    ' "totis". Cada uno es una fila en ven_tickets_abiertos (tabla del store
    ' v2.1, columnas minimas + surtidor_id y enviado_en del store v2.2: el
    ' surtidor y la marca "Enviar" que el vendedor prende al guardar, para
    ' que la cola de envios los levante sin que la cajera lo firme).
    '
    ' Ciclo de vida (en los finales queda fechado un cuando y el ticket ya no
    ' aparece en la lista):
    '   ABIERTO  -> al guardarse (o al pasarlo desde otra caja).
    '   EN_CAJA  -> al retomarse en una venta; vuelve a ABIERTO si se vuelve a
    '               guardar o si se cierra el turno sin cobrarlo.
    '   COBRADO  (final) -> cuando entra a la venta que lo cobra. Historial
    '               puro, no se borra ni se muestra.
    '   DESCARTADO (final) -> el vendedor o la cajera lo tira, con motivo
    '               anotado en bitacora.
    ' Actor: anclado al turno abierto de la caja del equipo (SucursalDeSesionAbierta).
    '
    ' Visibilidad por caja: en modo SERVIDOR solo se listan los tickets que la
    ' caja del equipo guardo y los que le entran por convertido (caja_sesion_id
    ' = el turno). En modo COMPARTIDO todas las cajas comparten la misma
    ' lista de la sucursal. El comparador de caja cae al id de la caja (las
    ' filas legacy sin caja_sesion_id no se pierden). Retomar, descartar,
    ' renombrar y pasar a otra caja exigen estar en la misma "bolsa": en modo
    ' servidor el ticket de OTRA caja no se puede tocar aunque lo conozcas.

    ' ---------------------------------------------------------------- SECCION: constantes y opciones json

    Public Const EstadoAbierto As String = "ABIERTO"
    Public Const EstadoEnCaja As String = "EN_CAJA"
    Public Const ModoCompartido As String = "COMPARTIDO"

    ''' <summary>
    ''' Case-insensitive names let rows bind whatever casing the property names were written with.
    ''' </summary>
    Private ReadOnly OpcionesJson As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True
    }

    ' ---------------------------------------------------------------- SECCION: alcance por caja

    '   Determina qué tickets ve ESTE equipo. Devuelve la caja del equipo (o
    ' cero si el turno no tiene caja) y escribe en veTodos si el modo de la
    ' caja es compartido (True: ve la lista completa de la sucursal). En modo
    ' servidor todo filtro por caja usa el mismo comparador: caja_sesion_id
    ' del ticket = el turno, o bien COALESCE del caja_id del turno al de la
    ' caja (las filas antiguas sin caja_sesion_id caen por la caja y se
    ' siguen viendo).
    Private Function CajaYAlcance(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                  cajaSesionId As Long, ByRef veTodos As Boolean) As Integer
        Using cmd As New NpgsqlCommand("SELECT s.caja_id, COALESCE(c.modo_tickets, 'SERVIDOR') " &
                                       "FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id " &
                                       "WHERE s.id = @s", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("La sesion de caja no existe.")
                ' The comparison is exact and case-sensitive. A box with no mode, or with any
                ' value other than ModoCompartido, behaves as SERVIDOR.
                veTodos = rd.GetString(1) = ModoCompartido
                ' A session without a box returns 0. In Listar that then matches tickets whose own
                ' session also has no box.
                Return If(rd.IsDBNull(0), 0, rd.GetInt32(0))
            End Using
        End Using
    End Function

    '   En modo servidor blinda tocar un ticket de otra caja: retomar
    ' cambiaria su caja_sesion_id y descartarlo dejaria el motivo en la
    ' bitacora de otra caja. Asi que solo los toca su dueno (o, por datos
    ' viejos, otro turno de la misma caja); en compartido todos son comunes.
    Private Sub ExigirVisible(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                              sesionDelTicket As Long, cajaSesionId As Long)
        Dim veTodos As Boolean
        Dim cajaDe As Integer = CajaYAlcance(cn, tx, cajaSesionId, veTodos)
        If veTodos OrElse sesionDelTicket = cajaSesionId Then Return

        ' -1 never equals a box id or 0, so a ticket whose session row is missing fails the check.
        ' A session without a box reads 0 and matches a current turn that also has no box.
        Dim cajaDueno As Integer = -1
        Using cmd As New NpgsqlCommand("SELECT COALESCE(caja_id, 0) FROM ven_caja_sesiones WHERE id = @s", cn, tx)
            cmd.Parameters.AddWithValue("@s", sesionDelTicket)
            Dim r As Object = cmd.ExecuteScalar()
            If r IsNot Nothing AndAlso Not IsDBNull(r) Then cajaDueno = Convert.ToInt32(r)
        End Using
        ' A different turn of the same box passes, which keeps older rows reachable after a turn
        ' change.
        If cajaDueno <> cajaDe Then Throw New InvalidOperationException("Ese ticket lo guardo otra caja y esta caja solo ve los suyos.")
    End Sub

    ' ---------------------------------------------------------------- SECCION: lectura

    Public Function Listar(sucursalId As Integer, cajaSesionId As Long) As List(Of TicketAbiertoDTO)
        Dim veTodos As Boolean
        Dim lista As New List(Of TicketAbiertoDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim miCaja As Integer = CajaYAlcance(cn, Nothing, cajaSesionId, veTodos)

            ' Only the two live states are listed. The ordering by creado_en and then id keeps the
            ' list stable when two tickets share a timestamp.
            Using cmd As New NpgsqlCommand("
SELECT t.id, t.nombre, t.cliente_id, t.total, t.estado, t.caja_sesion_id, COALESCE(c.codigo::text,''), COALESCE(u.nombre,''),
       jsonb_array_length(t.renglones), t.actualizado_en
FROM ven_tickets_abiertos t
LEFT JOIN ven_caja_sesiones s ON s.id = t.caja_sesion_id
LEFT JOIN cat_cajas c ON c.id = s.caja_id
LEFT JOIN sis_usuarios u ON u.id = t.usuario_id
WHERE t.sucursal_id = @s AND t.estado IN ('ABIERTO','EN_CAJA')
  AND (@todos OR t.caja_sesion_id = @ses OR COALESCE(s.caja_id, 0) = @caja)
ORDER BY t.creado_en, t.id", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@todos", veTodos)
                cmd.Parameters.AddWithValue("@ses", cajaSesionId)
                cmd.Parameters.AddWithValue("@caja", miCaja)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim estado As String = rd.GetString(4)
                        Dim sesTicket As Long = rd.GetInt64(5)
                        lista.Add(New TicketAbiertoDTO With {
                            .Id = rd.GetInt64(0),
                            .Nombre = rd.GetString(1),
                            .ClienteId = If(rd.IsDBNull(2), CType(Nothing, Integer?), rd.GetInt32(2)),
                            .Total = rd.GetDecimal(3),
                            .Estado = estado,
                            .CajaSesionId = sesTicket,
                            .CajaCodigo = rd.GetString(6),
                            .UsuarioNombre = rd.GetString(7),
                            .Renglones = rd.GetInt32(8),
                            .Guardado = rd.GetDateTime(9).ToString("dd/MM HH:mm", Globalization.CultureInfo.InvariantCulture),
                            .Disponible = (estado = EstadoAbierto) OrElse sesTicket = cajaSesionId
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    '   Sesiones de caja ABIERTAS de la sucursal menos la propia: a donde el
    ' vendedor pasa un ticket cargado de baja. Con quien lo abrio para orientar.
    Public Function CajasDestino(sucursalId As Integer, cajaSesionId As Long) As List(Of CajaDestinoTicketDTO)
        Dim lista As New List(Of CajaDestinoTicketDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' ORDER BY 2 sorts by the label column as text, so box "10" comes before box "2".
            Using cmd As New NpgsqlCommand("
SELECT s.id, COALESCE(c.codigo::text, 'Caja'), COALESCE(u.nombre, '')
FROM ven_caja_sesiones s
LEFT JOIN cat_cajas c ON c.id = s.caja_id
LEFT JOIN sis_usuarios u ON u.id = s.usuario_apertura_id
WHERE s.sucursal_id = @s AND s.estatus = 'ABIERTA' AND s.id <> @mi
ORDER BY 2", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@mi", cajaSesionId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New CajaDestinoTicketDTO With {
                            .CajaSesionId = rd.GetInt64(0),
                            .Etiqueta = rd.GetString(1) &
                                        If(rd.GetString(2) = "", "", " · " & rd.GetString(2))
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function Guardar(req As GuardarTicketAbiertoRequestDTO) As TicketAbiertoDTO
        If req Is Nothing Then Throw New ArgumentException("Falta el ticket.")

        '   Sólo entran renglones validos: con artículo y con cantidad.
        Dim renglones As List(Of TicketRenglonDTO) =
            If(req.Renglones, New List(Of TicketRenglonDTO)).
            Where(Function(r) r IsNot Nothing AndAlso r.ArticuloId > 0 AndAlso r.Cantidad > 0D).ToList()
        If renglones.Count = 0 Then Throw New InvalidOperationException("El ticket esta vacio: no hay nada que guardar.")

        Dim nombre As String = If(req.Nombre, "").Trim()
        ' The 80-character cut matches Renombrar and NombrePorDefecto.
        If nombre.Length > 80 Then nombre = nombre.Substring(0, 80)

        Dim renglonesJson As String = JsonSerializer.Serialize(renglones)
        Dim id As Long

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' This also requires the machine to be linked to the turn, unlike the transfer
                ' destination.
                Dim sucursalId As Integer = SucursalDeSesionAbierta(cn, tx, req.CajaSesionId)

                If req.Id.HasValue Then
                    ' Actualizar: snapshot nuevo, el ciclo vuelve a ABIERTO
                    ' (guardar un ticket que entro en caja lo revuelve). Solo si
                    ' sigue ABIERTO o esta EN_CAJA en este mismo turno. Guarda de
                    ' sucursal: un ticket de otro local o eliminado responde 0.
                    Using cmd As New NpgsqlCommand("
UPDATE ven_tickets_abiertos
   SET estado = 'ABIERTO', caja_sesion_id = @ses, usuario_id = @u, nombre = COALESCE(NULLIF(@n, ''), nombre),
       cliente_id = @c, total = @t, renglones = @r, actualizado_en = CURRENT_TIMESTAMP,
       surtidor_id = COALESCE(@sur, surtidor_id),
       enviado_en = CASE WHEN @env THEN CURRENT_TIMESTAMP ELSE enviado_en END
 WHERE id = @id AND sucursal_id = @suc AND (estado = 'ABIERTO' OR (estado = 'EN_CAJA' AND caja_sesion_id = @ses))", cn, tx)
                        cmd.Parameters.AddWithValue("@id", req.Id.Value)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        ParametrosComunes(cmd, req, nombre, renglonesJson)
                        If cmd.ExecuteNonQuery() = 0 Then
                            Throw New InvalidOperationException(MotivoNoDisponible(cn, tx, req.Id.Value, req.CajaSesionId))
                        End If
                    End Using
                    id = req.Id.Value
                    ' With an empty name the UPDATE keeps the stored one through NULLIF and
                    ' COALESCE. It is read back so the log and the response carry the real name.
                    If nombre = "" Then nombre = NombreDe(cn, tx, id)
                Else
                    If nombre = "" Then nombre = NombrePorDefecto(cn, tx, sucursalId, req.ClienteId)
                    Using cmd As New NpgsqlCommand("
INSERT INTO ven_tickets_abiertos (sucursal_id, caja_sesion_id, usuario_id, nombre, cliente_id, total, renglones, surtidor_id, enviado_en)
VALUES (@suc, @ses, @u, @n, @c, @t, @r, @sur, CASE WHEN @env THEN CURRENT_TIMESTAMP ELSE NULL END) RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        ParametrosComunes(cmd, req, nombre, renglonesJson)
                        id = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using
                End If
                ' The commit comes before the log entry. If logging fails, the ticket stays saved.
                tx.Commit()
            End Using
        End Using

        '   Bitacora SIN caja (fuera de la transaccion): son movimientos
        ' frecuentes del dia a dia del vendedor y se quedan solo para
        ' auditoria, fuera del corte de caja.
        Bitacora.RegistrarBitacora("GUARDAR_TICKET_ABIERTO", "ven_tickets_abiertos", id,
                                   $"{nombre} · {renglones.Count} renglon(es) · {req.Total:N2}")
        ' The response is built from the request, not read back. Total is req.Total as sent, while
        ' the stored total was rounded to 2 decimals.
        Return New TicketAbiertoDTO With {
            .Id = id, .Nombre = nombre, .ClienteId = req.ClienteId,
            .Total = req.Total, .Estado = EstadoAbierto, .CajaSesionId = req.CajaSesionId,
            .Renglones = renglones.Count, .Disponible = True
        }
    End Function

    ' ----------------------------------------------------------- SECCION: carga compartida de columnas

    ' Comandos a mano (como Tickets.InsertarDocumento), por eso se enlazan los
    ' parametros compartidos de Guardar() aqui en vez de con los helpers.
    Private Sub ParametrosComunes(cmd As NpgsqlCommand, req As GuardarTicketAbiertoRequestDTO, nombre As String, json As String)
        ' A surtidor of zero or less goes as NULL. On update COALESCE then keeps the previous
        ' surtidor, so saving without one never clears it.
        cmd.Parameters.Add("@sur", NpgsqlTypes.NpgsqlDbType.Integer).Value =
            If(req.SurtidorId.HasValue AndAlso req.SurtidorId.Value > 0, CType(req.SurtidorId.Value, Object), DBNull.Value)
        ' True stamps enviado_en with the current time. False leaves it unchanged on update, so a
        ' ticket once marked for delivery stays marked.
        cmd.Parameters.AddWithValue("@env", req.Enviado)
        cmd.Parameters.AddWithValue("@ses", req.CajaSesionId)
        cmd.Parameters.AddWithValue("@u", req.UsuarioId)
        cmd.Parameters.AddWithValue("@n", nombre)
        ' Typed as Integer so the NULL case still binds with a type.
        cmd.Parameters.Add("@c", NpgsqlTypes.NpgsqlDbType.Integer).Value =
            If(req.ClienteId.HasValue, CType(req.ClienteId.Value, Object), DBNull.Value)
        ' Math.Round defaults to banker's rounding: 10.125 is stored as 10.12 and 10.135 as 10.14.
        cmd.Parameters.AddWithValue("@t", Math.Round(req.Total, 2))
        ' Declared as Jsonb so the serialized string is sent as jsonb rather than text for the
        ' renglones column.
        cmd.Parameters.Add("@r", NpgsqlTypes.NpgsqlDbType.Jsonb).Value = json
    End Sub

    ' El nombre del cliente o "Ticket N" si no hay a quien. N cuenta los tickets
    ' creados hoy en la sucursal (no es un folio fiscal).
    Private Function NombrePorDefecto(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, clienteId As Integer?) As String
        If clienteId.HasValue Then
            Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_clientes WHERE id = @c", cn, tx)
                cmd.Parameters.AddWithValue("@c", clienteId.Value)
                Dim r As Object = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then
                    Dim nc As String = r.ToString().Trim()
                    Return If(nc.Length > 80, nc.Substring(0, 80), nc)
                End If
            End Using
        End If
        ' Every ticket created today in the branch is counted, whatever its state. With 3 created
        ' today the new one is "Ticket 4".
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) + 1 FROM ven_tickets_abiertos WHERE sucursal_id = @s AND creado_en::date = CURRENT_DATE", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Return "Ticket " & Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    Private Function NombreDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Long) As String
        Using cmd As New NpgsqlCommand("SELECT nombre FROM ven_tickets_abiertos WHERE id = @id", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ' ----------------------------------------------------------- SECCION: texto de tarea de envio

    '   Arma el desglose natural de una lista de envios: el MISMO snapshot que
    ' retomaria la cajera (ven_tickets_abiertos.renglones) pasado por la
    ' plantilla del tipo ENVIO activo. Asi el vendedor prende "Enviar" al
    ' guardar y el ticket aparece solo en Envios a domicilio con su hoja
    ' completa, sin firmar ni reescribir nada. Los renglones cuyo articulo
    ' se vende en kilos suman ademas a la fila de kilos.
    Public Function ConstruirTextoEnvio(ticketId As Long) As String
        Dim enc As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim listas As New Dictionary(Of String, List(Of Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
        Dim partidas As New List(Of Dictionary(Of String, String))
        listas("partidas") = partidas
        Dim json As String = ""
        Dim total As Decimal = 0D
        Dim sucursalId As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
SELECT t.id, t.nombre, t.total, t.renglones::text, t.sucursal_id, t.creado_en,
       COALESCE(cl.nombre,'Publico en general'), COALESCE(su.nombre,''), COALESCE(us.nombre,'')
FROM ven_tickets_abiertos t
LEFT JOIN cat_clientes cl ON cl.id = t.cliente_id
LEFT JOIN cat_surtidores su ON su.id = t.surtidor_id
LEFT JOIN sis_usuarios us ON us.id = t.usuario_id
WHERE t.id = @id", cn)
                cmd.Parameters.AddWithValue("@id", ticketId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Throw New InvalidOperationException("Ese ticket ya no existe.")
                    ' The folio field carries the ticket name, not a numeric id.
                    enc("folio") = rd.GetString(1)
                    total = rd.GetDecimal(2)
                    json = rd.GetString(3)
                    sucursalId = rd.GetInt32(4)
                    ' Date and time come from creado_en, the moment the ticket was first saved.
                    Dim enviadoEn As DateTime = rd.GetDateTime(5)
                    enc("fecha") = enviadoEn.ToString("dd/MM/yyyy")
                    enc("hora") = enviadoEn.ToString("HH:mm")
                    enc("cliente") = rd.GetString(6)
                    enc("surtidor") = rd.GetString(7)
                    enc("usuario") = rd.GetString(8)
                End Using
            End Using
            TicketServerPos.LlenarEncabezadoDeSucursal(cn, sucursalId, enc)
        End Using

        Dim kg As Decimal = 0D
        For Each r As TicketRenglonDTO In JsonSerializer.Deserialize(Of List(Of TicketRenglonDTO))(json, OpcionesJson)
            Dim unidad As String = ""
            Dim info As ArticuloParaVentaDTO = If(r.ArticuloId > 0,
                ArticulosPos.ObtenerInfoParaRenglonVenta(r.ArticuloId), Nothing)
            ' Precio y piezas por UNIDAD DE EXHIBICIÓN: la cifra del ticket es
            ' "2 sandías a $9" (piezas y precio por sandía), no "3 kg a $549";
            ' los kilos reales quedan en la fila TOTAL. Para un piloncillo (sin
            ' unidad alterna, factor 1) piezas y kilos coinciden y nada cambia.
            Dim factor As Decimal = 1D
            If info IsNot Nothing Then
                Dim esAlterna As Boolean = r.UnidadId.HasValue AndAlso info.UnidadAltId > 0 AndAlso
                                           r.UnidadId.Value = info.UnidadAltId
                unidad = If(esAlterna, info.UnidadAltCodigo, info.UnidadBaseCodigo)
                ' Kilos add up only when the base unit starts with KG. Example: 2 in the alternate
                ' unit with factor 1.5 adds 3 kg, while the line still reads 2 at the per-piece
                ' price.
                If esAlterna AndAlso info.FactorConversion > 0 Then factor = info.FactorConversion
                If info.UnidadBaseCodigo.StartsWith("KG", StringComparison.OrdinalIgnoreCase) Then
                    kg += r.Cantidad * factor
                End If
            End If
            partidas.Add(New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"cantidad", r.Cantidad.ToString("0.###")},
                {"unidad", unidad},
                {"descripcion", r.Descripcion},
                {"precio", FormatoPos.Moneda(r.Precio)},
                {"importe", FormatoPos.Moneda(Math.Round(r.Cantidad * r.Precio, 2))}})
        Next

        ' Piezas counts lines, not units: two lines of 5 each print "2".
        enc("piezas") = partidas.Count.ToString("N0", FormatoPos.Proveedor)
        enc("kilos") = FormatoPos.CantidadPrecisa(kg)
        enc("total") = FormatoPos.Moneda(total)

        ' The template is looked up for the active company of the session.
        Dim plantilla As PlantillaTicketPos.PlantillaTicketDTO = PlantillaTicketPos.Obtener("ENVIO", Sesion.EmpresaActivaId)
        If plantilla Is Nothing Then Throw New InvalidOperationException("No hay formato de ticket de envio. Revisa Sistema > Editor de tickets.")
        Return PlantillaTicketPos.Render(plantilla, enc, listas)
    End Function

    ' ----------------------------------------------------------- SECCION: acciones

    '   Retomar: el ticket ABIERTO pasa a EN_CAJA en la caja que lo reclama
    ' (queda bloqueado para las demas en los dos modos) y se devuelve re-
    ' cotizado al catalogo de hoy: cada renglon lleva los dos precios para
    ' que la pantalla pueda reconciliar, mas avisos. Los tickets de kit
    ' vuelven a salir de la explosion viva. Entre guardar y retomar no hay
    ' bloqueo de articulo; el bloqueo de EN_CAJA solo abarca la reserva.
    Public Function Retomar(id As Long, req As RetomarTicketRequestDTO) As TicketRetomadoDTO
        If req Is Nothing Then Throw New ArgumentException("Falta la caja que retoma el ticket.")
        Dim resultado As New TicketRetomadoDTO With {.Id = id}
        Dim renglonesJson As String = Nothing
        Dim sucursalId As Integer

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                sucursalId = SucursalDeSesionAbierta(cn, tx, req.CajaSesionId)
                Dim estado As String = Nothing, sesionDelTicket As Long, sucursalDelTicket As Integer
                ' FOR UPDATE locks the row until commit. If two boxes retake the same ticket at
                ' once, the second one waits, then reads EN_CAJA with the first box's session and
                ' gets the message that names that box.
                Using cmd As New NpgsqlCommand("SELECT nombre, cliente_id, renglones::text, estado, caja_sesion_id, sucursal_id FROM ven_tickets_abiertos WHERE id = @id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd = cmd.ExecuteReader()
                        If Not rd.Read() Then Throw New InvalidOperationException("Ese ticket ya no existe.")
                        resultado.Nombre = rd.GetString(0)
                        resultado.ClienteId = If(rd.IsDBNull(1), CType(Nothing, Integer?), rd.GetInt32(1))
                        renglonesJson = rd.GetString(2)
                        estado = rd.GetString(3)
                        sesionDelTicket = rd.GetInt64(4)
                        sucursalDelTicket = rd.GetInt32(5)
                    End Using
                End Using
                If sucursalDelTicket <> sucursalId Then Throw New InvalidOperationException("Ese ticket es de otra sucursal.")
                ' En modo servidor el ticket de otra caja es ajeno: no se retoma.
                ExigirVisible(cn, tx, sesionDelTicket, req.CajaSesionId)

                If Not (estado = EstadoAbierto OrElse (estado = EstadoEnCaja AndAlso sesionDelTicket = req.CajaSesionId)) Then
                    Throw New InvalidOperationException(MotivoNoDisponible(cn, tx, id, req.CajaSesionId))
                End If
                ' There is no state condition in this WHERE. The row lock taken above plus the
                ' check just before it are what guarantee the ticket is still ABIERTO, or EN_CAJA
                ' for this same session.
                Using cmd As New NpgsqlCommand("UPDATE ven_tickets_abiertos SET estado = 'EN_CAJA', caja_sesion_id = @ses WHERE id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@ses", req.CajaSesionId)
                    cmd.ExecuteNonQuery()
                End Using
                ' The client data is read inside the transaction, before the commit.
                LlenarCliente(cn, tx, resultado)
                tx.Commit()
            End Using
        End Using

        Dim guardados As List(Of TicketRenglonDTO) = JsonSerializer.Deserialize(Of List(Of TicketRenglonDTO))(renglonesJson, OpcionesJson)
        ' Recotization runs after the commit and outside the transaction. If it throws, the ticket
        ' stays EN_CAJA for this session. That session can still retake it, because EN_CAJA with
        ' the same session passes the check.
        resultado.Renglones = Recotizar(guardados, sucursalId, req.AlmacenId, resultado.ListaPrecioId, resultado.Avisos, resultado.ClienteId)
        ' Cuantas lineas saldran con un precio DISTINTO al que quedo guardado:
        ' la pantalla avisa la cifra y muestra cada cambio a su lado, de modo
        ' que la cajera ve el "antes/ahora" en el mismo renglon que retoma.
        resultado.PreciosCambiados = resultado.Renglones.
            Where(Function(x) Math.Abs(x.Precio - x.PrecioGuardado) >= 0.005D).Count()
        Bitacora.RegistrarBitacora("RETOMAR_TICKET_ABIERTO", "ven_tickets_abiertos", id,
            $"{resultado.Nombre} · {resultado.Renglones.Count} renglon(es)" &
            If(resultado.PreciosCambiados > 0, $" · {resultado.PreciosCambiados} con precio distinto al guardado", ""))
        Return resultado
    End Function

    ' El RESTO del detalle del cliente (su credito para el banner del carrito):
    '   el vendedor paso la referencia al retomar y el cliente seguia con
    ' dinero por pagar o con el credito congelado. Solo informativo. No crea
    ' cliente: si el ticket no pide cliente, la pantalla sigue sin banner (el
    ' cliente de mostrador no se da de alta por retomar un ticket).
    Private Sub LlenarCliente(cn As NpgsqlConnection, tx As NpgsqlTransaction, r As TicketRetomadoDTO)
        ' Las columnas de credito/bloqueo acompanan la lista de precios del
        ' cliente: sin ellas la cajera vende a credito a traves del ticket
        ' retomado aunque el cliente tenga la venta bloqueada.
        r.ListaPrecioId = 1
        If Not r.ClienteId.HasValue Then Return
        Using cmd As New NpgsqlCommand("SELECT COALESCE(lista_precio_id, 1), nombre, " &
                    "COALESCE(limite_credito, 0), COALESCE(bloquear_venta, false) " &
                    "FROM cat_clientes WHERE id = @c", cn, tx)
            cmd.Parameters.AddWithValue("@c", r.ClienteId.Value)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return
                r.ListaPrecioId = rd.GetInt32(0)
                r.ClienteNombre = rd.GetString(1)
                r.ClienteLimiteCredito = rd.GetDecimal(2)
                r.ClienteBloquearVenta = rd.GetBoolean(3)
            End Using
        End Using
    End Sub

    ' Reconcilia lo guardado con lo que el catalogo dice HOY: recotiza cada
    ' articulo (manual = el guardado) y lo deja avisado si no hay inventario.
    ' Los kits guardados se expanden de OFICIO con la lista del cliente, y la
    ' cantidad base de la explosion mantiene sus proporciones. Un kit que ya se
    ' desarmo en el catalogo se da de baja con aviso: la cajera nunca sale
    ' adelante con algo que ya no existe.
    Private Function Recotizar(guardados As List(Of TicketRenglonDTO), sucursalId As Integer,
                               almacenId As Integer, listaPrecioId As Integer,
                               avisos As List(Of String),
                               Optional clienteId As Integer? = Nothing) As List(Of TicketRenglonVigenteDTO)
        Dim vigentes As New List(Of TicketRenglonVigenteDTO)

        ' Politica de la Hermana "Al costo" del CLIENTE: si el cliente del
        ' ticket la tiene, el retomo vuelve a recotizar al costo alcanzable y
        ' a desbloquear el importe manual (con el precio de la sucursal un
        ' manual al costo saldria de mas y la cajera podria subirlo hasta
        ' vender abajo de lo cobrado en la Hermana).
        ' Tambien cuando TODAS las hermanas estan al costo (no solo
        ' cuando el cliente autoriza ceder), igual que la captura en vivo: este
        ' es el camino por el que un ticket archivado alcanza la ventana y SIN
        ' esto entraba a precio completo y desbloqueado.
        Dim alCosto As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The at-cost check runs once per retake, not once per line.
            alCosto = HermanasAlCostoPos.VendeAlCosto(cn, Nothing, clienteId)
        End Using

        ' A null saved list is treated as empty.
        Dim vivos As List(Of TicketRenglonDTO) = If(guardados, New List(Of TicketRenglonDTO))
        ' Dedup por PARENTESCO (kit + grupo), no por identidad del
        ' articulo: una faja comodín guardada con grupo explícito reconoce a
        ' sus hermanas igual que una fija (mismo parentesco = un kit).
        Dim hijosKit As New Dictionary(Of Integer, List(Of LineaCarritoExistenteDTO))
        Dim kitsSalida As New HashSet(Of String)

        For Each g As TicketRenglonDTO In vivos
            ' Null lines, lines without an article and lines with zero or negative quantity are
            ' dropped with no notice.
            If g Is Nothing OrElse g.ArticuloId <= 0 OrElse g.Cantidad <= 0D Then Continue For

            ' Kit guardado: vuelve por la explosion de oficio (un solo snapshot
            ' por kit aunque el renglon llegue repetido). Un kit que ya no
            ' existe o ya no vende SALE del ticket con aviso: la
            ' cajera nunca retoma una linea-hija suelta (sin padre ni precio
            ' real) ni un kit que ya no se solventa.
            If g.KitArticuloId.HasValue AndAlso g.KitArticuloId.Value > 0 AndAlso Not kitsSalida.Add(g.KitArticuloId.Value & "|" & g.KitGrupo.GetValueOrDefault()) Then Continue For
            If g.KitArticuloId.HasValue AndAlso g.KitArticuloId.Value > 0 Then
                ' Recoge al primo Y a sus hermanos comodín del MISMO
                ' grupo guardado; se explota una sola vez por (kit + grupo).
                Dim hermanos As List(Of TicketRenglonDTO) = vivos.Where(
                    Function(x) x IsNot Nothing AndAlso Nullable.Equals(x.KitArticuloId, g.KitArticuloId) AndAlso Nullable.Equals(x.KitGrupo, g.KitGrupo)).ToList()
                AgregarKitRecotizado(g, hermanos, sucursalId, listaPrecioId, vigentes, avisos)
                Continue For
            End If

            Dim actual As ArticuloParaVentaDTO = ArticulosPos.ObtenerInfoParaRenglonVenta(g.ArticuloId)
            If actual Is Nothing Then
                avisos.Add($"""{g.Descripcion}"" ya no existe en el catalogo: se quito del ticket.")
                Continue For
            End If

            Dim esAlterna As Boolean = g.UnidadId.HasValue AndAlso actual.UnidadAltId > 0 AndAlso
                                       g.UnidadId.Value = actual.UnidadAltId
            Dim factor As Decimal = If(esAlterna AndAlso actual.FactorConversion > 0, actual.FactorConversion, 1D)

            Dim hijos As List(Of LineaCarritoExistenteDTO) = Nothing
            ' hijosKit collects the earlier lines of the same article, so the stock check counts
            ' what is already retaken. Example: lines of 3 and 4 with 5 available. The second line
            ' gets 3 + 4 > 5 and the notice "solo hay 2" (5 − 3).
            If Not hijosKit.TryGetValue(g.ArticuloId, hijos) Then
                hijos = New List(Of LineaCarritoExistenteDTO)
                hijosKit(g.ArticuloId) = hijos
            End If

            Dim aviso As String = ""
            ' With almacenId 0 there is no stock check and no stock notice.
            If almacenId > 0 Then
                ' ToList passes a copy taken before this line is added to hijos, so the check sees
                ' only the earlier lines.
                Dim datos As DatosAltaCarritoDTO = DocumentosPos.ObtenerDatosParaAltaCarrito(g.ArticuloId, almacenId, g.Cantidad, g.UnidadId, hijos.ToList())
                If Not String.IsNullOrEmpty(datos.Impedimento) Then
                    aviso = datos.Impedimento
                ElseIf datos.Disponible IsNot Nothing Then
                    If datos.CantidadBaseYaEnCarrito + datos.CantidadBaseAAgregar > datos.Disponible.Value Then
                        aviso = $"Hoy solo hay {FormatoPos.CantidadPrecisa(Math.Max(0D, datos.Disponible.Value - datos.CantidadBaseYaEnCarrito))} {actual.UnidadBaseCodigo} disponibles."
                    End If
                End If
            End If
            ' The line is recorded, and kept in the result, even when it got a stock notice. A
            ' notice never removes a line.
            hijos.Add(New LineaCarritoExistenteDTO With {.Cantidad = g.Cantidad, .UnidadId = g.UnidadId})

            ' "Al costo": se usa el costo en la unidad del renglon (igual que
            ' la captura en vivo). Con la Hermana "al costo" el precio NO es
            ' manual (la politica manda: la cajera no lo edita); con el precio
            ' de la sucursal sigue siendo manual y vale lo que se habia cobrado.
            Dim precioCat As Decimal = DocumentosPos.ObtenerPrecioParaCantidadEnUnidad(g.ArticuloId, sucursalId, listaPrecioId, g.Cantidad, g.UnidadId, Nothing)
            ' A line counts as manual only when the saved catalog price exists and differs from
            ' the saved price by at least half a cent. Without PrecioCatalogo, today's catalog
            ' price always replaces the saved one.
            Dim esManual As Boolean = g.PrecioCatalogo.HasValue AndAlso
                                      Math.Abs(g.Precio - g.PrecioCatalogo.Value) >= 0.005D
            ' Precio de lista por una sola unidad, en la misma unidad del renglon.
            Dim precioVigente As Decimal = DocumentosPos.ObtenerPrecioParaCantidadEnUnidad(g.ArticuloId, sucursalId, listaPrecioId, 1D, g.UnidadId, Nothing)
            If alCosto Then
                ' Costo HOY del articulo en la unidad del renglon.
                Using cnH As NpgsqlConnection = Conexion.ObtenerConexion()
                    cnH.Open()
                    precioCat = HermanasAlCostoPos.PrecioAlCosto(cnH, Nothing, clienteId, g.ArticuloId, g.UnidadId)
                End Using
                precioVigente = precioCat
                esManual = False
            End If
            vigentes.Add(New TicketRenglonVigenteDTO With {
                .PrecioManual = esManual,
                .PrecioCatalogo = precioCat,
                .ArticuloId = g.ArticuloId, .Codigo = actual.Codigo,
                .Descripcion = actual.Descripcion, .UnidadId = g.UnidadId,
                .UnidadCodigo = If(esAlterna, actual.UnidadAltCodigo, actual.UnidadBaseCodigo),
                .EsAlterna = esAlterna, .Factor = factor, .Cantidad = g.Cantidad,
                .Precio = If(esManual, g.Precio, precioCat),
                .PrecioListaBase = precioVigente,
                .PrecioGuardado = g.Precio,
                .CostoPromedio = actual.CostoPromedio * factor, .Aviso = aviso})
        Next
        Return vigentes
    End Function

    ' ----------------------------------------------------------- SECCION: recotizacion de kits guardados

    '   Reconstruye la lista VIGENTE de una linea-kit guardada: explota el kit
    ' de hoy (por si un componente cambio de precio), escala la cantidad con
    ' las MISMAS proporciones del renglon guardado (la cantidad del primer
    ' componente entre la que pide el armado del kit) y le pega a cada fila
    ' el precio que quedo guardado para ese articulo.
    Private Sub AgregarKitRecotizado(primero As TicketRenglonDTO, componentes As List(Of TicketRenglonDTO),
                                     sucursalId As Integer, listaPrecioId As Integer,
                                     salida As List(Of TicketRenglonVigenteDTO), avisos As List(Of String))
        Dim kitId As Integer = primero.KitArticuloId.Value
        Dim multiplicador As Decimal = 0D
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only the first active detail row of that component counts, ordered by renglon and
            ' id. If the component is no longer active in the kit, no row is found and the kit is
            ' dropped with a notice.
            Using cmd As New NpgsqlCommand("SELECT cantidad FROM cat_articulo_kit_detalle WHERE kit_articulo_id = @k AND componente_articulo_id = @c AND activo = true ORDER BY renglon, id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@k", kitId)
                cmd.Parameters.AddWithValue("@c", primero.ArticuloId)
                Dim cant As Object = cmd.ExecuteScalar()
                If cant IsNot Nothing AndAlso Not IsDBNull(cant) AndAlso Convert.ToDecimal(cant) > 0D Then
                    ' The multiplier is the saved quantity of the first component over what one
                    ' kit needs, rounded to 4 decimals. Example: 6 saved with 2 per kit gives 3
                    ' kits; 1 with 3 per kit gives 0.3333.
                    multiplicador = Math.Round(primero.Cantidad / Convert.ToDecimal(cant), 4)
                End If
            End Using
        End Using

        If multiplicador <= 0D Then
            avisos.Add($"El paquete de ""{primero.Descripcion}"" cambio su armado desde que se guardo el ticket: vuelve a agregarlo.")
            Return
        End If

        Dim explosion As ExplosionKitDTO
        Try
            ' Any failure in the explosion becomes a notice, and the kit leaves the ticket.
            explosion = KitsPos.Explotar(kitId, sucursalId, listaPrecioId, multiplicador, Nothing)
        Catch ex As Exception
            avisos.Add(ex.Message)
            Return
        End Try

        For Each hijo As RenglonKitDTO In explosion.Renglones
            ' Emparejar con lo guardado por articulo: de ahi sale el precio guardado.
            Dim guardado As TicketRenglonDTO = componentes.
                FirstOrDefault(Function(x) x.ArticuloId = hijo.ArticuloId)
            Dim info As ArticuloParaVentaDTO = ArticulosPos.ObtenerInfoParaRenglonVenta(hijo.ArticuloId)
            Dim esAlterna As Boolean = hijo.UnidadId.HasValue AndAlso info IsNot Nothing AndAlso info.UnidadAltId > 0 AndAlso
                                       hijo.UnidadId.Value = info.UnidadAltId
            salida.Add(New TicketRenglonVigenteDTO With {
                .ArticuloId = hijo.ArticuloId, .Codigo = hijo.Codigo, .Descripcion = hijo.Descripcion,
                .UnidadId = hijo.UnidadId,
                .UnidadCodigo = If(info Is Nothing, "", If(esAlterna, info.UnidadAltCodigo, info.UnidadBaseCodigo)),
                .EsAlterna = esAlterna, .Factor = If(esAlterna AndAlso info.FactorConversion > 0, info.FactorConversion, 1D),
                .Cantidad = hijo.Cantidad, .Precio = hijo.PrecioUnitario,
                .PrecioListaBase = hijo.PrecioListaBase,
                .PrecioGuardado = If(guardado Is Nothing, hijo.PrecioUnitario, guardado.Precio),
                .CostoPromedio = hijo.CostoPromedio, .DescuentoPct = hijo.DescuentoPct,
                .DescuentoImporte = hijo.DescuentoImporte,
                .KitArticuloId = kitId, .KitGrupo = primero.KitGrupo, .KitCodigo = explosion.KitCodigo})
        Next
    End Sub

    ' Descartar: el vendedor o la cajera lo tira a la basura. Es un final del
    ' ciclo de vida (estado DESCARTADO, columnas motivo_descarte y
    ' usuario_cierre_id del store v2.2, con la fecha en cerrado_en de v2.1):
    ' queda fechado quien lo dio de baja y por que, y la tabla no crece.
    Public Function Descartar(id As Long, req As TicketAccionRequestDTO) As TicketAccionRespuestaDTO
        Dim motivo As String = If(req.Motivo, "").Trim()
        ' The reason needs at least 3 characters after trimming, and anything past 300 is cut.
        If motivo.Length < 3 Then Throw New InvalidOperationException("Escribe por que se descarta el ticket: queda en la bitacora.")
        If motivo.Length > 300 Then motivo = motivo.Substring(0, 300)
        Dim nombre As String = CambiarTicket(id, req.CajaSesionId,
            "UPDATE ven_tickets_abiertos SET estado = 'DESCARTADO', motivo_descarte = @m, " &
            "usuario_cierre_id = @u, cerrado_en = CURRENT_TIMESTAMP WHERE id = @id",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@m", motivo)
                cmd.Parameters.AddWithValue("@u", req.UsuarioId)
            End Sub)
        Bitacora.RegistrarBitacora("DESCARTAR_TICKET_ABIERTO", "ven_tickets_abiertos", id, $"{nombre} · motivo: {motivo}")
        Return New TicketAccionRespuestaDTO With {.Nombre = nombre}
    End Function

    ' Renombrar: el ticket se puede guardar como "lo que venga" (Partidas,
    ' moñoneras, kits) y solo despues el cliente aclara que ES o quien se
    ' lo pidio. Sin cambiar el estado; la bitacora anota el nombre anterior.
    Public Function Renombrar(id As Long, req As TicketAccionRequestDTO) As TicketAccionRespuestaDTO
        Dim nombre As String = If(req.Nombre, "").Trim()
        ' An empty name is rejected here, unlike Guardar, which fills in a default.
        If nombre = "" Then Throw New InvalidOperationException("Escribe el nombre del ticket.")
        If nombre.Length > 80 Then nombre = nombre.Substring(0, 80)
        Dim nombreAnt As String = CambiarTicket(id, req.CajaSesionId,
            "UPDATE ven_tickets_abiertos SET nombre = @n WHERE id = @id",
            Sub(cmd) cmd.Parameters.AddWithValue("@n", nombre))
        ' CambiarTicket returns the name read before the update, so the log records the old name
        ' and then the new one.
        Bitacora.RegistrarBitacora("RENOMBRAR_TICKET_ABIERTO", "ven_tickets_abiertos", id, $"{nombreAnt} -> {nombre}")
        Return New TicketAccionRespuestaDTO With {.Nombre = nombre}
    End Function

    '   Transferir: el ticket cargado pasa a otra caja --- que la dueña del
    ' ticket lo baje a la caja que SI va a cobrar (o al reves). Solo entre
    ' cajas de la misma sucursal; en modo servidor ademas hay que ser visible
    ' para moverlo (exige el mismo alcance de caja que retomar).
    Public Function Transferir(id As Long, req As TicketAccionRequestDTO) As TicketAccionRespuestaDTO
        ' A missing destination and the box's own session are both rejected before any query runs.
        If req.CajaSesionDestinoId <= 0 OrElse req.CajaSesionDestinoId = req.CajaSesionId Then
            Throw New InvalidOperationException("Elige otra caja para pasarle el ticket.")
        End If
        Dim sucOrigen As Integer
        Dim sucDestino As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            sucOrigen = SucursalDeSesionAbierta(cn, Nothing, req.CajaSesionId)
            ' The destination must be an open turn of the same branch, but it is not checked
            ' against this machine.
            sucDestino = SucursalDeSesionAbierta(cn, Nothing, req.CajaSesionDestinoId, False)
        End Using
        If sucOrigen <> sucDestino Then Throw New InvalidOperationException("Solo se puede pasar a una caja de la misma sucursal.")
        Dim nombre As String = CambiarTicket(id, req.CajaSesionId,
            "UPDATE ven_tickets_abiertos SET estado = 'ABIERTO', caja_sesion_id = @dest WHERE id = @id",
            Sub(cmd) cmd.Parameters.AddWithValue("@dest", req.CajaSesionDestinoId))
        Bitacora.RegistrarBitacora("PASAR_TICKET_ABIERTO", "ven_tickets_abiertos", id,
                                   $"{nombre} · de la sesion {req.CajaSesionId} a la {req.CajaSesionDestinoId}")
        Return New TicketAccionRespuestaDTO With {.Nombre = nombre}
    End Function

    ' Compuerta comun de las acciones que solo persigue un estado: bloquea la
    ' fila, la valida y actualiza. Devuelve el nombre del ticket.
    Private Function CambiarTicket(id As Long, cajaSesionId As Long,
                                   sql As String, parametros As Action(Of NpgsqlCommand)) As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Dim sucursalId As Integer = SucursalDeSesionAbierta(cn, tx, cajaSesionId)
                Dim nombre As String = Nothing, estado As String = Nothing, sesionDelTicket As Long, sucursalDelTicket As Integer
                Using cmd As New NpgsqlCommand("SELECT nombre, estado, caja_sesion_id, " &
                                               "sucursal_id FROM ven_tickets_abiertos WHERE id = @id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd = cmd.ExecuteReader()
                        If rd.Read() Then
                            nombre = rd.GetString(0)
                            estado = rd.GetString(1)
                            sesionDelTicket = rd.GetInt64(2)
                            sucursalDelTicket = rd.GetInt32(3)
                        End If
                    End Using
                End Using
                ' nombre still Nothing means no row was found.
                If nombre Is Nothing Then Throw New InvalidOperationException("Ese ticket ya no existe.")
                If sucursalDelTicket <> sucursalId Then Throw New InvalidOperationException("Ese ticket es de otra sucursal.")
                ' En modo servidor un ticket de otra caja no se toca ni por la puerta trasera.
                ExigirVisible(cn, tx, sesionDelTicket, cajaSesionId)
                ' The same rule as Retomar: ABIERTO, or EN_CAJA held by this session. Visibility
                ' is checked first, so a ticket from another box fails on that rule before its
                ' state is looked at.
                If Not (estado = EstadoAbierto OrElse (estado = EstadoEnCaja AndAlso sesionDelTicket = cajaSesionId)) Then
                    Throw New InvalidOperationException(MotivoNoDisponible(cn, tx, id, cajaSesionId))
                End If
                Using cmd As New NpgsqlCommand(sql, cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    ' parametros may be Nothing when the SQL needs only @id.
                    parametros?.Invoke(cmd)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                Return nombre
            End Using
        End Using
    End Function

    '   El cobro cierra un ticket abierto, llamado DENTRO de la transaccion de
    ' la venta (Tickets / DocumentosPos): COBRADO apunta al documento. Se cobra
    ' un ticket que sigue ABIERTO o que esta EN_CAJA en esta caja (sin caja
    ' indicada, cualquiera). La guardia no permite cobrar dos veces.
    Public Sub MarcarCobrado(cn As NpgsqlConnection, tx As NpgsqlTransaction, ticketId As Long, documentoId As Long,
                             cajaSesionId As Long?)
        Using cmd As New NpgsqlCommand("
UPDATE ven_tickets_abiertos
   SET estado = 'COBRADO', documento_id = @d, cerrado_en = CURRENT_TIMESTAMP
 WHERE id = @id AND (estado = 'ABIERTO' OR (estado = 'EN_CAJA' AND (CAST(@ses AS bigint) IS NULL OR caja_sesion_id = @ses)))", cn, tx)
            cmd.Parameters.AddWithValue("@id", ticketId)
            cmd.Parameters.AddWithValue("@d", documentoId)
            cmd.Parameters.Add("@ses", NpgsqlTypes.NpgsqlDbType.Bigint).Value = If(cajaSesionId.HasValue, CType(cajaSesionId.Value, Object), DBNull.Value)
            ' Zero rows means the ticket was already COBRADO or DESCARTADO, or another session
            ' holds it. The exception propagates into the caller's sale transaction.
            If cmd.ExecuteNonQuery() = 0 Then
                Throw New InvalidOperationException("Ese ticket abierto ya se cobro, se descarto o lo tiene otra caja: la venta NO se registro, para no cobrarlo dos veces.")
            End If
        End Using
    End Sub

    ' ----------------------------------------------------------- SECCION: turno de caja

    ' Lo que sigue colgado de un turno que se cierra (ABIERTO o EN_CAJA a medio
    ' capturar): el cierre lo advierte y, si prosiguen, lo libera a ABIERTO
    ' para que no quede huerfano. Se consulta ANTES de liberar para poder avisar
    ' con los nombres. Alcance deliberado: solo los de ESE turno (ID exacto).
    Public Function PendientesDeSesion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                       cajaSesionId As Long) As List(Of String)
        Dim pendientes As New List(Of String)
        ' ABIERTO rows are listed as well, although LiberarDeSesion only changes EN_CAJA ones.
        ' Every ticket still tied to this exact session shows up in the warning.
        Using cmd As New NpgsqlCommand("SELECT nombre, total FROM ven_tickets_abiertos " &
                                       "WHERE caja_sesion_id = @s AND estado IN ('ABIERTO','EN_CAJA') ORDER BY id",
                                       cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    pendientes.Add(rd.GetString(0) & " (" & FormatoPos.Moneda(rd.GetDecimal(1)) & ")")
                End While
            End Using
        End Using
        Return pendientes
    End Function

    '   Cerrar turno: lo que estaba EN_CAJA sin cobrar en este turno se libera
    ' de vuelta a ABIERTO --la caja cierra y la reserva queda libre para la
    ' siguiente--. Sigue dentro de la transaccion de cierre (CierreCaja).
    Public Sub LiberarDeSesion(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long)
        ' Only EN_CAJA rows change, and caja_sesion_id is left as is. In server mode a later turn
        ' of the same box still lists these tickets through the box comparator in Listar.
        Using cmd As New NpgsqlCommand("UPDATE ven_tickets_abiertos SET estado = 'ABIERTO' " &
                                       "WHERE caja_sesion_id = @s AND estado = 'EN_CAJA'", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ----------------------------------------------------------- SECCION: helpers de estado

    '   La caja (sesion) la manda la pantalla. Se resuelve la sucursal del
    ' turno, que debe seguir ABIERTO, y con exigirEquipo se exige que la
    ' maquina este vinculada a esa caja (igual que Tickets). El turno destino
    ' de un traspaso NO se valida por equipo (exigirEquipo = False): es el de
    ' otra maquina.
    Private Function SucursalDeSesionAbierta(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                             cajaSesionId As Long, Optional exigirEquipo As Boolean = True) As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id, estatus FROM ven_caja_sesiones WHERE id = @s", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("No hay turno de caja abierto: abre la caja para guardar o retomar tickets.")
                If rd.GetString(1) <> "ABIERTA" Then Throw New InvalidOperationException("Ese turno de caja ya esta cerrado.")
                ' Assigning through the function name lets the reader close before
                ' ExigirEquipoDelTurno runs. Npgsql allows only one open reader per connection, so
                ' calling it inside the Using would fail.
                SucursalDeSesionAbierta = rd.GetInt32(0)
            End Using
        End Using
        If exigirEquipo Then CajaPos.ExigirEquipoDelTurno(cn, tx, cajaSesionId)
    End Function

    '   Porque NO se puede tomar la reserva. El estado por si solo confundia:
    ' "ese ticket ya no esta disponible" tambien salia cuando la reserva la
    ' tenia otra caja --un ticket EN_CAJA con su caja_sesion_id es ajeno para
    ' los demas--, y el vendedor no sabia quien la habia tomado. Asi que se
    ' nombra a la caja que lo tiene en pantalla.
    Private Function MotivoNoDisponible(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Long, cajaSesionId As Long) As String
        Using cmd As New NpgsqlCommand("
SELECT t.estado, t.caja_sesion_id, COALESCE(c.codigo::text, '')
FROM ven_tickets_abiertos t
LEFT JOIN ven_caja_sesiones s ON s.id = t.caja_sesion_id
LEFT JOIN cat_cajas c ON c.id = s.caja_id
WHERE t.id = @id", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return "Ese ticket ya no existe."
                Dim estado As String = rd.GetString(0)
                If estado = "COBRADO" Then Return "Ese ticket ya se cobro."
                If estado = "DESCARTADO" Then Return "Ese ticket se descarto."
                ' EN_CAJA in the caller's own session falls through to the generic message.
                If estado = EstadoEnCaja Then
                    If rd.GetInt64(1) <> cajaSesionId Then Return "Ese ticket lo tiene en pantalla la caja " & rd.GetString(2) & "."
                End If
                Return "Ese ticket ya no esta disponible."
            End Using
        End Using
    End Function

End Module

' Reads and updates WhatsApp conversations in PostgreSQL for an operator panel. Listar builds the
' inbox, capped at 500 rows, with the matched client, last message and pending receipt count.
' Detalle loads one phone's messages and receipt summaries, and the small lookups return a
' channel, a phone or an image. Each public function opens and disposes its own connection from
' Conexion.ObtenerConexion; only MarcarAtendida runs on a connection its caller passes in. Channel
' filters share one rule: Nothing means no filter, and an empty list means the operator sees
' nothing. AsignarCliente upserts the consent row first, then assigns waiting receipts one at a
' time through ComprobantePagoPos.
Imports System.Data.Common
Imports Npgsql

''' <summary>
''' Panel de WhatsApp para el equipo: la bandeja de conversaciones, el
''' detalle con la imagen del comprobante y la respuesta manual del operador.
''' </summary>
Public Module WhatsAppPanelPos

    ''' <summary>
    ''' One inbox row as filled by Listar; SinLeer is never set there, so it stays 0.
    ''' </summary>
    Public Class ConversacionDTO
        Public Property Telefono As String = ""
        Public Property CanalId As Integer
        Public Property CanalNombre As String = ""
        Public Property ClienteId As Integer
        Public Property ClienteNombre As String = ""
        Public Property Estado As String = ""
        Public Property RequiereAtencion As Boolean
        Public Property UltimoEntranteAt As DateTime?
        Public Property VentanaVenceAt As DateTime?
        Public Property UltimoTexto As String = ""
        Public Property SinLeer As Integer
        Public Property ComprobantesPendientes As Integer

        ''' <summary>Tiempo restante de la ventana de 24 h, legible.</summary>
        Public ReadOnly Property Ventana As String
            Get
                ' A missing expiry and one already past both read as closed.
                If Not VentanaVenceAt.HasValue Then Return "cerrada"
                Dim falta = VentanaVenceAt.Value - DateTime.Now
                If falta.TotalMinutes <= 0 Then Return "cerrada"
                ' Whole hours are floored against local DateTime.Now: 90 minutes left gives "1 h",
                ' 45 minutes gives "45 min", and 30 seconds gives "0 min" because TotalMinutes is
                ' still above zero.
                If falta.TotalHours >= 1 Then Return CInt(Math.Floor(falta.TotalHours)) & " h"
                Return CInt(Math.Floor(falta.TotalMinutes)) & " min"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' ComprobanteId is 0 when Detalle finds no receipt with the same wa_message_id.
    ''' </summary>
    Public Class MensajeDTO
        Public Property Id As Long
        Public Property Direccion As String = ""
        Public Property Tipo As String = ""
        Public Property Texto As String = ""
        Public Property Estado As String = ""
        Public Property CreatedAt As DateTime
        Public Property ComprobanteId As Long
    End Class

    ''' <summary>
    ''' Detalle COALESCEs nullable columns, so missing text arrives as "" and missing numbers as 0;
    ''' only FechaLeida can stay Nothing.
    ''' </summary>
    Public Class ComprobanteResumenDTO
        Public Property Id As Long
        Public Property Estado As String = ""
        Public Property MotivoRevision As String = ""
        Public Property BancoLeido As String = ""
        Public Property CuentaLeida As String = ""
        Public Property ImporteLeido As Decimal
        Public Property FechaLeida As DateTime?
        Public Property ReferenciaLeida As String = ""
        Public Property Confianza As Decimal
        Public Property ClienteId As Integer
        Public Property ClienteNombre As String = ""
        Public Property ImporteAplicado As Decimal
        Public Property TipoMime As String = ""
        Public Property CreatedAt As DateTime
    End Class

    ''' <summary>
    ''' Mensajes are oldest-first and Comprobantes newest-first, as Detalle leaves them.
    ''' </summary>
    Public Class DetalleConversacionDTO
        Public Property Telefono As String = ""
        Public Property ClienteId As Integer
        Public Property ClienteNombre As String = ""
        Public Property Estado As String = ""
        Public Property VentanaVenceAt As DateTime?
        Public Property Mensajes As New List(Of MensajeDTO)
        Public Property Comprobantes As New List(Of ComprobanteResumenDTO)
    End Class

    ''' <summary>Bandeja de conversaciones. canalesPermitidos: los que el
    ''' operador puede ver (Nothing = sin filtro).</summary>
    Public Function Listar(empresaId As Integer, Optional soloPendientes As Boolean = False,
                           Optional dias As Integer = 30, Optional canalId As Integer = 0,
                           Optional canalesPermitidos As List(Of Integer) = Nothing) As List(Of ConversacionDTO)
        ' Returns an empty list rather than Nothing when the filters hide everything.
        Dim lista As New List(Of ConversacionDTO)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' The last text comes from the message with the highest id. Pending receipts are those
            ' in POR_REVISAR, POR_LEER or PROPUESTO. The LATERAL join picks one active client of
            ' the same company: either the client named by a CLIENTE consent row, or one whose
            ' telefono or telefono2, reduced to digits, equals the phone. A 12-digit phone
            ' starting with 52 loses that prefix first, so "525512345678" matches "(55)
            ' 1234-5678". A consent match sorts ahead of a phone match, and ties go to the lowest
            ' id. The days filter builds an interval such as '30 days' from @d.
            Dim sql = "SELECT c.telefono, c.estado, c.requiere_atencion, c.ultimo_entrante_at, c.ventana_vence_at,
                              COALESCE(c.canal_id,0), COALESCE(k.nombre,''),
                              COALESCE(cli.id, 0), COALESCE(NULLIF(cli.nombre,''), ''),
                              COALESCE((SELECT m.texto FROM wha_mensajes m
                                  WHERE m.empresa_id = c.empresa_id AND m.telefono = c.telefono
                                  ORDER BY m.id DESC LIMIT 1), ''),
                              (SELECT COUNT(*) FROM wha_comprobantes k
                                 WHERE k.empresa_id = c.empresa_id AND k.telefono = c.telefono
                                   AND k.estado IN ('POR_REVISAR','POR_LEER','PROPUESTO'))
                         FROM wha_conversaciones c
                         LEFT JOIN wha_canales k ON k.id = c.canal_id
                         LEFT JOIN LATERAL (SELECT cli.id, cli.nombre FROM cat_clientes cli
                              WHERE cli.empresa_id = c.empresa_id AND cli.activo = true AND (
                              cli.id = (SELECT w.destinatario_id FROM wha_consentimiento w
                                  WHERE w.empresa_id = c.empresa_id AND w.telefono = c.telefono
                                    AND w.destinatario_tipo = 'CLIENTE' AND w.destinatario_id > 0 LIMIT 1)
                            OR regexp_replace(COALESCE(cli.telefono,''), '[^0-9]', '', 'g') =
                               CASE WHEN LENGTH(c.telefono) = 12 AND c.telefono LIKE '52%' THEN SUBSTRING(c.telefono FROM 3) ELSE c.telefono END
                            OR regexp_replace(COALESCE(cli.telefono2,''), '[^0-9]', '', 'g') =
                               CASE WHEN LENGTH(c.telefono) = 12 AND c.telefono LIKE '52%' THEN SUBSTRING(c.telefono FROM 3) ELSE c.telefono END)
                              ORDER BY CASE WHEN cli.id = (SELECT w.destinatario_id FROM wha_consentimiento w
                                  WHERE w.empresa_id = c.empresa_id AND w.telefono = c.telefono
                                    AND w.destinatario_tipo = 'CLIENTE' AND w.destinatario_id > 0 LIMIT 1) THEN 0 ELSE 1 END, cli.id
                              LIMIT 1) cli ON true
                         WHERE c.empresa_id = @e
                           AND COALESCE(c.updated_at, c.created_at) >= CURRENT_TIMESTAMP - (@d || ' days')::interval "
            ' Restricts to conversations still flagged as needing the operator.
            If soloPendientes Then sql &= "   AND c.requiere_atencion = true "
            ' The channel id is an Integer written straight into the SQL text; zero or a negative
            ' value means any channel.
            If canalId > 0 Then sql &= "   AND c.canal_id = " & canalId.ToString & " "
            If canalesPermitidos IsNot Nothing Then
                ' Returning here skips the query; the Using block still disposes the connection.
                If canalesPermitidos.Count = 0 Then Return lista
                sql &= "   AND c.canal_id IN (" & String.Join(",", canalesPermitidos) & ") "
            End If
            ' Flagged rows come first, then the newest incoming message, falling back to
            ' created_at when there is none.
            sql &= " ORDER BY c.requiere_atencion DESC, COALESCE(c.ultimo_entrante_at, c.created_at) DESC LIMIT 500"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                ' Passed as text because the SQL concatenates it with ' days' before casting.
                cmd.Parameters.AddWithValue("@d", dias.ToString)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' Reader indexes follow the SELECT order. Columns 5 to 10 are COALESCEd,
                        ' so they are read without null checks. COUNT yields a bigint, hence
                        ' GetInt64 followed by CInt.
                        lista.Add(New ConversacionDTO With {
                            .Telefono = dr.GetString(0),
                            .Estado = If(dr.IsDBNull(1), "", dr.GetString(1)),
                            .RequiereAtencion = Not dr.IsDBNull(2) AndAlso dr.GetBoolean(2),
                            .UltimoEntranteAt = If(dr.IsDBNull(3), CType(Nothing, DateTime?), dr.GetDateTime(3)),
                            .VentanaVenceAt = If(dr.IsDBNull(4), CType(Nothing, DateTime?), dr.GetDateTime(4)),
                            .CanalId = dr.GetInt32(5),
                            .CanalNombre = dr.GetString(6),
                            .ClienteId = dr.GetInt32(7),
                            .ClienteNombre = dr.GetString(8),
                            .UltimoTexto = Recortar(dr.GetString(9), 90),
                            .ComprobantesPendientes = CInt(dr.GetInt64(10))})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Detalle de una conversacion: mensajes y comprobantes.</summary>
    Public Function Detalle(empresaId As Integer, telefono As String, Optional limite As Integer = 200) As DetalleConversacionDTO
        ' The phone is used exactly as given, with no normalization, for every query below.
        Dim det As New DetalleConversacionDTO With {.Telefono = telefono}
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Estado de la fila de control.
            Using cmd As New NpgsqlCommand("SELECT estado, ventana_vence_at FROM wha_conversaciones WHERE empresa_id=@e AND telefono=@t", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@t", telefono)
                Using dr = cmd.ExecuteReader
                    ' When there is no control row, Estado stays "" and the window stays Nothing,
                    ' but messages and receipts are still loaded.
                    If dr.Read Then
                        det.Estado = If(dr.IsDBNull(0), "", dr.GetString(0))
                        det.VentanaVenceAt = If(dr.IsDBNull(1), CType(Nothing, DateTime?), dr.GetDateTime(1))
                    End If
                End Using
            End Using
            ' Cliente que corresponde al telefono.
            Dim cliente = WhatsAppConversacionPos.BuscarClientePorTelefono(cn, empresaId, telefono)
            ' The client here comes from WhatsAppConversacionPos.BuscarClientePorTelefono on the
            ' same open connection, not from the LATERAL lookup Listar uses.
            If cliente IsNot Nothing Then
                det.ClienteId = cliente.Id
                det.ClienteNombre = cliente.RazonSocial
            End If
            ' Mensajes recientes (se pintan en orden cronologico).
            Using cmd As New NpgsqlCommand("SELECT m.id, m.direccion, COALESCE(m.tipo,''), COALESCE(m.texto,''), COALESCE(m.estado,''), m.created_at,
                       COALESCE((SELECT k.id FROM wha_comprobantes k
                                  WHERE k.empresa_id = m.empresa_id AND k.wa_message_id = m.wa_message_id LIMIT 1), 0)
                  FROM wha_mensajes m WHERE m.empresa_id=@e AND m.telefono=@t
                 ORDER BY m.id DESC LIMIT @n", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@t", telefono)
                ' Clamped so a zero or negative limit still returns the newest message.
                cmd.Parameters.AddWithValue("@n", Math.Max(1, limite))
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' A message is linked to a receipt through a shared wa_message_id within
                        ' the company.
                        det.Mensajes.Add(New MensajeDTO With {
                            .Id = dr.GetInt64(0), .Direccion = dr.GetString(1), .Tipo = dr.GetString(2),
                            .Texto = dr.GetString(3), .Estado = dr.GetString(4), .CreatedAt = dr.GetDateTime(5),
                            .ComprobanteId = dr.GetInt64(6)})
                    End While
                End Using
            End Using
            ' The query reads newest-first so that LIMIT keeps the latest N messages; reversing
            ' puts them in chronological order for display. With 350 messages and limit 200, the
            ' newest 200 are kept, oldest of those first.
            det.Mensajes.Reverse()
            ' Comprobantes de la conversacion y su estado.
            Using cmd As New NpgsqlCommand("SELECT k.id, COALESCE(k.estado,''), COALESCE(k.motivo_revision,''), COALESCE(k.banco_leido,''),
                       COALESCE(k.cuenta_leida,''), COALESCE(k.importe_leido,0), k.fecha_leida,
                       COALESCE(k.referencia_leida,''), COALESCE(k.confianza,0), COALESCE(k.cliente_id,0),
                       COALESCE(NULLIF(cli.nombre,''),''), COALESCE(k.importe_aplicado,0), COALESCE(k.tipo_mime,''), k.created_at
                  FROM wha_comprobantes k
                  LEFT JOIN cat_clientes cli ON cli.id = k.cliente_id
                 WHERE k.empresa_id=@e AND k.telefono=@t ORDER BY k.id DESC LIMIT 50", cn)
                ' At most 50 receipts, newest-first, and not reversed.
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@t", telefono)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' ClienteNombre comes from the receipt's own cliente_id, not from the
                        ' conversation's matched client.
                        det.Comprobantes.Add(New ComprobanteResumenDTO With {
                            .Id = dr.GetInt64(0), .Estado = dr.GetString(1), .MotivoRevision = dr.GetString(2),
                            .BancoLeido = dr.GetString(3), .CuentaLeida = dr.GetString(4), .ImporteLeido = dr.GetDecimal(5),
                            .FechaLeida = If(dr.IsDBNull(6), CType(Nothing, DateTime?), dr.GetDateTime(6)),
                            .ReferenciaLeida = dr.GetString(7), .Confianza = dr.GetDecimal(8),
                            .ClienteId = dr.GetInt32(9), .ClienteNombre = dr.GetString(10),
                            .ImporteAplicado = dr.GetDecimal(11), .TipoMime = dr.GetString(12),
                            .CreatedAt = dr.GetDateTime(13)})
                    End While
                End Using
            End Using
        End Using
        Return det
    End Function

    ''' <summary>Canal de la conversacion (0 si no se conoce).</summary>
    Public Function CanalDeTelefono(empresaId As Integer, telefono As String) As Integer
        ' Returns 0 both when no conversation exists and when canal_id is null.
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Un telefono puede tener una conversacion por canal: cuenta aquella a la que escribio al ultimo.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(canal_id,0) FROM wha_conversaciones WHERE empresa_id=@e AND telefono=@t ORDER BY ultimo_entrante_at DESC NULLS LAST, id DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                ' A Nothing phone is sent as "", which matches no row, so the result is 0.
                cmd.Parameters.AddWithValue("@t", If(telefono, ""))
                Dim r = cmd.ExecuteScalar()
                ' With no row, ExecuteScalar returns Nothing, which maps to 0.
                Return If(r Is Nothing OrElse r Is DBNull.Value, 0, Convert.ToInt32(r))
            End Using
        End Using
    End Function

    ''' <summary>Telefono de un comprobante (vacio si no existe en la
    ''' empresa).</summary>
    Public Function TelefonoDeComprobante(empresaId As Integer, comprobanteId As Long) As String
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' Filtering by empresa_id means an id belonging to another company returns "" just
            ' like a missing id.
            Using cmd As New NpgsqlCommand("SELECT telefono FROM wha_comprobantes WHERE empresa_id=@e AND id=@id", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@id", comprobanteId)
                Dim r = cmd.ExecuteScalar()
                Return If(r Is Nothing OrElse r Is DBNull.Value, "", Convert.ToString(r))
            End Using
        End Using
    End Function

    ''' <summary>Bytes de la imagen de un comprobante (vacio si no la tiene).</summary>
    Public Function Imagen(empresaId As Integer, comprobanteId As Long) As Byte()
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT archivo FROM wha_comprobantes WHERE empresa_id=@e AND id=@id", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@id", comprobanteId)
                Dim r = cmd.ExecuteScalar()
                ' No row and a null archivo both give a zero-length array, so callers check
                ' Length, not Nothing.
                If r Is Nothing OrElse r Is DBNull.Value Then Return Array.Empty(Of Byte)
                Return CType(r, Byte())
            End Using
        End Using
    End Function

    ''' <summary>Cuantas conversaciones esperan al operador. 0 si no se
    ''' pudo contar.</summary>
    Public Function ContarPendientes(empresaId As Integer, Optional canalesPermitidos As List(Of Integer) = Nothing) As Integer
        ' Any failure, including a connection error, is logged at Debug level and reported as 0,
        ' so 0 does not guarantee an empty queue.
        Try
            Using cn = Conexion.ObtenerConexion
                cn.Open()
                Dim sql = "SELECT COUNT(*) FROM wha_conversaciones WHERE empresa_id=@e AND requiere_atencion=true"
                If canalesPermitidos IsNot Nothing Then
                    ' An empty channel list counts nothing, the same rule Listar applies.
                    If canalesPermitidos.Count = 0 Then Return 0
                    sql &= " AND canal_id IN (" & String.Join(",", canalesPermitidos) & ")"
                End If
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    ' COUNT returns a bigint, which is converted to Integer.
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            Serilog.Log.Debug(ex, "WhatsApp: no se pudo contar lo pendiente")
            Return 0
        End Try
    End Function

    ''' <summary>Responde al remitente desde la bandeja y marca la
    ''' conversacion como atendida.</summary>
    Public Function Responder(empresaId As Integer, telefono As String, texto As String) As WhatsAppPos.WhatsAppResultadoDTO
        ' Blank or whitespace-only text is rejected before any connection opens.
        If String.IsNullOrWhiteSpace(texto) Then Return New WhatsAppPos.WhatsAppResultadoDTO With {
            .Exito = False, .Mensaje = "Escribe algo antes de mandar."}
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' The send and the flag update share one connection. If ResponderTexto throws,
            ' MarcarAtendida never runs and the conversation stays pending.
            WhatsAppPos.ResponderTexto(cn, empresaId, telefono, texto.Trim)
            MarcarAtendida(cn, empresaId, telefono)
        End Using
        Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = True, .Mensaje = "Mensaje encolado."}
    End Function

    ''' <summary>Marca la conversacion como atendida (sin mandar nada): la
    ''' sacan de la bandeja de pendientes.</summary>
    Public Function Atender(empresaId As Integer, telefono As String) As WhatsAppPos.WhatsAppResultadoDTO
        ' Clears the flag without sending anything and always reports success.
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            MarcarAtendida(cn, empresaId, telefono)
        End Using
        Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = True, .Mensaje = "Marcada como atendida."}
    End Function

    ''' <summary>
    ''' Matches on company and phone only, so the flag clears on every channel's conversation for
    ''' that phone. Touching updated_at also keeps the row inside Listar's days window.
    ''' </summary>
    Private Sub MarcarAtendida(cn As NpgsqlConnection, empresaId As Integer, telefono As String)
        Using cmd As New NpgsqlCommand("UPDATE wha_conversaciones SET requiere_atencion=false, updated_at=CURRENT_TIMESTAMP
             WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Vincula manualmente una conversacion a un cliente. Queda
    ''' como consentimiento aceptado. Si el telefono tiene comprobantes que
    ''' esperan al cliente, se asigna cada uno al cliente.</summary>
    Public Function AsignarCliente(empresaId As Integer, telefono As String, clienteId As Integer, usuarioId As Integer) As WhatsAppPos.WhatsAppResultadoDTO
        ' Rejects a missing client before the phone is looked at.
        If clienteId <= 0 Then Return New WhatsAppPos.WhatsAppResultadoDTO With {
            .Exito = False, .Mensaje = "Elige un cliente."}
        ' Normalized with default country code 52; an empty result means the number could not be
        ' used. The normalized form is the key, and the raw input is stored alongside it as
        ' telefono_crudo.
        Dim tel = WhatsAppPos.NormalizarTelefono(telefono, "52")
        If tel = "" Then Return New WhatsAppPos.WhatsAppResultadoDTO With {
            .Exito = False, .Mensaje = "El telefono no es valido."}
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            ' The upsert on (empresa_id, telefono) keeps one consent row per phone. An existing
            ' row is repointed to the new client and set to ACEPTADO, while origen, texto and
            ' fecha keep their first values.
            Using cmd As New NpgsqlCommand("INSERT INTO wha_consentimiento (empresa_id, destinatario_tipo, destinatario_id, telefono,
                   telefono_crudo, estado, origen, texto, fecha, usuario_id)
                 VALUES (@e,'CLIENTE',@c,@t,@tc,'ACEPTADO','PANEL','Asignado por el operador desde el panel de WhatsApp',CURRENT_TIMESTAMP,@u)
                 ON CONFLICT (empresa_id, telefono) DO UPDATE SET destinatario_tipo='CLIENTE',
                   destinatario_id=EXCLUDED.destinatario_id, estado='ACEPTADO', usuario_id=EXCLUDED.usuario_id,
                   updated_at=CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", clienteId)
                cmd.Parameters.AddWithValue("@t", tel)
                cmd.Parameters.AddWithValue("@tc", telefono)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The audit entry is written after the consent connection is disposed, with clienteId as
        ' the record id.
        Bitacora.RegistrarBitacora("ASIGNAR", "wha_consentimiento", clienteId, "Telefono " & tel & " asignado al cliente " & clienteId & " desde el panel de WhatsApp")
        ' Comprobantes que esperaban al cliente: se asignan uno a uno.
        Dim avisos As New List(Of String)
        ' Receipts are fetched with the normalized phone. Each one is assigned separately, and
        ' every non-empty string returned is kept as a notice for the operator.
        For Each compId In ComprobantesEsperandoCliente(empresaId, tel)
            Dim av = ""
            Dim res = ComprobantePagoPos.AsignarCliente(empresaId, compId, clienteId, usuarioId, av)
            If Not String.IsNullOrWhiteSpace(res) Then avisos.Add(res)
        Next
        ' Notices are appended after the success text, separated by spaces.
        Return New WhatsAppPos.WhatsAppResultadoDTO With {
            .Exito = True,
            .Mensaje = If(avisos.Count = 0, "Cliente asignado.", "Cliente asignado. " & String.Join(" ", avisos))}
    End Function

    ''' <summary>
    ''' Only POR_REVISAR and POR_LEER qualify here; PROPUESTO receipts, which Listar counts as
    ''' pending, are left alone. Results come in ascending id order.
    ''' </summary>
    Private Function ComprobantesEsperandoCliente(empresaId As Integer, telefono As String) As List(Of Long)
        Dim ids As New List(Of Long)
        Using cn = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id FROM wha_comprobantes WHERE empresa_id=@e AND telefono=@t
                  AND estado IN ('POR_REVISAR','POR_LEER') ORDER BY id", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@t", telefono)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ids.Add(dr.GetInt64(0))
                    End While
                End Using
            End Using
        End Using
        Return ids
    End Function

    ''' <summary>
    ''' Line breaks become spaces before trimming. A text longer than largo keeps largo-1 characters
    ''' plus an ellipsis, so 100 characters with largo 90 become 89 characters and "…", 90 in all.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        If texto Is Nothing Then Return ""
        Dim t = texto.Replace(vbCr, " ").Replace(vbLf, " ").Trim
        If t.Length <= largo Then Return t
        Return t.Substring(0, largo - 1) & "…"
    End Function

End Module

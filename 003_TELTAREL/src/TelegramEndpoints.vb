' Exposes the HTTP routes under /api/telegram for setting up a Telegram bot: reading and saving
' its settings, listing, creating and deleting chat destinations, switching which events each
' destination receives, and sending a test message. Every handler runs the same "telConfig"
' permission check first, then opens its own connection and scopes its queries to the company from
' WhatsAppEndpoints.EmpresaDeLaSesion. Bot settings go through TelegramPos.LeerConfig and
' GuardarConfig. Destinations live in tel_destinos and their event switches in
' tel_destino_eventos. Failures reach the client as ErrorResponseDTO messages instead of
' propagating.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Endpoints API /api/telegram.</summary>
Public Module TelegramEndpoints
    ''' <summary>
    ''' Only registers the routes on the given app, so it has to be called while the app is being
    ''' built, before it starts serving requests.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/telegram/config",
            Function()
                ' Any non-Nothing result from the permission check is returned as is, so the
                ' handler never touches the database for a denied caller.
                Dim deny = PermisosApi.Denegado("telConfig")
                If deny IsNot Nothing Then Return deny
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        Dim cfg = TelegramPos.LeerConfig(cn, WhatsAppEndpoints.EmpresaDeLaSesion())
                        '--- El panel pide esto en vivo: si el bot esta vivo pero no va a llegarle
                        '    ni un solo aviso a nadie, morimos de ganas preguntando por que.
                        Dim advertencia As String = ""
                        ' Only one warning is reported, chosen in order: missing token, then bot
                        ' switched off, then no reachable chat. For example, a saved token with
                        ' Habilitado true and zero linked chats yields the third message.
                        If cfg.Token = "" Then
                            advertencia = "Todavia no hay bot. Crealo en Telegram con @BotFather (/newbot) y pega aqui su token."
                        ElseIf Not cfg.Habilitado Then
                            advertencia = "El bot esta configurado pero apagado: no va a mandar ningun aviso."
                        Else
                            Dim enganchados As Integer = 0
                            ' Counts only active destinations of this company that already have a
                            ' chat_id, since only those can receive a message.
                            Using cmd As New Npgsql.NpgsqlCommand("SELECT COUNT(*) FROM tel_destinos WHERE empresa_id=@e AND activo AND chat_id <> ''", cn)
                                cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                                enganchados = Convert.ToInt32(cmd.ExecuteScalar())
                            End Using
                            If enganchados = 0 Then
                                advertencia = "No hay ningun chat enganchado, asi que los avisos no tienen a quien llegarle. Agrega un destino y abre su enlace desde el celular."
                            End If
                        End If
                        ' El token jamas sale del backend: solo decimos si hay o no uno.
                        Return Results.Ok(New ConfigDTO With {
                            .Habilitado = cfg.Habilitado,
                            .TokenConfigurado = (cfg.Token <> ""),
                            .BotUsuario = cfg.BotUsuario,
                            .Advertencia = advertencia})
                    End Using
                Catch ex As Exception
                    ' Every handler maps any exception, whether from the database or from
                    ' TelegramPos, to a 400 that carries the exception text.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/telegram/config",
            Function(req As GuardarConfigDTO)
                Dim deny = PermisosApi.Denegado("telConfig")
                If deny IsNot Nothing Then Return deny
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        Dim botUsuario As String = ""
                        ' A blank token means the client is not changing it. In that case the
                        ' stored bot username is kept so the reply still reports it.
                        If Not String.IsNullOrWhiteSpace(req.Token) Then
                            '--- Token nuevo o distinto: hay que presentarse con el ANTES de guardarlo
                            '    para que, si el token esta mal, se entere de una vez y no guarde basura.
                            Dim err As String = TelegramPos.QuienSoy(req.Token.Trim(), botUsuario)
                            ' A non-empty error string from QuienSoy stops the request here,
                            ' before GuardarConfig runs, so a token Telegram rejected is never
                            ' stored.
                            If err <> "" Then
                                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Telegram no acepto ese token: " & err})
                            End If
                        Else
                            botUsuario = TelegramPos.LeerConfig(cn, WhatsAppEndpoints.EmpresaDeLaSesion()).BotUsuario
                        End If
                        ' The enabled flag and the bot username are saved together on every call,
                        ' including when the token was left blank.
                        TelegramPos.GuardarConfig(cn, WhatsAppEndpoints.EmpresaDeLaSesion(), req.Habilitado, req.Token, botUsuario)
                        ' The reply includes the bot username so the panel can show which bot is
                        ' now in use without another GET.
                        Return Results.Ok(New With {.exito = True, .botUsuario = botUsuario})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/telegram/destinos",
            Function()
                Dim deny = PermisosApi.Denegado("telConfig")
                If deny IsNot Nothing Then Return deny
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        ' The bot username is read first because each destination's start link is
                        ' built from it.
                        Dim botUsuario = TelegramPos.LeerConfig(cn, WhatsAppEndpoints.EmpresaDeLaSesion()).BotUsuario
                        Dim destinos As New List(Of TelegramPos.DestinoDTO)
                        Using cmd As New Npgsql.NpgsqlCommand(
                            "SELECT id, nombre, chat_id, tipo, codigo_enganche, activo " &
                            "  FROM tel_destinos WHERE empresa_id=@e ORDER BY nombre, id", cn)
                            cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                            Using rd = cmd.ExecuteReader
                                ' The ordinal reads expect non-null text in chat_id, tipo and
                                ' codigo_enganche. A NULL there would throw and come back as a
                                ' 400.
                                While rd.Read()
                                    Dim codigo As String = rd.GetString(4)
                                    destinos.Add(New TelegramPos.DestinoDTO With {
                                        .Id = rd.GetInt32(0), .Nombre = rd.GetString(1), .ChatId = rd.GetString(2),
                                        .Tipo = rd.GetString(3), .CodigoEnganche = codigo,
                                        .Enganchado = (rd.GetString(2) <> ""), .Activo = rd.GetBoolean(5),
                                        .Enlace = If(codigo <> "" AndAlso botUsuario <> "", "https://t.me/" & botUsuario & "?start=" & codigo, "")})
                                End While
                            End Using
                        End Using
                        '--- Para cada destino, que eventos tiene prendidos (en UNA consulta barata
                        '    por destino; son poquitos, no pasa nada).
                        For Each d In destinos
                            ' Runs one query per destination after the first reader is closed,
                            ' because a second command cannot run on the connection while that
                            ' reader is still open. Only active subscriptions are collected, so
                            ' switched-off events do not appear in Eventos.
                            Using cmd As New Npgsql.NpgsqlCommand(
                                "SELECT evento_codigo FROM tel_destino_eventos WHERE destino_id=@d AND activo", cn)
                                cmd.Parameters.AddWithValue("@d", d.Id)
                                Using rd = cmd.ExecuteReader
                                    While rd.Read()
                                        d.Eventos.Add(rd.GetString(0))
                                    End While
                                End Using
                            End Using
                        Next
                        ' The list comes back ordered by name, with id breaking ties between
                        ' destinations of the same name.
                        Return Results.Ok(destinos)
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/telegram/destinos",
            Function(req As DestinoNuevoDTO)
                Dim deny = PermisosApi.Denegado("telConfig")
                If deny IsNot Nothing Then Return deny
                ' A blank or whitespace name is rejected before any connection is opened.
                If String.IsNullOrWhiteSpace(req.Nombre) Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Ponle nombre al destino: es lo que vas a ver en la lista de avisos."})
                End If
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        ' The reply carries only the id that CrearDestino returns for the new
                        ' destination.
                        Return Results.Ok(New With {.Id = TelegramPos.CrearDestino(cn, WhatsAppEndpoints.EmpresaDeLaSesion(), req.Nombre)})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/telegram/destinos/{id}/eliminar",
            Function(id As Integer)
                Dim deny = PermisosApi.Denegado("telConfig")
                If deny IsNot Nothing Then Return deny
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        ' The empresa_id condition means an id belonging to another company
                        ' deletes nothing. The reply is still success when no row matched.
                        Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM tel_destinos WHERE id=@i AND empresa_id=@e", cn)
                            cmd.Parameters.AddWithValue("@i", id)
                            cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                            cmd.ExecuteNonQuery()
                        End Using
                        Return Results.Ok(New With {.exito = True})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '--- Prender o apagar un evento en un destino (y a que umbral le avisa).
        app.MapPost("/api/telegram/suscripcion",
            Function(req As SuscripcionDTO)
                Dim deny = PermisosApi.Denegado("telConfig")
                If deny IsNot Nothing Then Return deny
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        ' The INSERT ... SELECT produces a row only if the destination belongs to
                        ' this company, so the ON CONFLICT update is also reached only for owned
                        ' destinations. The upsert relies on (destino_id, evento_codigo) being
                        ' unique: the first call inserts, and later calls overwrite activo and
                        ' umbral.
                        Using cmd As New Npgsql.NpgsqlCommand(
                            "INSERT INTO tel_destino_eventos (destino_id, evento_codigo, umbral, activo) " &
                            "SELECT @d, @ev, @u, @a " &
                            " WHERE EXISTS (SELECT 1 FROM tel_destinos WHERE id=@d AND empresa_id=@e) " &
                            "ON CONFLICT (destino_id, evento_codigo) DO UPDATE SET activo=@a, umbral=@u", cn)
                            cmd.Parameters.AddWithValue("@d", req.DestinoId)
                            ' A null event code is stored as an empty string, and surrounding
                            ' spaces are trimmed so " x " and "x" hit the same row.
                            cmd.Parameters.AddWithValue("@ev", (If(req.EventoCodigo, "")).Trim())
                            cmd.Parameters.AddWithValue("@u", req.Umbral)
                            cmd.Parameters.AddWithValue("@a", req.Activo)
                            cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                            ' Zero affected rows can only mean the ownership check found no
                            ' destination, so it is reported as 404 rather than 400.
                            If cmd.ExecuteNonQuery() = 0 Then
                                Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "Ese destino no existe."})
                            End If
                        End Using
                        Return Results.Ok(New With {.exito = True})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '--- "Mandar al chat de prueba": para que te convenzas de un golpe de que ya quedo.
        app.MapPost("/api/telegram/probar/{id}",
            Function(id As Integer)
                Dim deny = PermisosApi.Denegado("telConfig")
                If deny IsNot Nothing Then Return deny
                Try
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        Dim cfg = TelegramPos.LeerConfig(cn, WhatsAppEndpoints.EmpresaDeLaSesion())
                        ' Without a token there is nothing to send with, so this returns a 409
                        ' before looking up the destination.
                        If cfg.Token = "" Then
                            Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = "Todavia no hay token del bot."})
                        End If
                        Dim chat As String = ""
                        Using cmd As New Npgsql.NpgsqlCommand("SELECT chat_id FROM tel_destinos WHERE id=@i AND empresa_id=@e", cn)
                            cmd.Parameters.AddWithValue("@i", id)
                            cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                            Dim o = cmd.ExecuteScalar()
                            ' A missing row, a DBNull and an empty chat_id all become "", so an
                            ' unknown id and a destination not yet linked get the same 409.
                            chat = If(o Is Nothing OrElse o Is DBNull.Value, "", Convert.ToString(o))
                        End Using
                        If chat = "" Then
                            Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = "Ese destino todavia no esta enganchado: abre su enlace desde el celular y toca Iniciar."})
                        End If
                        ' The text carries a <b> tag, lines are joined with vbLf, and it ends with
                        ' the server's current time in FormatoPos.FormatoFechaHora.
                        Dim err As String = TelegramPos.Mandar(cfg.Token, chat, _
                            "<b>Prueba de TELTAREL</b>" & vbLf &
                            "Si estas leyendo esto, los avisos ya llegan a este chat." & vbLf &
                            DateTime.Now.ToString(FormatoPos.FormatoFechaHora))
                        ' Mandar reports failure as a non-empty string. That text goes back as a
                        ' 409 so the panel can show what Telegram replied.
                        If err <> "" Then Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = err})
                        Return Results.Ok(New With {.exito = True})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

    ' ==========================================================================================
    '  DTOs. El "Get" de config NO incluye el token: saldria por la red en cada pregunta y no
    '  hay razon para eso.
    ' ==========================================================================================
    Public Class ConfigDTO
        Public Property Habilitado As Boolean
        ''' <summary>
        ''' Only says whether a token is stored, so the token itself never appears in the GET reply.
        ''' </summary>
        Public Property TokenConfigurado As Boolean
        Public Property BotUsuario As String = ""
        ''' <summary>
        ''' Empty when none of the three warning conditions in the GET handler applies.
        ''' </summary>
        Public Property Advertencia As String = ""
    End Class

    Public Class GuardarConfigDTO
        Public Property Habilitado As Boolean
        ''' <summary>
        ''' Blank or whitespace means "keep the current bot": it skips the QuienSoy check and the
        ''' stored username is reused.
        ''' </summary>
        Public Property Token As String = ""
    End Class

    Public Class DestinoNuevoDTO
        Public Property Nombre As String = ""
    End Class

    Public Class SuscripcionDTO
        Public Property DestinoId As Integer
        ''' <summary>
        ''' Null is treated as empty and the value is trimmed before it is used as the key of the
        ''' subscription row.
        ''' </summary>
        Public Property EventoCodigo As String = ""
        ''' <summary>
        ''' False keeps the subscription row but switches it off. The destination listing then
        ''' leaves it out of Eventos.
        ''' </summary>
        Public Property Activo As Boolean
        ''' <summary>
        ''' Written to umbral both on first insert and on every later update of the same destination
        ''' and event.
        ''' </summary>
        Public Property Umbral As Decimal
    End Class
End Module
End Namespace

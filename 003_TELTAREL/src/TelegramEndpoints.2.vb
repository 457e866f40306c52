' Registers the HTTP endpoints behind the Telegram alert settings: reading and saving the bot's
' on/off state and token, listing, creating and deleting destinations (channels or groups),
' subscribing an event to a destination, and sending a test message. Each handler first asks
' PermisosApi for the telConfig permission and returns its denial unchanged, then opens its own
' Npgsql connection and filters tel_destinos by the session's company from
' WhatsAppEndpoints.EmpresaDeLaSesion. Bot settings go through TelegramPos.LeerConfig and
' GuardarConfig, and the token read there is what the test endpoint hands to TelegramPos.Mandar.
' Any exception inside a handler becomes a 400 carrying the exception message, while the test
' endpoint's expected refusals come back as 409. Mapear has to run on the WebApplication before it
' starts serving, so that the routes exist.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL
Public Module TelegramEndpoints
    ''' <summary>
    ''' Answer of the config GET. TokenConfigurado reports only whether a token is stored, so no
    ''' endpoint here sends the token itself back.
    ''' </summary>
    Public Class ConfigDTO
        Public Property Habilitado As Boolean
        Public Property TokenConfigurado As Boolean
        Public Property BotUsuario As String = ""
        Public Property Advertencia As String = ""
    End Class
    ''' <summary>
    ''' Body of the config POST. A blank Token means the stored bot username is kept and no check is
    ''' made with Telegram.
    ''' </summary>
    Public Class GuardarConfigDTO
        Public Property Habilitado As Boolean
        Public Property Token As String = ""
    End Class
    Public Class DestinoNuevoDTO
        Public Property Nombre As String = ""
    End Class
    ''' <summary>
    ''' Body of the subscription POST. Umbral is written as given, so leaving it out stores 0, and
    ''' Activo False switches a subscription off without deleting its row.
    ''' </summary>
    Public Class SuscripcionDTO
        Public Property DestinoId As Integer
        Public Property EventoCodigo As String = ""
        Public Property Activo As Boolean
        Public Property Umbral As Decimal
    End Class

    ''' <summary>
    ''' Only registers routes. Nothing runs until a request arrives, and each handler reads the
    ''' session company itself for that request.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' ---- Telegram. Todo con permiso telConfig.

        ' Estado del bot: si esta enganchado, si hay token, y una advertencia
        ' humana cuando falta algo para que los avisos lleguen de verdad.
        app.MapGet("/api/telegram/config", Function() As IResult
                                               ' The permission check runs before the Try, so a
                                               ' denial goes back exactly as PermisosApi built it
                                               ' and is never turned into a 400.
                                               Dim deny = PermisosApi.Denegado("telConfig")
                                               If deny IsNot Nothing Then Return deny
                                               Try
                                                   ' One connection per request, and Using disposes it
                                                   ' on every path, including the early returns inside.
                                                   Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                       conn.Open()
                                                       Dim conf = TelegramPos.LeerConfig(conn, WhatsAppEndpoints.EmpresaDeLaSesion())
                                                       Dim adv = ""
                                                       ' Warnings are checked in order and only the first
                                                       ' match is kept: missing token, then bot switched
                                                       ' off, then no hooked chats. The count query runs
                                                       ' only when the first two checks pass.
                                                       If conf.Token = "" Then
                                                           adv = "Todavia no hay bot. Crealo en Telegram con @BotFather (/newbot) y pega aqui su token."
                                                       ElseIf Not conf.Habilitado Then
                                                           adv = "El bot esta configurado pero apagado: no va a mandar ningun aviso."
                                                       Else
                                                           Dim enganchados As Integer = 0
                                                           ' Counts only active destinations whose chat_id is
                                                           ' non-empty. A NULL chat_id also fails the
                                                           ' comparison, so it is not counted. Example: two
                                                           ' active destinations, one with a chat_id, gives 1
                                                           ' and no warning.
                                                           Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM tel_destinos WHERE empresa_id=@e AND activo AND chat_id <> ''", conn)
                                                               cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                                                               enganchados = Convert.ToInt32(cmd.ExecuteScalar())
                                                           End Using
                                                           If enganchados = 0 Then
                                                               adv = "No hay ningun chat enganchado, asi que los avisos no tienen a quien llegarle. Agrega un destino y abre su enlace desde el celular."
                                                           End If
                                                       End If
                                                       ' An empty Advertencia means none of the three
                                                       ' checks fired.
                                                       Return Results.Ok(New ConfigDTO With {
                                            .Habilitado = conf.Habilitado,
                                            .TokenConfigurado = conf.Token <> "",
                                            .BotUsuario = conf.BotUsuario,
                                            .Advertencia = adv})
                                                   End Using
                                               Catch ex As Exception
                                                   ' Any failure, a database or connection error
                                                   ' included, is reported as 400 with the raw
                                                   ' exception message.
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        ' Saves the on/off switch and, when one is given, a new token, all under the same
        ' telConfig permission.
        app.MapPost("/api/telegram/config", Function(req As GuardarConfigDTO) As IResult
                                                Dim deny = PermisosApi.Denegado("telConfig")
                                                If deny IsNot Nothing Then Return deny
                                                Try
                                                    Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                        conn.Open()
                                                        Dim usuario As String = ""
                                                        ' A new token is checked with Telegram before
                                                        ' anything is stored. QuienSoy returns an error
                                                        ' text, empty on success, and is handed usuario,
                                                        ' which is what gets saved as the bot username.
                                                        If Not String.IsNullOrWhiteSpace(req.Token) Then
                                                            Dim err = TelegramPos.QuienSoy(req.Token.Trim(), usuario)
                                                            ' A rejected token stops here, before GuardarConfig,
                                                            ' so the stored configuration is left as it was.
                                                            If err <> "" Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Telegram no acepto ese token: " & err})
                                                        Else
                                                            ' With a blank token the stored username is reused,
                                                            ' so switching Habilitado alone keeps the bot
                                                            ' username that destination links are built from.
                                                            usuario = TelegramPos.LeerConfig(conn, WhatsAppEndpoints.EmpresaDeLaSesion()).BotUsuario
                                                        End If
                                                        ' Saving happens only after the token check passed
                                                        ' or was skipped, and the response echoes the
                                                        ' username that was saved.
                                                        TelegramPos.GuardarConfig(conn, WhatsAppEndpoints.EmpresaDeLaSesion(), req.Habilitado, req.Token, usuario)
                                                        Return Results.Ok(New With {.ok = True, .botUsuario = usuario})
                                                    End Using
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        ' Destinos (canales/grupos) y enganches
        app.MapGet("/api/telegram/destinos", Function() As IResult
                                                 Dim deny = PermisosApi.Denegado("telConfig")
                                                 If deny IsNot Nothing Then Return deny
                                                 Try
                                                     Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                         conn.Open()
                                                         ' The bot username is read once, up front, because
                                                         ' every destination's link is built from it.
                                                         Dim bot = TelegramPos.LeerConfig(conn, WhatsAppEndpoints.EmpresaDeLaSesion()).BotUsuario
                                                         Dim lista As New List(Of TelegramPos.DestinoDTO)
                                                         ' Ordered by name and then id, so destinations with
                                                         ' equal names still come back in a stable order.
                                                         Using cmd As New NpgsqlCommand("SELECT id, nombre, chat_id, tipo, codigo_enganche, activo " &
                                                                                       "  FROM tel_destinos WHERE empresa_id=@e ORDER BY nombre, id", conn)
                                                             cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                                                             Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                                                                 While rd.Read()
                                                                     ' Enganchado is derived from chat_id being
                                                                     ' non-empty, the same test the config warning and
                                                                     ' the test endpoint use.
                                                                     Dim codigo = rd.GetString(4)
                                                                     ' The link is left empty when either the hook code
                                                                     ' or the bot username is missing. Example: bot MiBot
                                                                     ' and code abc give MiBot's start link with abc as
                                                                     ' its start parameter, while with no bot configured
                                                                     ' every row gets an empty Enlace.
                                                                     lista.Add(New TelegramPos.DestinoDTO With {
                                                                          .Id = rd.GetInt32(0),
                                                                          .Nombre = rd.GetString(1),
                                                                          .ChatId = rd.GetString(2),
                                                                          .Tipo = rd.GetString(3),
                                                                          .CodigoEnganche = codigo,
                                                                          .Enganchado = rd.GetString(2) <> "",
                                                                          .Activo = rd.GetBoolean(5),
                                                                          .Enlace = If(codigo <> "" AndAlso bot <> "",
                                                                                       "https://t.me/" & bot & "?start=" & codigo, "")})
                                                                 End While
                                                             End Using
                                                         End Using
                                                         ' Events are loaded in a second pass, after the
                                                         ' first reader is closed, because Npgsql allows only
                                                         ' one open reader per connection. This costs one
                                                         ' query per destination.
                                                         For Each d In lista
                                                             ' Only active subscriptions are listed, so an event
                                                             ' switched off through the subscription endpoint
                                                             ' drops out of Eventos although its row remains.
                                                             Using cmd As New NpgsqlCommand("SELECT evento_codigo FROM tel_destino_eventos WHERE destino_id=@d AND activo", conn)
                                                                 cmd.Parameters.AddWithValue("@d", d.Id)
                                                                 Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                                                                     While rd.Read()
                                                                         d.Eventos.Add(rd.GetString(0))
                                                                     End While
                                                                 End Using
                                                             End Using
                                                         Next
                                                         Return Results.Ok(lista)
                                                     End Using
                                                 Catch ex As Exception
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        ' Creates an empty destination for the session's company. It has no chat until someone
        ' opens its link.
        app.MapPost("/api/telegram/destinos", Function(req As DestinoNuevoDTO) As IResult
                                                  Dim deny = PermisosApi.Denegado("telConfig")
                                                  If deny IsNot Nothing Then Return deny
                                                  ' Blank or whitespace-only names are rejected before
                                                  ' any connection is opened.
                                                  If String.IsNullOrWhiteSpace(req.Nombre) Then
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Ponle nombre al destino: es lo que vas a ver en la lista de avisos."})
                                                  End If
                                                  Try
                                                      Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                          conn.Open()
                                                          ' CrearDestino's return value is sent back as id.
                                                          Return Results.Ok(New With {.id = TelegramPos.CrearDestino(conn, WhatsAppEndpoints.EmpresaDeLaSesion(), req.Nombre)})
                                                      End Using
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' Deletes a destination by id within the session's company.
        app.MapPost("/api/telegram/destinos/{id}/eliminar", Function(id As Integer) As IResult
                                                                Dim deny = PermisosApi.Denegado("telConfig")
                                                                If deny IsNot Nothing Then Return deny
                                                                Try
                                                                    Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                                        conn.Open()
                                                                        ' The company filter means an id from another
                                                                        ' company deletes nothing. The answer is ok whether
                                                                        ' or not a row was removed.
                                                                        Using cmd As New NpgsqlCommand("DELETE FROM tel_destinos WHERE id=@i AND empresa_id=@e", conn)
                                                                            cmd.Parameters.AddWithValue("@i", id)
                                                                            cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                                                                            cmd.ExecuteNonQuery()
                                                                        End Using
                                                                        Return Results.Ok(New With {.ok = True})
                                                                    End Using
                                                                Catch ex As Exception
                                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                End Try
                                                            End Function)

        ' Suscripcion de un evento a un destino (el manager de suscripciones).
        app.MapPost("/api/telegram/suscripcion", Function(req As SuscripcionDTO) As IResult
                                                     ' Turns one event on or off for one destination and
                                                     ' sets its threshold, all in a single statement.
                                                     Dim deny = PermisosApi.Denegado("telConfig")
                                                     If deny IsNot Nothing Then Return deny
                                                     Try
                                                         Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                             conn.Open()
                                                             ' Upsert keyed on (destino_id, evento_codigo), which
                                                             ' PostgreSQL accepts only if that pair has a unique
                                                             ' constraint: the first call inserts, and later
                                                             ' calls only overwrite activo and umbral. The row
                                                             ' comes from a SELECT on tel_destinos filtered by
                                                             ' company, so an id that is missing or belongs to
                                                             ' another company inserts nothing, and the endpoint
                                                             ' still answers ok.
                                                             Using cmd As New NpgsqlCommand("INSERT INTO tel_destino_eventos (destino_id, evento_codigo, umbral, activo) " &
                                                                                           "SELECT id, @ev, @u, @a FROM tel_destinos WHERE id=@d AND empresa_id=@e " &
                                                                                           "ON CONFLICT (destino_id, evento_codigo) DO UPDATE SET activo=@a, umbral=@u", conn)
                                                                 cmd.Parameters.AddWithValue("@d", req.DestinoId)
                                                                 cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                                                                 ' A null event code becomes an empty string and
                                                                 ' surrounding spaces are trimmed, so " X " and "X"
                                                                 ' reach the same row.
                                                                 cmd.Parameters.AddWithValue("@ev", (If(req.EventoCodigo, "")).Trim())
                                                                 cmd.Parameters.AddWithValue("@u", req.Umbral)
                                                                 cmd.Parameters.AddWithValue("@a", req.Activo)
                                                                 cmd.ExecuteNonQuery()
                                                             End Using
                                                             Return Results.Ok(New With {.ok = True})
                                                         End Using
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

        ' Mensaje de prueba a un destino ya enganchado.
        app.MapPost("/api/telegram/probar/{id}", Function(id As Integer) As IResult
                                                     ' Sends a fixed test message to one destination, to
                                                     ' confirm that the token and the chat both work.
                                                     Dim deny = PermisosApi.Denegado("telConfig")
                                                     If deny IsNot Nothing Then Return deny
                                                     Try
                                                         Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
                                                             conn.Open()
                                                             ' The token is checked first because nothing can be
                                                             ' sent without it. Missing token, unhooked
                                                             ' destination and send error all answer 409, not
                                                             ' 400.
                                                             Dim conf = TelegramPos.LeerConfig(conn, WhatsAppEndpoints.EmpresaDeLaSesion())
                                                             If conf.Token = "" Then Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = "Todavia no hay token del bot."})
                                                             Dim chatId As String = ""
                                                             Using cmd As New NpgsqlCommand("SELECT chat_id FROM tel_destinos WHERE id=@i AND empresa_id=@e", conn)
                                                                 cmd.Parameters.AddWithValue("@i", id)
                                                                 cmd.Parameters.AddWithValue("@e", WhatsAppEndpoints.EmpresaDeLaSesion())
                                                                 Dim r = cmd.ExecuteScalar()
                                                                 ' A missing row, a NULL chat_id and an empty chat_id
                                                                 ' all end up as an empty string, so an unknown id or
                                                                 ' another company's id gets the same not-hooked
                                                                 ' message.
                                                                 chatId = If(r Is Nothing OrElse r Is DBNull.Value, "", Convert.ToString(r))
                                                             End Using
                                                             If chatId = "" Then Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = "Ese destino todavia no esta enganchado: abre su enlace desde el celular y toca Iniciar."})
                                                             ' The text ends with the server's current time in
                                                             ' FormatoPos.FormatoFechaHora, so repeated tests can
                                                             ' be told apart in the chat.
                                                             Dim err = TelegramPos.Mandar(conf.Token, chatId,
                                                                 "<b>Prueba de TELTAREL</b>" & vbLf & "Si estas leyendo esto, los avisos ya llegan a este chat." & vbLf & DateTime.Now.ToString(FormatoPos.FormatoFechaHora))
                                                             ' Mandar returns an error text, empty on success,
                                                             ' and that text is passed on to the caller as is.
                                                             If err <> "" Then Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = err})
                                                             Return Results.Ok(New With {.ok = True})
                                                         End Using
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)
    End Sub
End Module
End Namespace

Imports System.Net.Http
Imports System.Text.Json
Imports System.Threading
Imports Npgsql
Imports Serilog

''' <summary>
''' Activación digital de licencia. En Punto de venta NUNCA se frena nada; lo único
''' que cambia en pantalla es el estado de la licencia. La activación y la
''' reconfirmación traen la licencia firmada, la importan y avisan cuánto margen
''' queda, pero jamás impiden operar. Si no hay internet o el portal no responde,
''' se conserva la última confirmación y el sistema sigue exactamente igual.
'''
''' Estados que se exponen:
'''   - SIN_LICENCIA  : la instalación no tiene una licencia importada todavía.
'''   - AL_DIA        : confirmada hace 15 días o menos; todo normal.
'''   - POR_CONFIRMAR : todavía no se ha podido confirmar, o ya pasaron más de
'''                     15 días desde la última confirmación y aún queda margen
'''                     de gracia.
'''   - GRACIA_VENCIDA: pasaron tantos días sin confirmar que el margen de gracia
'''                     se acabó. Es solo un recordatorio para revisar el internet
'''                     o pedir soporte; la operación NUNCA se detiene.
'''   - RECHAZADA     : el portal la rechazó. También es solo un aviso; el
'''                     sistema sigue.
''' </summary>
Public Module LicenciaActivacionPos

    ''' <summary>Días tras los cuales la licencia deja de estar al día.</summary>
    Public Const DiasEntreValidaciones As Integer = 15
    ''' <summary>Margen de gracia por defecto, hasta que el portal mande el suyo.</summary>
    Public Const DiasDeGraciaPorDefecto As Integer = 30

    ''' <summary>
    ''' One shared client for every call. Each request is awaited synchronously, so a call can block
    ''' its caller for up to 20 seconds. Confirmar may make two requests in a row (emitir, then
    ''' validar).
    ''' </summary>
    Private ReadOnly httpCliente As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}
    ''' <summary>Host del portal de licencias; TELTAREL_PORTAL_LICENCIAS lo apunta a otro (un stand-in en esta maquina).</summary>
    Private ReadOnly PortalLicencias As String = If(Environment.GetEnvironmentVariable("TELTAREL_PORTAL_LICENCIAS"), "https://portal-licencias.example")

    ''' <summary>
    ''' Safe to run on every call: it creates the table, guarantees the row with id=1, and adds
    ''' dias_gracia to a table that lacks it. Errors are only logged, so the callers carry on.
    ''' </summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        Try
            Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS sis_licencia_activacion (
  id int NOT NULL DEFAULT 1,
  serie varchar(64) NOT NULL DEFAULT '',
  instalacion varchar(80) NOT NULL DEFAULT '',
  ultima_confirmacion timestamp NULL DEFAULT NULL,
  ultimo_intento timestamp NULL DEFAULT NULL,
  ultimo_mensaje text NOT NULL DEFAULT '',
  rechazada boolean NOT NULL DEFAULT FALSE,
  dias_gracia int NOT NULL DEFAULT 30,
  PRIMARY KEY (id)
);", cn)
                cmd.ExecuteNonQuery()
            End Using
            ' Every UPDATE in this module targets id=1. Without this row, confirmations and
            ' attempts would update nothing and never be stored.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_licencia_activacion (id) VALUES (1) ON CONFLICT (id) DO NOTHING", cn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("ALTER TABLE sis_licencia_activacion ADD COLUMN IF NOT EXISTS dias_gracia int NOT NULL DEFAULT 30", cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Log.Warning(ex, "No se pudo asegurar la estructura de activacion de licencia")
        End Try
    End Sub

    ''' <summary>Lee el estado de la licencia a partir de la última confirmación
    ''' guardada. Nunca consulta al portal: eso es <see cref="Confirmar"/>.
    ''' Jamás lanza excepción: si no se puede leer la tabla, devuelve
    ''' POR_CONFIRMAR con el motivo.</summary>
    Public Function Estado() As EstadoActivacion
        Dim r As New EstadoActivacion()
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                AsegurarEstructura(cn)
                r.Instalacion = LicenciaSeguridad.ObtenerIdEquipo()
                r.Serie = SerieBase(cn)
                ' With no licence row at all, the activation table is not read and the state is
                ' SIN_LICENCIA.
                If r.Serie = "" Then
                    r.Estado = "SIN_LICENCIA"
                    r.Mensaje = "Esta instalacion no tiene una licencia importada."
                    Return r
                End If
                Using cmd As New NpgsqlCommand("SELECT ultima_confirmacion, ultimo_mensaje, rechazada, dias_gracia FROM sis_licencia_activacion WHERE id=1", cn)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            If Not dr.IsDBNull(0) Then r.UltimaConfirmacion = dr.GetDateTime(0)
                            r.Mensaje = If(dr.IsDBNull(1), "", dr.GetString(1))
                            ' The rejected flag outranks any confirmation date; it returns early
                            ' below.
                            If Not dr.IsDBNull(2) AndAlso dr.GetBoolean(2) Then r.Estado = "RECHAZADA"
                            ' A dias_gracia of zero or less is ignored, and Gracia keeps
                            ' DiasDeGraciaPorDefecto.
                            If Not dr.IsDBNull(3) AndAlso dr.GetInt32(3) > 0 Then
                                r.Gracia = dr.GetInt32(3)
                            End If
                        End If
                    End Using
                End Using
            End Using

            ' Rechazada: es solo un aviso, jamás detiene la operación.
            If r.Estado = "RECHAZADA" Then Return r

            If Not r.UltimaConfirmacion.HasValue Then
                ' Licencia que aún no se ha podido confirmar con el portal: el
                ' sistema NO se bloquea, solo avisa.
                r.Estado = "POR_CONFIRMAR"
                ' -1 marks "never confirmed", as distinct from 0 (confirmed today).
                r.DiasSinConfirmar = -1
                r.DiasDeGraciaRestantes = r.Gracia
                If r.Mensaje = "" Then
                    r.Mensaje = "Todavia no se ha podido confirmar la licencia con el portal."
                End If
                Return r
            End If

            ' Whole elapsed days, rounded down. A confirmation 15.9 days old gives 15, which is
            ' AL_DIA; one 16.0 days old gives 16. With Gracia 30, 20 days leaves 10 days
            ' (POR_CONFIRMAR), and 30 days leaves 0 (GRACIA_VENCIDA).
            r.DiasSinConfirmar = CInt(Math.Floor((DateTime.Now - r.UltimaConfirmacion.Value).TotalDays))
            r.DiasDeGraciaRestantes = Math.Max(0, r.Gracia - r.DiasSinConfirmar)

            ' This check runs before the grace check, so within 15 days the state is AL_DIA even
            ' when Gracia is 15 or less and no days remain.
            If r.DiasSinConfirmar <= DiasEntreValidaciones Then
                r.Estado = "AL_DIA"
                r.Mensaje = "Licencia confirmada el " & r.UltimaConfirmacion.Value.ToString(FormatoPos.FormatoFecha) & "."
            ElseIf r.DiasDeGraciaRestantes > 0 Then
                r.Estado = "POR_CONFIRMAR"
                r.Mensaje = "Sin confirmar desde hace " & r.DiasSinConfirmar &
                    " dias. El sistema sigue operando normalmente; quedan " & r.DiasDeGraciaRestantes &
                    " dias de margen. Se confirma solo en cuanto haya internet."
            Else
                r.Estado = "GRACIA_VENCIDA"
                r.Mensaje = "Llevan " & r.DiasSinConfirmar &
                    " dias sin poder confirmar la licencia. El sistema NO se detiene, pero conviene revisar la conexion o hablarle a soporte."
            End If
        Catch ex As Exception
            ' Any failure, including one after some fields were filled in, is reported as
            ' POR_CONFIRMAR. This function never throws.
            r.Estado = "POR_CONFIRMAR"
            r.Mensaje = "No se pudo leer el estado de la licencia: " & ex.Message
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Confirma la licencia con el portal. Salvo que se fuerce, no consulta si la
    ''' última confirmación fue hace menos de 24 horas. Primero, salvo que se salte,
    ''' pide al portal la licencia que firma para la serie; si el portal no tiene
    ''' contrato o llave para ella, valida la licencia que ya está importada. Sea cual
    ''' sea el resultado, NUNCA detiene la operación. Devuelve True solo si hubo una
    ''' confirmación exitosa.
    ''' </summary>
    Public Function Confirmar(Optional forzar As Boolean = False, Optional saltarContrato As Boolean = False) As Boolean
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                AsegurarEstructura(cn)

                Dim serie As String = SerieBase(cn)
                If serie = "" Then Return False

                ' A confirmation less than 24 hours old returns True without contacting the
                ' portal. AnotarIntento never moves ultima_confirmacion, so failed or rejected
                ' attempts in that window still return True here.
                If Not forzar Then
                    ' No conviene molestar al portal más de una vez al día.
                    Dim anterior As DateTime? = Nothing
                    Using cmd As New NpgsqlCommand("SELECT ultima_confirmacion FROM sis_licencia_activacion WHERE id=1", cn)
                        Dim val = cmd.ExecuteScalar()
                        If val IsNot Nothing AndAlso val IsNot DBNull.Value Then
                            anterior = Convert.ToDateTime(val)
                        End If
                    End Using
                    If anterior.HasValue AndAlso (DateTime.Now - anterior.Value).TotalHours < 24 Then
                        Return True
                    End If
                End If

                ' Si el portal firma una licencia para esa serie, se trae e importa.
                ' Si no hay contrato o llave, se valida la licencia que ya tenemos.
                If Not saltarContrato Then
                    Dim traer = PedirAlPortal(cn, serie)
                    ' Only SIN_CONTRATO and SIN_LLAVE fall through to validar. FIRMADA, RECHAZADA,
                    ' INVALIDA, ERROR and any other code end the confirmation here.
                    If traer.estado <> "SIN_CONTRATO" AndAlso traer.estado <> "SIN_LLAVE" Then
                        Return traer.exito
                    End If
                End If

                ' Se pregunta al portal si la licencia que tenemos sigue vigente.
                Dim datos = New Dictionary(Of String, String) From {
                    {"Serie", serie},
                    {"Instalacion", LicenciaSeguridad.ObtenerIdEquipo()},
                    {"Producto", "TELTAREL"},
                    {"Empresa", NombreEmpresa(cn)}
                }
                Dim contenido As New StringContent(JsonSerializer.Serialize(datos), Text.Encoding.UTF8, "application/json")
                Dim resp As HttpResponseMessage = httpCliente.PostAsync(PortalLicencias & "/api/licencia/validar", contenido).GetAwaiter().GetResult()
                ' The body is read before the status check. A failure while reading it goes to the
                ' catch and is recorded as no connection.
                Dim json As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                If Not resp.IsSuccessStatusCode Then
                    ' Falla del portal: se anota pero NO se detiene nada jamás.
                    AnotarIntento(cn, "El portal contesto " & CInt(resp.StatusCode) & ".", False)
                    Return False
                End If

                Dim vigente As Boolean = False
                Dim mensaje As String = ""
                Dim gracia As Integer = DiasDeGraciaPorDefecto
                Using doc As JsonDocument = JsonDocument.Parse(json)
                    Dim v As JsonElement
                    ' A reply without "vigente" counts as not current, so it is handled as a
                    ' rejection.
                    If doc.RootElement.TryGetProperty("vigente", v) Then vigente = v.GetBoolean()
                    Dim msg As JsonElement
                    If doc.RootElement.TryGetProperty("mensaje", msg) Then mensaje = If(msg.GetString(), "")
                    Dim g As JsonElement
                    ' A missing diasGracia, or one of zero or less, falls back to
                    ' DiasDeGraciaPorDefecto.
                    If doc.RootElement.TryGetProperty("diasGracia", g) AndAlso g.TryGetInt32(gracia) Then
                        If gracia <= 0 Then gracia = DiasDeGraciaPorDefecto
                    Else
                        gracia = DiasDeGraciaPorDefecto
                    End If
                End Using

                If vigente Then
                    ' The only place in this path that moves ultima_confirmacion. It also clears
                    ' the rejected flag and stores the portal's grace period.
                    Using cmd As New NpgsqlCommand("UPDATE sis_licencia_activacion SET serie=@s, instalacion=@i, ultima_confirmacion=NOW(), ultimo_intento=NOW(), ultimo_mensaje=@m, rechazada=FALSE, dias_gracia=@g WHERE id=1", cn)
                        cmd.Parameters.AddWithValue("@s", serie)
                        cmd.Parameters.AddWithValue("@i", LicenciaSeguridad.ObtenerIdEquipo())
                        cmd.Parameters.AddWithValue("@m", mensaje)
                        cmd.Parameters.AddWithValue("@g", gracia)
                        cmd.ExecuteNonQuery()
                    End Using
                    Return True
                End If
                ' El portal rechazó la licencia: solo queda el aviso; el sistema sigue igual.
                AnotarIntento(cn, mensaje, True)
                Log.Warning("Licencia RECHAZADA por el portal: {Mensaje}", mensaje)
                Return False
            End Using
        Catch ex As Exception
            Try
                ' A fresh connection, because the failure may have come from the first one. If
                ' this also fails, it is ignored.
                Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn.Open()
                    AnotarIntento(cn, "Sin conexion con el portal.", False)
                End Using
            Catch
            End Try
            ' Sin internet o portal caído: se conserva la última confirmación y el
            ' sistema sigue igual.
            Return False
        End Try
    End Function

    ''' <summary>Canjea la serie del contrato por la licencia firmada del portal y
    ''' devuelve el estado resultante con el aviso de lo que pasó. Si no se indica
    ''' serie, se usa la de la licencia instalada.
    ''' </summary>
    Public Function Activar(serie As String) As EstadoActivacion
        Dim accion As String
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                AsegurarEstructura(cn)
                Dim serieActual As String = SerieBase(cn)
                ' The serie is trimmed and uppercased. An empty one falls back to the installed
                ' serie; if that is empty too, the portal is not contacted.
                Dim s As String = (If(serie, "")).Trim().ToUpperInvariant()
                If s = "" Then s = serieActual
                If s = "" Then
                    accion = "Falta la serie del contrato: la da el portal en Licencias > TELTAREL."
                Else
                    Dim r = PedirAlPortal(cn, s)
                    If r.estado = "SIN_CONTRATO" OrElse r.estado = "SIN_LLAVE" Then
                        ' El portal no tiene nada que canjear: no hay contrato con
                        ' esa serie, o todavía no tiene llave para firmar.
                        If String.Equals(s, serieActual, StringComparison.OrdinalIgnoreCase) Then
                            ' Es la serie ya instalada: se confirma la licencia que hay.
                            accion = If(Confirmar(True, True),
                                "Activado: la licencia que ya tenia (sin contrato en el portal) quedo confirmada.",
                                "La licencia que ya tenia no se pudo confirmar; el motivo esta abajo.")
                        Else
                            accion = If(r.estado = "SIN_LLAVE",
                                "El portal todavia no firma licencias de TELTAREL (le falta su llave).",
                                "Esa serie no tiene contrato de TELTAREL en el portal.")
                        End If
                    Else
                        accion = r.mensaje
                    End If
                End If
            End Using
        Catch ex As Exception
            ' GetBaseException surfaces the innermost cause, such as the socket or DNS error
            ' inside an HttpRequestException.
            accion = "No se pudo hablar con el portal: " & ex.GetBaseException().Message
            Try
                Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn.Open()
                    AnotarIntento(cn, "Sin conexion con el portal.", False)
                End Using
            Catch
            End Try
        End Try

        ' The state is read back after the action, so the caller sees what was actually stored.
        ' Accion is the only field taken from this call.
        Dim resultado = Estado()
        resultado.Accion = accion
        Return resultado
    End Function

    ''' <summary>Le pide al portal la licencia que firma para esa serie. Si llega
    ''' FIRMADA, se verifica con LicenciaSeguridad.TryLeerContenido; si difiere de la
    ''' instalada se importa, y se registra la confirmación. Devuelve el código del
    ''' portal (FIRMADA, RECHAZADA, SIN_CONTRATO, SIN_LLAVE, ...), o INVALIDA / ERROR,
    ''' junto con el resultado y el mensaje.</summary>
    Private Function PedirAlPortal(cn As NpgsqlConnection, serie As String) As (estado As String, exito As Boolean, mensaje As String)
        Dim datos = New Dictionary(Of String, String) From {
            {"Serie", serie},
            {"Instalacion", LicenciaSeguridad.ObtenerIdEquipo()}
        }
        ' El portal responde 404 si no hay contrato con esa serie; si no, un JSON con
        ' "ok", "codigo", "mensaje", "licencia" (el texto firmado) y, opcionalmente,
        ' "diasGracia".
        Dim resp = httpCliente.PostAsync(PortalLicencias & "/api/licencia/teltarel/emitir", New StringContent(JsonSerializer.Serialize(datos), Text.Encoding.UTF8, "application/json")).GetAwaiter().GetResult()
        ' A 404 returns without recording an attempt, so the previous message and rejected flag
        ' stay as they were.
        If resp.StatusCode = System.Net.HttpStatusCode.NotFound Then
            Return ("SIN_CONTRATO", False, "")
        End If
        Dim respuesta As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        If Not resp.IsSuccessStatusCode Then
            Dim det = "El portal contesto " & CInt(resp.StatusCode) & "."
            AnotarIntento(cn, det, False)
            Return ("ERROR", False, det)
        End If

        Dim firmada As Boolean = False
        Dim estadoPortal As String = ""
        Dim mensaje As String = ""
        Dim licencia As String = ""
        Dim gracia As Integer = DiasDeGraciaPorDefecto
        Using doc As JsonDocument = JsonDocument.Parse(respuesta)
            Dim v As JsonElement
            ' "ok" is read only when it is a JSON boolean. Any other type leaves it False.
            If doc.RootElement.TryGetProperty("ok", v) AndAlso (v.ValueKind = JsonValueKind.True OrElse v.ValueKind = JsonValueKind.False) Then firmada = v.GetBoolean()
            Dim e As JsonElement
            If doc.RootElement.TryGetProperty("codigo", e) AndAlso e.ValueKind = JsonValueKind.String Then estadoPortal = e.GetString()
            Dim m As JsonElement
            If doc.RootElement.TryGetProperty("mensaje", m) AndAlso m.ValueKind = JsonValueKind.String Then mensaje = m.GetString()
            Dim l As JsonElement
            If doc.RootElement.TryGetProperty("licencia", l) AndAlso l.ValueKind = JsonValueKind.String Then licencia = l.GetString()
            Dim g As JsonElement
            If doc.RootElement.TryGetProperty("diasGracia", g) AndAlso g.ValueKind = JsonValueKind.Number AndAlso g.TryGetInt32(gracia) Then
                If gracia <= 0 Then gracia = DiasDeGraciaPorDefecto
            End If
        End Using
        ' When there is no "codigo", the licence counts as FIRMADA only if ok is true and a
        ' licence text came back; otherwise it is ERROR.
        If estadoPortal = "" Then estadoPortal = If(firmada AndAlso licencia <> "", "FIRMADA", "ERROR")

        ' Returned without recording an attempt; the caller decides the fallback.
        If estadoPortal = "SIN_CONTRATO" OrElse estadoPortal = "SIN_LLAVE" Then
            Return (estadoPortal, False, mensaje)
        End If
        If estadoPortal = "FIRMADA" Then
            Dim lic As LicenciaFirmada = Nothing
            Dim contenidoErr As String = ""
            ' CRLF is turned into LF before splitting, so the lines are the same whichever line
            ' endings the portal used.
            If Not LicenciaSeguridad.TryLeerContenido(licencia.Replace(vbCrLf, vbLf).Split(vbLf), lic, contenidoErr) Then
                ' La verificación corre siempre: si algo llega corrupto o
                ' modificado, se rechaza.
                Dim m1 = "La licencia que firmo el portal no verifica en este servidor: " & contenidoErr
                AnotarIntento(cn, m1, False)
                Return ("INVALIDA", False, m1)
            End If
            ' Firma de la licencia instalada con esa serie, para saber si cambió.
            Dim serieActual As String = ""
            ' Despite its name, this holds the signature of the installed licence with that serie,
            ' matched case-insensitively through citext. It stays "" when there is none, which
            ' makes the message below "adoptada".
            Using cmdAct As New NpgsqlCommand("SELECT COALESCE(firma,'') FROM sis_licencias WHERE serie=@s::citext", cn)
                cmdAct.Parameters.AddWithValue("@s", serie)
                Dim fActual = cmdAct.ExecuteScalar()
                If fActual IsNot Nothing AndAlso fActual IsNot DBNull.Value Then serieActual = CStr(fActual)
            End Using
            ' A DuracionDias of 0 means no expiry. Otherwise expiry is FechaInicio plus
            ' DuracionDias, for example start plus 365 days.
            Dim vence As String = If(lic.DuracionDias <> 0,
                                     "vence el " & lic.FechaInicio.AddDays(lic.DuracionDias).ToString(FormatoPos.FormatoFecha),
                                     "sin vencimiento")
            Dim accion As String
            ' Equal signatures mean the portal's licence is already installed, so nothing is
            ' imported.
            If serieActual = lic.Firma Then
                accion = $"Activado. Sin cambios: {lic.Empresa}, {lic.Edicion}, {vence}."
            Else
                ' La licencia del portal es nueva o distinta de la instalada: se importa.
                Dim importada = LicenciaPos.ImportarLicencia(licencia, True)
                ' A failed import returns INVALIDA before the confirmation is stored, so the last
                ' confirmation date stays as it was.
                If Not importada.Exito Then
                    AnotarIntento(cn, importada.Mensaje, False)
                    Return ("INVALIDA", False, importada.Mensaje)
                End If
                accion = If(serieActual = "",
                    $"Activado: licencia adoptada -- {lic.Empresa}, {lic.Edicion}, {vence}.",
                    $"Activado: la licencia se ajusto al contrato del portal -- {lic.Edicion}, {vence}.")
                Log.Information("Licencia {Serie} adoptada del portal: {Accion}", serie, accion)
            End If
            ' Confirmation is recorded both when unchanged and when imported, with the action text
            ' as the message.
            Using cmd As New NpgsqlCommand("UPDATE sis_licencia_activacion SET serie=@s, instalacion=@i, ultima_confirmacion=NOW(), ultimo_intento=NOW(), ultimo_mensaje=@m, rechazada=FALSE, dias_gracia=@g WHERE id=1", cn)
                cmd.Parameters.AddWithValue("@s", serie)
                cmd.Parameters.AddWithValue("@i", LicenciaSeguridad.ObtenerIdEquipo())
                cmd.Parameters.AddWithValue("@m", accion)
                cmd.Parameters.AddWithValue("@g", gracia)
                cmd.ExecuteNonQuery()
            End Using
            Return ("FIRMADA", True, accion)
        End If
        If estadoPortal = "RECHAZADA" Then
            AnotarIntento(cn, mensaje, True)
            Log.Warning("Licencia RECHAZADA por el portal: {Mensaje}", mensaje)
            Return (estadoPortal, False, mensaje)
        End If
        ' ERROR and unknown codes are recorded with rechazada=False, which clears any earlier
        ' rejection.
        AnotarIntento(cn, mensaje, False)
        Return (estadoPortal, False, mensaje)
    End Function

    ''' <summary>Anota el último intento para diagnóstico y soporte, con el estado que
    ''' haya dado el portal. No toca la fecha de última confirmación.</summary>
    Private Sub AnotarIntento(cn As NpgsqlConnection, mensaje As String, rechazada As Boolean)
        ' Errors are swallowed, so recording an attempt can never make the calling path fail.
        Try
            Using cmd As New NpgsqlCommand("UPDATE sis_licencia_activacion SET ultimo_intento=NOW(), ultimo_mensaje=@m, rechazada=@r WHERE id=1", cn)
                cmd.Parameters.AddWithValue("@m", If(mensaje, ""))
                cmd.Parameters.AddWithValue("@r", rechazada)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the newest base licence (es_base true) and falls back to the newest licence of any
    ''' kind. "" on none or on error, which callers treat as no licence.
    ''' </summary>
    Friend Function SerieBase(cn As NpgsqlConnection) As String
        Try
            Using cmd As New NpgsqlCommand("SELECT serie FROM sis_licencias WHERE COALESCE(es_base,FALSE) ORDER BY id DESC LIMIT 1", cn)
                Dim val = cmd.ExecuteScalar()
                If val IsNot Nothing AndAlso val IsNot DBNull.Value Then Return Convert.ToString(val)
            End Using
            Using cmd As New NpgsqlCommand("SELECT serie FROM sis_licencias ORDER BY id DESC LIMIT 1", cn)
                Dim val = cmd.ExecuteScalar()
                Return If(val Is Nothing OrElse val Is DBNull.Value, "", Convert.ToString(val))
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' "" when the company row is missing or unreadable. The portal request is still sent.
    ''' </summary>
    Private Function NombreEmpresa(cn As NpgsqlConnection) As String
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(nombre,'') FROM sis_empresa_configuracion WHERE id=1", cn)
                Dim val = cmd.ExecuteScalar()
                Return If(val Is Nothing OrElse val Is DBNull.Value, "", Convert.ToString(val))
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Defaults describe "no licence": SIN_LICENCIA, with Gracia at DiasDeGraciaPorDefecto until a
    ''' stored value replaces it.
    ''' </summary>
    Public Class EstadoActivacion
        Public Property Estado As String = "SIN_LICENCIA"
        Public Property Mensaje As String = ""
        Public Property Serie As String = ""
        Public Property Instalacion As String = ""
        Public Property UltimaConfirmacion As DateTime?
        Public Property DiasSinConfirmar As Integer
        ''' <summary>Días de margen de gracia que quedan.</summary>
        Public Property DiasDeGraciaRestantes As Integer
        ''' <summary>Margen de gracia en días (DiasDeGraciaPorDefecto hasta que el portal lo indique).</summary>
        Public Property Gracia As Integer = DiasDeGraciaPorDefecto
        ''' <summary>Qué pasó con el intento de activar.</summary>
        Public Property Accion As String = ""

        ''' <summary>Punto de venta no se frena jamás: la licencia solo informa.</summary>
        Public ReadOnly Property PuedeOperar As Boolean
            Get
                ' True whatever Estado says. No licence state ever stops sales.
                Return True
            End Get
        End Property
    End Class
End Module

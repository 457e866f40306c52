' VideoPos keeps a PostgreSQL catalogue of video recorders and IP cameras and talks to each device
' over its HTTP text API (ISAPI), using digest or basic credentials. It also links recorder
' channels to cash registers. A status check reads the disks, the live state of each channel and a
' search of recent recordings, then saves a per-channel snapshot that the alert reader later
' queries without touching the device. At sale time the register's cameras are photographed on a
' background task and stored as JPG rows. A clip for a photo is later pulled from the recorder's
' RTSP playback with FFmpeg and cached on disk, with semaphores that serialize the work per photo
' and per recorder. The clock offset read from the recorder shifts sale times into recorder time,
' and the retention setting drives a daily purge of photos and cached clips.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Npgsql

''' <summary>
''' Video de punto de venta: los grabadores de video (o camaras IP) de cada sucursal y las camaras
''' que vigilan cada caja.
'''
''' La conversacion con el grabador la hacemos nosotros, por su API de texto de Hikvision
''' (ISAPI): pedimos sus datos, sus canales, su reloj, su estado de grabacion o la foto de un canal.
'''
''' El esquema de la operativa:
'''   Grabador -> un canal por camara -> caja
'''   Una camara puede vigilar varias cajas
'''
''' El vigilante:
'''   avisa de las camaras de caja que no graban o estan desconectadas y de los discos con problema.
'''
''' El video clip a demanda:
'''   al ver una venta se puede ver el video de ese momento, sacado de la grabacion que ya tiene
'''   el grabador (por RTSP, recodificado a 720p y sin audio con FFmpeg). El clip se guarda en la
'''   carpeta de ProgramData de TELTAREL; se borra pasados los dias de retencion y, si falta, se
'''   vuelve a sacar del grabador.
''' </summary>
Public Module VideoPos

    ''' <summary>
    ''' Public keys for callers. ModuloCamaras is the single code used for both the licence check
    ''' and the sis_modulos on/off lookup, so the two checks can never disagree about which module
    ''' they mean.
    ''' </summary>
    Public Const PermisoGrabadores As String = "sisVideoGrabadores"
    Public Const PermisoVerFotos As String = "posVerVideoTicket"
    Public Const ModuloCamaras As String = "CAMARAS"

    ''' <summary>
    ''' Date of the last purge attempt, compared with Date.Today in TomarFotosDelTicket. It starts
    ''' at Date.MinValue, so the first photo run in a process purges. It is set before the purge
    ''' runs, so a purge that throws is not retried until the date changes.
    ''' </summary>
    Private ultimaPurga As Date = Date.MinValue

    ''' <summary>
    ''' One semaphore per photo id, created on first request and kept in the dictionary. ClipDeFoto
    ''' waits on it, so concurrent requests for the same clip run one after another and the later
    ''' one finds the cached file.
    ''' </summary>
    Private ReadOnly candadosClip As New ConcurrentDictionary(Of Long, SemaphoreSlim)
    ''' <summary>
    ''' One semaphore per recorder id. ExtraerClip holds it around the FFmpeg runs, so clips for
    ''' different photos on the same recorder are pulled one at a time.
    ''' </summary>
    Private ReadOnly candadosGrabador As New ConcurrentDictionary(Of Integer, SemaphoreSlim)

    ''' <summary>
    ''' Licence check only. It does not look at the on/off flag in sis_modulos, which ModuloPrendido
    ''' reads; the sale-time photo trigger uses this one, while the watchers use ModuloPrendido.
    ''' </summary>
    Public Function ModuloDisponible() As Boolean
        Return Sesion.ModuloLicenciado(ModuloCamaras)
    End Function

    ''' <summary>
    ''' Reads the module's active flag. A missing sis_modulos row becomes false through COALESCE,
    ''' and any error (no connection, missing table) also returns False, so the watchers return
    ''' empty lists instead of throwing.
    ''' </summary>
    Public Function ModuloPrendido() As Boolean
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmdMod As New NpgsqlCommand(
                    "SELECT COALESCE((SELECT activo FROM sis_modulos WHERE codigo=@c), false)", cn)
                    cmdMod.Parameters.AddWithValue("@c", ModuloCamaras)
                    Return Convert.ToBoolean(cmdMod.ExecuteScalar())
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

#Region "Grabadores"

    ''' <summary>
    ''' One row of cat_video_grabadores plus the number of camera assignments pointing at it. The
    ''' property defaults match the fallbacks GuardarGrabador applies when a field comes in blank or
    ''' zero.
    ''' </summary>
    Public Class GrabadorDTO
        Public Property Id As Integer
        Public Property SucursalId As Integer?
        Public Property Nombre As String = ""
        Public Property Marca As String = "HIKVISION"
        Public Property Tipo As String = "GRABADOR"
        Public Property Host As String = ""
        Public Property PuertoHttp As Integer = 80
        Public Property PuertoRtsp As Integer = 554
        Public Property Usuario As String = "admin"
        ''' <summary>Solo para escribir (alta o cambio de clave); vacia = no se toca la guardada</summary>
        Public Property Clave As String = ""
        ''' <summary>Al leerse: si tiene clave guardada</summary>
        Public Property TieneClave As Boolean
        Public Property Activo As Boolean = True
        Public Property Modelo As String = ""
        Public Property Serie As String = ""
        Public Property UltimaRevision As Date?
        Public Property UltimoEstado As String = ""
        ''' <summary>
        ''' Last clock offset noted by a probe, clock read or sync. ExtraerClip falls back to it
        ''' when the recorder's clock cannot be read live.
        ''' </summary>
        Public Property UltimoDesfaseSegundos As Integer?
        ''' <summary>
        ''' Count of cat_cajas_camaras rows that use this recorder, computed in the listing query.
        ''' </summary>
        Public Property Camaras As Integer
    End Class

    ''' <summary>
    ''' A channel as the device reports it. Habilitado is False only when the device sends
    ''' videoInputEnabled with the exact text "false".
    ''' </summary>
    Public Class CanalDTO
        Public Property Canal As Integer
        Public Property Nombre As String = ""
        Public Property Habilitado As Boolean = True
    End Class

    ''' <summary>
    ''' Result of one clock read. HoraGrabador keeps the device's raw text, HoraServidor is the
    ''' server's Date.Now at read time, and Ok means the offset is within 30 seconds either way.
    ''' </summary>
    Public Class RelojGrabadorDTO
        Public Property HoraGrabador As String = ""
        Public Property ZonaHoraria As String = ""
        Public Property Modo As String = ""
        Public Property HoraServidor As Date
        ''' <summary>Segundos que esta el grabador respecto del servidor (+ adelantado, - atrasado)</summary>
        Public Property DesfaseSegundos As Integer
        Public Property Ok As Boolean
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' Connection data for one device, filled by LeerAcceso with the password already decrypted. It
    ''' is passed by value to the request helpers, so one database read serves several HTTP calls.
    ''' </summary>
    Private Structure Acceso
        Public Host As String
        Public Puerto As Integer
        Public Usuario As String
        Public Clave As String
        Public Nombre As String
        Public Tipo As String
    End Structure

    ''' <summary>
    ''' Active recorders come first, then they are sorted by name. Column 9 is a boolean expression
    ''' that is true when an encrypted password is stored, so the password itself never leaves the
    ''' database here. COUNT(*) comes back as bigint, hence GetInt64 followed by a conversion.
    ''' </summary>
    Public Function ListarGrabadores() As List(Of GrabadorDTO)
        Dim lista As New List(Of GrabadorDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT g.id, g.sucursal_id, g.nombre, g.marca, g.tipo, g.host, g.puerto_http, " &
                "g.puerto_rtsp, g.usuario, COALESCE(g.password_cifrado,'') <> '', g.activo, " &
                "COALESCE(g.modelo,''), COALESCE(g.serie,''), g.ultima_revision, COALESCE(g.ultimo_estado,''), " &
                "g.ultimo_desfase_segundos, (SELECT COUNT(*) FROM cat_cajas_camaras c WHERE c.grabador_id = g.id) " &
                "FROM cat_video_grabadores g ORDER BY g.activo DESC, g.nombre", cn)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        lista.Add(New GrabadorDTO With {
                            .Id = r.GetInt32(0),
                            .SucursalId = If(r.IsDBNull(1), CType(Nothing, Integer?), r.GetInt32(1)),
                            .Nombre = r.GetString(2),
                            .Marca = r.GetString(3),
                            .Tipo = r.GetString(4),
                            .Host = r.GetString(5),
                            .PuertoHttp = r.GetInt32(6),
                            .PuertoRtsp = r.GetInt32(7),
                            .Usuario = r.GetString(8),
                            .TieneClave = r.GetBoolean(9),
                            .Activo = r.GetBoolean(10),
                            .Modelo = r.GetString(11),
                            .Serie = r.GetString(12),
                            .UltimaRevision = If(r.IsDBNull(13), CType(Nothing, Date?), r.GetDateTime(13)),
                            .UltimoEstado = r.GetString(14),
                            .UltimoDesfaseSegundos = If(r.IsDBNull(15), CType(Nothing, Integer?), r.GetInt32(15)),
                            .Camaras = Convert.ToInt32(r.GetInt64(16))
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Da de alta un grabador (nuevo) o lo cambia; <c>Clave</c> vacia no cambia la clave guardada</summary>
    Public Function GuardarGrabador(g As GrabadorDTO, usuarioId As Integer) As Integer
        ' Validation runs before any database work, and the ArgumentException texts are shown to
        ' the user as they are.
        If g Is Nothing Then Throw New ArgumentException("No llego el grabador.")
        If String.IsNullOrWhiteSpace(g.Nombre) Then Throw New ArgumentException("Ponle un nombre al grabador.")
        If String.IsNullOrWhiteSpace(g.Host) Then Throw New ArgumentException("Falta la direccion (IP) del grabador.")

        ' Tipo is normalized to one of two values: "camara_ip" in any case becomes CAMARA_IP, and
        ' anything else, blank included, becomes GRABADOR.
        Dim tipo = If(String.Equals(g.Tipo, "CAMARA_IP", StringComparison.OrdinalIgnoreCase), "CAMARA_IP", "GRABADOR")
        ' The password is encrypted only when one is supplied. A Nothing here becomes NULL, which
        ' the UPDATE's COALESCE(@c, password_cifrado) turns into "keep the stored one"; on INSERT
        ' it stores NULL.
        Dim cifrada As String = If(String.IsNullOrEmpty(g.Clave), Nothing, Cifrado.Cifrar(g.Clave))

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Id > 0 selects UPDATE, otherwise INSERT. Both end in RETURNING id, so ExecuteScalar
            ' yields the row id either way. An UPDATE for an id that no longer exists returns no
            ' row, ExecuteScalar gives Nothing, and the "no longer exists" error follows.
            Dim sql As String =
                If(g.Id > 0,
                   "UPDATE cat_video_grabadores SET sucursal_id=@s, nombre=@n, marca=@m, tipo=@t, " &
                   "host=@h, puerto_http=@ph, puerto_rtsp=@pr, usuario=@u, " &
                   "password_cifrado=COALESCE(@c, password_cifrado), activo=@a, updated_at=CURRENT_TIMESTAMP " &
                   "WHERE id=@id RETURNING id",
                   "INSERT INTO cat_video_grabadores (sucursal_id, nombre, marca, tipo, host, puerto_http, " &
                   "puerto_rtsp, usuario, password_cifrado, activo) " &
                   "VALUES (@s, @n, @m, @t, @h, @ph, @pr, @u, @c, @a) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                ' A null, zero or negative branch id is stored as NULL. The parameter is typed so
                ' that DBNull carries an integer type.
                cmd.Parameters.Add("@s", NpgsqlTypes.NpgsqlDbType.Integer).Value =
                    If(g.SucursalId.GetValueOrDefault() > 0, CType(g.SucursalId.Value, Object), DBNull.Value)
                cmd.Parameters.AddWithValue("@n", g.Nombre.Trim())
                ' Fallbacks for blank or non-positive input: the brand becomes HIKVISION,
                ' otherwise it is trimmed and upper-cased. Ports at or below zero become 80 and
                ' 554, and a blank user becomes admin. For example, PuertoHttp 0 is saved as 80.
                cmd.Parameters.AddWithValue("@m", If(String.IsNullOrWhiteSpace(g.Marca), "HIKVISION", g.Marca.Trim().ToUpperInvariant()))
                cmd.Parameters.AddWithValue("@t", tipo)
                cmd.Parameters.AddWithValue("@h", g.Host.Trim())
                cmd.Parameters.AddWithValue("@ph", If(g.PuertoHttp > 0, g.PuertoHttp, 80))
                cmd.Parameters.AddWithValue("@pr", If(g.PuertoRtsp > 0, g.PuertoRtsp, 554))
                cmd.Parameters.AddWithValue("@u", If(String.IsNullOrWhiteSpace(g.Usuario), "admin", g.Usuario.Trim()))
                cmd.Parameters.Add("@c", NpgsqlTypes.NpgsqlDbType.Varchar).Value = If(cifrada IsNot Nothing, CType(cifrada, Object), DBNull.Value)
                cmd.Parameters.AddWithValue("@a", g.Activo)
                cmd.Parameters.AddWithValue("@id", g.Id)
                Dim res = cmd.ExecuteScalar()
                If res Is Nothing Then Throw New InvalidOperationException("Ese grabador ya no existe.")
                Dim idNuevo As Integer = Convert.ToInt32(res)
                ' The audit line records ALTA or ACTUALIZAR, the name and the host. It only notes
                ' that the password changed, never its value.
                Bitacora.RegistrarBitacora(If(g.Id > 0, "ACTUALIZAR", "ALTA"), "cat_video_grabadores", idNuevo,
                                  "Grabador de video " & g.Nombre.Trim() & " (" & g.Host.Trim() & ")" &
                                  If(cifrada IsNot Nothing, ", clave cambiada", ""))
                Return idNuevo
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Deleting zero rows raises "no longer exists". The audit line is written only after a row was
    ''' actually removed.
    ''' </summary>
    Public Sub EliminarGrabador(id As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM cat_video_grabadores WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Ese grabador ya no existe.")
            End Using
        End Using
        Bitacora.RegistrarBitacora("ELIMINAR", "cat_video_grabadores", id, "Grabador de video eliminado (y sus camaras de caja)")
    End Sub

#End Region

#Region "Hablarle al grabador (API de texto)"

    ''' <summary>
    ''' Every device operation starts here, so the stored password is decrypted on each call. An
    ''' unknown id throws before any network traffic.
    ''' </summary>
    Private Function LeerAcceso(id As Integer) As Acceso
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT host, puerto_http, usuario, COALESCE(password_cifrado,''), nombre, tipo " &
                "FROM cat_video_grabadores WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Throw New InvalidOperationException("Ese grabador no existe.")
                    Return New Acceso With {
                        .Host = r.GetString(0),
                        .Puerto = r.GetInt32(1),
                        .Usuario = r.GetString(2),
                        .Clave = Cifrado.Descifrar(r.GetString(3)),
                        .Nombre = r.GetString(4),
                        .Tipo = r.GetString(5)
                    }
                End Using
            End Using
        End Using
    End Function

    Private Function Cliente(a As Acceso, Optional segundos As Integer = 8) As HttpClient
        Dim bases As New Uri("http://" & a.Host & If(a.Puerto = 80, "", ":" & a.Puerto) & "/")
        ' Hikvision pide autenticacion "Digest"; si el equipo pidiera la basica, tambien se contesta
        Dim credenciales As New CredentialCache()
        credenciales.Add(bases, "Digest", New NetworkCredential(a.Usuario, a.Clave))
        credenciales.Add(bases, "Basic", New NetworkCredential(a.Usuario, a.Clave))
        ' PreAuthenticate False means credentials are sent only after the device's challenge,
        ' which digest authentication needs anyway.
        Dim manejador As New HttpClientHandler With {.Credentials = credenciales, .PreAuthenticate = False}
        Return New HttpClient(manejador) With {.BaseAddress = bases, .Timeout = TimeSpan.FromSeconds(segundos)}
    End Function

    ''' <summary>
    ''' Builds, but does not throw, a user-facing exception from a failed response. The body is read
    ''' best-effort so that a 401 can report the device's lock state or its remaining login
    ''' attempts. For example, a 401 whose body carries retryLoginTime 3 ends with "le quedan 3
    ''' intentos".
    ''' </summary>
    Private Function Falla(r As HttpResponseMessage, que As String) As Exception
        Dim cuerpo As String = ""
        Try : cuerpo = r.Content.ReadAsStringAsync().GetAwaiter().GetResult() : Catch : End Try
        If r.StatusCode = HttpStatusCode.Unauthorized Then
            Dim reintentos = ValorXml(cuerpo, "retryLoginTime")
            Dim candado = ValorXml(cuerpo, "lockStatus")
            Return New InvalidOperationException(
                "El grabador no acepto el usuario y la clave" &
                If(candado = "lock",
                   " y BLOQUEO al usuario por intentos fallidos; espera a que se libere.",
                   If(reintentos <> "", " (le quedan " & reintentos & " intentos antes de bloquearse).", ".")))
        End If
        ' The "contesto <code>" wording is matched by CanalesDeGrabador's "contesto 40" filter to
        ' skip unsupported endpoints, so rewording this text changes that fallback. A 401 produces
        ' the message above, which does not contain that text, so a login failure is not skipped
        ' there.
        Return New InvalidOperationException("El grabador contesto " & CInt(r.StatusCode) & " al " & que & ".")
    End Function

    ''' <summary>
    ''' El cuerpo de Hikvision trae espacios de nombres que cambian entre modelos; se les quitan
    ''' para leer los elementos solo por su nombre
    ''' </summary>
    Private Function SinEspacioDeNombres(xml As String) As XElement
        ' Renaming every element to its local name and dropping the xmlns declarations lets the
        ' callers use Element("model") and similar without namespaces. XElement.Parse throws on a
        ' body that is not XML, and the callers' catch blocks turn that into a message.
        Dim doc As XElement = XElement.Parse(xml)
        For Each e In doc.DescendantsAndSelf()
            e.Name = e.Name.LocalName
            e.ReplaceAttributes(e.Attributes().Where(Function(at) Not at.IsNamespaceDeclaration))
        Next
        Return doc
    End Function

    ''' <summary>
    ''' Plain regex match on the first element with exactly this name and no attributes. It works
    ''' even on bodies that were never parsed, such as error replies. The name goes into the pattern
    ''' unescaped, so callers pass simple tag names. Empty input or no match returns "".
    ''' </summary>
    Private Function ValorXml(xml As String, nombre As String) As String
        If String.IsNullOrEmpty(xml) Then Return ""
        Dim m = System.Text.RegularExpressions.Regex.Match(xml, "<" & nombre & ">([^<]*)</" & nombre & ">")
        Return If(m.Success, m.Groups(1).Value.Trim(), "")
    End Function

    ''' <summary>
    ''' Synchronous GET with an 8-second timeout. A non-success status throws the exception built by
    ''' Falla, while connection errors and timeouts propagate as they are for MensajeDeRed to
    ''' translate.
    ''' </summary>
    Private Function PedirTexto(a As Acceso, ruta As String, que As String) As String
        Using c As HttpClient = Cliente(a, 8)
            Using r As HttpResponseMessage = c.GetAsync(ruta).GetAwaiter().GetResult()
                If Not r.IsSuccessStatusCode Then Throw Falla(r, que)
                Return r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Always stamps the revision time and the state text, cut to 300 characters. Model, serial and
    ''' offset are overwritten only when supplied, because NULL parameters fall through COALESCE. A
    ''' failed probe therefore keeps the previously known model.
    ''' </summary>
    Private Sub AnotarRevision(id As Integer, estado As String,
                               Optional modelo As String = Nothing, Optional serie As String = Nothing,
                               Optional desfase As Integer? = Nothing)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE cat_video_grabadores SET ultima_revision=CURRENT_TIMESTAMP, ultimo_estado=@e, " &
                "modelo=COALESCE(@m, modelo), serie=COALESCE(@s, serie), " &
                "ultimo_desfase_segundos=COALESCE(@d, ultimo_desfase_segundos) WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@e", If(estado.Length > 300, estado.Substring(0, 300), estado))
                cmd.Parameters.Add("@m", NpgsqlTypes.NpgsqlDbType.Varchar).Value = If(modelo Is Nothing, CType(DBNull.Value, Object), CType(modelo, Object))
                cmd.Parameters.Add("@s", NpgsqlTypes.NpgsqlDbType.Varchar).Value = If(serie Is Nothing, CType(DBNull.Value, Object), CType(serie, Object))
                cmd.Parameters.Add("@d", NpgsqlTypes.NpgsqlDbType.Integer).Value = If(desfase.HasValue, CType(desfase.Value, Object), DBNull.Value)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Verifica que el grabador conteste, quien es y como esta su reloj; lo anota</summary>
    Public Function ProbarGrabador(id As Integer) As String
        ' LeerAcceso sits outside the Try, so an unknown recorder throws its own message and
        ' nothing is noted.
        Dim a = LeerAcceso(id)
        Try
            Dim info = SinEspacioDeNombres(PedirTexto(a, "ISAPI/System/deviceInfo", "pedirle sus datos"))
            Dim modelo = If(info.Element("model")?.Value, "")
            Dim serie = If(info.Element("serialNumber")?.Value, "")
            Dim firmware = If(info.Element("firmwareVersion")?.Value, "")
            Dim msg = "Conectado: " & modelo & If(firmware <> "", " (firmware " & firmware & ")", "") &
                      If(serie <> "", ", serie " & serie, "")
            ' A clock failure does not fail the probe. reloj stays Nothing and the stored offset
            ' is left unchanged.
            Dim reloj As RelojGrabadorDTO = Nothing
            Try
                reloj = LeerReloj(a)
                msg &= ". Reloj: " & reloj.Mensaje
            Catch ex As Exception
                msg &= ". Reloj: no se pudo leer (" & ex.Message & ")"
            End Try
            AnotarRevision(id, msg, modelo, serie, If(reloj Is Nothing, CType(Nothing, Integer?), reloj.DesfaseSegundos))
            Return msg
        Catch ex As Exception
            ' A failed probe is noted as "Sin conexion" with the raw exception text, while the
            ' caller receives the translated message.
            AnotarRevision(id, "Sin conexion: " & ex.Message)
            Throw New InvalidOperationException(MensajeDeRed(ex, a))
        End Try
    End Function

    ''' <summary>
    ''' InvalidOperationException texts come from Falla or from this module's own checks and are
    ''' already user-facing, so they pass through unchanged. TaskCanceledException is what the
    ''' HttpClient timeout raises. Anything else is prefixed with the host.
    ''' </summary>
    Private Function MensajeDeRed(ex As Exception, a As Acceso) As String
        If TypeOf ex Is InvalidOperationException Then Return ex.Message
        If TypeOf ex Is Threading.Tasks.TaskCanceledException Then
            Return "El grabador " & a.Host & " no contesto a tiempo (revisa que este encendido y que el servidor llegue a esa red)."
        End If
        Return "No se pudo hablar con el grabador " & a.Host & ": " & ex.Message
    End Function

#End Region

#Region "Leer el grabador (canales, fotos y reloj)"

    ''' <summary>
    ''' Lista los canales del grabador. Para un grabador lee sus listas de canales de video;
    ''' una camara IP es ella misma su unico canal
    ''' </summary>
    Public Function CanalesDeGrabador(id As Integer) As List(Of CanalDTO)
        ' An IP camera is reported as a single channel 1 named after the device, with no network
        ' call.
        Dim a = LeerAcceso(id)
        Dim res As New List(Of CanalDTO)

        If a.Tipo = "CAMARA_IP" Then
            res.Add(New CanalDTO With {.Canal = 1, .Nombre = a.Nombre})
            Return res
        End If

        Try
            ' Se leen las dos listas de canales que puede dar el grabador
            For Each ep In {"ISAPI/System/Video/inputs/channels", "ISAPI/ContentMgmt/InputProxy/channels"}
                Dim xml As String
                Try
                    xml = PedirTexto(a, ep, "leer sus canales")
                Catch ex As InvalidOperationException When ex.Message.Contains("contesto 40")
                    ' 40x: este grabador no da esa lista de canales, se prueba la otra
                    Continue For
                End Try

                Dim doc = SinEspacioDeNombres(xml)
                For Each c In doc.Descendants().Where(Function(e) e.Name.LocalName = "VideoInputChannel" OrElse e.Name.LocalName = "InputProxyChannel")
                    Dim numero As Integer
                    If Integer.TryParse(If(c.Element("id")?.Value, ""), numero) AndAlso
                       Not res.Any(Function(x) x.Canal = numero) Then
                        ' A missing videoInputEnabled element counts as enabled; only the literal
                        ' "false" marks the channel as disabled.
                        Dim activo = If(c.Element("videoInputEnabled")?.Value, "true")
                        res.Add(New CanalDTO With {
                            .Canal = numero,
                            .Nombre = If(c.Element("name")?.Value, "Canal " & numero).Trim(),
                            .Habilitado = (activo <> "false")
                        })
                    End If
                Next
            Next
        Catch ex As Exception
            Throw New InvalidOperationException(MensajeDeRed(ex, a))
        End Try

        ' Reached empty when both lists were unsupported or carried no numeric ids. The result is
        ' sorted by channel number because the two lists may interleave.
        If res.Count = 0 Then Throw New InvalidOperationException("El grabador no reporto canales.")
        Return res.OrderBy(Function(c) c.Canal).ToList()
    End Function

    ''' <summary>La foto (JPG) de un canal del grabador</summary>
    Public Function FotoDeCanal(id As Integer, canal As Integer) As Byte()
        ' The public entry reads the access data and delegates to the private overload, which the
        ' photo loop reaches through this same path for each camera.
        Return FotoDeCanal(LeerAcceso(id), canal)
    End Function

    ''' <summary>
    ''' The request path appends "01" to the channel number, so channel 2 requests
    ''' ISAPI/Streaming/channels/201/picture, with a 10-second timeout. Every failure, including
    ''' HTTP errors and a non-JPG body, leaves as an InvalidOperationException with a user-facing
    ''' text.
    ''' </summary>
    Private Function FotoDeCanal(a As Acceso, canal As Integer) As Byte()
        If canal <= 0 Then Throw New ArgumentException("Canal invalido.")
        Try
            Using c As HttpClient = Cliente(a, 10)
                Using r As HttpResponseMessage = c.GetAsync("ISAPI/Streaming/channels/" & canal & "01/picture").GetAwaiter().GetResult()
                    If Not r.IsSuccessStatusCode Then Throw Falla(r, "pedir la imagen del canal " & canal)
                    Dim bytes = r.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                    ' un JPG empieza con FF D8: si viene otra cosa, el equipo no mando la imagen
                    If bytes.Length < 4 OrElse bytes(0) <> &HFF OrElse bytes(1) <> &HD8 Then
                        Throw New InvalidOperationException("El canal " & canal & " no devolvio una imagen.")
                    End If
                    Return bytes
                End Using
            End Using
        Catch ex As Exception
            Throw New InvalidOperationException(MensajeDeRed(ex, a))
        End Try
    End Function

    ''' <summary>
    ''' No error handling here: HTTP and parse failures propagate to the caller. The offset is the
    ''' device's clock-face time (the DateTime part, ignoring any zone suffix) minus the server's
    ''' local Date.Now. For example, device 10:00:45 against server 10:00:00 gives +45, which is not
    ''' Ok and reads "DESAJUSTADO +45 s". Unreadable text leaves DesfaseSegundos at 0 and Ok False.
    ''' </summary>
    Private Function LeerReloj(a As Acceso) As RelojGrabadorDTO
        Dim xml As String = PedirTexto(a, "ISAPI/System/time", "leer su reloj")
        Dim r = SinEspacioDeNombres(xml)
        Dim localTime = If(r.Element("localTime")?.Value, "")
        Dim res As New RelojGrabadorDTO With {
            .HoraGrabador = localTime,
            .ZonaHoraria = If(r.Element("timeZone")?.Value, ""),
            .Modo = If(r.Element("timeMode")?.Value, ""),
            .HoraServidor = Date.Now
        }
        Dim hora As DateTimeOffset
        If DateTimeOffset.TryParse(localTime, CultureInfo.InvariantCulture, DateTimeStyles.None, hora) Then
            res.DesfaseSegundos = CInt((hora.DateTime - res.HoraServidor).TotalSeconds)
            res.Ok = Math.Abs(res.DesfaseSegundos) <= 30
            res.Mensaje = If(res.Ok,
                             "en hora (" & res.DesfaseSegundos & " s)",
                             "DESAJUSTADO " & Desfase(res.DesfaseSegundos)) &
                          ", zona " & res.ZonaHoraria & ", modo " & res.Modo
        Else
            res.Mensaje = "hora ilegible (" & localTime & ")"
        End If
        Return res
    End Function

    ''' <summary>
    ''' Formats the absolute offset with a sign. For example, -3725 s is 1 h 2 min 5 s and prints
    ''' "-1 h 2 min", and 125 prints "+2 min 5 s". It is only called for offsets beyond 30 seconds,
    ''' so zero never reaches it.
    ''' </summary>
    Private Function Desfase(s As Integer) As String
        Dim t = TimeSpan.FromSeconds(Math.Abs(s))
        Dim signo = If(s > 0, "+", "-")
        If t.TotalHours >= 1 Then Return signo & CInt(Math.Floor(t.TotalHours)) & " h " & t.Minutes & " min"
        If t.TotalMinutes >= 1 Then Return signo & t.Minutes & " min " & t.Seconds & " s"
        Return signo & t.Seconds & " s"
    End Function

    ''' <summary>
    ''' A live clock read that also stores the offset on the recorder row, which ExtraerClip uses as
    ''' its fallback.
    ''' </summary>
    Public Function RelojDeGrabador(id As Integer) As RelojGrabadorDTO
        Dim a = LeerAcceso(id)
        Try
            Dim r = LeerReloj(a)
            AnotarRevision(id, "Reloj: " & r.Mensaje, desfase:=r.DesfaseSegundos)
            Return r
        Catch ex As Exception
            Throw New InvalidOperationException(MensajeDeRed(ex, a))
        End Try
    End Function

    ''' <summary>
    ''' Ajusta el reloj del grabador; los videos se ligan a la venta por su hora. Si hay servidor
    ''' de hora se le pone; el cuerpo manda tambien la hora del servidor. La hora de antes y la de
    ''' despues pasan a la bitacora
    ''' </summary>
    Public Function SincronizarReloj(id As Integer, usuarioId As Integer) As RelojGrabadorDTO
        ' Order of steps: read the clock before, optionally set the NTP server, set the time and
        ' zone, pause, read again, note the result, then audit the before and after values. Any
        ' failure along the way is translated and thrown, with nothing noted.
        Dim a = LeerAcceso(id)
        Dim cfg = LeerConfigVideo()
        Try
            Dim antes = LeerReloj(a)
            Dim ntp = cfg.ServidorNtp.Trim
            Using c As HttpClient = Cliente(a, 10)
                If ntp <> "" Then
                    Dim servidor = ntp
                    Dim esIp As Boolean = False
                    Dim ip As Net.IPAddress = Nothing
                    ' An IP literal goes in ipAddress as it is; a host name goes in hostName
                    ' XML-escaped. The port is 123 and the sync interval is 60.
                    esIp = Net.IPAddress.TryParse(servidor, ip)
                    Dim servidores = "<?xml version=""1.0"" encoding=""UTF-8""?>" &
                        "<NTPServer><id>1</id><addressingFormatType>" & If(esIp, "ipaddress", "hostname") & "</addressingFormatType>" &
                        If(esIp, "<ipAddress>" & ntp & "</ipAddress>", "<hostName>" & SecurityElement(ntp) & "</hostName>") &
                        "<portNo>123</portNo><synchronizeInterval>60</synchronizeInterval></NTPServer>"
                    Using pon As HttpResponseMessage = c.PutAsync("ISAPI/System/time/ntpServers/1",
                            New StringContent(servidores, Encoding.UTF8, "application/xml")).GetAwaiter().GetResult()
                        If Not pon.IsSuccessStatusCode Then Throw Falla(pon, "poner el servidor de hora")
                    End Using
                End If
                ' The mode is NTP when a server is configured and manual otherwise. localTime is
                ' the server's own clock formatted without a zone, so the offset after the sync is
                ' measured against that same clock. The configured zone text is escaped and sent
                ' as stored.
                Dim hora = "<?xml version=""1.0"" encoding=""UTF-8""?><Time>" &
                           "<timeMode>" & If(ntp <> "", "NTP", "manual") & "</timeMode>" &
                           "<localTime>" & Date.Now.ToString("yyyy-MM-ddTHH:mm:ss") & "</localTime>" &
                           "<timeZone>" & SecurityElement(cfg.ZonaHoraria) & "</timeZone></Time>"
                Using pon As HttpResponseMessage = c.PutAsync("ISAPI/System/time",
                        New StringContent(hora, Encoding.UTF8, "application/xml")).GetAwaiter().GetResult()
                    If Not pon.IsSuccessStatusCode Then Throw Falla(pon, "poner la hora")
                End Using
            End Using
            ' A short pause before re-reading, so the "after" reading and the noted offset reflect
            ' the new time.
            Threading.Thread.Sleep(1500)
            Dim despues = LeerReloj(a)
            AnotarRevision(id, "Reloj sincronizado: " & despues.Mensaje, desfase:=despues.DesfaseSegundos)
            Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_video_grabadores", id,
                              "Reloj del grabador " & a.Nombre &
                              ": antes " & antes.HoraGrabador & " (" & antes.ZonaHoraria & ", " & antes.Modo & "), " &
                              "despues " & despues.HoraGrabador & " (" & despues.ZonaHoraria & ", " & despues.Modo & ")")
            Return despues
        Catch ex As Exception
            Throw New InvalidOperationException(MensajeDeRed(ex, a))
        End Try
    End Function

    ''' <summary>
    ''' Escapes &amp;, &lt;, &gt;, quotes and apostrophes for XML text, with Nothing treated as "".
    ''' The function shares its name with the framework class, so the call is fully qualified.
    ''' </summary>
    Private Function SecurityElement(s As String) As String
        Return System.Security.SecurityElement.Escape(If(s, ""))
    End Function

#End Region

#Region "Estado de grabacion y vigilancia"

    ''' <summary>
    ''' Per-channel status for the UI and the snapshot. EstadoGrabacion assigns one of OK, NO_GRABA,
    ''' DESCONECTADO or APAGADO on every path through its channel loop.
    ''' </summary>
    Public Class EstadoCanalDTO
        Public Property Canal As Integer
        Public Property Nombre As String = ""
        Public Property Habilitado As Boolean = True
        ''' <summary>Lo dice el grabador: la camara conectada o desconectada</summary>
        Public Property Conectado As Boolean?
        ''' <summary>Si esta grabando en este momento, segun el grabador</summary>
        Public Property Grabando As Boolean?
        ''' <summary>La ultima grabacion que quedo guardada para este canal (puede ser de horas antes)</summary>
        Public Property UltimaGrabacion As Date?
        Public Property Estado As String = "SIN_DATO" ' OK/NO_GRABA/DESCONECTADO/APAGADO/SIN_DATO
        Public Property Texto As String = ""
        ''' <summary>
        ''' Comma-separated register labels from CajasPorCanal, or "" when no register uses the
        ''' channel.
        ''' </summary>
        Public Property Cajas As String = ""
    End Class

    ''' <summary>
    ''' Result of one status check. Problemas drives both the watcher's alerts and the summary noted
    ''' on the recorder.
    ''' </summary>
    Public Class EstadoGrabadorDTO
        Public Property GrabadorId As Integer
        Public Property Grabador As String = ""
        Public Property Disco As String = ""
        Public Property DiscoOk As Boolean
        Public Property Canales As New List(Of EstadoCanalDTO)
        ''' <summary>Cuantos canales traen problema, mas uno si el disco no esta bien</summary>
        Public Property Problemas As Integer
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' El estado completo del grabador: el disco, el estado de cada canal ("online" y "record"),
    ''' que dice que camaras estan conectadas y grabando en este momento, y la fecha de la ultima
    ''' grabacion de cada canal segun las grabaciones guardadas. Lo deja guardado y lo anota
    ''' </summary>
    Public Function EstadoGrabacion(id As Integer) As EstadoGrabadorDTO
        ' The channel list is required: if it fails, the whole check fails. The disk, live-status
        ' and clock reads below are each best-effort, and a failure in one of them only leaves its
        ' part blank or unknown.
        Dim a = LeerAcceso(id)
        Dim cfg = LeerConfigVideo()
        Dim res As New EstadoGrabadorDTO With {.GrabadorId = id, .Grabador = a.Nombre}
        Try
            Dim canales = CanalesDeGrabador(id)

            ' El disco
            Try
                Dim dr = SinEspacioDeNombres(PedirTexto(a, "ISAPI/ContentMgmt/Storage", "leer sus discos"))
                ' One tuple per hdd element, with its name, status text and capacity text. Element
                ' names are lowercase as the device sends them once namespaces are stripped.
                Dim discos = dr.Descendants("hdd").Select(Function(s) _
                    (hdd:=If(s.Element("hddName")?.Value, "disco"),
                     estado:=If(s.Element("status")?.Value, ""),
                     capacidad:=If(s.Element("capacity")?.Value, ""))).ToList()
                ' capacity viene en megabytes
                res.Disco = If(discos.Count > 0,
                               String.Join(", ", discos.Select(Function(d) _
                                   d.hdd & " " & d.estado &
                                   If(Integer.TryParse(d.capacidad, Nothing),
                                      " (" & Math.Round(CInt(d.capacidad) / 1024 / 1024, 1) & " TB)", ""))),
                               "SIN DISCO")
                ' The disk counts as healthy only when at least one disk exists and every status
                ' equals "ok" in any case. If the read fails, DiscoOk stays False, so an
                ' unreadable disk counts as a problem.
                res.DiscoOk = (discos.Count > 0 AndAlso discos.All(Function(d) d.estado.Equals("ok", StringComparison.OrdinalIgnoreCase)))
            Catch ex As Exception
                res.Disco = "no se pudo leer (" & ex.Message & ")"
            End Try

            ' El estado de cada canal: conectado y grabando en este momento
            Dim grabando As New Dictionary(Of Integer, (Conectado As Boolean, EnGrabacion As Boolean))
            Try
                Using ws = JsonDocument.Parse(PedirTexto(a, "ISAPI/System/workingstatus?format=json", "leer su estado"))
                    Dim chans As JsonElement
                    Dim arr As JsonElement
                    If ws.RootElement.TryGetProperty("WorkingStatus", chans) AndAlso chans.TryGetProperty("ChanStatus", arr) Then
                        For Each c In arr.EnumerateArray()
                            grabando(c.GetProperty("chanNo").GetInt32()) =
                                (c.GetProperty("online").GetInt32() = 1, c.GetProperty("record").GetInt32() = 1)
                        Next
                    End If
                End Using
            Catch : End Try

            ' A que hora esta el grabador (para buscar sus grabaciones)
            Dim ahora As Date = Date.Now
            Try
                Dim t As DateTimeOffset
                If DateTimeOffset.TryParse(LeerReloj(a).HoraGrabador, CultureInfo.InvariantCulture, DateTimeStyles.None, t) Then
                    ahora = t.DateTime
                End If
            Catch : End Try

            ' One query gives the register labels for every channel of this recorder.
            Dim cajas = CajasPorCanal(id)
            For Each c In canales
                Dim ec As New EstadoCanalDTO With {.Canal = c.Canal, .Nombre = c.Nombre, .Habilitado = c.Habilitado,
                                                   .Cajas = If(cajas.ContainsKey(c.Canal), cajas(c.Canal), "")}
                ' Only a channel that is disabled on the device and also unused by any register is
                ' skipped. A disabled channel that a register depends on is still checked, so it
                ' can raise an alert.
                If Not c.Habilitado AndAlso ec.Cajas = "" Then  ' canal apagado a proposito y sin caja, ni se pregunta
                    ec.Estado = "APAGADO" : ec.Texto = "Canal apagado en el grabador"
                    res.Canales.Add(ec) : Continue For
                End If

                ' Conectado y grabando algo ahorita
                If grabando.ContainsKey(c.Canal) Then
                    ec.Conectado = grabando(c.Canal).Conectado
                    ec.Grabando = grabando(c.Canal).EnGrabacion
                End If

                ' One or more search requests per channel. A network error in a search propagates
                ' and ends the whole status check through the outer Catch.
                ec.UltimaGrabacion = UltimaGrabacion(a, c.Canal, ahora)
                ' Holds minutes since the last recording. With no recording it is Double.MaxValue,
                ' which exceeds any threshold. For example, now 12:00 and last recording 11:45
                ' gives 15, which is above the default 10 and therefore NO_GRABA.
                Dim dias As Double = If(ec.UltimaGrabacion.HasValue, (ahora - ec.UltimaGrabacion.Value).TotalMinutes, Double.MaxValue)

                ' Precedence: reported disconnected first, then reported not recording or a stale
                ' last recording, else OK. Unknown connection or recording status (null) does not
                ' trigger the first two branches by itself.
                If ec.Conectado.HasValue AndAlso Not ec.Conectado.Value Then
                    ec.Estado = "DESCONECTADO"
                    ec.Texto = "Cámara desconectada" & If(ec.UltimaGrabacion.HasValue,
                        "; última grabación " & ec.UltimaGrabacion.Value.ToString(FormatoPos.FormatoFechaHora), "")
                ElseIf (ec.Grabando.HasValue AndAlso Not ec.Grabando.Value) OrElse dias > cfg.AvisarSinGrabarMinutos Then
                    ' NO_GRABA si el grabador dice que no graba, o si la ultima grabacion
                    ' es mas vieja que el umbral
                    ec.Estado = "NO_GRABA"
                    ' The "últimas 24 h" wording matches the 24-hour search window used by
                    ' UltimaGrabacion.
                    ec.Texto = If(ec.UltimaGrabacion.HasValue,
                        "NO graba desde " & ec.UltimaGrabacion.Value.ToString(FormatoPos.FormatoFechaHora),
                        "Sin grabaciones en las últimas 24 h")
                Else
                    ec.Estado = "OK"
                    ec.Texto = "Grabando" & If(ec.UltimaGrabacion.HasValue,
                        " (hasta " & ec.UltimaGrabacion.Value.ToString("HH:mm") & ")", "")
                End If
                res.Canales.Add(ec)
            Next

            ' Problems are the NO_GRABA plus DESCONECTADO channels, plus one if the disk is not
            ' OK. For example, two stale channels and a bad disk give 3. The message lists each
            ' problem channel's number, name and lower-cased text, followed by the disk text.
            res.Problemas = res.Canales.Where(Function(c) c.Estado = "NO_GRABA" OrElse c.Estado = "DESCONECTADO").Count() + If(res.DiscoOk, 0, 1)
            res.Mensaje = If(res.Problemas <> 0,
                res.Problemas & " problema(s): " & String.Join("; ", res.Canales.Where(Function(c) c.Estado = "NO_GRABA" OrElse c.Estado = "DESCONECTADO") _
                    .Select(Function(c) c.Canal & " " & c.Nombre & " " & c.Texto.ToLowerInvariant())) & If(res.DiscoOk, "", "; disco " & res.Disco),
                "Todo grabando; disco " & res.Disco)
            ' The snapshot is written before the note, and AvisosDeVideo reads only this snapshot.
            GuardarEstado(id, res)    ' queda guardado para los avisos de video
            AnotarRevision(id, res.Mensaje)
            Return res
        Catch ex As Exception
            ' On failure no snapshot is written, so the previous vid_estado_canales rows stay as
            ' they were.
            AnotarRevision(id, "Sin conexion: " & ex.Message)
            Throw New InvalidOperationException(MensajeDeRed(ex, a))
        End Try
    End Function

    ''' <summary>
    ''' La ultima grabacion que quedo guardada para un canal: le pide al grabador las grabaciones
    ''' de las ultimas 24 horas (por paginas) y se queda con la que termina mas tarde
    ''' </summary>
    Private Function UltimaGrabacion(a As Acceso, canal As Integer, ahoraGrabador As Date) As Date?
        ' The window runs from 24 hours back to 5 minutes ahead of the recorder's clock, written
        ' with a trailing Z as in the search body, although the values are recorder local time.
        Dim inicio As String = ahoraGrabador.AddHours(-24).ToString("yyyy-MM-ddTHH:mm:ss") & "Z"
        Dim fin As String = ahoraGrabador.AddMinutes(5).ToString("yyyy-MM-ddTHH:mm:ss") & "Z"

        Dim res As Date? = Nothing
        Dim posicion As Integer = 0
        ' At most 10 pages of 50 results, so no more than 500 matches are examined. The position
        ' advances by the number of items received on each page.
        For pagina As Integer = 1 To 10
            Dim peticion As String =
                "<?xml version=""1.0"" encoding=""UTF-8""?><CMSearchDescription>" &
                "<searchID>" & Guid.NewGuid().ToString().ToUpperInvariant() & "</searchID>" &
                "<trackList><trackID>" & canal & "01</trackID></trackList>" &
                "<timeSpanList><timeSpan><startTime>" & inicio & "</startTime>" &
                "<endTime>" & fin & "</endTime></timeSpan></timeSpanList>" &
                "<maxResults>50</maxResults>" &
                "<searchResultPostion>" & posicion & "</searchResultPostion>" &
                "<metadataList><metadataDescriptor>//recordType.meta.std-cgi.com</metadataDescriptor></metadataList></CMSearchDescription>"
            Dim xml As String
            Using c As HttpClient = Cliente(a, 15)
                Using r As HttpResponseMessage = c.PostAsync("ISAPI/ContentMgmt/search", New StringContent(peticion, Encoding.UTF8, "application/xml")).GetAwaiter().GetResult()
                    ' An HTTP error status ends the search with whatever was found so far, which
                    ' is Nothing on the first page, instead of throwing.
                    If Not r.IsSuccessStatusCode Then Return res
                    xml = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                End Using
            End Using
            ' Collects each match's end time. The trailing Z is trimmed and the text parsed
            ' exactly; unparseable values are skipped, and the latest end time seen so far is
            ' kept.
            Dim finales = SinEspacioDeNombres(xml).Descendants("searchMatchItem") _
                .Select(Function(m) m.Element("timeSpan")?.Element("endTime")?.Value) _
                .Where(Function(s) s IsNot Nothing).ToList()
            For Each f In finales
                Dim t As Date
                If Date.TryParseExact(f.TrimEnd("Z"c), "yyyy-MM-ddTHH:mm:ss",
                                      CultureInfo.InvariantCulture, DateTimeStyles.None, t) Then
                    If Not res.HasValue OrElse t > res.Value Then res = t
                End If
            Next
            ' Stops when the device does not answer MORE or when a page brings no items, so an
            ' empty MORE page cannot loop.
            If Not ValorXml(xml, "responseStatusStrg").Equals("MORE", StringComparison.OrdinalIgnoreCase) OrElse finales.Count = 0 Then Exit For
            posicion += finales.Count
        Next
        Return res
    End Function

    ''' <summary>
    ''' Maps channel to a label list. Each label is the register description, or its code when the
    ''' description is blank, plus the camera name, ordered by code. For example, description "Caja
    ''' 1" with camera "mostrador" gives "Caja 1 (mostrador)".
    ''' </summary>
    Private Function CajasPorCanal(grabadorId As Integer) As Dictionary(Of Integer, String)
        Dim res As New Dictionary(Of Integer, String)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT c.canal, string_agg(COALESCE(NULLIF(k.descripcion,''), k.codigo) || ' (' || c.nombre || ')', ', ' ORDER BY k.codigo) " &
                "FROM cat_cajas_camaras c JOIN cat_cajas k ON k.id = c.caja_id " &
                "WHERE c.grabador_id=@g GROUP BY c.canal", cn)
                cmd.Parameters.AddWithValue("@g", grabadorId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        res(r.GetInt32(0)) = r.GetString(1)
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Deja guardado el estado de cada canal (conectado, grabando y su ultima grabacion) para los
    ''' avisos de video. Si no trae fecha de ultima grabacion, se queda la que ya estaba
    ''' </summary>
    Private Sub GuardarEstado(id As Integer, r As EstadoGrabadorDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            For Each c In r.Canales
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO vid_estado_canales (grabador_id, canal, nombre, conectado, grabando, ultima_grabacion, " &
                    "revisado_en) VALUES (@g, @c, @n, @o, @gr, @u, CURRENT_TIMESTAMP) " &
                    "ON CONFLICT (grabador_id, canal) DO UPDATE SET nombre=EXCLUDED.nombre, " &
                    "conectado=EXCLUDED.conectado, grabando=EXCLUDED.grabando, " &
                    "ultima_grabacion=COALESCE(EXCLUDED.ultima_grabacion, vid_estado_canales.ultima_grabacion), " &
                    "revisado_en=CURRENT_TIMESTAMP", cn)
                    cmd.Parameters.AddWithValue("@g", id)
                    cmd.Parameters.AddWithValue("@c", c.Canal)
                    cmd.Parameters.AddWithValue("@n", c.Nombre)
                    cmd.Parameters.Add("@o", NpgsqlTypes.NpgsqlDbType.Boolean).Value = If(c.Conectado.HasValue, CType(c.Conectado.Value, Object), DBNull.Value)
                    ' grabando is stored as NULL for APAGADO, true only for OK, and false for both
                    ' NO_GRABA and DESCONECTADO. AvisosDeVideo's grabando = FALSE filter therefore
                    ' catches disconnected cameras as well.
                    cmd.Parameters.Add("@gr", NpgsqlTypes.NpgsqlDbType.Boolean).Value = If(c.Estado = "APAGADO", CType(DBNull.Value, Object), CType(c.Estado = "OK", Object))
                    cmd.Parameters.Add("@u", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = If(c.UltimaGrabacion.HasValue, CType(c.UltimaGrabacion.Value, Object), DBNull.Value)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>Los problemas actuales, para que el vigilante avise; vacio si todo trabaja bien</summary>
    Public Function VigilarGrabadores() As List(Of String)
        Dim res As New List(Of String)
        If Not ModuloPrendido() Then Return res
        For Each g In ListarGrabadores().Where(Function(x) x.Activo AndAlso x.Tipo = "GRABADOR")
            Try
                Dim e = EstadoGrabacion(g.Id)
                If e.Problemas > 0 Then
                    res.Add(g.Nombre & ": " & e.Mensaje)
                End If
            Catch ex As Exception
                res.Add(g.Nombre & ": " & ex.Message)
            End Try
        Next
        Return res
    End Function

    ''' <summary>
    ''' Las camaras de caja que segun el ultimo estado guardado no estan grabando (y si estan
    ''' desconectadas), de los grabadores activos. Solo cuentan los canales que vigilan una caja
    ''' </summary>
    Public Function AvisosDeVideo() As List(Of String)
        Dim res As New List(Of String)
        If Not ModuloPrendido() Then Return res
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(
                    "SELECT g.nombre, e.canal, e.nombre, e.conectado, e.ultima_grabacion " &
                    "FROM vid_estado_canales e JOIN cat_video_grabadores g ON g.id = e.grabador_id " &
                    "WHERE g.activo AND e.grabando = FALSE " &
                    "AND EXISTS (SELECT 1 FROM cat_cajas_camaras c WHERE c.grabador_id = e.grabador_id AND c.canal = e.canal) " &
                    "ORDER BY 1, 2", cn)
                    Using r As NpgsqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            ' ", desconectada" appears only when the snapshot knows the camera is
                            ' disconnected; a NULL conectado adds nothing.
                            res.Add("Cámara de caja sin grabar: " & r.GetString(0) & " canal " & r.GetInt32(1) &
                                    " (" & r.GetString(2) & ")" & If(Not r.IsDBNull(3) AndAlso Not r.GetBoolean(3), ", desconectada", "") &
                                    If(r.IsDBNull(4), "", ", última grabación " & r.GetDateTime(4).ToString(FormatoPos.FormatoFechaHora)))
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return res
    End Function

#End Region

#Region "Configuracion de video"

    ''' <summary>
    ''' These defaults apply when the single settings row (id 1) does not exist yet.
    ''' </summary>
    Public Class ConfigVideoDTO
        Public Property FotoTicket As Boolean = True
        Public Property RetencionDias As Integer = 90
        Public Property VideoAntesSegundos As Integer = 30
        Public Property VideoDespuesSegundos As Integer = 120
        Public Property ZonaHoraria As String = "CST+6:00:00"
        Public Property ServidorNtp As String = "pool.ntp.org"
        Public Property AvisarSinGrabarMinutos As Integer = 10
    End Class

    ''' <summary>
    ''' Reads the single settings row. A missing row returns the DTO defaults instead of throwing.
    ''' </summary>
    Public Function LeerConfigVideo() As ConfigVideoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT foto_ticket, retencion_dias, video_antes_segundos, video_despues_segundos, " &
                "zona_horaria, servidor_ntp, avisar_sin_grabar_minutos FROM sis_config_video WHERE id=1", cn)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Return New ConfigVideoDTO()
                    Return New ConfigVideoDTO With {
                        .FotoTicket = r.GetBoolean(0),
                        .RetencionDias = r.GetInt32(1),
                        .VideoAntesSegundos = r.GetInt32(2),
                        .VideoDespuesSegundos = r.GetInt32(3),
                        .ZonaHoraria = r.GetString(4),
                        .ServidorNtp = r.GetString(5),
                        .AvisarSinGrabarMinutos = r.GetInt32(6)
                    }
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Checks: retention 1 to 3650 days, non-negative clip seconds, and a non-blank time zone. The
    ''' row is upserted on id 1, so the first save creates it.
    ''' </summary>
    Public Sub GuardarConfigVideo(c As ConfigVideoDTO)
        If c Is Nothing Then Throw New ArgumentException("No llego la configuracion.")
        If c.RetencionDias < 1 OrElse c.RetencionDias > 3650 Then Throw New ArgumentException("La retencion va de 1 a 3650 dias.")
        If c.VideoAntesSegundos < 0 OrElse c.VideoDespuesSegundos < 0 Then Throw New ArgumentException("Los segundos del video no pueden ser negativos.")
        If String.IsNullOrWhiteSpace(c.ZonaHoraria) Then Throw New ArgumentException("Falta la zona horaria.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A threshold below 1 is silently replaced by 10 on the caller's object, so the audit
            ' line and the caller see the corrected value.
            If c.AvisarSinGrabarMinutos < 1 Then c.AvisarSinGrabarMinutos = 10
            Using cmd As New NpgsqlCommand(
                "INSERT INTO sis_config_video (id, foto_ticket, retencion_dias, video_antes_segundos, " &
                "video_despues_segundos, zona_horaria, servidor_ntp, avisar_sin_grabar_minutos, updated_at) " &
                "VALUES (1, @f, @r, @a, @d, @z, @n, @sg, CURRENT_TIMESTAMP) ON CONFLICT (id) DO UPDATE SET " &
                "foto_ticket=EXCLUDED.foto_ticket, retencion_dias=EXCLUDED.retencion_dias, " &
                "video_antes_segundos=EXCLUDED.video_antes_segundos, " &
                "video_despues_segundos=EXCLUDED.video_despues_segundos, zona_horaria=EXCLUDED.zona_horaria, " &
                "servidor_ntp=EXCLUDED.servidor_ntp, avisar_sin_grabar_minutos=EXCLUDED.avisar_sin_grabar_minutos, " &
                "updated_at=CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@sg", c.AvisarSinGrabarMinutos)
                cmd.Parameters.AddWithValue("@f", c.FotoTicket)
                cmd.Parameters.AddWithValue("@r", c.RetencionDias)
                cmd.Parameters.AddWithValue("@a", c.VideoAntesSegundos)
                cmd.Parameters.AddWithValue("@d", c.VideoDespuesSegundos)
                cmd.Parameters.AddWithValue("@z", c.ZonaHoraria.Trim())
                ' A Nothing NTP server is stored as "", which makes SincronizarReloj skip the NTP
                ' step and send manual mode.
                cmd.Parameters.AddWithValue("@n", If(c.ServidorNtp, "").Trim())
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ACTUALIZAR", "sis_config_video", 1,
                          "Video: foto del ticket " & If(c.FotoTicket, "SI", "NO") &
                          ", retencion " & c.RetencionDias & " dias" &
                          ", video -" & c.VideoAntesSegundos & "/+" & c.VideoDespuesSegundos & " s" &
                          ", zona " & c.ZonaHoraria & ", NTP " & c.ServidorNtp)
    End Sub

#End Region

#Region "Las camaras de cada caja"

    ''' <summary>
    ''' One channel of one recorder assigned to a register. Orden sets the display and photo order.
    ''' </summary>
    Public Class CamaraCajaDTO
        Public Property Id As Integer
        Public Property CajaId As Integer
        Public Property GrabadorId As Integer
        Public Property Grabador As String = ""
        Public Property Canal As Integer
        Public Property Nombre As String = ""
        Public Property Orden As Integer
    End Class

    ''' <summary>
    ''' Ordered by orden, then id, the same order TomarFotosDelTicket uses to photograph them.
    ''' </summary>
    Public Function CamarasDeCaja(cajaId As Integer) As List(Of CamaraCajaDTO)
        Dim lista As New List(Of CamaraCajaDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT c.id, c.caja_id, c.grabador_id, g.nombre, c.canal, c.nombre, c.orden " &
                "FROM cat_cajas_camaras c JOIN cat_video_grabadores g ON g.id = c.grabador_id " &
                "WHERE c.caja_id=@c ORDER BY c.orden, c.id", cn)
                cmd.Parameters.AddWithValue("@c", cajaId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        lista.Add(New CamaraCajaDTO With {
                            .Id = r.GetInt32(0), .CajaId = r.GetInt32(1), .GrabadorId = r.GetInt32(2),
                            .Grabador = r.GetString(3), .Canal = r.GetInt32(4), .Nombre = r.GetString(5),
                            .Orden = r.GetInt32(6)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Prende (True) o apaga (False) un canal de un grabador como camara de esa caja</summary>
    Public Function AlternarCamara(cajaId As Integer, grabadorId As Integer, canal As Integer, nombre As String) As Boolean
        ' Toggle: delete the register/recorder/channel row, and if nothing was deleted it was
        ' absent, so insert it. Locking the register row with FOR UPDATE serializes concurrent
        ' toggles on the same register, so MAX(orden)+1 cannot be taken twice. An unknown register
        ' throws, and disposing the uncommitted transaction rolls it back.
        Dim agregada As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tr = cn.BeginTransaction()
                ' Se bloquea la caja para que dos cambios a la vez no se encimen
                Using cmdLock As New NpgsqlCommand("SELECT 1 FROM cat_cajas WHERE id=@c FOR UPDATE", cn, tr)
                    cmdLock.Parameters.AddWithValue("@c", cajaId)
                    If cmdLock.ExecuteScalar() Is Nothing Then
                        Throw New InvalidOperationException("Esa caja no existe.")
                    End If
                End Using
                Using cmd As New NpgsqlCommand("DELETE FROM cat_cajas_camaras WHERE caja_id=@c AND grabador_id=@g AND canal=@n", cn, tr)
                    cmd.Parameters.AddWithValue("@c", cajaId)
                    cmd.Parameters.AddWithValue("@g", grabadorId)
                    cmd.Parameters.AddWithValue("@n", canal)
                    agregada = (cmd.ExecuteNonQuery() = 0) ' no estaba -> se agrega; estaba -> se quito
                End Using
                If agregada Then
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO cat_cajas_camaras (caja_id, grabador_id, canal, nombre, orden) " &
                        "VALUES (@c, @g, @n, @nom, COALESCE((SELECT MAX(orden) + 1 FROM cat_cajas_camaras WHERE caja_id=@c), 1))", cn, tr)
                        cmd.Parameters.AddWithValue("@c", cajaId)
                        cmd.Parameters.AddWithValue("@g", grabadorId)
                        cmd.Parameters.AddWithValue("@n", canal)
                        ' A blank name becomes "Canal n", for example "Canal 4".
                        cmd.Parameters.AddWithValue("@nom", If(String.IsNullOrWhiteSpace(nombre), "Canal " & canal, nombre.Trim()))
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tr.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_cajas_camaras", cajaId,
                          If(agregada, "Camara agregada a la caja: ", "Camara quitada de la caja: ") &
                          "grabador " & grabadorId & ", canal " & canal)
        Return agregada
    End Function

    ''' <summary>
    ''' Renames a single assignment by its own row id. Zero rows updated means it was removed in the
    ''' meantime.
    ''' </summary>
    Public Sub RenombrarCamara(id As Integer, nombre As String)
        If String.IsNullOrWhiteSpace(nombre) Then Throw New ArgumentException("Ponle un nombre a la camara (mostrador, cajon...).")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas_camaras SET nombre=@n, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@n", nombre.Trim())
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Esa camara ya no esta en la caja.")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Al vender: si la caja de la sesion tiene camaras y el modulo esta disponible, se toman
    ''' las fotos en segundo plano; ni el retardo del grabador ni una camara caida detienen la venta
    ''' </summary>
    Public Sub FotosDeVentaEnSegundoPlano(documentoId As Long, cajaSesionId As Long?)
        ' Returns quietly on a missing document or session, or an unlicensed module. The register
        ' is resolved from the session only if it has at least one camera; otherwise cajaId stays
        ' Nothing and the next call returns at once. A database error means no photos, and the
        ' sale is never interrupted.
        If documentoId <= 0 OrElse Not cajaSesionId.HasValue OrElse cajaSesionId.Value <= 0 Then Return
        If Not ModuloDisponible() Then Return
        Dim cajaId As Integer? = Nothing
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(
                    "SELECT s.caja_id FROM ven_caja_sesiones s " &
                    "WHERE s.id=@s AND EXISTS (SELECT 1 FROM cat_cajas_camaras c WHERE c.caja_id = s.caja_id)", cn)
                    cmd.Parameters.AddWithValue("@s", cajaSesionId.Value)
                    Dim r = cmd.ExecuteScalar()
                    If r IsNot Nothing AndAlso Not IsDBNull(r) Then cajaId = Convert.ToInt32(r)
                End Using
            End Using
        Catch
            Return ' si no se pudo leer nada no se toma, y punto
        End Try
        TomarFotosDelTicketEnSegundoPlano(documentoId, cajaId)
    End Sub

    ''' <summary>
    ''' Dispara la toma de las fotos (no espera): que el grabador tarde o esten las camaras muertas
    ''' no detiene a quien lo llamo; si falla, queda en la bitacora
    ''' </summary>
    Public Sub TomarFotosDelTicketEnSegundoPlano(documentoId As Long, cajaId As Integer?)
        ' The values are copied to locals captured by the lambda, and Task.Run is not awaited, so
        ' the caller continues immediately. A failure is written to the audit log, and a failure
        ' of that write is swallowed so the task cannot fault.
        If documentoId <= 0 OrElse Not cajaId.HasValue OrElse cajaId.Value <= 0 Then Return
        Dim caja As Integer = cajaId.Value
        Dim documento As Long = documentoId
        Threading.Tasks.Task.Run(
            Sub()
                Try : TomarFotosDelTicket(documento, caja)
                Catch ex As Exception
                    Try : Bitacora.RegistrarBitacora("ERROR", "ven_documentos_fotos", documento, "No se tomaron las fotos del ticket: " & ex.Message) : Catch : End Try
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Las fotos de cada camara de la caja al imprimir su ticket, pedidas a su grabador. Si falla
    ''' una camara se anota sin imagen y las demas siguen; si la foto del ticket esta apagada, no se toma nada
    ''' </summary>
    Public Function TomarFotosDelTicket(documentoId As Long, cajaId As Integer) As Integer
        ' The global photo switch is checked first. The camera query also requires the register's
        ' own foto_ticket flag and an active recorder. One row is inserted per camera whatever the
        ' result, so the return value counts rows, not images. For example, 3 cameras with one
        ' down returns 3, with one SIN_IMAGEN row.
        If Not LeerConfigVideo().FotoTicket Then Return 0

        ' Una vez al dia se purgan las fotos vencidas
        If ultimaPurga <> Date.Today Then
            ultimaPurga = Date.Today
            Try : PurgarFotosVencidas() : Catch : End Try
        End If

        Dim camaras As New List(Of (GrabadorId As Integer, Canal As Integer, Nombre As String))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT c.grabador_id, c.canal, c.nombre FROM cat_cajas_camaras c " &
                "JOIN cat_cajas k ON k.id = c.caja_id " &
                "JOIN cat_video_grabadores g ON g.id = c.grabador_id " &
                "WHERE c.caja_id=@c AND k.foto_ticket AND g.activo ORDER BY c.orden, c.id", cn)
                cmd.Parameters.AddWithValue("@c", cajaId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        camaras.Add((r.GetInt32(0), r.GetInt32(1), r.GetString(2)))
                    End While
                End Using
            End Using
        End Using

        Dim tomadas As Integer = 0
        For Each cam In camaras
            Dim foto As Byte() = Nothing
            Dim detalle As String = Nothing
            Try
                ' Each camera goes through the public overload, which re-reads its recorder's
                ' access data, so cameras on different recorders work in the same loop.
                foto = FotoDeCanal(cam.GrabadorId, cam.Canal)
            Catch ex As Exception
                detalle = ex.Message
            End Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO ven_documentos_fotos (documento_id, caja_id, grabador_id, canal, camara, estado, " &
                    "detalle, jpg) VALUES (@d, @c, @g, @n, @cam, @e, @det, @j)", cn)
                    cmd.Parameters.AddWithValue("@d", documentoId)
                    cmd.Parameters.AddWithValue("@c", cajaId)
                    cmd.Parameters.AddWithValue("@g", cam.GrabadorId)
                    cmd.Parameters.AddWithValue("@n", cam.Canal)
                    cmd.Parameters.AddWithValue("@cam", cam.Nombre)
                    cmd.Parameters.AddWithValue("@e", If(foto Is Nothing, "SIN_IMAGEN", "OK"))
                    ' The failure text is cut to 300 characters and the image is left NULL, which
                    ' is why JpgDeFoto can return Nothing.
                    cmd.Parameters.Add("@det", NpgsqlTypes.NpgsqlDbType.Varchar).Value = If(detalle IsNot Nothing, CType(If(detalle.Length <= 300, detalle, detalle.Substring(0, 300)), Object), DBNull.Value)
                    cmd.Parameters.Add("@j", NpgsqlTypes.NpgsqlDbType.Bytea).Value = If(foto IsNot Nothing, CType(foto, Object), DBNull.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            tomadas += 1
        Next
        Return tomadas
    End Function

    ''' <summary>Una foto tomada al imprimir un ticket (sin la imagen)</summary>
    Public Class FotoDocumentoDTO
        Public Property Id As Long
        Public Property DocumentoId As Long
        Public Property Camara As String = ""
        Public Property Canal As Integer
        Public Property TomadaEn As Date
        Public Property Estado As String = ""
        Public Property Detalle As String = ""
    End Class

    ''' <summary>
    ''' Ordered by id, which is the insertion order, matching the camera order used when the photos
    ''' were taken.
    ''' </summary>
    Public Function FotosDeDocumento(documentoId As Long) As List(Of FotoDocumentoDTO)
        Dim res As New List(Of FotoDocumentoDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT id, documento_id, camara, canal, tomada_en, estado, COALESCE(detalle,'') " &
                "FROM ven_documentos_fotos WHERE documento_id=@d ORDER BY id", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        res.Add(New FotoDocumentoDTO With {
                            .Id = r.GetInt64(0), .DocumentoId = r.GetInt64(1), .Camara = r.GetString(2),
                            .Canal = r.GetInt32(3), .TomadaEn = r.GetDateTime(4), .Estado = r.GetString(5),
                            .Detalle = r.GetString(6)
                        })
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Returns Nothing both for an unknown id and for a SIN_IMAGEN row, whose jpg is NULL.
    ''' </summary>
    Public Function JpgDeFoto(fotoId As Long) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT jpg FROM ven_documentos_fotos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", fotoId)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse IsDBNull(v), Nothing, CType(v, Byte()))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' El video de un ticket es la grabacion que el grabador ya tiene, no uno propio: se saca
    ''' del grabador por RTSP, se recodifica y se guarda en la carpeta de ProgramData. Si se
    ''' pierde, se vuelve a sacar del grabador.
    ''' </summary>
    Public Function ClipDeFoto(fotoId As Long) As String
        ' Si dos piden el mismo clip a la vez, uno lo saca y el otro espera el clip listo
        Dim candado = candadosClip.GetOrAdd(fotoId, Function(k) New SemaphoreSlim(1, 1))
        ' The Finally releases the semaphore even when extraction throws. Wait blocks the calling
        ' thread for the whole extraction, FFmpeg runs included.
        candado.Wait()
        Try : Return ExtraerClip(fotoId)
        Finally : candado.Release() : End Try
    End Function

    ''' <summary>
    ''' Only photos with a recorder id qualify. The reference time is the document's created_at, or
    ''' the photo's own time when the document row is missing.
    ''' </summary>
    Private Function ExtraerClip(fotoId As Long) As String
        Dim grabadorId As Integer, canal As Integer, cuando As Date
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT f.grabador_id, f.canal, COALESCE(d.created_at, f.tomada_en) FROM ven_documentos_fotos f " &
                "LEFT JOIN ven_documentos d ON d.id = f.documento_id WHERE f.id=@id AND f.grabador_id IS NOT NULL", cn)
                cmd.Parameters.AddWithValue("@id", fotoId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Throw New InvalidOperationException("Esa foto no tiene camara de donde sacar la grabacion.")
                    grabadorId = r.GetInt32(0) : canal = r.GetInt32(1) : cuando = r.GetDateTime(2)
                End Using
            End Using
        End Using

        ' Clips are cached under CommonApplicationData\TELTAREL\video as ticket_foto_<photo
        ' id>.mp4, the same folder and prefix PurgarFotosVencidas scans.
        Dim carpeta As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                "TELTAREL", "video")
        IO.Directory.CreateDirectory(carpeta)
        ' A cached file of 10000 bytes or less is treated as missing and regenerated, the same
        ' size floor applied to FFmpeg output below. Partial clips use a different name, so they
        ' never satisfy this cache check.
        Dim archivo As String = IO.Path.Combine(carpeta, "ticket_foto_" & fotoId & ".mp4")
        ' Si ya se saco antes y no esta vacio, se usa el mismo
        If IO.File.Exists(archivo) AndAlso New IO.FileInfo(archivo).Length > 10000 Then Return archivo

        Dim cfg = LeerConfigVideo()
        Dim ac = LeerAcceso(grabadorId)

        ' La hora de la venta se corrige con el desfase del reloj del grabador; si no se puede
        ' leer, se usa el ultimo que quedo anotado
        Dim desfase As Integer = 0
        ' Prefers a live clock read. It falls back to the stored offset, which is 0 when none was
        ' ever noted.
        Try : desfase = LeerReloj(ac).DesfaseSegundos
        Catch
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cd As New NpgsqlCommand("SELECT COALESCE(ultimo_desfase_segundos,0) FROM cat_video_grabadores WHERE id=@id", cn)
                    cd.Parameters.AddWithValue("@id", grabadorId)
                    desfase = Convert.ToInt32(cd.ExecuteScalar())
                End Using
            End Using
        End Try
        ' Shifts the sale time into recorder time. For example, a sale at 10:00:00 with offset
        ' +45, 30 s before and 120 s after gives 10:00:15 to 10:02:45 on the recorder's clock.
        Dim inicio As Date = cuando.AddSeconds(desfase - cfg.VideoAntesSegundos)
        Dim fin As Date = cuando.AddSeconds(desfase + cfg.VideoDespuesSegundos)

        ' Si el final todavia no se ha grabado, se corta a lo que ya hay y el clip queda parcial
        Dim ahoraGrabador As Date = Date.Now.AddSeconds(desfase - 20)
        Dim parcial As Boolean = (fin > ahoraGrabador)
        If parcial Then fin = ahoraGrabador
        ' Happens only for very recent sales with a short pre-roll; for example,
        ' VideoAntesSegundos 0 and a sale under 20 seconds old.
        If fin <= inicio Then Throw New InvalidOperationException("Todavia no hay grabacion de ese momento; intenta en unos segundos.")

        ' The RTSP port is read separately because Acceso carries only the HTTP port.
        Dim puerto As Integer = 554
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cp As New NpgsqlCommand("SELECT puerto_rtsp FROM cat_video_grabadores WHERE id=@id", cn)
                cp.Parameters.AddWithValue("@id", grabadorId)
                puerto = Convert.ToInt32(cp.ExecuteScalar())
            End Using
        End Using

        ' La hora va con sufijo Z pero es la hora del grabador; usuario y clave van escapados
        Dim url As String = "rtsp://" & Uri.EscapeDataString(ac.Usuario) & ":" & Uri.EscapeDataString(ac.Clave) & "@" &
            ac.Host & ":" & puerto & "/Streaming/tracks/" & canal & "01" &
            "?starttime=" & inicio.ToString("yyyyMMddTHHmmss") & "Z" &
            "&endtime=" & fin.ToString("yyyyMMddTHHmmss") & "Z"

        ' Rounded up to whole seconds and passed as -t, so FFmpeg stops after the window even if
        ' the stream keeps sending.
        Dim duracion As Integer = CInt(Math.Ceiling((fin - inicio).TotalSeconds))
        ' Un clip parcial no ocupa el nombre del final, para que despues se saque completo
        Dim meta As String = If(parcial,
                                IO.Path.Combine(IO.Path.GetDirectoryName(archivo), "ticket_foto_" & fotoId & "_parcial.mp4"),
                                archivo)
        ' FFmpeg writes to a temporary name that is moved into place only after it passes the
        ' checks, so a half-written file never occupies the cached name.
        Dim temporal As String = meta & ".tmp.mp4"
        ' Se recodifica a H.264 en 720p y sin audio para que el archivo pese poco
        Dim args As String = "-hide_banner -loglevel error -rtsp_transport tcp" &
            " -i """ & url & """ -t " & duracion &
            " -c:v libx264 -preset veryfast -crf 27 -vf scale=-2:720 -an -movflags +faststart" &
            " -y """ & temporal & """"

        ' Taken only after all database and clock work, and held across both attempts and the
        ' 3-second pause, so one recorder serves a single playback extraction at a time.
        Dim candado = candadosGrabador.GetOrAdd(grabadorId, Function(k) New SemaphoreSlim(1, 1))
        candado.Wait()
        Try
            Dim detalle As String = ""
            For intento As Integer = 1 To 2  ' dos intentos, con una pausa antes del segundo
                If intento = 2 Then Threading.Thread.Sleep(3000)
                ' Standard error is read asynchronously before waiting, so a full pipe cannot
                ' stall the process. The limit is the larger of 60 s and three times the duration:
                ' a 150-second clip gets 450 s, a 10-second one gets 60 s. A timeout kills the
                ' process tree and throws, skipping the second attempt.
                Dim inf As New ProcessStartInfo(RutaFfmpeg(), args) With {
                    .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
                Using proc As Process = Process.Start(inf)
                    Dim errTarea = proc.StandardError.ReadToEndAsync()
                    If Not proc.WaitForExit(Math.Max(60, duracion * 3) * 1000) Then
                        Try : Net48Compat.KillTree(proc) : Catch : End Try
                        Throw New InvalidOperationException("El grabador tardo demasiado en entregar la grabacion.")
                    End If
                    detalle = errTarea.GetAwaiter().GetResult()
                    ' Success needs exit code 0 and a file of at least 10000 bytes; the move
                    ' overwrites any previous clip under that name.
                    If proc.ExitCode = 0 AndAlso IO.File.Exists(temporal) AndAlso New IO.FileInfo(temporal).Length >= 10000 Then
                        Net48Compat.Move(temporal, meta, True)
                        Return meta
                    End If
                End Using
                ' The failed temporary file is removed before the retry, and again after the last
                ' attempt.
                Try : IO.File.Delete(temporal) : Catch : End Try
            Next
            ' No salio: ¿todavia no esta lista, o de plano no hay video de ese momento?
            If (Date.Now.AddSeconds(desfase) - fin).TotalSeconds < 180 Then
                ' El grabador tarda un rato en tener lista la grabacion
                Throw New InvalidOperationException("La grabacion de ese momento todavia no esta lista en el grabador (tarda hasta un par de minutos); intenta de nuevo en un momento.")
            End If
            ' Reached only when both runs failed and the clip's end is at least 180 seconds behind
            ' the recorder's clock. The reason is FFmpeg's last error line after trimming, with
            ' the password replaced by *** in both raw and URL-escaped forms, since the URL
            ' carries it. Empty output gives the generic "no video" reason.
            Dim motivo As String = If(String.IsNullOrWhiteSpace(detalle), "el grabador no tiene video de ese momento.",
                Linq.Enumerable.Last(If(String.IsNullOrEmpty(ac.Clave), detalle, detalle.Replace(Uri.EscapeDataString(ac.Clave),
                "***").Replace(ac.Clave, "***")).Trim().Split(New String() {vbLf}, StringSplitOptions.None)))
            Throw New InvalidOperationException("No se pudo sacar la grabacion del canal " & canal & ": " & motivo)
        Finally
            ' Released on every exit path, including the timeout throw and the not-ready throw.
            candado.Release()
        End Try
    End Function

    ''' <summary>
    ''' FFmpeg para convertir el video: primero el que viene junto al ejecutable (carpeta ffmpeg);
    ''' si no, el que este en alguna carpeta del PATH.
    ''' </summary>
    Public Function RutaFfmpeg() As String
        ' Looks for ffmpeg next to the application first, then in each PATH folder in order.
        ' Entries that make an invalid path are ignored. If none is found, the error names the
        ' expected bundled path.
        Dim nombre As String = If(Net48Compat.IsWindows(), "ffmpeg.exe", "ffmpeg")
        Dim aLadito As String = IO.Path.Combine(AppContext.BaseDirectory, "ffmpeg", nombre)
        If IO.File.Exists(aLadito) Then Return aLadito
        For Each carpeta In If(Environment.GetEnvironmentVariable("PATH"), "").Split(IO.Path.PathSeparator)
            Try
                Dim ruta As String = IO.Path.Combine(carpeta.Trim(), nombre)
                If IO.File.Exists(ruta) Then Return ruta
            Catch
            End Try
        Next
        Throw New InvalidOperationException("Este servidor no tiene FFmpeg para convertir la grabacion (debe venir en el instalador: " & aLadito & ").")
    End Function

    ''' <summary>
    ''' Borra las fotos (y sus clips guardados) pasados los dias de retencion; devuelve cuantas
    ''' fotos se borraron
    ''' </summary>
    Public Function PurgarFotosVencidas() As Integer
        ' Clip files whose last write is older than the retention period are deleted by that age
        ' alone. The pattern also matches the partial and temporary names. File errors are
        ' swallowed so the row purge still runs. The return value is the number of photo rows
        ' deleted.
        Dim cfg = LeerConfigVideo()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Try
                Dim carpeta As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TELTAREL", "video")
                If IO.Directory.Exists(carpeta) Then
                    For Each arch In IO.Directory.GetFiles(carpeta, "ticket_foto_*.mp4")
                        If IO.File.GetLastWriteTime(arch) < Date.Now.AddDays(-cfg.RetencionDias) Then IO.File.Delete(arch)
                    Next
                End If
            Catch : End Try
            Using cmd As New NpgsqlCommand("DELETE FROM ven_documentos_fotos WHERE tomada_en < CURRENT_TIMESTAMP - make_interval(days => @d)", cn)
                cmd.Parameters.AddWithValue("@d", cfg.RetencionDias)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

#End Region

End Module

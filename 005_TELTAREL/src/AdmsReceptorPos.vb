Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Logica de negocio del receptor ADMS (Server Push) de relojes POS.
'''
''' Independiente del envoltorio HTTP: todo lo relativo a la base y a la
''' interpretacion del protocolo vive aqui.
'''
''' El reloj llama a <see cref="Saludo"/> al prenderse (recibe los parametros
''' de transmision), <see cref="RecibirAsistencia"/> cada minuto (empuja las
''' checadas) y <see cref="Latido"/> cada tanto rato (mantiene "online").
''' </summary>
Public Module AdmsReceptorPos

    ' Offset (en horas, respecto de UTC) en el que este reloj graba/espera las
    ' fechas de las checadas. Se usa para devolverle en el saludo la ultima
    ' checada en SU propia hora, y asi no mandar dias que ya receptamos.
    Public Const ZonaHorariaDispositivos As Integer = -6

    ' Tope de dispositivos SIN reloj_id vinculado. Evita que un SN fabricado
    ' en bucle infle la tabla sin limite; los relojes reales se vinculan al
    ' primer contacto y dejan de contar.
    Public Const MaxSinVincular As Integer = 20

    ' Largo maximo admitido para el pin de un renglon de asistencia.
    Private Const MaxLargoPin As Integer = 20

    ' Tamano maximo admitido para el cuerpo de una POST. Un reloj real manda
    ' cientos de renglones; megabytes de texto son abuso, no asistencia.
    Public Const MaxCuerpoBytes As Integer = 4 * 1024 * 1024

    ' Un numero de serie legitimo es alfanumerico, sin espacios ni caracteres
    ' de control. Filtrarlo de entrada evita contaminar la tabla con basura.
    Private ReadOnly FormaSn As New Regex("^[A-Za-z0-9_\-]{1,40}$", RegexOptions.Compiled)

    ''' <summary>Dice si un texto tiene forma de numero de serie aceptable.</summary>
    Public Function SnValido(sn As String) As Boolean
        ' The null check comes first because Regex.IsMatch throws on a null input. The pattern
        ' already rejects an empty string.
        Return Not String.IsNullOrEmpty(sn) AndAlso FormaSn.IsMatch(sn)
    End Function

    ' Cache SN -> (esquema, vencimiento) de la instalacion que posee el reloj.
    ' Por el SN es como se decide en que instalacion cae la asistencia.
    ' La membresia real la decide chk_adms_dispositivos de cada instalacion;
    ' global.sis_instalacion_empresas solo acota que esquemas inspeccionar y
    ' en que orden.
    Private ReadOnly _esquemaPorSn As New ConcurrentDictionary(Of String, (esquema As String, vence As Date))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Resuelve la instalacion a la que pertenece un reloj por su SN y ejecuta
    ''' <paramref name="trabajo"/> con la sesion parada sobre ella.
    ''' Resultado cacheado 2 minutos. Un SN sin instalacion conocida corre
    ''' sobre el esquema actual de la sesion.
    ''' </summary>
    Private Function EnEsquemaDe(Of T)(sn As String, trabajo As Func(Of T)) As T
        ' An empty result means no installation was found for this SN, and the work then runs in
        ' whatever schema the session is already on.
        Dim esquema = EsquemaDe(sn)
        If esquema = "" Then Return trabajo()   ' sin instalacion conocida: esquema actual
        Using Sesion.ComoOtraEmpresa(esquema, 0, 0)
            Return trabajo()
        End Using
    End Function

    Private Function EsquemaDe(sn As String) As String
        Dim en As (esquema As String, vence As Date) = Nothing
        ' An expired entry is not removed here. It is overwritten further down once the SN has
        ' been resolved again.
        If _esquemaPorSn.TryGetValue(sn, en) AndAlso en.vence > Date.Now Then
            Return en.esquema
        End If
        Dim esquema = ""
        Try
            Using cn = ObtenerConexion()
                cn.Open()
                ' Esquemas activos de las instalaciones, en orden.
                Dim orden As New List(Of String)
                ' to_regclass returns NULL when the table does not exist. Without the global table
                ' the list stays empty, the SN resolves to "", and it falls back to the current
                ' schema.
                Using cmd = New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
                    If Convert.ToBoolean(cmd.ExecuteScalar()) Then
                        Using cmd2 = New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, esquema", cn)
                            Using rd = cmd2.ExecuteReader(System.Data.CommandBehavior.Default)
                                While rd.Read()
                                    orden.Add(rd.GetString(0))
                                End While
                            End Using
                        End Using
                    End If
                End Using
                ' Prioridad por esquema: 1 si el reloj ya esta vinculado ahi,
                ' 2 si un reloj activo declara ese serial, 3 si solo hay fila
                ' sin vincular. Gana la menor; con 1 ya no se busca mas.
                Dim mejorPrioridad As Integer = Integer.MaxValue
                For Each es In orden
                    ' A schema name cannot be passed as a parameter, so it is quoted as an
                    ' identifier here, with any embedded double quotes doubled.
                    Dim qe = """" & es.Replace("""", """""") & """"
                    Try
                        Using cmd = New NpgsqlCommand(
                            "SELECT LEAST( " &
                            "(SELECT CASE WHEN reloj_id IS NOT NULL THEN 1 ELSE 3 END " &
                            "FROM " & qe & ".chk_adms_dispositivos WHERE sn = @sn::citext), " &
                            " (SELECT 2 FROM " & qe & ".chk_relojes WHERE activo AND UPPER(TRIM(serial)) = UPPER(@sn) LIMIT 1))", cn)
                            cmd.Parameters.AddWithValue("@sn", sn)
                            Dim pr = cmd.ExecuteScalar()
                            If pr IsNot Nothing AndAlso Not IsDBNull(pr) Then
                                Dim n = Convert.ToInt32(pr)
                                ' The comparison is strict, so on a tie the earlier schema wins,
                                ' following the order by orden and then esquema.
                                If n < mejorPrioridad Then
                                    mejorPrioridad = n : esquema = es
                                End If
                            End If
                        End Using
                    Catch
                        ' El esquema no tiene tablas ADMS aun: no cuenta.
                    End Try
                    ' No priority can beat 1, so the remaining schemas are not queried.
                    If mejorPrioridad = 1 Then Exit For
                Next
            End Using
        Catch
            ' On any failure the error is raised to the caller and nothing is cached, so the SN is
            ' resolved again on its next call.
            Throw
        End Try
        ' A negative result ("") is cached too, so an unknown SN is not searched again until it
        ' expires or OlvidarEsquemas runs.
        _esquemaPorSn(sn) = (esquema, Date.Now.AddMinutes(2))
        Return esquema
    End Function

    ''' <summary>Olvida la cache SN -> instalacion.</summary>
    Public Sub OlvidarEsquemas()
        ' Clearing forces every SN to be resolved again on its next call, with no 2-minute wait.
        _esquemaPorSn.Clear()
    End Sub

    ''' <summary>
    ''' Registra/mantiene el dispositivo. Un SN nuevo solo entra si aun hay
    ''' cupo de dispositivos sin vincular. Devuelve True si se inserto o
    ''' actualizo, False si no hubo lugar.
    ''' </summary>
    Private Function Registrar(cn As NpgsqlConnection, sn As String, ip As String) As Boolean
        ' An SN that already exists always passes the WHERE and falls into ON CONFLICT DO UPDATE.
        ' A new SN is inserted only while fewer than MaxSinVincular rows are still unlinked.
        ' Otherwise no row is written and the function returns False.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO chk_adms_dispositivos (sn, ip_origen, ultima_conexion) " &
            "SELECT @sn, @ip, LOCALTIMESTAMP WHERE EXISTS (SELECT 1 FROM chk_adms_dispositivos WHERE sn = @sn::citext) " &
            "   OR (SELECT COUNT(*) FROM chk_adms_dispositivos WHERE reloj_id IS NULL) < @max " &
            "ON CONFLICT (sn) DO UPDATE SET ip_origen = EXCLUDED.ip_origen, " &
            "ultima_conexion = EXCLUDED.ultima_conexion", cn)
            cmd.Parameters.AddWithValue("@sn", sn)
            ' 45 characters is the longest textual form of an IPv6 address that embeds an IPv4
            ' one.
            cmd.Parameters.AddWithValue("@ip", Recortar(ip, 45))
            cmd.Parameters.AddWithValue("@max", MaxSinVincular)
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ''' <summary>
    ''' Si el SN coincide (sin distinguir mayusculas ni espacios en los
    ''' extremos) con el serial de UN solo reloj activo, lo enlaza a su id.
    ''' Empates y homonimos se dejan sin enlazar. Se liga a chk_relojes solo
    ''' tomando el id: no tocamos esa tabla.
    ''' </summary>
    Private Sub VincularPorSerial(cn As NpgsqlConnection, sn As String)
        ' The link is made only when exactly one active clock matches, so LIMIT 1 can only pick
        ' that one row. An SN that is already linked is never relinked.
        Using cmd As New NpgsqlCommand(
            "UPDATE chk_adms_dispositivos SET reloj_id = " &
            "(SELECT r.id FROM chk_relojes r WHERE r.activo AND UPPER(TRIM(r.serial)) = UPPER(@sn) LIMIT 1) " &
            "WHERE sn = @sn::citext AND reloj_id IS NULL " &
            "  AND (SELECT COUNT(*) FROM chk_relojes r WHERE r.activo AND UPPER(TRIM(r.serial)) = UPPER(@sn)) = 1", cn)
            cmd.Parameters.AddWithValue("@sn", sn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Segundos epoch de la ultima checada recibida por este reloj,
    ''' corridos por la zona horaria del dispositivo. A partir de esa marca
    ''' el reloj empuja lo nuevo y no lo estimulamos a retransmitir todo el
    ''' historico.
    ''' Cero significa que nunca hemos recibido nada de este reloj.
    ''' </summary>
    Private Function MarcaUltimaChecada(cn As NpgsqlConnection, sn As String) As Long
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(EXTRACT(EPOCH FROM MAX(fecha_hora))::bigint, 0) " &
            "FROM chk_checadas_adms WHERE sn = @sn::citext", cn)
            cmd.Parameters.AddWithValue("@sn", sn)
            ' With no punches, COALESCE yields 0, and the function returns 0.
            Dim utc = Convert.ToInt64(cmd.ExecuteScalar())
            If utc <= 0 Then Return 0
            ' With the offset at -6 this adds 21600 seconds. For example, a stored maximum of
            ' 1000000 is returned as 1021600.
            Return utc - ZonaHorariaDispositivos * 3600L
        End Using
    End Function

    ''' <summary>
    ''' Saludo de un reloj: registra/mantiene el dispositivo y devuelve el texto de
    ''' marcas de tiempo que indica que checadas quiere (desde cuando).
    ''' Devuelve Nothing si el dispositivo no esta autorizado y conviene que
    ''' el envoltorio HTTP responda 403.
    ''' </summary>
    Public Function Saludo(sn As String, ip As String) As String
        Return EnEsquemaDe(sn, Function()
            Using cn = ObtenerConexion()
                cn.Open()
                ' The device must be registered before linking, because VincularPorSerial only
                ' updates an existing row.
                If Not Registrar(cn, sn, ip) Then Return Nothing
                VincularPorSerial(cn, sn)
                Dim marca = MarcaUltimaChecada(cn, sn)
                Return "GET OPTION FROM: " & sn & vbCrLf &
                    "ATTLOGStamp=" & marca.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                    "OPERLOGStamp=9999999999" & vbCrLf &
                    "ATTPHOTOStamp=9999999999" & vbCrLf &
                    "ErrorDelay=30" & vbCrLf &
                    "Delay=60" & vbCrLf &
                    "TransTimes=" & vbCrLf &
                    "TransInterval=1" & vbCrLf &
                    "TransFlag=TransData AttLog" & vbCrLf &
                    "TimeZone=" & ZonaHorariaDispositivos.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                    "Realtime=1" & vbCrLf &
                    "Encrypt=None" & vbCrLf
            End Using
        End Function)
    End Function

    ''' <summary>
    ''' Recibe el bloque de asistencia que el reloj empuja. Cada renglon llega
    ''' como "pin TAB fecha TAB tipo TAB verificacion". Inserta con
    ''' ON CONFLICT DO NOTHING, de modo que fechas repetidas se ignoran, y al
    ''' terminar deja al dia la marca del ultimo renglon y el total acumulado.
    ''' Devuelve el numero de renglones insertados realmente, o -1 si el
    ''' dispositivo no esta autorizado.
    ''' </summary>
    Public Function RecibirAsistencia(sn As String, ip As String, cuerpo As String) As Integer
        Dim pins As New List(Of String)
        Dim fechas As New List(Of Date)
        Dim tipos As New List(Of Short)
        Dim vers As New List(Of Short)
        Dim ultimaFecha As Date? = Nothing

        ' A null body is treated as empty. The device is then still registered, and its row is
        ' updated with no new punches.
        For Each linea In (If(cuerpo, "").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
            ' Trim also strips the CR left behind when lines end in CRLF.
            Dim d = linea.Trim().Split(ControlChars.Tab)
            If d.Length < 2 Then Continue For
            Dim pin = d(0).Trim()
            If pin = "" OrElse pin.Length > MaxLargoPin Then Continue For
            Dim fh As Date
            ' The exact format is tried first, with a lenient invariant-culture parse as fallback.
            ' A line that fails both is dropped.
            If Not Date.TryParseExact(d(1).Trim(), "yyyy-MM-dd HH:mm:ss",
                                      CultureInfo.InvariantCulture, DateTimeStyles.None, fh) _
               AndAlso Not Date.TryParse(d(1).Trim(), CultureInfo.InvariantCulture,
                                         DateTimeStyles.None, fh) Then Continue For
            ' A string that carried an offset parses as Local. Forcing Unspecified sends the
            ' clock's own time as a plain timestamp, with no conversion.
            fh = Date.SpecifyKind(fh, DateTimeKind.Unspecified) ' hora del reloj, sin convertir
            Dim tipo As Short = 0, ver As Short = 0
            ' A missing or unparseable type or verification value stays 0.
            If d.Length > 2 Then Short.TryParse(d(2).Trim(), tipo)
            If d.Length > 3 Then Short.TryParse(d(3).Trim(), ver)
            pins.Add(pin)
            fechas.Add(fh)
            tipos.Add(tipo)
            vers.Add(ver)
            ' This keeps the latest date in the block, whatever the order of the lines.
            If Not ultimaFecha.HasValue OrElse fh > ultimaFecha.Value Then ultimaFecha = fh
        Next

        Return EnEsquemaDe(sn, Function()
            Using cn = ObtenerConexion()
                cn.Open()
                ' Receiving punches can register a new SN as well, subject to the same cap.
                If Not Registrar(cn, sn, ip) Then Return -1

                Dim insertadas = 0
                If pins.Count > 0 Then
                    ' The four lists are filled together and stay index-aligned, which unnest
                    ' depends on. Duplicates, whether already stored or repeated within this
                    ' block, are skipped, so insertadas counts only new rows.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO chk_checadas_adms (sn, pin, fecha_hora, tipo_marca, " &
                        "tipo_verificacion, recibido_at) " &
                        "SELECT @sn, x.pin, x.fh, x.tipo, x.ver, LOCALTIMESTAMP " &
                        "FROM unnest(@pins, @fechas, @tipos, @vers) AS x(pin, fh, tipo, ver) " &
                        "ON CONFLICT (sn, pin, fecha_hora) DO NOTHING", cn)
                        cmd.Parameters.AddWithValue("@sn", sn)
                        cmd.Parameters.Add(New NpgsqlParameter("@pins", NpgsqlTypes.NpgsqlDbType.Array Or NpgsqlTypes.NpgsqlDbType.Varchar)).Value = pins.ToArray()
                        cmd.Parameters.Add(New NpgsqlParameter("@fechas", NpgsqlTypes.NpgsqlDbType.Array Or NpgsqlTypes.NpgsqlDbType.Timestamp)).Value = fechas.ToArray()
                        cmd.Parameters.Add(New NpgsqlParameter("@tipos", NpgsqlTypes.NpgsqlDbType.Array Or NpgsqlTypes.NpgsqlDbType.Smallint)).Value = tipos.ToArray()
                        cmd.Parameters.Add(New NpgsqlParameter("@vers", NpgsqlTypes.NpgsqlDbType.Array Or NpgsqlTypes.NpgsqlDbType.Smallint)).Value = vers.ToArray()
                        insertadas = cmd.ExecuteNonQuery()
                    End Using
                End If

                ' This runs even when no line was valid. In that case @fh is NULL, ultima_checada
                ' is kept, and 0 is added to the total. GREATEST means the stamp never moves
                ' backward.
                Using cmd As New NpgsqlCommand(
                    "UPDATE chk_adms_dispositivos SET " &
                    "ultima_checada = CASE WHEN @fh::timestamp IS NULL THEN ultima_checada " &
                    "                      ELSE GREATEST(COALESCE(ultima_checada, @fh::timestamp), @fh::timestamp) END, " &
                    "total_registros = total_registros + @c WHERE sn = @sn::citext", cn)
                    ' The type is set explicitly because a DBNull value carries no type of its
                    ' own.
                    cmd.Parameters.Add(New NpgsqlParameter("@fh", NpgsqlTypes.NpgsqlDbType.Timestamp) _
                        With {.Value = If(ultimaFecha.HasValue, CObj(ultimaFecha.Value), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@c", insertadas)
                    cmd.Parameters.AddWithValue("@sn", sn)
                    cmd.ExecuteNonQuery()
                End Using

                Return insertadas
            End Using
        End Function)
    End Function

    ''' <summary>
    ''' Latido del reloj: toca su heartbeat y su IP de origen.
    ''' A diferencia de <see cref="Saludo"/>, no registra dispositivos nuevos.
    ''' </summary>
    Public Sub Latido(sn As String, ip As String)
        EnEsquemaDe(sn, Function()
            Using cn = ObtenerConexion()
                cn.Open()
                ' An unknown SN updates zero rows without raising an error, so a heartbeat never
                ' creates a device.
                Using cmd As New NpgsqlCommand(
                    "UPDATE chk_adms_dispositivos SET " &
                    "ultimo_heartbeat = LOCALTIMESTAMP, ip_origen = @ip WHERE sn = @sn::citext", cn)
                    cmd.Parameters.AddWithValue("@ip", Recortar(ip, 45))
                    cmd.Parameters.AddWithValue("@sn", sn)
                    cmd.ExecuteNonQuery()
                End Using
                ' The return value only satisfies Func(Of T) and is discarded.
                Return True
            End Using
        End Function)
    End Sub

    Private Function Recortar(texto As String, largo As Integer) As String
        ' A null input becomes "".
        texto = If(texto, "")
        Return If(texto.Length <= largo, texto, texto.Substring(0, largo))
    End Function

End Module

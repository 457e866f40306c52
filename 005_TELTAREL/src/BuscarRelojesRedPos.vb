Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.Threading

Public Module BuscarRelojesRedPos

    '================================================================
    ' BUSCAR RELOJES EN LA RED
    '================================================================

    Public Const PuertoZk As Integer = 4370
    Public Const TopeDirecciones As Integer = 2048

    '----------------------------------------------------------------
    ' REDES A REVISAR
    '----------------------------------------------------------------

    ' Las redes locales del servidor. Por ejemplo 192.168.1.0/24. Se
    ' usan cuando no se escribe ninguna red a revisar.
    Public Function RedesLocales() As List(Of String)
        Dim lista As New List(Of String)

        ' Any failure reading the interfaces leaves the list empty. Buscar then reports that a
        ' network must be written.
        Try
            For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus <> OperationalStatus.Up Then Continue For
                If nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                If nic.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then Continue For

                For Each addr In nic.GetIPProperties().UnicastAddresses
                    If addr.Address.AddressFamily <> AddressFamily.InterNetwork Then Continue For
                    Dim bytes = addr.Address.GetAddressBytes()
                    ' 169.254.x.x addresses are self-assigned link-local ones with no real network
                    ' behind them.
                    If bytes(0) = 169 AndAlso bytes(1) = 254 Then Continue For
                    Dim prefijo = addr.PrefixLength
                    ' Si dijera /8 o similar: ni tan ancho, /24 como tope.
                    If prefijo < 24 Then prefijo = 24
                    ' Y /30 como minimo, que es lo mas chico que acepta ExpandirRedes.
                    If prefijo > 30 Then prefijo = 30

                    Dim mascara As UInt32 = UInt32.MaxValue << (32 - prefijo)
                    Dim red = DeNumero(ANumero(addr.Address) And mascara)
                    Dim txt = red.ToString() & "/" & prefijo.ToString()
                    ' Two interfaces on the same network produce the same text and are listed
                    ' once.
                    If Not lista.Contains(txt) Then lista.Add(txt)
                Next
            Next
        Catch
            ' Si no se pueden leer las tarjetas seguimos con lista vacia.
        End Try

        Return lista
    End Function

    ' Pasa una IPv4 a 32 bits (asi se saben los vecinos y no hay que
    ' recorrer en cadenas).
    Private Function ANumero(ip As IPAddress) As UInt32
        Dim b = ip.GetAddressBytes()
        Return (CUInt(b(0)) << 24) Or (CUInt(b(1)) << 16) Or (CUInt(b(2)) << 8) Or b(3)
    End Function

    Private Function DeNumero(n As UInt32) As IPAddress
        Return New IPAddress(New Byte() {CByte((n >> 24) And &HFF), CByte((n >> 16) And &HFF), CByte((n >> 8) And &HFF), CByte(n And &HFF)})
    End Function

    ' Convierte lo que escribio la persona a la lista de direcciones
    ' a revisar. Admite "192.168.1.0/24" y "10.0.0.5" (se toma su /24).
    ' Si algo no entiende devuelve Nothing y explica por que en motivo.
    Public Function ExpandirRedes(texto As String, ByRef motivo As String) As List(Of String)
        motivo = ""
        Dim lista As New List(Of String)
        Dim vistas As New HashSet(Of String)

        Dim partes = If(texto, "").Split(New Char() {","c, ";"c, " "c, ChrW(9), ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
        For Each parte In partes
            Dim red = parte.Split("/"c)

            Dim base As System.Net.IPAddress = Nothing
            Dim prefijo = 24
            ' OrElse stops at the first failure, so base is never read as Nothing. A suffix that
            ' is not a number, or a second "/", rejects the whole input.
            If red.Length > 2 OrElse Not System.Net.IPAddress.TryParse(red(0), base) OrElse base.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork OrElse (red.Length = 2 AndAlso Not Integer.TryParse(red(1), prefijo)) Then
                motivo = "No entiendo la red '" & parte & "'. Se escribe como 192.168.1.0/24."
                Return Nothing
            End If
            ' Because the prefix is limited to 16..30, the mask shift stays between 2 and 16.
            If prefijo < 16 OrElse prefijo > 30 Then
                motivo = "La red '" & parte & "' es muy grande o muy chica: usa un prefijo entre /16 y /30 (lo normal es /24)."
                Return Nothing
            End If

            Dim mascara As UInt32 = UInt32.MaxValue << (32 - prefijo)
            Dim inicio = ANumero(base) And mascara
            Dim fin = inicio Or Not mascara
            ' La direccion de la red y la de broadcast no son un
            ' equipo que conteste.
            For n As UInt32 = inicio + 1UI To fin - 1UI
                Dim ip = DeNumero(n).ToString()
                If vistas.Add(ip) Then lista.Add(ip)
                ' The cap is checked after each new address, so exactly 2048 is allowed. A /21
                ' gives 2046 and passes; a /20 gives 4094 and fails. Addresses repeated across
                ' overlapping networks are counted once.
                If lista.Count > TopeDirecciones Then
                    motivo = "Son mas de " & TopeDirecciones.ToString() & " direcciones: acota la red (por ejemplo a /24)."
                    Return Nothing
                End If
            Next
        Next

        ' This is reached when the input is empty, or when the server reported no local networks.
        If lista.Count = 0 Then
            motivo = "Escribe la red a revisar, por ejemplo 192.168.1.0/24."
            Return Nothing
        End If
        Return lista
    End Function

    '----------------------------------------------------------------
    ' CATALOGO YA GUARDADO
    '----------------------------------------------------------------

    ' El serial decide si un reloj ya esta registrado; solo cuenta si
    ' los dos lo tienen.
    Private Function MismoSerial(a As String, b As String) As Boolean
        ' A missing serial on either side never counts as a match. Spaces around the serial and
        ' letter case are ignored.
        Return Not String.IsNullOrWhiteSpace(a) AndAlso Not String.IsNullOrWhiteSpace(b) AndAlso String.Equals(a.Trim(), b.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function MismaIp(a As String, b As String) As Boolean
        Return String.Equals(If(a, "").Trim(), If(b, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Class Registrado
        Public Id As Integer
        Public Nombre As String
        Public Ip As String
        Public Puerto As Integer
        Public Serial As String
    End Class

    ' Relojes del catalogo que son de RED y no usan ADMS.
    Private Function CargarRegistrados() As List(Of Registrado)
        Dim todos = ChecadoresPos.ObtenerRelojesParaLectura()
        Return todos _
            .Where(Function(r) Not r.UsaAdms AndAlso r.TipoChecador = "RED") _
            .Select(Function(r) New Registrado With {.Id = r.Id, .Nombre = r.Nombre, .Ip = r.Ip, .Puerto = r.Puerto, .Serial = r.Serial}) _
            .ToList()
    End Function

    '----------------------------------------------------------------
    ' LA BUSQUEDA
    '----------------------------------------------------------------

    ' Recorre las redes que dio la persona y anota las direcciones
    ' por donde esta contestando el puerto del reloj. Tambien trae el
    ' serial de cada uno cuando se puede: asi queda aclarada la
    ' diferencia entre "ya registrado", "mismo reloj con otra IP" y
    ' "otro equipo tomo esa IP".
    Public Function Buscar(redes As String) As ResultadoBuscarRedDTO
        Dim resultado As New ResultadoBuscarRedDTO
        If String.IsNullOrWhiteSpace(redes) Then
            ' Nada escrito: se revisan las redes donde esta el servidor.
            redes = String.Join(", ", RedesLocales())
        End If
        resultado.Redes = redes

        Dim motivo As String = ""
        Dim direcciones = ExpandirRedes(redes, motivo)
        If direcciones Is Nothing Then
            resultado.Mensaje = motivo
            Return resultado
        End If
        resultado.Revisadas = direcciones.Count

        resultado.SerialDisponible = RelojAgentePos.Estado().Disponible

        Dim registrados = CargarRegistrados()
        ' Port 4370 is always probed, plus every distinct port stored in the catalog. Each address
        ' is tried once on each port.
        Dim puertos As New List(Of Integer) From {PuertoZk}
        For Each reg In registrados
            If reg.Puerto > 0 AndAlso Not puertos.Contains(reg.Puerto) Then puertos.Add(reg.Puerto)
        Next

        ' Buscar is synchronous and blocks here until every probe ends. With 200 probes at a time
        ' and 800 ms each, 2048 addresses on one port take roughly 11 rounds, about 9 seconds.
        ' Each extra port multiplies the probe count.
        Dim vivos = PuertosAbiertos(direcciones, puertos).GetAwaiter().GetResult()

        For Each viva In vivos
            ' Without the serial reader the serial stays empty. MismoSerial then never matches,
            ' and classification falls back to IP only.
            Dim serial As String = If(resultado.SerialDisponible, RelojAgentePos.LeerSerial(viva.Key, viva.Value, 1), "")
            resultado.Hallazgos.Add(New HallazgoRedDTO With {.Ip = viva.Key, .Puerto = viva.Value, .Serial = serial})
        Next

        Clasificar(resultado.Hallazgos, registrados)

        If resultado.Hallazgos.Count = 0 Then
            resultado.Mensaje = "Ningun checador contesto en " & direcciones.Count & " direcciones. Revisa que el reloj este encendido y que la red escrita sea la suya."
        Else
            resultado.Mensaje = "Encontrados: " & resultado.Hallazgos.Count & " en " & direcciones.Count & " direcciones revisadas." & If(resultado.SerialDisponible, "", " Este servidor no puede leer el serial (sin SDK): se compara solo por IP.")
        End If
        Return resultado
    End Function

    ' Cada hallazgo se compara con el catalogo por serial y por IP.
    ' Los que no estan en el catalogo se dejan como "No registrado",
    ' con una pista de cuales registrados (los que no contestaron)
    ' podrian ser.
    Private Sub Clasificar(hallazgos As List(Of HallazgoRedDTO), registrados As List(Of Registrado))
        Dim reservados As New HashSet(Of Integer)

        For Each h In hallazgos
            ' If two registered clocks share a serial or an IP, the first one in the list wins.
            Dim porSerial = registrados.FirstOrDefault(Function(r) MismoSerial(r.Serial, h.Serial))
            Dim porIp = registrados.FirstOrDefault(Function(r) MismaIp(r.Ip, h.Ip))
            Dim reg As Registrado = Nothing
            If porSerial IsNot Nothing Then
                reg = porSerial
                h.Estado = If(MismaIp(porSerial.Ip, h.Ip), "YA_REGISTRADO", "CAMBIO_IP")
            ElseIf porIp IsNot Nothing Then
                reg = porIp
                ' Si a alguno de los dos le falta el serial no se puede
                ' distinguir: se toma como ya registrado.
                h.Estado = If(String.IsNullOrWhiteSpace(porIp.Serial) OrElse String.IsNullOrWhiteSpace(h.Serial), "YA_REGISTRADO", "IP_OTRO_EQUIPO")
            Else
                h.Estado = "NUEVO"
            End If

            If reg IsNot Nothing Then
                h.RegistradoId = reg.Id
                h.RegistradoNombre = reg.Nombre
                h.RegistradoIp = reg.Ip
                ' El que corrigio o reclamo su IP no cuenta como
                ' posible reloj perdido.
                If h.Estado <> "IP_OTRO_EQUIPO" Then reservados.Add(reg.Id)
            End If

            Select Case h.Estado
                Case "YA_REGISTRADO" : h.Texto = "Ya registrado: " & h.RegistradoNombre
                Case "CAMBIO_IP" : h.Texto = "Es " & h.RegistradoNombre & ", que estaba en " & h.RegistradoIp
                Case "IP_OTRO_EQUIPO" : h.Texto = "Esa IP es de " & h.RegistradoNombre & ", pero con otro serial"
            End Select
        Next

        Dim direccionesVivas As New HashSet(Of String)(hallazgos.Select(Function(x) x.Ip), StringComparer.OrdinalIgnoreCase)
        ' A registered clock is a possible match for a "NUEVO" finding only if it was not reserved
        ' and its stored IP did not answer.
        Dim posibles = registrados.Where(Function(r) Not reservados.Contains(r.Id) AndAlso Not direccionesVivas.Contains(If(r.Ip, "").Trim())).ToList()

        For Each h In hallazgos.Where(Function(x) x.Estado = "NUEVO")
            ' If either side has no serial, every unreserved clock that did not answer is listed
            ' as a candidate.
            For Each reg In posibles.Where(Function(x) String.IsNullOrWhiteSpace(x.Serial) OrElse String.IsNullOrWhiteSpace(h.Serial) OrElse MismoSerial(x.Serial, h.Serial))
                h.Candidatos.Add(New RelojCandidatoDTO With {.Id = reg.Id, .Nombre = reg.Nombre, .Ip = reg.Ip})
            Next
            h.Texto = If(h.Candidatos.Count > 0, "No registrado: puede ser uno de los que no contestan", "No registrado")
        Next
    End Sub

    ' Corrige la IP de un reloj ya guardado. No se corre solo en la
    ' BUSQUEDA, siempre es una peticion de la persona por reloj.
    Public Sub AplicarIp(relojId As Integer, dto As AplicarIpRequestDTO)
        Dim ip As String = If(dto.Ip, "").Trim()
        Dim direccion As IPAddress = Nothing
        If Not IPAddress.TryParse(ip, direccion) OrElse direccion.AddressFamily <> AddressFamily.InterNetwork Then
            Throw New ArgumentException("La IP '" & ip & "' no es valida.")
        End If

        Using conn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' Only active clocks other than this one count as duplicates.
            Using cmdDup As New Npgsql.NpgsqlCommand("SELECT nombre FROM chk_relojes WHERE ip=@ip AND id<>@id AND activo LIMIT 1", conn)
                cmdDup.Parameters.AddWithValue("@ip", ip)
                cmdDup.Parameters.AddWithValue("@id", relojId)
                Dim obj = cmdDup.ExecuteScalar()
                If obj IsNot Nothing AndAlso obj IsNot DBNull.Value Then
                    Throw New InvalidOperationException("La IP " & ip & " ya esta registrada en otro checador (" & Convert.ToString(obj) & "). Corrigelo primero en el catalogo para no dejar dos con la misma IP.")
                End If
            End Using

            ' An empty serial keeps the stored one. RETURNING gives no row when the id does not
            ' exist, and that is how a missing clock is detected.
            Using cmd As New Npgsql.NpgsqlCommand("UPDATE chk_relojes SET ip=@ip, puerto=@p, serial=CASE WHEN @s='' THEN serial ELSE @s END WHERE id=@id RETURNING id", conn)
                cmd.Parameters.AddWithValue("@ip", ip)
                ' A port of zero or less is stored as 4370.
                cmd.Parameters.AddWithValue("@p", If(dto.Puerto > 0, dto.Puerto, PuertoZk))
                cmd.Parameters.AddWithValue("@s", If(dto.Serial, "").Trim())
                cmd.Parameters.AddWithValue("@id", relojId)
                If cmd.ExecuteScalar() Is Nothing Then Throw New InvalidOperationException("Ese checador no existe.")
            End Using
        End Using
    End Sub

    '----------------------------------------------------------------
    ' PUERTOS ABIERTOS EN LA RED (un intento por direccion y puerto,
    ' en paralelo, con un tiempo de espera corto).
    '----------------------------------------------------------------

    Private Async Function PuertosAbiertos(ips As List(Of String), puertos As List(Of Integer)) As Task(Of List(Of KeyValuePair(Of String, Integer)))
        Dim vivos As New List(Of KeyValuePair(Of String, Integer))
        Dim candado As New Object()
        ' At most 200 connections are attempted at the same time.
        Using semaforo As New SemaphoreSlim(200)
            Dim tareas As New List(Of Task)
            For Each ip In ips
                For Each p In puertos
                    Dim dirIp As String = ip
                    Dim puerto As Integer = p
                    tareas.Add(Task.Run(Async Function()
                                            Await semaforo.WaitAsync().ConfigureAwait(False)
                                            Try
                                                If Await PuertoAbierto(dirIp, puerto, 800).ConfigureAwait(False) Then
                                                    ' Tasks finish concurrently, and List is not
                                                    ' thread-safe, so adds are done under the lock.
                                                    SyncLock candado
                                                        vivos.Add(New KeyValuePair(Of String, Integer)(dirIp, puerto))
                                                    End SyncLock
                                                End If
                                            Finally
                                                semaforo.Release()
                                            End Try
                                        End Function))
                Next
            Next
            Await Task.WhenAll(tareas).ConfigureAwait(False)
        End Using
        vivos.Sort(Function(a, b) ANumero(IPAddress.Parse(a.Key)).CompareTo(ANumero(IPAddress.Parse(b.Key))))
        Return vivos
    End Function

    ' Intenta la conexion sin esperar mas alla del tiempo fijo. Es
    ' conectar y cerrar, sin hablar nada: solo confirma que hay
    ' alguien escuchando ahi.
    Private Async Function PuertoAbierto(ip As String, puerto As Integer, milisegundos As Integer) As Task(Of Boolean)
        Using tcp As New TcpClient()
            Try
                Dim intento = tcp.ConnectAsync(ip, puerto)
                ' When the delay wins, the connect attempt keeps running and may fault after the
                ' client is disposed. Reading its Exception marks that fault as observed, so it
                ' does not surface later as an unobserved task exception.
                intento.ContinueWith(Function(t) t.Exception, TaskContinuationOptions.OnlyOnFaulted)
                Dim terminado = Await Task.WhenAny(intento, Task.Delay(milisegundos)).ConfigureAwait(False)
                ' WhenAny also returns a connect attempt that failed quickly, such as a refused
                ' port. Connected is what separates a real connection from a fast failure.
                Return terminado Is intento AndAlso tcp.Connected
            Catch
                Return False
            End Try
        End Using
    End Function

End Module

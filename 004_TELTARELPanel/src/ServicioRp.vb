Imports System.IO
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.Win32

''' <summary>
''' Manejo del servicio de Windows del servidor (<c>TELTARELAgricolaServer</c>) y del
''' registro de arranque con Windows. Usa los comandos nativos de Windows
''' (<c>sc.exe</c>, <c>netsh</c>, lectura del registro) para no depender de librerías
''' externas.
''' </summary>
Public Module ServicioRp

    ' Nombre interno del servicio del servidor y como aparece en services.msc.
    Public Const NombreServicio As String = "TELTARELAgricolaServer"
    Public Const NombreVisible As String = "TELTAREL Agrícola Server"
    Public ReadOnly CarpetaLogs As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TELTAREL-Agricola", "logs")

    ' Puerto HTTPS del movil en la LAN (fijo, es un contrato con los moviles).
    Public Const PuertoHttpsMovil As Integer = 5446

    ' Donde se recuerda cual .exe fue el elegido en el navegador. Es un puntero
    ' minusculo dentro de ProgramData: vive fuera de cualquier carpeta de programa,
    ' asi que actualizar o borrar una copia del servidor no borra la eleccion.
    Public ReadOnly RutaEleccionExe As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TELTAREL-Agricola", "ruta-servidor.txt")

    ' Los appsettings se leen como los lee el servidor: con comentarios y comas de sobra.
    Private ReadOnly OpcionesJson As New JsonDocumentOptions With {.CommentHandling = JsonCommentHandling.Skip, .AllowTrailingCommas = True}

    ' ============================== ESTADO ==============================

    ''' <summary>Dice si el servicio del servidor esta instalado.</summary>
    Public Function Existe() As Boolean
        ' Windows service names are case-insensitive, so the match is too.
        Return ServiceController.GetServices().Any(
            Function(s) String.Equals(s.ServiceName, NombreServicio, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Estado actual del servicio, o Nothing si no esta instalado.</summary>
    Public Function Estado() As ServiceControllerStatus?
        If Not Existe() Then Return Nothing
        Using sc As New ServiceController(NombreServicio)
            Return sc.Status
        End Using
    End Function

    ''' <summary>Tipo de inicio configurado: Automatico, Manual o Deshabilitado.</summary>
    Public Function TipoInicio() As String
        If Not Existe() Then Return ""
        Using sc As New ServiceController(NombreServicio)
            Select Case sc.StartType
                Case ServiceStartMode.Automatic
                    Return "Automatico"
                Case ServiceStartMode.Manual
                    Return "Manual"
                Case ServiceStartMode.Disabled
                    Return "Deshabilitado"
                Case Else
                    ' Other modes, such as Boot or System, show the enum name.
                    Return sc.StartType.ToString()
            End Select
        End Using
    End Function

    ''' <summary>
    ''' Inicia el servicio y espera a que quede corriendo (hasta el tiempo indicado).
    ''' </summary>
    Public Sub Iniciar(Optional segundos As Integer = 45)
        Using sc As New ServiceController(NombreServicio)
            If sc.Status = ServiceControllerStatus.Running Then Return
            ' When the service is already starting, no second Start is sent; the code only waits.
            ' WaitForStatus throws a TimeoutException if the service is not running in time.
            If sc.Status <> ServiceControllerStatus.StartPending Then sc.Start()
            sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(segundos))
        End Using
    End Sub

    ''' <summary>Detiene el servicio (espera a que se detenga).</summary>
    Public Sub Detener(Optional segundos As Integer = 45)
        Using sc As New ServiceController(NombreServicio)
            If sc.Status = ServiceControllerStatus.Stopped Then Return
            ' When the service cannot be stopped, no stop is sent. The wait then returns only if
            ' it stops by itself; otherwise it times out and throws.
            If sc.CanStop Then sc.Stop()
            sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(segundos))
        End Using
    End Sub

    ''' <summary>Reinicia el servicio (detener + iniciar).</summary>
    Public Sub Reiniciar(Optional segundos As Integer = 45)
        ' Each step has its own timeout, so the default of 45 s can take up to 90 s in total. If
        ' the stop times out, the start is never attempted.
        Detener(segundos)
        Iniciar(segundos)
    End Sub

    ''' <summary>Configura el servicio del servidor para que arranque solo.</summary>
    Public Sub PonerArranqueAutomatico()
        ' sc.exe requires a space after "start=". The create and failure commands follow the same
        ' syntax.
        Ejecutar("sc.exe", $"config {NombreServicio} start= auto")
    End Sub

    ' ============================== INSTALAR / DESINSTALAR ==============================

    ''' <summary>
    ''' Instala el servicio para el <c>TELTAREL.Server.exe</c> en
    ''' <paramref name="rutaExe"/> con el puerto HTTP dado. Crea el servicio con
    ''' inicio automatico: apagar la PC de madrugada y prenderla a la mañana lo
    ''' levanta solo, sin nadie logueado. Tambien abre los puertos del firewall.
    ''' </summary>
    Public Sub Instalar(rutaExe As String, puertoHttp As Integer)
        If Not File.Exists(rutaExe) Then
            ' This throws before any sc.exe call, so nothing is created for a missing exe.
            Throw New FileNotFoundException("No se encontro el ejecutable del servidor: " & rutaExe)
        End If

        ' Si ya existia, el que lo llama se encarga de desinstalarlo antes.
        Ejecutar("sc.exe", $"create {NombreServicio} binPath= ""\""{rutaExe}\"""" start= auto DisplayName= ""{NombreVisible}""")
        Ejecutar("sc.exe", $"description {NombreServicio} ""Servidor central de TELTAREL (API HTTP, punto de venta). Ver docs/22-despliegue-produccion.md.""")

        ' Reinicio automatico en cada cuelgue: primer reinicio a los 5 s, el segundo
        ' a los 5 s, y el tercero y los siguientes a los 60 s. La ventana de reset
        ' (86400 s = un dia) hace que solo los cuelgues seguidos alarguen la espera.
        Ejecutar("sc.exe", $"failure {NombreServicio} reset= 86400 actions= restart/5000/restart/5000/restart/60000")

        ' Abre el puerto HTTP del Panel y el HTTPS del movil en la LAN.
        AbrirPuertoFirewall($"TELTAREL Agrícola API (HTTP {puertoHttp})", puertoHttp)
        ' Both rules are named after their port, so installing again with a different HTTP port
        ' adds a new rule and leaves the old one in place.
        AbrirPuertoFirewall($"TELTAREL Agrícola movil (HTTPS {PuertoHttpsMovil})", PuertoHttpsMovil)
    End Sub

    ''' <summary>Detiene y borra el servicio del servidor del sistema.</summary>
    Public Sub Desinstalar()
        Try
            Detener(20)
        Catch
            ' puede estar caido o no detenerse a tiempo: el borrado lo deja marcado para eliminar
        End Try
        ' The delete runs even if the stop failed. It is not tolerated, so it throws when the
        ' service does not exist.
        Ejecutar("sc.exe", $"delete {NombreServicio}")
    End Sub

    ''' <summary>Abre un puerto TCP del firewall si esa regla no existe ya.</summary>
    Private Sub AbrirPuertoFirewall(nombre As String, puerto As Integer)
        Dim existentes = Ejecutar("netsh", $"advfirewall firewall show rule name=""{nombre}""", tolerarFallo:=True)
        ' netsh exits with an error when no rule has that name, and that failure is tolerated.
        ' Only the name appearing in the output text decides whether the rule is added.
        If existentes.Contains(nombre) Then Return
        ' This opens only the private and domain profiles, so a PC on a network marked Public
        ' stays closed until RepararFirewall adds profile=any.
        Ejecutar("netsh", $"advfirewall firewall add rule name=""{nombre}"" dir=in action=allow protocol=TCP localport={puerto} profile=private,domain", tolerarFallo:=True)
    End Sub

    ''' <summary>Ejecuta un programa y devuelve su salida. Falla si sale distinto de 0.</summary>
    Private Function Ejecutar(programa As String, argumentos As String, Optional tolerarFallo As Boolean = False) As String
        Dim psi As New ProcessStartInfo(programa, argumentos) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True
        }
        Using p As Process = Process.Start(psi)
            ' Standard output and standard error are read to the end before the wait and returned
            ' together, with error text after output.
            Dim salida = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit(60000)
            ' When tolerarFallo is set, the output is returned whatever the exit code, and callers
            ' inspect the text instead.
            If p.ExitCode <> 0 AndAlso Not tolerarFallo Then
                Throw New Exception($"{programa} {argumentos}" & vbCrLf &
                                    $"Codigo {p.ExitCode}: {salida.Trim()}")
            End If
            Return salida
        End Using
    End Function

    ' ============================== EJECUTABLE DEL SERVIDOR ==============================

    ''' <summary>
    ''' Ruta del TELTAREL.Server.exe. Prioriza el que se instalo como servicio; si no
    ''' esta, el elegido desde el Panel; si tampoco, la convencion de escritorio
    ''' (Server al lado de la carpeta del Panel).
    ''' </summary>
    Public Function RutaExeServidor() As String
        ' 1) El que esta instalado como servicio.
        If Existe() Then
            Try
                Using k = Registry.LocalMachine.OpenSubKey($"SYSTEM\CurrentControlSet\Services\{NombreServicio}")
                    ' Surrounding spaces, then quotes, are trimmed. For example,
                    ' "\"C:\S\TELTAREL.Server.exe\"" gives C:\S\TELTAREL.Server.exe. An ImagePath
                    ' with arguments after the path is not an existing file, so the search falls
                    ' through to the saved choice.
                    Dim imagen = If(k?.GetValue("ImagePath")?.ToString(), "").Trim().Trim(""""c)
                    If imagen <> "" AndAlso File.Exists(imagen) Then Return imagen
                End Using
            Catch
            End Try
        End If

        ' 2) El que se eligio desde este mismo Panel. Es lo que sobrevive antes y
        '    despues de actualizar o borrar una copia: la eleccion vive fuera, en
        '    ProgramData, y mientras ese archivo apunte a un .exe que existe, gana.
        Dim eleccion = RutaExeElegida()
        If eleccion <> "" Then Return eleccion

        ' 3) Primera vez, sin servicio y sin eleccion guardada: la convencion de
        '    escritorio, donde la version actual vive como Server\TELTAREL.Server.exe.
        Dim rutaEscritorio = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "Server", "TELTAREL.Server.exe"))
        ' With the Panel in C:\App\Panel\, this looks for C:\App\Server\TELTAREL.Server.exe.
        If File.Exists(rutaEscritorio) Then Return rutaEscritorio

        ' 4) Sin nada: la ruta del instalador.
        Return "C:\TELTAREL-Agricola\Server\TELTAREL.Server.exe"
    End Function

    ''' <summary>Dice si el ejecutable del servidor existe (diagnostico).</summary>
    Public Function ExeExiste() As Boolean
        ' The last step of RutaExeServidor returns the installer path without checking it, so only
        ' this call tells whether an exe is really there.
        Return File.Exists(RutaExeServidor())
    End Function

    ''' <summary>
    ''' Ruta del .exe que el sistema recuerda como el elegido. Devuelve vacio si no
    ''' hay eleccion guardada, si el archivo no se puede leer o si el .exe que
    ''' apunta ya no existe: en cualquiera de esos casos no hay una eleccion sana.
    ''' </summary>
    Public Function RutaExeElegida() As String
        Try
            If Not File.Exists(RutaEleccionExe) Then Return ""
            Dim ruta = File.ReadAllText(RutaEleccionExe).Trim()
            ' The exe's existence is checked on every read, so a copy deleted after it was chosen
            ' is ignored without clearing the file.
            Return If(ruta <> "" AndAlso File.Exists(ruta), ruta, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Guarda la ruta del .exe elegido en ProgramData. Lo pisa sin chistar: la ultima
    ''' eleccion del usuario siempre gana, sea hacia adelante o hacia atras.
    ''' </summary>
    Public Sub GuardarRutaExe(ruta As String)
        Directory.CreateDirectory(Path.GetDirectoryName(RutaEleccionExe))
        ' The path is saved without checking that it exists. A path that does not exist is later
        ' ignored by RutaExeElegida.
        File.WriteAllText(RutaEleccionExe, ruta.Trim())
    End Sub

    ''' <summary>Carpeta donde esta el ejecutable del servidor (tiene el appsettings).</summary>
    Public Function CarpetaServidor() As String
        Return If(Path.GetDirectoryName(RutaExeServidor()), "")
    End Function

    ''' <summary>
    ''' Ruta del appsettings de la carpeta del servidor: el de produccion
    ''' (appsettings.Production.json) o el generico (appsettings.json).
    ''' </summary>
    Private Function RutaAppSettings(produccion As Boolean) As String
        ' When CarpetaServidor is empty, the result is just the file name, which resolves against
        ' the current directory.
        Return Path.Combine(CarpetaServidor(), If(produccion, "appsettings.Production.json", "appsettings.json"))
    End Function

    ''' <summary>Puerto HTTP que hoy usa la carpeta del servidor elegida (por defecto 5083).</summary>
    Public Function PuertoHttp() As Integer
        ' Lo que gana es el de appsettings.Production.json; el generico solo si no esta.
        For Each produccion In {True, False}
            Dim url = LeerUrlKestrel(RutaAppSettings(produccion))
            If url <> "" AndAlso Integer.TryParse(url.Split(":"c)(url.Split(":"c).Length - 1).Trim("/"c), Nothing) Then
                Return Integer.Parse(url.Split(":"c)(url.Split(":"c).Length - 1).Trim("/"c))
            End If
        Next
        Return 5083
    End Function

    Private Function LeerUrlKestrel(ruta As String) As String
        Try
            If Not File.Exists(ruta) Then Return ""
            Dim json = JsonNode.Parse(File.ReadAllText(ruta), Nothing, OpcionesJson)
            ' A missing level anywhere on the path gives "". A Url that is not a JSON string makes
            ' GetValue throw, which the catch also turns into "".
            Return If(json?("Kestrel")?("Endpoints")?("Http")?("Url")?.GetValue(Of String)(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>Graba el puerto HTTP en el appsettings.Production.json de la carpeta del servidor.</summary>
    Public Sub GuardarPuertoHttp(puerto As Integer)
        ' El de produccion gana, asi que el Http se baja ahi. Si no existe aun, se crea.
        Dim ruta = RutaAppSettings(True)
        Dim root As JsonObject = Nothing
        If File.Exists(ruta) Then
            ' If the file cannot be parsed, the save stops and the file is left as it is. If it is
            ' not a JSON object, the save starts from an empty object and the old contents are
            ' overwritten.
            root = TryCast(JsonNode.Parse(File.ReadAllText(ruta), Nothing, OpcionesJson), JsonObject)
        End If
        If root Is Nothing Then root = New JsonObject()

        ' A Kestrel value that exists but is not an object is replaced. Endpoints and Http below
        ' follow the same rule.
        Dim kestrel = TryCast(root("Kestrel"), JsonObject)
        If kestrel Is Nothing Then
            kestrel = New JsonObject()
            root("Kestrel") = kestrel
        End If

        Dim endpoints = TryCast(kestrel("Endpoints"), JsonObject)
        If endpoints Is Nothing Then
            endpoints = New JsonObject()
            kestrel("Endpoints") = endpoints
        End If

        Dim http = TryCast(endpoints("Http"), JsonObject)
        If http Is Nothing Then
            http = New JsonObject()
            endpoints("Http") = http
        End If

        ' Lo demas del archivo (Https, LogPath, etc.) se respeta tal cual.
        http("Url") = $"http://0.0.0.0:{puerto}"

        Directory.CreateDirectory(Path.GetDirectoryName(ruta))
        File.WriteAllText(ruta, root.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    ' ============================== BASE DE DATOS ==============================

    ''' <summary>
    ''' Datos de conexion a PostgreSQL que usa el servicio. Se leen del appsettings
    ''' y, al cambiarlos, se guardan ahi (sin tocar la base).
    ''' </summary>
    Public Class DatosConexion
        Public Property Host As String = "127.0.0.1"
        Public Property PuertoBd As String = "5432"
        Public Property Usuario As String = "postgres"
        Public Property Password As String = ""
        Public Property BaseDatos As String = "teltarel_garrobex"
        ' Esquema donde viven las tablas de negocio. En TELTAREL cada cliente tiene el suyo,
        ' por eso nunca es publico (garrobex, panificadora_demo); puede dejarse vacio y
        ' el servidor hereda el que ya tenia la base.
        Public Property Esquema As String = "garrobex"
        Public Property UrlServidor As String = ""

        ' Cuando devuelve LeerConexion: si el appsettings trajo una seccion de conexion.
        ' False la primera vez, antes de que nadie conecte por primera vez.
        Public Property Existe As Boolean
    End Class

    ''' <summary>Lee la conexion de la carpeta del servidor (del <c>Conexion</c> del appsettings).</summary>
    Public Function LeerConexion() As DatosConexion
        Dim d As New DatosConexion()
        ' Se lee del appsettings de produccion, el que manda.
        Dim ruta = RutaAppSettings(True)
        If Not File.Exists(ruta) Then Return d
        Try
            Dim root = TryCast(JsonNode.Parse(File.ReadAllText(ruta), Nothing, OpcionesJson), JsonObject)
            If root Is Nothing Then Return d
            Dim cn = TryCast(root("Conexion"), JsonObject)
            If cn Is Nothing Then Return d
            ' Existe becomes true as soon as the section exists. Fields it lacks keep the class
            ' defaults.
            d.Existe = True
            ' ToString gives the bare text of a value, so a port stored as 5432 or as "5432" reads
            ' the same.
            If cn("Host") IsNot Nothing Then d.Host = cn("Host").ToString()
            If cn("Puerto") IsNot Nothing Then d.PuertoBd = cn("Puerto").ToString()
            If cn("Usuario") IsNot Nothing Then d.Usuario = cn("Usuario").ToString()
            If cn("Password") IsNot Nothing Then d.Password = cn("Password").ToString()
            ' An empty BaseDatos keeps the default, unlike Esquema, which may stay empty.
            If cn("BaseDatos") IsNot Nothing AndAlso cn("BaseDatos").ToString().Trim() <> "" Then _
                d.BaseDatos = cn("BaseDatos").ToString().Trim()
            ' Si el campo esta, vacio queda vacio y el servidor hereda, no se inventa uno.
            If cn("Esquema") IsNot Nothing Then d.Esquema = cn("Esquema").ToString().Trim()
            If root("UrlServidor") IsNot Nothing Then d.UrlServidor = root("UrlServidor").ToString()
        Catch
        End Try
        Return d
    End Function

    ''' <summary>Guarda la conexion en appsettings.Production.json (sin tocar la base).</summary>
    Public Sub GuardarConexion(d As DatosConexion)
        ' Se guarda en el de produccion, el que manda. El generico se respeta.
        Dim ruta = RutaAppSettings(True)
        Dim root As JsonObject = Nothing
        If File.Exists(ruta) Then
            root = TryCast(JsonNode.Parse(File.ReadAllText(ruta), Nothing, OpcionesJson), JsonObject)
        End If
        If root Is Nothing Then root = New JsonObject()

        ' Partimos de la seccion existente para no perder campos que el Panel no conoce.
        Dim cn = TryCast(root("Conexion"), JsonObject)
        ' In System.Text.Json a node that already has a parent cannot be attached again. The
        ' detached copy can be assigned back under root, and unknown fields in the section are
        ' kept.
        cn = If(cn Is Nothing, New JsonObject(), TryCast(cn.DeepClone(), JsonObject))
        cn("Host") = d.Host
        cn("Puerto") = d.PuertoBd
        cn("Usuario") = d.Usuario
        cn("Password") = d.Password
        cn("BaseDatos") = d.BaseDatos
        ' El esquema se guarda aunque venga vacio: vacio significa "usa el que ya
        ' tenia la base".
        cn("Esquema") = If(d.Esquema, "")
        root("Conexion") = cn
        root("UrlServidor") = d.UrlServidor
        Directory.CreateDirectory(Path.GetDirectoryName(ruta))
        File.WriteAllText(ruta, root.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    ' ============================== DIAGNOSTICO DE RED / FIREWALL / SALUD ==============================

    ''' <summary>Una direccion IP de esta PC con el adaptador y si es la red local.</summary>
    Public Class DireccionLocal
        ''' <summary>Direccion IP.</summary>
        Public Property Ip As String
        ''' <summary>Nombre del adaptador (Wi-Fi, Ethernet, etc.).</summary>
        Public Property Adaptador As String
        ''' <summary>True si parece la red local del negocio (no un adaptador virtual ni sin salida real).</summary>
        Public Property EsLan As Boolean
        Public Overrides Function ToString() As String
            Return Ip & "   " & Adaptador & If(EsLan, "", "   (no es la red local)")
        End Function
    End Class

    ''' <summary>
    ''' Lista las direcciones IPv4 asignadas a las interfaces activas de esta PC,
    ''' con las de la red local arriba.
    ''' </summary>
    Public Function DireccionesLocales() As List(Of DireccionLocal)
        Dim lista As New List(Of DireccionLocal)()
        Try
            ' An exception ends the search and returns whatever addresses were collected up to
            ' that point.
            For Each ni As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                ' Solo las que estan arriba y son reales (no loopback).
                If ni.OperationalStatus <> System.Net.NetworkInformation.OperationalStatus.Up _
                   OrElse ni.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Loopback Then Continue For

                ' Excluimos adaptadores virtuales / VPN: no son la red del negocio.
                Dim descripcion = (ni.Description & " " & ni.Name).ToLowerInvariant()
                Dim esVirtual = False
                ' Substring match on the lowercased description plus name. One match marks the
                ' adapter virtual; its addresses are still listed, but not as LAN.
                For Each v In {"vpn", "tap-", "tap ", "tun", "wireguard", "tailscale", "zerotier", "openvpn",
                               "anyconnect", "forticlient", "pangp", "wan miniport", "virtual", "hyper-v",
                               "wsl", "docker", "vmware", "virtualbox", "bluetooth"}
                    If descripcion.Contains(v) Then esVirtual = True
                Next
                Dim esTipoLan = ni.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ethernet OrElse
                                ni.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.GigabitEthernet OrElse
                                ni.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.FastEthernetT OrElse
                                ni.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Wireless80211

                ' Tiene puerta de enlace (router) real: una red con salida.
                Dim tieneGateway = False
                For Each gw As System.Net.NetworkInformation.GatewayIPAddressInformation In ni.GetIPProperties().GatewayAddresses
                    If gw.Address IsNot Nothing AndAlso
                       gw.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork AndAlso
                       gw.Address.ToString() <> "0.0.0.0" Then tieneGateway = True
                Next

                For Each ua As System.Net.NetworkInformation.UnicastIPAddressInformation In ni.GetIPProperties().UnicastAddresses
                    If ua.Address.AddressFamily <> System.Net.Sockets.AddressFamily.InterNetwork Then Continue For
                    Dim dirIp = ua.Address.ToString()
                    ' 127.x addresses are loopback, and 169.254.x addresses are self-assigned when
                    ' no DHCP lease was obtained. Neither is reachable from a phone.
                    If dirIp.StartsWith("127.") OrElse dirIp.StartsWith("169.254.") Then Continue For
                    ' An address counts as LAN only if the adapter is Ethernet or Wi-Fi, has a
                    ' gateway and is not virtual.
                    Dim esRedLocal = esTipoLan AndAlso (tieneGateway <> False) AndAlso Not esVirtual
                    lista.Add(New DireccionLocal With {.Ip = dirIp, .Adaptador = ni.Name, .EsLan = esRedLocal})
                Next
            Next
        Catch
        End Try
        ' La red local va primero.
        Return lista.OrderByDescending(Function(d) d.EsLan).ToList()
    End Function

    ''' <summary>
    ''' La IP más probable con la que el movil alcanza esta PC: la primera red local.
    ''' Vacia si el equipo no tiene ninguna direccion.
    ''' </summary>
    Public Function IpDeLaLan() As String
        Dim todas = DireccionesLocales()
        ' The list is ordered with LAN addresses first, and the sort keeps adapter order within
        ' each group. This picks the first LAN address, otherwise the first address of any kind.
        Dim d = todas.FirstOrDefault(Function(x) x.EsLan)
        If d IsNot Nothing Then Return d.Ip
        If todas.Count > 0 Then Return todas(0).Ip
        Return ""
    End Function

    ''' <summary>
    ''' Perfiles de red activos (Domain/Private/Public) que NO tienen una regla de
    ''' firewall de entrada abierta para el puerto dado. Eso es lo que hace que el
    ''' movil no llegue aunque el equipo tenga IP, servidor y Wi-Fi correctos.
    ''' </summary>
    Public Function PerfilesSinRegla(puerto As Integer) As List(Of String)
        Dim sinAcceso As New List(Of String)()
        Try
            ' Una regla de "cualquier red" (Any) cubre todos los perfiles.
            Dim comando =
                "$act = (Get-NetConnectionProfile).NetworkCategory | Sort-Object -Unique; " &
                "$reglas = Get-NetFirewallRule -Enabled True -Direction Inbound -Action Allow | " &
                "Where-Object { ($_ | Get-NetFirewallPortFilter).LocalPort -contains '" & puerto & "' }; " &
                "$cubiertos = @(); " &
                "foreach ($r in $reglas) { $cubiertos += ($r.Profile.ToString() -split ',\s*') }; " &
                "foreach ($p in $act) { $n = ""$p""; if ($cubiertos -notcontains $n -and $cubiertos -notcontains 'Any') { $n } }"
            ' The script prints one network category per line (Domain, Private or Public) for each
            ' active profile that has no enabled inbound allow rule for the port. LocalPort is
            ' compared as text, a rule's Profile value is split on commas, and a rule whose
            ' profile is Any covers every category.
            Dim psi As New ProcessStartInfo("powershell.exe",
                "-NoProfile -NonInteractive -ExecutionPolicy Bypass -Command """ & comando.Replace("""""", """""""""") & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
            Using pr As Process = Process.Start(psi)
                Dim salida = pr.StandardOutput.ReadToEnd()
                pr.WaitForExit(15000)
                ' Any failure, including a missing PowerShell or a script error, leaves the list
                ' empty. An empty result therefore means either that every profile is covered or
                ' that the check could not run.
                For Each linea In salida.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim p = linea.Trim()
                    If p <> "" Then sinAcceso.Add(p)
                Next
            End Using
        Catch
        End Try
        Return sinAcceso
    End Function

    ''' <summary>
    ''' Vuelve a crear las reglas de firewall de los puertos del servidor para
    ''' TODOS los perfiles (inclusive Publica). Borra primero la regla del mismo
    ''' nombre y la crea de nuevo.
    ''' </summary>
    Public Sub RepararFirewall(puertoHttp As Integer, puertoHttps As Integer)
        AbrirPuerto($"TELTAREL Agrícola API (HTTP {puertoHttp})", puertoHttp)
        AbrirPuerto($"TELTAREL Agrícola movil (HTTPS {puertoHttps})", puertoHttps)
    End Sub

    Private Sub AbrirPuerto(nombre As String, puerto As Integer)
        ' Deleting first replaces the private,domain rule of the same name that Instalar creates
        ' with one for profile=any. If no rule exists, the delete simply fails, and Correr ignores
        ' that.
        Correr("netsh.exe", $"advfirewall firewall delete rule name=""{nombre}""")
        Correr("netsh.exe", $"advfirewall firewall add rule name=""{nombre}"" dir=in action=allow protocol=TCP localport={puerto} profile=any")
    End Sub

    ''' <summary>
    ''' This does not redirect output and does not check the exit code. It waits up to 20 s and
    ''' returns whether or not the program finished.
    ''' </summary>
    Private Sub Correr(exe As String, argumentos As String)
        Dim psi As New ProcessStartInfo(exe, argumentos) With {.UseShellExecute = False, .CreateNoWindow = True}
        Using p As Process = Process.Start(psi)
            p.WaitForExit(20000)
        End Using
    End Sub

    ''' <summary>Respuesta de <c>GET /api/sistema/salud</c> del servidor.</summary>
    Public Class EstadoSalud
        Public Property Respondio As Boolean
        Public Property Estado As String = ""
        Public Property Version As String = ""
        Public Property BdAlcanzable As Boolean
        Public Property BaseDatos As String = ""
        Public Property Detalle As String = ""
        Public Property Avisos As New List(Of String)()
    End Class

    ''' <summary>Consulta la salud del servidor. Si no responde, <c>Respondio</c> queda False.</summary>
    Public Function ConsultarSalud(puerto As Integer) As EstadoSalud
        Dim r As New EstadoSalud()
        Try
            Using hc As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(5)}
                ' This goes to loopback, so it tests the local service but not LAN reachability or
                ' the firewall.
                Dim resp = hc.GetAsync($"http://127.0.0.1:{puerto}/api/sistema/salud").GetAwaiter().GetResult()
                Dim body = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                ' Respondio stays False here, and Detalle holds the status code, for example "HTTP
                ' 500".
                If Not resp.IsSuccessStatusCode Then
                    r.Detalle = "HTTP " & CInt(resp.StatusCode)
                    Return r
                End If
                Using doc = JsonDocument.Parse(body)
                    Dim x = doc.RootElement
                    Dim v As JsonElement = Nothing
                    r.Respondio = True
                    If x.TryGetProperty("estado", v) Then r.Estado = v.GetString()
                    If x.TryGetProperty("version", v) Then r.Version = v.GetString()
                    ' Only the literal true counts. A missing value or any other value leaves
                    ' BdAlcanzable False.
                    If x.TryGetProperty("bdAlcanzable", v) Then r.BdAlcanzable = (v.ValueKind = JsonValueKind.True)
                    If x.TryGetProperty("baseDatos", v) AndAlso v.ValueKind = JsonValueKind.String Then r.BaseDatos = v.GetString()
                    If x.TryGetProperty("avisos", v) AndAlso v.ValueKind = JsonValueKind.Array Then
                        For Each item In v.EnumerateArray()
                            If item.ValueKind = JsonValueKind.String Then r.Avisos.Add(item.GetString())
                        Next
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' GetBaseException gives the innermost message, such as the socket error, rather than
            ' the wrapper's. A 5 s timeout also ends up here.
            r.Detalle = ex.GetBaseException().Message
        End Try
        Return r
    End Function

    ''' <summary>Lee las ultimas lineas del log mas reciente del servidor.</summary>
    Public Function UltimasLineasLog(cuantas As Integer) As String
        Try
            If Not Directory.Exists(CarpetaLogs) Then Return "(todavia no hay carpeta de logs en C:\ProgramData\TELTAREL-Agricola\logs)"
            Dim archivos = New DirectoryInfo(CarpetaLogs).GetFiles("teltarel-server-*.log")
            Dim ultimo = archivos.OrderByDescending(Function(f) f.LastWriteTime).FirstOrDefault()
            If ultimo Is Nothing Then Return "(no hay archivos de log todavia)"

            Dim lineas As New List(Of String)()
            ' Sharing ReadWrite and Delete lets the log be read while the server keeps writing to
            ' it or removes it.
            Using fs As New FileStream(ultimo.FullName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                Using sr As New StreamReader(fs)
                    While Not sr.EndOfStream
                        lineas.Add(sr.ReadLine())
                        ' At most the last 5000 lines are kept while reading, so asking for more
                        ' than 5000 returns 5000.
                        If lineas.Count > 5000 Then lineas.RemoveAt(0)
                    End While
                End Using
            End Using
            ' Zero or a negative cuantas skips every line, leaving only the file name and the
            ' dashes.
            Return ultimo.Name & vbCrLf & New String("-"c, 60) & vbCrLf &
                   String.Join(vbCrLf, lineas.Skip(Math.Max(0, lineas.Count - cuantas)))
        Catch ex As Exception
            Return "No se pudo leer el log: " & ex.Message
        End Try
    End Function

End Module

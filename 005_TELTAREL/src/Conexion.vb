Imports System
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports Npgsql

Public Module Conexion

    ' =====================================================================
    ' BASE DE DATOS POSTGRESQL — valores por defecto de la conexion.
    ' Se reemplazan con lo que traiga el archivo de configuracion local.
    ' =====================================================================
    Public Server As String = "127.0.0.1"
    Public Puerto As String = "5432"
    Public Usuario As String = "postgres"
    Public Password As String = "<DB_PASSWORD>"
    Public BaseDatos As String = "teltarel_pg"


    ' Esquema donde vive la empresa cargada dentro de la DB del servidor.
    Private _EsquemaEmpresa As String = ""
    Public Property EsquemaEmpresa As String
        Get
            Return _EsquemaEmpresa
        End Get
        Set(value As String)
            _EsquemaEmpresa = value
        End Set
    End Property

    ' Nombre del rol de reportes que corresponde a la base cargada.
    Public ReadOnly Property RolReportes As String
        Get
            ' This loads first so the role is derived from the BaseDatos read from the file,
            ' not from the default.
            CargarConfiguracionConexion()
            ' Every character outside letters, digits and underscore becomes "_", then the
            ' name is lowercased and prefixed, so "Mi-Base 2" gives "teltarel_rep_mi_base_2".
            ' The default "teltarel_pg" gives "teltarel_rep_teltarel_pg".
            Dim nombreBase As String = Regex.Replace(If(BaseDatos, ""), "[^A-Za-z0-9_]", "_")
            If nombreBase = "" Then
                nombreBase = "base"
            End If
            ' The cap of 45 plus the 11-character prefix keeps the role name at 56 characters,
            ' within PostgreSQL's 63-character identifier limit.
            If nombreBase.Length > 45 Then
                nombreBase = nombreBase.Substring(0, 45)
            End If
            Return "teltarel_rep_" & nombreBase.ToLowerInvariant()
        End Get
    End Property

    ' Indica si los reportes usan su propio rol (el configurado coincide
    ' con el rol de reportes de la base cargada).
    Public ReadOnly Property ReportesConRolPropio As Boolean
        Get
            CargarConfiguracionConexion()
            ' This is the same condition ObtenerConexionReportes uses to decide whether to use
            ' the reports role.
            Return UsuarioReportes <> "" AndAlso String.Equals(UsuarioReportes, RolReportes, StringComparison.OrdinalIgnoreCase)
        End Get
    End Property


    '============================================================================'
    '  Configuracion LOCAL (en disco). El archivo vive junto al EXE.             '
    '============================================================================'
    ' Usuario y password con los que se conectan los reportes externos.
    Public UsuarioReportes As String = ""
    Public PasswordReportes As String = ""
    Private configuracionCargada As Boolean = False
    ' Marca que este proceso es el servidor. Solo en ese caso se permite abrir
    ' conexiones directas a la base.
    Private _configuradoComoServidor As Boolean = False

    Public Sub ConfigurarComoServidor()
        ' Nothing resets this flag; once set, it lasts for the life of the process.
        _configuradoComoServidor = True
    End Sub

    '--------------------------------------------------------------------------'
    '  LEER CONFIGURACION LOCAL (disco)                                         '
    '--------------------------------------------------------------------------'
    Public Sub CargarConfiguracionConexion()
        ' Loading happens once per process. The flag is also set when the file is missing or
        ' invalid, so the defaults then stay and later edits to the file are not re-read.
        If configuracionCargada Then Exit Sub

        Dim conexion = LeerConexionDeConfigPropia()
        If conexion IsNot Nothing Then
            Server = conexion.Value.Item1
            Puerto = conexion.Value.Item2
            Usuario = conexion.Value.Item3
            Password = conexion.Value.Item4
            ' Si el archivo no trajo base, se conserva el valor actual
            ' en vez de pisarlo con vacio.
            If conexion.Value.Item5 <> "" Then
                BaseDatos = conexion.Value.Item5
            End If
        End If

        configuracionCargada = True
    End Sub

    '--------------------------------------------------------------------------'
    '  ARCHIVO LOCAL PROPIO — appsettings.Production.json                      '
    '--------------------------------------------------------------------------'
    ' Este archivo lleva UN bloque "Conexion"; se graba con
    ' GuardarConexionEnConfigPropia conservando el resto del contenido.
    Public ReadOnly Property RutaConfigPropia As String
        Get
            Return Path.Combine(AppContext.BaseDirectory, "appsettings.Production.json")
        End Get
    End Property

    ''' <summary>
    ''' This returns Nothing if the file is missing, has no "Conexion" object, has an empty
    ''' Host, or fails to parse.
    ''' </summary>
    Private Function LeerConexionDeConfigPropia() As (String, String, String, String, String)?
        Try
            If Not File.Exists(RutaConfigPropia) Then Return Nothing
            Dim raiz = JsonNode.Parse(File.ReadAllText(RutaConfigPropia))
            Dim conArchivo = TryCast(raiz?("Conexion"), JsonObject)
            If conArchivo Is Nothing Then Return Nothing
            Dim campo = Function(clave As String) As String
                            Dim nodo = conArchivo(clave)
                            ' A JSON null or a missing key gives "". A numeric value gives its
                            ' text, so Puerto may be written as 5432 or "5432".
                            Return If(nodo IsNot Nothing, nodo.ToString().Trim(), "")
                        End Function

            Dim host = campo("Host")
            If host = "" Then Return Nothing  ' sin host no hay conexion utilizable
            ' These three are assigned only when Host is present, and they overwrite any
            ' EsquemaEmpresa set before the first load, even with "".
            UsuarioReportes = campo("UsuarioReportes")
            PasswordReportes = campo("PasswordReportes")
            EsquemaEmpresa = campo("Esquema")
            Return (host,
                    If(campo("Puerto") = "", "5432", campo("Puerto")),
                    campo("Usuario"),
                    campo("Password"),
                    campo("BaseDatos"))
        Catch
            Return Nothing
        End Try
    End Function

    Public Sub GuardarConexionEnConfigPropia(host As String, puertoBd As String, usuario As String, password As String, baseDatos As String)
        Dim raiz As JsonObject = Nothing
        If File.Exists(RutaConfigPropia) Then
            Try
                raiz = TryCast(JsonNode.Parse(File.ReadAllText(RutaConfigPropia), Nothing, New JsonDocumentOptions With {.CommentHandling = JsonCommentHandling.Skip, .AllowTrailingCommas = True}), JsonObject)
            Catch
                Throw
            End Try
        End If
        If raiz Is Nothing Then raiz = New JsonObject()

        Dim conx As JsonObject = TryCast(raiz("Conexion"), JsonObject)
        If conx Is Nothing Then
            conx = New JsonObject()
        Else
            ' The clone has no parent, so it can be reassigned to raiz below without the "node
            ' already has a parent" error. Keys not written here are kept.
            conx = TryCast(conx.DeepClone(), JsonObject)
        End If
        conx("Host") = host
        conx("Puerto") = puertoBd
        conx("Usuario") = usuario
        conx("Password") = password
        conx("BaseDatos") = baseDatos
        ' Empty values are not written, so this method never clears Esquema or the reports
        ' credentials already in the file.
        If EsquemaEmpresa <> "" Then
            conx("Esquema") = EsquemaEmpresa
        End If
        ' Los datos del rol de reportes se graban solo si estan cargados.
        If UsuarioReportes <> "" Then
            conx("UsuarioReportes") = UsuarioReportes
        End If
        If PasswordReportes <> "" Then
            conx("PasswordReportes") = PasswordReportes
        End If

        raiz("Conexion") = conx
        ' The whole file is rewritten. If the existing file cannot be read, nothing is written.
        ' If it was not an object, only the "Conexion" block remains.
        File.WriteAllText(RutaConfigPropia, raiz.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True}))
    End Sub

    Public Function ObtenerCadenaConexion(Optional incluirBase As Boolean = True) As String
        CargarConfiguracionConexion()

        Dim basePart As String = If(incluirBase, $"Database={BaseDatos};", "")

        ' Search Path sigue la conexion: cada sesion queda bajo el esquema
        ' que corresponde a la empresa con la que se trabaja.
        Dim esquemaActivo As String = EsquemaDeLaConexion()
        ' A schema "emp01" gives "Search Path=emp01,global,public;". Without a schema, the
        ' server's default search path applies.
        Dim pathPart As String = If(String.IsNullOrWhiteSpace(esquemaActivo), "", $"Search Path={esquemaActivo},global,public;")

        ' Options=-c teltarel.origen=APP marca esta conexion como escritura de la aplicacion.
        Return $"Host={Server};Port={Puerto};{basePart}Username={Usuario};Password={Password};{pathPart}SSL Mode=Disable;Pooling=true;Command Timeout=60;Keepalive=15;Tcp Keepalive=true;Connection Idle Lifetime=30;Connection Pruning Interval=10;Options=-c teltarel.origen=APP;"
    End Function

    ''' <summary>
    ''' Esquema que usa la comunicacion con el servidor en sus consultas:
    ''' el de la sesion si hay uno ligado, si no el cargado en la configuracion.
    ''' </summary>
    Public ReadOnly Property EsquemaEfectivo As String
        Get
            Return EsquemaDeLaConexion()
        End Get
    End Property

    Private Function EsquemaDeLaConexion() As String
        Try
            ' The schema bound to the session takes priority. Any error reading the session
            ' falls back to the configured schema.
            Dim ligado = Sesion.EsquemaDeLaSesion
            If Not String.IsNullOrWhiteSpace(ligado) Then Return ligado
        Catch
            ' aun sin sesion ligada, manda lo cargado en config
        End Try
        Return EsquemaEmpresa
    End Function

    Public Function ObtenerConexion() As NpgsqlConnection
        ' Solo el proceso configurado como servidor puede abrir conexiones
        ' directas a la base (lo marca ConfigurarComoServidor).
        If Not _configuradoComoServidor Then
            Throw New InvalidOperationException(
                "Conexion directa a PostgreSQL bloqueada: este proceso no se " &
                "configuro como servidor (ver Conexion.ConfigurarComoServidor).")
        End If

        Dim cnn As New NpgsqlConnection(ObtenerCadenaConexion(True))

        ' A cada conexion que se ABRE le inyectamos el usuario en su propia
        ' sesion: un SET en una conexion no llega a las demas del pool.
        ' Con el evento, sea cual sea la conexion que preste el pool, el
        ' usuario viaja con ella.
        AddHandler cnn.StateChange, AddressOf MarcarConexionComoApp

        Return cnn
    End Function

    '--------------------------------------------------------------------------'
    '  USUARIO DE REPORTES — guardado local y conexion de reportes             '
    '--------------------------------------------------------------------------'
    ' Guarda el rol de reportes junto con los demas valores de conexion.
    Public Sub GuardarRolReportesEnConfigPropia(rolReportes As String, claveRolReportes As String)
        CargarConfiguracionConexion()
        ' The comparison ignores case, so "Postgres" is rejected the same as "postgres".
        If String.Equals(rolReportes, Usuario, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("El rol de reportes no puede ser el mismo usuario con el que la aplicacion escribe en la base.")
        End If
        UsuarioReportes = rolReportes
        PasswordReportes = claveRolReportes
        ' The file is rewritten with the currently loaded main values plus the new role.
        GuardarConexionEnConfigPropia(Server, Puerto, Usuario, Password, BaseDatos)
    End Sub

    ' Conexion que usan los reportes externos. Si el rol de reportes esta
    ' configurado y coincide con el de la base, ese es el que va en la cadena;
    ' si no, cae a la conexion normal de la app.
    Public Function ObtenerConexionReportes() As NpgsqlConnection
        If Not _configuradoComoServidor Then
            Throw New InvalidOperationException(
                "Conexion directa a PostgreSQL bloqueada: este proceso no se " &
                "configuro como servidor (ver Conexion.ConfigurarComoServidor).")
        End If

        CargarConfiguracionConexion()

        ' A configured role that does not match this database's role name is ignored, and the
        ' app connection is used instead.
        If UsuarioReportes = "" OrElse Not String.Equals(UsuarioReportes, RolReportes, StringComparison.OrdinalIgnoreCase) Then
            Return ObtenerConexion()
        End If

        Dim pathPart As String = If(String.IsNullOrWhiteSpace(EsquemaDeLaConexion()), "", $"Search Path={EsquemaDeLaConexion()},global,public;")
        ' This string differs from the app string, so it gets its own pool. It carries no
        ' teltarel.origen option and no user tagging handler.
        Return New NpgsqlConnection($"Host={Server};Port={Puerto};Database={BaseDatos};Username={UsuarioReportes};Password={PasswordReportes};{pathPart}SSL Mode=Disable;Pooling=true;Command Timeout=60;")
    End Function

    Private Sub MarcarConexionComoApp(remitente As Object, e As StateChangeEventArgs)
        ' Only openings are handled; closings and other states are ignored.
        If e.CurrentState <> ConnectionState.Open Then Exit Sub
        Dim conexion = TryCast(remitente, NpgsqlConnection)
        If conexion Is Nothing Then Exit Sub

        Try
            Dim idUsuario As Integer = 0
            Try
                idUsuario = Sesion.Actual.UsuarioActualID
            Catch
            End Try
            ' Without a valid user (zero, negative, or error reading the session), no
            ' teltarel.usuario is set on this opening.
            If idUsuario <= 0 Then Exit Sub

            ' Se cronometra el SET; si tarda mas de 2 segundos se registra.
            Dim cronSet = Stopwatch.StartNew()
            ' The ID is a positive Integer, so the quoted value contains only digits.
            Using orden As New NpgsqlCommand("SET teltarel.usuario = '" & idUsuario.ToString() & "'", conexion)
                orden.ExecuteNonQuery()
            End Using
            If cronSet.ElapsedMilliseconds > 2000 Then
                Try
                    ' AppendAllText does not create the TELTAREL folder. If it is missing, or
                    ' the write fails, the slow timing is simply not recorded.
                    File.AppendAllText(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TELTAREL", "aperturas_lentas.txt"), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} SET usuario tardo {cronSet.ElapsedMilliseconds} ms{Environment.NewLine}")
                Catch
                End Try
            End If
        Catch
            ' marcar la conexion no debe matar la apertura
        End Try
    End Sub

    ''' <summary>
    ''' A null input hashes as "". The result is always 64 lowercase hex characters over the
    ''' UTF-8 bytes.
    ''' </summary>
    Public Function CifrarSHA256(texto As String) As String
        Using sha = SHA256.Create()
            Dim hashBytes = sha.ComputeHash(Encoding.UTF8.GetBytes(If(texto, "")))
            Dim sb As New StringBuilder()
            For Each b In hashBytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

End Module

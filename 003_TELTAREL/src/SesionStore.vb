Imports System.Collections.Concurrent
Namespace TELTAREL
Public Module SesionStore
    Private Const DiasDeVida As Integer = 30
    ' Caché del servidor: token -> contexto. El token es azaroso y se entrega
    ' al navegador.
    Private ReadOnly _tokens As New ConcurrentDictionary(Of String, Entrada)
    ''' <summary>
    ''' Generacion is the permission generation the context was loaded with; Dia is the date it was
    ''' loaded.
    ''' </summary>
    Private Class Entrada
        Public Contexto As ContextoSesion
        Public Generacion As Long
        Public Dia As Date
    End Class

    Private ReadOnly EsquemaValido As New System.Text.RegularExpressions.Regex("^[a-z_][a-z0-9_]{0,62}$")

    Function CrearToken(contexto As ContextoSesion) As String
        ' 32 hex digits, no dashes.
        Dim token = Guid.NewGuid().ToString("N")
        ' -1 differs from any readable generation except -1 itself, so the first Resolver reloads
        ' the user and permissions.
        _tokens(token) = New Entrada With {.Contexto = contexto, .Generacion = -1L, .Dia = Date.Today}
        ' Guardar swallows errors: the token then works from the cache but cannot be rehydrated
        ' after a restart.
        Guardar(token, contexto.UsuarioActualID)
        Return token
    End Function

    Function Resolver(token As String) As ContextoSesion
        ' Lo que salga del cuerpo (sesión resuelta, reemplazo o una excepción
        ' en la recarga) deja al contexto cargado coherente con el usuario y
        ' su empresa devueltos, sin filtrar un contexto previo (el ambiente
        ' persiste en el hilo: siguiente reuso, hilo del pool de DI).
        Dim resultado As ContextoSesion = Nothing
        Try
            resultado = ResolverInterno(token)
        Finally
            ' Only a null result clears the ambient context, including when ResolverInterno
            ' throws.
            If resultado Is Nothing Then Sesion.Actual = Nothing
        End Try
        Return resultado
    End Function

    Private Function ResolverInterno(token As String) As ContextoSesion
        If String.IsNullOrWhiteSpace(token) Then Return Nothing
        Dim e As Entrada = Nothing
        If Not _tokens.TryGetValue(token, e) Then
            ' Reinicio del servidor: el caché se perdió pero la sesión QUIZÁS
            ' siga viva, anclada al token. Se rehidrata desde la base y, si
            ' existe, se reconstruye el contexto completo (permisos, sucursal).
            e = Rehidratar(token)
            If e Is Nothing Then Return Nothing
            _tokens(token) = e
        End If
        Dim generacion = GeneracionAhora(e.Contexto.EsquemaEmpresa)
        ' An unreadable generation (Nothing) keeps the cached session, even across a day change.
        If generacion IsNot Nothing AndAlso (generacion.Value <> e.Generacion OrElse e.Dia <> Date.Today) Then
            ' Cambió la generación de permisos o cambió el día: se recargan
            ' el usuario y sus permisos.
            Dim recargada As Entrada
            Try
                recargada = Recargar(token, e.Contexto.UsuarioActualID, e.Contexto.EsquemaEmpresa, generacion.Value)
            Catch
                ' Un fallo transitorio de base no desloguea: se entrega la
                ' sesión cacheada, que sigue siendo válida.
                Return e.Contexto.Copia()
            End Try
            ' Nothing means the user is missing or inactive; Recargar has already removed the
            ' token.
            If recargada Is Nothing Then Return Nothing
            _tokens(token) = recargada
            e = recargada
        End If
        Return e.Contexto.Copia()
    End Function

    Sub Invalidar(token As String)
        Dim x As Entrada = Nothing
        ' The cache entry goes first. If the DELETE below fails silently, the row remains, and a
        ' later cache miss rehydrates the session.
        _tokens.TryRemove(token, x)
        Try
            Using con = Conexion.ObtenerConexion()
                con.Open()
                Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM sis_sesiones_token WHERE token=@t", con)
                    ' A null token is sent as "" so the parameter always has a value.
                    cmd.Parameters.AddWithValue("@t", If(token, ""))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Generación de permisos de la empresa de la sesión. Nothing al fallar
    ''' la lectura, en cuyo caso se sigue con la sesión cacheada.
    ''' </summary>
    Private Function GeneracionAhora(esquema As String) As Long?
        If GeneracionesCambios.Conectado Then
            ' La cifra ya está al día en memoria; no hay que ir a la base.
            Return GeneracionesCambios.Permisos(esquema)
        End If
        Try
            ' Leaves Sesion.Actual as a bare context holding only the schema; callers overwrite it
            ' or Resolver clears it.
            Sesion.Actual = New ContextoSesion() With {.EsquemaEmpresa = If(esquema, "")}
            Using con = Conexion.ObtenerConexion()
                con.Open()
                Return GeneracionesCambios.LeerDeBase(con, Nothing, "permisos")
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Reconstruye el contexto de una sesión cuya caché se perdió en un reinicio, leyendo de la base qué usuario está anclado al token. Sin sesión viva o vencida, no hay contexto.</summary>
    Private Function Rehidratar(token As String) As Entrada
        If String.IsNullOrWhiteSpace(token) Then Return Nothing
        For Each esquema In EsquemasCandidatos()
            Try
                Sesion.Actual = New ContextoSesion() With {.EsquemaEmpresa = esquema}
                Dim usuarioId As Integer = 0
                Using con = Conexion.ObtenerConexion()
                    con.Open()
                    ' The 30 days count from usado_en. Cache hits never refresh it, only creation
                    ' and rehydration do, so a session served only from cache can expire in the
                    ' table while still working in memory.
                    Using cmd As New Npgsql.NpgsqlCommand("SELECT s.usuario_id FROM sis_sesiones_token s WHERE s.token=@t AND s.usado_en > NOW() - INTERVAL '" & DiasDeVida & " days'", con)
                        cmd.Parameters.AddWithValue("@t", token)
                        Dim r = cmd.ExecuteScalar()
                        If r IsNot Nothing AndAlso Not IsDBNull(r) Then usuarioId = Convert.ToInt32(r)
                    End Using
                    ' Not in this schema: leaves the Using, closing the connection, and tries the
                    ' next schema.
                    If usuarioId = 0 Then Continue For
                    Using cmd As New Npgsql.NpgsqlCommand("UPDATE sis_sesiones_token SET usado_en=NOW() WHERE token=@t", con)
                        cmd.Parameters.AddWithValue("@t", token)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
                Dim generacion = GeneracionAhora(esquema)
                ' An unreadable generation is stored as -1, so a later readable one forces a
                ' reload.
                Return Recargar(token, usuarioId, esquema, If(generacion, -1L))
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Function Recargar(token As String, usuarioId As Integer, esquema As String, generacion As Long) As Entrada
        Sesion.Actual = New ContextoSesion() With {.EsquemaEmpresa = If(esquema, "")}
        Dim nombre As String = ""
        Dim login As String = ""
        Dim activo As Boolean = False
        Using con = Conexion.ObtenerConexion()
            con.Open()
            Using cmd As New Npgsql.NpgsqlCommand("SELECT u.nombre, u.usuario FROM sis_usuarios u WHERE u.id=@u AND u.activo=true", con)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using r = cmd.ExecuteReader()
                    If r.Read() Then activo = True : nombre = r.GetString(0) : login = r.GetString(1)
                End Using
            End Using
            ' A missing or deactivated user ends the session in both the cache and the table.
            If Not activo Then Invalidar(token) : Return Nothing
            Dim ctx As New ContextoSesion() With {.UsuarioActualID = usuarioId, .NombreUsuarioActual = nombre, .LoginActual = login, .EsquemaEmpresa = If(esquema, "")}
            Sesion.Actual = ctx
            Sesion.CargarPermisos(con)
            Return New Entrada With {.Contexto = ctx, .Generacion = generacion, .Dia = Date.Today}
        End Using
    End Function

    Private Sub Guardar(token As String, usuarioId As Integer)
        Try
            Using con = Conexion.ObtenerConexion()
                con.Open()
                ' On an existing token only usado_en is refreshed; usuario_id is kept.
                Using cmd As New Npgsql.NpgsqlCommand("INSERT INTO sis_sesiones_token (token, usuario_id, creado_en, usado_en) VALUES (@t, @u, NOW(), NOW()) ON CONFLICT (token) DO UPDATE SET usado_en=NOW()", con)
                    cmd.Parameters.AddWithValue("@t", token)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.ExecuteNonQuery()
                End Using
                ' Expired rows are purged here, on every login.
                Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM sis_sesiones_token WHERE usado_en < NOW() - INTERVAL '" & DiasDeVida & " days'", con)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>Esquemas de la instalación para buscar una sesión anclada al token tras un reinicio del servidor (el caché se perdió). Va primero la empresa por defecto.</summary>
    Private Function EsquemasCandidatos() As List(Of String)
        ' The empty schema is always searched first, even when the lookup below fails.
        Dim lista As New List(Of String) From {""}
        Try
            Sesion.Actual = New ContextoSesion()
            Using con = Conexion.ObtenerConexion()
                con.Open()
                Using cmdExiste As New Npgsql.NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", con)
                    ' Without the companies table only the empty schema is searched.
                    If Not Convert.ToBoolean(cmdExiste.ExecuteScalar()) Then Return lista
                End Using
                Using cmd As New Npgsql.NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, esquema", con)
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            Dim esquema = If(r.IsDBNull(0), "", r.GetString(0))
                            ' A NULL, read as "", fails the pattern. A schema equal to
                            ' Conexion.EsquemaEmpresa, ignoring case, is not added.
                            If EsquemaValido.IsMatch(esquema) AndAlso Not String.Equals(esquema, Conexion.EsquemaEmpresa, StringComparison.OrdinalIgnoreCase) Then
                                lista.Add(esquema)
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return lista
    End Function
End Module
End Namespace

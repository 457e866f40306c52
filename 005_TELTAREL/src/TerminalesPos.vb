Imports System.Collections.Concurrent
Imports Npgsql

Public Module TerminalesPos
    ' ============================================================
    ' RP.NEXT — Control de VERSIONES POR TERMINAL (POS).
    '
    ' Cada POS (terminal/maquina) puede quedar actualizado a una
    ' version distinta. El administrador necesita SABER, al dia,
    ' cual version tiene cada terminal.
    '
    ' El POS, en cada acceso, manda su nombre de terminal, su
    ' identificador de equipo, su version y su IP, junto con el
    ' usuario de la sesion; aqui se registra (tabla sis_terminales,
    ' upsert) y se detecta cuando una terminal CAMBIA de version
    ' (bitacora).
    ' ============================================================

    Private ReadOnly RefrescoSinCambios As TimeSpan = TimeSpan.FromMinutes(5)
    ''' <summary>
    ''' Keyed by schema and terminal, so the same terminal name in two schemas is tracked
    ''' separately; the value keeps the last recorded data and when it was written.
    ''' </summary>
    Private ReadOnly _ultimo As New ConcurrentDictionary(Of String, (PosNativo As String, Cuando As DateTime))

    Private _UltimoError As String = ""
    Public Property UltimoError As String
        Get
            Return _UltimoError
        End Get
        Set(value As String)
            _UltimoError = value
        End Set
    End Property

    ' ============================================================
    ' Anotar — mantiene el cache y dispara la escritura pesada en
    ' segundo plano.
    ' ============================================================
    Public Sub Anotar(terminal As String, equipo As String, version As String, ip As String)
        Dim terminalPos As String = terminal
        Dim equipoPos As String = equipo
        Dim versionPos As String = version
        Dim ipPos As String = ip

        terminalPos = Recortar(terminalPos, 64)
        versionPos = Recortar(versionPos, 20)
        ' A terminal or version that is blank after trimming is never recorded.
        If terminalPos = "" OrElse versionPos = "" Then Exit Sub
        equipoPos = Recortar(equipoPos, 80)
        ipPos = Recortar(ipPos, 64)

        Dim usuarioId As Integer = 0
        Dim usuarioPos As String = ""
        Dim ctx = Sesion.Actual
        ' Without a session nothing is recorded, since the row needs the session user.
        If ctx Is Nothing Then Exit Sub
        usuarioId = ctx.UsuarioActualID
        usuarioPos = Recortar(If(ctx.LoginActual, ""), 80)

        Dim esquemaPos As String = If(Conexion.EsquemaEfectivo, "")

        ' Si los datos de este POS no cambiaron recientemente, no se
        ' reescribe la fila en la base de datos ni se anota en la
        ' bitacora por cada acceso.
        Dim clave As String = esquemaPos & "|" & terminalPos
        ' The user ID is part of the compared data, so a different user at the same terminal
        ' forces a write inside the five-minute window, e.g. "3.760|CAJA1|7" vs "3.760|CAJA1|9".
        Dim dato As String = versionPos & "|" & equipoPos & "|" & CStr(usuarioId)
        Dim previo As (PosNativo As String, Cuando As DateTime) = Nothing
        If _ultimo.TryGetValue(clave, previo) AndAlso
           previo.PosNativo = dato AndAlso
           (DateTime.UtcNow - previo.Cuando) < RefrescoSinCambios Then Exit Sub
        ' The cache is updated before the write so that concurrent accesses skip it; if the write
        ' fails, the entry is removed and the next access retries.
        _ultimo(clave) = (dato, DateTime.UtcNow)

        ' The caller does not wait for the write, and its failures are visible only through
        ' UltimoError.
        Task.Run(Sub()
                     Try
                         Escribir(terminalPos, equipoPos, versionPos, usuarioId, usuarioPos, ipPos)
                         ' Success clears the message, so UltimoError shows the outcome of
                         ' whichever write finished last.
                         UltimoError = ""
                     Catch ex As Exception
                         Dim quitado As (PosNativo As String, Cuando As DateTime) = Nothing
                         _ultimo.TryRemove(clave, quitado)
                         UltimoError = DateTime.Now.ToString(FormatoPos.FormatoFechaHora) & " " & ex.Message
                     End Try
                 End Sub)
    End Sub

    ' Upsert en la base de datos + bitacora de alta y de cambio de version.
    Private Sub Escribir(terminal As String, equipo As String, version As String,
                         usuarioId As Integer, usuario As String, ip As String)
        Dim versionAnterior As String = Nothing
        Using cnx As NpgsqlConnection = Conexion.ObtenerConexion()
            cnx.Open()
            Using trans As NpgsqlTransaction = cnx.BeginTransaction()
                Dim huboCambio As Boolean
                Dim sql As String
                ' FOR UPDATE holds an existing row until commit, so the version read here cannot
                ' change before the UPDATE below.
                Using comando As New NpgsqlCommand("SELECT version FROM sis_terminales WHERE terminal = @t FOR UPDATE", cnx, trans)
                    comando.Parameters.AddWithValue("@t", terminal)
                    Dim valor = comando.ExecuteScalar()
                    If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then versionAnterior = CStr(valor)
                End Using

                ' A new terminal does not count as a version change.
                huboCambio = (versionAnterior IsNot Nothing AndAlso versionAnterior <> version)
                ' In PostgreSQL the right side of SET reads the pre-update row, so
                ' version_anterior receives the old version before version is overwritten.
                sql = If(versionAnterior Is Nothing,
                         "INSERT INTO sis_terminales (terminal, equipo, version, usuario_id, usuario, ip)
                     VALUES (@t, @e, @v, @u, @n, @ip)",
                         "UPDATE sis_terminales SET equipo = @e, usuario_id = @u, usuario = @n, ip = @ip, " &
                         "ultima_vez = now()" & If(huboCambio, ", version_anterior = version, version = @v, cambio_version_en = now()", "") &
                         " WHERE terminal = @t")
                Using comando As New NpgsqlCommand(sql, cnx, trans)
                    comando.Parameters.AddWithValue("@t", terminal)
                    comando.Parameters.AddWithValue("@e", equipo)
                    comando.Parameters.AddWithValue("@v", version)
                    ' A user ID of zero or below is stored as NULL.
                    comando.Parameters.AddWithValue("@u", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
                    comando.Parameters.AddWithValue("@n", usuario)
                    comando.Parameters.AddWithValue("@ip", ip)
                    comando.ExecuteNonQuery()
                End Using
                trans.Commit()

                ' These log entries are written only after the commit. If logging throws, the row
                ' stays saved and the retry finds the version unchanged, so it logs nothing again.
                If versionAnterior Is Nothing Then
                    Bitacora.RegistrarBitacora("TERMINAL_NUEVA", "terminal", terminal,
                                               "Primera vez con version: " & version & " en " & If(equipo = "", "(sin equipo)", equipo))
                ElseIf huboCambio Then
                    Bitacora.RegistrarBitacora("CLIENTE_ACTUALIZADO", "terminal", terminal,
                                               "De " & versionAnterior & " a " & version & " en " & If(equipo = "", "(sin equipo)", equipo))
                End If
            End Using
        End Using
    End Sub

    ' ============================================================
    ' Listar — TODAS las terminales con su version, equipo, ultimo
    ' usuario, IP y fechas.
    ' ============================================================
    Public Function Listar() As List(Of TerminalDTO)
        Dim lista As New List(Of TerminalDTO)
        Using cnx As NpgsqlConnection = Conexion.ObtenerConexion()
            cnx.Open()
            ' COALESCE turns NULLs into empty strings so GetString does not throw; the most
            ' recently seen terminals come first.
            Using comando As New NpgsqlCommand("SELECT terminal, COALESCE(equipo,''), version, COALESCE(version_anterior,''), cambio_version_en,
                        COALESCE(usuario,''), COALESCE(ip,''), primera_vez, ultima_vez
                   FROM sis_terminales ORDER BY ultima_vez DESC", cnx)
                Using lector = comando.ExecuteReader()
                    While lector.Read()
                        ' Estado is ATRASADA when 3.760 is newer than the terminal's version, MAS
                        ' NUEVA when the terminal's is newer, and AL DIA otherwise.
                        Dim t As TerminalDTO = New TerminalDTO() With {
                            .Terminal = lector.GetString(0),
                            .Equipo = lector.GetString(1),
                            .Version = lector.GetString(2),
                            .VersionAnterior = lector.GetString(3),
                            .CambioVersionEn = If(lector.IsDBNull(4), CType(Nothing, DateTime?), lector.GetDateTime(4)),
                            .Usuario = lector.GetString(5),
                            .Ip = lector.GetString(6),
                            .PrimeraVez = lector.GetDateTime(7),
                            .UltimaVez = lector.GetDateTime(8),
                            .VersionServidor = "3.760"}
                        ' Estado vs la version que el servidor deja
                        t.Estado = If(ActualizacionPos.EsMasNueva("3.760", t.Version), "ATRASADA", If(ActualizacionPos.EsMasNueva(t.Version, "3.760"), "MAS NUEVA", "AL DIA"))
                        lista.Add(t)
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Null becomes empty and spaces are trimmed before cutting, e.g. "  CAJA-01  " with largo 5
    ''' gives "CAJA-".
    ''' </summary>
    Private Function Recortar(s As String, largo As Integer) As String
        s = If(s, "").Trim()
        Return If(s.Length <= largo, s, s.Substring(0, largo))
    End Function

    Public Class TerminalDTO
        Public Property Terminal As String = ""
        Public Property Equipo As String = ""
        Public Property Version As String = ""
        Public Property VersionAnterior As String = ""
        Public Property CambioVersionEn As DateTime?
        Public Property Usuario As String = ""
        Public Property Ip As String = ""
        Public Property PrimeraVez As DateTime
        Public Property UltimaVez As DateTime
        ' Se calculan al listar, NO se guardan: version que este servidor
        ' dejo instalada, y como va (AL DIA / ATRASADA / MAS NUEVA).
        Public Property VersionServidor As String = ""
        Public Property Estado As String = ""
    End Class

    ' Respuesta del listado de terminales.
    Public Class RespuestaDTO
        Public Property VersionServidor As String = ""
        Public Property UltimoError As String = ""
        Public Property Terminales As New List(Of TerminalDTO)
    End Class

End Module

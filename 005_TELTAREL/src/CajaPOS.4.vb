' Lists and guards cash-register shifts (rows of ven_caja_sesiones): open shifts for the dashboard
' and for a single branch, the terminal a shift is tied to, moving a shift to the current
' terminal, and automatic closing and auditing. Reads open a short-lived connection from
' Conexion.ObtenerConexion, while writes open a transaction, read the session row through the same
' connection and transaction, check its state, update and commit. Bitacora entries are written
' only after those checks, and after the commit on the write paths. The current terminal comes
' from Sesion.TerminalActual, and an empty value disables the terminal guard and makes every shift
' count as this terminal's. ObtenerSesionesParaAutoCierre picks the due sessions,
' CerrarCajaAutomatica closes one, and AuditarCorteAutomatico later stores its physical count
' exactly once.
Imports Npgsql

Partial Public Module CajaPos

#Region "Equipo amarrado al turno de caja"


#End Region

#Region "Turno abierto (tablero)"

    ''' <summary>
    ''' Todas las cajas con su sesion abierta, para el tablero del "otro equipo".
    ''' Respeta la sucursal del cajero. El tablero cierra desde un equipo que
    ''' no es el que abrio: por eso lleva el efectivo esperado y las horas.
    ''' </summary>
    Public Function ObtenerTurnosAbiertos() As List(Of TurnoAbiertoDTO)
        Dim lista As New List(Of TurnoAbiertoDTO)
        ' Read once so every row of the listing is compared against the same terminal value.
        Dim miTerminal As String = Sesion.TerminalActual

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The m subquery nets each session's movements: INGRESO adds and any other naturaleza
            ' subtracts. For example, ingresses of 500 and an outflow of 120 give 380. This figure
            ' does not include the opening float, which comes separately in column 8. Sessions
            ' with no movements get 0 and 0 through COALESCE. Column 14 is the name of the
            ' lowest-id non-local sync site linked to the branch, or its code when the name is
            ' empty. It is NULL unless the local site is central. The
            ' Sesion.FragmentoFiltroSucursales text is appended to the WHERE and is given
            ' s.sucursal_id. Rows come oldest first.
            Using cmd As New NpgsqlCommand(
                "SELECT s.id, s.sucursal_id, COALESCE(su.nombre,''), s.caja_id, COALESCE(c.descripcion,''), " &
                "       s.usuario_apertura_id, COALESCE(u.nombre,''), s.fecha_apertura, s.fondo_inicial, " &
                "       COALESCE(s.maquina,''), COALESCE(s.terminal_id,''), COALESCE(c.equipo_turno,'LIBRE'), " &
                "       COALESCE(m.movs,0), COALESCE(m.efectivo,0), " &
                "       (SELECT COALESCE(NULLIF(st.nombre,''), st.codigo::text) FROM sync_sitio_sucursales ss " &
                "          JOIN sync_sitios st ON st.id = ss.sitio_id AND NOT st.es_local " &
                "         WHERE ss.sucursal_id = s.sucursal_id " &
                "           AND EXISTS (SELECT 1 FROM sync_sitios l WHERE l.es_local AND l.es_central) ORDER BY st.id LIMIT 1) " &
                "  FROM ven_caja_sesiones s " &
                "  LEFT JOIN cat_cajas c ON c.id = s.caja_id " &
                "  LEFT JOIN sis_sucursales su ON su.id = s.sucursal_id " &
                "  LEFT JOIN sis_usuarios u ON u.id = s.usuario_apertura_id " &
                "  LEFT JOIN (SELECT caja_sesion_id, COUNT(*) AS movs, " &
                "                    COALESCE(SUM(CASE WHEN naturaleza='INGRESO' THEN importe ELSE -importe END),0) AS efectivo " &
                "               FROM ven_caja_movimientos GROUP BY caja_sesion_id) m ON m.caja_sesion_id = s.id " &
                " WHERE s.estatus = 'ABIERTA' " & Sesion.FragmentoFiltroSucursales(New String() {"s.sucursal_id"}) &
                " ORDER BY s.fecha_apertura", cn)

                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        ' Kept in a variable because it fills both TerminalId and the EsEsteEquipo
                        ' test.
                        Dim terminal As String = dr.GetString(10)
                        Dim apertura As DateTime = dr.GetDateTime(7)
                        ' EsEsteEquipo is true when the shift has no terminal, when this terminal
                        ' is unidentified, or when both match. Horas compares the local clock with
                        ' the stored opening and rounds with Math.Round's default to-even rule, so
                        ' 3.25 hours shows as 3.2. ModoEquipo is trimmed and upper-cased so it
                        ' matches the mode constants, and a box without equipo_turno reads as
                        ' LIBRE.
                        lista.Add(New TurnoAbiertoDTO With {
                            .Id = dr.GetInt64(0),
                            .SucursalId = dr.GetInt32(1),
                            .SucursalNombre = dr.GetString(2),
                            .CajaId = If(dr.IsDBNull(3), CType(Nothing, Integer?), dr.GetInt32(3)),
                            .CajaDescripcion = dr.GetString(4),
                            .UsuarioAperturaId = dr.GetInt32(5),
                            .CajeroNombre = dr.GetString(6),
                            .FechaApertura = apertura,
                            .FondoInicial = dr.GetDecimal(8),
                            .Maquina = dr.GetString(9),
                            .TerminalId = terminal,
                            .ModoEquipo = dr.GetString(11).Trim().ToUpperInvariant(),
                            .EsEsteEquipo = (terminal = "" OrElse miTerminal = "" OrElse terminal = miTerminal),
                            .Movimientos = dr.GetInt32(12),
                            .EfectivoEsperado = dr.GetDecimal(13),
                            .Horas = Math.Round(CDec((DateTime.Now - apertura).TotalHours), 1),
                            .SitioRemoto = If(dr.IsDBNull(14), "", dr.GetString(14))})
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

#End Region

#Region "Reapertura"

    ''' <summary>
    ''' Sesiones abiertas (estatus ABIERTA) en la sucursal indicada, con su
    ''' fondo inicial completo.
    ''' </summary>
    Public Function ObtenerSesionesAbiertas(sucursalId As Integer) As List(Of CajaSesionDTO)
        Dim lista As New List(Of CajaSesionDTO)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT s.id, s.sucursal_id, s.caja_id, s.usuario_apertura_id, s.fecha_apertura, s.fondo_inicial, COALESCE(c.descripcion,'') " &
                "FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id=s.caja_id " &
                "WHERE s.sucursal_id=@s AND s.estatus='ABIERTA' " &
                "ORDER BY s.id", cn)
                ' Only the branch passed in is searched, with no dashboard branch filter, and rows
                ' are ordered by session id.
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New CajaSesionDTO With {
                            .Id = dr.GetInt64(0),
                            .SucursalId = dr.GetInt32(1),
                            .CajaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2)),
                            .UsuarioAperturaId = dr.GetInt32(3),
                            .FechaApertura = dr.GetDateTime(4),
                            .FondoInicial = dr.GetDecimal(5),
                            .CajaDescripcion = dr.GetString(6)})
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

#End Region

#Region "Reapertura"

    ''' <summary>
    ''' Any failure reading the machine name yields an empty string instead of an exception.
    ''' </summary>
    Friend Function ObtenerNombreMaquina() As String
        Try
            Return System.Environment.MachineName
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, and text longer than maximo is cut. For example, "ABCDEF"
    ''' with 4 gives "ABCD".
    ''' </summary>
    Private Function Recortar(texto As String, maximo As Integer) As String
        Dim t As String = If(texto, "")
        If t.Length <= maximo Then Return t
        Return t.Substring(0, maximo)
    End Function

    ''' <summary>
    ''' Datos del equipo de un turno de caja: terminal_id, maquina, modo de
    ''' equipo de la caja (equipo_turno), fecha_apertura, caja_id,
    ''' usuario_apertura_id y si la sesion sigue abierta.
    ''' </summary>
    Private Function DatosEquipoDelTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                         cajaSesionId As Long) _
                                         As (TerminalId As String, Maquina As String,
                                             ModoEquipo As String, Apertura As DateTime,
                                             CajaId As Integer?, UsuarioAperturaId As Integer,
                                             Abierta As Boolean)
        ' Runs on the caller's connection and optional transaction, so it sees that transaction's
        ' uncommitted changes. ObtenerEquipoDelTurno passes Nothing.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(s.terminal_id,''), COALESCE(s.maquina,''), " &
            "COALESCE(c.equipo_turno,'LIBRE'), s.fecha_apertura, s.caja_id, " &
            "s.usuario_apertura_id, s.estatus='ABIERTA' " &
            "FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id " &
            "WHERE s.id = @id", cn, tx)
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Using dr = cmd.ExecuteReader()
                ' A missing session is an error here, not an empty result, so every caller can
                ' rely on the tuple being filled.
                If Not dr.Read() Then
                    Throw New InvalidOperationException("Sesion de caja no encontrada: " & CStr(cajaSesionId))
                End If
                ' Tuple positions follow the SELECT columns. The mode is normalized the same way
                ' as in the dashboard listing, and Abierta is computed in SQL from estatus.
                Return (dr.GetString(0), dr.GetString(1),
                        dr.GetString(2).Trim().ToUpperInvariant(), dr.GetDateTime(3),
                        If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4)),
                        dr.GetInt32(5), dr.GetBoolean(6))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Bloquea operar una caja desde un equipo distinto al que la abrio,
    ''' salvo que la caja sea de modo LIBRE, que el turno no tenga equipo
    ''' o que la sesion la haya reabierto el usuario actual. El intento
    ''' queda en la bitacora.
    ''' </summary>
    Public Sub ExigirEquipoDelTurno(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long)
        Dim miTerminal As String = Sesion.TerminalActual
        ' An unidentified terminal can operate any shift. PasarTurnoAEsteEquipo instead refuses
        ' that case.
        If miTerminal = "" Then Return ' sin identificar el equipo, no se bloquea

        ' This check runs before the shift data is read, so a session reopened by the current user
        ' passes without the terminal comparison.
        If SesionReabiertaPor(cn, tx, cajaSesionId, Sesion.UsuarioActualID) Then Return

        Dim q = DatosEquipoDelTurno(cn, tx, cajaSesionId)
        ' Passes when the shift was never tied to a terminal, is tied to this one, or belongs to a
        ' LIBRE box. Every other case is logged and rejected.
        If q.TerminalId = "" OrElse q.TerminalId = miTerminal OrElse q.ModoEquipo = EquipoTurnoLibre Then
            Return
        End If

        ' The attempt is logged before the exception, so a rejected operation still leaves a trace
        ' naming the opening machine and the trying machine and IP.
        Bitacora.RegistrarBitacora("INTENTO_CAJA_OTRO_EQUIPO", "ven_caja_sesiones", cajaSesionId,
                                   "Turno abierto en " & q.Maquina & "; intento desde " &
                                   If(Sesion.EquipoActual = "", "(sin nombre)", Sesion.EquipoActual) &
                                   If(Sesion.IpActual = "", "", " (" & Sesion.IpActual & ")"))

        ' The message differs by mode. AUTORIZACION points to supervisor authorization, and any
        ' other non-LIBRE mode tells the user to close the shift on the original machine.
        Throw New InvalidOperationException(
            "Esta caja se abrio en el equipo " & q.Maquina & " (" & q.Apertura.ToString("dd/MM HH:mm") &
            ") y solo se opera desde ahi" &
            If(q.ModoEquipo = EquipoTurnoAutorizacion,
               ": para pasarla a este equipo hace falta la autorizacion de un supervisor (se pide al entrar al punto de venta).",
               ". Para usarla aqui, haz el corte en ese equipo."))
    End Sub

    ''' <summary>
    ''' El turno de caja y el equipo donde se opera, con su modo de equipo.
    ''' </summary>
    Public Function ObtenerEquipoDelTurno(cajaSesionId As Long) As EquipoTurnoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' No transaction is needed because this only reads. Nothing is passed as tx.
            Dim q = DatosEquipoDelTurno(cn, Nothing, cajaSesionId)
            Return New EquipoTurnoDTO With {
                .EsEsteEquipo = (q.TerminalId = "" OrElse Sesion.TerminalActual = "" OrElse q.TerminalId = Sesion.TerminalActual),
                .SinEquipo = (q.TerminalId = ""),
                .Equipo = q.Maquina,
                .Desde = q.Apertura.ToString(FormatoPos.FormatoFechaHora),
                .Modo = q.ModoEquipo}
        End Using
    End Function

    ''' <summary>
    ''' Pasa el turno de caja a este equipo. Solo lo hace el cajero dueño del
    ''' turno; en modo "AUTORIZACION" hace falta la autorizacion de un
    ''' supervisor y en "SOLO_EQUIPO" no hay pase. Devuelve el estado del
    ''' turno ya pasado.
    ''' </summary>
    Public Function PasarTurnoAEsteEquipo(cajaSesionId As Long, usuarioId As Integer, ficha As String) As EquipoTurnoDTO
        ' Without a terminal id the update would store an empty terminal_id, which every check
        ' treats as a shift with no terminal.
        If Sesion.TerminalActual = "" Then
            Throw New InvalidOperationException("Este equipo no se identifico: actualiza el punto de venta.")
        End If

        Dim equipoAnterior As String
        Dim autorizo As Integer? = Nothing
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' The state checks and the update run in one transaction, so a rejected pass
                ' changes nothing.
                Dim q = DatosEquipoDelTurno(cn, tx, cajaSesionId)
                If Not q.Abierta Then
                    Throw New InvalidOperationException("Ese turno de caja ya esta cerrado.")
                End If
                ' The comparison uses the usuarioId argument against the shift's opener, not the
                ' logged-in session user.
                If q.UsuarioAperturaId <> usuarioId Then
                    Throw New InvalidOperationException("Solo el cajero dueno del turno puede pasarlo a otro equipo.")
                End If

                equipoAnterior = q.Maquina
                ' The mode matters only when the shift is tied to a different terminal. A shift
                ' with no terminal, or one already here, is simply rewritten with this terminal's
                ' data.
                If q.TerminalId <> "" AndAlso q.TerminalId <> Sesion.TerminalActual Then
                    If q.ModoEquipo = EquipoTurnoSoloEquipo Then
                        Throw New InvalidOperationException(
                            "Esta caja solo se opera desde el equipo donde se abrio (" & q.Maquina & ")." &
                            " Para usarla aqui, haz el corte en ese equipo.")
                    ElseIf q.ModoEquipo = EquipoTurnoAutorizacion Then
                        ' The authorization runs inside the same transaction, so it is part of the
                        ' same commit or rollback as the move. The returned user id is kept only
                        ' for the log. Modes other than SOLO_EQUIPO and AUTORIZACION move without
                        ' any check.
                        autorizo = FichasAutorizacionPos.ConsumirOAutoautorizar(
                            cn, tx, ficha, usuarioId, "CAJA_OTRO_EQUIPO", q.CajaId, Nothing, Nothing)
                    End If
                End If

                Using cmd As New NpgsqlCommand(
                    "UPDATE ven_caja_sesiones SET terminal_id = @t, maquina = @m, " &
                    "ip_local = @ip WHERE id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId)
                    ' Values are cut to 64, 100 and 45 characters. An unnamed machine is stored as
                    ' "(sin nombre)", matching the text used in the log.
                    cmd.Parameters.AddWithValue("@t", Recortar(Sesion.TerminalActual, 64))
                    cmd.Parameters.AddWithValue("@m", Recortar(If(Sesion.EquipoActual = "", "(sin nombre)", Sesion.EquipoActual), 100))
                    cmd.Parameters.AddWithValue("@ip", Recortar(Sesion.IpActual, 45))
                    cmd.ExecuteNonQuery()
                End Using
                ' If anything throws before this line, disposing the transaction without a commit
                ' rolls the update back.
                tx.Commit()
            End Using
        End Using

        ' Logged only after the commit, with the previous machine or "(sin equipo)" when the shift
        ' had none.
        Bitacora.RegistrarBitacora("PASAR_CAJA_A_EQUIPO", "ven_caja_sesiones", cajaSesionId,
                                   "De " & If(equipoAnterior = "", "(sin equipo)", equipoAnterior) &
                                   " a " & Sesion.EquipoActual &
                                   If(autorizo.HasValue, " · autorizo el usuario " & autorizo.Value, ""))

        ' Re-reads on a fresh connection, so the caller gets the committed state, whose
        ' EsEsteEquipo is now true.
        Return ObtenerEquipoDelTurno(cajaSesionId)
    End Function

    ''' <summary>
    ''' Returns the first IPv4 address of this host in resolver order. It gives an empty string when
    ''' there is none or when the lookup fails.
    ''' </summary>
    Friend Function ObtenerIpLocal() As String
        Try
            For Each ip As System.Net.IPAddress In System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList
                If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    Return ip.ToString()
                End If
            Next
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Without ORDER BY, a user with several open sessions gets the branch of any one of them. It
    ''' returns Nothing, not an empty string, when there is none.
    ''' </summary>
    Private Function ObtenerSucursalSesionAbiertaUsuario(cn As NpgsqlConnection, tx As NpgsqlTransaction, usuarioId As Integer) As String
        Using cmd As New NpgsqlCommand("SELECT s.nombre FROM ven_caja_sesiones cs INNER JOIN sis_sucursales s ON s.id=cs.sucursal_id WHERE cs.usuario_apertura_id=@u AND cs.estatus='ABIERTA' LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim result As Object = cmd.ExecuteScalar()
            Return If(result Is Nothing OrElse IsDBNull(result), Nothing, result.ToString())
        End Using
    End Function

    Private Function CajaDeLaSesion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    cajaSesionId As Long) As Integer?
        Using cmd As New NpgsqlCommand("SELECT caja_id FROM ven_caja_sesiones WHERE id=@id", cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Dim result As Object = cmd.ExecuteScalar()
            ' A missing session and a session without a box both come back as Nothing, and callers
            ' cannot tell them apart.
            If result Is Nothing OrElse IsDBNull(result) Then Return Nothing
            Return Convert.ToInt32(result)
        End Using
    End Function

#End Region

#Region "Auto-apertura y auto-cierre"

    Private Function SucursalDeLaSesion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                        cajaSesionId As Long) As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@id", cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Dim result As Object = cmd.ExecuteScalar()
            ' 0 stands for both a missing session and a NULL sucursal_id.
            If result Is Nothing OrElse IsDBNull(result) Then Return 0
            Return Convert.ToInt32(result)
        End Using
    End Function

    ''' <summary>
    ''' Indica si la caja (activa) esta marcada para abrirse sola.
    ''' </summary>
    Public Function CajaEsDeAperturaAutomatica(cajaId As Integer) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(auto_apertura,false) FROM cat_cajas WHERE id=@id AND activo=true", cn)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Dim result As Object = cmd.ExecuteScalar()
                ' False when the box does not exist, is inactive, or has no auto_apertura value.
                Return result IsNot Nothing AndAlso Not IsDBNull(result) AndAlso Convert.ToBoolean(result)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Cajas abiertas cuya hora de auto-cierre ya paso (o, sin hora, cuyo dia
    ''' ya quedo atras).
    ''' </summary>
    Public Function ObtenerSesionesParaAutoCierre() As List(Of Long)
        Dim lista As New List(Of Long)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Times come from the database server clock. With hora_auto_cierre 22:00, a session
            ' opened at 09:00 is due once LOCALTIME reaches 22:00 that day. One opened at 22:30 is
            ' not due until 22:00 the next day, because before then LOCALTIME is below the hour.
            ' Without an hour, any session opened on an earlier date is due. The INNER JOIN leaves
            ' out sessions with no box.
            Using cmd As New NpgsqlCommand(
                "
SELECT ses.id
FROM ven_caja_sesiones ses
INNER JOIN cat_cajas c ON c.id = ses.caja_id
WHERE ses.estatus = 'ABIERTA'
  AND c.activo = true
  AND COALESCE(c.auto_cierre, false) = true
  AND (
        (c.hora_auto_cierre IS NOT NULL AND LOCALTIME >= c.hora_auto_cierre
             AND ses.fecha_apertura < (CURRENT_DATE + c.hora_auto_cierre))
     OR (c.hora_auto_cierre IS NULL AND ses.fecha_apertura::date < CURRENT_DATE)
      )", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(dr.GetInt64(0))
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Registra el conteo del efectivo de un corte que cerro el sistema
    ''' (auto-cierre): guarda lo contado y la diferencia contra el efectivo
    ''' esperado. Cada corte se audita una sola vez. Devuelve la diferencia.
    ''' </summary>
    Public Function AuditarCorteAutomatico(cajaSesionId As Long, usuarioId As Integer,
                                           efectivoContado As Decimal, observaciones As String) As Decimal
        ' Rejected before any connection is opened.
        If efectivoContado < 0D Then
            Throw New ArgumentException("El efectivo contado no puede ser negativo.")
        End If

        Dim auditoria As Decimal = 0D
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim estatus As String
                    Dim esAuto As Boolean, auditado As Boolean
                    Dim esperado As Decimal
                    ' FOR UPDATE locks the row until commit or rollback. A second audit of the
                    ' same corte waits, then sees fecha_auditoria already set and fails the
                    ' auditado check.
                    Using cmd As New NpgsqlCommand(
                        "SELECT estatus, COALESCE(cierre_automatico,false), (fecha_auditoria IS NOT NULL), COALESCE(efectivo_esperado,0)
                         FROM ven_caja_sesiones WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not dr.Read() Then
                                Throw New InvalidOperationException("Ese corte no existe.")
                            End If
                            estatus = dr.GetString(0)
                            esAuto = dr.GetBoolean(1)
                            auditado = dr.GetBoolean(2)
                            esperado = dr.GetDecimal(3)
                        End Using
                    End Using

                    ' The checks run in a fixed order: it must be closed, then closed by the
                    ' system, then not yet audited. Each gives its own message.
                    If estatus <> "CERRADA" Then
                        Throw New InvalidOperationException(
                            "Ese turno todavia esta abierto. Lo que se cuenta en un turno en curso es un arqueo.")
                    End If
                    If Not esAuto Then
                        Throw New InvalidOperationException(
                            "Ese corte lo cerro una persona, y al cerrarlo ya conto el efectivo. " &
                            "Solo se auditan los cortes que cerro el sistema solo.")
                    End If
                    If auditado Then
                        Throw New InvalidOperationException("Ese corte ya se conto. Un conteo no se repite.")
                    End If

                    ' A negative result means cash is short and a positive one means a surplus.
                    ' For example, contado 950 against esperado 1000 stores -50.
                    auditoria = efectivoContado - esperado
                    Using cmdU As New NpgsqlCommand(
                        "UPDATE ven_caja_sesiones SET efectivo_auditado=@cont, diferencia_auditada=@dif,
                         auditado_por_usuario_id=@usr, fecha_auditoria=NOW(), observaciones_auditoria=@obs
                         WHERE id=@id", cn)
                        cmdU.Transaction = tx
                        cmdU.Parameters.AddWithValue("@cont", efectivoContado)
                        cmdU.Parameters.AddWithValue("@dif", auditoria)
                        cmdU.Parameters.AddWithValue("@usr", usuarioId)
                        ' Blank or whitespace-only observations are stored as NULL instead of an
                        ' empty text.
                        cmdU.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones),
                                                                CObj(DBNull.Value), observaciones))
                        cmdU.Parameters.AddWithValue("@id", cajaSesionId)
                        cmdU.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                    ' The entry is written after the commit, so it only records audits that were
                    ' saved.
                    Bitacora.RegistrarBitacora("AUDITAR_CORTE_KIOSCO", "ven_caja_sesiones", cajaSesionId,
                        "Contado " & efectivoContado.ToString("N2") & ", esperado " & esperado.ToString("N2") &
                        ", diferencia " & auditoria.ToString("N2"))
                Catch
                    ' Rolls back any partial update and rethrows the original exception to the
                    ' caller.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        Return auditoria
    End Function

    ''' <summary>
    ''' Cierra una caja por auto-cierre, sin efectivo contado, a nombre del
    ''' cajero que la abrio.
    ''' </summary>
    Public Function CerrarCajaAutomatica(cajaSesionId As Long) As Long
        ' The close is recorded under the user who opened the session, not the logged-in user.
        Dim cajeroId As Integer = ObtenerUsuarioAperturaSesion(cajaSesionId)
        ' Counted cash goes in as zero with the fixed note that nobody counted it. Whatever
        ' CerrarCaja returns is passed straight back.
        Return CerrarCaja(cajaSesionId, cajeroId, 0D, "Cierre automatico de kiosco: nadie conto el efectivo.", Nothing, Nothing, Nothing, True, False, Nothing, Nothing)
    End Function

#End Region

End Module

Imports System.Data.Common
Imports System.Security.Cryptography
Imports System.Threading
Imports Npgsql

''' <summary>
''' Flujo de autorizacion por solicitud remota desde el POS: cualquier cajero puede pedir
''' autorizacion de una operacion restringida y un supervisor/gerente la resuelve, sin
''' bloquear al cajero. Localmente siempre nace PENDIENTE; al aprobarla se genera una
''' clave de un solo uso que el cajero consume para completar la operacion.
''' </summary>
Public Module SolicitudesAutorizacionPos

    Private Const MinutosVigencia As Integer = 30

    ''' <summary>Crea una solicitud PENDIENTE y devuelve su id.</summary>
    Public Function CrearSolicitud(usuarioSolicitoId As Integer, sucursalId As Integer, tipoOperacionCodigo As String,
                                   motivo As String, Optional entidad As String = Nothing, Optional entidadId As String = Nothing,
                                   Optional valorOriginal As String = Nothing, Optional valorNuevo As String = Nothing,
                                   Optional detalle As String = Nothing) As Long
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' Si las solicitudes de esta sucursal van al central, se crea ya con su uid y
            ' se sube de inmediato.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_solicitudes_autorizacion
(usuario_solicito_id, sucursal_id, tipo_operacion_codigo, motivo, entidad, entidad_id, valor_original, valor_nuevo, detalle, uid, usuario_solicito_nombre)
VALUES (@us,@suc,@tipo,@m,@e,@eid,@vo,@vn,@d,@uid,(SELECT nombre FROM sis_usuarios WHERE id=@us))", conn)
                Dim porCentral As Boolean = CandadosPos.SolicitudesAlCentralDe(sucursalId, usuarioSolicitoId)
                cmd.Parameters.AddWithValue("@uid", If(porCentral, CObj(Guid.NewGuid().ToString("N")), DBNull.Value))
                cmd.Parameters.AddWithValue("@us", usuarioSolicitoId)
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                cmd.Parameters.AddWithValue("@tipo", tipoOperacionCodigo)
                cmd.Parameters.AddWithValue("@m", motivo)
                cmd.Parameters.AddWithValue("@e", If(Not String.IsNullOrEmpty(entidad), CObj(entidad), DBNull.Value))
                cmd.Parameters.AddWithValue("@eid", If(Not String.IsNullOrEmpty(entidadId), CObj(entidadId), DBNull.Value))
                cmd.Parameters.AddWithValue("@vo", If(Not String.IsNullOrEmpty(valorOriginal), CObj(valorOriginal), DBNull.Value))
                cmd.Parameters.AddWithValue("@vn", If(Not String.IsNullOrEmpty(valorNuevo), CObj(valorNuevo), DBNull.Value))
                cmd.Parameters.AddWithValue("@d", If(Not String.IsNullOrEmpty(detalle), CObj(detalle), DBNull.Value))
                cmd.ExecuteNonQuery()
                Dim nuevoId As Long = CompatibilidadPg.LastInsertedId(cmd)
                ' ---- Liveness: despierta a los que esperan (autorizador de esa sucursal y/o solicitante en espera).
                AvisarCambio()
                If porCentral Then
                    ' Sube la solicitud al central sin esperar al barrido.
                    Task.Run(Sub() SincronizacionAgente.SubirSolicitudesAhora())
                End If
                Return nuevoId
            End Using
        End Using
    End Function

    Public Function ObtenerEstadoSolicitud(id As Long) As SolicitudEstadoDTO
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("SELECT s.id, s.estado, s.tipo_operacion_codigo, s.motivo, s.fecha_solicitud, s.fecha_resolucion, ua.nombre, s.usuario_resolvio_id,
       (s.estado='PENDIENTE' AND s.fecha_solicitud <= NOW() - (INTERVAL '1 minute' * " & MinutosVigencia & ")) vencida
FROM sis_solicitudes_autorizacion s
LEFT JOIN sis_usuarios ua ON ua.id = s.usuario_resolvio_id
WHERE s.id=@id", conn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    If Not rd.Read Then Return Nothing
                    Dim estado As String = rd.GetString(1)
                    If estado = "PENDIENTE" AndAlso Convert.ToBoolean(rd.GetValue(8)) Then estado = "EXPIRADA"
                    Return New SolicitudEstadoDTO() With {
                        .Id = rd.GetInt64(0), .Estado = estado, .TipoOperacionCodigo = rd.GetString(2),
                        .Motivo = rd.GetString(3), .FechaSolicitud = rd.GetDateTime(4),
                        .FechaResolucion = If(rd.IsDBNull(5), CType(Nothing, DateTime?), rd.GetDateTime(5)),
                        .UsuarioAutorizoId = If(rd.IsDBNull(7), CType(Nothing, Integer?), rd.GetInt32(7)),
                        .UsuarioAutorizoNombre = If(rd.IsDBNull(6), Nothing, rd.GetString(6))}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Solicitudes pendientes y no vencidas que el usuario puede resolver: todas
    ''' si es gerente/socio (autorizaGerencial); si no, solo las de sus sucursales.</summary>
    Public Function ObtenerSolicitudesPendientesVisibles(usuarioId As Integer) As List(Of SolicitudPendienteDTO)
        Dim lista As New List(Of SolicitudPendienteDTO)
        If Not Sesion.TienePermiso("autorizaSupervisor") Then Return lista
        Dim esGerente As Boolean = Sesion.TienePermiso("autorizaGerencial")
        Dim sqlBase As String = "SELECT s.id, COALESCE(s.usuario_solicito_nombre, us.nombre, '?'), suc.nombre, s.tipo_operacion_codigo, t.descripcion, s.motivo, s.fecha_solicitud
FROM sis_solicitudes_autorizacion s
LEFT JOIN sis_usuarios us ON us.id = s.usuario_solicito_id
INNER JOIN sis_sucursales suc ON suc.id = s.sucursal_id
LEFT JOIN sis_tipos_operacion_autorizacion t ON t.codigo = s.tipo_operacion_codigo
WHERE s.estado='PENDIENTE' AND s.fecha_solicitud > NOW() - (INTERVAL '1 minute' * " & MinutosVigencia & ")"
        Dim cond As String =
            " AND EXISTS (SELECT 1 FROM sis_usuario_sucursales eu WHERE eu.usuario_id=@u AND eu.sucursal_id=s.sucursal_id)"
        Dim sql As String = sqlBase & If(esGerente, "", cond) & " ORDER BY s.fecha_solicitud"
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand(sql, conn)
                If Not esGerente Then cmd.Parameters.AddWithValue("@u", usuarioId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    While rd.Read
                        lista.Add(New SolicitudPendienteDTO() With {
                            .Id = rd.GetInt64(0), .UsuarioSolicitoNombre = rd.GetString(1),
                            .SucursalNombre = rd.GetString(2), .TipoOperacionCodigo = rd.GetString(3),
                            .TipoOperacionDescripcion = If(rd.IsDBNull(4), rd.GetString(3), rd.GetString(4)),
                            .Motivo = rd.GetString(5), .FechaSolicitud = rd.GetDateTime(6)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Aprueba una solicitud pendiente: genera UNA clave de un solo uso y la
    ''' devuelve al que resuelve (referencia al solicitante, p.ej. por telefono). El
    ''' supervisor debe poder resolver (su sucursal; supervisor de caja o gerente/socio).</summary>
    Public Function AprobarSolicitud(id As Long, usuarioResolvioId As Integer) As String
        Dim cab As SolicitudParaResolverDTO = ObtenerSolicitudParaResolver(id)
        If cab Is Nothing Then Throw New InvalidOperationException("La solicitud no existe o ya no esta pendiente.")
        If Not PuedeResolver(usuarioResolvioId, cab.SucursalId, cab.NivelMinimo) Then
            Throw New InvalidOperationException("No tienes autorizacion para resolver esta solicitud.")
        End If
        Dim clave As String = Net48Compat.GetInt32(0, 10000).ToString("0000")
        Dim filas As Integer
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            ' ConsumirSolicitudPorClave matches the key alone, so a key still held by another
            ' approved, unused request of this base is drawn again. Copies from other sites are
            ' consumed there and stay APROBADA here, so they do not hold a key.
            Using cmdC As New NpgsqlCommand("SELECT EXISTS(SELECT 1 FROM sis_solicitudes_autorizacion WHERE clave=@c::citext AND estado='APROBADA' AND sitio_origen_id IS NULL)", conn)
                cmdC.Parameters.AddWithValue("@c", clave)
                While Convert.ToBoolean(cmdC.ExecuteScalar())
                    clave = Net48Compat.GetInt32(0, 10000).ToString("0000")
                    cmdC.Parameters("@c").Value = clave
                End While
            End Using
            ' Resuelve solo si sigue pendiente y vigente: atomico contra doble resolucion.
            Using cmd As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion SET estado='APROBADA', clave=@c::citext, usuario_resolvio_id=@ur, fecha_resolucion=NOW(), subida_en = NULL
WHERE id=@id AND estado='PENDIENTE' AND fecha_solicitud > NOW() - (INTERVAL '1 minute' * " & MinutosVigencia & ")", conn)
                cmd.Parameters.AddWithValue("@c", clave)
                cmd.Parameters.AddWithValue("@ur", usuarioResolvioId)
                cmd.Parameters.AddWithValue("@id", id)
                filas = cmd.ExecuteNonQuery()
            End Using
        End Using
        If filas = 0 Then Throw New InvalidOperationException("Esta solicitud ya fue resuelta o vencio.")
        ' ---- Liveness: el autorizador puede estar mirando la pantalla y el solicitante esperando el aviso.
        AvisarCambio()
        DespuesDeResolver(id)
        ' Puente con el reporte general de autorizaciones: una aprobacion remota queda
        ' tambien en el reporte, con el motivo del cajero.
        AutorizacionesReportePos.RegistrarAutorizacion(Nothing, cab.TipoOperacionCodigo, cab.Motivo,
            cab.UsuarioSolicitoId, usuarioResolvioId, Sesion.NombreUsuarioActual,
            cab.Entidad, cab.EntidadId, cab.ValorOriginal, cab.ValorNuevo, "Solicitud remota #" & id)
        Return clave
    End Function

    ''' <summary>Rechaza una solicitud pendiente con un motivo breve (opcional). El que
    ''' resuelve debe poder (su sucursal; supervisor de caja o gerente/socio).</summary>
    Public Sub RechazarSolicitud(id As Long, usuarioResolvioId As Integer, motivoRechazo As String)
        Dim cab As SolicitudParaResolverDTO = ObtenerSolicitudParaResolver(id)
        If cab Is Nothing Then Throw New InvalidOperationException("La solicitud no existe o ya no esta pendiente.")
        If Not PuedeResolver(usuarioResolvioId, cab.SucursalId, cab.NivelMinimo) Then
            Throw New InvalidOperationException("No tienes autorizacion para resolver esta solicitud.")
        End If
        Dim filas As Integer
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion SET estado='RECHAZADA', usuario_resolvio_id=@ur, fecha_resolucion=NOW(), detalle=@mot, subida_en = NULL
WHERE id=@id AND estado='PENDIENTE' AND fecha_solicitud > NOW() - (INTERVAL '1 minute' * " & MinutosVigencia & ")", conn)
                cmd.Parameters.AddWithValue("@ur", usuarioResolvioId)
                cmd.Parameters.AddWithValue("@mot", If(Not String.IsNullOrEmpty(motivoRechazo), CObj(motivoRechazo), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", id)
                filas = cmd.ExecuteNonQuery()
            End Using
        End Using
        If filas = 0 Then Throw New InvalidOperationException("Esta solicitud ya fue resuelta o vencio.")
        ' ---- Liveness: el solicitante esperando debe enterarse del rechazo.
        AvisarCambio()
        DespuesDeResolver(id)
    End Sub

    ''' <summary>Trabajo automatico tras resolver una solicitud: empuja la resolucion al
    ''' central y lanza la subida de solicitudes. Los errores se ignoran; el barrido
    ''' horario es la red si no hay internet.</summary>
    Private Sub DespuesDeResolver(id As Long)
        Try
            SolicitudesAlCentralPos.EmpujarResolucion(id)
            Task.Run(Sub() SincronizacionAgente.SubirSolicitudesAhora())
        Catch
        End Try
    End Sub

    ''' <summary>Consume una clave APROBADA y emite la ficha de respaldo (tabla Autorizaciones
    ''' del Core, para el reporte general) ligada al solicitante y operacion pedida.</summary>
    Public Function ConsumirSolicitud(id As Long) As ConsumoSolicitudDTO
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Dim usuarioSolicito As Integer, usuarioResolvio As Integer, tipoOp As String, entidad As String = Nothing, entidadId As String = Nothing
            Using cmd As New NpgsqlCommand("SELECT usuario_solicito_id, COALESCE(usuario_resolvio_id,0), tipo_operacion_codigo, entidad, entidad_id
FROM sis_solicitudes_autorizacion WHERE id=@id", conn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    If Not rd.Read Then Return New ConsumoSolicitudDTO() With {.Valor = False}
                    usuarioSolicito = rd.GetInt32(0)
                    usuarioResolvio = rd.GetInt32(1)
                    tipoOp = rd.GetString(2)
                    entidad = If(rd.IsDBNull(3), Nothing, rd.GetString(3))
                    entidadId = If(rd.IsDBNull(4), Nothing, rd.GetString(4))
                End Using
            End Using
            Using cmd As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion SET estado='USADA' WHERE id=@id AND estado='APROBADA'", conn)
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() = 0 Then Return New ConsumoSolicitudDTO() With {.Valor = False}
            End Using
            Return New ConsumoSolicitudDTO() With {.Valor = True, .Ficha = FichasAutorizacionPos.Emitir(usuarioSolicito, usuarioResolvio, "SOLICITUD", tipoOp, entidad, entidadId)}
        End Using
    End Function

    ''' <summary>Consume una clave APROBADA dado el codigo (uso sin solicitud explicita).
    ''' Devuelve el supervisor que la autorizo con su ficha, o Nothing si no es valida.</summary>
    Public Function ConsumirSolicitudPorClave(clave As String) As SupervisorAutorizadoDTO
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Dim idSol As Long? = Nothing
            Using cmd As New NpgsqlCommand("SELECT s.id, s.usuario_resolvio_id, ua.nombre, s.usuario_solicito_id, s.tipo_operacion_codigo, s.entidad, s.entidad_id
FROM sis_solicitudes_autorizacion s
INNER JOIN sis_usuarios ua ON ua.id = s.usuario_resolvio_id
WHERE s.clave=@c::citext AND s.estado='APROBADA'", conn)
                cmd.Parameters.AddWithValue("@c", clave)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    If Not rd.Read Then Return Nothing
                    idSol = rd.GetInt64(0)
                    Dim sup As New SupervisorAutorizadoDTO() With {.UsuarioId = rd.GetInt32(1), .UsuarioNombre = rd.GetString(2)}
                    Dim usuarioSolicito As Integer = rd.GetInt32(3)
                    Dim tipoOp As String = rd.GetString(4)
                    Dim entidad As String = If(rd.IsDBNull(5), Nothing, rd.GetString(5))
                    Dim entidadId As String = If(rd.IsDBNull(6), Nothing, rd.GetString(6))
                    rd.Close()
                    Using cmdU As New NpgsqlCommand("UPDATE sis_solicitudes_autorizacion SET estado='USADA' WHERE id=@id AND estado='APROBADA'", conn)
                        cmdU.Parameters.AddWithValue("@id", idSol.Value)
                        If cmdU.ExecuteNonQuery() = 0 Then Return Nothing
                    End Using
                    sup.Ficha = FichasAutorizacionPos.Emitir(usuarioSolicito, sup.UsuarioId, "SOLICITUD", tipoOp, entidad, entidadId)
                    Return sup
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Datos de resolucion mas la sucursal/operacion de una solicitud pendiente
    ''' no vencida; Nothing si ya no es resolvible. Incluye motivo y datos de bitacora que
    ''' AprobarSolicitud vuelca al reporte general de autorizaciones.</summary>
    Private Class SolicitudParaResolverDTO
        Public Property SucursalId As Integer
        Public Property TipoOperacionCodigo As String
        Public Property NivelMinimo As String
        Public Property Motivo As String
        Public Property UsuarioSolicitoId As Integer
        Public Property Entidad As String
        Public Property EntidadId As String
        Public Property ValorOriginal As String
        Public Property ValorNuevo As String
    End Class

    Private Function ObtenerSolicitudParaResolver(id As Long) As SolicitudParaResolverDTO
        Using conn As NpgsqlConnection = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("SELECT s.sucursal_id, s.tipo_operacion_codigo, COALESCE(t.nivel_minimo,'GERENTE'), s.motivo, s.usuario_solicito_id, s.entidad, s.entidad_id, s.valor_original, s.valor_nuevo
FROM sis_solicitudes_autorizacion s
LEFT JOIN sis_tipos_operacion_autorizacion t ON t.codigo = s.tipo_operacion_codigo
WHERE s.id=@id AND s.estado='PENDIENTE' AND s.fecha_solicitud > NOW() - (INTERVAL '1 minute' * " & MinutosVigencia & ")", conn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    If Not rd.Read Then Return Nothing
                    Return New SolicitudParaResolverDTO() With {
                        .SucursalId = rd.GetInt32(0), .TipoOperacionCodigo = rd.GetString(1),
                        .NivelMinimo = rd.GetString(2), .Motivo = rd.GetString(3),
                        .UsuarioSolicitoId = rd.GetInt32(4),
                        .Entidad = If(rd.IsDBNull(5), Nothing, rd.GetString(5)),
                        .EntidadId = If(rd.IsDBNull(6), Nothing, rd.GetString(6)),
                        .ValorOriginal = If(rd.IsDBNull(7), Nothing, rd.GetString(7)),
                        .ValorNuevo = If(rd.IsDBNull(8), Nothing, rd.GetString(8))}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Quien puede resolver: requiere el permiso autorizaSupervisor; con
    ''' autorizaGerencial (gerente/socio) siempre, si no solo el supervisor de caja de
    ''' esa sucursal y si la operacion no pide nivel GERENTE. El que solicita no se
    ''' bloquea: sigue trabajando en el POS.</summary>
    Private Function PuedeResolver(usuarioId As Integer, sucursalId As Integer, nivelMinimo As String) As Boolean
        If Not Sesion.TienePermiso("autorizaSupervisor") Then Return False
        If Sesion.TienePermiso("autorizaGerencial") Then Return True
        If nivelMinimo = "GERENTE" Then Return False
        Return CajaPos.EsSupervisorCaja(usuarioId, sucursalId)
    End Function

    ' ----- Liveness: pulso de cambios para quienes esperan una solicitud o su resolucion.
    Private senalCambio As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
    Private generacionCambios As Long = 1

    ''' <summary>Mueve el pulso: avanza la generacion y despierta a los que esperan.
    ''' TrySetResult sin throw: varios origenes pueden llamarlo a la par.</summary>
    Public Sub AvisarCambio()
        Interlocked.Increment(generacionCambios)
        Interlocked.Exchange(senalCambio, New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)).TrySetResult(True)
    End Sub

    ''' <summary>El generador del pulso (lectura barata y atomica). Quien espera captura
    ''' aqui su valor y lo pasa a EsperarCambio, sin perder un cambio ocurrido entre
    ''' capturar y esperar.</summary>
    Public ReadOnly Property Generacion As Long
        Get
            Return Interlocked.Read(generacionCambios)
        End Get
    End Property

    ''' <summary>Espera hasta un cambio, el vencimiento o la cancelacion; devuelve el
    ''' generador vigente.</summary>
    Public Async Function EsperarCambio(desde As Long, milisegundos As Integer, ct As System.Threading.CancellationToken) As Task(Of Long)
        Dim señal As Task(Of Boolean) = senalCambio.Task
        If Generacion <> desde Then Return Generacion
        Try
            Await Task.WhenAny(señal, Task.Delay(milisegundos, ct))
        Catch ex As OperationCanceledException
        End Try
        Return Generacion
    End Function

End Module

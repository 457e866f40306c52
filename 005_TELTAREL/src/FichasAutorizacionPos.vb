Imports Npgsql

''' <summary>
''' Fichas de Autorizacion de Supervisor del POS.
''' Un supervisor mete su clave y emite la ficha amarrada al solicitante y a la operacion.
''' El POS registra la autorizacion PEGADA al evento: sis_fichas_autorizacion (estado;
''' la ficha vive 10 minutos y se quema al consumirse) y sis_autorizaciones (historia para el
''' Presidente: quien la pidio, quien la autorizo y cuando). Toda la logica vive
''' aqui; el cliente solo pide y presenta la ficha.
''' </summary>
Public Module FichasAutorizacionPos

    ''' <summary>
    ''' Minutes a ficha stays usable. Consumir concatenates this into the SQL interval.
    ''' </summary>
    Public Const MinutosVigencia As Integer = 10

    ' Vocabulario estandar del campo "operacion", unico para el cliente y el tablero.
    Public Const OperacionAperturaCaja As String = "APERTURA_CAJA"
    Public Const OperacionCierreCajaAjena As String = "CIERRE_CAJA_AJENA"
    Public Const OperacionCierreCaja As String = "CIERRE_CAJA"
    Public Const OperacionMovimientoCaja As String = "MOVIMIENTO_CAJA"
    Public Const OperacionCajaOtroEquipo As String = "CAJA_OTRO_EQUIPO"
    Public Const OperacionDiferenciaCaja As String = "DIFERENCIA_CAJA_EXCEDE_LIMITE"
    Public Const OperacionArqueoCaja As String = "ARQUEO_CAJA"
    Public Const OperacionArqueoTesoreria As String = "ARQUEO_TESORERIA"
    Public Const OperacionAjusteArqueo As String = "AJUSTE_ARQUEO_TESORERIA"
    Public Const OperacionCreditoFueraLimite As String = "CREDITO_FUERA_LIMITE"
    Public Const OperacionClienteReactivar As String = "CLIENTE_REACTIVAR"

    ' Permisos que sustituyen el paso del supervisor.
    Public Const PermisoAbrirTurnoSinClave As String = "posAbrirTurnoSinClave"
    Public Const PermisoCerrarTurnoSinClave As String = "posCerrarTurnoSinClave"
    Public Const DetalleSinClavePorPermiso As String = "El usuario tiene el permiso de operar su turno sin clave de supervisor: la operacion salio sin autorizacion."

    ' Mismo patron para corregir precios/costos (invCostoSinClave).
    Public Const PermisoCreditoSinClave As String = "posCreditoSinClave"
    Public Const PermisoCostoSinClave As String = "invCostoSinClave"
    Public Const DetallePermisoSinClave As String = "El usuario tiene el permiso de corregir costos sin clave de supervisor: la operacion salio sin autorizacion."

    ''' <summary>
    ''' Emite una ficha (el supervisor ya se autentico): queda en
    ''' VIGENTE, amarrada al solicitante, durante los siguientes minutos.
    ''' Retorna la clave de la ficha (string), o Nothing si falta un dato para amarrarla.
    ''' </summary>
    Public Function Emitir(usuarioSolicitoId As Integer, usuarioAutorizoId As Integer, via As String,
                           operacion As String, Optional entidad As String = Nothing,
                           Optional entidadId As String = Nothing) As String
        ' No ficha is issued unless both users and the operation are set, so every ficha is tied
        ' to a requester, an approver and an operation.
        If usuarioSolicitoId <= 0 OrElse usuarioAutorizoId <= 0 OrElse String.IsNullOrWhiteSpace(operacion) Then
            Return Nothing
        End If
        ' Random 32-character hex key without hyphens; Consumir matches it exactly after Trim.
        Dim ficha As String = Guid.NewGuid().ToString("N")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO sis_fichas_autorizacion" & vbCrLf &
                "(ficha, usuario_solicito_id, usuario_autorizo_id, via, operacion, entidad, entidad_id)" & vbCrLf &
                "VALUES (@f,@us,@ua,@via,@op,@e,@eid)", cn)
                cmd.Parameters.AddWithValue("@f", ficha)
                cmd.Parameters.AddWithValue("@us", usuarioSolicitoId)
                cmd.Parameters.AddWithValue("@ua", usuarioAutorizoId)
                cmd.Parameters.AddWithValue("@via", via)
                ' Operation is stored trimmed, but Consumir compares @op as given. Callers must
                ' pass the same text with no surrounding spaces or the ficha never matches.
                cmd.Parameters.AddWithValue("@op", operacion.Trim())
                ' Empty entity is stored as NULL. Consumir compares COALESCE(entidad,'') against
                ' '', so Nothing, empty and NULL are the same on both sides.
                cmd.Parameters.AddWithValue("@e", If(String.IsNullOrEmpty(entidad), DirectCast(DBNull.Value, Object), entidad))
                cmd.Parameters.AddWithValue("@eid", If(String.IsNullOrEmpty(entidadId), DirectCast(DBNull.Value, Object), entidadId))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return ficha
    End Function

    ' ----- Modo kiosco -----

    ''' <summary>True si la caja del candado es kiosco AUTOGESTIONADO: corta su turno
    ''' sola, el cierre saca el turno SIN pedir clave y sin encargado (el turno siempre
    ''' queda trazado a su operador). El flag vive en cat_cajas.modo_kiosco.</summary>
    Public Function EsCajaEnModoKiosco(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaId As Integer?) As Boolean
        ' A missing or non-positive till id never counts as kiosk and sends no query.
        If Not cajaId.HasValue OrElse cajaId.Value <= 0 Then Return False
        Try
            ' An inactive or unknown till returns no row, which is read as not kiosk.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(modo_kiosco,false) FROM cat_cajas WHERE id=@id AND activo=true", cn)
                If tx IsNot Nothing Then cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", cajaId.Value)
                Dim r = cmd.ExecuteScalar()
                Return r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso Convert.ToBoolean(r)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Id de la caja kiosco con turno ABIERTO que opero este usuario,
    ''' o Nothing. Sirve para autoautorizar lo que el mismo usuario
    ''' opera en su propio kiosco.</summary>
    Public Function CajaKioscoAbiertaDeUsuario(cn As NpgsqlConnection, tx As NpgsqlTransaction, usuarioId As Integer) As Integer?
        If usuarioId <= 0 Then Return Nothing
        Try
            Using cmd As New NpgsqlCommand("SELECT s.caja_id FROM ven_caja_sesiones s " &
                "INNER JOIN cat_cajas c ON c.id=s.caja_id AND c.activo=true AND COALESCE(c.modo_kiosco,false)=true " &
                "WHERE s.estatus='ABIERTA' AND s.usuario_apertura_id=@u ORDER BY s.id DESC LIMIT 1", cn)
                If tx IsNot Nothing Then cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Dim encontrado = cmd.ExecuteScalar()
                If encontrado Is Nothing OrElse IsDBNull(encontrado) Then Return Nothing
                Return Convert.ToInt32(encontrado)
            End Using
        Catch
            ' Any error means no kiosk, so no self-authorization comes from this path.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Saca un permiso en operaciones con caja: consume la ficha del supervisor (candado
    ''' normal) o la AUTOAUTORIZA cuando el usuario con el permiso no trae ficha
    ''' (asi queda registrado el movimiento realizado). Retorna el id del
    ''' usuario autorizador (o del solicitante en autoautorizado).
    ''' </summary>
    Public Function ConsumirOPermiso(cn As NpgsqlConnection, tx As NpgsqlTransaction, ficha As String, usuarioSolicitoId As Integer,
                                     operacion As String, permiso As String,
                                     entidad As String, entidadId As String) As Integer
        ' Self-authorization happens only when no ficha is presented. A presented ficha always
        ' goes through consumption, so a bad one still throws even for a user with the permission.
        ' The permission is checked on the current session, not on usuarioSolicitoId.
        If String.IsNullOrWhiteSpace(ficha) AndAlso Sesion.TienePermiso(permiso) Then
            RegistrarAutoautorizado(cn, tx, usuarioSolicitoId, operacion, entidad, entidadId, Nothing, DetallePermisoSinClave)
            Return usuarioSolicitoId
        End If
        Return ConsumirOFallar(cn, tx, ficha, usuarioSolicitoId, operacion, entidad, entidadId)
    End Function

    ''' <summary>
    ''' Registra una autorizacion hecha por el propio operador (autoautorizado):
    ''' la caja kiosco o el usuario con permiso. Vive en sis_autorizaciones
    ''' marcada como autoautorizado.
    ''' </summary>
    Public Sub RegistrarAutoautorizado(cn As NpgsqlConnection, tx As NpgsqlTransaction, usuarioOperoId As Integer,
                                       operacion As String, entidad As String, entidadId As String,
                                       cajaId As Integer?, Optional detalle As String = Nothing)
        Using cmd As New NpgsqlCommand("INSERT INTO sis_autorizaciones" & vbCrLf &
            "(motivo, usuario_solicito_id, usuario_autorizo_id, entidad, entidad_id, caja_id, detalle, autoautorizado)" & vbCrLf &
            "VALUES (@m, @us, @ua, @e, @eid, @caja, @d, true)", cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            ' Cut to 60 characters, the same cut Consumir applies with LEFT; a Nothing operation
            ' is stored as empty text.
            cmd.Parameters.AddWithValue("@m", (If(operacion, "")).Substring(0, Math.Min(60, (If(operacion, "")).Length)))
            ' A zero user id goes in as NULL for the requester, while the approver column still
            ' receives 0.
            cmd.Parameters.AddWithValue("@us", If(usuarioOperoId = 0, DirectCast(DBNull.Value, Object), CType(usuarioOperoId, Object)))
            cmd.Parameters.AddWithValue("@ua", usuarioOperoId)
            cmd.Parameters.AddWithValue("@e", If(String.IsNullOrEmpty(entidad), DirectCast(DBNull.Value, Object), entidad))
            cmd.Parameters.AddWithValue("@eid", If(String.IsNullOrEmpty(entidadId), DirectCast(DBNull.Value, Object), entidadId))
            cmd.Parameters.AddWithValue("@caja", If(cajaId.HasValue AndAlso cajaId.Value > 0, CType(cajaId.Value, Object), DBNull.Value))
            ' The kiosk text is the default; permission-based callers pass their own detail.
            cmd.Parameters.AddWithValue("@d", If(detalle, "Caja en modo kiosco: la operacion salio sin autorizacion de un supervisor."))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Candado + autoautorizado: la caja kiosco que no pide clave para la operacion
    ''' consume la ficha si la trae y, si no, autoautoriza su operacion. Fuera de ese caso
    ''' el candado exige la ficha.</summary>
    Public Function ConsumirOAutoautorizar(cn As NpgsqlConnection, tx As NpgsqlTransaction, ficha As String, usuarioSolicitoId As Integer,
                                           operacion As String, cajaId As Integer?, Optional entidad As String = Nothing, Optional entidadId As String = Nothing) As Integer
        ' Self-authorization needs both: an active kiosk till and a kiosk that does not ask for a
        ' code on this operation. Otherwise the normal lock applies.
        If EsCajaEnModoKiosco(cn, tx, cajaId) AndAlso Not CandadosPos.KioscoPideClave(cn, tx, cajaId, operacion) Then
            ' A ficha brought to a kiosk is still consumed and credited to its supervisor. Only
            ' when it is missing or does not consume does the kiosk self-authorize.
            Dim autorizo = Consumir(cn, tx, ficha, usuarioSolicitoId, operacion, entidad, entidadId)
            If autorizo.HasValue Then Return autorizo.Value
            RegistrarAutoautorizado(cn, tx, usuarioSolicitoId, operacion, entidad, entidadId, cajaId)
            Return usuarioSolicitoId
        End If
        Return ConsumirOFallar(cn, tx, ficha, usuarioSolicitoId, operacion, entidad, entidadId)
    End Function

    ''' <summary>Consume la ficha con su propia conexion (sin transaccion).</summary>
    Public Function Consumir(ficha As String, usuarioSolicitoId As Integer, operacion As String, Optional entidad As String = Nothing, Optional entidadId As String = Nothing) As Integer?
        ' A blank ficha returns before any connection is opened.
        If String.IsNullOrWhiteSpace(ficha) Then Return Nothing
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return Consumir(cn, Nothing, ficha, usuarioSolicitoId, operacion, entidad, entidadId)
        End Using
    End Function

    ''' <summary>
    ''' Consume la ficha (la quema) si sigue viva y es para este usuario y operacion:
    ''' un solo uso y vigencia. Si procede, registra la autorizacion final en
    ''' sis_autorizaciones (historia para el Presidente). Retorna el id del
    ''' supervisor que autorizo, o Nothing si la ficha no sirve (gastada, vencida,
    ''' de otra operacion o de otro solicitante).
    ''' </summary>
    Public Function Consumir(cn As NpgsqlConnection, tx As NpgsqlTransaction, ficha As String, usuarioSolicitoId As Integer, operacion As String, Optional entidad As String = Nothing, Optional entidadId As String = Nothing) As Integer?
        If String.IsNullOrWhiteSpace(ficha) Then Return Nothing
        ' This UPDATE burns the ficha. Only a row still VIGENTE changes, so a ficha works once,
        ' and a second consume, even a concurrent one, gets 0 rows and Nothing.
        Using cmd As New NpgsqlCommand("UPDATE sis_fichas_autorizacion" & vbCrLf &
            "SET estado='USADA', fecha_consumo=NOW()" & vbCrLf &
            "WHERE ficha=@f AND estado='VIGENTE' AND usuario_solicito_id=@us AND operacion=@op" & vbCrLf &
            "AND COALESCE(entidad,'')=@e AND COALESCE(entidad_id,'')=@eid" & vbCrLf &
            "AND fecha_emision > NOW() - (INTERVAL '1 minute' * " & MinutosVigencia & ")", cn)
            ' tx may be Nothing from the overloads that own their connection; then the command
            ' runs without a transaction.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@f", ficha.Trim())
            cmd.Parameters.AddWithValue("@us", usuarioSolicitoId)
            cmd.Parameters.AddWithValue("@op", operacion)
            ' Nothing is turned into '' to match COALESCE on the stored NULL. Entity and entity id
            ' must equal what Emitir received, so a ficha for one document cannot clear another.
            cmd.Parameters.AddWithValue("@e", If(entidad, ""))
            cmd.Parameters.AddWithValue("@eid", If(entidadId, ""))
            If cmd.ExecuteNonQuery() = 0 Then Return Nothing
        End Using
        ' Historia con atribucion: SIEMPRE se anota la autorizacion final del supervisor que la emitio.
        Using reg As New NpgsqlCommand("INSERT INTO sis_autorizaciones (motivo, usuario_solicito_id, usuario_autorizo_id, entidad, entidad_id, detalle, ficha)" & vbCrLf &
            "SELECT LEFT(f.operacion, 60), f.usuario_solicito_id, f.usuario_autorizo_id, f.entidad, f.entidad_id," & vbCrLf &
            "       'Autorizacion de supervisor (' || f.via || ')', f.ficha" & vbCrLf &
            "FROM sis_fichas_autorizacion f" & vbCrLf &
            "WHERE f.ficha = @f AND NOT EXISTS (SELECT 1 FROM sis_autorizaciones a WHERE a.ficha = f.ficha)", cn)
            reg.Transaction = tx
            reg.Parameters.AddWithValue("@f", ficha.Trim())
            reg.ExecuteNonQuery()
        End Using
        ' Reads the authorizer from the ficha itself. Inside the same transaction this sees the
        ' row just burned.
        Using cmd As New NpgsqlCommand("SELECT usuario_autorizo_id FROM sis_fichas_autorizacion WHERE ficha=@f", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@f", ficha.Trim())
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return Convert.ToInt32(v)
        End Using
    End Function

    ''' <summary>ConsumirOFallar con su propia conexion (sin transaccion).</summary>
    Public Function ConsumirOFallar(ficha As String, usuarioSolicitoId As Integer, operacion As String, Optional entidad As String = Nothing, Optional entidadId As String = Nothing) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return ConsumirOFallar(cn, Nothing, ficha, usuarioSolicitoId, operacion, entidad, entidadId)
        End Using
    End Function

    ''' <summary>
    ''' Candado del POS. Sin ficha, lo autoriza el token de servidor de la sesion o la caja
    ''' kiosco con turno abierto del solicitante. En los demas casos exige la ficha vigente y
    ''' lanza InvalidOperationException de negocio si falta o ya se uso.
    ''' </summary>
    Public Function ConsumirOFallar(cn As NpgsqlConnection, tx As NpgsqlTransaction, ficha As String, usuarioSolicitoId As Integer, operacion As String, Optional entidad As String = Nothing, Optional entidadId As String = Nothing) As Integer
        Dim token As String = Sesion.Actual.TokenServidor
        ' Llamada del servidor: trae el token y no la ficha; la llamada se da por
        ' autorizada y queda registrada en la bitacora.
        If String.IsNullOrWhiteSpace(ficha) AndAlso Not String.IsNullOrWhiteSpace(token) Then
            Bitacora.RegistrarBitacora("AUTORIZADO_POR_TOKEN_SERVIDOR",
                If(String.IsNullOrWhiteSpace(entidad), "sis_fichas_autorizacion", entidad), entidadId,
                operacion & ": autorizado por el token de servidor (sin ficha de supervisor).")
            Return Sesion.UsuarioActualID
        End If
        ' Cajero de una caja kiosco con su turno abierto: si la operacion no es sobre otra
        ' caja y su kiosco no pide clave para ella, se autoautoriza y queda
        ' atado a su caja (autoautorizado).
        If String.IsNullOrWhiteSpace(ficha) Then
            Dim cajaKiosco = CajaKioscoAbiertaDeUsuario(cn, tx, usuarioSolicitoId)
            If cajaKiosco.HasValue AndAlso operacion <> OperacionCierreCajaAjena AndAlso operacion <> OperacionCajaOtroEquipo AndAlso
                Not CandadosPos.KioscoPideClave(cn, tx, cajaKiosco, operacion) Then
                RegistrarAutoautorizado(cn, tx, usuarioSolicitoId, operacion, entidad, entidadId, cajaKiosco)
                Return usuarioSolicitoId
            End If
        End If
        Dim autorizo As Integer? = Consumir(cn, tx, ficha, usuarioSolicitoId, operacion, entidad, entidadId)
        ' Nothing covers a blank, burned, expired or mismatched ficha (other requester, operation
        ' or entity).
        If autorizo Is Nothing Then
            ' Rastro para el tablero: alguien quiso operar un candado y no paso autorizacion.
            Bitacora.RegistrarBitacora("INTENTO_SIN_AUTORIZACION", If(String.IsNullOrWhiteSpace(entidad), "sis_fichas_autorizacion", entidad),
                entidadId, operacion & ": la operacion llego sin una autorizacion de supervisor valida (" & If(String.IsNullOrWhiteSpace(ficha), "sin ficha", "ficha usada, vencida o de otra operacion") & ").")
            Throw New InvalidOperationException("Se requiere autorizacion de un supervisor para esta operacion. La autorizacion no llego, ya se uso o vencio -- vuelve a pedirla.")
        End If
        Return autorizo.Value
    End Function

End Module

Imports Npgsql

Partial Public Module CajaPos

    ' Devuelve Nothing si la sucursal puede operar el punto de venta, o el
    ' mensaje que explica que le falta (cajas o cajeros).
    Public Function ValidarSucursalListaParaOperar(sucursalId As Integer) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM cat_cajas WHERE sucursal_id=@s AND activo=true", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                ' Registers are checked first, so a branch missing both gets only the register
                ' message.
                If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                    Return "Esta sucursal no tiene ninguna caja configurada." & Environment.NewLine & "Ve al menu Cajas y da de alta al menos una antes de operar el punto de venta."
                End If
            End Using
            ' Here a cashier is an active user whose own sucursal_id is the branch and whose
            ' profile starts on PUNTO_VENTA. This is not the es_cajero flag in
            ' sis_usuario_sucursales that the other cashier lists use.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_usuarios u INNER JOIN sis_perfiles p ON p.id=u.perfil_id WHERE u.activo=true AND u.sucursal_id=@s AND p.pantalla_inicio='PUNTO_VENTA'", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                If Convert.ToInt32(cmd.ExecuteScalar()) = 0 Then
                    Return "Esta sucursal no tiene ningun cajero asignado." & Environment.NewLine & "Ve al menu Usuarios, crea o edita un usuario con perfil de cajero y asignale esta sucursal antes de operar el punto de venta."
                End If
            End Using
        End Using
        Return Nothing
    End Function

    ' Perfil de caja: su pantalla de inicio es el punto de venta o el supervisor touch.
    Public Function EsPerfilDeCaja(usuarioId As Integer) As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A user without a profile yields '' and a missing user yields Nothing; both count as
            ' not a register profile.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(p.pantalla_inicio,'') FROM sis_usuarios u LEFT JOIN sis_perfiles p ON p.id = u.perfil_id WHERE u.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", usuarioId)
                Dim r = cmd.ExecuteScalar()
                Return r IsNot Nothing AndAlso (String.Equals(r.ToString(), "PUNTO_VENTA", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(r.ToString(), "SUPERVISOR_TOUCH", StringComparison.OrdinalIgnoreCase))
            End Using
        End Using
    End Function

    ' El usuario tiene abierta una caja kiosco y esa caja no pide clave para la operacion.
    Public Function UsuarioOperaEnKiosco(usuarioId As Integer, Optional operacion As String = Nothing) As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim cajaKiosco = FichasAutorizacionPos.CajaKioscoAbiertaDeUsuario(cn, Nothing, usuarioId)
            If Not cajaKiosco.HasValue Then Return False
            Return Not CandadosPos.KioscoPideClave(cn, Nothing, cajaKiosco.Value, operacion)
        End Using
    End Function

    ' Supervisor de caja en la sucursal: marcado como supervisor o gerente, o con
    ' el permiso autorizaSupervisor (del usuario o, si no tiene, de su perfil).
    Public Function EsSupervisorCaja(usuarioId As Integer, sucursalId As Integer) As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A permission row on the user wins over the profile's row even when it is false; the
            ' profile is consulted only when the user has no row. If es_supervisor_caja is NULL
            ' and the rest are false, the result is NULL, which is read as false.
            Using cmd As New NpgsqlCommand("SELECT (us.es_supervisor_caja OR COALESCE(us.es_gerente,false) OR COALESCE( " & _
                        "      (SELECT p.puede_abrir FROM sis_permisos p INNER JOIN sis_formularios f ON f.id = p.formulario_id " & _
                        "        WHERE p.usuario_id = u.id AND f.nombre_formulario = 'autorizaSupervisor'), " & _
                        "      (SELECT pp.puede_abrir FROM sis_perfil_permisos pp INNER JOIN sis_formularios f ON f.id = pp.formulario_id " & _
                        "        WHERE pp.perfil_id = u.perfil_id AND f.nombre_formulario = 'autorizaSupervisor'), " & _
                        "      false)) " & _
                        "FROM sis_usuario_sucursales us INNER JOIN sis_usuarios u ON u.id = us.usuario_id AND u.activo " & _
                        "WHERE us.usuario_id=@u AND us.sucursal_id=@s", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim r = cmd.ExecuteScalar()
                ' No row means the user is not linked to the branch or is inactive, so the answer
                ' is false.
                Return r IsNot Nothing AndAlso Not IsDBNull(r) AndAlso Convert.ToBoolean(r)
            End Using
        End Using
    End Function

    ' ================================================================
    ' CajeroNoPermitido - si una caja tiene cajeros permitidos, el
    ' usuario que la intenta tomar debe estar en la lista. Pura FRONTERA:
    ' centraliza la regla (cada punto de tomar caja la llama antes de
    ' abrir/reabrir). Devuelve "" si pasa, o el mensaje de bloqueo.
    '
    ' Lista vacia = la caja la puede tomar CUALQUIER cajero de la sucursal.
    ' Solo cuando la caja tiene ≥1 cajero permitido se restringe.
    ' ================================================================

    ' Garantiza la columna en cat_cajas (idempotente, backward-compatible).
    Public Sub AsegurarCajerosPermitidos(cn As NpgsqlConnection)
        ' The DEFAULT '' leaves existing registers unrestricted, and IF NOT EXISTS lets this run
        ' on every call.
        Using cmd As New NpgsqlCommand("ALTER TABLE cat_cajas ADD COLUMN IF NOT EXISTS cajeros_permitidos text NOT NULL DEFAULT ''", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Condicion SQL reutilizable: la caja alias es tomable para el
    ' usuario Parametro (lista vacia = todos los cajeros de la sucursal).
    Friend Function SqlCajaPermitidaPara(tablaAlias As String, parametroUsuario As String) As String
        ' The stored list must hold only comma-separated integers, because the ::int[] cast raises
        ' an error on any other token. An empty or NULL column matches every user, so clearing the
        ' list reopens the register to all cashiers of the branch.
        Return "(COALESCE(" & tablaAlias & ".cajeros_permitidos,'') = '' OR " & parametroUsuario & " = ANY(string_to_array(" & tablaAlias & ".cajeros_permitidos, ',')::int[]))"
    End Function

    Public Function CajeroNoPermitido(cajaId As Integer, usuarioId As Integer) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT c.codigo, COALESCE(c.cajeros_permitidos,''), " & _
                        "               (SELECT string_agg(u.nombre, ', ' ORDER BY u.nombre) FROM sis_usuarios u " & _
                        "                 WHERE u.id = ANY(string_to_array(NULLIF(c.cajeros_permitidos,''), ',')::int[])) " & _
                        "          FROM cat_cajas c WHERE c.id=@c", cn)
                cmd.Parameters.AddWithValue("@c", cajaId)
                Using rd = cmd.ExecuteReader()
                    ' An unknown register or an empty list lets anyone pass. The test-user
                    ' exemption below is reached only when a restriction exists.
                    If Not rd.Read OrElse rd.GetString(1) = "" Then Return ""
                    ' Un usuario de PRUEBA (demo, no cajero real) puede tomar cualquier caja:
                    ' sirve para probar/capacitar sin cambiar las restricciones reales.
                    If CajaPruebaPos.EsUsuarioDePrueba(usuarioId) Then Return ""
                    Dim ids = rd.GetString(1).Split(","c)
                    ' Entries are trimmed and compared as text, so a list saved as "3, 7" still
                    ' matches user 7.
                    If ids.Select(Function(x) x.Trim()).Contains(usuarioId.ToString()) Then Return ""
                    ' The name subquery is NULL when none of the stored ids belongs to an existing
                    ' user.
                    Dim nombres = If(rd.IsDBNull(2), "(sin cajeros vigentes)", rd.GetString(2))
                    Return $"La caja {rd.GetString(0)} solo la pueden tomar: {nombres}."
                End Using
            End Using
        End Using
        Return ""
    End Function

    ' Cajeros permitidos de una caja: todos los usuarios activos con rol cajero de su sucursal,
    ' marcando (Permitido) los que tiene guardados.
    Public Function ObtenerCajerosPermitidos(cajaId As Integer) As List(Of CajeroPermitidoDTO)
        Dim lst As New List(Of CajeroPermitidoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Mismo conjunto que ObtenerCajerosSucursal (es_cajero de la sucursal
            ' de la caja) + los ya marcados aunque esten fuera de la sucursal.
            Using cmd As New NpgsqlCommand("WITH c AS (SELECT sucursal_id, string_to_array(NULLIF(COALESCE(cajeros_permitidos,''),''), ',')::int[] ids FROM cat_cajas WHERE id=@c) " & _
                        "                 SELECT u.id, u.nombre, u.id = ANY(COALESCE((SELECT ids FROM c), '{}')) " & _
                        "                   FROM sis_usuarios u " & _
                        "                  WHERE u.activo = true AND (u.id = ANY(COALESCE((SELECT ids FROM c), '{}')) " & _
                        "                     OR EXISTS (SELECT 1 FROM sis_usuario_sucursales us WHERE us.usuario_id=u.id AND us.es_cajero=true AND us.sucursal_id=(SELECT sucursal_id FROM c))) " & _
                        "                  ORDER BY u.nombre", cn)
                cmd.Parameters.AddWithValue("@c", cajaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read
                        lst.Add(New CajeroPermitidoDTO() With {.Id = rd.GetInt32(0), .Nombre = rd.GetString(1), .Permitido = rd.GetBoolean(2)})
                    End While
                End Using
            End Using
        End Using
        Return lst
    End Function

    Public Sub GuardarCajerosPermitidos(cajaId As Integer, usuarioIds As IEnumerable(Of Integer))
        ' The list is normalized before saving: ids of zero or less are dropped, duplicates
        ' removed and the rest sorted, so {7, 3, 0, 7} is stored as "3,7". Nothing or an empty set
        ' stores "", which means no restriction.
        Dim lista = String.Join(",", If(usuarioIds, Enumerable.Empty(Of Integer)).Where(Function(i) i > 0).Distinct().OrderBy(Function(i) i))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_cajas SET cajeros_permitidos=@l, updated_at=CURRENT_TIMESTAMP WHERE id=@c", cn)
                cmd.Parameters.AddWithValue("@l", lista)
                cmd.Parameters.AddWithValue("@c", cajaId)
                ' Zero updated rows means the register id does not exist.
                If cmd.ExecuteNonQuery() = 0 Then Throw New ArgumentException("La caja no existe.")
            End Using
        End Using
    End Sub

    Public Function ObtenerCajerosSucursal(sucursalId As Integer) As List(Of (Id As Integer, Nombre As String))
        Dim l As New List(Of (Integer, String))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Test users are excluded here, unlike in ObtenerCajerosPermitidos.
            Using cmd As New NpgsqlCommand("SELECT u.id, u.nombre FROM sis_usuarios u INNER JOIN sis_usuario_sucursales us ON us.usuario_id=u.id WHERE u.activo=true AND NOT COALESCE(u.es_prueba,false) AND us.sucursal_id=@s AND us.es_cajero=true ORDER BY u.nombre", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read : l.Add((rd.GetInt32(0), rd.GetString(1))) : End While
                End Using
            End Using
        End Using
        Return l
    End Function

    Public Function ObtenerSesionAbiertaParaCobranza(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Dim cajas = ObtenerCajasSucursal(sucursalId)
        ' A branch without registers gets Nothing, meaning no register filter. Otherwise only
        ' registers with the flag qualify, and an empty set blocks every session.
        Dim habilitadas = If(cajas.Count = 0, Nothing, cajas.Where(Function(c) c.AceptaCobranzaCxC).Select(Function(c) c.Id).ToHashSet())
        Return SesionPropiaEn(sucursalId, usuarioId, habilitadas)
    End Function

    ' Mi sesion a operar: PRIMERO la reabierta que tengo (manda, de cualquier caja -
    ' asi aunque la caja fisica se cierre con mi reapertura abierta, sigo operando y
    ' el detalle graba caja_id de donde esta abierta); si no, la abierta nueva mia en
    ' una caja habilitada. habilitadas=Nothing: sin restriccion de caja; vacío: nadie.
    Private Function SesionPropiaEn(sucursalId As Integer, usuarioId As Integer, habilitadas As HashSet(Of Integer)) As CajaSesionDTO
        Dim reab = SesionReabiertaDelUsuario(sucursalId, usuarioId)
        ' A reopened session is taken only if its register is enabled. When it has no CajaId, it
        ' passes only when there is no register filter at all.
        If reab IsNot Nothing AndAlso (habilitadas Is Nothing OrElse (reab.CajaId.HasValue AndAlso habilitadas.Contains(reab.CajaId.Value))) Then Return reab
        ' The first open session of the branch opened by this user that passes the register filter
        ' is returned, so the order from ObtenerSesionesAbiertas decides which one wins. An empty
        ' set always yields Nothing.
        Return ObtenerSesionesAbiertas(sucursalId).FirstOrDefault(Function(s) s.UsuarioAperturaId = usuarioId AndAlso (habilitadas Is Nothing OrElse (s.CajaId.HasValue AndAlso habilitadas.Contains(s.CajaId.Value))))
    End Function

    Public Function SucursalPermiteCobranzaCaja(sucursalId As Integer) As Boolean
        ' Sin cajas configuradas: se mantiene el comportamiento sin caja.
        Dim cajas = ObtenerCajasSucursal(sucursalId)
        ' Without registers configured the branch may collect, keeping its behavior without a
        ' register.
        Return cajas.Count = 0 OrElse cajas.Any(Function(c) c.AceptaCobranzaCxC)
    End Function

    Public Function SucursalPermitePagoProveedoresCaja(sucursalId As Integer) As Boolean
        ' Sin cajas configuradas: se mantiene el comportamiento sin caja.
        Dim cajas = ObtenerCajasSucursal(sucursalId)
        Return cajas.Count = 0 OrElse cajas.Any(Function(c) c.AceptaPagoProveedores)
    End Function

    Public Function ObtenerSesionAbiertaParaPagoProveedores(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Dim cajas = ObtenerCajasSucursal(sucursalId)
        Dim habilitadas = If(cajas.Count = 0, Nothing, cajas.Where(Function(c) c.AceptaPagoProveedores).Select(Function(c) c.Id).ToHashSet())
        Return SesionPropiaEn(sucursalId, usuarioId, habilitadas)
    End Function

    ' Sesion a la que graba un movimiento de caja: la reabierta (si abierta) MANDA
    ' sobre la original aunque la original ya este cerrada por corte. Si la grabada
    ' ya no esta usable, se cae a la reabierta por el usuario o a la abierta propia en la sucursal.
    Public Function SesionAbiertaParaMovimiento(cn As NpgsqlConnection, tx As NpgsqlTransaction, preferida As Long?, sucursalId As Integer, usuarioId As Integer) As Long?
        If preferida.HasValue Then
            ' Usable: abierta, o cerrada-pero-reabierta POR mí (yo sigo operando).
            Using cmd As New NpgsqlCommand("SELECT fecha_cierre IS NULL OR reabierta_por_usuario_id=@u FROM ven_caja_sesiones WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", preferida.Value)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Dim ab = cmd.ExecuteScalar()
                If ab IsNot Nothing AndAlso Not IsDBNull(ab) AndAlso Convert.ToBoolean(ab) Then Return preferida
            End Using
        End If
        ' Sesion reabierta (de cualquier caja) de este usuario tiene prioridad.
        Using cmd As New NpgsqlCommand("SELECT id FROM ven_caja_sesiones WHERE reabierta_por_usuario_id=@u AND sucursal_id=@s ORDER BY reabierta_en DESC LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim r = cmd.ExecuteScalar()
            If r IsNot Nothing AndAlso Not IsDBNull(r) Then Return Convert.ToInt64(r)
        End Using
        ' Abierta de ESTE usuario (no la de otro cajero, aunque sea mas nueva).
        Using cmd As New NpgsqlCommand("SELECT id FROM ven_caja_sesiones WHERE fecha_cierre IS NULL AND sucursal_id=@s AND usuario_apertura_id=@u ORDER BY id DESC LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim r = cmd.ExecuteScalar()
            If r IsNot Nothing AndAlso Not IsDBNull(r) Then Return Convert.ToInt64(r)
        End Using
        Return Nothing
    End Function

    ' Devoluciones en efectivo (L3): la salida de caja se resta de mi caja abierta
    ' (o reabierta por mi). Filtra por las cajas con permiso de devolucion.
    Public Function ObtenerSesionAbiertaParaDevolucion(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Dim cajas = ObtenerCajasSucursal(sucursalId)
        Dim habilitadas = If(cajas.Count = 0, Nothing, cajas.Where(Function(c) c.AceptaDevoluciones).Select(Function(c) c.Id).ToHashSet())
        Return SesionPropiaEn(sucursalId, usuarioId, habilitadas)
    End Function

    Public Function SucursalPermiteDevolucionCaja(sucursalId As Integer) As Boolean
        ' Sin cajas configuradas: se mantiene el comportamiento sin caja.
        Dim cajas = ObtenerCajasSucursal(sucursalId)
        Return cajas.Count = 0 OrElse cajas.Any(Function(c) c.AceptaDevoluciones)
    End Function

End Module

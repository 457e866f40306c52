' Opens a till shift and reads back the figures a shift produces, including shifts opened while
' the server was unreachable. AbrirCaja checks the request first, then writes everything in one
' transaction while holding row locks on the user and on the till or branch: the session row, a
' numbered opening document, the cash effect of the opening fund, and the cashier's treasury fund.
' SubqueryEfectivoCaja holds the shared formula for cash in the drawer. CalcularEfectivoEsperado
' runs it, and EvaluarRecordatorioRetiro compares its result, less the opening fund, against the
' till's withdrawal limit. Most public readers open their own connection; some delegate to an
' overload that takes an existing connection or transaction.
Imports Npgsql
Imports NpgsqlTypes

Partial Public Module CajaPos
    ''' <summary>
    ''' Returns the session id. When contingencia is given and the till already has an open shift by
    ''' the same cashier, no new session is created and that shift's id is returned. Otherwise the
    ''' new shift is dated to the offline time.
    ''' </summary>
    Public Function AbrirCaja(ByVal sucursalId As Integer, ByVal usuarioId As Integer, ByVal fondoInicial As Decimal, ByVal observaciones As String, Optional ByVal cajaId As Integer? = Nothing, Optional ByVal ficha As String = Nothing, Optional ByVal automatica As Boolean = False, Optional ByVal contingencia As ContingenciaTurnoDTO = Nothing) As Long
        ' Stays Nothing unless contingencia is present. Later it decides whether fecha_apertura is
        ' inserted explicitly and whether the shift's rows are re-dated.
        Dim fechaSinServidor As Date? = Nothing
        If contingencia IsNot Nothing Then
            If Not cajaId.HasValue Then
                Throw New InvalidOperationException("Una apertura sin servidor se hace en una caja.")
            End If
            ' Yields the timestamp the offline opening claims. Everything below that carries
            ' fechaSinServidor uses this value.
            fechaSinServidor = ContingenciaVentaPos.ValidarFechaDeTurno(contingencia, "ABRIR", cajaId.Value, usuarioId, 0L, fondoInicial)
            Dim turnoAbierto As CajaSesionDTO = ObtenerSesionAbierta(sucursalId, cajaId)
            ' Si la caja ya tiene un turno abierto del mismo cajero, lo hecho sin
            ' servidor entra en ese turno. Su fecha de apertura se adelanta a la
            ' del turno sin servidor, salvo que otro turno de la caja haya cerrado
            ' despues de esa fecha.
            If turnoAbierto IsNot Nothing AndAlso turnoAbierto.UsuarioAperturaId = usuarioId Then
                Using cn0 As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn0.Open()
                    ' Moves the opening date only earlier, never later, and only when no other
                    ' session of the same till closed after that time. If either condition fails,
                    ' zero rows change and the existing shift is still returned unchanged.
                    Using cmdF As New NpgsqlCommand("UPDATE ven_caja_sesiones SET fecha_apertura=@fo WHERE id=@id AND estatus='ABIERTA' AND fecha_apertura>@fo AND NOT EXISTS (SELECT 1 FROM ven_caja_sesiones x WHERE x.caja_id=@c AND x.id<>@id AND x.fecha_cierre IS NOT NULL AND x.fecha_cierre>@fo)", cn0)
                        cmdF.Parameters.Add("@fo", NpgsqlDbType.Timestamp).Value = fechaSinServidor.Value
                        cmdF.Parameters.AddWithValue("@id", turnoAbierto.Id)
                        cmdF.Parameters.AddWithValue("@c", cajaId.Value)
                        cmdF.ExecuteNonQuery()
                    End Using
                End Using
                ' A failure while writing the audit entry is swallowed, so logging cannot stop the
                ' merge.
                Try
                    Bitacora.RegistrarBitacora("APERTURA_SIN_SERVIDOR_TOMA_TURNO", "ven_caja_sesiones", turnoAbierto.Id, "Llego una apertura hecha sin servidor a las " & fechaSinServidor.Value.ToString(FormatoPos.FormatoFechaHora) & " (fondo " & fondoInicial.ToString("N2") & ") y la caja ya tenia abierto el turno " & turnoAbierto.Id & " del mismo cajero: se toma ese turno y lo hecho sin servidor entra ahi. Revisar el fondo.")
                Catch
                End Try
                ' The merged path records no new opening document, fund movement or treasury fund
                ' for fondoInicial; the audit text asks for the fund to be reviewed.
                Return turnoAbierto.Id
            End If
        End If
        ' First check, made without locks so the common case fails fast. It is repeated at 90 once
        ' the rows are locked.
        If ObtenerSesionAbierta(sucursalId, cajaId) IsNot Nothing Then
            Throw New InvalidOperationException(If(cajaId.HasValue, "Ya existe una caja abierta para esta caja.", "Ya existe una caja abierta para esta sucursal."))
        End If
        ' Applies on every new opening path, including offline and automatic ones.
        If Not EsPerfilDeCaja(usuarioId) Then
            Throw New InvalidOperationException("Solo un empleado con perfil de caja puede tener una caja abierta. Asignale un perfil de cajero, o pide que la abra quien vaya a cobrar.")
        End If
        If cajaId.HasValue Then
            ' An empty string means the cashier may use this till; any other text is the reason
            ' shown to the user.
            Dim motivoBloqueo As String = CajeroNoPermitido(cajaId.Value, usuarioId)
            If motivoBloqueo <> "" Then
                Throw New InvalidOperationException(motivoBloqueo)
            End If
        End If
        Dim usuarioActualId As Integer = Sesion.UsuarioActualID
        ' Supervisor status belongs to the logged-in user, not to usuarioId. A supervisor may
        ' therefore open a shift on someone else's behalf.
        Dim esSupervisor As Boolean = Sesion.EsAdministradorPerfil OrElse EsSupervisorCaja(usuarioActualId, sucursalId)
        If usuarioId <> usuarioActualId AndAlso Not esSupervisor Then
            Throw New InvalidOperationException("Solo un supervisor de caja puede abrir una caja a nombre de otro cajero.")
        End If
        Dim esAutomatica As Boolean = False
        If automatica Then
            ' An automatic opening needs a cajaId, so an automatic request without one always
            ' throws below.
            esAutomatica = cajaId.HasValue AndAlso CajaEsDeAperturaAutomatica(cajaId.Value)
            If Not esAutomatica Then
                Throw New InvalidOperationException("Esta caja no esta configurada para abrirse sola. Enciendela en Catalogos > Cajas, o abre el turno con la ficha de un supervisor.")
            End If
        End If
        ' Marks offline openings that skipped supervisor authorization, so the new session gets
        ' its own audit entry at 115.
        Dim abiertaSinServidor As Boolean = (contingencia IsNot Nothing AndAlso Not esSupervisor AndAlso Not esAutomatica)
        ' Authorization is required only for a non-supervisor, manual, online opening. The user
        ' then either self-authorizes with the posAbrirTurnoSinClave permission or presents a
        ' ficha for ConsumirOAutoautorizar. This runs on its own connection with no transaction,
        ' so the rollback at 172 does not cover it.
        If Not esSupervisor AndAlso Not esAutomatica AndAlso contingencia Is Nothing Then
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                If Sesion.TienePermiso("posAbrirTurnoSinClave") Then
                    FichasAutorizacionPos.RegistrarAutoautorizado(cn, Nothing, usuarioActualId, "APERTURA_CAJA", Nothing, Nothing, cajaId, "El usuario tiene el permiso de operar su turno sin clave de supervisor: la operacion salio sin autorizacion.")
                Else
                    FichasAutorizacionPos.ConsumirOAutoautorizar(cn, Nothing, ficha, usuarioActualId, "APERTURA_CAJA", cajaId, Nothing, Nothing)
                End If
            End Using
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' Locks the cashier's user row for the rest of the transaction. Two openings
                    ' for the same cashier then run one after the other, so the check at 93 cannot
                    ' miss a concurrent insert.
                    Using cmdLock As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE id=@u FOR UPDATE", cn)
                        cmdLock.Transaction = tx
                        cmdLock.Parameters.AddWithValue("@u", usuarioId)
                        cmdLock.ExecuteScalar()
                    End Using
                    ' With a till, this locks the till row, which must be active and either
                    ' unassigned or belong to sucursalId. Without a till, it locks the branch row,
                    ' so openings per branch are serialized in the same way.
                    Using cmdLockCaja As New NpgsqlCommand(If(cajaId.HasValue, "SELECT id FROM cat_cajas WHERE id=@x AND COALESCE(activo,TRUE) AND (sucursal_id IS NULL OR sucursal_id=@s) FOR UPDATE", "SELECT id FROM sis_sucursales WHERE id=@x FOR UPDATE"), cn)
                        cmdLockCaja.Transaction = tx
                        cmdLockCaja.Parameters.AddWithValue("@x", If(cajaId.HasValue, CObj(cajaId.Value), CObj(sucursalId)))
                        cmdLockCaja.Parameters.AddWithValue("@s", sucursalId)
                        ' Because AndAlso short-circuits, this query runs here only in the till
                        ' case. Example: till 7 assigned to branch 2, opened from branch 3,
                        ' returns no row and throws.
                        If cajaId.HasValue AndAlso cmdLockCaja.ExecuteScalar() Is Nothing Then
                            Throw New InvalidOperationException("La caja " & cajaId.Value & " no existe, esta inactiva o no es de esta sucursal.")
                        End If
                        If Not cajaId.HasValue Then
                            ' In the branch case the query only takes the lock, and its result is
                            ' not checked.
                            cmdLockCaja.ExecuteScalar()
                        End If
                    End Using
                    ' Repeats the open-session check while the till or branch is locked, closing
                    ' the gap left by the unlocked check at 35.
                    If ObtenerSesionAbierta(sucursalId, cajaId) IsNot Nothing Then
                        Throw New InvalidOperationException(If(cajaId.HasValue, "Ya existe una caja abierta para esta caja.", "Ya existe una caja abierta para esta sucursal."))
                    End If
                    ' A cashier may hold only one open shift across all branches; a non-Nothing
                    ' result is the branch name shown in the message.
                    Dim sucursalCajaUsuario As String = ObtenerSucursalSesionAbiertaUsuario(cn, tx, usuarioId)
                    If sucursalCajaUsuario IsNot Nothing Then
                        Throw New InvalidOperationException("Ya tienes una caja abierta en '" & sucursalCajaUsuario & "'. Cierrala antes de abrir otra.")
                    End If
                    Dim cajaSesionId As Long
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_caja_sesiones (sucursal_id, caja_id, usuario_apertura_id, maquina, ip_local, terminal_id, fondo_inicial, estatus, apertura_automatica) VALUES (@s,@caj,@u,@maq,@ip,@term,@f,'ABIERTA',@auto)", cn)
                        cmd.Transaction = tx
                        If fechaSinServidor.HasValue Then
                            ' Adds fecha_apertura by text replacement. Both replaced fragments
                            ' must stay exactly as written in the INSERT above, or the column is
                            ' silently left out.
                            cmd.CommandText = cmd.CommandText.Replace("estatus, apertura_automatica)", "estatus, apertura_automatica, fecha_apertura)").Replace("'ABIERTA',@auto)", "'ABIERTA',@auto,@fo)")
                            cmd.Parameters.Add("@fo", NpgsqlDbType.Timestamp).Value = fechaSinServidor.Value
                        End If
                        cmd.Parameters.AddWithValue("@s", sucursalId)
                        cmd.Parameters.AddWithValue("@caj", If(cajaId.HasValue, CObj(cajaId.Value), DBNull.Value))
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        ' Each device field prefers the value stored in Sesion and falls back to a
                        ' local lookup. Values are cut to their column sizes; 45 characters fits
                        ' the longest textual IPv6 address.
                        cmd.Parameters.AddWithValue("@maq", Recortar(If(Sesion.EquipoActual <> "", Sesion.EquipoActual, ObtenerNombreMaquina()), 100))
                        cmd.Parameters.AddWithValue("@ip", Recortar(If(Sesion.IpActual <> "", Sesion.IpActual, ObtenerIpLocal()), 45))
                        ' An empty terminal is stored as NULL rather than as an empty string.
                        cmd.Parameters.AddWithValue("@term", If(Sesion.TerminalActual = "", CObj(DBNull.Value), CObj(Recortar(Sesion.TerminalActual, 64))))
                        cmd.Parameters.AddWithValue("@f", fondoInicial)
                        cmd.Parameters.AddWithValue("@auto", esAutomatica)
                        cmd.ExecuteNonQuery()
                        ' The new session id comes from the insert just executed, because
                        ' everything below links to it.
                        cajaSesionId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using
                    ' Logs an offline opening made without a supervisor ficha. A logging failure
                    ' is swallowed so the opening can continue.
                    If abiertaSinServidor Then
                        Try
                            Bitacora.RegistrarBitacora("APERTURA_SIN_SERVIDOR_SIN_FICHA", "ven_caja_sesiones", cajaSesionId, "Turno abierto sin servidor, sin ficha de supervisor (no habia de donde expedirla). Fondo " & fondoInicial.ToString("N2") & ", usuario " & usuarioId & ". Revisar.")
                        Catch
                        End Try
                    End If
                    Dim monedaId As Integer = ObtenerMonedaPredeterminadaId(cn, tx)
                    ' The opening document uses type code TE0101. Its series and folio are the
                    ' next ones for this till, or for the branch when cajaId is Nothing.
                    Dim tipoDoc As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "TE0101", tx)
                    Dim tipoDocTurnoId As Integer = tipoDoc.Id
                    Dim siguiente = DocumentosPos.ObtenerSiguienteFolioPorCaja(cn, tx, sucursalId, tipoDocTurnoId, cajaId)
                    Dim serieTurno As String = siguiente.Item1
                    Dim folioTurno As Long = siguiente.Item2
                    Dim docId As Long
                    ' The opening document's total equals the fund, its balance is zero and it is
                    ' already LIQUIDADO, so it never appears as money owed.
                    Using cmdDoc As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, usuario_id, caja_sesion_id, moneda_id, total, saldo, estatus, observaciones)" & vbLf &
"VALUES (@tipo, @suc, @folio, @serie, @usr, @caja, @mon, @fondo, 0, 'LIQUIDADO', @obs)", cn)
                        cmdDoc.Transaction = tx
                        cmdDoc.Parameters.AddWithValue("@tipo", tipoDocTurnoId)
                        cmdDoc.Parameters.AddWithValue("@suc", sucursalId)
                        cmdDoc.Parameters.AddWithValue("@folio", folioTurno)
                        cmdDoc.Parameters.AddWithValue("@serie", serieTurno)
                        cmdDoc.Parameters.AddWithValue("@usr", usuarioId)
                        cmdDoc.Parameters.AddWithValue("@caja", cajaSesionId)
                        cmdDoc.Parameters.AddWithValue("@mon", monedaId)
                        cmdDoc.Parameters.AddWithValue("@fondo", fondoInicial)
                        cmdDoc.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CObj(DBNull.Value), CObj(observaciones)))
                        cmdDoc.ExecuteNonQuery()
                        docId = CompatibilidadPg.LastInsertedId(cmdDoc)
                    End Using
                    ' Links the session back to its opening document. This is possible only after
                    ' both rows exist.
                    Using cmdVinculo As New NpgsqlCommand("UPDATE ven_caja_sesiones SET documento_apertura_id=@doc WHERE id=@id", cn)
                        cmdVinculo.Transaction = tx
                        cmdVinculo.Parameters.AddWithValue("@doc", docId)
                        cmdVinculo.Parameters.AddWithValue("@id", cajaSesionId)
                        cmdVinculo.ExecuteNonQuery()
                    End Using
                    ' Applies the fund as an INGRESO of concept FONDO_INICIAL for this session.
                    ' EvaluarRecordatorioRetiro later subtracts fondo_inicial from the expected
                    ' cash, which treats the fund as already counted there.
                    MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tipoDoc, cajaSesionId, fondoInicial, docId, "FONDO_INICIAL", "INGRESO", "Fondo inicial de caja", usuarioId, False, Nothing)
                    ' El repositorio del cajero y el fondo del turno van en la MISMA
                    ' transaccion que la apertura: no puede quedar un turno abierto sin
                    ' el fondo en su monedero (ni nacer un repositorio a medias).
                    TesoreriaPos.AsegurarRepositorioDeCajero(cn, tx, sucursalId, usuarioId)
                    ' usuarioActualId is passed alongside the cashier, so the treasury record
                    ' keeps who actually performed the opening.
                    TesoreriaPos.RegistrarFondoDelTurno(cn, tx, sucursalId, cajaSesionId, usuarioId, fondoInicial, usuarioActualId)
                    ' Abierta sin servidor: los documentos y movimientos del turno
                    ' reciben la fecha y hora reales, para que el hecho quede donde
                    ' pasaron las cosas.
                    If fechaSinServidor.HasValue Then
                        ' Re-dates every document and movement of the new session, all written
                        ' above in this transaction, to the offline time. The table names are
                        ' fixed literals, so the concatenation adds no outside input.
                        For Each tabla As String In {"ven_documentos", "ven_caja_movimientos"}
                            Using ajuste As New NpgsqlCommand("UPDATE " & tabla & " SET fecha=@fo WHERE caja_sesion_id=@id", cn)
                                ajuste.Transaction = tx
                                ajuste.Parameters.Add("@fo", NpgsqlDbType.Timestamp).Value = fechaSinServidor.Value
                                ajuste.Parameters.AddWithValue("@id", cajaSesionId)
                                ajuste.ExecuteNonQuery()
                            End Using
                        Next
                    End If
                    ' Session, document, cash effect and treasury fund become visible together.
                    ' The final audit entry is written only after this commit.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("APERTURA_CAJA", "caja_sesiones", cajaSesionId, "Fondo inicial " & fondoInicial.ToString("N2") & If(fechaSinServidor.HasValue, ". Abierta SIN SERVIDOR a las " & fechaSinServidor.Value.ToString(FormatoPos.FormatoFechaHora) & ", entregada al volver", ""))
                    Return cajaSesionId
                Catch
                    ' Undoes the session, document, movements and treasury rows written in this
                    ' transaction before the exception is rethrown.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Desglose de las formas de pago de un turno (ventas no canceladas): una fila
    ''' por forma de pago con cuantas ventas la usaron y por cuanto.
    ''' </summary>
    Public Function VentasPorFormaPago(ByVal cajaSesionId As Long) As List(Of VentaFormaPagoDTO)
        ' Opens a short-lived connection only for this query.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return VentasPorFormaPago(cn, cajaSesionId)
        End Using
    End Function

    ''' <summary>
    ''' Misma consulta, en una conexion ya abierta.
    ''' </summary>
    Public Function VentasPorFormaPago(cn As NpgsqlConnection, ByVal cajaSesionId As Long) As List(Of VentaFormaPagoDTO)
        Dim lista As New List(Of VentaFormaPagoDTO)
        ' Counts rows in ven_documentos_pagos, so a sale paid in two parts with the same method
        ' adds 2 operations. A NULL status counts as not cancelled. Cash (EFE) sorts first, then
        ' the other methods by name.
        Using cmd As New NpgsqlCommand("SELECT fp.nombre, fp.codigo, COUNT(*)::int, COALESCE(SUM(dp.importe),0) FROM ven_documentos_pagos dp JOIN ven_documentos d ON d.id = dp.documento_id JOIN cat_formas_pago fp ON fp.id = dp.forma_pago_id WHERE d.caja_sesion_id = @s AND COALESCE(d.estatus,'') <> 'CANCELADO' GROUP BY fp.nombre, fp.codigo ORDER BY (fp.codigo = 'EFE') DESC, fp.nombre", cn)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    lista.Add(New VentaFormaPagoDTO() With {
                        .Forma = r.GetString(0),
                        .Codigo = r.GetString(1),
                        .Operaciones = r.GetInt32(2),
                        .Total = r.GetDecimal(3)
                    })
                End While
            End Using
        End Using
        ' A session with no payments gives an empty list, never Nothing.
        Return lista
    End Function
    ''' <summary>
    ''' Efectivo en la caja: suma de los movimientos del turno, los ingresos
    ''' menos los egresos.
    ''' </summary>
    Public Function CalcularEfectivoEsperado(ByVal cajaSesionId As Long) As Decimal
        ' Runs with no transaction, so it sees only committed movements.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return CalcularEfectivoEsperadoConConexion(cn, Nothing, cajaSesionId)
        End Using
    End Function

    ''' <summary>
    ''' Misma formula, abierta en una conexion/transaccion existente: la usa el
    ''' corte de caja, donde se calcula dentro de la transaccion del cierre para
    ''' guardar exactamente el esperado con que se calculo la diferencia.
    ''' </summary>
    ''' <summary>El efectivo que debe haber en el cajon del turno @c (tras un SELECT): la misma
    ''' cuenta para el corte y para el arqueo.</summary>
    Friend Const SubqueryEfectivoCaja As String = " COALESCE(SUM(CASE WHEN naturaleza='INGRESO' THEN importe ELSE -importe END),0) FROM ven_caja_movimientos WHERE caja_sesion_id=@c"

    ''' <summary>
    ''' Example: movements of INGRESO 1000 (fund), INGRESO 2500 and EGRESO 400 give 3100. A session
    ''' with no movements gives 0 because of COALESCE. The constant starts with a space because it
    ''' is appended directly after SELECT.
    ''' </summary>
    Friend Function CalcularEfectivoEsperadoConConexion(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal cajaSesionId As Long) As Decimal
        ' Los retiros llevan naturaleza EGRESO y los depositos INGRESO: el
        ' efectivo se ajusta asi por los dos lados.
        Using cmd As New NpgsqlCommand("SELECT" & SubqueryEfectivoCaja, cn)
            ' tx may be Nothing when the caller is not inside a transaction.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", cajaSesionId)
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Evalua el recordatorio de retiro que configuro la caja: si tiene
    ''' habilitado el recordatorio y el efectivo en caja supera el limite,
    ''' regresa el mensaje para el aviso (True por estar activo, restrictivo
    ''' cuando ademas tiene habilitado "No Permitir Cobrar Ventas").
    ''' La diferencia se calcula contra el fondo de apertura del turno.
    ''' </summary>
    Public Function EvaluarRecordatorioRetiro(ByVal cajaId As Integer?, ByVal cajaSesionId As Long) As (Aviso As Boolean, Restrictivo As Boolean, Mensaje As String)
        ' Sessions without a till never get a reminder.
        If Not cajaId.HasValue Then Return (False, False, "")
        ' Un aviso de pagos programados va antes que el recordatorio de retiro.
        Dim aviso = PagosProgramadosPos.AvisoCaja(cajaId.Value, cajaSesionId)
        ' A pending scheduled-payment notice replaces the withdrawal reminder and is never
        ' restrictive.
        If aviso.Item1 Then Return (aviso.Item2, False, aviso.Item3)
        Dim activo As Boolean
        Dim limite As Decimal
        Dim restrictivo As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT recordatorio_retiro_activo, recordatorio_retiro_monto, recordatorio_retiro_restrictivo FROM cat_cajas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaId.Value)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    ' A till id with no row in cat_cajas gives no reminder.
                    If Not r.Read() Then Return (False, False, "")
                    activo = Convert.ToBoolean(r("recordatorio_retiro_activo"))
                    limite = Convert.ToDecimal(r("recordatorio_retiro_monto"))
                    restrictivo = Convert.ToBoolean(r("recordatorio_retiro_restrictivo"))
                End Using
            End Using
            ' Los permisos restrictivos nunca se aplican en modo kiosco: el
            ' aviso solo informa.
            If restrictivo AndAlso FichasAutorizacionPos.EsCajaEnModoKiosco(cn, Nothing, cajaId) Then restrictivo = False
        End Using
        ' An inactive reminder or a limit of zero or less turns the notice off. The restrictive
        ' flag is still returned as read.
        If Not activo OrElse limite <= 0 Then Return (False, restrictivo, "")
        Dim fondoActual As Decimal = 0
        ' When the session row is missing or its fund is NULL, the fund counts as 0.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmdF As New NpgsqlCommand("SELECT COALESCE(fondo_inicial,0) FROM ven_caja_sesiones WHERE id=@s", cn)
                cmdF.Parameters.AddWithValue("@s", cajaSesionId)
                Dim rf As Object = cmdF.ExecuteScalar()
                If rf IsNot Nothing AndAlso Not Convert.IsDBNull(rf) Then fondoActual = Convert.ToDecimal(rf)
            End Using
        End Using
        ' Example: fund 1000, expected 3600, limit 2000 gives 2600, which is at least 2000, so the
        ' notice fires. A difference equal to the limit also fires. CalcularEfectivoEsperado opens
        ' a third connection here.
        If CalcularEfectivoEsperado(cajaSesionId) - fondoActual < limite Then Return (False, restrictivo, "")
        Dim mensaje As String = If(restrictivo,
            "El efectivo en caja excedio el limite configurado." & Environment.NewLine &
            "Debes hacer un retiro de caja antes de seguir cobrando.",
            "Recordatorio: el efectivo en caja excedio el limite configurado." & Environment.NewLine &
            "Se recomienda hacer un retiro de caja.")
        Return (True, restrictivo, mensaje)
    End Function

    ''' <summary>
    ''' Throws both when the session does not exist and when its opening user is NULL.
    ''' </summary>
    Public Function ObtenerUsuarioAperturaSesion(ByVal cajaSesionId As Long) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT usuario_apertura_id FROM ven_caja_sesiones WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("Sesion de caja no encontrada.")
                Return Convert.ToInt32(v)
            End Using
        End Using
    End Function

    ''' <summary>Sucursal de una sesion de caja; lanza si no existe.</summary>
    Private Function ObtenerSucursalDeSesion(ByVal cajaSesionId As Long) As Integer
        ' Same lookup pattern as ObtenerUsuarioAperturaSesion, reading the branch instead.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("Sesion de caja no encontrada.")
                Return Convert.ToInt32(v)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Limite de diferencia en caja de la sucursal: lo define la empresa dueña.
    ''' Nothing si la empresa no lo configuro.
    ''' </summary>
    Private Function ObtenerLimiteDiferenciaDeSucursal(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                                       ByVal sucursalId As Integer) As Decimal?
        ' The limit comes from the company that owns the branch. A missing branch or a NULL limit
        ' both give Nothing.
        Using cmd As New NpgsqlCommand("SELECT e.limite_diferencia_caja FROM sis_sucursales s INNER JOIN tes_empresas e ON e.id = s.empresa_id WHERE s.id=@s", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return Convert.ToDecimal(v)
        End Using
    End Function

    ''' <summary>
    ''' Regla para ver el esperado en cortes: si la caja lo marca abierto siempre;
    ''' si no, solo quien puede (admin de perfil, supervisor de caja de la
    ''' sucursal o permiso posCortesCaja).
    ''' </summary>
    Public Function PuedeVerEsperado(ByVal cajaSesionId As Long, ByVal usuarioId As Integer) As Boolean
        Dim muestraEsperado As Boolean
        Dim sucursalId As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The LEFT JOIN lets sessions without a till read the flag as false. A missing session
            ' makes the function return False below.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(c.muestra_esperado_cierre,false), s.sucursal_id FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaSesionId)
                Using r As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not r.Read() Then Return False
                    muestraEsperado = r.GetBoolean(0)
                    sucursalId = r.GetInt32(1)
                End Using
            End Using
        End Using
        If muestraEsperado Then Return True
        ' The admin and permission checks read the logged-in Sesion, while the supervisor check
        ' uses usuarioId and the session's branch.
        Return Sesion.EsAdministradorPerfil OrElse Sesion.TienePermiso("posCortesCaja") OrElse EsSupervisorCaja(usuarioId, sucursalId)
    End Function

End Module

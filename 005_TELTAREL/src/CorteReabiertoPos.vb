' Reopens a cash-register session that is already closed so it can be corrected, then closes it
' again with a new count, leaving an audit trail. Reabrir validates the session under a row lock
' and stores a snapshot: who reopened it, when, why, and the highest cash-movement id so far.
' Estado uses that snapshot to work out what was added after reopening. CerrarDeNuevo then writes
' the new expected and counted amounts and clears the snapshot. In the same transaction it redoes
' the payroll shortfall charge, records a treasury correction and inserts a row in
' ven_caja_correcciones_corte; the log entry and Telegram notice follow after commit.
Imports System.Text.Json
Imports Npgsql
Imports Serilog
Imports TELTAREL.FormatoPos

''' <summary>
''' CAJA-REAB — reapertura de un corte YA CERRADO para corregirlo sin deshacer
''' nada y auditando. El dia real rara vez cuadra al primer conteo (se conto
''' mal, entro venta extra). El corte se CORRIGE, no se anula:
'''
'''   * el movimiento del tiempo sigue igual (la foto es la foto);
'''   * el faltante se corrige con la misma regla faltante-neto: se cancela el
'''     cargo de nomina y se recalcula por el contado nuevo (puente operativo);
'''   * la correccion VISIBLE de tesoreria es un movimiento nuevo;
'''   * todo queda en ven_caja_correcciones_corte (esperado/contado/faltante del
'''     dia, su correccion, quien reabrio, desde que equipo) + bitacora + Telegram.
'''
''' Reglas:
'''   * No se reabre un corte de kiosco (cierre_automatico): ese se audita
'''     contando el cajon.
'''   * No se reabre tu propio corte: lo reabre un supervisor.
'''   * Solo un turno (sesion) reabierto a la vez por usuario.
'''   * Mientras este reabierto solo el que lo reabrio (o un administrador) lo
'''     cierra de nuevo.
'''   * Si del faltante ya se desconto algo en nomina, no se reabre.
''' </summary>
Public Module CorteReabiertoPos

    ''' <summary>La llave del permiso para reabrir cortes.</summary>
    Public Const PermisoReabrirCorte As String = "posReabrirCorte"

    ''' <summary>
    ''' Minimum number of characters for the trimmed reason. Only Reabrir enforces it; CerrarDeNuevo
    ''' may reuse the stored reason instead.
    ''' </summary>
    Private Const MotivoMinimo As Integer = 10

    ''' <summary>Reabre el corte y devuelve su estado. Valida, escribe la sesion
    ''' y el rastro (bitacora).</summary>
    Public Function Reabrir(cajaSesionId As Long, usuarioId As Integer,
                            req As ReabrirCorteRequestDTO) As CorteReabiertoDTO
        ' A missing request or missing reason becomes an empty string, so it fails the length
        ' check like a short reason. Surrounding spaces do not count toward the minimum.
        Dim motivo As String = If(req?.Motivo, "").Trim()
        If motivo.Length < MotivoMinimo Then
            Throw New InvalidOperationException(
                "Escribe por que se reabre el corte (al menos " & MotivoMinimo &
                " letras): queda en el rastro del corte.")
        End If

        ' All checks and the final UPDATE share one transaction. The FOR UPDATE below locks the
        ' session row until commit or rollback, so a concurrent Reabrir or CerrarDeNuevo on the
        ' same session waits instead of interleaving.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim estatus As String
                    Dim automatico As Boolean
                    Dim usuarioApertura As Integer
                    Dim sucursalId As Integer
                    Dim yaReabiertaPor As Integer?
                    ' COALESCE makes a NULL cierre_automatico count as a manual close. A NULL
                    ' reabierta_por_usuario_id means the session is not currently reopened.
                    Using cmd As New NpgsqlCommand(
                            "SELECT estatus, COALESCE(cierre_automatico,false), usuario_apertura_id, sucursal_id, reabierta_por_usuario_id
                         FROM ven_caja_sesiones WHERE id=@id FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        Using r As NpgsqlDataReader = cmd.ExecuteReader
                            If Not r.Read() Then _
                                Throw New InvalidOperationException("Ese corte no existe.")
                            estatus = r.GetString(0)
                            automatico = r.GetBoolean(1)
                            usuarioApertura = r.GetInt32(2)
                            sucursalId = r.GetInt32(3)
                            yaReabiertaPor = If(r.IsDBNull(4), CType(Nothing, Integer?), r.GetInt32(4))
                        End Using
                    End Using

                    ' The checks run in a fixed order: the session must be CERRADA, not closed by
                    ' the kiosk, not opened by the caller, not already reopened, and in a branch
                    ' the caller may access. The first rule that fails decides the message.
                    If estatus <> "CERRADA" Then _
                        Throw New InvalidOperationException(
                            "Ese turno sigue abierto: los movimientos se capturan en el y se corta con el conteo correcto.")
                    If automatico Then _
                        Throw New InvalidOperationException(
                            "Ese corte lo cerro el sistema solo (kiosco): no se reabre, se AUDITA contando el cajon.")
                    ' Comparing the caller with usuario_apertura_id is what stops a cashier from
                    ' reopening their own shift.
                    If usuarioApertura = usuarioId Then _
                        Throw New InvalidOperationException(
                            "No puedes reabrir tu propio corte: lo tiene que reabrir un supervisor o gerente.")
                    ' The message depends on whether the caller is the one who already holds this
                    ' session reopened. Looking up the other user's name uses the same connection.
                    If yaReabiertaPor.HasValue Then _
                        Throw New InvalidOperationException(
                            If(yaReabiertaPor.Value = usuarioId,
                               "Ya tienes este corte reabierto: captura lo que falta y ciérralo de nuevo.",
                               "Ese corte ya lo reabrio " & CajaPos.NombreDeUsuario(cn, yaReabiertaPor.Value) &
                               ": lo cierra quien lo abrio."))
                    ' Users with access to all branches skip the branch check; everyone else must
                    ' have the session's branch in their permitted list.
                    If Not Sesion.AccesoTodasSucursales AndAlso
                       Not Sesion.SucursalesPermitidas.Contains(sucursalId) Then _
                        Throw New InvalidOperationException("Ese corte es de una sucursal a la que no tienes acceso.")

                    ' solo un turno reabierto a la vez por usuario
                    Using cmd As New NpgsqlCommand(
                            "SELECT id FROM ven_caja_sesiones WHERE reabierta_por_usuario_id=@u AND id<>@id LIMIT 1", cn, tx)
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        ' ExecuteScalar returns Nothing when no row matches. The current session
                        ' is excluded by id, so only a different reopened session blocks the
                        ' request.
                        Dim ya = cmd.ExecuteScalar()
                        If ya IsNot Nothing AndAlso Not IsDBNull(ya) Then _
                            Throw New InvalidOperationException(
                                "Ya tienes reabierto el corte #" & Convert.ToInt64(ya) &
                                ": ciérralo de nuevo antes de reabrir otro.")
                    End Using

                    ' un faltante que ya se descuenta en nomina no se puede
                    ' corregir reabriendo: ese se arregla en nomina
                    Using cmd As New NpgsqlCommand(
                            "SELECT COALESCE(SUM(m.importe),0) FROM nom_prestamos p JOIN nom_prestamos_movimientos m ON m.prestamo_id = p.id
                          WHERE p.caja_sesion_id=@s AND p.origen=@o AND p.estado<>'CANCELADO' AND m.tipo IN ('PAGO','ABONO')", cn, tx)
                        cmd.Parameters.AddWithValue("@s", cajaSesionId)
                        cmd.Parameters.AddWithValue("@o", "FALTANTE")
                        ' Adds the PAGO and ABONO movements of every non-cancelled FALTANTE loan
                        ' tied to this session; COALESCE gives 0 when there are none. Any positive
                        ' total blocks reopening. For example, one payment of 50.00 already taken
                        ' from payroll is enough to refuse.
                        Dim yaDesc As Decimal = Convert.ToDecimal(cmd.ExecuteScalar())
                        If yaDesc > 0 Then
                            Throw New InvalidOperationException(
                                "Del faltante de este corte ya se descontaron " & Moneda(yaDesc) &
                                " en nomina: no se puede reabrir. Lo que falta se ajusta desde Nomina > Prestamos.")
                        End If
                    End Using

                    ' FOTO: el ultimo movimiento de caja que cuenta para el conteo
                    Using cmd As New NpgsqlCommand(
                            "UPDATE ven_caja_sesiones SET reabierta_por_usuario_id=@u, reabierta_en=LOCALTIMESTAMP, reabierta_motivo=@m,
                                reabierta_mov_id=(SELECT COALESCE(MAX(id),0) FROM ven_caja_movimientos WHERE caja_sesion_id=@id),
                                updated_at=CURRENT_TIMESTAMP
                          WHERE id=@id AND reabierta_por_usuario_id IS NULL", cn, tx)
                        ' reabierta_mov_id stores the highest movement id of the session at this
                        ' moment, or 0 if it has none. Estado later treats only movements with a
                        ' higher id as added after reopening, so this value must be captured here,
                        ' before any new movement is captured.
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        cmd.Parameters.AddWithValue("@m", Left(motivo, 400))
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        ' The `reabierta_por_usuario_id IS NULL` condition makes the UPDATE affect
                        ' zero rows if the field was filled after the checks above. That case is
                        ' reported as a concurrent reopen.
                        If cmd.ExecuteNonQuery() <> 1 Then _
                            Throw New InvalidOperationException("Otro usuario acaba de reabrir ese corte.")
                    End Using

                    ' Any exception after BeginTransaction rolls back every write and is rethrown
                    ' unchanged to the caller.
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' The log entry is written after commit, outside the transaction. If it fails, the session
        ' stays reopened even though the caller receives the exception.
        RegistrarBitacora("REABRIR_CORTE", "ven_caja_sesiones", cajaSesionId,
                          "Reabierto por el usuario " & usuarioId & ". Motivo: " & motivo)
        ' The state is read again through the public overload, on a fresh connection, so it
        ' reflects the committed row.
        Return Estado(cajaSesionId)
    End Function

    ''' <summary>El corte que este usuario tiene reabierto (o Nothing).</summary>
    Public Function DelUsuario(usuarioId As Integer) As CorteReabiertoDTO
        ' Picks the session this user reopened most recently. Reabrir refuses a second one while
        ' one is held, so normally there is at most one match. No match returns Nothing instead of
        ' throwing.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                    "SELECT id FROM ven_caja_sesiones WHERE reabierta_por_usuario_id=@u ORDER BY reabierta_en DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
                Return Estado(Convert.ToInt64(v))
            End Using
        End Using
    End Function

    ''' <summary>Estado del corte reabierto y lo que se ha movido adentro.</summary>
    Public Function Estado(cajaSesionId As Long) As CorteReabiertoDTO
        ' Opens its own connection and reads without a transaction; the private overload does the
        ' work.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return Estado(cn, Nothing, cajaSesionId)
        End Using
    End Function

    ''' <summary>
    ''' Shared by the public Estado and by CerrarDeNuevo. Passing the caller's connection and
    ''' transaction lets CerrarDeNuevo read inside the lock it already holds.
    ''' </summary>
    Private Function Estado(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long) As CorteReabiertoDTO
        ' Movement count and net amount only include movements with id above the snapshot. INGRESO
        ' adds and any other naturaleza subtracts. Documents count when created at or after the
        ' reopen time, excluding the session's closing document. The name columns come from LEFT
        ' JOINs, so missing rows give empty strings.
        Using cmd As New NpgsqlCommand("
SELECT s.id, s.sucursal_id, COALESCE(su.nombre,''), COALESCE(c.descripcion,''), COALESCE(ua.nombre,''),
       s.reabierta_por_usuario_id, COALESCE(ur.nombre,''), s.reabierta_en, COALESCE(s.reabierta_motivo,''),
       COALESCE(s.efectivo_esperado,0), COALESCE(s.efectivo_contado,0), COALESCE(s.diferencia,0),
       (SELECT count(*)::int FROM ven_caja_movimientos m WHERE m.caja_sesion_id=s.id AND m.id > COALESCE(s.reabierta_mov_id,0)),
       (SELECT COALESCE(SUM(CASE WHEN m.naturaleza='INGRESO' THEN m.importe ELSE -m.importe END),0) FROM ven_caja_movimientos m
         WHERE m.caja_sesion_id=s.id AND m.id > COALESCE(s.reabierta_mov_id,0)),
       (SELECT count(*)::int FROM ven_documentos d WHERE d.caja_sesion_id=s.id AND d.created_at >= s.reabierta_en AND d.id <> COALESCE(s.documento_cierre_id,0)),
       COALESCE(uc.nombre,''), s.fecha_cierre
  FROM ven_caja_sesiones s
  LEFT JOIN sis_sucursales su ON su.id = s.sucursal_id
  LEFT JOIN cat_cajas c ON c.id = s.caja_id
  LEFT JOIN sis_usuarios ua ON ua.id = s.usuario_apertura_id
  LEFT JOIN sis_usuarios ur ON ur.id = s.reabierta_por_usuario_id
  LEFT JOIN sis_usuarios uc ON uc.id = s.usuario_cierre_id
 WHERE s.id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Using r As NpgsqlDataReader = cmd.ExecuteReader
                If Not r.Read() Then
                    Throw New InvalidOperationException("Ese corte no existe.")
                End If
                ' Throws when the session is not reopened, so this state exists only between
                ' Reabrir and CerrarDeNuevo. CerrarDeNuevo therefore must call it before clearing
                ' the reopen fields.
                If r.IsDBNull(5) Then _
                    Throw New InvalidOperationException("El corte #" & cajaSesionId & " no esta reabierto.")
                ' A NULL reopen time maps to DateTime.MinValue, and a NULL close date maps to
                ' Nothing.
                Dim d As New CorteReabiertoDTO With {
                    .CajaSesionId = r.GetInt64(0), .SucursalId = r.GetInt32(1),
                    .Sucursal = r.GetString(2), .Caja = r.GetString(3), .Cajero = r.GetString(4),
                    .ReabiertoPorId = r.GetInt32(5), .ReabiertoPor = r.GetString(6),
                    .ReabiertoEn = If(r.IsDBNull(7), DateTime.MinValue, r.GetDateTime(7)),
                    .Motivo = r.GetString(8),
                    .EsperadoAnterior = r.GetDecimal(9), .ContadoAnterior = r.GetDecimal(10),
                    .DiferenciaAnterior = r.GetDecimal(11),
                    .MovimientosAgregados = r.GetInt32(12), .NetoAgregado = r.GetDecimal(13),
                    .DocumentosAgregados = r.GetInt32(14), .Cerro = r.GetString(15),
                    .FechaCierre = If(r.IsDBNull(16), CType(Nothing, DateTime?), r.GetDateTime(16))}
                ' The new expected cash is the original expected plus the net added. Example:
                ' expected 1,000.00, then an income of 200.00 and an expense of 50.00 are
                ' captured, giving a net of 150.00 and a new expected of 1,150.00.
                d.EsperadoNuevo = d.EsperadoAnterior + d.NetoAgregado
                Return d
            End Using
        End Using
    End Function

    ''' <summary>Cierra el corte de nuevo con el CONTEO CORRECTO. El sistema
    ''' recalcula el esperado (lo que paso desde la reapertura), corrige la rendicion
    ''' visible en tesoreria, recalcula el faltante con la regla faltante-neto y deja
    ''' todo en la bitacora de correcciones y en Telegram.</summary>
    Public Function CerrarDeNuevo(cajaSesionId As Long, usuarioId As Integer,
                                  req As CerrarDeNuevoCorteRequestDTO) As CerrarDeNuevoCorteResultadoDTO
        ' A missing request is an ArgumentException. A negative count is rejected before any
        ' connection is opened.
        If req Is Nothing Then Throw New ArgumentException("Falta el efectivo contado.")
        If req.EfectivoContado < 0 Then _
            Throw New InvalidOperationException("El efectivo contado no puede ser negativo.")
        ' Math.Round on a Decimal with two digits uses banker's rounding, so 10.125 becomes 10.12.
        ' This rounded value is used everywhere below.
        Dim contado As Decimal = Math.Round(req.EfectivoContado, 2)
        Dim dens As List(Of DenominacionConteoDTO) = If(req.Denominaciones, New List(Of DenominacionConteoDTO))
        ' Rows that are Nothing or have a quantity of zero or less are dropped. An empty result
        ' means no breakdown was sent.
        Dim desglose As List(Of DenominacionConteoDTO) =
            dens.Where(Function(d) d IsNot Nothing AndAlso d.Cantidad > 0).ToList()
        ' The check only applies when a breakdown is present, and it compares the supplied
        ' Subtotal values as given. Example: 3 × 100.00 with subtotal 300.00 against a count of
        ' 300.00 passes, while a count of 310.00 is rejected.
        If desglose.Count > 0 AndAlso Math.Round(desglose.Sum(Function(d) d.Subtotal), 2) <> contado Then
            Throw New InvalidOperationException(
                "El desglose suma " & Moneda(desglose.Sum(Function(d) d.Subtotal)) &
                " y el contado dice " & Moneda(contado) & ". Tienen que coincidir.")
        End If

        ' These are declared outside the connection block so they stay available for the log and
        ' Telegram steps after commit.
        Dim res As New CerrarDeNuevoCorteResultadoDTO With {.ContadoNuevo = contado}
        Dim antes As CorteReabiertoDTO
        Dim caja As Integer?
        Dim usuarioApertura As Integer
        Dim ventaId As Long?
        Dim motivo As String

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim quien As Integer?
                    Using cmd As New NpgsqlCommand(
                            "SELECT reabierta_por_usuario_id, caja_id, usuario_apertura_id, documento_cierre_id FROM ven_caja_sesiones WHERE id=@id FOR UPDATE", cn, tx)
                        ' Locks the session row for the rest of the transaction so a second close
                        ' cannot run against the same reopen at the same time.
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        Using r As NpgsqlDataReader = cmd.ExecuteReader
                            If Not r.Read() Then
                                Throw New InvalidOperationException("Ese corte no existe.")
                            End If
                            quien = If(r.IsDBNull(0), CType(Nothing, Integer?), r.GetInt32(0))
                            caja = If(r.IsDBNull(1), CType(Nothing, Integer?), r.GetInt32(1))
                            usuarioApertura = r.GetInt32(2)
                            ventaId = If(r.IsDBNull(3), CType(Nothing, Long?), r.GetInt64(3))
                        End Using
                    End Using
                    ' Only a reopened session can be closed again; this also rejects a second call
                    ' after a successful close.
                    If Not quien.HasValue Then _
                        Throw New InvalidOperationException("El corte #" & cajaSesionId & " no esta reabierto.")
                    ' The reopener can close it, and so can any user with the administrator
                    ' profile.
                    If quien.Value <> usuarioId AndAlso Not Sesion.EsAdministradorPerfil Then
                        Throw New InvalidOperationException(
                            "Ese corte lo reabrio " & CajaPos.NombreDeUsuario(cn, quien.Value) &
                            ": lo cierra quien lo abrio.")
                    End If

                    ' Read under the same lock, before the UPDATE below clears reabierta_mov_id,
                    ' because Estado needs that snapshot and throws once the session is no longer
                    ' reopened.
                    antes = Estado(cn, tx, cajaSesionId)
                    ' An empty new reason falls back to the reason stored at reopen time.
                    motivo = If(String.IsNullOrWhiteSpace(req.Motivo), antes.Motivo, req.Motivo.Trim())
                    res.EsperadoAnterior = antes.EsperadoAnterior
                    res.EsperadoNuevo = antes.EsperadoNuevo
                    res.ContadoAnterior = antes.ContadoAnterior
                    res.DiferenciaAnterior = antes.DiferenciaAnterior
                    ' Continuing the example: new expected 1,150.00 and new count 1,120.00 give a
                    ' difference of -30.00. If the earlier count was 1,000.00, corregirVenta is
                    ' +120.00, and that is the amount used to correct the closing document and
                    ' treasury.
                    res.DiferenciaNueva = contado - antes.EsperadoNuevo
                    Dim corregirVenta As Decimal = contado - antes.ContadoAnterior

                    ' corte: el conteo correcto y la diferencia del dia
                    Using cmd As New NpgsqlCommand(
                            "UPDATE ven_caja_sesiones SET efectivo_esperado=@e, efectivo_contado=@c, diferencia=@d,
                                reabierta_por_usuario_id=NULL, reabierta_en=NULL, reabierta_motivo=NULL, reabierta_mov_id=NULL,
                                updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                        ' Writes the recalculated figures and clears all four reopen fields in one
                        ' statement. After commit the session no longer counts as reopened for
                        ' DelUsuario or for Reabrir's one-per-user check.
                        cmd.Parameters.AddWithValue("@e", antes.EsperadoNuevo)
                        cmd.Parameters.AddWithValue("@c", contado)
                        cmd.Parameters.AddWithValue("@d", res.DiferenciaNueva)
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' el documento de cierre con el conteo correcto
                    If ventaId.HasValue AndAlso corregirVenta <> 0 Then
                        Using cmd As New NpgsqlCommand(
                                "UPDATE ven_documentos SET total=@c, updated_at=CURRENT_TIMESTAMP WHERE id=@d", cn, tx)
                            ' The closing document's total is set to the new count only when such
                            ' a document exists and the count actually changed.
                            cmd.Parameters.AddWithValue("@c", contado)
                            cmd.Parameters.AddWithValue("@d", ventaId.Value)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If

                    ' REEMPLAZA el desglose completo por el de esta ultima vuelta.
                    If desglose.Count > 0 Then
                        Using cmd As New NpgsqlCommand(
                                "DELETE FROM ven_caja_sesiones_denominaciones WHERE caja_sesion_id=@s", cn, tx)
                            ' The stored breakdown is deleted and fully replaced. When no
                            ' breakdown was sent, the previous one is left as it was.
                            cmd.Parameters.AddWithValue("@s", cajaSesionId)
                            cmd.ExecuteNonQuery()
                        End Using
                        For Each dn In desglose
                            Using cmd As New NpgsqlCommand(
                                    "INSERT INTO ven_caja_sesiones_denominaciones (caja_sesion_id, tipo, denominacion, cantidad, subtotal) VALUES (@s,@t,@den,@c,@sub)", cn, tx)
                                cmd.Parameters.AddWithValue("@s", cajaSesionId)
                                cmd.Parameters.AddWithValue("@t", dn.Tipo)
                                cmd.Parameters.AddWithValue("@den", dn.Denominacion)
                                cmd.Parameters.AddWithValue("@c", dn.Cantidad)
                                cmd.Parameters.AddWithValue("@sub", dn.Subtotal)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    End If

                    ' el faltante: regla faltante-neto. Si la diferencia no cambio
                    ' con las correcciones, no se desarma nada de nomina.
                    If res.DiferenciaNueva = antes.DiferenciaAnterior Then
                        ' When the difference is unchanged, no payroll charge is cancelled or
                        ' created, even if the count and the expected amount both moved.
                        res.Faltante = "la diferencia no cambio: el faltante en nomina queda como estaba"
                    Else
                        Dim motivoPuente As String =
                            "Corte #" & cajaSesionId & " reabierto y cerrado de nuevo: " & motivo
                        ' Any existing shortfall charges for this session are cancelled first,
                        ' then a new one is loaded for the cashier who opened the shift. The
                        ' amount is the negative of the difference, or 0 for an overage or an even
                        ' count; -30.00 charges 30.00.
                        Dim cancelados As Integer =
                            PuenteOperativoPos.CancelarFaltantesDeCorte(cn, tx, cajaSesionId, motivoPuente)
                        Dim resF As PuenteOperativoPos.ResultadoFaltanteDTO =
                            PuenteOperativoPos.CargarFaltanteACajera(cn, tx, cajaSesionId, usuarioApertura,
                                If(res.DiferenciaNueva < 0, -res.DiferenciaNueva, 0D),
                                "FALTANTE", Nothing)
                        ' The summary joins whichever parts apply. For example, "se cancelo el
                        ' cargo anterior a nomina; faltante de …" when a charge was replaced. "sin
                        ' faltante" appears only when nothing was cancelled and nothing was
                        ' charged.
                        Dim txtF As New List(Of String)
                        If cancelados > 0 Then txtF.Add("se cancelo el cargo anterior a nomina")
                        If resF.Monto > 0 Then
                            txtF.Add("faltante de " & Moneda(resF.Monto) & ": " & resF.Motivo)
                        ElseIf cancelados = 0 Then
                            txtF.Add("sin faltante")
                        End If
                        res.Faltante = String.Join("; ", txtF)
                    End If

                    ' rendicion visible: monto = lo que se le corrige a la rendicion
                    Dim tesMov As Long? =
                        TesoreriaPos.RegistrarCorreccionLiquidacionCaja(cn, tx, antes.SucursalId, cajaSesionId,
                            corregirVenta, usuarioId, ventaId, "Corte reabierto y cerrado de nuevo, sesion " & cajaSesionId)
                    ' The treasury call runs even when corregirVenta is 0, and its result picks
                    ' the message. Nothing means the register has no treasury repository. 0 means
                    ' the liquidation is still pending and the in-transit amount was adjusted. Any
                    ' other value means money moved in or out by the absolute correction.
                    res.Tesoreria =
                        If(corregirVenta = 0, "El contado no cambio: tesoreria queda igual.",
                           If(tesMov.HasValue AndAlso tesMov.Value = 0,
                              "La liquidacion sigue por recibir: se corrigio lo que va en camino (" & MonedaConSigno(corregirVenta) & ").",
                              If(tesMov.HasValue,
                                 If(corregirVenta > 0, "Entraron ", "Salieron ") & Moneda(Math.Abs(corregirVenta)) & " al repositorio de la caja.",
                                 "La caja no tiene repositorio de tesoreria: no se movio dinero.")))

                    ' la auditoria de la correccion
                    Dim detalle As String =
                        "Reabierto: " & motivo & " (" & antes.MovimientosAgregados &
                        " movimiento(s) de efectivo por " & MonedaConSigno(antes.NetoAgregado) & ", " &
                        antes.DocumentosAgregados & " documento(s))"
                    ' One audit row per close-again, storing the expected amount used, the old and
                    ' new count and difference, and the combined reason. It also stores the
                    ' breakdown as JSON when present, the payroll summary, the treasury movement
                    ' id when positive, and the machine name and IP from the session, trimmed to
                    ' fixed lengths and empty when unset.
                    Using cmd As New NpgsqlCommand(
                            "INSERT INTO ven_caja_correcciones_corte (caja_sesion_id, sucursal_id, caja_id, usuario_id, efectivo_esperado,
                            contado_anterior, contado_nuevo, diferencia_anterior, diferencia_nueva, motivo, desglose,
                            faltante, tesoreria_movimiento_id, maquina, ip_local)
                         VALUES (@s,@suc,@caja,@u,@esp,@ca,@cn,@da,@dn,@m,@des,@f,@tes,@maq,@ip) RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@s", cajaSesionId)
                        cmd.Parameters.AddWithValue("@suc", antes.SucursalId)
                        cmd.Parameters.AddWithValue("@caja", If(caja.HasValue, CType(caja.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        cmd.Parameters.AddWithValue("@esp", antes.EsperadoNuevo)
                        cmd.Parameters.AddWithValue("@ca", antes.ContadoAnterior)
                        cmd.Parameters.AddWithValue("@cn", contado)
                        cmd.Parameters.AddWithValue("@da", antes.DiferenciaAnterior)
                        cmd.Parameters.AddWithValue("@dn", res.DiferenciaNueva)
                        cmd.Parameters.AddWithValue("@m", Left(detalle, 400))
                        cmd.Parameters.AddWithValue("@des", If(desglose.Count > 0,
                            CType(JsonSerializer.Serialize(desglose), Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@f", Left(res.Faltante, 400))
                        cmd.Parameters.AddWithValue("@tes", If(tesMov.HasValue AndAlso tesMov.Value > 0, CType(tesMov.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@maq", Left(If(Sesion.EquipoActual, ""), 100))
                        cmd.Parameters.AddWithValue("@ip", Left(If(Sesion.IpActual, ""), 45))
                        ' RETURNING id hands back the new audit row's id inside the same
                        ' transaction, before commit.
                        res.CorreccionId = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using

                    ' Everything above commits together; on any error the rollback also undoes the
                    ' payroll cancellation and charge, and the treasury correction, made through
                    ' the same connection and transaction.
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using

            ' Runs after commit on the still-open connection; a failure here reaches the caller,
            ' but the correction is already stored.
            RegistrarBitacora("CERRAR_CORTE_REABIERTO", "ven_caja_sesiones", cajaSesionId,
                "Esperado " & res.EsperadoAnterior.ToString("N2") & " -> " & res.EsperadoNuevo.ToString("N2") &
                ", contado " & res.ContadoAnterior.ToString("N2") & " -> " & contado.ToString("N2") &
                ", diferencia " & res.DiferenciaAnterior.ToString("N2") & " -> " & res.DiferenciaNueva.ToString("N2") &
                ". Motivo: " & motivo)

            ' The Telegram notice is best-effort: it is queued only when the branch resolves to a
            ' company id above 0, and any exception is logged as a warning rather than thrown. The
            ' last argument passes the absolute new difference.
            Try
                Dim empresaId As Integer = CajaPos.EmpresaDeSucursal(cn, antes.SucursalId)
                If empresaId > 0 Then
                    TelegramPos.EncolarEn(cn, empresaId, "TES_CORTE_CAJA",
                        "<b>Corte reabierto y cerrado de nuevo</b>" & vbLf &
                        "Caja: " & TelegramPos.Escapar(CajaPos.NombreDeCaja(cn, caja)) & vbLf &
                        "Lo reabrio: " & TelegramPos.Escapar(CajaPos.NombreDeUsuario(cn, antes.ReabiertoPorId)) & vbLf & vbLf &
                        "Esperado: " & Moneda(res.EsperadoAnterior) & " -> " & Moneda(res.EsperadoNuevo) & vbLf &
                        "Contado: " & Moneda(res.ContadoAnterior) & " -> " & Moneda(contado) & vbLf &
                        "<b>Diferencia: " & MonedaConSigno(res.DiferenciaNueva) & "</b>" & vbLf &
                        "Motivo: " & TelegramPos.Escapar(motivo),
                        Math.Abs(res.DiferenciaNueva))
                End If
            Catch ex As Exception
                Log.Warning(ex, "No se pudo encolar el aviso del corte reabierto {Sesion}", cajaSesionId)
            End Try
        End Using

        ' The result carries the before and after figures, the payroll and treasury messages, and
        ' the audit row id.
        Return res
    End Function

End Module

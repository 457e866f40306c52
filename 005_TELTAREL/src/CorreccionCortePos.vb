Imports Serilog

''' <summary>Lo que contesta <see cref="CorreccionCortePos.Corregir"/>: qué se tocó y qué terminó.</summary>
Public Class CorregirCorteResultadoDTO
    ''' <summary>
    ''' This is the id that the audit insert returns. It is only set once the transaction reaches
    ''' the insert.
    ''' </summary>
    Public Property CorreccionId As Long
    Public Property ContadoAnterior As Decimal
    Public Property ContadoNuevo As Decimal
    Public Property DiferenciaAnterior As Decimal
    Public Property DiferenciaNueva As Decimal
    ''' <summary>Texto del faltante: si quedó o se canceló el cargo anterior.</summary>
    Public Property Faltante As String = ""
    ''' <summary>Texto del repositorio: si el corte todavía no se liquidaba, va ahí mismo.</summary>
    Public Property Tesoreria As String = ""
End Class

''' <summary>Lo que manda la pantalla de auditoría: el conteo nuevo y el porqué.</summary>
Public Class CorregirCorteRequestDTO
    Public Property EfectivoContado As Decimal
    Public Property Motivo As String
    ''' <summary>Opcional: si es Nothing no se guarda desglose.</summary>
    Public Property Denominaciones As List(Of DenominacionConteoDTO)
End Class

''' <summary>
''' Corte de caja que ya se cerró: se corrige con una auditoría formal en el módulo de nómina
''' (la pantalla Auditoría de corte) — el <b>esperado del sistema no se toca</b>, porque se registra
''' lo que las ventas dicen que debía haber y se cuenta lo que sí hubo.
''' <para>Si al cerrar quedó un faltante a cargo de la cajera, primero se cancela (y repone a nómina) y
''' el faltante del corte se recalcula con el conteo correcto... y se carga de nuevo solo si sigue habiendo
''' diferencia jalada a la cajera.</para>
''' </summary>
Public Module CorreccionCortePos

    ''' <summary>Permiso afín al de corregir ventas: una auditoría de corte toca lo mismo (desglose, contado, vuelto).</summary>
    Public Const PermisoCorregirCorte As String = "posCorregirCorte"
    ''' <summary>El motivo de una corrección queda en el rastro del corte para siempre: no puede ir en blanco.</summary>
    Private Const MotivoMinimoCorreccion As Integer = 10
    ''' <summary>
    ''' Etiqueta del motivo cuando un ajuste al corte lo dispara la cancelación de una venta en efectivo
    ''' (kiosco): quien entre a auditar el corte puede ver el porqué del cambio detrás de ella.
    ''' </summary>
    Public Const MarcaAjustarCorte As String = "[AJUSTAR_CORTE]"

    ''' <summary>
    ''' Audita el corte de una sesión cerrada: deja constancia del trámite, corrige el conteo y rehace
    ''' el faltante de la cajera al monto real. Todo junto o nada (una sola transacción).
    ''' El conteo nuevo debe coincidir con el desglose cuando este último trae sumas.
    ''' </summary>
    Public Function Corregir(cajaSesionId As Long, usuarioId As Integer,
                             req As CorregirCorteRequestDTO) As CorregirCorteResultadoDTO
        ' A missing request is rejected before any connection is opened.
        If req Is Nothing Then Throw New ArgumentException("Falta el efectivo contado.")
        ' A null reason becomes empty, and it is trimmed before the length check, so spaces do not
        ' reach the 10-character minimum.
        Dim motivo = If(req.Motivo, "").Trim()
        If motivo.Length < MotivoMinimoCorreccion Then
            Throw New InvalidOperationException(
                "Escribe el motivo de la correccion (al menos " & MotivoMinimoCorreccion &
                " letras): queda en el rastro del corte.")
        End If
        If req.EfectivoContado < 0D Then _
            Throw New InvalidOperationException("El efectivo contado no puede ser negativo.")
        ' Rounding happens before any comparison, so the breakdown check and the unchanged-count
        ' check both see cents only.
        Dim contado = Math.Round(req.EfectivoContado, 2)
        Dim denominaciones = If(req.Denominaciones, New List(Of DenominacionConteoDTO))
        ' Null entries and entries with a quantity of zero or less are dropped. If nothing
        ' remains, the correction counts as having no breakdown: there is no sum check, no insert,
        ' and desglose is null.
        Dim ahora = denominaciones.Where(Function(d) d IsNot Nothing AndAlso d.Cantidad > 0).ToList()
        If ahora.Count > 0 Then
            ' si trae desglose, tiene que cuadrar con el contado: no se corrige a ciegas.
            Dim suma = ahora.Sum(Function(d) d.Subtotal)
            ' Both sides are compared at two decimals. For example, 3 × 200 + 1 × 50 must equal a
            ' count of 650.00.
            If Math.Round(suma, 2) <> contado Then _
                Throw New InvalidOperationException("El desglose suma " & FormatoPos.Moneda(suma) &
                    " y el contado dice " & FormatoPos.Moneda(contado) & ". Tienen que coincidir.")
        End If

        Dim res As New CorregirCorteResultadoDTO With {.ContadoNuevo = contado}
        Dim sucursalId As Integer, cajaId As Integer?
        ' The connection stays open after commit so the notice can be queued on it.
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    ' --- el corte ---
                    Dim estatus As String
                    Dim cajeraId As Integer, esperadoSis As Decimal
                    Dim ventaDocId As Long?, cierreAuto As Boolean
                    ' FOR UPDATE locks this session row until commit or rollback, so two
                    ' corrections of the same session run one after the other, and the second one
                    ' reads the first one's count as its previous count.
                    Using cmd As New Npgsql.NpgsqlCommand(
                        "SELECT estatus, sucursal_id, caja_id, usuario_apertura_id, COALESCE(efectivo_esperado,0), COALESCE(efectivo_contado,0),
                                COALESCE(diferencia,0), COALESCE(cierre_automatico,false), documento_cierre_id
                         FROM ven_caja_sesiones WHERE id=@id FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("Ese corte no existe.")
                            estatus = rd.GetString(0) : sucursalId = rd.GetInt32(1)
                            cajaId = If(rd.IsDBNull(2), CType(Nothing, Integer?), rd.GetInt32(2))
                            cajeraId = rd.GetInt32(3) : esperadoSis = rd.GetDecimal(4)
                            res.ContadoAnterior = rd.GetDecimal(5) : res.DiferenciaAnterior = rd.GetDecimal(6)
                            cierreAuto = rd.GetBoolean(7)
                            ventaDocId = If(rd.IsDBNull(8), CType(Nothing, Long?), rd.GetInt64(8))
                        End Using
                    End Using
                    ' Only closed sessions are corrected here. Open ones are settled by closing
                    ' them with the right count.
                    If estatus <> "CERRADA" Then Throw New InvalidOperationException(
                        "Ese turno todavia esta abierto: se corrige cerrandolo con el conteo correcto.")
                    ' Sessions closed automatically are refused here and in PuedeAjustarCorte.
                    If cierreAuto Then Throw New InvalidOperationException(
                        "Ese corte lo cerro el sistema solo (kiosco): no se corrige, se AUDITA contando el cajon.")
                    ' The cashier who opened the session cannot correct it.
                    If cajeraId = usuarioId Then Throw New InvalidOperationException(
                        "No puedes corregir tu propio corte: lo tiene que corregir un supervisor o gerente.")
                    ' A new count equal to the stored one, after rounding, is rejected, so every
                    ' saved correction moves money.
                    If contado = res.ContadoAnterior Then Throw New InvalidOperationException(
                        "El contado ya es " & FormatoPos.Moneda(contado) & ": no hay nada que corregir.")
                    ' por sucursal a la que tenga acceso quien corrige (con AccesoTodasSucursales no filtra).
                    SucursalPermitida(sucursalId)

                    ' The system expected amount is never changed here. For example, expected
                    ' 1000, previous count 980 and new count 950 give a new difference of -50.
                    res.DiferenciaNueva = contado - esperadoSis
                    ' Delta, not the difference, drives the treasury adjustment. Using the same
                    ' numbers, 950 - 980 = -30 leaves the drawer's repository. Delta is never
                    ' zero, because an unchanged count is rejected earlier.
                    Dim delta = contado - res.ContadoAnterior   ' cuánto entró (+) o salió (−) de la caja

                    ' --- el conteo del cierre. ---
                    ' el ciclo (diferencia = contado − esperado) manda: se deja la diferencia nueva y, si la
                    ' auditoría trajo desglose y el corte no tenía uno, queda guardado.
                    Using cmd As New Npgsql.NpgsqlCommand(
                        "UPDATE ven_caja_sesiones SET efectivo_contado=@c, diferencia=@d, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@c", contado)
                        cmd.Parameters.AddWithValue("@d", res.DiferenciaNueva)
                        cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' el documento del cierre lleva el contado real.
                    If ventaDocId IsNot Nothing Then
                        ' The closing document's total follows the corrected count when the
                        ' session has one.
                        Using cmd As New Npgsql.NpgsqlCommand(
                            "UPDATE ven_documentos SET total=@c, updated_at=CURRENT_TIMESTAMP WHERE id=@d", cn, tx)
                            cmd.Parameters.AddWithValue("@c", contado) : cmd.Parameters.AddWithValue("@d", ventaDocId.Value)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' The breakdown is written to the session only if it has none yet. An existing
                    ' breakdown is left as it was. The audit row's desglose column always holds
                    ' the one sent with this correction.
                    If ahora.Count > 0 Then
                        Dim yaTiene As Boolean
                        Using q As New Npgsql.NpgsqlCommand(
                            "SELECT EXISTS (SELECT 1 FROM ven_caja_sesiones_denominaciones WHERE caja_sesion_id=@s)", cn, tx)
                            q.Parameters.AddWithValue("@s", cajaSesionId) : yaTiene = CBool(q.ExecuteScalar())
                        End Using
                        If Not yaTiene Then
                            For Each d In ahora
                                Using cmd As New Npgsql.NpgsqlCommand(
                                    "INSERT INTO ven_caja_sesiones_denominaciones (caja_sesion_id, tipo, denominacion, cantidad, subtotal) VALUES (@s,@t,@den,@c,@sub)", cn, tx)
                                    cmd.Parameters.AddWithValue("@s", cajaSesionId) : cmd.Parameters.AddWithValue("@t", d.Tipo)
                                    cmd.Parameters.AddWithValue("@den", d.Denominacion) : cmd.Parameters.AddWithValue("@c", d.Cantidad)
                                    cmd.Parameters.AddWithValue("@sub", d.Subtotal) : cmd.ExecuteNonQuery()
                                End Using
                            Next
                        End If
                    End If

                    ' --- faltante a la cajera: se rehace con el conteo correcto ---
                    Dim canceladoId = PuenteOperativoPos.CancelarFaltantesDeCorte(cn, tx, cajaSesionId,
                        "Correccion del corte #" & cajaSesionId & ": " & motivo)
                    ' The charge is the negative of the new difference when it is below zero, and
                    ' zero otherwise. For example, expected 1000 and counted 950 gives -50 and a
                    ' charge of 50, while counted 1020 gives a charge of 0. The earlier charge is
                    ' cancelled before this call, and the call runs even when the amount is zero.
                    Dim nuevo = PuenteOperativoPos.CargarFaltanteACajera(cn, tx, cajaSesionId, cajeraId,
                        If(res.DiferenciaNueva < 0D, -res.DiferenciaNueva, 0D), "FALTANTE", Nothing)
                    Dim lineas As New List(Of String)
                    If canceladoId > 0 Then lineas.Add("se cancelo el cargo anterior a nomina")
                    If nuevo.Monto > 0D Then
                        lineas.Add("faltante de " & FormatoPos.Moneda(nuevo.Monto) & ": " & nuevo.Motivo)
                    ElseIf canceladoId = 0 Then
                        lineas.Add("sin faltante")
                    End If
                    res.Faltante = String.Join("; ", lineas)

                    ' --- ajuste del repositorio de la caja ---
                    Dim movTes = TesoreriaPos.RegistrarCorreccionLiquidacionCaja(cn, tx, sucursalId, cajaSesionId,
                        delta, usuarioId, ventaDocId, "Correccion del corte, sesion " & cajaSesionId)
                    ' The treasury call has three outcomes. 0 means the settlement is still
                    ' pending, so only the amount in transit is adjusted. Any other value is a
                    ' movement. Nothing means the register has no repository. The value, including
                    ' 0, is stored in tesoreria_movimiento_id.
                    res.Tesoreria = If(movTes.HasValue AndAlso movTes.Value = 0,
                        "La liquidacion sigue por recibir: se corrigio lo que va en camino (" & FormatoPos.MonedaConSigno(delta) & ").",
                        If(movTes.HasValue,
                           (If(delta > 0D, "Entraron ", "Salieron ") & FormatoPos.Moneda(Math.Abs(delta)) & " al repositorio de la caja."),
                           "La caja no tiene repositorio de tesoreria: no se movio dinero."))

                    ' --- auditoría: el rastro no se modifica ni se borra ---
                    Using cmd As New Npgsql.NpgsqlCommand(
                        "INSERT INTO ven_caja_correcciones_corte (caja_sesion_id, sucursal_id, caja_id, usuario_id, efectivo_esperado,
                            contado_anterior, contado_nuevo, diferencia_anterior, diferencia_nueva, motivo, desglose,
                            faltante, tesoreria_movimiento_id, maquina, ip_local)
                         VALUES (@s,@suc,@caja,@u,@esp,@ca,@cn,@da,@dn,@m,@des,@f,@tes,@maq,@ip) RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@s", cajaSesionId) : cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@caja", If(cajaId.HasValue, CType(cajaId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@esp", esperadoSis)
                        cmd.Parameters.AddWithValue("@ca", res.ContadoAnterior) : cmd.Parameters.AddWithValue("@cn", contado)
                        cmd.Parameters.AddWithValue("@da", res.DiferenciaAnterior) : cmd.Parameters.AddWithValue("@dn", res.DiferenciaNueva)
                        ' Text fields are cut to the column sizes: 400 for the reason and the
                        ' shortage summary, 100 for the machine, 45 for the IP.
                        cmd.Parameters.AddWithValue("@m", Left(motivo, 400))
                        cmd.Parameters.AddWithValue("@des", If(ahora.Count > 0,
                            System.Text.Json.JsonSerializer.Serialize(ahora), CType(DBNull.Value, Object)))
                        cmd.Parameters.AddWithValue("@f", Left(res.Faltante, 400))
                        cmd.Parameters.AddWithValue("@tes", If(movTes.HasValue, CType(movTes.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@maq", Left(If(Sesion.EquipoActual, ""), 100)) : cmd.Parameters.AddWithValue("@ip", Left(If(Sesion.IpActual, ""), 45))
                        res.CorreccionId = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using
                    ' Commit happens only after the audit row exists. Any exception rolls back
                    ' everything, including the cancelled and new shortage charges, because they
                    ' share cn and tx.
                    tx.Commit()
                Catch
                    ' Rollback comes first, then the same exception is rethrown unchanged.
                    tx.Rollback() : Throw
                End Try
            End Using
            ' The log entry is written after commit and outside the Try. If it throws, the
            ' correction is already saved and the exception still reaches the caller. It gets the
            ' full reason, not the 400-character cut.
            Bitacora.RegistrarBitacora("CORREGIR_CORTE", "ven_caja_sesiones", cajaSesionId,
                "Contado " & res.ContadoAnterior.ToString("N2") & " -> " & contado.ToString("N2") &
                ", diferencia " & res.DiferenciaAnterior.ToString("N2") & " -> " & res.DiferenciaNueva.ToString("N2") &
                ". Motivo: " & motivo)
            ' se audita lo que tú corregiste: se avisa al grupo de quién corrige, la caja y el nuevo resultado.
            Try
                ' The notice is best effort. Failures are only logged, and nothing is queued when
                ' no company is found for the branch.
                Dim empresaId = CajaPos.EmpresaDeSucursal(cn, sucursalId)
                If empresaId > 0 Then
                    TelegramPos.EncolarEn(cn, empresaId, "TES_CORTE_CAJA",
                        "<b>Correccion de corte</b>" & vbLf &
                        "Caja: " & TelegramPos.Escapar(CajaPos.NombreDeCaja(cn, cajaId)) & vbLf &
                        "Corrigio: " & TelegramPos.Escapar(CajaPos.NombreDeUsuario(cn, usuarioId)) & vbLf & vbLf &
                        "Contado: " & FormatoPos.Moneda(res.ContadoAnterior) & " -> " & FormatoPos.Moneda(contado) & vbLf &
                        "<b>Diferencia: " & FormatoPos.MonedaConSigno(res.DiferenciaNueva) & "</b>" & vbLf &
                        "Motivo: " & TelegramPos.Escapar(motivo), Math.Abs(res.DiferenciaNueva))
                End If
            Catch ex As Exception
                ' The correction is already committed at this point, so a failed notice does not
                ' undo it.
                Log.Warning(ex, "No se pudo encolar el aviso de la correccion del corte {Sesion}", cajaSesionId)
            End Try
        End Using
        Return res
    End Function

    ''' <summary>
    ''' ¿Puede este usuario ajustar el corte <paramref name="cajaSesionId"/>? Es la pregunta que hace la
    ''' cancelación de una venta en efectivo para saber si el corte se ajusta (si se puede) o si la
    ''' diferencia queda abierta para el cierre del ciclo (kiosco). Un corte que lo cerró el sistema en
    ''' automático no se "ajusta": esa falta siempre va a auditoría de personal sobre lo contado.
    ''' </summary>
    Public Function PuedeAjustarCorte(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                      cajaSesionId As Long, usuarioId As Integer) As Boolean
        ' This repeats Corregir's rules (permission, closed, not automatic, not the user's own
        ' session, branch access) but returns False instead of throwing. A missing session also
        ' returns False. It takes no lock; the lock is taken by the caller's next read.
        If Not Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoCorregirCorte) Then Return False
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT estatus, COALESCE(cierre_automatico,false), usuario_apertura_id, sucursal_id FROM ven_caja_sesiones WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return False
                If rd.GetString(0) <> "CERRADA" OrElse rd.GetBoolean(1) OrElse rd.GetInt32(2) = usuarioId Then Return False
                If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(rd.GetInt32(3)) _
                    Then Return False
            End Using
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Movimiento que la cancelación de una venta en efectivo (kiosco) le mete a la caja: sale el efectivo
    ''' que se regresó, entra el cargo a nómina de la cajera y el faltante vuelve a quedar como toca según
    ''' lo contado. La diferencia del corte cambia en la misma proporción que el esperado:
    ''' el faltante de la cajera se rehace al monto real con el trámite
    ''' formal de la auditoría (motivo y quién canceló). Todo en la transacción de la cancelación.
    ''' </summary>
    Friend Function AjustarCorteTrasCancelacion(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                                cajaSesionId As Long, documentoId As Long,
                                                folioTexto As String, motivo As String, usuarioId As Integer) As String
        ' The check runs inside the cancellation's transaction, so refusing throws and undoes the
        ' whole cancellation.
        If Not PuedeAjustarCorte(cn, tx, cajaSesionId, usuarioId) Then _
            Throw New InvalidOperationException(
                "No puedes ajustar ese corte: hace falta el permiso de corregir cortes y que el corte sea de otra persona.")
        Dim sucursalId As Integer, cajaId As Integer?, cajeraId As Integer
        Dim esperado As Decimal, contado As Decimal, difAnterior As Decimal
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT sucursal_id, caja_id, usuario_apertura_id, COALESCE(efectivo_esperado,0), COALESCE(efectivo_contado,0), COALESCE(diferencia,0) FROM ven_caja_sesiones WHERE id=@id FOR UPDATE",
            cn, tx)
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Using rd = cmd.ExecuteReader()
                rd.Read()
                sucursalId = rd.GetInt32(0) : cajaId = If(rd.IsDBNull(1), CType(Nothing, Integer?), rd.GetInt32(1))
                cajeraId = rd.GetInt32(2) : esperado = rd.GetDecimal(3) : contado = rd.GetDecimal(4) : difAnterior = rd.GetDecimal(5)
            End Using
        End Using
        ' Solo el efectivo de ESA venta que sigue vigente en la sesión: el ticket completo puede traer cobros
        ' con tarjeta, que no tocan el cajón y por tanto no son faltante.
        Dim efectivoCancelado As Decimal = 0D
        ' Only VIGENTE cash-sale income rows of this document in this session are cancelled. Their
        ' amounts are added together. Running it a second time finds no rows and throws below, so
        ' the same sale cannot reduce the expected amount twice.
        Using cmd As New Npgsql.NpgsqlCommand(
            "UPDATE ven_caja_movimientos SET estatus='CANCELADO', cancelado_por_usuario_id=@u, cancelado_en=CURRENT_TIMESTAMP, motivo_cancelacion=@m
             WHERE caja_sesion_id=@s AND documento_id=@d AND naturaleza='INGRESO' AND tipo_movimiento='VENTA_EFECTIVO' AND estatus='VIGENTE'
             RETURNING importe", cn, tx)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.Parameters.AddWithValue("@m", Left("Cancelacion de " & folioTexto & ": el efectivo no entro; se ajusta el corte", 200))
            cmd.Parameters.AddWithValue("@s", cajaSesionId) : cmd.Parameters.AddWithValue("@d", documentoId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    efectivoCancelado += rd.GetDecimal(0)
                End While
            End Using
        End Using
        If efectivoCancelado <= 0D Then _
            Throw New InvalidOperationException("Esa venta no tiene efectivo vigente en el corte #" & cajaSesionId & ": no hay nada que ajustar.")

        ' el esperado y la diferencia del corte se ajustan en la misma proporción que el movimiento que se quitó.
        Dim esperadoNuevo = esperado - efectivoCancelado
        Dim difNueva = contado - esperadoNuevo
        Using cmd As New Npgsql.NpgsqlCommand(
            "UPDATE ven_caja_sesiones SET efectivo_esperado=@e, diferencia=@d, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@e", esperadoNuevo) : cmd.Parameters.AddWithValue("@d", difNueva)
            cmd.Parameters.AddWithValue("@id", cajaSesionId) : cmd.ExecuteNonQuery()
        End Using
        ' el faltante de la cajera se rehace al monto real. Como quien cancela es una cuadrada (gerente), el
        ' cargo queda en la sesión misma (auditoría) y no se borra, así que el rastro del primer faltante
        ' queda visible aquí mismo.
        Dim motivoAjuste = "Cancelacion de " & folioTexto & " (" & FormatoPos.Moneda(efectivoCancelado) & " que no entraron al cajon): " & motivo
        Dim canceladoId = PuenteOperativoPos.CancelarFaltantesDeCorte(cn, tx, cajaSesionId,
            "Ajuste del corte #" & cajaSesionId & ": " & motivoAjuste)
        Dim nuevo = PuenteOperativoPos.CargarFaltanteACajera(cn, tx, cajaSesionId, cajeraId,
            If(difNueva < 0D, -difNueva, 0D), "FALTANTE", Nothing)
        Dim lineas As New List(Of String)
        If canceladoId > 0 Then lineas.Add("se cancelo el cargo anterior a nomina de " & FormatoPos.Moneda(-difAnterior))
        If nuevo.Monto > 0D Then
            lineas.Add("faltante de " & FormatoPos.Moneda(nuevo.Monto) & ": " & nuevo.Motivo)
        ElseIf canceladoId = 0 Then
            lineas.Add("sin faltante")
        End If
        Dim resumen = String.Join("; ", lineas)
        ' el trámite formal en el historial de correcciones del corte: lo puede ver quien cheque el corte más adelante.
        Using cmd As New Npgsql.NpgsqlCommand(
            "INSERT INTO ven_caja_correcciones_corte (caja_sesion_id, sucursal_id, caja_id, usuario_id, efectivo_esperado, contado_anterior, contado_nuevo,
                diferencia_anterior, diferencia_nueva, motivo, faltante, maquina, ip_local)
             VALUES (@s,@suc,@caja,@u,@esp,@c,@c,@da,@dn,@m,@f,@maq,@ip)", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId) : cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@caja", If(cajaId.HasValue, CType(cajaId.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@esp", esperadoNuevo)
            ' Both count columns get @c, because a cancellation changes the expected amount, not
            ' the cash counted.
            cmd.Parameters.AddWithValue("@c", contado) : cmd.Parameters.AddWithValue("@da", difAnterior) : cmd.Parameters.AddWithValue("@dn", difNueva)
            cmd.Parameters.AddWithValue("@m", Left(motivoAjuste, 400)) : cmd.Parameters.AddWithValue("@f", Left(resumen, 400))
            cmd.Parameters.AddWithValue("@maq", Left(If(Sesion.EquipoActual, ""), 100)) : cmd.Parameters.AddWithValue("@ip", Left(If(Sesion.IpActual, ""), 45))
            cmd.ExecuteNonQuery()
        End Using
        Return "Corte #" & cajaSesionId & " ajustado: esperado " & FormatoPos.Moneda(esperado) & " -> " &
               FormatoPos.Moneda(esperadoNuevo) & ", diferencia " & FormatoPos.MonedaConSigno(difAnterior) & " -> " &
               FormatoPos.MonedaConSigno(difNueva) & "; " & resumen
    End Function

    Private Sub SucursalPermitida(sucursalId As Integer)
        If Not Sesion.AccesoTodasSucursales AndAlso Not Sesion.SucursalesPermitidas.Contains(sucursalId) Then _
            Throw New InvalidOperationException("Ese corte es de una sucursal a la que no tienes acceso.")
    End Sub

    ''' <summary>Historial de correcciones de un corte, de la más reciente a la más antigua, para desplegarlo.</summary>
    Public Function ObtenerCorrecciones(cajaSesionId As Long) As DataTable
        Dim dt As New DataTable()
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' Newest first. The id breaks ties between rows with the same date.
            Using da As New Npgsql.NpgsqlDataAdapter(
                "SELECT c.id, c.fecha, COALESCE(u.nombre,'') corrigio, c.efectivo_esperado, c.contado_anterior, c.contado_nuevo,
                        c.diferencia_anterior, c.diferencia_nueva, c.motivo, COALESCE(c.faltante,'') faltante,
                        COALESCE(c.maquina,'') maquina
                 FROM ven_caja_correcciones_corte c LEFT JOIN sis_usuarios u ON u.id = c.usuario_id
                 WHERE c.caja_sesion_id=@s ORDER BY c.fecha DESC, c.id DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@s", cajaSesionId) : da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module

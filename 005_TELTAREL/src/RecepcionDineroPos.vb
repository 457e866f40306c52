Imports Npgsql
Imports NpgsqlTypes
''' <summary>La otra mitad del envio de dinero: lo que recibe el otro lado.
''' Mientras el dinero va en transito no se acredita en el destino; al recibirse,
''' entra a la cuenta destino lo que se conto.
'''
''' <para>Lo que se manda se <paramref name="contado"/> al recibir. Si cuadra, sale
''' saldado; si no, se registra el faltante o el sobrante con su motivo. El
''' faltante se carga a nomina de quien lo entrego si el destino lo permite, o
''' queda pendiente por aclarar. El dinero lo recibe el responsable de la cuenta
''' destino o un autorizado de ella.</para>
'''
''' <para>Todo en <b>una sola transaccion</b> con el envio bloqueado y comparando
''' el estado que trajo el SELECT: dos personas no pueden recibir la misma partida
''' dos veces, ni una recepcion se abre paso a media anulacion. El acreditado al
''' destino queda en la misma <c>BeginTransaction</c>: o se registra todo o no se
''' registra nada.</para>
''' </summary>
Public Module RecepcionDineroPos

    Public Const EnTransito As String = "EN_TRANSITO"
    Public Const Recibido As String = "RECIBIDO"
    Public Const Anulado As String = "ANULADO"

    ''' <summary>
    ''' Column order is fixed because Leer reads by position. The last two columns choose the origin
    ''' label and the person in charge: the cash shift, then the origin account, then the sender.
    ''' This follows the same order as the cajaAbrio lookup in Recibir.
    ''' </summary>
    Private Const SqlEnvio As String =
        "
SELECT e.id, e.tipo_movimiento, e.destino_repositorio_id, COALESCE(d.nombre,''), e.importe, COALESCE(e.concepto,''),
       COALESCE(ue.nombre::text,''), e.enviado_en, e.estado, e.contado, e.diferencia, COALESCE(e.motivo,''),
       COALESCE(ur.nombre::text,''), e.recibido_en, COALESCE(e.faltante_resultado,''),
       CASE WHEN e.caja_sesion_id IS NOT NULL THEN 'Caja ' || COALESCE(c.codigo,'') || ' (turno #' || e.caja_sesion_id || ', ' || COALESCE(uc.nombre::text,'') || ')'
            WHEN o.id IS NOT NULL THEN o.nombre ELSE '' END,
       COALESCE(CASE WHEN e.caja_sesion_id IS NOT NULL THEN uc.nombre::text ELSE uo.nombre::text END, ue.nombre::text, '')
  FROM tes_envios_dinero e
  LEFT JOIN tes_repositorios_financieros d ON d.id = e.destino_repositorio_id
  LEFT JOIN tes_repositorios_financieros o ON o.id = e.origen_repositorio_id
  LEFT JOIN sis_usuarios uo ON uo.id = o.responsable_usuario_id
  LEFT JOIN ven_caja_sesiones s ON s.id = e.caja_sesion_id
  LEFT JOIN cat_cajas c ON c.id = s.caja_id
  LEFT JOIN sis_usuarios uc ON uc.id = s.usuario_apertura_id
  LEFT JOIN sis_usuarios ue ON ue.id = e.enviado_por
  LEFT JOIN sis_usuarios ur ON ur.id = e.recibido_por "

    ''' <summary>Si el repositorio recibe solo con validacion, no entrega a un
    ''' proveedor y es de efectivo: entonces el dinero que se le manda queda en
    ''' transito hasta que alguien lo reciba.</summary>
    Friend Function RecibeConValidacion(cn As NpgsqlConnection,
            tx As NpgsqlTransaction, repositorioId As Integer) As Boolean
        Using cmd = New NpgsqlCommand(
            "SELECT recibe_con_validacion AND entrega_a_proveedor_id IS NULL AND tipo IN ('EFECTIVO','CAJA_EFECTIVO_SUCURSAL') FROM tes_repositorios_financieros WHERE id=@r", cn, tx)
            cmd.Parameters.AddWithValue("@r", repositorioId)
            Dim v = cmd.ExecuteScalar()
            ' An unknown id returns no row, and a NULL flag yields NULL. Both count as False.
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CBool(v)
        End Using
    End Function

    ''' <summary>Si las dos cuentas tienen como responsable a la misma
    ''' persona.</summary>
    Friend Function MismoResponsable(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            origenId As Integer?, destinoId As Integer) As Boolean
        ' With no origin there is nothing to compare. A NULL responsible user never counts as a
        ' match.
        If Not origenId.HasValue Then Return False
        Using cmd = New NpgsqlCommand(
            "SELECT COUNT(*) FROM tes_repositorios_financieros o JOIN tes_repositorios_financieros d ON d.id=@d WHERE o.id=@o AND o.responsable_usuario_id IS NOT NULL AND o.responsable_usuario_id = d.responsable_usuario_id", cn, tx)
            cmd.Parameters.AddWithValue("@o", origenId.Value)
            cmd.Parameters.AddWithValue("@d", destinoId)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>Guarda el envio que comienza; nace en transito. No acredita nada
    ''' al destino: la recepcion lo lleva al saldo de la cuenta.</summary>
    Friend Function Enviar(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            tipoMovimiento As String, destinoId As Integer, origenId As Integer?,
            importe As Decimal, documentoId As Long?, concepto As String,
            usuarioId As Integer, cajaSesionId As Long?, cajaMovimientoId As Long?) As Long
        Using cmd = New NpgsqlCommand(
            "INSERT INTO tes_envios_dinero (tipo_movimiento, destino_repositorio_id, origen_repositorio_id, caja_sesion_id, caja_movimiento_id, importe, documento_id, concepto, enviado_por) VALUES (@t, @d, @o, @s, @m, @i, @doc, @c, @u) RETURNING id", cn, tx)
            cmd.Parameters.AddWithValue("@t", tipoMovimiento)
            cmd.Parameters.AddWithValue("@d", destinoId)
            cmd.Parameters.Add(New NpgsqlParameter("@o", NpgsqlDbType.Integer) With {.Value = If(origenId.HasValue, CObj(origenId.Value), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@s", NpgsqlDbType.Bigint) With {.Value = If(cajaSesionId.HasValue, CObj(cajaSesionId.Value), DBNull.Value)})
            cmd.Parameters.Add(New NpgsqlParameter("@m", NpgsqlDbType.Bigint) With {.Value = If(cajaMovimientoId.HasValue, CObj(cajaMovimientoId.Value), DBNull.Value)})
            ' Amounts are stored to two decimals.
            cmd.Parameters.AddWithValue("@i", Math.Round(importe, 2))
            cmd.Parameters.Add(New NpgsqlParameter("@doc", NpgsqlDbType.Bigint) With {.Value = If(documentoId.HasValue, CObj(documentoId.Value), DBNull.Value)})
            ' A blank concept is stored as NULL, and a longer one is cut to 200 characters.
            cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlDbType.Varchar) With {.Value = If(String.IsNullOrWhiteSpace(concepto), CObj(DBNull.Value), CObj(Left(concepto, 200)))})
            ' A non-positive user id leaves enviado_por NULL, and Recibir then cannot fall back on
            ' the sender when looking for who to charge.
            cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlDbType.Integer) With {.Value = If(usuarioId > 0, CObj(usuarioId), DBNull.Value)})
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Si la cajera cancela un movimiento de caja cuyo efectivo aun esta
    ''' en transito y no lo ha recibido nadie, se anula ese envio: el efectivo no
    ''' se fue, siguio en sus manos. La anulacion lo deja como historia; la
    ''' justificacion queda en el motivo. Devuelve el destino del envio anulado, o
    ''' Nothing si no habia nada en transito que tocar.</summary>
    Friend Function AnularEnTransito(cn As NpgsqlConnection, tx As NpgsqlTransaction,
            cajaSesionId As Long, cajaMovimientoId As Long,
            usuarioId As Integer, motivo As String) As Integer?
        ' The state condition means only an unreceived envio is cancelled. recibido_por and
        ' recibido_en record who cancelled it and when. The motive gets a fixed prefix and is cut
        ' to 300 characters, so a long motive loses its end.
        Using cmd = New NpgsqlCommand(
            "UPDATE tes_envios_dinero SET estado='ANULADO', motivo=@mot, recibido_por=@u, recibido_en=CURRENT_TIMESTAMP WHERE caja_sesion_id=@s AND caja_movimiento_id=@m AND estado='EN_TRANSITO' RETURNING destino_repositorio_id", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            cmd.Parameters.AddWithValue("@m", cajaMovimientoId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.Parameters.AddWithValue("@mot", Left("Cancelado en la caja antes de recibirse: " & motivo, 300))
            Dim r = cmd.ExecuteScalar()
            ' No row in transit gives Nothing, and the caller must then leave the destination
            ' untouched.
            If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
            Return Convert.ToInt32(r)
        End Using
    End Function

    ''' <summary>La liquidacion del turno que va en transito se corrige cuando
    ''' cambia lo de la caja: su importe sube o baja en <paramref name="delta"/>,
    ''' sin quedar negativo, y no se crea otro envio. Devuelve si habia algo en
    ''' transito que corregir.</summary>
    Friend Function CorregirLiquidacionEnTransito(cn As NpgsqlConnection,
            tx As NpgsqlTransaction, cajaSesionId As Long, delta As Decimal) As Boolean
        ' Only the oldest in-transit LIQUIDACION_CAJA of the shift is adjusted, and it is locked
        ' while doing so. If the new amount would go below zero, no row changes and False is
        ' returned, the same as when nothing is in transit. For example, an amount of 800.00 with
        ' a delta of -1000.00 is not applied.
        Using cmd = New NpgsqlCommand(
            "UPDATE tes_envios_dinero SET importe = importe + @d WHERE id = (SELECT id FROM tes_envios_dinero WHERE caja_sesion_id=@s AND tipo_movimiento='LIQUIDACION_CAJA' AND estado='EN_TRANSITO' ORDER BY id LIMIT 1 FOR UPDATE) AND importe + @d >= 0", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            cmd.Parameters.AddWithValue("@d", Math.Round(delta, 2))
            Return cmd.ExecuteNonQuery() = 1
        End Using
    End Function

    ''' <summary>
    ''' Positions must match SqlEnvio. Text columns are COALESCEd there and can be read directly;
    ''' contado, diferencia and recibido_en are NULL until the envio is received.
    ''' </summary>
    Private Function Leer(dr As NpgsqlDataReader) As EnvioDineroDTO
        Dim tipo As String = dr.GetString(1)
        Return New EnvioDineroDTO With {
            .Id = dr.GetInt64(0), .TipoMovimiento = tipo, .Tipo = NombreTipo(tipo),
            .DestinoId = dr.GetInt32(2), .Destino = dr.GetString(3),
            .Importe = dr.GetDecimal(4), .Concepto = dr.GetString(5),
            .EnviadoPor = dr.GetString(6), .EnviadoEn = dr.GetDateTime(7),
            .Estado = dr.GetString(8),
            .Contado = If(dr.IsDBNull(9), CType(Nothing, Decimal?), dr.GetDecimal(9)),
            .Diferencia = If(dr.IsDBNull(10), CType(Nothing, Decimal?), dr.GetDecimal(10)),
            .Motivo = dr.GetString(11),
            .RecibidoPor = dr.GetString(12),
            .RecibidoEn = If(dr.IsDBNull(13), CType(Nothing, Date?), dr.GetDateTime(13)),
            .FaltanteResultado = dr.GetString(14),
            .Origen = dr.GetString(15),
            .Responsable = dr.GetString(16)}
    End Function

    ''' <summary>
    ''' Unknown codes come back unchanged so new movement types still display.
    ''' </summary>
    Public Function NombreTipo(tipoMovimiento As String) As String
        Select Case tipoMovimiento
            Case "LIQUIDACION_CAJA" : Return "Corte de caja"
            Case "RETIRO_CAJA" : Return "Retiro de caja"
            Case "TRASPASO" : Return "Traspaso"
            Case "ENTREGA_EFECTIVO_ENTRADA" : Return "Entrega"
            Case Else : Return tipoMovimiento
        End Select
    End Function

    ''' <summary>Lo que va en transito y le corresponde recibir a este usuario
    ''' (responsable o autorizado del destino): lo mas reciente arriba.</summary>
    Public Function PorRecibir(usuarioId As Integer) As List(Of EnvioDineroDTO)
        Dim lista As New List(Of EnvioDineroDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd = New NpgsqlCommand(SqlEnvio &
                " WHERE e.estado='EN_TRANSITO' AND (d.responsable_usuario_id=@u OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id=d.id AND a.usuario_id=@u)) " &
                " ORDER BY e.enviado_en DESC, e.id DESC", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Leer(dr))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Los envios de un rango de fechas: en transito, recibidos y anulados
    ''' a la vez. <paramref name="estado"/> vacio trae todo.</summary>
    Public Function Consultar(usuarioId As Integer, desde As Date, hasta As Date,
            Optional estado As String = "") As List(Of EnvioDineroDTO)
        Dim lista As New List(Of EnvioDineroDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' El que vigila los repositorios o movimientos de otros ve todos.
            Dim vigilancia = Sesion.UsuarioTienePermiso(cn, usuarioId, "tesRepositoriosAjenos") _
                OrElse Sesion.UsuarioTienePermiso(cn, usuarioId, "tesMovimientos")
            Using cmd = New NpgsqlCommand(SqlEnvio &
                " WHERE e.enviado_en >= @de AND e.enviado_en < @a AND (@est = '' OR e.estado = @est) " &
                "   AND (@todos OR d.responsable_usuario_id=@u OR o.responsable_usuario_id=@u OR s.usuario_apertura_id=@u " &
                "        OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id=d.id AND a.usuario_id=@u)) " &
                " ORDER BY e.enviado_en DESC, e.id DESC", cn)
                cmd.Parameters.AddWithValue("@de", desde.Date)
                ' The upper bound is exclusive and falls on the day after hasta, so the last day
                ' is included in full. Equal desde and hasta return that one day.
                cmd.Parameters.AddWithValue("@a", hasta.Date.AddDays(1))
                ' The state filter is trimmed and upper-cased, and Nothing or blank becomes the
                ' empty string, which the SQL treats as no filter.
                cmd.Parameters.AddWithValue("@est", (If(estado, "")).Trim().ToUpperInvariant())
                cmd.Parameters.AddWithValue("@todos", vigilancia)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Leer(dr))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Recibe lo que va en transito: <paramref name="contado"/> lo que se
    ''' pudo contar en la mano, <paramref name="motivo"/> lo que falta y por que, y
    ''' <paramref name="usuarioId"/> quien recibe.</summary>
    Public Function Recibir(envioId As Long, contado As Decimal,
            motivo As String, usuarioId As Integer) As RecepcionDineroResultadoDTO

        ' Rounding happens before the sign check, so a tiny negative such as -0.004 becomes zero
        ' and is accepted.
        contado = Math.Round(contado, 2)
        If contado < 0 Then Throw New InvalidOperationException("Lo contado no puede ser negativo.")

        Dim resultado As New RecepcionDineroResultadoDTO With {.EnvioId = envioId}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim tipo = "", concepto = "", destinoNombre = ""
                    Dim destinoId As Integer, importe As Decimal
                    Dim usaNomina As Boolean, recibeValida As Boolean
                    Dim origenId As Integer?, cajaSesionId As Long?
                    Dim documentoId As Long?

                    ' Candado pesimista + estado presente, todo en un paso: si esta en
                    ' transito aqui queda bloqueado hasta que esta transaccion termine;
                    ' cualquier otra recepcion o anulacion espera y, al ver que ya no
                    ' esta en transito, desiste. La cajera que lo anula y el
                    ' destinatario que lo recibe no pueden cerrarlo a la vez.
                    ' El dinero lo recibe el responsable de la cuenta destino o un
                    ' autorizado de ella.
                    Dim cajaAbrio = 0, provId = 0 : Dim estadoPresente As String
                    ' FOR UPDATE OF e locks only the envio row, not the destination account. Under
                    ' PostgreSQL's default read-committed level, a second caller blocked here sees
                    ' the row as it stands after the first transaction commits. So it reads
                    ' RECIBIDO or ANULADO and throws instead of crediting twice.
                    Using cmd = New NpgsqlCommand(
                        "SELECT e.tipo_movimiento, e.destino_repositorio_id, e.origen_repositorio_id, e.caja_sesion_id, e.importe, e.documento_id, COALESCE(e.concepto,'')," &
                        "        d.nombre, d.faltante_recepcion_a_nomina," &
                        "        (d.responsable_usuario_id = @u OR EXISTS (SELECT 1 FROM tes_repositorio_autorizados a WHERE a.repositorio_id = d.id AND a.usuario_id = @u))," &
                        "        COALESCE((SELECT s.usuario_apertura_id FROM ven_caja_sesiones s WHERE s.id = e.caja_sesion_id)," &
                        "                 (SELECT o.responsable_usuario_id FROM tes_repositorios_financieros o WHERE o.id = e.origen_repositorio_id), e.enviado_por, 0)," &
                        "        COALESCE(e.enviado_por, 0), e.estado " &
                        "  FROM tes_envios_dinero e JOIN tes_repositorios_financieros d ON d.id = e.destino_repositorio_id" &
                        " WHERE e.id=@id FOR UPDATE OF e", cn, tx)
                        cmd.Parameters.AddWithValue("@id", envioId)
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then Throw New InvalidOperationException("Ese envio no existe.")
                            estadoPresente = dr.GetString(12)
                            If estadoPresente <> EnTransito Then _
                                Throw New InvalidOperationException("Ese envio ya se " & If(estadoPresente = Recibido, "recibio", "anulo") & ".")
                            tipo = dr.GetString(0) : destinoId = dr.GetInt32(1)
                            origenId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2))
                            cajaSesionId = If(dr.IsDBNull(3), CType(Nothing, Long?), dr.GetInt64(3))
                            importe = dr.GetDecimal(4)
                            documentoId = If(dr.IsDBNull(5), CType(Nothing, Long?), dr.GetInt64(5))
                            concepto = dr.GetString(6) : destinoNombre = dr.GetString(7)
                            ' Column 9 is NULL, not false, when the destination has no responsible
                            ' user and the receiver is not authorized, because NULL = @u OR false
                            ' yields NULL. IsDBNull must be checked before GetBoolean.
                            usaNomina = dr.GetBoolean(8) : recibeValida = (Not dr.IsDBNull(9) AndAlso dr.GetBoolean(9))
                            ' cajaAbrio is whoever is charged for a shortfall: the shift opener
                            ' first, then the origin's responsible user, then the sender, else 0.
                            ' Zero means nobody is known, so the shortfall can only stay
                            ' PENDIENTE.
                            cajaAbrio = dr.GetInt32(10) : provId = dr.GetInt32(11)
                        End Using
                    End Using

                    ' Permission is checked after the state check, so an envio already closed
                    ' reports that first, whatever the caller's rights.
                    If Not recibeValida Then
                        Throw New InvalidOperationException("Este dinero lo recibe el responsable o un autorizado de '" & destinoNombre & "'.")
                    End If

                    ' A positive difference is a shortfall and a negative one is a surplus. For
                    ' example, 1500.00 sent and 1450.00 counted gives 50.00 short. Counting
                    ' 1520.00 gives -20.00, shown as "Sobraron 20.00".
                    Dim diferencia = Math.Round(importe - contado, 2)
                    ' Si lo contado no cuadra con lo enviado, el motivo es obligatorio.
                    If diferencia <> 0D AndAlso String.IsNullOrWhiteSpace(motivo) Then
                        Throw New InvalidOperationException(
                            "Contaste " & FormatoPos.MonedaConSigno(contado) &
                            " y se enviaron " & FormatoPos.MonedaConSigno(importe) & ". Escribe el motivo de la diferencia.")
                    End If

                    Dim movId As Long = 0
                    ' When nothing was counted, nothing is credited and movId stays 0, so
                    ' movimiento_id is stored as NULL. The whole amount then becomes the
                    ' shortfall.
                    If contado > 0 Then
                        ' The credit is always the counted amount, never the amount sent, so a
                        ' surplus enters in full. When the amounts differ, both figures are
                        ' appended to the concept, and the text is cut to 200 characters.
                        movId = TesoreriaPos.AcreditarRecibido(cn, tx, tipo, destinoId, origenId,
                            contado, documentoId, If(diferencia = 0D, concepto,
                            Left(concepto & " (enviado " & FormatoPos.Moneda(importe) &
                            ", recibido " & FormatoPos.Moneda(contado) & ")", 200)), usuarioId, cajaSesionId)
                    End If

                    ' El faltante va a nomina solo si el destino lo permite y se sabe
                    ' quien lo entrego; si no, queda pendiente por aclarar.
                    Dim faltanteDestino As String = Nothing, faltanteResultado As String = Nothing
                    Dim prestamoId As Long? = Nothing
                    If diferencia > 0D Then
                        Dim ref = "recepcion #" & envioId & " a " & destinoNombre &
                                  If(cajaSesionId.HasValue, ", turno #" & cajaSesionId.Value, "")
                        ' A shortfall is only charged to payroll when the destination allows it
                        ' and a person is known. Without a cash shift, GetValueOrDefault passes 0
                        ' as the shift id.
                        If usaNomina AndAlso cajaAbrio > 0 Then
                            Dim r = PuenteOperativoPos.CargarFaltanteACajera(cn, tx,
                                cajaSesionId.GetValueOrDefault(), cajaAbrio, diferencia, "FALTANTE_RECEPCION", ref)
                            faltanteDestino = "NOMINA" : faltanteResultado = r.Motivo
                            If r.ReferenciaId > 0 Then prestamoId = r.ReferenciaId
                        Else
                            faltanteDestino = "PENDIENTE"
                            ' With an unknown person, the text names "quien lo envio" instead of a
                            ' user.
                            faltanteResultado = "Faltante de " & FormatoPos.MonedaConSigno(diferencia) & " por aclarar, a cargo de " & NombreUsuario(cn, tx, cajaAbrio) & "."
                        End If
                    End If

                    Using cmd = New NpgsqlCommand(
                        "UPDATE tes_envios_dinero SET estado='RECIBIDO', contado=@c, diferencia=@d, motivo=@m, recibido_por=@u, recibido_en=CURRENT_TIMESTAMP, movimiento_id=@mov, faltante_destino=@fd, faltante_prestamo_id=@fp, faltante_resultado=@fr WHERE id=@id AND estado='EN_TRANSITO'", cn, tx)
                        cmd.Parameters.AddWithValue("@c", contado)
                        cmd.Parameters.AddWithValue("@d", diferencia)
                        cmd.Parameters.Add(New NpgsqlParameter("@m", NpgsqlDbType.Varchar) With {.Value = If(Not String.IsNullOrWhiteSpace(motivo), CObj(Left(motivo.Trim(), 300)), CObj(DBNull.Value))})
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        cmd.Parameters.Add(New NpgsqlParameter("@mov", NpgsqlDbType.Bigint) With {.Value = If(movId > 0, CObj(movId), DBNull.Value)})
                        cmd.Parameters.Add(New NpgsqlParameter("@fd", NpgsqlDbType.Varchar) With {.Value = If(faltanteDestino IsNot Nothing, CObj(faltanteDestino), DBNull.Value)})
                        cmd.Parameters.Add(New NpgsqlParameter("@fp", NpgsqlDbType.Bigint) With {.Value = If(prestamoId.HasValue, CObj(prestamoId.Value), DBNull.Value)})
                        cmd.Parameters.Add(New NpgsqlParameter("@fr", NpgsqlDbType.Varchar) With {.Value = If(faltanteResultado IsNot Nothing, CObj(Left(faltanteResultado, 300)), CObj(DBNull.Value))})
                        cmd.Parameters.AddWithValue("@id", envioId)
                        ' This is the second guard behind the lock. The update only applies while
                        ' the row is still EN_TRANSITO, and any count other than one row aborts
                        ' the whole transaction, including the credit already made.
                        If cmd.ExecuteNonQuery() <> 1 Then _
                            Throw New InvalidOperationException("El envio cambio mientras se recibia.")
                    End Using

                    tx.Commit()
                    resultado.Entro = contado
                    resultado.Diferencia = diferencia
                    resultado.Destino = destinoNombre
                    ' The possible results are NOMINA or PENDIENTE for a shortfall, SOBRANTE for a
                    ' negative difference, and NINGUNO when the count matches.
                    resultado.FaltanteDestino = If(faltanteDestino, If(diferencia < 0D, "SOBRANTE", "NINGUNO"))
                    resultado.Mensaje = "Entraron " & FormatoPos.MonedaConSigno(contado) & " a " & destinoNombre & "." &
                        If(diferencia > 0D, " " & faltanteResultado, If(diferencia < 0D, " Sobraron " & FormatoPos.MonedaConSigno(-diferencia) & ": entraron con lo contado.", ""))
                    Bitacora.RegistrarBitacora("RECEPCION_DINERO", "tes_envios_dinero", envioId,
                        NombreTipo(tipo) & ": enviado " & FormatoPos.Moneda(importe) & ", recibido " & FormatoPos.Moneda(contado) & " en " & destinoNombre & If(diferencia <> 0D, " (" & motivo & ")", ""))
                    Return resultado
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    Private Function NombreUsuario(cn As NpgsqlConnection, tx As NpgsqlTransaction, usuarioId As Integer) As String
        ' Zero or a missing user falls back to the generic sender label.
        If usuarioId <= 0 Then Return "quien lo envio"
        Using cmd = New NpgsqlCommand("SELECT COALESCE(nombre::text, usuario::text) FROM sis_usuarios WHERE id=@u", cn, tx)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim r = cmd.ExecuteScalar()
            Return If(r Is Nothing OrElse IsDBNull(r), "quien lo envio", Convert.ToString(r))
        End Using
    End Function

End Module

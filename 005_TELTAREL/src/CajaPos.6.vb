Imports Npgsql
Imports Serilog

Partial Public Module CajaPos

    ' =========================================================================
    '  CERRAR CAJA
    '
    '  Calcula el efectivo esperado, registra el cierre y carga el faltante a
    '  la cajera que abrio el turno (Puente Operativo). Despues liquida el
    '  efectivo con tesoreria y avisa del corte.
    ' =========================================================================
    Public Function CerrarCaja(cajaSesionId As Long, usuarioId As Integer,
                               efectivoContado As Decimal, observaciones As String,
                               Optional denominaciones As List(Of DenominacionConteoDTO) = Nothing,
                               Optional fichaCajaAjena As String = Nothing,
                               Optional fichaDiferencia As String = Nothing,
                               Optional automatica As Boolean = False,
                               Optional desdeSupervision As Boolean = False,
                               Optional fichaCierre As String = Nothing,
                               Optional contingencia As ContingenciaTurnoDTO = Nothing) As Long
        ' The opener is read outside the transaction. It decides the other-cashier check at 61 and
        ' who is charged the shortage at 259.
        Dim usuarioAperturaId = ObtenerUsuarioAperturaSesion(cajaSesionId)
        Dim fechaCierreSC As DateTime? = Nothing

        ' Terminal de la contingencia normalizada: trim + lowercase.
        Dim terminalCont As String = If(contingencia Is Nothing, Nothing, If(contingencia.Terminal, "").Trim().ToLowerInvariant())

        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using tx = conn.BeginTransaction()
                Try
                    ' Marca local a la transaccion que permite el UPDATE que pone
                    ' estatus='CERRADA'.
                    Using cmdMark As New NpgsqlCommand("SELECT set_config('teltarel.cierre_turno', 'on', true)", conn, tx)
                        ' The third argument True makes the setting local to this transaction, so
                        ' commit or rollback discards it. It must run before the UPDATE that sets
                        ' estatus='CERRADA'.
                        cmdMark.ExecuteNonQuery()
                    End Using

                    ' ¿Puede autorizarse solo? Nunca en un cierre automatico. Si no:
                    '  (1) trae una ficha de cierre, que se consume aqui;
                    '  (2) es administrador o supervisor de la sucursal de la caja;
                    '  (3) tiene el permiso "posCerrarTurnoSinClave".
                    Dim puedeAutorizarse As Boolean = False
                    Dim permisoAmplio As Boolean = False
                    ' The first matching branch wins. A supplied ficha is consumed even when the
                    ' user is also an administrator or supervisor. Only the third branch sets
                    ' permisoAmplio, so only that path records a self-authorization at 164. An
                    ' automatic close never self-authorizes.
                    If Not automatica AndAlso Not String.IsNullOrWhiteSpace(fichaCierre) Then
                        FichasAutorizacionPos.ConsumirOFallar(conn, tx, fichaCierre, usuarioId,
                                                              "CIERRE_CAJA", "ven_caja_sesiones", cajaSesionId.ToString)
                        puedeAutorizarse = True
                    ElseIf Not automatica AndAlso (Sesion.EsAdministradorPerfil OrElse
                       EsSupervisorCaja(usuarioId, SucursalDeLaSesion(conn, tx, cajaSesionId))) Then
                        puedeAutorizarse = True
                    ElseIf Not automatica AndAlso Sesion.TienePermiso("posCerrarTurnoSinClave") Then
                        puedeAutorizarse = True
                        permisoAmplio = True
                    End If

                    ' Closing a shift opened by someone else needs fichaCajaAjena, unless the user
                    ' passed one of the self-authorization branches above.
                    If usuarioId <> usuarioAperturaId AndAlso Not puedeAutorizarse Then
                        FichasAutorizacionPos.ConsumirOAutoautorizar(conn, tx, fichaCajaAjena, usuarioId,
                                                                     "CIERRE_CAJA_AJENA", CajaDeLaSesion(conn, tx, cajaSesionId),
                                                                     "ven_caja_sesiones", cajaSesionId.ToString)
                    End If

                    ' Datos del turno, bloqueado para el cierre.
                    Dim sucursalId As Integer
                    Dim estatusActual As String
                    Dim cajaId As Integer?
                    ' FOR UPDATE holds the row lock until commit or rollback. A second concurrent
                    ' close waits here, then finds estatus no longer 'ABIERTA' and fails at 81.
                    Using cmdDatos As New NpgsqlCommand("SELECT sucursal_id, estatus, caja_id FROM ven_caja_sesiones WHERE id=@id FOR UPDATE", conn)
                        cmdDatos.Transaction = tx
                        cmdDatos.Parameters.AddWithValue("@id", cajaSesionId)
                        Using reader = cmdDatos.ExecuteReader()
                            If Not reader.Read() Then Throw New InvalidOperationException("Sesion de caja no encontrada.")
                            sucursalId = reader.GetInt32(0)
                            estatusActual = reader.GetString(1)
                            ' caja_id may be NULL. Such a session cannot be closed offline (91),
                            ' and it skips the contingency check at 98.
                            cajaId = If(reader.IsDBNull(2), CType(Nothing, Integer?), reader.GetInt32(2))
                        End Using
                    End Using
                    If estatusActual <> "ABIERTA" Then
                        Throw New InvalidOperationException("La caja ya estaba cerrada.")
                    End If

                    ' El turno debe ser propio antes de cerrarlo.
                    OrdenesRemotasPos.ExigirTurnoPropio(conn, tx, cajaSesionId)

                    ' Cierre SIN SERVIDOR: se hace en una caja, y la fecha del cierre
                    ' es la del corte hecho sin servidor, validada contra el turno.
                    If contingencia IsNot Nothing Then
                        If Not cajaId.HasValue Then Throw New InvalidOperationException("Un cierre sin servidor se hace en una caja.")
                        ' fechaCierreSC is only assigned here; a non-null value marks an offline
                        ' close and changes the dates written at 234 and 244.
                        fechaCierreSC = ContingenciaVentaPos.ValidarFechaDeTurno(contingencia, "CERRAR", cajaId.Value, usuarioId, cajaSesionId, efectivoContado)
                    End If

                    ' Si hay un motivo para no cerrar esta caja por la contingencia,
                    ' el cierre se rechaza con ese motivo. No aplica al cierre
                    ' automatico ni al que se hace desde supervision.
                    If Not automatica AndAlso Not desdeSupervision AndAlso cajaId.HasValue Then
                        ' A non-null reason rejects the close with that exact text.
                        Dim motivoNoCerrar = ContingenciaVentaPos.MotivoParaNoCerrar(cajaId.Value, terminalCont)
                        If motivoNoCerrar IsNot Nothing Then Throw New InvalidOperationException(motivoNoCerrar)
                    End If

                    ' Fuera de supervision y del cierre automatico, el turno se
                    ' cierra desde el equipo que lo abrio.
                    If Not automatica AndAlso Not desdeSupervision Then
                        ' Runs after the status check, so a closed shift reports "ya estaba
                        ' cerrada" before any terminal mismatch.
                        ExigirEquipoDelTurno(conn, tx, cajaSesionId)
                    End If

                    ' Cuando el supervisor cierra desde otra terminal que la del
                    ' turno, queda asentado desde donde se cerro y quien lo hizo.
                    If desdeSupervision Then
                        Dim eqT = DatosEquipoDelTurno(conn, tx, cajaSesionId)
                        ' An empty first value means no terminal is recorded for the shift, so no
                        ' supervision entry is written.
                        If eqT.Item1 <> "" AndAlso eqT.Item1 <> Sesion.TerminalActual Then
                            Bitacora.RegistrarBitacora("CIERRE_TURNO_SUPERVISION", "ven_caja_sesiones", cajaSesionId,
                                "Turno abierto en " & eqT.Item2 & " (" & eqT.Item3 & "); cerrado desde " _
                                & If(Sesion.EquipoActual = "", "(sin nombre)", Sesion.EquipoActual) _
                                & If(Sesion.IpActual = "", "", " (" & Sesion.IpActual & ")") _
                                & " por el usuario " & usuarioId)
                        End If
                    End If

                    ' Liberar los tickets "en cuentas" que quedaron pendientes al
                    ' cerrar el turno: quedan disponibles para la sucursal.
                    Dim libresAlCerrar = TicketsAbiertosPos.PendientesDeSesion(conn, tx, cajaSesionId)
                    ' The pending list is captured before release so the post-commit log can name
                    ' the tickets.
                    If libresAlCerrar.Count > 0 Then
                        TicketsAbiertosPos.LiberarDeSesion(conn, tx, cajaSesionId)
                    End If

                    ' Efectivo esperado segun el sistema, en esta misma transaccion.
                    Dim efectivoEsperado As Decimal = CalcularEfectivoEsperadoConConexion(conn, tx, cajaSesionId)
                    ' Cierre automático del kiosco: nadie contó nada, así que lo
                    ' que entra como "contado" es lo que el sistema dice que hay.
                    If automatica Then efectivoContado = efectivoEsperado
                    Dim diferenciaEfectivo As Decimal = efectivoContado - efectivoEsperado

                    ' Limite de diferencia de la sucursal: si la diferencia lo
                    ' rebasa, el cierre requiere autorizacion.
                    Dim limiteDif As Decimal? = ObtenerLimiteDiferenciaDeSucursal(conn, tx, sucursalId)
                    ' Declarar $0.00 cuando el sistema espera efectivo (mas que un
                    ' residuo de redondeo) es un cierre dudoso: tambien requiere
                    ' autorizacion, con o sin limite en la sucursal.
                    Dim cierreCeroDudoso As Boolean = Not automatica AndAlso efectivoContado = 0D AndAlso
                                                      efectivoEsperado > 0.009D
                    Dim superaLimite As Boolean = cierreCeroDudoso OrElse
                                                  (limiteDif.HasValue AndAlso Math.Abs(diferenciaEfectivo) > limiteDif.Value)
                    ' Cierre SIN SERVIDOR que excede el limite y no se pudo
                    ' autorizar: no se bloquea, porque el corte ya esta hecho, pero
                    ' queda registrado en la bitacora para revisarlo.
                    If superaLimite AndAlso contingencia IsNot Nothing AndAlso Not puedeAutorizarse AndAlso Not automatica Then
                        Try
                            Bitacora.RegistrarBitacora("CIERRE_SIN_SERVIDOR_CON_DIFERENCIA", "ven_caja_sesiones", cajaSesionId,
                                "Cierre hecho sin servidor con diferencia que pedia autorizacion: declarado " & efectivoContado.ToString("N2") & _
                                ", esperado " & efectivoEsperado.ToString("N2") & ", diferencia " & _
                                diferenciaEfectivo.ToString("N2") & " (usuario " & usuarioId & "). Revisar.")
                        Catch
                        End Try
                        ' Clearing superaLimite means an offline close over the limit neither
                        ' records a self-authorization nor asks for the difference ficha. The
                        ' empty Catch keeps a logging failure from aborting the close.
                        superaLimite = False
                    End If

                    ' Con permiso para cerrar sin clave: no pide ficha, pero la
                    ' diferencia que excede el limite queda registrada como
                    ' autoautorizada.
                    If permisoAmplio AndAlso superaLimite Then
                        ' permisoAmplio implies puedeAutorizarse, so the ficha check below is
                        ' skipped and this record is the only trace of the excess.
                        FichasAutorizacionPos.RegistrarAutoautorizado(conn, tx, usuarioId,
                            "DIFERENCIA_CAJA_EXCEDE_LIMITE", "ven_caja_sesiones", cajaSesionId.ToString,
                            cajaId, "El usuario tiene el permiso de operar su turno sin clave de supervisor: la operacion salio sin autorizacion.")
                    End If

                    ' Quien no puede autorizarse solo necesita la ficha de
                    ' diferencia cuando la diferencia excede el limite.
                    If Not puedeAutorizarse Then
                        If superaLimite Then
                            Try
                                ' Any InvalidOperationException from the ficha check becomes the
                                ' cashier-facing message below. The original is kept as the inner
                                ' exception, and the outer Catch rolls the transaction back.
                                FichasAutorizacionPos.ConsumirOAutoautorizar(conn, tx, fichaDiferencia, usuarioId, "DIFERENCIA_CAJA_EXCEDE_LIMITE",
                                                 cajaId, "ven_caja_sesiones", cajaSesionId.ToString)
                            Catch exPuerta As InvalidOperationException
                                ' El rechazo se explica a la cajera: con permiso de
                                ' ver el esperado, con montos; sin el, solo el motivo.
                                Dim verEsperado As Boolean = False
                                ' If the permission check fails, the amounts are hidden and only
                                ' the reason is shown.
                                Try : verEsperado = PuedeVerEsperado(cajaSesionId, usuarioId) : Catch : End Try
                                Dim faltanteTxt As String
                                If verEsperado Then
                                    faltanteTxt = If(cierreCeroDudoso,
                                        "se declararon $0.00 y el sistema espera " & FormatoPos.MonedaConSigno(efectivoEsperado) & " en el cajon.",
                                        "la diferencia de " & FormatoPos.MonedaConSigno(diferenciaEfectivo) & " pasa el limite de " & FormatoPos.MonedaConSigno(limiteDif.GetValueOrDefault) & ".")
                                Else
                                    faltanteTxt = If(cierreCeroDudoso,
                                        "declaraste $0.00 y el sistema espera efectivo en el cajon.",
                                        "tu conteo no coincide con el del sistema.")
                                End If
                                Try
                                    Bitacora.RegistrarBitacora("CIERRE_CAJA_RECHAZADO", "caja_sesiones", cajaSesionId,
                                        "Declarado " & efectivoContado.ToString("N2") & _
                                        ", esperado " & efectivoEsperado.ToString("N2") & _
                                        ", diferencia " & diferenciaEfectivo.ToString("N2") & " (usuario " & usuarioId & ")")
                                Catch
                                End Try
                                Throw New InvalidOperationException("La caja no se cerro: " & faltanteTxt & " Cuenta el efectivo y captura lo que hay, o pide autorizacion de un supervisor para cerrar asi.", exPuerta)
                            End Try
                        End If
                    End If

                    Dim monedaBase = ObtenerMonedaPredeterminadaId(conn, tx)

                    ' Documento TN0102 (cierre de caja), con el siguiente folio
                    ' de la caja.
                    Dim tipoDocCierre = DocumentosPos.ObtenerTipoDocumentoId(conn, "TN0102", tx)
                    ' The folio sequence is per caja; cajaId may be Nothing here.
                    Dim serieYFolio = DocumentosPos.ObtenerSiguienteFolioPorCaja(conn, tx, sucursalId, tipoDocCierre, cajaId)
                    Dim serieCierre = serieYFolio.Item1
                    Dim folioCierre = serieYFolio.Item2

                    Dim docCierreId As Long
                    ' The closing document totals the counted cash, not the expected amount, and
                    ' is created already settled with saldo 0.
                    Using cmdDoc As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, usuario_id, caja_sesion_id, moneda_id, total, saldo, estatus, observaciones)" & vbLf &
                                                      "VALUES (@tipo, @suc, @folio, @serie, @usr, @caja, @mon, @efc, 0, 'LIQUIDADO', @obs)", conn)
                        cmdDoc.Transaction = tx
                        cmdDoc.Parameters.AddWithValue("@tipo", tipoDocCierre)
                        cmdDoc.Parameters.AddWithValue("@suc", sucursalId)
                        cmdDoc.Parameters.AddWithValue("@folio", folioCierre)
                        cmdDoc.Parameters.AddWithValue("@serie", serieCierre)
                        cmdDoc.Parameters.AddWithValue("@usr", usuarioId)
                        cmdDoc.Parameters.AddWithValue("@caja", cajaSesionId)
                        cmdDoc.Parameters.AddWithValue("@mon", monedaBase)
                        cmdDoc.Parameters.AddWithValue("@efc", efectivoContado)
                        cmdDoc.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), observaciones))
                        cmdDoc.ExecuteNonQuery()
                        docCierreId = CompatibilidadPg.LastInsertedId(cmdDoc)
                    End Using

                    ' Cierre sin servidor: el documento se creo con la fecha actual;
                    ' aqui se le pone la fecha del corte.
                    If fechaCierreSC IsNot Nothing Then
                        ' El cierre no puede preceder a la apertura: GREATEST con la
                        ' fecha de apertura del turno.
                        Using cmdFechaDoc As New NpgsqlCommand("UPDATE ven_documentos SET fecha=GREATEST(@fo, (SELECT fecha_apertura FROM ven_caja_sesiones WHERE id=@id)) WHERE id=@doc", conn)
                            cmdFechaDoc.Transaction = tx
                            ' The parameter is typed explicitly as timestamp instead of being
                            ' inferred from the DateTime.
                            cmdFechaDoc.Parameters.Add("@fo", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = fechaCierreSC.Value
                            cmdFechaDoc.Parameters.AddWithValue("@id", cajaSesionId)
                            cmdFechaDoc.Parameters.AddWithValue("@doc", docCierreId)
                            cmdFechaDoc.ExecuteNonQuery()
                        End Using
                    End If

                    ' Cerrar sesion con los datos del cierre.
                    Using cmdSesion As New NpgsqlCommand("UPDATE ven_caja_sesiones SET fecha_cierre=" & If(fechaCierreSC IsNot Nothing, "GREATEST(@fo, fecha_apertura)", "NOW()") & ", usuario_cierre_id=@usr, efectivo_esperado=@esp, efectivo_contado=@cont, diferencia=@dif, estatus='CERRADA', documento_cierre_id=@doc, observaciones_cierre=@obs, cierre_automatico=@auto WHERE id=@id", conn)
                        cmdSesion.Transaction = tx
                        If fechaCierreSC IsNot Nothing Then cmdSesion.Parameters.Add("@fo", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = fechaCierreSC.Value
                        cmdSesion.Parameters.AddWithValue("@auto", automatica)
                        cmdSesion.Parameters.AddWithValue("@usr", usuarioId)
                        cmdSesion.Parameters.AddWithValue("@esp", efectivoEsperado)
                        cmdSesion.Parameters.AddWithValue("@cont", efectivoContado)
                        cmdSesion.Parameters.AddWithValue("@dif", diferenciaEfectivo)
                        cmdSesion.Parameters.AddWithValue("@doc", docCierreId)
                        cmdSesion.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(observaciones), CType(DBNull.Value, Object), observaciones))
                        cmdSesion.Parameters.AddWithValue("@id", cajaSesionId)
                        cmdSesion.ExecuteNonQuery()
                    End Using

                    ' Cargar el faltante (si lo hay) a la cajera que abrio el turno.
                    Dim faltanteCajera = PuenteOperativoPos.CargarFaltanteACajera(
                        conn, tx, cajaSesionId, usuarioAperturaId,
                        If(diferenciaEfectivo < 0D, -diferenciaEfectivo, 0D), "FALTANTE", Nothing)

                    ' Guardar denominaciones del efectivo contado
                    If denominaciones IsNot Nothing Then
                        For Each den In denominaciones
                            ' Entries with zero or negative quantity are skipped. Subtotal is
                            ' stored as given, with no check against efectivoContado.
                            If den.Cantidad > 0 Then
                                Using cmdDen As New NpgsqlCommand("INSERT INTO ven_caja_sesiones_denominaciones (caja_sesion_id, tipo, denominacion, cantidad, subtotal) VALUES (@ses,@tipo,@den,@cant,@sub)", conn)
                                    cmdDen.Transaction = tx
                                    cmdDen.Parameters.AddWithValue("@ses", cajaSesionId)
                                    cmdDen.Parameters.AddWithValue("@tipo", den.Tipo)
                                    cmdDen.Parameters.AddWithValue("@den", den.Denominacion)
                                    cmdDen.Parameters.AddWithValue("@cant", den.Cantidad)
                                    cmdDen.Parameters.AddWithValue("@sub", den.Subtotal)
                                    cmdDen.ExecuteNonQuery()
                                End Using
                            End If
                        Next
                    End If

                    ' Liquidacion de caja con tesoreria. Si hay repositorio con
                    ' acreedor y se conto efectivo, se le paga al acreedor.
                    Dim repoIdLiq = TesoreriaPos.RegistrarLiquidacionCaja(conn, tx, sucursalId, cajaSesionId,
                                                             efectivoContado, usuarioId,
                                                             docCierreId)
                    Dim acreedorIdLiq As Integer? = If(repoIdLiq.HasValue, TesoreriaPos.AcreedorDelRepositorio(conn, tx, repoIdLiq.Value), Nothing)
                    ' Nothing is paid to the creditor when no cash was counted.
                    If acreedorIdLiq.HasValue AndAlso efectivoContado > 0D Then
                        PagarAlAcreedor(conn, tx, acreedorIdLiq.Value, sucursalId, usuarioId,
                                        efectivoContado,
                                        "Corte de caja, sesion " & cajaSesionId,
                                        Nothing, repoIdLiq.Value)
                    End If

                    ' Everything from the status check to the treasury payment commits or rolls
                    ' back as one unit.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CIERRE_CAJA", "caja_sesiones", cajaSesionId, "Esperado " & efectivoEsperado.ToString("N2") & " contado " & efectivoContado.ToString("N2") & " diferencia " & diferenciaEfectivo.ToString("N2") & If(fechaCierreSC IsNot Nothing, ". Cerrada SIN SERVIDOR a las " & fechaCierreSC.Value.ToString(FormatoPos.FormatoFechaHora) & ", entregada al volver", ""))
                    If libresAlCerrar.Count > 0 Then Bitacora.RegistrarBitacora("LIBERAR_TICKETS_ABIERTOS", "ven_caja_sesiones", cajaSesionId, "Al cerrar el turno quedaron abiertos para la sucursal: " & String.Join(", ", libresAlCerrar))
                    If faltanteCajera.Monto > 0D Then Bitacora.RegistrarBitacora("FALTANTE_CAJA", "caja_sesiones", cajaSesionId, faltanteCajera.Monto.ToString("N2") & " -> " & faltanteCajera.Destino & ". " & faltanteCajera.Motivo)
                    ' Aviso del corte a Telegram, ya con el cierre guardado; que
                    ' falle el aviso no toca el cierre.
                    Try
                        Dim empresaNotif = EmpresaDeSucursal(conn, sucursalId)
                        ' A non-positive company id means no notice is queued.
                        If empresaNotif > 0 Then
                            ' With no difference the label is empty and only the amount 0 is
                            ' shown.
                            Dim faltanOSobran = If(diferenciaEfectivo < 0D, "FALTAN ", If(diferenciaEfectivo > 0D, "SOBRAN ", ""))
                            Dim msgCorte = "<b>Corte de caja</b>" & vbLf &
                                "Caja: " & TelegramPos.Escapar(NombreDeCaja(conn, cajaId)) & vbLf &
                                "Cerro: " & TelegramPos.Escapar(NombreDeUsuario(conn, usuarioId)) & vbLf &
                                DateTime.Now.ToString(FormatoPos.FormatoFechaHora) & vbLf & vbLf &
                                "Esperado: " & FormatoPos.Moneda(efectivoEsperado) & vbLf &
                                "Contado:  " & FormatoPos.Moneda(efectivoContado) & vbLf &
                                "<b>Diferencia: " & faltanOSobran & FormatoPos.Moneda(Math.Abs(diferenciaEfectivo)) & "</b>" &
                                If(automatica, vbLf & vbLf & "<i>Cierre automatico de kiosco: NADIE CONTO el efectivo. El 0.00 no es un cuadre, es lo que se esperaba.</i>", "")
                            TelegramPos.EncolarEn(conn, empresaNotif, "TES_CORTE_CAJA", msgCorte, Math.Abs(diferenciaEfectivo))
                            ' Cualquier diferencia en un cierre no automatico manda
                            ' ademas una alerta de arqueo.
                            If Math.Abs(diferenciaEfectivo) > 0D AndAlso Not automatica Then
                                Dim msgArqueo = "<b>Diferencia en el corte</b>" & vbLf &
                                    "Caja: " & TelegramPos.Escapar(NombreDeCaja(conn, cajaId)) & vbLf &
                                    "Cerro: " & TelegramPos.Escapar(NombreDeUsuario(conn, usuarioId)) & vbLf & vbLf &
                                    "<b>" & faltanOSobran & FormatoPos.Moneda(Math.Abs(diferenciaEfectivo)) & "</b>" & vbLf &
                                    "Esperado " & FormatoPos.Moneda(efectivoEsperado) & ", contado " & FormatoPos.Moneda(efectivoContado) & "."
                                TelegramPos.EncolarEn(conn, empresaNotif, "TES_ARQUEO_DIFERENCIA", msgArqueo, Math.Abs(diferenciaEfectivo))
                            End If
                        End If
                    Catch exw As Exception
                        Log.Warning(exw, "No se pudo encolar el aviso del corte de la sesion {Sesion}", cajaSesionId)
                    End Try
                    Return docCierreId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

End Module

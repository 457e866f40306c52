Imports Npgsql

''' <summary>
''' Arqueos físicos. Dos familias distintas que el día a día nunca
''' mezcla:
''' • Arqueo de caja (cajero): el cajero CUENTA EL EFECTIVO físico que tiene en
'''   su caja y lo compara contra lo que el sistema espera. Es CIEGO: el cajero
'''   sólo teclea su conteo, nunca ve el esperado. Lo MIDE contra las ventas, los
'''   retiros, los abonos y demás movimientos de efectivo del turno.
''' • Arqueo de Tesorería (administrador): cuenta CUALQUIER repositorio (caja,
'''   banco, fideicomiso) y lo mide contra el SALDO FINANCIERO registrado.
'''   Requiere atestiguamiento: la ficha se consume y su usuario se anota en
'''   usuario_autorizo_id.
''' Ninguno descuadre por sí solo: si la plata no cuadra se registra y se exige
''' investigar; el ajuste se documenta y deja trazo.
''' </summary>
Public Module ArqueosPos

    ' =======================================================================
    ' ===== ARQUEO DE CAJA (cajero cuenta su efectivo) =====================
    ' =======================================================================

    ''' <summary>
    ''' Registra el conteo físico de efectivo de una sesión abierta. La diferencia
    ''' (contado − esperado) se calcula contra los movimientos del turno. Es ciego:
    ''' el usuario nunca recibe el esperado, sólo teclea lo que contó. Si la
    ''' diferencia queda fuera del rango permitido para la empresa, se advierte
    ''' (no se bloquea: el atestiguamiento ya liga la varianza a un supervisor).
    ''' </summary>
    Public Function RegistrarArqueoCaja(ByVal cajaSesionId As Long, ByVal usuarioId As Integer, ByVal efectivoContado As Decimal,
                                        ByVal observaciones As String,
                                        Optional ByVal denominaciones As List(Of DenominacionConteoDTO) = Nothing,
                                        Optional ByVal ficha As String = Nothing) As ArqueoCajaResultadoDTO
        ' Zero is accepted, which allows an empty drawer; only negative amounts are rejected.
        If efectivoContado < 0 Then Throw New ArgumentException("El efectivo contado no puede ser negativo.")

        ' Session read, machine check, witness, expected cash, insert and denominations all share
        ' one transaction.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim sucursalId As Integer, cajaId As Integer?, estatus As String
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id, caja_id, estatus FROM ven_caja_sesiones WHERE id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", cajaSesionId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("Sesion de caja no encontrada.")
                            sucursalId = rd.GetInt32(0)
                            cajaId = If(rd.IsDBNull(1), CType(Nothing, Integer?), rd.GetInt32(1))
                            estatus = rd.GetString(2)
                        End Using
                    End Using
                    ' Only an open turn can be counted. A closed session's cash is settled in its
                    ' corte, and a late count would compare against a finished set of movements.
                    If estatus <> "ABIERTA" Then Throw New InvalidOperationException("Esa caja ya esta cerrada: lo que se cuenta en un arqueo es el efectivo de un turno en curso. Consulta su corte en Cortes de caja.")
                    ' Debe hacerlo la PC FÍSICA que atendió el turno (postura del
                    ' proyecto), salvo que la sucursal se arquee desde otro equipo.
                    Dim otroEquipo As Boolean = False
                    If cajaId.HasValue Then
                        Using cmdE As New NpgsqlCommand("SELECT arqueo_otro_equipo FROM cat_cajas WHERE id=@c", cn, tx)
                            cmdE.Parameters.AddWithValue("@c", cajaId.Value)
                            Dim oe = cmdE.ExecuteScalar()
                            otroEquipo = (oe IsNot Nothing AndAlso Not IsDBNull(oe) AndAlso Convert.ToBoolean(oe))
                        End Using
                    End If
                    ' The physical-machine check runs unless the caja explicitly allows arqueo
                    ' from another machine. A session without caja_id, or a NULL flag, still gets
                    ' the check.
                    If Not otroEquipo Then CajaPos.ExigirEquipoDelTurno(cn, tx, cajaSesionId)

                    ' Atestiguado: administrador toca directo, supervisor de caja
                    ' también (su día a día), el cajero necesita 2FA.
                    Dim autorizaId As Integer? = If(Sesion.EsAdministradorPerfil OrElse CajaPos.EsSupervisorCaja(usuarioId, sucursalId),
                                                    CType(usuarioId, Integer?),
                                                    CType(FichasAutorizacionPos.ConsumirOFallar(cn, tx, ficha, usuarioId,
                                                                                                "ARQUEO_CAJA", "ven_caja_sesiones", cajaSesionId.ToString()), Integer?))

                    ' Esperado: el efectivo neto que DEBERÍA estar en la caja =
                    ' ingresos − egresos de movimientos EN EFECTIVO del turno.
                    ' Lo que se cobró o retiró por tarjeta, QR, vale, cheque o
                    ' transferencia no entra a cajón. Los movimientos del doble de
                    ' la venta pagada en efectivo (usa_efectivo) sí son ingreso
                    ' real y sí entran aquí.
                    ' Ventas del turno: la venta pagada en efectivo (su extracto
                    ' reparte el total entre formas de pago, donde SÍ vive el
                    ' código) más el efectivo neto de devoluciones; el ajuste
                    ' usa_efectivo junta los movimientos hechos a mano.
                    Dim esperado As Decimal
                    ' The expected cash comes from the shared CajaPos subquery, filtered by
                    ' session id through @c.
                    Using cmdE As New NpgsqlCommand("SELECT" & CajaPos.SubqueryEfectivoCaja, cn, tx)
                        cmdE.Parameters.AddWithValue("@c", cajaSesionId)
                        esperado = Convert.ToDecimal(cmdE.ExecuteScalar())
                    End Using

                    ' Positive is sobrante and negative is faltante. Counting 950 against 1,000
                    ' expected gives −50.
                    Dim diferencia As Decimal = efectivoContado - esperado
                    Dim arqueoId As Long
                    ' a_ciegas is always TRUE for counts recorded by this function.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_caja_arqueos
(caja_sesion_id, sucursal_id, caja_id, usuario_id, usuario_autorizo_id, efectivo_esperado, efectivo_contado, diferencia, a_ciegas, observaciones, maquina, ip_local)
VALUES (@ses,@suc,@caj,@usr,@aut,@esp,@cont,@dif,TRUE,@obs,@maq,@ip)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@ses", cajaSesionId)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@caj", If(cajaId.HasValue, CType(cajaId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@aut", If(autorizaId.HasValue, CType(autorizaId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@esp", esperado)
                        cmd.Parameters.AddWithValue("@cont", efectivoContado)
                        cmd.Parameters.AddWithValue("@dif", diferencia)
                        ' Blank or whitespace-only observations are stored as NULL; anything else
                        ' is trimmed.
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CType(observaciones.Trim(), Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@maq", CajaPos.ObtenerNombreMaquina())
                        cmd.Parameters.AddWithValue("@ip", CajaPos.ObtenerIpLocal())
                        cmd.ExecuteNonQuery()
                        ' The new id is needed before denominations, which reference it.
                        arqueoId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Denominations are written in the same transaction, so a failure here also
                    ' discards the arqueo row.
                    GuardarDenominaciones(cn, tx, "ven_caja_arqueos_denominaciones", "caja_arqueo_id", arqueoId, denominaciones)

                    ' The limit is read inside the transaction but never blocks the count. It only
                    ' feeds ExcedeLimite after commit.
                    Dim limite = ObtenerLimiteDiferenciaDeSucursal(cn, tx, sucursalId)
                    ' The bitácora is written only after commit, so it never records a count that
                    ' was rolled back.
                    tx.Commit()

                    Bitacora.RegistrarBitacora("ARQUEO_CAJA", "ven_caja_arqueos", arqueoId,
                                               "Esperado " & esperado.ToString("N2") & " contado " & efectivoContado.ToString("N2") & " diferencia " & diferencia.ToString("N2"))
                    ' A NULL limit means ExcedeLimite is always False and Limite is returned as 0.
                    ' Otherwise the test is strict: with limit 100, −150 exceeds it, and exactly
                    ' ±100 does not.
                    Return New ArqueoCajaResultadoDTO With {
                        .Id = arqueoId, .EfectivoEsperado = esperado, .EfectivoContado = efectivoContado, .Diferencia = diferencia,
                        .ExcedeLimite = (limite.HasValue AndAlso Math.Abs(diferencia) > limite.Value),
                        .Limite = If(limite.HasValue, limite.Value, 0D)}
                Catch
                    ' Any failure rolls back the whole count and rethrows to the caller.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Límite de diferencia tolerable de la sucursal (lo define la empresa en Mis empresas).</summary>
    Private Function ObtenerLimiteDiferenciaDeSucursal(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal sucursalId As Integer) As Decimal?
        ' The tolerance is set per company and reached through the branch.
        Using cmd As New NpgsqlCommand("SELECT e.limite_diferencia_caja FROM sis_sucursales s INNER JOIN tes_empresas e ON e.id = s.empresa_id WHERE s.id=@s", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v = cmd.ExecuteScalar()
            ' NULL means no configured limit, and the same happens if the branch is not found.
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return Convert.ToDecimal(v)
        End Using
    End Function

    ''' <summary>
    ''' Las denominaciones se GUARDAN junto al arqueo: el detalle queda como
    ''' evidencia (justo cuando se exige investigar una diferencia) y se puede
    ''' reportar por denominación. Sólo se guardan las piezas contadas; al cuadre
    ''' lo que manda es el total tecleado, este detalle es la instrumentación.
    ''' </summary>
    Private Sub GuardarDenominaciones(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                      ByVal tabla As String, ByVal columnaLlave As String, ByVal arqueoId As Long,
                                      ByVal denominaciones As List(Of DenominacionConteoDTO))
        If denominaciones Is Nothing Then Exit Sub
        For Each d In denominaciones
            ' Zero or negative quantities are skipped. Subtotal is stored as received and is not
            ' recomputed from denominacion × cantidad.
            If d.Cantidad <= 0 Then Continue For ' piezas en blanco no se almacenan
            ' Table and key column are spliced into the SQL text, so they must remain the fixed
            ' names passed by this module's callers. Only values travel as parameters.
            Using cmd As New NpgsqlCommand("INSERT INTO " & tabla & " (" & columnaLlave & ", tipo, denominacion, cantidad, subtotal) VALUES (@id,@tipo,@den,@cant,@sub)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", arqueoId)
                cmd.Parameters.AddWithValue("@tipo", d.Tipo)
                cmd.Parameters.AddWithValue("@den", d.Denominacion)
                cmd.Parameters.AddWithValue("@cant", d.Cantidad)
                cmd.Parameters.AddWithValue("@sub", d.Subtotal)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ' =======================================================================
    ' ===== ARQUEO DE TESORERÍA (administrador + atestiguado) ==============
    ' =======================================================================

    ''' <summary>Repositorios que se pueden arquear, visibles por las sucursales del usuario.</summary>
    Public Function ObtenerRepositoriosArqueables() As List(Of RepositorioArqueableDTO)
        Dim lista As New List(Of RepositorioArqueableDTO)
        Dim sql As String = "SELECT r.id, r.codigo, r.nombre, r.tipo, COALESCE(s.nombre,'') sucursal
FROM tes_repositorios_financieros r
LEFT JOIN sis_sucursales s ON s.id = r.sucursal_id
WHERE r.activo = true"
        ' Company filter is applied first so branch visibility only narrows within the user's
        ' company.
        sql &= Sesion.FragmentoFiltroEmpresa("r.empresa_id", False)
        ' Users without full access see company-wide repositories (sucursal_id NULL) plus those of
        ' their branches. With no permitted branches, only the company-wide ones remain.
        If Not Sesion.AccesoTodasSucursales Then
            sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                      " AND (r.sucursal_id IS NULL OR r.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & "))",
                      " AND r.sucursal_id IS NULL")
        End If
        sql &= " ORDER BY r.tipo, r.nombre"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New RepositorioArqueableDTO With {
                            .Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2),
                            .Tipo = rd.GetString(3), .SucursalNombre = rd.GetString(4)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Registra el conteo físico de un repositorio y lo contrasta contra su saldo
    ''' financiero. Atestiguado: el administrador lo hace directo; otro perfil con
    ''' la ficha (2FA) consumida. No toca el saldo: el reajuste es un paso aparte
    ''' y se documenta.
    ''' </summary>
    Public Function RegistrarArqueoTesoreria(ByVal repositorioId As Integer, ByVal usuarioId As Integer, ByVal saldoContado As Decimal,
                                             ByVal observaciones As String,
                                             Optional ByVal denominaciones As List(Of DenominacionConteoDTO) = Nothing,
                                             Optional ByVal ficha As String = Nothing) As ArqueoTesoreriaResultadoDTO
        ' El administrador opera directo. Quien tenga el privilegio
        ' autorizaGerencial va DELANTE de la ficha y la autorización queda
        ' grabada con su identidad real. Sólo sin ese privilegio entra la ficha.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Dim autorizaId As Integer?
                    ' Administrators and autorizaGerencial holders consume no ficha and sign as
                    ' their own witness. Everyone else must hand in a ficha that is consumed
                    ' against this repository id.
                    If Sesion.EsAdministradorPerfil OrElse Sesion.TienePermiso("autorizaGerencial") Then
                        autorizaId = usuarioId
                    Else
                        ' The ficha's user becomes usuario_autorizo_id.
                        autorizaId = CType(FichasAutorizacionPos.ConsumirOFallar(cn, tx, ficha, usuarioId,
                                                                                 "ARQUEO_TESORERIA", "tes_repositorios_financieros", repositorioId.ToString()), Integer?)
                    End If

                    Dim empresaId As Integer, sucursalId As Integer?, saldoSistema As Decimal, nombre As String
                    ' FOR UPDATE locks the repository so saldo_actual cannot move between reading
                    ' it and recording it as saldo_sistema.
                    Using cmd As New NpgsqlCommand("SELECT empresa_id, sucursal_id, saldo_actual, nombre FROM tes_repositorios_financieros WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", repositorioId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("Repositorio financiero no encontrado (id " & repositorioId & ").")
                            empresaId = rd.GetInt32(0)
                            sucursalId = If(rd.IsDBNull(1), CType(Nothing, Integer?), rd.GetInt32(1))
                            saldoSistema = rd.GetDecimal(2)
                            nombre = rd.GetString(3)
                        End Using
                    End Using

                    ' Contado 4,800 against sistema 5,000 gives −200. The saldo is not touched
                    ' here; that is RegistrarAjusteArqueoTesoreria's job.
                    Dim diferencia As Decimal = saldoContado - saldoSistema
                    Dim arqueoId As Long
                    Using cmd As New NpgsqlCommand("INSERT INTO tes_arqueos
(repositorio_id, empresa_id, sucursal_id, usuario_id, usuario_autorizo_id, saldo_sistema, saldo_contado, diferencia, observaciones, maquina, ip_local)
VALUES (@rep,@emp,@suc,@usr,@aut,@sis,@cont,@dif,@obs,@maq,@ip)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@rep", repositorioId)
                        cmd.Parameters.AddWithValue("@emp", empresaId)
                        cmd.Parameters.AddWithValue("@suc", If(sucursalId.HasValue, CType(sucursalId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@aut", If(autorizaId.HasValue, CType(autorizaId.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@sis", saldoSistema)
                        cmd.Parameters.AddWithValue("@cont", saldoContado)
                        cmd.Parameters.AddWithValue("@dif", diferencia)
                        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(observaciones), CType(observaciones.Trim(), Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@maq", CajaPos.ObtenerNombreMaquina())
                        cmd.Parameters.AddWithValue("@ip", CajaPos.ObtenerIpLocal())
                        cmd.ExecuteNonQuery()
                        arqueoId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    GuardarDenominaciones(cn, tx, "tes_arqueos_denominaciones", "tes_arqueo_id", arqueoId, denominaciones)
                    ' Committing here records the count only; the repository balance stays as it
                    ' was.
                    tx.Commit()

                    Bitacora.RegistrarBitacora("ARQUEO_TESORERIA", "tes_arqueos", arqueoId,
                                               nombre & ": sistema " & saldoSistema.ToString("N2") & " contado " & saldoContado.ToString("N2") & " diferencia " & diferencia.ToString("N2"))
                    Return New ArqueoTesoreriaResultadoDTO With {.Id = arqueoId, .SaldoSistema = saldoSistema, .SaldoContado = saldoContado, .Diferencia = diferencia}
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Aplica la diferencia de un arqueo de tesorería al saldo del repositorio,
    ''' como movimiento de AJUSTE a su cuenta contable. Atestiguado: la ficha del
    ''' consumo conserva al usuario y liga la autorización al ajuste. Se corre una
    ''' sola vez y sólo si el saldo no se movió desde el conteo.
    ''' </summary>
    Public Function RegistrarAjusteArqueoTesoreria(ByVal arqueoId As Long, ByVal usuarioId As Integer,
                                                   Optional ByVal cuentaContableContraparteId As Integer? = Nothing,
                                                   Optional ByVal ficha As String = Nothing) As Long
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' The ficha targets the arqueo id here, not the repository. Administrators and
                    ' holders of autorizaGerencial skip it. The user who adjusts is recorded as
                    ' usuarioId whether or not a ficha was used.
                    If Not Sesion.EsAdministradorPerfil AndAlso Not Sesion.TienePermiso("autorizaGerencial") Then
                        FichasAutorizacionPos.ConsumirOFallar(cn, tx, ficha, usuarioId,
                                                              "AJUSTE_ARQUEO_TESORERIA", "tes_arqueos", arqueoId.ToString())
                    End If

                    Dim repId As Integer, saldoSistema As Decimal, saldoContado As Decimal, diferencia As Decimal, yaAjustado As Boolean
                    ' FOR UPDATE on the arqueo row makes two concurrent adjustments queue up. The
                    ' second one waits, then sees movimiento_ajuste_id set and stops at the
                    ' yaAjustado check.
                    Using cmd As New NpgsqlCommand("SELECT repositorio_id, saldo_sistema, saldo_contado, diferencia, movimiento_ajuste_id IS NOT NULL FROM tes_arqueos WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", arqueoId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("Arqueo no encontrado.")
                            repId = rd.GetInt32(0)
                            saldoSistema = rd.GetDecimal(1)
                            saldoContado = rd.GetDecimal(2)
                            diferencia = rd.GetDecimal(3)
                            yaAjustado = rd.GetBoolean(4)
                        End Using
                    End Using
                    ' A second adjustment from the same count would apply the same difference
                    ' twice.
                    If yaAjustado Then Throw New InvalidOperationException("Este arqueo ya se ajusto. Un mismo conteo no puede corregir el saldo dos veces.")
                    ' A count that matched has nothing to apply, so no zero movement is ever
                    ' created.
                    If diferencia = 0 Then Throw New InvalidOperationException("Este arqueo cuadro: no hay nada que ajustar.")

                    Dim saldoHoy As Decimal
                    ' The repository row is locked and its saldo must match the saldo recorded at
                    ' count time exactly. Counted against 5,000 but now at 5,300 means the old
                    ' difference no longer describes the gap, so it is rejected.
                    Using cmd As New NpgsqlCommand("SELECT saldo_actual FROM tes_repositorios_financieros WHERE id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", repId)
                        saldoHoy = Convert.ToDecimal(cmd.ExecuteScalar())
                    End Using
                    If saldoHoy <> saldoSistema Then
                        Throw New InvalidOperationException("El repositorio se movio despues de este arqueo (saldo al contar " & saldoSistema.ToString("N2") & ", hoy " & saldoHoy.ToString("N2") & "). Ajustar con el conteo viejo meteria un descuadre nuevo: levanta otro arqueo.")
                    End If

                    ' The signed difference is passed as is. With the saldo unchanged since the
                    ' count, saldo + diferencia equals saldoContado: 5,000 + (−200) = 4,800.
                    Dim movId = TesoreriaPos.RegistrarAjustePorArqueo(cn, tx, repId, diferencia, cuentaContableContraparteId,
                                                                      "Ajuste por arqueo #" & arqueoId, usuarioId)
                    ' Filling movimiento_ajuste_id is what marks the count as adjusted. It is
                    ' written in the same transaction as the movement, so neither exists without
                    ' the other.
                    Using cmd As New NpgsqlCommand("UPDATE tes_arqueos SET movimiento_ajuste_id=@mov, usuario_ajuste_id=@usr, fecha_ajuste=NOW() WHERE id=@id", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@mov", movId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@id", arqueoId)
                        cmd.ExecuteNonQuery()
                    End Using

                    tx.Commit()
                    Bitacora.RegistrarBitacora("AJUSTE_ARQUEO_TESORERIA", "tes_arqueos", arqueoId,
                                               "Diferencia " & diferencia.ToString("N2") & " aplicada al repositorio " & repId & ", movimiento " & movId)
                    Return movId
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ' =======================================================================
    ' ===== CONSULTAS ======================================================
    ' =======================================================================

    ''' <summary>Bitácora de arqueos de caja en un rango de fechas.</summary>
    Public Function ObtenerArqueosCaja(ByVal sucursalId As Integer, ByVal cajaId As Integer, ByVal usuarioId As Integer,
                                       ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim dt As New DataTable
        ' hasta is inclusive through its whole day. With desde = hasta = one day, the range runs
        ' from that day's 00:00 to the next day's 00:00.
        Dim sql As String = "SELECT a.id, s.nombre sucursal, COALESCE(c.descripcion,'') caja, a.fecha,
u.nombre conto, COALESCE(ua.nombre,'') atestiguo,
a.efectivo_esperado, a.efectivo_contado, a.diferencia, COALESCE(a.observaciones,'') observaciones,
COALESCE(a.maquina,'') maquina, COALESCE(a.ip_local,'') ip_local, a.caja_sesion_id
FROM ven_caja_arqueos a
INNER JOIN sis_sucursales s ON s.id = a.sucursal_id
LEFT JOIN cat_cajas c ON c.id = a.caja_id
INNER JOIN sis_usuarios u ON u.id = a.usuario_id
LEFT JOIN sis_usuarios ua ON ua.id = a.usuario_autorizo_id
WHERE a.fecha >= @desde AND a.fecha < (@hasta + INTERVAL '1 DAY')"
        ' A given branch id replaces the permitted-branch filter. The permitted list only applies
        ' when sucursalId is 0 or less.
        If sucursalId > 0 Then
            sql &= " AND a.sucursal_id=@s"
        ElseIf Not Sesion.AccesoTodasSucursales Then
            ' With no permitted branches, 1=0 returns an empty table rather than everything.
            sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                      " AND a.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")", " AND 1=0")
        End If
        If cajaId > 0 Then sql &= " AND a.caja_id=@caj"
        If usuarioId > 0 Then sql &= " AND a.usuario_id=@u"
        ' Company filtering goes through the branch because ven_caja_arqueos is filtered by
        ' s.empresa_id here.
        sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
        sql &= " ORDER BY a.fecha DESC"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' .Date drops the time part so the range always starts at midnight.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                If cajaId > 0 Then da.SelectCommand.Parameters.AddWithValue("@caj", cajaId)
                If usuarioId > 0 Then da.SelectCommand.Parameters.AddWithValue("@u", usuarioId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Bitácora de arqueos de tesorería en un rango de fechas (un repositorio o todos).</summary>
    Public Function ObtenerArqueosTesoreria(ByVal repositorioId As Integer, ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim dt As New DataTable
        Dim sql As String = "SELECT a.id, r.codigo, r.nombre repositorio, r.tipo, COALESCE(s.nombre,'') sucursal, a.fecha,
u.nombre conto, COALESCE(ua.nombre,'') atestiguo,
a.saldo_sistema, a.saldo_contado, a.diferencia,
CASE WHEN a.movimiento_ajuste_id IS NULL THEN 'Sin ajustar' ELSE 'Ajustado' END ajuste,
COALESCE(uj.nombre,'') ajusto, a.fecha_ajuste, COALESCE(a.observaciones,'') observaciones,
COALESCE(a.maquina,'') maquina, COALESCE(a.ip_local,'') ip_local
FROM tes_arqueos a
INNER JOIN tes_repositorios_financieros r ON r.id = a.repositorio_id
LEFT JOIN sis_sucursales s ON s.id = a.sucursal_id
INNER JOIN sis_usuarios u ON u.id = a.usuario_id
LEFT JOIN sis_usuarios ua ON ua.id = a.usuario_autorizo_id
LEFT JOIN sis_usuarios uj ON uj.id = a.usuario_ajuste_id
WHERE a.fecha >= @desde AND a.fecha < (@hasta + INTERVAL '1 DAY')"
        ' 0 or less lists every repository. Only the company filter limits this query, not
        ' branches.
        If repositorioId > 0 Then sql &= " AND a.repositorio_id=@r"
        sql &= Sesion.FragmentoFiltroEmpresa("a.empresa_id", False)
        sql &= " ORDER BY a.fecha DESC"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If repositorioId > 0 Then da.SelectCommand.Parameters.AddWithValue("@r", repositorioId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Tablero de responsabilidad por cajero para la gerencia (reporte tipo
    ''' auditoría): cuántos turnos ha cerrado, cuántos arqueos le han hecho, cuánto
    ''' le han faltado y sobrado en su caja a través de unos y otros, su diferencia
    ''' neta y cuál fue su peor momento (la diferencia individual más grande). El
    ''' faltante se mide en valor absoluto: un faltante es un faltante, no se
    ''' cancela con el sobrante del otro día.
    ''' </summary>
    Public Function ObtenerResumenPorCajero(ByVal sucursalId As Integer, ByVal desde As Date, ByVal hasta As Date) As DataTable
        ' Cortes del turno que cerró (usuario_apertura_id = el cajero) y arqueos
        ' ciegos, cada uno con su faltante/sobrante; se unen por cajero y se
        ' calcula la diferencia neta del periodo.
        Dim filtroSesion As String = "", filtroArqueo As String = ""
        If sucursalId > 0 Then
            ' The same @s parameter serves both CTEs, so it is added once.
            filtroSesion = " AND ses.sucursal_id=@s" : filtroArqueo = " AND a.sucursal_id=@s"
        ElseIf Not Sesion.AccesoTodasSucursales Then
            ' "-1" keeps the IN list valid when there are no permitted branches, and no branch id
            ' matches it.
            Dim lista = If(Sesion.SucursalesPermitidas.Count > 0, String.Join(",", Sesion.SucursalesPermitidas), "-1")
            filtroSesion = " AND ses.sucursal_id IN (" & lista & ")" : filtroArqueo = " AND a.sucursal_id IN (" & lista & ")"
        End If

        ' Cortes count only CERRADA sessions, by fecha_cierre. Arqueos are credited to the session
        ' opener (usuario_apertura_id), not to a.usuario_id who typed the count. Faltantes are
        ' summed as positives and never net against sobrantes: cortes −30 and +10 plus an arqueo
        ' of −20 give faltantes 50, sobrantes 10, neto −40. peor_arqueo comes from arqueos only.
        ' Users with neither are dropped, and the worst total faltante is listed first.
        Dim sql As String = "
WITH cortes AS (
    SELECT ses.usuario_apertura_id usuario_id,
           COUNT(*) cortes,
           COALESCE(SUM(CASE WHEN ses.diferencia < 0 THEN -ses.diferencia ELSE 0 END),0) faltante_cortes,
           COALESCE(SUM(CASE WHEN ses.diferencia > 0 THEN ses.diferencia ELSE 0 END),0) sobrante_cortes
      FROM ven_caja_sesiones ses
     WHERE ses.estatus='CERRADA' AND ses.fecha_cierre >= @desde AND ses.fecha_cierre < (@hasta + INTERVAL '1 DAY')" & filtroSesion & "
     GROUP BY ses.usuario_apertura_id
), arqueos AS (
    SELECT ses.usuario_apertura_id usuario_id,
           COUNT(*) arqueos,
           COALESCE(SUM(CASE WHEN a.diferencia < 0 THEN -a.diferencia ELSE 0 END),0) faltante_arqueos,
           COALESCE(SUM(CASE WHEN a.diferencia > 0 THEN a.diferencia ELSE 0 END),0) sobrante_arqueos,
           MAX(ABS(a.diferencia)) peor_arqueo,
           MAX(a.fecha) ultimo_arqueo
      FROM ven_caja_arqueos a
     INNER JOIN ven_caja_sesiones ses ON ses.id = a.caja_sesion_id
     WHERE a.fecha >= @desde AND a.fecha < (@hasta + INTERVAL '1 DAY')" & filtroArqueo & "
     GROUP BY ses.usuario_apertura_id
)
SELECT u.nombre cajero,
       COALESCE(c.cortes,0) cortes,
       COALESCE(a.arqueos,0) arqueos,
       COALESCE(c.faltante_cortes,0) + COALESCE(a.faltante_arqueos,0) faltantes,
       COALESCE(c.sobrante_cortes,0) + COALESCE(a.sobrante_arqueos,0) sobrantes,
       COALESCE(c.sobrante_cortes,0) + COALESCE(a.sobrante_arqueos,0)
         - COALESCE(c.faltante_cortes,0) - COALESCE(a.faltante_arqueos,0) neto,
       COALESCE(a.peor_arqueo,0) peor_arqueo,
       a.ultimo_arqueo
  FROM sis_usuarios u
  LEFT JOIN cortes  c ON c.usuario_id = u.id
  LEFT JOIN arqueos a ON a.usuario_id = u.id
 WHERE c.usuario_id IS NOT NULL OR a.usuario_id IS NOT NULL
 ORDER BY (COALESCE(c.faltante_cortes,0) + COALESCE(a.faltante_arqueos,0)) DESC, u.nombre"

        Dim dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Denominaciones contadas en un arqueo (caja o tesorería), para revisión.</summary>
    Public Function ObtenerDenominacionesArqueo(ByVal tipoArqueo As String, ByVal arqueoId As Long) As DataTable
        ' Any value other than "CAJA" (any case), including Nothing, reads the treasury table.
        Dim esCaja As Boolean = String.Equals(tipoArqueo, "CAJA", StringComparison.OrdinalIgnoreCase)
        Dim tabla As String = If(esCaja, "ven_caja_arqueos_denominaciones", "tes_arqueos_denominaciones")
        Dim columna As String = If(esCaja, "caja_arqueo_id", "tes_arqueo_id")
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Table and column come only from the two fixed pairs above. Rows sort by tipo and
            ' then denominacion, both descending.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT tipo, denominacion, cantidad, subtotal FROM " & tabla & " WHERE " & columna & "=@id ORDER BY tipo DESC, denominacion DESC", cn))
                da.SelectCommand.Parameters.AddWithValue("@id", arqueoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function
End Module

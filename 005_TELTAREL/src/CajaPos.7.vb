Imports Npgsql

Partial Public Module CajaPos

    ' ---------- Retiro/deposito manual ----------
    ' Movimiento de efectivo que NO viene de una venta. La naturaleza (INGRESO/EGRESO) y el tipo
    ' (DEPOSITO/RETIRO) los decide quien llama; un GASTO o un retiro del FONDO se registran como RETIRO.
    ' Requiere SEGURIDAD: SUPERVISOR de la sucursal, o por ficha.
    Public Function RegistrarMovimientoManual(cajaSesionId As Long, tipoMovimiento As String, naturaleza As String, importe As Decimal,
                                              concepto As String, usuarioId As Integer,
                                              Optional conceptoGastoId As Integer? = Nothing, Optional ficha As String = Nothing,
                                              Optional empleadoId As Integer? = Nothing, Optional descuentos As Integer? = Nothing,
                                              Optional valePrestamoId As Integer? = Nothing, Optional contingencia As ContingenciaTurnoDTO = Nothing,
                                              Optional recibeNombre As String = Nothing, Optional repositorioDestinoId As Integer? = Nothing,
                                              Optional fichaCruce As String = Nothing, Optional proyectoId As Integer? = Nothing,
                                              Optional fichaProyecto As String = Nothing,
                                              Optional ampliacion As Boolean = False,
                                              Optional prenominaId As Integer? = Nothing) As Long
        ' El pago de nomina pasa por la prenomina del dia: entra como un GASTO del concepto de pago de
        ' nomina, ligado al pago del empleado.
        Dim porPrenomina = (prenominaId.GetValueOrDefault() > 0)
        If porPrenomina Then
            ' El dinero de la nomina no se paga sin servidor, ni contra un vale, un proyecto o un empleado
            ' fijo (va por su desglose).
            If contingencia IsNot Nothing Then Throw New InvalidOperationException("Pagar la nomina necesita el servidor. Cuando regrese, hazlo desde ahi.")
            ' Payroll money is paid only through the prenomina breakdown, so a vale, a project or
            ' a fixed employee cannot come with it.
            If valePrestamoId.GetValueOrDefault() > 0 OrElse proyectoId.GetValueOrDefault() > 0 OrElse empleadoId.GetValueOrDefault() > 0 Then
                Throw New InvalidOperationException("El pago de nomina no lleva vale, proyecto ni empleado.")
            End If
            ' El concepto del pago de nomina vive en el servidor.
            Using cnN = Conexion.ObtenerConexion()
                cnN.Open()
                ' This replaces any concept the caller passed. The payroll payment always uses the
                ' server's payroll concept.
                conceptoGastoId = NominaPrenominaPos.ConceptoGastoPagoNomina(cnN, Nothing)
            End Using
            ' These values feed the GASTO branch below, which turns them into RETIRO/EGRESO. The
            ' prenomina check must therefore stay ahead of it.
            tipoMovimiento = "GASTO"
            naturaleza = "EGRESO"
        End If

        ' Un concepto de gasto que no es valido (<= 0) cuenta como ninguno.
        If conceptoGastoId.HasValue AndAlso conceptoGastoId.Value <= 0 Then conceptoGastoId = Nothing
        ' Un gasto de un proyecto toma el concepto del proyecto si no trae uno.
        If proyectoId.GetValueOrDefault() > 0 AndAlso Not conceptoGastoId.HasValue Then conceptoGastoId = ProyectosPos.ConceptoDe(proyectoId.Value)
        ' Ampliar el presupuesto solo aplica a un gasto de proyecto.
        If ampliacion AndAlso proyectoId.GetValueOrDefault() <= 0 Then Throw New InvalidOperationException("Solo un gasto de un proyecto puede ampliar su presupuesto.")

        ' Project expenses get their concept filled in above, so a FONDO withdrawal that carries a
        ' proyectoId is rejected by the next check.
        Dim esFondo = String.Equals(tipoMovimiento, "FONDO", StringComparison.OrdinalIgnoreCase)
        If esFondo Then
            If conceptoGastoId.HasValue Then Throw New InvalidOperationException("El retiro del fondo no lleva concepto de gasto.")
            ' A float withdrawal is always recorded as RETIRO/EGRESO, whatever naturaleza the
            ' caller passed.
            tipoMovimiento = "RETIRO"
            naturaleza = "EGRESO"
            ' The label is added only when the text does not already mention "fondo". A Nothing
            ' concepto becomes plain "Retiro del fondo" after the trim.
            If If(concepto, "").IndexOf("fondo", StringComparison.OrdinalIgnoreCase) < 0 Then
                concepto = ("Retiro del fondo " & concepto).Trim()
            End If
        End If

        ' Un gasto sale de la caja, asi que va en EGRESO: si quisieras meter dinero, es un deposito (DEPOSITO).
        If String.Equals(tipoMovimiento, "GASTO", StringComparison.OrdinalIgnoreCase) Then
            ' Un gasto siempre trae un concepto. El efectivo que solo se lleva a tesoreria no es un
            ' concepto de gasto: es un Retiro a tesoreria.
            If Not conceptoGastoId.HasValue Then Throw New InvalidOperationException("Un gasto lleva concepto: elige la familia y el concepto. Si el efectivo solo se lleva a tesoreria, es un Retiro a tesoreria.")
            ' GASTO is never stored as its own type: it is saved as RETIRO with a
            ' concepto_gasto_id. This is why the manual list below, which filters on DEPOSITO and
            ' RETIRO, still shows expenses.
            tipoMovimiento = "RETIRO"
            naturaleza = "EGRESO"
        End If
        ' naturaleza is compared case-sensitively, while tipoMovimiento is not. Lowercase "egreso"
        ' gets past the earlier branches but is rejected here.
        If conceptoGastoId.HasValue AndAlso naturaleza = "INGRESO" Then Throw New InvalidOperationException("Un deposito no lleva concepto de gasto.")
        If naturaleza <> "INGRESO" AndAlso naturaleza <> "EGRESO" Then Throw New ArgumentException("naturaleza debe ser INGRESO o EGRESO.")

        Dim sucursalId = ObtenerSucursalDeSesion(cajaSesionId)

        ' Sin servidor, la fecha del movimiento sale del turno de contingencia y se valida antes de
        ' tocar nada; el movimiento se inserta mas abajo con esa fecha.
        Dim fechaManual As DateTime? = Nothing
        ' Ni admin ni supervisor sin servidor: no hay de donde expedir una ficha, asi que el movimiento
        ' sale y queda registrado en la bitacora para revisarlo.
        Dim sinFichaEnContingencia As Boolean = False
        ' The contingency date is validated before any authorization or transaction work. A
        ' rejected date leaves nothing behind.
        If contingencia IsNot Nothing Then
            Dim cajaManual As Integer?
            Using cnFO = Conexion.ObtenerConexion()
                cnFO.Open()
                cajaManual = CajaDeLaSesion(cnFO, Nothing, cajaSesionId)
            End Using
            ' A movement made without a server has to come from a session that has a till.
            If Not cajaManual.HasValue Then Throw New InvalidOperationException("Un movimiento sin servidor se hace en una caja.")
            fechaManual = ContingenciaVentaPos.ValidarFechaDeTurno(contingencia, "MOVIMIENTO", cajaManual.Value, usuarioId, cajaSesionId, importe)
        End If

        ' Seguridad: si es supervisor o administrador autoriza el mismo; si no, se consume la ficha de un
        ' supervisor (o se autoautoriza).
        Dim solicitudId As Integer? = Nothing
        ' The authorizer saved with the movement is the user themselves when they are an
        ' administrator or a supervisor of the branch.
        If Sesion.EsAdministradorPerfil OrElse EsSupervisorCaja(usuarioId, sucursalId) Then
            solicitudId = usuarioId
        ElseIf contingencia IsNot Nothing Then
            ' In contingency, a non-supervisor authorizes their own movement, and the flag makes
            ' it go to the review log after the commit.
            solicitudId = usuarioId
            sinFichaEnContingencia = True
        Else
            Using cnAut = Conexion.ObtenerConexion()
                cnAut.Open()
                ' The ficha is consumed on its own connection, outside the movement's transaction
                ' below. A rollback there does not cover this step.
                solicitudId = FichasAutorizacionPos.ConsumirOAutoautorizar(cnAut, Nothing, ficha, usuarioId, "MOVIMIENTO_CAJA", CajaDeLaSesion(cnAut, Nothing, cajaSesionId), "ven_caja_sesiones", cajaSesionId.ToString())
            End Using
        End If

        Dim movimientoId As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Un turno cerrado ya no mueve dinero.
                    Dim operable = TurnoOperablePor(cn, tx, cajaSesionId, usuarioId)
                    ' A Nothing result is treated the same as a closed shift.
                    If Not operable.GetValueOrDefault() Then
                        Throw New InvalidOperationException("El turno de caja #" & cajaSesionId & " ya esta cerrado: un turno cerrado ya no mueve dinero.")
                    End If
                    ' Retiro del fondo por un supervisor o administrador: se marca la transaccion con
                    ' teltarel.cierre_turno.
                    If esFondo Then
                        ' set_config with is_local = true lasts only for the current transaction,
                        ' so the cierre_turno flag ends at the commit or rollback below. It is set
                        ' only when the caller is an administrator or a supervisor.
                        If Sesion.EsAdministradorPerfil OrElse EsSupervisorCaja(usuarioId, sucursalId) Then
                            Using cmdCR = New NpgsqlCommand("SELECT set_config('teltarel.cierre_turno', 'on', true)", cn, tx)
                                cmdCR.ExecuteScalar()
                            End Using
                        End If
                    End If
                    ' Candado de equipo: dos maquinas no mueven el fondo a la vez.
                    ExigirEquipoDelTurno(cn, tx, cajaSesionId)
                    ' Si la sucursal no permite saldo negativo, no se saca de la caja mas efectivo del que
                    ' se espera en el cajon. Sin servidor no se valida.
                    If naturaleza = "EGRESO" AndAlso contingencia Is Nothing AndAlso Not CandadosPos.SaldoNegativoPermitido(cn, tx, sucursalId) Then
                        ' Expected cash is read before this movement is inserted, so it does not
                        ' yet include this movement. A negative balance is shown as zero in the
                        ' message.
                        Dim disponible = CalcularEfectivoEsperadoConConexion(cn, tx, cajaSesionId)
                        If importe > disponible Then Throw New InvalidOperationException("No hay efectivo suficiente en el cajon: tiene " & FormatoPos.Moneda(Math.Max(disponible, 0D)) & " y se quieren sacar " & FormatoPos.Moneda(importe) & ". Registra primero la entrada de dinero, o saca solo lo que hay.")
                    End If

                    ' Un gasto se registra desde una caja que acepte gastos. Un turno sin caja solo puede
                    ' registrar gastos si la sucursal no tiene cajas activas.
                    If conceptoGastoId.HasValue Then
                        Using cmdVC As New NpgsqlCommand("SELECT s.caja_id, COALESCE(c.acepta_gastos, false), COALESCE(c.codigo, ''),        EXISTS (SELECT 1 FROM cat_cajas x WHERE x.sucursal_id = s.sucursal_id AND x.activo = true) FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@id", cn)
                            cmdVC.Transaction = tx
                            cmdVC.Parameters.AddWithValue("@id", cajaSesionId)
                            Using rvc = cmdVC.ExecuteReader(CommandBehavior.Default)
                                ' If the session row is missing, neither till check runs.
                                If rvc.Read() Then
                                    Dim sinCaja = rvc.IsDBNull(0)
                                    ' A session with no till is allowed to record expenses only
                                    ' when its branch has no active tills at all.
                                    If sinCaja AndAlso rvc.GetBoolean(3) Then Throw New InvalidOperationException("Este turno no tiene caja asignada y la sucursal si tiene cajas: el gasto se registra desde una caja que acepte gastos.")
                                    If Not sinCaja AndAlso Not rvc.GetBoolean(1) Then Throw New InvalidOperationException("La caja " & rvc.GetString(2) & " no acepta gastos (Catalogo de cajas): registralo como retiro sin concepto de gasto, o desde una caja que los acepte.")
                                End If
                            End Using
                        End Using
                    End If

                    ' This stays Nothing unless the concept requires an employee and the one given
                    ' is active. An employee passed with a concept that does not need one is not
                    ' saved.
                    Dim empleadoIdEsperado As Integer? = Nothing
                    ' Con prenomina, el concepto lo valida y lo devuelve el pago de la prenomina.
                    If porPrenomina Then concepto = NominaPrenominaPos.ValidarPagoDesdeCaja(cn, tx, prenominaId.Value, sucursalId, importe, concepto)

                    ' El concepto de gasto obliga a una familia activa: clasificar no es un paso opcional.
                    ' Si el concepto no exige empleado, no se captura; si lo exige, se valida.
                    If conceptoGastoId.HasValue AndAlso valePrestamoId.GetValueOrDefault() <= 0 AndAlso Not porPrenomina Then
                        ' Vale payments and prenomina payments skip this concept validation. Their
                        ' own calls check them instead.
                        Dim nombreCG As String = "", familiaExiste As Boolean = False, familiaActiva As Boolean = False, requiereEmpleado As Boolean = False, conceptoActivo As Boolean = False, esPrestamoEmp As Boolean = False, empObligatorio As Boolean = False
                        ' An employee is required when the family asks for one and the concept is
                        ' not marked sin_empleado, or always when the concept is linked to a
                        ' payroll concept. The obligatory flag follows the same rule, adding the
                        ' family's empleado_obligatorio.
                        Using cmdCG As New NpgsqlCommand("SELECT g.nombre, g.activo, f.id IS NOT NULL, COALESCE(f.activo,false),        ((COALESCE(f.requiere_empleado,false) AND NOT g.sin_empleado) OR g.nom_concepto_id IS NOT NULL),        ((COALESCE(f.requiere_empleado AND f.empleado_obligatorio,false) AND NOT g.sin_empleado) OR g.nom_concepto_id IS NOT NULL),        (g.nom_concepto_id IS NOT NULL) FROM cat_conceptos_gasto g LEFT JOIN cat_familias_gasto f ON f.id = g.familia_id WHERE g.id=@g", cn, tx)
                            cmdCG.Parameters.AddWithValue("@g", conceptoGastoId.Value)
                            Using r = cmdCG.ExecuteReader(CommandBehavior.Default)
                                If Not r.Read() Then Throw New InvalidOperationException("El concepto de gasto ya no existe.")
                                nombreCG = r.GetString(0) : conceptoActivo = r.GetBoolean(1)
                                familiaExiste = r.GetBoolean(2) : familiaActiva = r.GetBoolean(3)
                                requiereEmpleado = r.GetBoolean(4) : empObligatorio = r.GetBoolean(5)
                                esPrestamoEmp = r.GetBoolean(6)
                            End Using
                        End Using
                        If Not conceptoActivo Then Throw New InvalidOperationException("El concepto '" & nombreCG & "' esta inactivo: elige otro.")
                        If Not familiaExiste OrElse Not familiaActiva Then Throw New InvalidOperationException("El concepto '" & nombreCG & "' no pertenece a una familia activa: la oficina tiene que clasificarlo (Conceptos de gasto).")
                        ' A required but non-obligatory employee may be left out. The movement is
                        ' then saved without an employee.
                        If requiereEmpleado AndAlso empleadoId.GetValueOrDefault() <= 0 Then
                            If empObligatorio Then Throw New InvalidOperationException(If(esPrestamoEmp, "'" & nombreCG & "' es un prestamo a empleado: elige al empleado.", "'" & nombreCG & "' exige empleado (la familia lo pide): elige a quien se le paga."))
                        End If
                        If requiereEmpleado AndAlso empleadoId.GetValueOrDefault() > 0 Then
                            Using cmdE As New NpgsqlCommand("SELECT COUNT(*) FROM nom_empleados WHERE id=@e AND activo", cn, tx)
                                cmdE.Parameters.AddWithValue("@e", empleadoId.Value)
                                If CLng(cmdE.ExecuteScalar()) = 0 Then Throw New InvalidOperationException("El empleado elegido no existe o esta inactivo.")
                            End Using
                            empleadoIdEsperado = empleadoId
                        End If
                    End If

                    ' El empleado a quien se paga el gasto se guarda junto con el movimiento, para poder
                    ' sacar las cuentas por empleado.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_caja_movimientos (caja_sesion_id, tipo_movimiento, naturaleza, importe, concepto, concepto_gasto_id, usuario_id, usuario_autorizo_id, empleado_id, recibe_nombre" & If(fechaManual.HasValue, ", fecha", "") & ") VALUES (@caja,@tipo,@nat,@imp,@con,@cg,@usr,@aut,@emp,NULLIF(@recibe,'')" & If(fechaManual.HasValue, ",@fo", "") & ")", cn)
                        cmd.Transaction = tx
                        ' The fecha column appears in the insert only for contingency movements.
                        ' Otherwise it is left out of the column list.
                        If fechaManual.HasValue Then cmd.Parameters.Add("@fo", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = fechaManual.Value
                        cmd.Parameters.AddWithValue("@caja", cajaSesionId)
                        cmd.Parameters.AddWithValue("@tipo", tipoMovimiento)
                        cmd.Parameters.AddWithValue("@nat", naturaleza)
                        cmd.Parameters.AddWithValue("@imp", importe)
                        cmd.Parameters.AddWithValue("@con", If(String.IsNullOrWhiteSpace(concepto), CObj(DBNull.Value), concepto))
                        cmd.Parameters.AddWithValue("@cg", If(conceptoGastoId.HasValue, CObj(conceptoGastoId.Value), DBNull.Value))
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@aut", If(solicitudId.HasValue, CObj(solicitudId.Value), DBNull.Value))
                        cmd.Parameters.Add(New NpgsqlParameter("@emp", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(empleadoIdEsperado.HasValue, CObj(empleadoIdEsperado.Value), DBNull.Value)})
                        ' The recipient name is cut to 120 characters, and an empty or blank name
                        ' is saved as NULL through NULLIF.
                        cmd.Parameters.AddWithValue("@recibe", Left((If(recibeNombre, "")).Trim(), 120))
                        cmd.ExecuteNonQuery()
                        ' The id is needed by everything below: the prenomina link, the project
                        ' mark, the vale, loan and treasury records, and the recipient update.
                        movimientoId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' El pago de la prenomina se liga al movimiento recien hecho, en la misma transaccion.
                    If porPrenomina Then NominaPrenominaPos.LigarPagoDesdeCaja(cn, tx, prenominaId.Value, movimientoId, importe, usuarioId)

                    ' Un gasto de proyecto se cobra contra su presupuesto y queda marcado en el proyecto.
                    If proyectoId.GetValueOrDefault() > 0 Then
                        ' This check runs after the insert, so throwing here rolls back the
                        ' movement as well.
                        If Not conceptoGastoId.HasValue OrElse naturaleza <> "EGRESO" Then Throw New InvalidOperationException("Solo un gasto se carga a un proyecto.")
                        Dim ampliacionId = ProyectosPos.ExigirPresupuesto(cn, tx, proyectoId.Value, importe, usuarioId, fichaProyecto, ampliacion)
                        ProyectosPos.Marcar(cn, tx, "ven_caja_movimientos", movimientoId, proyectoId.Value, ampliacionId)
                    End If

                    ' Se entrega un vale de prestamo y/o un anticipo o prestamo a empleado: y su movimiento de caja se liga.
                    ' Se guarda el empleado para ponerle el nombre a recibe_nombre.
                    Dim empleadoVale = 0
                    ' Only one of these four paths runs: the vale, the loan or advance tied to a
                    ' concept, the float withdrawal, or a common treasury movement.
                    If valePrestamoId.GetValueOrDefault() > 0 Then
                        If naturaleza <> "EGRESO" Then Throw New InvalidOperationException("Pagar un vale de prestamo es un RETIRO de la caja.")
                        ' Se entrega el vale y se liga al movimiento.
                        PuenteOperativoPos.EntregarVale(cn, tx, valePrestamoId.Value, cajaSesionId, movimientoId, importe)
                        Using cmd As New NpgsqlCommand("SELECT empleado_id FROM nom_prestamos WHERE id=@p", cn, tx)
                            cmd.Parameters.AddWithValue("@p", valePrestamoId.Value)
                            Dim eobj = cmd.ExecuteScalar()
                            If eobj IsNot Nothing AndAlso Not IsDBNull(eobj) Then empleadoVale = CInt(eobj)
                        End Using
                    ElseIf conceptoGastoId.HasValue Then
                        ' Concepto de gasto ligado a un prestamo o adelanto a empleado: se otorga aqui mismo,
                        ' contra la caja de ESTA sesion.
                        Dim conceptoNominaId = 0, nombreCG As String = "", tipoBase = "PRESTAMO"
                        ' If the concept row is missing, conceptoNominaId stays 0 and no loan is
                        ' granted.
                        Using cmdCPP As New NpgsqlCommand("SELECT COALESCE(nom_concepto_id,0), nombre, nom_modalidad FROM cat_conceptos_gasto WHERE id=@g", cn, tx)
                            cmdCPP.Parameters.AddWithValue("@g", conceptoGastoId.Value)
                            Using r = cmdCPP.ExecuteReader(CommandBehavior.Default)
                                If r.Read() Then conceptoNominaId = r.GetInt32(0) : nombreCG = r.GetString(1) : tipoBase = r.GetString(2)
                            End Using
                        End Using
                        If conceptoNominaId > 0 Then
                            ' Any modalidad other than ADELANTO is granted as a loan.
                            If tipoBase = "ADELANTO" Then
                                If naturaleza <> "EGRESO" Then Throw New InvalidOperationException("Un anticipo a empleado es un RETIRO de la caja.")
                                PuenteOperativoPos.OtorgarAdelantoDesdeCaja(cn, tx, cajaSesionId, movimientoId, If(empleadoId, 0), importe, nombreCG)
                            Else
                                If naturaleza <> "EGRESO" Then Throw New InvalidOperationException("Un prestamo a empleado es un RETIRO de la caja.")
                                ' With no number of discounts given, the loan is granted with 1.
                                PuenteOperativoPos.OtorgarPrestamoDesdeCaja(cn, tx, cajaSesionId, movimientoId, If(empleadoId, 0), importe, If(descuentos, 1), conceptoNominaId, nombreCG)
                            End If
                            empleadoVale = If(empleadoId, 0)
                        End If
                    ElseIf esFondo Then
                        ' El retiro del fondo lo registra tesoreria.
                        TesoreriaPos.RegistrarRetiroDelFondo(cn, tx, sucursalId, cajaSesionId, movimientoId, importe, usuarioId, concepto, fechaManual)
                    Else
                        ' El retiro o deposito comun lo registra tesoreria; si el efectivo sale a un
                        ' repositorio que termina en un acreedor, se le paga a ese acreedor.
                        Dim reposDesdeCaja = TesoreriaPos.RegistrarRetiroDeCaja(cn, tx, sucursalId, cajaSesionId, movimientoId, naturaleza, importe, usuarioId, concepto, fechaManual, If(naturaleza = "EGRESO", repositorioDestinoId.GetValueOrDefault(), 0), fichaCruce)
                        ' Only a withdrawal is routed on to a supplier. For a deposit, the
                        ' repository argument above is sent as 0.
                        If reposDesdeCaja.HasValue AndAlso naturaleza = "EGRESO" Then
                            Dim acreedor = TesoreriaPos.AcreedorDelRepositorio(cn, tx, reposDesdeCaja.Value)
                            ' No till session is passed here, so any advance left over is linked
                            ' to the repository instead.
                            If acreedor.HasValue Then PagarAlAcreedor(cn, tx, acreedor.Value, sucursalId, usuarioId, importe, "Retiro de caja #" & movimientoId & ", sesion " & cajaSesionId, Nothing, reposDesdeCaja.Value)
                        End If
                    End If

                    ' A quien recibe se le pone el nombre del empleado, asi aparece en los reportes.
                    If empleadoVale > 0 Then
                        ' This overwrites whatever recipient name the caller gave with the
                        ' employee's full name, cut to 120 characters.
                        Using cmdn As New NpgsqlCommand("UPDATE ven_caja_movimientos SET recibe_nombre = LEFT((SELECT TRIM(nombre || ' ' || apellido) FROM nom_empleados WHERE id=@e), 120) WHERE id=@m", cn, tx)
                            cmdn.Parameters.AddWithValue("@e", empleadoVale)
                            cmdn.Parameters.AddWithValue("@m", movimientoId)
                            cmdn.ExecuteNonQuery()
                        End Using
                    End If

                    tx.Commit()
                Catch
                    ' Any error rolls back every step above, including the insert and the links to
                    ' treasury, vale, loan and project.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' The log entries are written after the commit, outside the transaction, so the movement
        ' is already saved when they run.
        Dim manualDesc As String = tipoMovimiento & " " & naturaleza & " " & importe.ToString("N2")
        If fechaManual.HasValue Then manualDesc &= ". Hecho SIN SERVIDOR a las " & fechaManual.Value.ToString(FormatoPos.FormatoFechaHora) & ", entregado al volver"
        Bitacora.RegistrarBitacora("MOVIMIENTO_CAJA", "caja_movimientos", cajaSesionId, manualDesc)
        If sinFichaEnContingencia Then
            ' El movimiento salio sin servidor, sin ficha de donde sacarla: queda registrado para que se
            ' revise al volver.
            Try
                ' Errors from this second entry are swallowed, so the movement id is still
                ' returned.
                Bitacora.RegistrarBitacora("MOVIMIENTO_SIN_SERVIDOR_SIN_FICHA", "ven_caja_movimientos", movimientoId, "Movimiento de caja hecho sin servidor, sin ficha de supervisor (no habia de donde expedirla): " & tipoMovimiento & " " & naturaleza & " " & importe.ToString("N2") & ". Revisar.")
            Catch
            End Try
        End If
        Return movimientoId
    End Function


    ' ---------- Entrega al acreedor: el escalon final de la ruta del dinero ----------
    ' La ruta es sucursal -> repositorio destino de la caja -> acreedor del repositorio.
    Friend Function AcreedorDeLaSesion(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long) As Integer?
        Dim sucursalId As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@s", cn, tx)
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            Dim o = cmd.ExecuteScalar()
            ' A session that does not exist has no route and gives Nothing.
            If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
            sucursalId = CInt(o)
        End Using
        Dim repositorioId = TesoreriaPos.RepositorioDestinoDeLaCaja(cn, tx, sucursalId, cajaSesionId)
        If Not repositorioId.HasValue Then Return Nothing
        Return TesoreriaPos.AcreedorDelRepositorio(cn, tx, repositorioId.Value)
    End Function

    ' Paga al acreedor con el efectivo de la caja: se abonan sus documentos abiertos, del que vence
    ' primero al ultimo. Si el efectivo rebasa lo que se le debe, el remanente queda como anticipo a
    ' favor con el acreedor.
    Friend Function PagarAlAcreedor(cn As NpgsqlConnection, tx As NpgsqlTransaction, proveedorId As Integer, sucursalId As Integer,
                                     usuarioId As Integer, importe As Decimal, concepto As String,
                                     cajaSesionId As Long?, repositorioId As Integer?) As Long
        Dim aplicaciones As New List(Of Tuple(Of Long, Decimal))
        Dim restante = importe
        ' Documents are paid from the earliest due date on. A document with no due date is ordered
        ' by its own date, and the date and id break ties so the order is repeatable.
        Using cmd As New NpgsqlCommand("SELECT d.id, d.saldo FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbLf & "WHERE d.proveedor_id=@p AND d.estatus='ABIERTO' AND d.saldo > 0 AND t.afecta_cxc_cxp AND t.naturaleza='CARGO'" & vbLf & "ORDER BY COALESCE(d.fecha_vencimiento, d.fecha), d.fecha, d.id", cn, tx)
            cmd.Parameters.AddWithValue("@p", proveedorId)
            Using r = cmd.ExecuteReader(CommandBehavior.Default)
                ' The half-cent threshold stops the loop once what is left would round to zero.
                ' For example, 1,000.00 against open balances of 600.00 and 700.00 applies 600.00
                ' and then 400.00, and the loop ends with nothing left over.
                While r.Read() AndAlso restante > 0.004D
                    Dim aplicar = Math.Min(r.GetDecimal(1), restante)
                    aplicaciones.Add(Tuple.Create(r.GetInt64(0), Math.Round(aplicar, 2)))
                    ' The rounded amount is subtracted, not the raw one, so the applications plus
                    ' any remainder always add up to the importe that was received.
                    restante -= Math.Round(aplicar, 2)
                End While
            End Using
        End Using
        Dim id As Long = 0
        ' A supplier payment is recorded only when at least one document received money.
        If aplicaciones.Count > 0 Then id = CxPPos.RegistrarPagoProveedorEnTransaccion(cn, tx, proveedorId, sucursalId, repositorioId, usuarioId, aplicaciones, concepto & " (entrega al acreedor)", Nothing, cajaSesionId, Nothing, False, Nothing, True, False)
        ' Si sobro dinero, se deja a favor con el acreedor.
        If restante > 0.004D Then
            ' Money left after every open document gets its share becomes an advance in the
            ' supplier's favour. For example, 1,000.00 against 300.00 owed leaves a 700.00
            ' advance. The repository is passed only when there is no till session, so an advance
            ' made from a till is linked to the session.
            Dim anticipoId = CobranzaOperacionesPos.RegistrarAnticipoEnTransaccion(cn, tx, FamiliaCobranza.Proveedor, proveedorId, sucursalId, usuarioId, Math.Round(restante, 2), concepto & " (saldo a favor con el acreedor)",
                                                                                    Nothing, cajaSesionId, If(cajaSesionId.HasValue, Nothing, repositorioId), Nothing, True)
            ' The payment id wins when both a payment and an advance exist. If the importe was at
            ' or below the half-cent threshold, no row is written and the result is 0.
            If id = 0 Then id = anticipoId
        End If
        Return id
    End Function

    ' Entrega el efectivo de la caja al acreedor en el que termina la ruta del dinero de la sesion.
    ' Si la ruta no termina en un acreedor, el efectivo se retira a tesoreria.
    Public Function RegistrarRetiroAlAcreedor(cajaSesionId As Long, importe As Decimal, usuarioId As Integer, Optional ficha As String = Nothing) As Long
        ' Zero and negative amounts are rejected before any authorization is attempted.
        If importe <= 0D Then Throw New InvalidOperationException("El importe de la entrega debe ser mayor a cero.")
        Dim sucursalId = ObtenerSucursalDeSesion(cajaSesionId)
        If Not Sesion.EsAdministradorPerfil AndAlso Not EsSupervisorCaja(usuarioId, sucursalId) Then
            ' Ni admin ni supervisor: se consume la ficha de un supervisor (o se autoautoriza).
            Using cnF = Conexion.ObtenerConexion()
                cnF.Open()
                ' Only the check matters here. The returned authorizer id is not used by this
                ' method.
                FichasAutorizacionPos.ConsumirOAutoautorizar(cnF, Nothing, ficha, usuarioId, "MOVIMIENTO_CAJA", CajaDeLaSesion(cnF, Nothing, cajaSesionId), "ven_caja_sesiones", cajaSesionId.ToString())
            End Using
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Candado de equipo: la entrega al acreedor tambien saca efectivo del fondo.
                    ExigirEquipoDelTurno(cn, tx, cajaSesionId)
                    ' The creditor is resolved inside the transaction, after the equipment lock.
                    Dim acreedorId = AcreedorDeLaSesion(cn, tx, cajaSesionId)
                    If Not acreedorId.HasValue Then Throw New InvalidOperationException("El escalon al que entrega esta caja no termina en un acreedor (Tesoreria > Ruta del dinero): el efectivo se retira a tesoreria.")
                    ' The till session is passed, so any leftover advance is linked to the session
                    ' and not to a repository.
                    Dim id = PagarAlAcreedor(cn, tx, acreedorId.Value, sucursalId, usuarioId, importe, "Entrega desde la caja, sesion " & cajaSesionId, cajaSesionId, Nothing)
                    tx.Commit()
                    ' This is logged only after the commit, so a rolled-back delivery leaves no
                    ' log entry.
                    Bitacora.RegistrarBitacora("RETIRO_ACREEDOR", "ven_caja_sesiones", cajaSesionId, "Entrega de " & importe.ToString("N2") & " al proveedor " & acreedorId.Value & ", documento " & id)
                    Return id
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' El acreedor al que llega el efectivo de la sesion, con su nombre; Nothing si la ruta no termina
    ' en un acreedor.
    Public Function ObtenerAcreedorDeSesion(cajaSesionId As Long) As (ProveedorId As Integer, Nombre As String)?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' This is read with no transaction, because nothing is written here.
            Dim acreedorId = AcreedorDeLaSesion(cn, Nothing, cajaSesionId)
            If Not acreedorId.HasValue Then Return Nothing
            Using cmd As New NpgsqlCommand("SELECT nombre::text FROM cat_proveedores WHERE id=@p", cn)
                cmd.Parameters.AddWithValue("@p", acreedorId.Value)
                ' A supplier row that is missing comes back as an empty name, because
                ' Convert.ToString turns Nothing into an empty string.
                Return (acreedorId.Value, Convert.ToString(cmd.ExecuteScalar()))
            End Using
        End Using
    End Function

    ' Solo movimientos sueltos de deposito o retiro que no vienen de un documento, del mas reciente
    ' al mas antiguo.
    Public Function ObtenerMovimientosManualesTurno(cajaSesionId As Long) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Movements linked to a document are left out. Cancelled movements are still listed
            ' with their status, and a NULL status shows as VIGENTE.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT m.id, m.fecha, m.tipo_movimiento, m.naturaleza, m.importe, COALESCE(m.concepto,'') concepto, COALESCE(g.nombre,'') concepto_gasto, u.nombre usuario, COALESCE(m.estatus,'VIGENTE') estatus, COALESCE(uc.nombre,'') cancelado_por, m.cancelado_en, COALESCE(m.motivo_cancelacion,'') motivo_cancelacion FROM ven_caja_movimientos m JOIN sis_usuarios u ON u.id = m.usuario_id LEFT JOIN cat_conceptos_gasto g ON g.id = m.concepto_gasto_id LEFT JOIN sis_usuarios uc ON uc.id = m.cancelado_por_usuario_id WHERE m.caja_sesion_id=@s AND m.tipo_movimiento IN ('DEPOSITO','RETIRO') AND m.documento_id IS NULL ORDER BY m.fecha DESC", cn))
                da.SelectCommand.Parameters.AddWithValue("@s", cajaSesionId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module

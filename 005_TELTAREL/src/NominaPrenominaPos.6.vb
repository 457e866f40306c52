' Records manual prenomina adjustments for an employee and date range in PostgreSQL through
' Npgsql: captured concept values, authorizations and cancellations, one-off bonuses or
' deductions, day justifications, deferred loan discounts and postponed advances. Most writes are
' upserts keyed on the employee plus the exact start and end dates, so repeating an action updates
' the same row instead of adding another. Writes with more than one step (marking a capture,
' adding a one-off concept, resetting an employee) share one transaction and write to Bitacora
' only after the commit. RestablecerEmpleado undoes these adjustments unless a closed prenomina
' covers the same branch and dates. The private helpers at the end read a saved prenomina, its id,
' its state and its closing dates through a connection and transaction supplied by the caller.
Imports Npgsql

Partial Public Module NominaPrenominaPos

    ''' <summary>Guarda (o actualiza) la captura de un concepto del empleado en el periodo: valor y factor.</summary>
    Public Sub GuardarCaptura(dto As PrenominaCapturaDTO)
        ' Opens its own connection and runs one statement, so no explicit transaction is used. The
        ' ON CONFLICT target requires a unique constraint or index on these four columns in
        ' PostgreSQL.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' On conflict only valor, factor, activo and updated_at change. Any authorization or
            ' cancellation flags set by EscribirMarcaCaptura therefore survive a later re-capture,
            ' and a row that had been deactivated becomes active again.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_prenomina_capturas (empleado_id, concepto_id, fecha_inicio, fecha_fin, valor, factor, activo) " &
                "VALUES (@e,@c,@i,@f,@v,@fa,TRUE) " &
                "ON CONFLICT (empleado_id, concepto_id, fecha_inicio, fecha_fin) " &
                "DO UPDATE SET valor=EXCLUDED.valor, factor=EXCLUDED.factor, activo=TRUE, updated_at=now()", cn)

                cmd.Parameters.AddWithValue("@e", dto.EmpleadoId)
                cmd.Parameters.AddWithValue("@c", dto.ConceptoId)
                cmd.Parameters.AddWithValue("@i", dto.FechaInicio)
                cmd.Parameters.AddWithValue("@f", dto.FechaFin)
                ' An empty nullable Valor is sent as DBNull, so on update EXCLUDED.valor is NULL
                ' and the stored value is cleared rather than kept. Boxing to Object lets the If
                ' operator return either the value or DBNull.Value.
                cmd.Parameters.AddWithValue("@v", If(dto.Valor.HasValue, CType(dto.Valor.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@fa", If(dto.Factor.HasValue, CType(dto.Factor.Value, Object), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    '  AJUSTES MANUALES DE CONCEPTOS
    ' ----------------------------------------------------------------------

    ''' <summary>Autoriza un concepto sujeto a regla en el periodo, con la nota de por que
    ''' se autoriza.</summary>
    Public Sub AutorizarConcepto(empleadoId As Integer, conceptoId As Integer,
                                 inicio As Date, fin As Date, nota As String)
        ' The fragment sets approval, note and user and also clears cancelado. Authorizing a
        ' concept therefore undoes an earlier baja on the same employee, concept and dates. @nota
        ' and @usr are bound inside EscribirMarcaCaptura.
        EscribirMarcaCaptura(empleadoId, conceptoId, inicio, fin,
            "aprobado_regla=TRUE, autorizo_nota=@nota, autorizo_usuario=@usr, cancelado=FALSE",
            nota, "AUTORIZAR_CONCEPTO_PRENOMINA", "Autorizacion manual de concepto")
    End Sub

    ''' <summary>Da de baja un concepto en el periodo: no se paga.</summary>
    Public Sub DarDeBajaConcepto(empleadoId As Integer, conceptoId As Integer,
                                 inicio As Date, fin As Date, nota As String)
        ' aprobado_regla is not touched here, so an earlier authorization stays recorded on the
        ' row alongside the cancellation. AutorizarConcepto later resets cancelado to FALSE.
        EscribirMarcaCaptura(empleadoId, conceptoId, inicio, fin,
            "cancelado=TRUE, cancelado_nota=@nota, cancelado_usuario=@usr",
            nota, "BAJA_CONCEPTO_PRENOMINA", "Baja manual de concepto en el periodo")
    End Sub

    ''' <summary>Crea -si no existe- la linea de captura y le aplica los cambios de
    ''' autorizacion o de baja. Lo usan AutorizarConcepto y DarDeBajaConcepto.</summary>
    Private Sub EscribirMarcaCaptura(empleadoId As Integer, conceptoId As Integer,
                                     inicio As Date, fin As Date, asignaciones As String,
                                     nota As String, accion As String, descripcion As String)
        ' The user name is read once, before the connection opens, and is the value bound to @usr
        ' in the UPDATE below.
        Dim usuario As String = Sesion.Actual.NombreUsuarioActual
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' The DO NOTHING insert ensures a row exists before the UPDATE runs. Without it,
                ' marking a concept that was never captured would update zero rows and silently
                ' record nothing. An existing row keeps its valor and factor, and a new row is
                ' created without them.
                Using crear As New NpgsqlCommand(
                    "INSERT INTO nom_prenomina_capturas (empleado_id, concepto_id, fecha_inicio, fecha_fin, activo) " &
                    "VALUES (@e,@c,@i,@f,TRUE) " &
                    "ON CONFLICT (empleado_id, concepto_id, fecha_inicio, fecha_fin) DO NOTHING", cn, tx)
                    crear.Parameters.AddWithValue("@e", empleadoId)
                    crear.Parameters.AddWithValue("@c", conceptoId)
                    crear.Parameters.AddWithValue("@i", inicio)
                    crear.Parameters.AddWithValue("@f", fin)
                    crear.ExecuteNonQuery()
                End Using

                ' The caller's fragment is placed as-is in the SET list and may refer to the @nota
                ' and @usr parameters bound below. This method appends updated_at. The WHERE
                ' clause uses the same four-column key as the insert above, so it hits exactly the
                ' row that was just ensured.
                Using marcar As New NpgsqlCommand(
                    $"UPDATE nom_prenomina_capturas SET {asignaciones}, updated_at=now() " &
                    "WHERE empleado_id=@e AND concepto_id=@c AND fecha_inicio=@i AND fecha_fin=@f", cn, tx)
                    marcar.Parameters.AddWithValue("@e", empleadoId)
                    marcar.Parameters.AddWithValue("@c", conceptoId)
                    marcar.Parameters.AddWithValue("@i", inicio)
                    marcar.Parameters.AddWithValue("@f", fin)
                    ' A Nothing note or user becomes an empty string, so the column receives ''
                    ' rather than NULL.
                    marcar.Parameters.AddWithValue("@nota", If(nota, ""))
                    marcar.Parameters.AddWithValue("@usr", If(usuario, ""))
                    marcar.ExecuteNonQuery()
                End Using
                ' Both statements commit together. Bitacora is called after the commit and is not
                ' given the transaction, so the log entry is not part of it.
                tx.Commit()
                ' The description has the form "<descripcion>. Concepto: 12, periodo <inicio> -
                ' <fin>". The trimmed note is appended only when it is not blank, and both dates
                ' use FormatoPos.FormatoFecha.
                Bitacora.RegistrarBitacora(accion, "nom_prenomina_capturas", empleadoId,
                    descripcion & ". Concepto: " & conceptoId & ", periodo " & inicio.ToString(FormatoPos.FormatoFecha) & " - " & fin.ToString(FormatoPos.FormatoFecha) &
                    If(String.IsNullOrWhiteSpace(nota), "", ", nota: " & nota.Trim()))
            End Using
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    '  BONOS / DEDUCCIONES DE UNA SOLA VEZ
    ' ----------------------------------------------------------------------

    ''' <summary>Conceptos que se pueden agregar de una sola vez a este empleado: activos,
    ''' del periodo (o sin periodo), que no son de prestamo y que el empleado no tiene ya
    ''' asignados de forma activa en las fechas del periodo.</summary>
    Public Function ConceptosParaUnicaVez(empleadoId As Integer, periodoId As Integer,
                                          inicio As Date, fin As Date) _
                                          As List(Of ConceptoUnicoDisponibleDTO)
        ' The list starts empty, so when no concept qualifies the caller receives an empty list,
        ' not Nothing.
        Dim lista As New List(Of ConceptoUnicoDisponibleDTO)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Offers active concepts tied to this period or to no period, excluding loan concepts;
            ' the tipo_aplicacion comparison ignores case and treats NULL as ''. NOT EXISTS
            ' removes concepts that have an active assignment overlapping the period, where a NULL
            ' start or end counts as open-ended. Example for 1–15 March: an assignment starting 10
            ' March with no end passes both tests and hides the concept, while one that ended 28
            ' February fails 28 Feb >= 1 Mar and leaves it offered.
            Using cmd As New NpgsqlCommand(
                "SELECT c.id, c.nombre || ' (' || c.tipo || ')' AS descripcion, c.tipo, c.valor, c.editable_prenomina " &
                "FROM nom_conceptos c WHERE c.activo AND (c.periodo_id = @p OR c.periodo_id IS NULL)   AND UPPER(COALESCE(c.tipo_aplicacion,'')) <> 'PRESTAMO'   AND NOT EXISTS (SELECT 1 FROM nom_empleado_conceptos a                   WHERE a.empleado_id = @e AND a.concepto_id = c.id AND a.activo                     AND (a.fecha_inicio IS NULL OR a.fecha_inicio <= @f)                     AND (a.fecha_fin IS NULL OR a.fecha_fin >= @i)) " &
                "ORDER BY c.tipo, c.nombre", cn)
                cmd.Parameters.AddWithValue("@p", periodoId)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@i", inicio)
                cmd.Parameters.AddWithValue("@f", fin)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Ordinals match the SELECT order: id, descripcion, tipo, valor,
                        ' editable_prenomina.
                        lista.Add(New ConceptoUnicoDisponibleDTO() With {
                            .Id = dr.GetInt32(0),
                            .Descripcion = dr.GetString(1),
                            .Tipo = dr.GetString(2),
                            .Valor = dr.GetDecimal(3),
                            .EditablePrenomina = dr.GetBoolean(4)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Liga un concepto de una sola vez a la prenomina como captura autorizada
    ''' del periodo, con el motivo. Si el concepto es editable en prenomina se guarda el
    ''' importe capturado; si no, la captura queda sin valor.</summary>
    Public Sub AgregarConceptoUnico(dto As ConceptoUnicoRequestDTO)
        ' The motive is checked before any database work.
        If String.IsNullOrWhiteSpace(dto.Motivo) Then Throw New ArgumentException(
            "El motivo es obligatorio: es lo que explica este pago cuando se revise la nomina despues.")
        ' The availability query doubles as validation, so listing and adding apply the same
        ' filter. A concept id missing from that list (inactive, a loan, from another period, or
        ' already assigned) is rejected. The query runs on its own connection before the
        ' transaction below is opened.
        Dim concepto = ConceptosParaUnicaVez(dto.EmpleadoId, dto.PeriodoId, dto.FechaInicio, dto.FechaFin).
            FirstOrDefault(Function(c) c.Id = dto.ConceptoId)
        If concepto Is Nothing Then Throw New ArgumentException(
            "Ese concepto no se puede agregar de una sola vez a este empleado: o ya lo tiene asignado de forma permanente, o es de prestamo, o esta inactivo.")
        ' A non-editable concept is stored with a NULL valor and dto.Importe is ignored. Example:
        ' EditablePrenomina False, concept Valor 500, Importe 800 gives valor NULL in the row, and
        ' the log shows 500 formatted with two decimals.
        Dim valorCaptura As Object = If(concepto.EditablePrenomina, CType(dto.Importe, Object), DBNull.Value)
        Dim usuario As String = Sesion.Actual.NombreUsuarioActual
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' The new row is authorized and not cancelled in a single statement. On conflict
                ' factor is not in the SET list, so an existing captured factor stays, while
                ' cancelado is cleared. Adding a concept over a row that had been given a baja
                ' revives it.
                Using ins As New NpgsqlCommand(
                    "INSERT INTO nom_prenomina_capturas (empleado_id, concepto_id, fecha_inicio, fecha_fin, valor, factor, aprobado_regla, autorizo_nota, autorizo_usuario, cancelado, activo) " &
                    "VALUES (@e,@c,@i,@f,@v,NULL,TRUE,@nota,@usr,FALSE,TRUE) " &
                    "ON CONFLICT (empleado_id, concepto_id, fecha_inicio, fecha_fin) " &
                    "DO UPDATE SET valor=EXCLUDED.valor, aprobado_regla=TRUE, autorizo_nota=EXCLUDED.autorizo_nota, " &
                    "autorizo_usuario=EXCLUDED.autorizo_usuario, cancelado=FALSE, activo=TRUE, updated_at=now()", cn, tx)
                    ins.Parameters.AddWithValue("@e", dto.EmpleadoId)
                    ins.Parameters.AddWithValue("@c", dto.ConceptoId)
                    ins.Parameters.AddWithValue("@i", dto.FechaInicio)
                    ins.Parameters.AddWithValue("@f", dto.FechaFin)
                    ins.Parameters.AddWithValue("@v", valorCaptura)
                    ' The trimmed motive goes into autorizo_nota, the same column
                    ' AutorizarConcepto fills, so it replaces any earlier authorization note on
                    ' that row.
                    ins.Parameters.AddWithValue("@nota", dto.Motivo.Trim())
                    ins.Parameters.AddWithValue("@usr", If(usuario, ""))
                    ins.ExecuteNonQuery()
                End Using
                tx.Commit()
                ' The logged importe is the captured amount for editable concepts and the
                ' concept's catalog Valor otherwise, so the log matches the amount the capture
                ' stands for.
                Bitacora.RegistrarBitacora("CONCEPTO_UNICO_PRENOMINA", "nom_prenomina_capturas",
                    dto.EmpleadoId,
                    "Bono/deduccion de una sola vez. Concepto: " & concepto.Descripcion &
                    ", periodo " & dto.FechaInicio.ToString(FormatoPos.FormatoFecha) & " - " & dto.FechaFin.ToString(FormatoPos.FormatoFecha) &
                    ", importe: " & (If(concepto.EditablePrenomina, dto.Importe, concepto.Valor)).ToString("N2") &
                    ", motivo: " & dto.Motivo.Trim())
            End Using
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    '  JUSTIFICACIONES DE DIA
    ' ----------------------------------------------------------------------

    ''' <summary>Guarda (o actualiza) la justificacion de un dia del empleado en el periodo.</summary>
    Public Sub GuardarJustificacion(empleadoId As Integer, fecha As Date, tipo As String,
                                    observaciones As String)
        ' Justifications are keyed only by employee and day, not by period, so a day holds at most
        ' one justification. On conflict tipo and observaciones are replaced and the row is
        ' reactivated, but usuario_id and usuario keep the values from the first insert.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_prenomina_justificaciones (empleado_id, fecha, tipo, observaciones, usuario_id, usuario, activo) " &
                "VALUES (@e,@f,@t,@o,@uid,@usr,TRUE) " &
                "ON CONFLICT (empleado_id, fecha) " &
                "DO UPDATE SET tipo=EXCLUDED.tipo, observaciones=EXCLUDED.observaciones, activo=TRUE, updated_at=now()", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@f", fecha)
                cmd.Parameters.AddWithValue("@t", tipo)
                cmd.Parameters.AddWithValue("@o", If(observaciones, ""))
                ' A session user id of zero or less is stored as NULL instead of a non-positive
                ' id.
                cmd.Parameters.AddWithValue("@uid",
                    If(Sesion.Actual.UsuarioActualID > 0, CType(Sesion.Actual.UsuarioActualID, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@usr", If(Sesion.Actual.NombreUsuarioActual, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Retira una justificacion: la marca inactiva, sin borrarla.</summary>
    Public Sub QuitarJustificacion(empleadoId As Integer, fecha As Date)
        ' A soft delete. When no row matches, nothing happens and no error is raised, and a later
        ' GuardarJustificacion on the same day reactivates the row through its upsert.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE nom_prenomina_justificaciones SET activo=FALSE, updated_at=now() " &
                "WHERE empleado_id=@e AND fecha=@f", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@f", fecha)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    '  POSTERGACIONES
    ' ----------------------------------------------------------------------

    ''' <summary>Registra que el descuento de prestamo del empleado se difiere en el
    ''' periodo, con su motivo.</summary>
    Public Sub DiferirPrestamo(empleadoId As Integer, periodoId As Integer,
                               inicio As Date, fin As Date, motivo As String)
        ' The motive is required and is stored trimmed.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException(
            "Diferir un descuento de prestamo exige un motivo.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Keyed by employee, period id and exact dates. On conflict only motivo and activo
            ' change, so the user who first deferred the loan stays on the row.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO nom_prenomina_prestamos_diferidos (empleado_id, periodo_id, fecha_inicio, fecha_fin, motivo, usuario_id, usuario, activo) " &
                "VALUES (@e,@p,@i,@f,@m,@uid,@usr,TRUE) " &
                "ON CONFLICT (empleado_id, periodo_id, fecha_inicio, fecha_fin) " &
                "DO UPDATE SET motivo=EXCLUDED.motivo, activo=TRUE", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@p", periodoId)
                cmd.Parameters.AddWithValue("@i", inicio)
                cmd.Parameters.AddWithValue("@f", fin)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@uid",
                    If(Sesion.Actual.UsuarioActualID > 0, CType(Sesion.Actual.UsuarioActualID, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@usr", If(Sesion.Actual.NombreUsuarioActual, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Prorroga los adelantos activos del periodo al siguiente periodo de nomina
    ''' de la sucursal. Un adelanto solo se prorroga una vez.</summary>
    Public Sub DiferirAdelantos(empleadoId As Integer, sucursalId As Integer,
                                inicio As Date, fin As Date, motivo As String)
        ' Validation happens before the connection opens, so a blank motive never touches the
        ' database.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New ArgumentException(
            "Prorrogar un adelanto exige un motivo.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The branch configuration pair is passed with the current period's end to
            ' SiguientePeriodo, whose returned pair supplies the new nomina start and end.
            Dim cfg = ObtenerConfiguracionPeriodo(cn, sucursalId)
            Dim nueva = SiguientePeriodo(fin, cfg.Item1, cfg.Item2)
            ' NOT postergado enforces the single prorogation: once moved, an advance is flagged
            ' and no longer matches. Only advances whose nomina dates equal this period exactly
            ' are moved. The motive is appended to the observations; for example a NULL
            ' observation becomes " | Prorroga: <motivo>".
            Using cmd As New NpgsqlCommand(
                "UPDATE nom_adelantos SET fecha_nomina_inicio=@ni, fecha_nomina_fin=@nf, postergado=TRUE, " &
                "observaciones=COALESCE(observaciones,'') || ' | Prorroga: ' || @m, updated_at=now() " &
                "WHERE empleado_id=@e AND estado='ACTIVO' AND NOT aplicado AND NOT postergado " &
                "AND fecha_nomina_inicio=@i AND fecha_nomina_fin=@f", cn)
                cmd.Parameters.AddWithValue("@ni", nueva.Item1)
                cmd.Parameters.AddWithValue("@nf", nueva.Item2)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@i", inicio)
                cmd.Parameters.AddWithValue("@f", fin)
                ' A single UPDATE is atomic, so the exception means nothing was changed. It covers
                ' both advances that were already prorogued or applied and the case where the
                ' employee has none in the period.
                If cmd.ExecuteNonQuery() = 0 Then
                    Throw New InvalidOperationException(
                        "No hay adelantos prorrogables de este empleado en el periodo: o ya se prorrogaron una vez, o ya se aplicaron.")
                End If
            End Using
        End Using
    End Sub

    ' ----------------------------------------------------------------------
    '  RESTABLECER EMPLEADO
    ' ----------------------------------------------------------------------

    ''' <summary>Deshace los ajustes del empleado en el periodo: borra sus capturas,
    ''' desactiva sus justificaciones y sus prestamos diferidos, y regresa al periodo los
    ''' adelantos postergados. No procede si la prenomina del periodo esta cerrada.</summary>
    Public Function RestablecerEmpleado(empleadoId As Integer, inicio As Date, fin As Date) As String
        ' All steps share one transaction. Any exception leaves the Using block without a commit,
        ' and disposing an uncommitted Npgsql transaction rolls it back, so a closed prenomina or
        ' a missing employee changes nothing.
        Dim resumen As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim nombre As String, sucursalId As Integer
                ' A NULL branch becomes 0, so the closed check below then searches for prenominas
                ' with sucursal_id 0.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(nombre,''), COALESCE(sucursal_id,0) FROM nom_empleados WHERE id=@e", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Throw New InvalidOperationException("El empleado no existe.")
                        nombre = dr.GetString(0)
                        sucursalId = dr.GetInt32(1)
                    End Using
                End Using
                ' The closed check matches branch and exact dates, not the period id, and blocks
                ' the reset as soon as one CERRADA row exists.
                Using cerrado As New NpgsqlCommand(
                    "SELECT count(*) FROM nom_prenominas " &
                    "WHERE sucursal_id=@s AND fecha_inicio=@i AND fecha_fin=@f AND estado='CERRADA'", cn, tx)
                    cerrado.Parameters.AddWithValue("@s", sucursalId)
                    cerrado.Parameters.AddWithValue("@i", inicio)
                    cerrado.Parameters.AddWithValue("@f", fin)
                    If Convert.ToInt64(cerrado.ExecuteScalar()) > 0 Then Throw New InvalidOperationException(
                        "La prenomina de este periodo esta CERRADA: primero hay que reabrirla.")
                End Using
                Dim ajustes As Integer
                ' Captures are physically deleted, unlike the other tables, which are only
                ' deactivated. The affected-row count feeds the summary.
                Using cmd As New NpgsqlCommand(
                    "DELETE FROM nom_prenomina_capturas " &
                    "WHERE empleado_id=@e AND fecha_inicio=@i AND fecha_fin=@f", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    cmd.Parameters.AddWithValue("@i", inicio)
                    cmd.Parameters.AddWithValue("@f", fin)
                    ajustes = cmd.ExecuteNonQuery()
                End Using
                Dim justificaciones As Integer
                ' BETWEEN includes both ends, so justifications on the first and last day are
                ' withdrawn. AND activo makes the count include only rows that actually changed.
                Using cmd As New NpgsqlCommand(
                    "UPDATE nom_prenomina_justificaciones SET activo=FALSE, updated_at=now() " &
                    "WHERE empleado_id=@e AND fecha BETWEEN @i AND @f AND activo", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    cmd.Parameters.AddWithValue("@i", inicio)
                    cmd.Parameters.AddWithValue("@f", fin)
                    justificaciones = cmd.ExecuteNonQuery()
                End Using
                Dim diferidos As Integer
                Using cmd As New NpgsqlCommand(
                    "UPDATE nom_prenomina_prestamos_diferidos SET activo=FALSE " &
                    "WHERE empleado_id=@e AND fecha_inicio=@i AND fecha_fin=@f AND activo", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    cmd.Parameters.AddWithValue("@i", inicio)
                    cmd.Parameters.AddWithValue("@f", fin)
                    diferidos = cmd.ExecuteNonQuery()
                End Using
                ' Los adelantos postergados con fecha hasta el fin del periodo regresan a este periodo.
                Dim regresados As Integer
                ' This reverses DiferirAdelantos: postergado is cleared, so the advances can be
                ' prorogued once again. The match uses the advance's own fecha, not its current
                ' nomina dates, so any postponed, active, unapplied advance dated up to fin
                ' returns, whatever period it had been moved to.
                Using cmd As New NpgsqlCommand(
                    "UPDATE nom_adelantos SET postergado=FALSE, fecha_nomina_inicio=@i, fecha_nomina_fin=@f, updated_at=now() " &
                    "WHERE empleado_id=@e AND estado='ACTIVO' AND NOT aplicado AND postergado AND fecha <= @f", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empleadoId)
                    cmd.Parameters.AddWithValue("@i", inicio)
                    cmd.Parameters.AddWithValue("@f", fin)
                    regresados = cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                ' Example result: "Ajustes: 3, justificaciones: 1, prestamos diferidos: 0,
                ' adelantos regresados: 2.", which is returned and also appended to the log entry.
                resumen = $"Ajustes: {ajustes}, justificaciones: {justificaciones}, prestamos diferidos: {diferidos}, adelantos regresados: {regresados}."
                Bitacora.RegistrarBitacora("RESTABLECER_EMPLEADO_PRENOMINA",
                    "nom_prenomina_capturas", empleadoId,
                    "Empleado restablecido: " & nombre & ". Periodo: " & inicio.ToString(FormatoPos.FormatoFecha) & " - " & fin.ToString(FormatoPos.FormatoFecha) & ". " & resumen)
            End Using
        End Using
        Return resumen
    End Function

    ' ----------------------------------------------------------------------
    '  PRENOMINAS
    ' ----------------------------------------------------------------------

    ''' <summary>Lista las prenominas dentro de un rango de fechas, con lo pagado de cada una.</summary>
    Public Function ObtenerPrenominas(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        ' A prenomina is listed only when it lies wholly inside the range. With 1–31 March, one
        ' from 25 February to 10 March is left out. pagado sums the non-cancelled payments and is
        ' 0 when there are none; 'Todas' appears when the branch id has no matching branch.
        ' Besides the optional explicit branch filter, the session fragment for p.sucursal_id is
        ' always appended.
        Dim sql As String =
            "SELECT p.id, p.periodo_id, COALESCE(per.descripcion,'') AS periodo, p.sucursal_id, " &
            "COALESCE(s.nombre,'Todas') AS sucursal, p.fecha_inicio, p.fecha_fin, p.estado, p.empleados, " &
            "p.total_sueldo_base, p.total_bonos, p.total_deducciones, p.total_neto, " &
            "p.usuario, p.cerrado_at, " &
            "COALESCE((SELECT SUM(g.importe) FROM nom_prenomina_pagos g WHERE g.prenomina_id = p.id AND NOT g.cancelado),0) AS pagado " &
            "FROM nom_prenominas p " &
            "LEFT JOIN nom_periodos per ON per.id = p.periodo_id " &
            "LEFT JOIN sis_sucursales s ON s.id = p.sucursal_id " &
            "WHERE p.fecha_inicio >= @desde AND p.fecha_fin <= @hasta " &
            If(sucursalId > 0, "AND p.sucursal_id=@s ", "") & Sesion.FragmentoFiltroSucursales("p.sucursal_id") & " " &
            "ORDER BY p.fecha_inicio DESC, s.nombre"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@desde", desde)
                cmd.Parameters.AddWithValue("@hasta", hasta)
                ' @s is bound only when the matching clause was added to the SQL text, keeping the
                ' parameters in step with the query.
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                Return Llenar(cmd)
            End Using
        End Using
    End Function

#Region "Helpers privados de la prenomina"

    ''' <summary>
    ''' Rebuilds a saved prenomina into destino using the caller's connection and transaction. The
    ''' dictionary maps employee id to its DTO so the concept rows read later attach to the right
    ''' employee. Employees are added in the order of sucursal and then empleado.
    ''' </summary>
    Private Sub CargarGuardada(cn As NpgsqlConnection, tx As NpgsqlTransaction, prenominaId As Integer, destino As PrenominaCalculoDTO)
        Dim porEmpleado As New Dictionary(Of Integer, PrenominaEmpleadoDTO)()
        Using cmd As New NpgsqlCommand(
            "SELECT empleado_id, sucursal_id, empleado, numero, sucursal, tipo_pago, " &
            "sueldo_base, dias_trabajados, faltas, justificadas, retardos, bonos, " &
            "descuento_faltas, deducciones, prestamos, adelantos, neto, " &
            "COALESCE(viajes,0) " &
            "FROM nom_prenomina_detalle WHERE prenomina_id=@p ORDER BY sucursal, empleado", cn, tx)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim e As New PrenominaEmpleadoDTO() With {
                        .EmpleadoId = dr.GetInt32(0), .SucursalId = dr.GetInt32(1), .Empleado = dr.GetString(2),
                        .Numero = NuloTexto(dr, 3), .Sucursal = NuloTexto(dr, 4), .TipoPago = NuloTexto(dr, 5),
                        .SueldoBase = dr.GetDecimal(6), .DiasTrabajados = dr.GetInt32(7), .Faltas = dr.GetInt32(8),
                        .Justificadas = dr.GetInt32(9), .Retardos = dr.GetInt32(10), .Bonos = dr.GetDecimal(11),
                        .DescuentoFaltas = dr.GetDecimal(12), .Deducciones = dr.GetDecimal(13),
                        .Prestamos = dr.GetDecimal(14), .Adelantos = dr.GetDecimal(15), .Neto = dr.GetDecimal(16),
                        .Viajes = dr.GetDecimal(17)
                    }
                    ' The dictionary assignment replaces rather than throws, so if an employee id
                    ' appeared twice, concepts would attach to the last DTO read while both stay
                    ' in the list.
                    porEmpleado(e.EmpleadoId) = e
                    destino.Empleados.Add(e)
                End While
            End Using
        End Using
        ' Saldo actual de prestamos de cada empleado.
        For Each e In destino.Empleados
            ' The loan balance is queried live for each employee, not taken from the saved detail,
            ' so it can differ from the balance at the time the prenomina was saved.
            e.SaldoPrestamos = SaldoPrestamosEmpleado(cn, tx, e.EmpleadoId)
        Next

        Using cmd As New NpgsqlCommand(
            "SELECT empleado_id, concepto_id, concepto, tipo, origen, regla, tipo_calculo, factor_base, " &
            "captura_valor, captura_factor, aprobado, editable_prenomina, importe, COALESCE(observacion,''), horas_extra, dias_horas_extra, tipo_horas_sat FROM nom_prenomina_detalle_conceptos WHERE prenomina_id=@p ORDER BY id", cn, tx)
            cmd.Parameters.AddWithValue("@p", prenominaId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim empId As Integer = dr.GetInt32(0)
                    ' Concept rows whose employee has no detail row are skipped. Ordering by id
                    ' keeps the concepts in their insertion order.
                    If porEmpleado.ContainsKey(empId) Then
                        porEmpleado(empId).Conceptos.Add(New PrenominaConceptoDTO() With {
                            .ConceptoId = dr.GetInt32(1), .Concepto = dr.GetString(2), .Tipo = NuloTexto(dr, 3),
                            .Origen = NuloTexto(dr, 4), .Regla = NuloTexto(dr, 5), .TipoCalculo = NuloTexto(dr, 6),
                            .FactorBase = dr.GetDecimal(7), .CapturaValor = dr.GetDecimal(8), .CapturaFactor = dr.GetDecimal(9),
                            .Aprobado = NuloTexto(dr, 10),
                            .EditablePrenomina = NuloTexto(dr, 11), .Importe = dr.GetDecimal(12),
                            .Observacion = dr.GetString(13), .HorasExtra = If(dr.IsDBNull(14), CType(Nothing, Decimal?), dr.GetDecimal(14)),
                            .DiasHorasExtra = NuloInt(dr, 15), .TipoHorasSat = NuloTexto(dr, 16)})
                    End If
                End While
            End Using
        End Using

        ' Recalcula los totales del resumen desde el detalle.
        For Each e In destino.Empleados
            ' Totals are added onto destino's current values, so destino must start with zero
            ' totals for them to match the detail. Viajes is counted inside TotalBonos and also
            ' tracked on its own; for example Bonos 300 and Viajes 100 add 400 to TotalBonos and
            ' 100 to TotalViajes. Deductions add absences, other deductions, loans and advances.
            destino.TotalSueldoBase += e.SueldoBase
            destino.TotalBonos += e.Bonos + e.Viajes
            destino.TotalViajes += e.Viajes
            destino.TotalDeducciones += e.DescuentoFaltas + e.Deducciones + e.Prestamos + e.Adelantos
            destino.TotalNeto += e.Neto
        Next
    End Sub

    ''' <summary>
    ''' Looks up a prenomina by period, branch and exact dates; LIMIT 1 picks a single row if more
    ''' than one matches. The scalar goes to ValorEntero with 0 as its second argument.
    ''' </summary>
    Private Function ObtenerPrenominaId(cn As NpgsqlConnection, tx As NpgsqlTransaction, periodoId As Integer, sucursalId As Integer, inicio As Date, fin As Date) As Integer
        Using cmd As New NpgsqlCommand("SELECT id FROM nom_prenominas WHERE periodo_id=@p AND sucursal_id=@s AND fecha_inicio=@i AND fecha_fin=@f LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@p", periodoId)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@i", inicio)
            cmd.Parameters.AddWithValue("@f", fin)
            Return ValorEntero(cmd.ExecuteScalar(), 0)
        End Using
    End Function

    Private Function ObtenerEstado(cn As NpgsqlConnection, tx As NpgsqlTransaction, prenominaId As Integer) As String
        Using cmd As New NpgsqlCommand("SELECT estado FROM nom_prenominas WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", prenominaId)
            Dim v = cmd.ExecuteScalar()
            ' A missing row (Nothing) or a NULL estado both return "", so callers compare against
            ' a plain string.
            Return If(v Is Nothing OrElse Convert.IsDBNull(v), "", v.ToString())
        End Using
    End Function

    ''' <summary>
    ''' True when a closed prenomina of the same period and branch ends on or after fin. Example:
    ''' fin 15 March and a closed one ending 31 March gives True; one ending 14 March does not
    ''' count.
    ''' </summary>
    Private Function ExisteCierrePosterior(cn As NpgsqlConnection, tx As NpgsqlTransaction, periodoId As Integer, sucursalId As Integer, fin As Date) As Boolean
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM nom_prenominas WHERE periodo_id=@p AND sucursal_id=@s AND estado='CERRADA' AND fecha_fin >= @f", cn, tx)
            cmd.Parameters.AddWithValue("@p", periodoId)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@f", fin)
            Return Convert.ToInt64(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' Gives the latest end date among closed prenominas of this period and branch.
    ''' </summary>
    Private Function ObtenerUltimoCierre(cn As NpgsqlConnection, tx As NpgsqlTransaction, periodoId As Integer, sucursalId As Integer) As Date?
        Using cmd As New NpgsqlCommand("SELECT MAX(fecha_fin) FROM nom_prenominas WHERE periodo_id=@p AND sucursal_id=@s AND estado='CERRADA'", cn, tx)
            cmd.Parameters.AddWithValue("@p", periodoId)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v = cmd.ExecuteScalar()
            ' MAX over no rows yields NULL, which is returned as Nothing, meaning there has been
            ' no closing yet.
            If v Is Nothing OrElse Convert.IsDBNull(v) Then Return Nothing
            Return Convert.ToDateTime(v)
        End Using
    End Function

#End Region

End Module

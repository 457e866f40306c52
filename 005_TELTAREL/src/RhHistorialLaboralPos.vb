Imports Npgsql

''' <summary>
''' Historial laboral del empleado: SALARIO (S.B.C., continuo por vigencia)
''' y ADSCRIPCIÓN (cuándo entró a qué puesto/sucursal/jefe). Mismo patrón
''' one-line-per-fact de Infonavit/FONACOT: cada cambio inserta una fila nueva y
''' cierra la anterior (vigencia_hasta). Servirá después para generar los movimientos
''' IMSS y jalar datos en la carta laboral.
''' </summary>
Public Module RhHistorialLaboralPos

    ''' <summary>
    ''' GuardarSalario accepts only these exact, case-sensitive values; a null Motivo is checked as
    ''' an empty string and rejected.
    ''' </summary>
    Public ReadOnly MotivosSalario As String() = {
        "ALTA", "AUMENTO", "AJUSTE", "PROMOCION", "REVISION_CONTRATO"}

    ''' <summary>
    ''' Factor de integración que mete aguinaldo y vacaciones (+prima) al salario
    ''' base para obtener el S.B.C. (la base sobre la que se cotiza al IMSS).
    ''' Convención común: días del año = 365 (incluye aguinaldo) + prima vacacional
    ''' prorrateada de las vacaciones, /365.
    ''' factor = (365 + diasAguinaldo + diasVacaciones*primaPct/100) / 365
    ''' </summary>
    Public Function FactorIntegracion(diasAguinaldo As Integer, diasVacaciones As Integer,
                                      primaVacacionalPct As Decimal) As Decimal
        ' With the DTO defaults (15, 12, 25%) this is (365 + 15 + 12*0.25) / 365 = 383/365, which
        ' rounds to 1.049315. No input is range-checked, so negative days lower the factor.
        Return Decimal.Round((365D + diasAguinaldo +
            (CDec(diasVacaciones) * primaVacacionalPct / 100D)) / 365D, 6)
    End Function

    ''' <summary>S.B.C. = salario diario * factor de integración.</summary>
    Public Function SalarioBaseCotizacion(salarioDiario As Decimal, factor As Decimal) As Decimal
        ' Decimal.Round rounds halves to even. For example, 300.00 * 1.049315 = 314.7945, which
        ' rounds to 314.79.
        Return Decimal.Round(salarioDiario * factor, 2)
    End Function

    ''' <summary>
    ''' Guarda un cambio de salario (alta=primer registro, aumento, etc.). Calcula el
    ''' S.B.C. con el factor de integración y lo snapshot-ea en la fila (no cambia
    ''' después con la tasa de aguinaldo/vacaciones). Cierra el salario vigente
    ''' (vigencia_hasta = nuevaVigencia - 1 día) e inserta el nuevo. Transaccional.
    ''' Devuelve el id del registro nuevo.
    ''' </summary>
    Public Function GuardarSalario(s As RhSalarioDTO, usuario As String) As Integer
        ' All validation runs before a connection is opened, so a rejected DTO never touches the
        ' database.
        If s.EmpleadoId <= 0 Then Throw New InvalidOperationException("Elige al empleado.")
        If s.SalarioDiario <= 0D Then Throw New InvalidOperationException("Captura el salario diario.")
        If Not MotivosSalario.Contains(If(s.Motivo, "")) Then Throw New InvalidOperationException("Motivo no valido: " & s.Motivo)

        ' The factor and S.B.C. are computed once and stored in the row. Later changes to the
        ' aguinaldo or vacation days do not recompute existing rows.
        Dim factor As Decimal = FactorIntegracion(s.DiasAguinaldo, s.DiasVacaciones, s.PrimaVacacionalPct)
        Dim sbc As Decimal = SalarioBaseCotizacion(s.SalarioDiario, factor)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' Candado sobre el empleado y su salario vigente para que dos altas
                ' concurrentes del mismo empleado (provisionar) serialicen limpio, en
                ' vez de insertar vigencias duplicadas.
                Using cmdEmp As New NpgsqlCommand("SELECT id FROM nom_empleados WHERE id=@e FOR UPDATE", cn, tx)
                    cmdEmp.Parameters.AddWithValue("@e", s.EmpleadoId)
                    cmdEmp.ExecuteNonQuery()
                End Using
                Using cmdLock As New NpgsqlCommand(
                    "SELECT vigencia_desde FROM rh_salarios WHERE empleado_id=@e AND vigencia_hasta IS NULL ORDER BY vigencia_desde DESC LIMIT 1 FOR UPDATE", cn, tx)
                    cmdLock.Parameters.AddWithValue("@e", s.EmpleadoId)
                    ' If the employee has no open salary (first record), nothing is returned, the
                    ' date check is skipped, and the UPDATE below closes zero rows.
                    Dim vd = cmdLock.ExecuteScalar()
                    ' The new start must be strictly later. An equal date would close the current
                    ' row on the day before its own start.
                    If vd IsNot Nothing AndAlso Not Convert.IsDBNull(vd) AndAlso Convert.ToDateTime(vd) >= s.VigenciaDesde Then
                        Throw New InvalidOperationException(
                            "El salario vigente empieza el " & Convert.ToDateTime(vd).ToString(FormatoPos.FormatoFecha) &
                            ". La nueva vigencia tiene que ser posterior.")
                    End If
                End Using
                ' Cierra el salario actualmente vigente
                Using cmdCerrar As New NpgsqlCommand(
                    "UPDATE rh_salarios SET vigencia_hasta = @d - INTERVAL '1 day' WHERE empleado_id=@e AND vigencia_hasta IS NULL",
                    cn, tx)
                    ' The previous row ends the day before the new start, for example a new start
                    ' on the 15th closes the old one on the 14th. This keeps the periods
                    ' contiguous without overlap.
                    cmdCerrar.Parameters.AddWithValue("@d", s.VigenciaDesde)
                    cmdCerrar.Parameters.AddWithValue("@e", s.EmpleadoId)
                    cmdCerrar.ExecuteNonQuery()
                End Using
                ' Inserta el nuevo
                Using cmdIns As New NpgsqlCommand("
INSERT INTO rh_salarios (empleado_id, salario_diario, salario_diario_integrado, factor_integracion,
                         vigencia_desde, motivo, usuario)
VALUES (@e, @sd, @sdi, @f, @d, @m, @u) RETURNING id", cn, tx)
                    cmdIns.Parameters.AddWithValue("@e", s.EmpleadoId)
                    cmdIns.Parameters.AddWithValue("@sd", s.SalarioDiario)
                    cmdIns.Parameters.AddWithValue("@sdi", sbc)
                    cmdIns.Parameters.AddWithValue("@f", factor)
                    cmdIns.Parameters.AddWithValue("@d", s.VigenciaDesde)
                    cmdIns.Parameters.AddWithValue("@m", s.Motivo)
                    cmdIns.Parameters.AddWithValue("@u", If(usuario, ""))
                    ' An exception before Commit leaves the transaction uncommitted, so the close
                    ' of the previous row is discarded along with the insert.
                    Dim nid As Integer = Convert.ToInt32(cmdIns.ExecuteScalar())
                    tx.Commit()
                    Return nid
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Guarda un cambio de adscripción (sucursal, puesto, jefe, tipo de contrato...).
    ''' Cierra la adscripción vigente e inserta la nueva con su vigencia. Transaccional.
    ''' </summary>
    Public Function GuardarAdscripcion(a As RhAdscripcionDTO, usuario As String) As Integer
        ' Only the employee is required. Branch, position, boss, contract type and reason are all
        ' optional.
        If a.EmpleadoId <= 0 Then Throw New InvalidOperationException("Elige al empleado.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' Candado sobre el empleado: dos adscripciones concurrentes del mismo
                ' empleado (provisionar) se serializan en vez de duplicar vigencias.
                Using cmdEmp As New NpgsqlCommand("SELECT id FROM nom_empleados WHERE id=@e FOR UPDATE", cn, tx)
                    cmdEmp.Parameters.AddWithValue("@e", a.EmpleadoId)
                    cmdEmp.ExecuteNonQuery()
                End Using
                Using cmdLock As New NpgsqlCommand(
                    "SELECT vigencia_desde FROM rh_adscripciones WHERE empleado_id=@e AND vigencia_hasta IS NULL ORDER BY vigencia_desde DESC LIMIT 1 FOR UPDATE", cn, tx)
                    cmdLock.Parameters.AddWithValue("@e", a.EmpleadoId)
                    Dim vd = cmdLock.ExecuteScalar()
                    ' This uses the same rule as salaries: the new start must be after the start
                    ' of the open assignment, or it would be closed before it began.
                    If vd IsNot Nothing AndAlso Not Convert.IsDBNull(vd) AndAlso Convert.ToDateTime(vd) >= a.VigenciaDesde Then
                        Throw New InvalidOperationException(
                            "La adscripcion vigente empieza el " & Convert.ToDateTime(vd).ToString(FormatoPos.FormatoFecha) &
                            ". La nueva vigencia tiene que ser posterior.")
                    End If
                End Using
                Using cmdCerrar As New NpgsqlCommand(
                    "UPDATE rh_adscripciones SET vigencia_hasta = @d - INTERVAL '1 day' WHERE empleado_id=@e AND vigencia_hasta IS NULL",
                    cn, tx)
                    cmdCerrar.Parameters.AddWithValue("@d", a.VigenciaDesde)
                    cmdCerrar.Parameters.AddWithValue("@e", a.EmpleadoId)
                    cmdCerrar.ExecuteNonQuery()
                End Using
                Using cmdIns As New NpgsqlCommand("
INSERT INTO rh_adscripciones (empleado_id, sucursal_id, puesto_id, jefe_id, tipo_contrato,
                              vigencia_desde, motivo, usuario)
VALUES (@e, @suc, @pue, @jefe, @tc, @d, @m, @u) RETURNING id", cn, tx)
                    cmdIns.Parameters.AddWithValue("@e", a.EmpleadoId)
                    ' Ids of zero or less are stored as NULL, the same as Nothing, and the history
                    ' shows them as "(sin sucursal)", "(sin puesto)" and "(sin jefe)".
                    cmdIns.Parameters.AddWithValue("@suc", If(a.SucursalId.HasValue AndAlso a.SucursalId.Value > 0, CType(a.SucursalId.Value, Object), DBNull.Value))
                    cmdIns.Parameters.AddWithValue("@pue", If(a.PuestoId.HasValue AndAlso a.PuestoId.Value > 0, CType(a.PuestoId.Value, Object), DBNull.Value))
                    cmdIns.Parameters.AddWithValue("@jefe", If(a.JefeId.HasValue AndAlso a.JefeId.Value > 0, CType(a.JefeId.Value, Object), DBNull.Value))
                    ' Blank or whitespace-only text is stored as NULL and other text is trimmed.
                    ' Unlike salaries, the reason is not checked against a list.
                    cmdIns.Parameters.AddWithValue("@tc", If(Not String.IsNullOrWhiteSpace(a.TipoContrato), CType(a.TipoContrato.Trim(), Object), DBNull.Value))
                    cmdIns.Parameters.AddWithValue("@d", a.VigenciaDesde)
                    cmdIns.Parameters.AddWithValue("@m", If(Not String.IsNullOrWhiteSpace(a.Motivo), CType(a.Motivo.Trim(), Object), DBNull.Value))
                    cmdIns.Parameters.AddWithValue("@u", If(usuario, ""))
                    Dim nid As Integer = Convert.ToInt32(cmdIns.ExecuteScalar())
                    tx.Commit()
                    Return nid
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Historial de salarios (más recientes primero).</summary>
    Public Function ObtenerSalarios(empleadoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The open row is flagged 'VIGENTE' in situacion. The DataTable is filled and the
            ' connection closed before returning.
            Using da As New NpgsqlDataAdapter("
SELECT s.id, s.salario_diario, s.salario_diario_integrado, s.factor_integracion,
       s.vigencia_desde, s.vigencia_hasta, s.motivo, COALESCE(s.usuario,'') AS usuario,
       CASE WHEN s.vigencia_hasta IS NULL THEN 'VIGENTE' ELSE '' END AS situacion
FROM rh_salarios s
WHERE s.empleado_id = @e
ORDER BY s.vigencia_desde DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", empleadoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Movimientos IMSS del empleado (lo que se registró en RH). En
    ''' PENDIENTE se genera el archivo IDSE o se marca como registrado manualmente.</summary>
    Public Function ObtenerMovimientosImss(empleadoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' id DESC breaks ties between movements on the same date, newest first. capturado
            ' comes back as formatted text, not a date.
            Using da As New NpgsqlDataAdapter("
SELECT m.id, m.tipo, m.fecha_movimiento, m.sbc, m.tipo_salario, m.estado,
       COALESCE(m.lote_idse,'') AS lote_idse,
       TO_CHAR(m.created_at,'DD/MM/YYYY HH24:MI') AS capturado
FROM rh_imss_movimientos m
WHERE m.empleado_id = @e
ORDER BY m.fecha_movimiento DESC, m.id DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", empleadoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Registra en RH un movimiento IMSS de modificación de salario (cambio de S.B.C.)
    ''' para el salario vigente del empleado. Idempotente: si ya existe un
    ''' MODIFICACION_SALARIO con la misma fecha y S.B.C., devuelve el existente y no
    ''' duplica. El archivo IDSE lo genera RH por lote (RhImssGeneracionPos), igual
    ''' que altas/bajas. Se engancha desde el cambio de salario (RH o desde
    ''' Nómina/Asistencia Servicio Social, que usan el mismo RhHistorialLaboralPos.GuardarSalario).
    ''' </summary>
    Public Function GenerarMovimientoModificacionSalario(empleadoId As Integer) As Integer
        ' This reads the snapshot S.B.C. saved by GuardarSalario, so it must run after that call
        ' has committed to pick up the new salary.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sbc As Decimal
            Dim vigDesde As DateTime
            Using cmd As New NpgsqlCommand(
                "SELECT salario_diario_integrado, vigencia_desde FROM rh_salarios WHERE empleado_id=@e AND vigencia_hasta IS NULL ORDER BY vigencia_desde DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    ' The method throws when there is no open salary, so it cannot create a
                    ' movement for an employee with no salary captured.
                    If Not dr.Read() Then
                        Throw New InvalidOperationException("Este empleado no tiene un salario vigente registrado. Captura primero su salario.")
                    End If
                    sbc = dr.GetDecimal(0)
                    vigDesde = dr.GetDateTime(1)
                End Using
            End Using
            ' Dedup: no duplicar la modificación del mismo salario vigente.
            Using cmdExist As New NpgsqlCommand(
                "SELECT id FROM rh_imss_movimientos WHERE empleado_id=@e AND tipo='MODIFICACION_SALARIO' AND fecha_movimiento=@f AND sbc=@sbc LIMIT 1", cn)
                cmdExist.Parameters.AddWithValue("@e", empleadoId)
                cmdExist.Parameters.AddWithValue("@f", vigDesde)
                cmdExist.Parameters.AddWithValue("@sbc", sbc)
                Dim r = cmdExist.ExecuteScalar()
                If r IsNot Nothing AndAlso Not Convert.IsDBNull(r) Then Return Convert.ToInt32(r)
            End Using
            Using cmdIns As New NpgsqlCommand(
                "INSERT INTO rh_imss_movimientos (empleado_id, tipo, fecha_movimiento, sbc, estado) VALUES (@e, 'MODIFICACION_SALARIO', @f, @sbc, 'PENDIENTE') RETURNING id", cn)
                cmdIns.Parameters.AddWithValue("@e", empleadoId)
                cmdIns.Parameters.AddWithValue("@f", vigDesde)
                cmdIns.Parameters.AddWithValue("@sbc", sbc)
                Return Convert.ToInt32(cmdIns.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>Historial de adscripciones (a qué sucursal/puesto/jefe estuvo).</summary>
    Public Function ObtenerAdscripciones(empleadoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A missing boss makes ej.nombre NULL, and NULL || text is NULL, so the COALESCE shows
            ' '(sin jefe)'. TRIM drops the trailing space when there is no surname.
            Using da As New NpgsqlDataAdapter("
SELECT a.id,
       COALESCE(su.nombre,'(sin sucursal)') AS sucursal,
       COALESCE(p.descripcion,'(sin puesto)') AS puesto,
       COALESCE(TRIM(ej.nombre || ' ' || COALESCE(ej.apellido,'')),'(sin jefe)') AS jefe,
       COALESCE(a.tipo_contrato,'') AS tipo_contrato,
       a.vigencia_desde, a.vigencia_hasta,
       COALESCE(a.motivo,'') AS motivo, COALESCE(a.usuario,'') AS usuario,
       CASE WHEN a.vigencia_hasta IS NULL THEN 'VIGENTE' ELSE '' END AS situacion
FROM rh_adscripciones a
LEFT JOIN sis_sucursales su ON su.id = a.sucursal_id
LEFT JOIN nom_puestos p ON p.id = a.puesto_id
LEFT JOIN nom_empleados ej ON ej.id = a.jefe_id
WHERE a.empleado_id = @e
ORDER BY a.vigencia_desde DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", empleadoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module

''' <summary>
''' The defaults give factor 1.049315. Motivo defaults to "AUMENTO", so a first record must set
''' "ALTA" explicitly if that is wanted.
''' </summary>
Public Class RhSalarioDTO
    Public Property EmpleadoId As Integer
    Public Property SalarioDiario As Decimal
    Public Property DiasAguinaldo As Integer = 15
    Public Property DiasVacaciones As Integer = 12
    Public Property PrimaVacacionalPct As Decimal = 25D
    Public Property VigenciaDesde As DateTime
    Public Property Motivo As String = "AUMENTO"
End Class

''' <summary>
''' Nullable ids: Nothing and values of zero or less are both saved as NULL.
''' </summary>
Public Class RhAdscripcionDTO
    Public Property EmpleadoId As Integer
    Public Property SucursalId As Integer?
    Public Property PuestoId As Integer?
    Public Property JefeId As Integer?
    Public Property TipoContrato As String
    Public Property VigenciaDesde As DateTime
    Public Property Motivo As String
End Class

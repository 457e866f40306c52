' Reads and writes the payroll tables in PostgreSQL through Npgsql. It covers the period,
' position, contract-type and holiday catalogs, per-branch payroll settings, employee records with
' their photo, bosses, concepts and their assignment to employees, and variables and rules with
' their condition and action lines. Every public method works on connections it opens itself from
' Conexion.ObtenerConexion and disposes before returning; some lend that open connection to a
' private helper so validation, photo or trace work shares it. Most saves update when the id is
' above zero and otherwise insert and return the new id, while several use ON CONFLICT so a
' repeated natural key becomes an update. The salary permission arrives as verSueldos and changes
' the SQL text itself, so protected columns are left out rather than nulled.
Imports Npgsql

''' <summary>
''' <para>
''' Acceso a datos del modulo de nomina: configuracion por sucursal, empleados, jefes,
''' conceptos, variables, reglas, periodos, puestos y dias festivos configurables.
''' Todo sale de <see cref="Conexion.ObtenerConexion"/> (tenant implicito).
''' </para>
''' </summary>
Public Module NominaPos

#Region "Catalogos de recursos humanos (periodos, puestos, contratos, festivos)"

    Public Function ObtenerPeriodos(Optional incluirInactivos As Boolean = False) As DataTable
        ' With incluirInactivos False the query becomes "... FROM nom_periodos WHERE activo ORDER
        ' BY descripcion"; with True the WHERE is dropped and inactive periods are listed too.
        Return ConsultarTabla("SELECT id, descripcion, dias, activo FROM nom_periodos" & If(incluirInactivos, "", " WHERE activo") & " ORDER BY descripcion")
    End Function

    Public Function GuardarPeriodo(id As Integer, descripcion As String, dias As Integer, activo As Boolean) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' No dejar inactivar un periodo que aun usan empleados, conceptos, prestamos,
            ' configuracion de sucursal o prenominas abiertas: dejarlo inactivo los alteraria sin aviso.
            If id > 0 AndAlso Not activo Then
                ' Each subquery is an aggregate with HAVING count(*)>0 and no GROUP BY, so it
                ' returns no row, and therefore NULL, when the count is zero. concat_ws skips NULL
                ' arguments. With 3 active employees and 1 open prenomina the result is "3
                ' empleado(s) activo(s), 1 prenomina(s) abierta(s)". With nothing linked it is an
                ' empty string, and the save goes ahead.
                Using cmd As New NpgsqlCommand("SELECT concat_ws(', ', " & _
                       "(SELECT count(*)||' empleado(s) activo(s)' FROM nom_empleados WHERE periodo_id=@id AND activo HAVING count(*)>0), " & _
                       "(SELECT count(*)||' concepto(s) activo(s)' FROM nom_conceptos WHERE periodo_id=@id AND activo HAVING count(*)>0), " & _
                       "(SELECT count(*)||' prestamo(s) activo(s)' FROM nom_prestamos WHERE periodo_id=@id AND estado='ACTIVO' HAVING count(*)>0), " & _
                       "(SELECT count(*)||' sucursal(es) que lo tienen por omision' FROM nom_sucursal_config WHERE periodo_default_id=@id HAVING count(*)>0), " & _
                       "(SELECT count(*)||' prenomina(s) abierta(s)' FROM nom_prenominas WHERE periodo_id=@id AND estado<>'CERRADA' HAVING count(*)>0))", cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim bloqueos As String = If(cmd.ExecuteScalar(), "").ToString
                    ' Any non-empty text aborts the whole save before the UPDATE runs, so neither
                    ' the description nor the day count changes either.
                    If bloqueos <> "" Then Throw New InvalidOperationException("No se puede desactivar el periodo: lo usan " & bloqueos & ". Cambialos a otro periodo primero.")
                End Using
            End If
            ' An id above zero is treated as an existing row. If no row has that id, the UPDATE
            ' touches nothing and the same id is still returned.
            If id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE nom_periodos SET descripcion=@d, dias=@dias, activo=@a WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@d", descripcion) : cmd.Parameters.AddWithValue("@dias", dias)
                    cmd.Parameters.AddWithValue("@a", activo) : cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                Return id
            End If
            ' Reached only when id is zero or negative. The new id comes from RETURNING, so
            ' ExecuteScalar yields the serial value assigned by the database.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_periodos (descripcion, dias, activo) VALUES (@d,@dias,@a) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@d", descripcion) : cmd.Parameters.AddWithValue("@dias", dias)
                cmd.Parameters.AddWithValue("@a", activo)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Function ObtenerPuestos(Optional incluirInactivos As Boolean = False) As DataTable
        Return ConsultarTabla("SELECT id, descripcion, activo FROM nom_puestos" & If(incluirInactivos, "", " WHERE activo") & " ORDER BY descripcion")
    End Function

    Public Function GuardarPuesto(id As Integer, descripcion As String, activo As Boolean) As Integer
        ' The catalog row is saved first, on its own connection. The employee update below runs
        ' afterwards on a second connection, so an error there does not undo the catalog change.
        Dim rid As Integer = GuardarCatalogoDescripcion("nom_puestos", id, descripcion, activo)
        If rid > 0 Then
            ' El puesto de la ficha se guarda como texto redundante: mantenerlo sincronizado
            ' con el catalogo evita fichas con puesto viejo.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' Every employee whose puesto_id points at this position gets the new description
                ' copied into the redundant puesto text. An employee with no puesto_id keeps
                ' whatever free text it had.
                Using cmd As New NpgsqlCommand("UPDATE nom_empleados SET puesto=@d WHERE puesto_id=@id", cn)
                    cmd.Parameters.AddWithValue("@d", descripcion) : cmd.Parameters.AddWithValue("@id", rid)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If
        Return rid
    End Function

    Public Function ObtenerTiposContrato(Optional incluirInactivos As Boolean = False) As DataTable
        Return ConsultarTabla("SELECT id, descripcion, activo FROM nom_tipos_contrato" & If(incluirInactivos, "", " WHERE activo") & " ORDER BY descripcion")
    End Function

    Public Function GuardarTipoContrato(id As Integer, descripcion As String, activo As Boolean) As Integer
        ' Contract types share the generic catalog save and, unlike positions, have no text copied
        ' into employee records.
        Return GuardarCatalogoDescripcion("nom_tipos_contrato", id, descripcion, activo)
    End Function

    ' Catalogos chicos con la misma forma: la tabla va fija en cada llamada y no se
    ' concatena desde fuera.
    Private Function GuardarCatalogoDescripcion(tabla As String, id As Integer, descripcion As String, activo As Boolean) As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If id > 0 Then
                ' The table name is interpolated into the SQL, while the description, flag and id
                ' still travel as parameters.
                Using cmd As New NpgsqlCommand($"UPDATE {tabla} SET descripcion=@d, activo=@a WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@d", descripcion) : cmd.Parameters.AddWithValue("@a", activo) : cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                Return id
            End If
            ' The new row's id comes back through RETURNING id, read with ExecuteScalar and
            ' converted with CInt.
            Using cmd As New NpgsqlCommand($"INSERT INTO {tabla} (descripcion, activo) VALUES (@d,@a) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@d", descripcion) : cmd.Parameters.AddWithValue("@a", activo)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Function ObtenerDiasFestivos(anio As Integer) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Filtering on EXTRACT(YEAR FROM fecha) returns every holiday stored in that calendar
            ' year, ordered by date, whatever its description.
            Using cmd As New NpgsqlCommand("SELECT id, fecha, descripcion FROM nom_dias_festivos WHERE EXTRACT(YEAR FROM fecha)=@a ORDER BY fecha", cn)
                cmd.Parameters.AddWithValue("@a", anio)
                Return Llenar(cmd)
            End Using
        End Using
    End Function

    Public Function GuardarDiaFestivo(id As Integer, fecha As Date, descripcion As String) As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' On the update path the date and description are overwritten by id. The ON CONFLICT
            ' (fecha) of the insert below implies fecha is unique, so moving a row onto a date
            ' another row already holds is refused by the database.
            If id > 0 Then
                Using cmd As New NpgsqlCommand("UPDATE nom_dias_festivos SET fecha=@f, descripcion=@d WHERE id=@id", cn)
                    ' A null description is stored as an empty string on both paths.
                    cmd.Parameters.AddWithValue("@f", fecha) : cmd.Parameters.AddWithValue("@d", If(descripcion, "")) : cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                Return id
            End If
            ' Una fecha festiva solo aparece una vez: re-guardarla la actualiza.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_dias_festivos (fecha, descripcion) VALUES (@f,@d) " & _
                   "ON CONFLICT (fecha) DO UPDATE SET descripcion=EXCLUDED.descripcion RETURNING id", cn)
                cmd.Parameters.AddWithValue("@f", fecha) : cmd.Parameters.AddWithValue("@d", If(descripcion, ""))
                ' When the date already exists, DO UPDATE changes only its description and
                ' RETURNING gives the id of that existing row, not a new one.
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Sub EliminarDiaFestivo(id As Integer)
        EjecutarPorId("DELETE FROM nom_dias_festivos WHERE id=@id", id)
    End Sub

#End Region

#Region "Configuracion de nomina por sucursal"

    Public Function ObtenerConfigSucursal(sucursalId As Integer) As ConfigNominaSucursalDTO

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Alta perezosa: cada sucursal tiene su config con valores por omision.
            Using ins As New NpgsqlCommand("INSERT INTO nom_sucursal_config (sucursal_id) VALUES (@s) ON CONFLICT (sucursal_id) DO NOTHING", cn)
                ins.Parameters.AddWithValue("@s", sucursalId) : ins.ExecuteNonQuery()
            End Using
            ' The reader below reads by ordinal, so the column order here must match indexes 0
            ' through 22 exactly; adding or moving a column means renumbering every Get call after
            ' it.
            Using cmd As New NpgsqlCommand("SELECT sucursal_id, hora_entrada, hora_salida, tiempo_retardo, retardo2, apertura_tolerancia_min, " & _
                   "abre_domingo, modo_redondeo_nomina, decimales_nomina, dia_inicio_semana, orden_importancia, periodo_default_id, modo_dias_nomina, " & _
                   "dias_minimos_asistidos_pct, entrada_valida_min, festivo_pago_doble, valida_salida, salida_tolerancia_min, valida_comida, " & _
                   "comida_minutos, comida_tolerancia_min, dia_descanso, dias_trabajados_periodo FROM nom_sucursal_config WHERE sucursal_id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using dr = cmd.ExecuteReader()
                    ' Normally unreachable, because the row was just ensured above. If it happens
                    ' anyway, the DTO carries only the branch id and every other property keeps
                    ' its default.
                    If Not dr.Read() Then Return New ConfigNominaSucursalDTO With {.SucursalId = sucursalId}
                    Return New ConfigNominaSucursalDTO With {
                        .SucursalId = dr.GetInt32(0),
                        .HoraEntrada = dr.GetTimeSpan(1).ToString(),
                        .HoraSalida = dr.GetTimeSpan(2).ToString(),
                        .TiempoRetardo = dr.GetInt32(3),
                        .Retardo2 = dr.GetInt32(4),
                        .AperturaToleranciaMin = dr.GetInt32(5),
                        .AbreDomingo = dr.GetBoolean(6),
                        .ModoRedondeoNomina = dr.GetString(7),
                        .DecimalesNomina = dr.GetInt32(8),
                        .DiaInicioSemana = dr.GetInt16(9),
                        .OrdenImportancia = If(dr.IsDBNull(10), CType(Nothing, Integer?), dr.GetInt32(10)),
                        .PeriodoDefaultId = If(dr.IsDBNull(11), CType(Nothing, Integer?), dr.GetInt32(11)),
                        .ModoDiasNomina = dr.GetString(12),
                        .DiasMinimosAsistidosPct = dr.GetInt32(13),
                        .EntradaValidaMin = dr.GetInt32(14),
                        .FestivoPagoDoble = dr.GetBoolean(15),
                        .ValidaSalida = dr.GetBoolean(16),
                        .SalidaToleranciaMin = dr.GetInt32(17),
                        .ValidaComida = dr.GetBoolean(18),
                        .ComidaMinutos = dr.GetInt32(19),
                        .ComidaToleranciaMin = dr.GetInt32(20),
                        .DiaDescanso = dr.GetInt32(21),
                        .DiasTrabajadosPeriodo = dr.GetInt32(22)}
                End Using
            End Using
        End Using
    End Function

    Public Sub GuardarConfigSucursal(dto As ConfigNominaSucursalDTO)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A single upsert keyed on sucursal_id serves both a first save and later edits. On
            ' conflict every setting except the key is replaced, and updated_at is set to now() on
            ' both paths.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_sucursal_config (sucursal_id, hora_entrada, hora_salida, tiempo_retardo, retardo2, apertura_tolerancia_min, abre_domingo, " & _
                   "modo_redondeo_nomina, decimales_nomina, dia_inicio_semana, orden_importancia, periodo_default_id, modo_dias_nomina, " & _
                   "dias_minimos_asistidos_pct, entrada_valida_min, festivo_pago_doble, valida_salida, salida_tolerancia_min, valida_comida, comida_minutos, comida_tolerancia_min, " & _
                   "dia_descanso, dias_trabajados_periodo, updated_at) " & _
                   "VALUES (@s,@he,@hs,@tr,@r2,@at,@ad,@mr,@dec,@dis,@oi,@pd,@md,@pct,@evm,@fpd,@vs,@stm,@vc,@cm,@ctm,@dd,@dtp,now()) ON CONFLICT (sucursal_id) DO UPDATE SET " & _
                   "hora_entrada=EXCLUDED.hora_entrada, hora_salida=EXCLUDED.hora_salida, tiempo_retardo=EXCLUDED.tiempo_retardo, retardo2=EXCLUDED.retardo2, apertura_tolerancia_min=EXCLUDED.apertura_tolerancia_min, abre_domingo=EXCLUDED.abre_domingo, modo_redondeo_nomina=EXCLUDED.modo_redondeo_nomina, " & _
                   "decimales_nomina=EXCLUDED.decimales_nomina, dia_inicio_semana=EXCLUDED.dia_inicio_semana, orden_importancia=EXCLUDED.orden_importancia, periodo_default_id=EXCLUDED.periodo_default_id, modo_dias_nomina=EXCLUDED.modo_dias_nomina, dias_minimos_asistidos_pct=EXCLUDED.dias_minimos_asistidos_pct, " & _
                   "entrada_valida_min=EXCLUDED.entrada_valida_min, festivo_pago_doble=EXCLUDED.festivo_pago_doble, valida_salida=EXCLUDED.valida_salida, salida_tolerancia_min=EXCLUDED.salida_tolerancia_min, valida_comida=EXCLUDED.valida_comida, comida_minutos=EXCLUDED.comida_minutos, comida_tolerancia_min=EXCLUDED.comida_tolerancia_min, " & _
                   "dia_descanso=EXCLUDED.dia_descanso, dias_trabajados_periodo=EXCLUDED.dias_trabajados_periodo, " & _
                   "updated_at=now()", cn)
                ' Npgsql binds parameters by name, so the order of these AddWithValue calls does
                ' not need to follow the order of the VALUES list.
                cmd.Parameters.AddWithValue("@fpd", dto.FestivoPagoDoble)
                cmd.Parameters.AddWithValue("@vs", dto.ValidaSalida)
                ' The tolerance and meal-minute values are clamped to zero or more, so -5 is
                ' stored as 0.
                cmd.Parameters.AddWithValue("@stm", Math.Max(0, dto.SalidaToleranciaMin))
                cmd.Parameters.AddWithValue("@vc", dto.ValidaComida)
                cmd.Parameters.AddWithValue("@cm", Math.Max(0, dto.ComidaMinutos))
                cmd.Parameters.AddWithValue("@ctm", Math.Max(0, dto.ComidaToleranciaMin))
                ' The rest day is clamped to 0 through 6: 9 is stored as 6 and -1 as 0.
                cmd.Parameters.AddWithValue("@dd", Math.Max(0, Math.Min(6, dto.DiaDescanso)))
                ' Days worked per period are clamped to 1 through 7: 0 becomes 1 and 10 becomes 7.
                cmd.Parameters.AddWithValue("@dtp", Math.Max(1, Math.Min(7, dto.DiasTrabajadosPeriodo)))
                cmd.Parameters.AddWithValue("@s", dto.SucursalId)
                ' A null time falls back to 07:30:00 (entry) or 17:00:00 (exit). Text that
                ' TimeSpan.Parse cannot read throws here, before the command runs, so nothing is
                ' written.
                cmd.Parameters.AddWithValue("@he", TimeSpan.Parse(If(dto.HoraEntrada, "07:30:00")))
                cmd.Parameters.AddWithValue("@hs", TimeSpan.Parse(If(dto.HoraSalida, "17:00:00")))
                cmd.Parameters.AddWithValue("@tr", dto.TiempoRetardo)
                cmd.Parameters.AddWithValue("@r2", dto.Retardo2)
                cmd.Parameters.AddWithValue("@at", dto.AperturaToleranciaMin)
                cmd.Parameters.AddWithValue("@evm", Math.Max(0, dto.EntradaValidaMin))
                cmd.Parameters.AddWithValue("@ad", dto.AbreDomingo)
                ' A null rounding mode is saved as "TRUNCAR", and the days mode further down as
                ' "DIAS_TRABAJADOS".
                cmd.Parameters.AddWithValue("@mr", If(dto.ModoRedondeoNomina, "TRUNCAR"))
                cmd.Parameters.AddWithValue("@dec", dto.DecimalesNomina)
                cmd.Parameters.AddWithValue("@dis", CShort(dto.DiaInicioSemana))
                ' An absent value is sent as DBNull so the column becomes NULL. A present value,
                ' including 0, is written as it stands.
                cmd.Parameters.AddWithValue("@oi", If(dto.OrdenImportancia.HasValue, CType(dto.OrdenImportancia.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@pd", If(dto.PeriodoDefaultId.HasValue, CType(dto.PeriodoDefaultId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@md", If(dto.ModoDiasNomina, "DIAS_TRABAJADOS"))
                cmd.Parameters.AddWithValue("@pct", dto.DiasMinimosAsistidosPct)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "Empleados (fichas de nomina)"

    ''' <summary>
    ''' <para>
    ''' Listado de empleados con sucursal, puesto, periodo y sueldo; respeta el filtro de
    ''' sucursales del usuario. Por omision no muestra inactivos.
    ''' </para>
    ''' <para>
    ''' El sueldo es sensible: solo lo recibe quien tenga el permiso NOMINA_EMPLEADOS_SUELDOS.
    ''' El resto no recibe esa columna en absoluto, para que ni el grid ni nada mas pueda
    ''' dejarla a la vista.
    ''' </para>
    ''' </summary>
    Public Function ObtenerEmpleados(Optional sucursalId As Integer = 0, Optional filtroTexto As String = "",
                                     Optional incluirInactivos As Boolean = False,
                                     Optional verSueldos As Boolean = False) As DataTable

        ' "WHERE 1=1" lets every optional filter begin with AND. Without verSueldos the e.sueldo
        ' column is missing from the result altogether, so consumers must check whether the column
        ' exists, not whether it is null. Puesto prefers the catalog description and falls back to
        ' the text stored on the employee.
        Dim sql As String = "SELECT e.id, e.numero_empleado, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " & _
            "e.nombre, e.apellido, e.sucursal_id, COALESCE(s.nombre,'') AS sucursal, e.puesto_id, COALESCE(p.descripcion, e.puesto) AS puesto, " & _
            "e.periodo_id, COALESCE(per.descripcion,'') AS periodo, " & If(verSueldos, "e.sueldo, ", "") & "e.tipo_pago, e.activo, e.checa, e.checa_movil, e.curp, e.rfc, e.nss, e.fecha_ingreso, e.fecha_baja, " & _
            "e.telefono, e.email " & _
            "FROM nom_empleados e LEFT JOIN sis_sucursales s ON s.id = e.sucursal_id " & _
            "LEFT JOIN nom_puestos p ON p.id = e.puesto_id LEFT JOIN nom_periodos per ON per.id = e.periodo_id " & _
            "WHERE 1=1 " & If(incluirInactivos, "", "AND e.activo ") & _
            If(sucursalId > 0, "AND e.sucursal_id=@suc ", "") & _
            If(String.IsNullOrWhiteSpace(filtroTexto), "", "AND (e.nombre::text ILIKE @f OR e.apellido::text ILIKE @f OR e.numero_empleado::text ILIKE @f OR e.rfc::text ILIKE @f) ") & _
            Sesion.FragmentoFiltroSucursales("e.sucursal_id") & _
            " ORDER BY s.nombre, e.nombre, e.apellido"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@suc", sucursalId)
                ' The filter is trimmed and wrapped in wildcards: " ana " becomes "%ana%", which
                ' matches a name such as "Mariana". Each @suc or @f parameter is added only when
                ' its placeholder was written into the SQL above.
                If Not String.IsNullOrWhiteSpace(filtroTexto) Then cmd.Parameters.AddWithValue("@f", "%" & filtroTexto.Trim() & "%")
                Return Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' <para>La foto no viaja aqui: se pide por separado (ObtenerFotoEmpleado) solo al seleccionar la fila.</para>
    ''' <para>
    ''' Sin el permiso NOMINA_EMPLEADOS_SUELDOS, el dto vuelve SIN sueldo ni datos bancarios
    ''' (los lleva en cero/vacio). Con el permiso, ademas trae la capacidad de descuento del
    ''' periodo cuando se puede comprobar.
    ''' </para>
    ''' </summary>
    Public Function ObtenerEmpleado(id As Integer, Optional verSueldos As Boolean = False) As EmpleadoNominaDTO

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Columns are read by ordinal below, so this list and indexes 0 through 41 must stay
            ' in step. Salary and bank data are always selected here and blanked afterwards when
            ' the permission is missing.
            Using cmd As New NpgsqlCommand("SELECT e.id, e.nombre, e.apellido, e.numero_empleado, e.activo, e.checa, e.checa_movil, e.tipo_empleado_checada_id, " & _
                   "e.sueldo, e.tipo_pago, e.periodo_id, e.sucursal_id, e.puesto_id, COALESCE(p.descripcion, e.puesto) AS puesto, " & _
                   "e.hora_entrada, e.hora_salida, e.tolerancia_min, e.dia_descanso, e.checa_en_varios_checadores, " & _
                   "e.curp, e.rfc, e.nss, e.jefe_id, e.calcula_horas_extras, e.calcula_turnos_incompletos, e.solo_dias_trabajados, e.dias_trabajados_periodo, " & _
                   "e.banco, e.cuenta_bancaria, " & _
                   "e.tipo_contrato, e.telefono, e.telefono_emergencia, e.direccion, e.email, " & _
                   "e.fecha_ingreso, e.fecha_salida_laboral, e.fecha_reingreso, e.fecha_nacimiento, e.beneficiario_seguro, e.datos_familiares, e.genero, e.fecha_baja " & _
                   "FROM nom_empleados e LEFT JOIN nom_puestos p ON p.id = e.puesto_id WHERE e.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim d As EmpleadoNominaDTO
                Using dr = cmd.ExecuteReader()
                    ' A missing id returns Nothing instead of a DTO, so callers must check for it.
                    If Not dr.Read() Then Return Nothing
                    d = New EmpleadoNominaDTO With {
                        .Id = dr.GetInt32(0), .Nombre = dr.GetString(1), .Apellido = dr.GetString(2),
                        .NumeroEmpleado = dr.GetString(3), .Activo = dr.GetBoolean(4),
                        .Checa = dr.GetBoolean(5), .ChecaMovil = dr.GetBoolean(6),
                        .TipoEmpleadoChecadaId = NuloInt(dr, 7),
                        .Sueldo = dr.GetDecimal(8), .TipoPago = dr.GetString(9),
                        .PeriodoId = NuloInt(dr, 10), .SucursalId = NuloInt(dr, 11),
                        .PuestoId = NuloInt(dr, 12), .Puesto = dr.GetString(13),
                        .HoraEntrada = If(dr.IsDBNull(14), "07:30:00", dr.GetTimeSpan(14).ToString()),
                        .HoraSalida = If(dr.IsDBNull(15), "17:00:00", dr.GetTimeSpan(15).ToString()),
                        .ToleranciaMin = dr.GetInt32(16), .DiaDescanso = dr.GetInt16(17),
                        .ChecaEnVariosChecadores = dr.GetBoolean(18),
                        .Curp = NuloTexto(dr, 19), .Rfc = NuloTexto(dr, 20),
                        .Nss = NuloTexto(dr, 21), .JefeId = NuloInt(dr, 22),
                        .CalculaHorasExtras = dr.GetBoolean(23), .CalculaTurnosIncompletos = dr.GetBoolean(24),
                        .SoloDiasTrabajados = dr.GetBoolean(25), .DiasTrabajadosPeriodo = dr.GetInt32(26),
                        .Banco = NuloTexto(dr, 27), .CuentaBancaria = NuloTexto(dr, 28),
                        .TipoContrato = NuloTexto(dr, 29), .Telefono = NuloTexto(dr, 30),
                        .TelefonoEmergencia = NuloTexto(dr, 31), .Direccion = NuloTexto(dr, 32),
                        .Email = NuloTexto(dr, 33),
                        .FechaIngreso = NuloFecha(dr, 34), .FechaSalidaLaboral = NuloFecha(dr, 35),
                        .FechaReingreso = NuloFecha(dr, 36), .FechaNacimiento = NuloFecha(dr, 37),
                        .BeneficiarioSeguro = NuloTexto(dr, 38), .DatosFamiliares = NuloTexto(dr, 39),
                        .Genero = NuloTexto(dr, 40),
                        .FechaBaja = NuloFecha(dr, 41)}
                End Using
                ' The DTO was built inside the reader's Using block. That reader is closed before
                ' this point, which matters because an Npgsql connection can run only one command
                ' at a time and the capacity lookup below reuses cn.
                If Not verSueldos Then
                    ' Sin el permiso se vacian el sueldo y la cuenta bancaria para que ni el
                    ' grid ni el guardado los conozcan.
                    d.Sueldo = 0D : d.Banco = "" : d.CuentaBancaria = ""
                Else
                    ' The capacity is copied into the DTO only when cap.Comprobable is true;
                    ' otherwise CapacidadDescuento and CapacidadOrigen keep their defaults.
                    Dim cap As NominaCapacidadDescuentoPos.Capacidad = NominaCapacidadDescuentoPos.DelPeriodo(cn, id)
                    If cap.Comprobable Then d.CapacidadDescuento = cap.Importe : d.CapacidadOrigen = cap.Origen
                End If
                Return d
            End Using
        End Using
    End Function

    ''' <summary>
    ''' <para>
    ''' Guarda la ficha del empleado: ademas de los campos de identificacion y horario, guarda
    ''' la clasificacion, los datos personales y la fecha de baja.
    ''' </para>
    ''' <para>
    ''' Solo quien tiene NOMINA_EMPLEADOS_SUELDOS escribe sueldo y datos bancarios; el que no
    ''' tiene el permiso NO los toca: al editar no los recibe, y aqui se omiten del alta y de
    ''' la actualizacion, para que un capturista no pueda cambiar el sueldo por accidente.
    ''' </para>
    ''' </summary>
    ''' <param name="verSueldos">Permiso del usuario: si puede ver y cambiar sueldos y datos bancarios.</param>
    Public Function GuardarEmpleado(dto As EmpleadoNominaDTO, Optional verSueldos As Boolean = False) As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The license limit is checked only for a new employee that arrives active. Updates,
            ' including switching activo on for an existing record, skip this check.
            If dto.Id <= 0 AndAlso dto.Activo Then ValidarLimiteEmpleados(cn)
            ' Validation runs before any SQL is built, so an invalid clock number throws without
            ' touching the table.
            ValidarNumeroDeQuienCheca(dto)
            ' El sueldo y la cuenta bancaria se escriben solo con su permiso: quien no los
            ' puede ver (y por tanto no los trajo) no debe cambiarlos.
            Dim sets As String = "nombre=@nom, apellido=@ape, numero_empleado=@num, activo=@act, checa=@checa, checa_movil=@cmov, tipo_empleado_checada_id=@tec, " & _
                   "tipo_pago=@tp, " & If(verSueldos, "sueldo=@sue, banco=@banco, cuenta_bancaria=@cta, ", "") & _
                   "periodo_id=@per, sucursal_id=@suc, puesto_id=@pue, puesto=@puetxt, hora_entrada=@he, " & _
                   "hora_salida=@hs, tolerancia_min=@tol, dia_descanso=@dd, checa_en_varios_checadores=@cvc, " & _
                   "curp=@curp, rfc=@rfc, nss=@nss, jefe_id=@jefe, calcula_horas_extras=@che, calcula_turnos_incompletos=@cti, " & _
                   "solo_dias_trabajados=@sdt, dias_trabajados_periodo=@dtp, tipo_contrato=@tc, telefono=@tel, telefono_emergencia=@teleme, direccion=@dir, " & _
                   "email=@mail, fecha_ingreso=@fi, fecha_salida_laboral=@fsl, fecha_reingreso=@fr, fecha_nacimiento=@fn, beneficiario_seguro=@ben, " & _
                   "datos_familiares=@fam, genero=@gen, fecha_baja=@fb"
            ' Both branches use RETURNING id. For an UPDATE whose id matches no row, ExecuteScalar
            ' yields Nothing and CInt turns it into 0, which is what the method then returns.
            Dim sql As String = If(dto.Id > 0, $"UPDATE nom_empleados SET {sets} WHERE id=@id RETURNING id",
                "INSERT INTO nom_empleados (nombre, apellido, numero_empleado, activo, checa, checa_movil, tipo_empleado_checada_id, tipo_pago, periodo_id, sucursal_id, puesto_id, puesto, " & _
                "hora_entrada, hora_salida, tolerancia_min, dia_descanso, checa_en_varios_checadores, curp, rfc, nss, jefe_id, calcula_horas_extras, calcula_turnos_incompletos, " & _
                "solo_dias_trabajados, dias_trabajados_periodo, tipo_contrato, telefono, telefono_emergencia, direccion, email, " & _
                "fecha_ingreso, fecha_salida_laboral, fecha_reingreso, fecha_nacimiento, beneficiario_seguro, datos_familiares, genero, fecha_baja" & _
                       If(verSueldos, ", sueldo, banco, cuenta_bancaria", "") & ") VALUES (@nom,@ape,@num,@act,@checa,@cmov,@tec,@tp,@per,@suc,@pue,@puetxt,@he,@hs,@tol,@dd,@cvc," & _
                "@curp,@rfc,@nss,@jefe,@che,@cti,@sdt,@dtp,@tc,@tel,@teleme,@dir,@mail,@fi,@fsl,@fr,@fn,@ben,@fam,@gen,@fb" & If(verSueldos, ",@sue,@banco,@cta", "") & ") RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                If dto.Id > 0 Then cmd.Parameters.AddWithValue("@id", dto.Id)
                cmd.Parameters.AddWithValue("@nom", If(dto.Nombre, "")) : cmd.Parameters.AddWithValue("@ape", If(dto.Apellido, ""))
                cmd.Parameters.AddWithValue("@num", If(dto.NumeroEmpleado, ""))
                cmd.Parameters.AddWithValue("@act", dto.Activo) : cmd.Parameters.AddWithValue("@checa", dto.Checa)
                ' Opcional sends zero or negative ids as NULL, so a combo left at 0 clears the
                ' link rather than pointing at a row with id 0.
                cmd.Parameters.AddWithValue("@cmov", dto.ChecaMovil) : cmd.Parameters.AddWithValue("@tec", Opcional(dto.TipoEmpleadoChecadaId))
                ' A null payment type defaults to "SEMANAL", and the value is upper-cased, so
                ' "quincenal" is stored as "QUINCENAL".
                cmd.Parameters.AddWithValue("@tp", If(dto.TipoPago, "SEMANAL").ToUpperInvariant())
                ' These parameters are added only when their placeholders exist in the SQL,
                ' mirroring the conditional fragments above.
                If verSueldos Then
                    cmd.Parameters.AddWithValue("@sue", dto.Sueldo)
                    cmd.Parameters.AddWithValue("@banco", TextoOpcional(dto.Banco)) : cmd.Parameters.AddWithValue("@cta", TextoOpcional(dto.CuentaBancaria))
                End If
                cmd.Parameters.AddWithValue("@per", Opcional(dto.PeriodoId)) : cmd.Parameters.AddWithValue("@suc", Opcional(dto.SucursalId))
                cmd.Parameters.AddWithValue("@pue", Opcional(dto.PuestoId))
                cmd.Parameters.AddWithValue("@puetxt", If(dto.Puesto, ""))
                cmd.Parameters.AddWithValue("@he", TimeSpan.Parse(If(dto.HoraEntrada, "07:30:00")))
                cmd.Parameters.AddWithValue("@hs", TimeSpan.Parse(If(dto.HoraSalida, "17:00:00")))
                cmd.Parameters.AddWithValue("@tol", dto.ToleranciaMin) : cmd.Parameters.AddWithValue("@dd", CShort(dto.DiaDescanso))
                cmd.Parameters.AddWithValue("@cvc", dto.ChecaEnVariosChecadores)
                ' TextoOpcional trims and turns blank text into NULL: "  " is stored as NULL and "
                ' ABC " as "ABC".
                cmd.Parameters.AddWithValue("@curp", TextoOpcional(dto.Curp)) : cmd.Parameters.AddWithValue("@rfc", TextoOpcional(dto.Rfc))
                cmd.Parameters.AddWithValue("@nss", TextoOpcional(dto.Nss)) : cmd.Parameters.AddWithValue("@jefe", Opcional(dto.JefeId))
                cmd.Parameters.AddWithValue("@che", dto.CalculaHorasExtras) : cmd.Parameters.AddWithValue("@cti", dto.CalculaTurnosIncompletos)
                cmd.Parameters.AddWithValue("@sdt", dto.SoloDiasTrabajados) : cmd.Parameters.AddWithValue("@dtp", dto.DiasTrabajadosPeriodo)
                cmd.Parameters.AddWithValue("@tc", TextoOpcional(dto.TipoContrato)) : cmd.Parameters.AddWithValue("@tel", TextoOpcional(dto.Telefono))
                cmd.Parameters.AddWithValue("@teleme", TextoOpcional(dto.TelefonoEmergencia)) : cmd.Parameters.AddWithValue("@dir", TextoOpcional(dto.Direccion))
                cmd.Parameters.AddWithValue("@mail", TextoOpcional(dto.Email))
                cmd.Parameters.AddWithValue("@fi", Opcional(dto.FechaIngreso))
                cmd.Parameters.AddWithValue("@fsl", Opcional(dto.FechaSalidaLaboral)) : cmd.Parameters.AddWithValue("@fr", Opcional(dto.FechaReingreso))
                cmd.Parameters.AddWithValue("@fn", Opcional(dto.FechaNacimiento)) : cmd.Parameters.AddWithValue("@ben", TextoOpcional(dto.BeneficiarioSeguro))
                cmd.Parameters.AddWithValue("@fam", TextoOpcional(dto.DatosFamiliares)) : cmd.Parameters.AddWithValue("@gen", TextoOpcional(dto.Genero))
                ' Baja logica: la fecha marca cuando dejo de laborar.
                cmd.Parameters.AddWithValue("@fb", Opcional(dto.FechaBaja))
                ' The id returned here comes from RETURNING. On an insert it is the new serial
                ' value, which the photo save below needs.
                Dim empleadoId As Integer = CInt(cmd.ExecuteScalar())
                ' Solo si se cargo o borro una foto (dto.Foto nulo = no se toco) se guarda,
                ' con esta misma conexion.
                If dto.Foto IsNot Nothing Then GuardarFotoEmpleadoInterno(cn, empleadoId, dto.Foto)
                Return empleadoId
            End Using
        End Using
    End Function

    ''' <summary>
    ''' <para>
    ''' Da de baja (nunca elimina) al empleado: sus checadas, prenomina, prestamos y demas
    ''' capturas siguen atadas a su numero y pierden al dueno si se borra el registro. Solo si
    ''' no tiene NADA ligado, se puede borrar de verdad.
    ''' </para>
    ''' </summary>
    ''' <returns>BAJA o ELIMINADO, para que la pantalla avise lo ocurrido.</returns>
    Public Function EliminarOdarDeBajaEmpleado(id As Integer) As String

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Seven tables are probed in this order. The first one that has any row for the
            ' employee decides the result, so later queries are not run at all.
            Dim trazas As String() = {
                "SELECT COUNT(*) FROM chk_checadas WHERE empleado_id=@id",
                "SELECT COUNT(*) FROM nom_prenomina_detalle WHERE empleado_id=@id",
                "SELECT COUNT(*) FROM nom_prestamos WHERE empleado_id=@id",
                "SELECT COUNT(*) FROM nom_adelantos WHERE empleado_id=@id",
                "SELECT COUNT(*) FROM nom_vacaciones WHERE empleado_id=@id",
                "SELECT COUNT(*) FROM nom_permisos_empleados WHERE empleado_id=@id",
                "SELECT COUNT(*) FROM nom_fiscal_timbres WHERE empleado_id=@id"}
            For Each sqlTraza As String In trazas
                Using cmd As New NpgsqlCommand(sqlTraza, cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    ' Example: no checadas and no prenomina rows, but 2 loans. The third query
                    ' returns 2, the employee is marked inactive, and "BAJA" is returned without
                    ' checking the remaining tables.
                    If CLng(cmd.ExecuteScalar()) > 0 Then
                        ' COALESCE keeps an existing fecha_baja and only stamps now() when the
                        ' employee had none.
                        Using baja As New NpgsqlCommand("UPDATE nom_empleados SET activo=FALSE, fecha_baja=COALESCE(fecha_baja, now()) WHERE id=@id", cn)
                            baja.Parameters.AddWithValue("@id", id) : baja.ExecuteNonQuery()
                        End Using
                        Return "BAJA"
                    End If
                End Using
            Next
            ' Reached only when all seven counts are zero. These statements run separately, with
            ' no transaction around the checks and the delete.
            Using cmd As New NpgsqlCommand("DELETE FROM nom_empleados WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
            End Using
            Return "ELIMINADO"
        End Using
    End Function

    ''' <summary>
    ''' Cuantas checadas trae este empleado: se pregunta antes de borrar, para avisar cuantas
    ''' quedarian afectadas.
    ''' </summary>
    Public Function ContarChecadasDeEmpleado(id As Integer) As Long

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Counts every clock record for the employee, with no date or state filter.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM chk_checadas WHERE empleado_id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Mueve las checadas del empleado a otro y despues lo da de baja (o lo elimina si ya no
    ''' le queda nada ligado).
    ''' </summary>
    ''' <param name="destinoId">Empleado que recibe las checadas: no puede ser el mismo que se va.</param>
    ''' <returns>BAJA o ELIMINADO, como en la baja sola.</returns>
    Public Function EliminarReasignandoChecadas(id As Integer, destinoId As Integer) As String

        ' A zero, negative or self-referencing destination is refused before any connection is
        ' opened.
        If destinoId <= 0 OrElse destinoId = id Then
            Throw New InvalidOperationException("Elige un empleado distinto para que reciba las checadas.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' El destino se valida antes de tocar nada.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM nom_empleados WHERE id=@d", cn)
                cmd.Parameters.AddWithValue("@d", destinoId)
                If CLng(cmd.ExecuteScalar()) = 0 Then
                    Throw New InvalidOperationException("El empleado que recibiria las checadas no existe.")
                End If
            End Using
            ' The move is committed on its own once it runs. If the removal step below fails, the
            ' records stay with the destination employee.
            Using cmd As New NpgsqlCommand("UPDATE chk_checadas SET empleado_id=@d WHERE empleado_id=@id", cn)
                cmd.Parameters.AddWithValue("@d", destinoId) : cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The source employee now has no clock records, so the first probe in
        ' EliminarOdarDeBajaEmpleado finds zero. The result then depends only on the other six
        ' tables: "ELIMINADO" if they are empty too, "BAJA" otherwise.
        Return EliminarOdarDeBajaEmpleado(id)
    End Function

    ''' <summary>
    ''' La foto (bytea) se pide por separado solo cuando hay que pintarla, para no arrastrar
    ''' la imagen en cada consulta de la ficha. Si no hay foto devuelve Nothing.
    ''' </summary>
    Public Function ObtenerFotoEmpleado(id As Integer) As Byte()

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT foto FROM nom_empleados WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim valor As Object = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no employee has the id and DBNull when the
                ' employee exists without a photo; both cases return Nothing.
                If valor Is Nothing OrElse Convert.IsDBNull(valor) Then Return Nothing
                ' Npgsql returns a bytea column as a Byte array, so a direct cast is enough.
                Return DirectCast(valor, Byte())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Public entry point that opens its own connection; GuardarEmpleado instead calls the internal
    ''' version with the connection it already holds.
    ''' </summary>
    Public Sub GuardarFotoEmpleado(id As Integer, foto As Byte())

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            GuardarFotoEmpleadoInterno(cn, id, foto)
        End Using
    End Sub

    Private Sub GuardarFotoEmpleadoInterno(cn As NpgsqlConnection, id As Integer, foto As Byte())
        Using cmd As New NpgsqlCommand("UPDATE nom_empleados SET foto=@f WHERE id=@id", cn)
            ' Both Nothing and a zero-length array are written as NULL, which is how a photo is
            ' removed.
            cmd.Parameters.AddWithValue("@f", If(foto IsNot Nothing AndAlso foto.Length > 0, CType(foto, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' <para>
    ''' Sin numero de empleado, sus checadas se reciben sin dueno y no aparece en asistencia ni
    ''' en prenomina. Y ademas el numero sera lo que teclee en el reloj, asi que tiene que ser
    ''' solo digitos: un numero con letras el reloj no lo acepta.
    ''' </para>
    ''' </summary>
    Private Sub ValidarNumeroDeQuienCheca(dto As EmpleadoNominaDTO)

        ' Employees who do not clock in may keep any number, including an empty one.
        If Not dto.Checa Then Return
        ' The check runs on the trimmed number, so leading or trailing spaces alone do not cause a
        ' rejection.
        Dim num As String = If(dto.NumeroEmpleado, "").Trim()
        If num = "" Then
            Throw New InvalidOperationException("Un empleado que checa necesita su numero de empleado: es el " &
                "numero con el que el reloj lo reconoce. Sin el, sus checadas se guardan sin dueno y no " &
                "aparece en asistencia. Si esta persona no checa, apaga la casilla ""Checa"".")
        End If
        For Each c As Char In num
            ' Char.IsDigit accepts any Unicode decimal digit, not only 0 through 9. "12A4" is
            ' rejected at the "A", and the message shows the number as captured.
            If Not Char.IsDigit(c) Then
                Throw New InvalidOperationException("El numero de empleado de quien checa debe ser solo " &
                    "digitos: es el mismo numero que se teclea en el reloj. Capturado: " & num)
            End If
        Next
    End Sub

    ''' <summary>
    ''' El tope de empleados activos lo pone la licencia (limite_empleados en la configuracion
    ''' de la empresa). Un limite en cero o sin dato no restringe.
    ''' </summary>
    Private Sub ValidarLimiteEmpleados(cn As Npgsql.NpgsqlConnection)

        Dim limite As Integer = 0
        ' The limit is read from the single configuration row with id 1. A NULL becomes 0 through
        ' COALESCE, and a missing row makes ExecuteScalar return Nothing, which also leaves limite
        ' at 0.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(limite_empleados,0) FROM sis_empresa_configuracion WHERE id=1", cn)
            Dim valor As Object = cmd.ExecuteScalar()
            If valor IsNot Nothing AndAlso Not Convert.IsDBNull(valor) Then limite = CInt(valor)
        End Using
        If limite <= 0 Then Return
        ' Active employees are counted across all branches, not per branch.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM nom_empleados WHERE activo", cn)
            Dim activos As Integer = CInt(cmd.ExecuteScalar())
            ' With a limit of 10 and 10 active the new hire is refused. With 9 active it passes,
            ' and the insert that follows brings the total to 10.
            If activos >= limite Then
                Throw New InvalidOperationException($"La licencia permite {limite} empleados activos y ya hay {activos}. " &
                    "Da de baja a alguien en el catalogo de empleados o amplia la licencia.")
            End If
        End Using
    End Sub

#End Region

#Region "Jefes"

    ''' <summary>Lista los jefes, acotada a las sucursales visibles al usuario.</summary>
    Public Function ObtenerJefes(Optional sucursalId As Integer = 0) As DataTable

        ' The INNER JOIN drops any boss whose employee row no longer exists. Active and inactive
        ' bosses are listed alike, since nothing filters on j.activo.
        Dim sql As String = "SELECT j.id, j.empleado_id, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, " & _
                            "j.sucursal_id, COALESCE(s.nombre,'') AS sucursal, j.activo " & _
                            "FROM nom_jefes j INNER JOIN nom_empleados e ON e.id = j.empleado_id " & _
                            "LEFT JOIN sis_sucursales s ON s.id = j.sucursal_id " & _
                            "WHERE 1=1 " & If(sucursalId > 0, "AND j.sucursal_id=@s ", "") & _
                            Sesion.FragmentoFiltroSucursales("j.sucursal_id") & _
                            " ORDER BY s.nombre, e.nombre"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If sucursalId > 0 Then cmd.Parameters.AddWithValue("@s", sucursalId)
                Return Llenar(cmd)
            End Using
        End Using
    End Function

    Public Function GuardarJefe(id As Integer, empleadoId As Integer, sucursalId As Integer, activo As Boolean) As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' With id 0, NULLIF produces NULL and COALESCE draws the next value from the table's
            ' serial sequence; a positive id is used as the explicit id of a new row. When the
            ' employee-branch pair already exists, only activo changes and RETURNING gives that
            ' existing row's id.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_jefes (id, empleado_id, sucursal_id, activo) VALUES " & _
                "(COALESCE(NULLIF(@id,0), nextval(pg_get_serial_sequence('nom_jefes','id'))::int), @e, @s, @a) " & _
                "ON CONFLICT (empleado_id, sucursal_id) DO UPDATE SET activo=EXCLUDED.activo RETURNING id", cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@s", sucursalId) : cmd.Parameters.AddWithValue("@a", activo)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Sub EliminarJefe(id As Integer)
        EjecutarPorId("DELETE FROM nom_jefes WHERE id=@id", id)
    End Sub

#End Region

#Region "Conceptos, variables, reglas y asignacion a empleados"

    ''' <summary>Lista los conceptos de nomina (bonos, deducciones) con su regla y periodo.</summary>
    Public Function ObtenerConceptos(Optional incluirInactivos As Boolean = False) As DataTable
        ' The rule name and period description come through LEFT JOINs, so a concept without a
        ' rule or period still appears, with empty text in those columns.
        Return ConsultarTabla("SELECT c.id, c.nombre, c.tipo, c.tipo_valor, c.tipo_aplicacion, c.tipo_calculo, c.valor, c.factor, " & _
            "c.regla_codigo, c.regla_id, COALESCE(r.nombre,'') AS regla, c.periodo_id, COALESCE(p.descripcion,'') AS periodo, " & _
            "c.periodicidad, c.editable_prenomina, c.removible, c.requiere_aprobacion, c.activo " & _
            "FROM nom_conceptos c LEFT JOIN nom_reglas r ON r.id = c.regla_id LEFT JOIN nom_periodos p ON p.id = c.periodo_id " & _
            If(incluirInactivos, "", "WHERE c.activo ") & _
            "ORDER BY c.tipo, c.nombre")
    End Function

    Public Function GuardarConcepto(dto As ConceptoNominaDTO) As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sets As String = "nombre=@n, tipo=@t, tipo_valor=@tv, tipo_aplicacion=@ta, tipo_calculo=@tc, valor=@v, factor=@f, regla_codigo=@rc, " & _
                                 "regla_id=@r, periodo_id=@p, periodicidad=@per, editable_prenomina=@ed, removible=@rem, requiere_aprobacion=@ra, activo=@a"
            ' The UPDATE also returns its id, so a missing id yields 0 after CInt, the same as in
            ' GuardarEmpleado.
            Dim sql As String = If(dto.Id > 0, $"UPDATE nom_conceptos SET {sets} WHERE id=@id RETURNING id",
                "INSERT INTO nom_conceptos (nombre, tipo, tipo_valor, tipo_aplicacion, tipo_calculo, valor, factor, regla_codigo, regla_id, " & _
                "periodo_id, periodicidad, editable_prenomina, removible, requiere_aprobacion, activo) VALUES (@n,@t,@tv,@ta,@tc,@v,@f,@rc,@r,@p,@per,@ed,@rem,@ra,@a) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                If dto.Id > 0 Then cmd.Parameters.AddWithValue("@id", dto.Id)
                ' The type defaults to "BONO" and is upper-cased, so "deduccion" is stored as
                ' "DEDUCCION". The three classification fields default to MONTO, CAPTURA_NOMINA
                ' and MONTO_FIJO.
                cmd.Parameters.AddWithValue("@n", If(dto.Nombre, "")) : cmd.Parameters.AddWithValue("@t", If(dto.Tipo, "BONO").ToUpperInvariant())
                cmd.Parameters.AddWithValue("@tv", If(dto.TipoValor, "MONTO")) : cmd.Parameters.AddWithValue("@ta", If(dto.TipoAplicacion, "CAPTURA_NOMINA"))
                cmd.Parameters.AddWithValue("@tc", If(dto.TipoCalculo, "MONTO_FIJO"))
                cmd.Parameters.AddWithValue("@v", dto.Valor) : cmd.Parameters.AddWithValue("@f", dto.Factor)
                ' ReglaId and PeriodoId pass through Opcional, so 0 unlinks the rule or period
                ' instead of storing 0.
                cmd.Parameters.AddWithValue("@rc", If(dto.ReglaCodigo, "")) : cmd.Parameters.AddWithValue("@r", Opcional(dto.ReglaId))
                cmd.Parameters.AddWithValue("@p", Opcional(dto.PeriodoId)) : cmd.Parameters.AddWithValue("@per", If(dto.Periodicidad, ""))
                cmd.Parameters.AddWithValue("@ed", dto.EditablePrenomina) : cmd.Parameters.AddWithValue("@rem", dto.Removible)
                cmd.Parameters.AddWithValue("@ra", dto.RequiereAprobacion) : cmd.Parameters.AddWithValue("@a", dto.Activo)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Un concepto ya pagado en alguna prenomina no se borra (perderia su historial): se inactiva.
    ''' </summary>
    Public Sub EliminarConcepto(id As Integer)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only use in prenomina concept details protects a concept. Any count above zero
            ' switches it to inactive and returns early; otherwise the row is deleted.
            Using chk As New NpgsqlCommand("SELECT COUNT(*) FROM nom_prenomina_detalle_conceptos WHERE concepto_id=@id", cn)
                chk.Parameters.AddWithValue("@id", id)
                If CLng(chk.ExecuteScalar()) > 0 Then
                    Using inact As New NpgsqlCommand("UPDATE nom_conceptos SET activo=FALSE WHERE id=@id", cn)
                        inact.Parameters.AddWithValue("@id", id) : inact.ExecuteNonQuery()
                    End Using
                    Return
                End If
            End Using
            Using cmd As New NpgsqlCommand("DELETE FROM nom_conceptos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function ObtenerConceptosDeEmpleado(empleadoId As Integer) As DataTable

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Both the catalog value and the per-employee override are returned, so the screen can
            ' show which one applies. Inactive assignments are included as well.
            Using cmd As New NpgsqlCommand("SELECT ec.id, ec.concepto_id, c.nombre AS concepto, c.tipo, c.valor AS valor_catalogo, " & _
                   "ec.valor_override, ec.fecha_inicio, ec.fecha_fin, ec.activo " & _
                   "FROM nom_empleado_conceptos ec INNER JOIN nom_conceptos c ON c.id = ec.concepto_id " & _
                   "WHERE ec.empleado_id=@e ORDER BY c.tipo, c.nombre", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                Return Llenar(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' <para>
    ''' Es un concepto que se le CUELGA AL EMPLEADO y no se quita en cada periodo: queda ligado
    ''' y entra solo en cada prenomina que se arme (los bonos y las deducciones de la FICHA).
    ''' La relacion se reusa si ya existia, asi que volver a asignar actualiza el importe o las
    ''' fechas del mismo concepto en vez de duplicarlo al empleado.
    ''' </para>
    ''' </summary>
    ''' <param name="valorOverride">
    ''' Importe especifico para este empleado. Si va vacio se cobra el del catalogo.
    ''' </param>
    Public Function AsignarConceptoAEmpleado(empleadoId As Integer, conceptoId As Integer,
                                             valorOverride As Decimal?, fechaInicio As Date?, fechaFin As Date?, activo As Boolean) As Integer
        Dim id As Integer
        Dim asignacion As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The pair (empleado_id, concepto_id) is the conflict key. Re-assigning replaces the
            ' override, both dates and the active flag on the existing row, and RETURNING gives
            ' that row's id.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_empleado_conceptos (empleado_id, concepto_id, valor_override, fecha_inicio, fecha_fin, activo) " & _
                   "VALUES (@e,@c,@v,@fi,@ff,@a) ON CONFLICT (empleado_id, concepto_id) DO UPDATE SET valor_override=EXCLUDED.valor_override, " & _
                   "fecha_inicio=EXCLUDED.fecha_inicio, fecha_fin=EXCLUDED.fecha_fin, activo=EXCLUDED.activo RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId) : cmd.Parameters.AddWithValue("@c", conceptoId)
                ' A null override is stored as NULL, while any present value, including 0, is
                ' written as given.
                cmd.Parameters.AddWithValue("@v", If(valorOverride.HasValue, CType(valorOverride.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@fi", Opcional(fechaInicio)) : cmd.Parameters.AddWithValue("@ff", Opcional(fechaFin))
                cmd.Parameters.AddWithValue("@a", activo)
                id = CInt(cmd.ExecuteScalar())
            End Using
            ' The readable description is built on the same open connection right after the
            ' upsert, so it reflects the names stored at that moment.
            asignacion = DescribirAsignacionConcepto(cn, empleadoId, conceptoId)
        End Using
        ' The log entry is written after the connection is disposed. N2 formats the override with
        ' two decimals using the current culture, for example 1500 as "1,500.00" under a
        ' comma-grouping culture.
        Bitacora.RegistrarBitacora("ASIGNAR_CONCEPTO_EMPLEADO", "nom_empleado_conceptos", id,
            "Concepto asignado en la ficha del empleado (se aplica cada periodo). " & asignacion &
            ", importe: " & If(valorOverride.HasValue, valorOverride.Value.ToString("N2"), "el del catalogo") &
            If(activo, "", " [queda INACTIVO]"))
        Return id
    End Function

    Public Sub QuitarConceptoDeEmpleado(id As Integer)
        ' La traza se arma ANTES de borrar: despues ya no se sabe a quien pertenecia.

        Dim asignacion As String = "asignacion " & id
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT ec.empleado_id, ec.concepto_id FROM nom_empleado_conceptos ec WHERE ec.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        Dim empleadoId As Integer = CInt(dr(0))
                        Dim conceptoId As Integer = CInt(dr(1))
                        ' The reader is closed before DescribirAsignacionConcepto runs on the same
                        ' connection, because Npgsql does not allow a second command while a
                        ' reader is open.
                        dr.Close()
                        asignacion = DescribirAsignacionConcepto(cn, empleadoId, conceptoId)
                    End If
                End Using
            End Using
        End Using
        ' The delete runs on its own connection through EjecutarPorId, after the description has
        ' been captured.
        EjecutarPorId("DELETE FROM nom_empleado_conceptos WHERE id=@id", id)
        Bitacora.RegistrarBitacora("QUITAR_CONCEPTO_EMPLEADO", "nom_empleado_conceptos", id,
            "Concepto retirado de la ficha del empleado (deja de aplicarse). " & asignacion)
    End Sub

    ''' <summary>
    ''' <para>
    ''' Arma la traza legible de una asignacion concepto⇄empleado: "a que empleado se le cuelga
    ''' que concepto". Si la lectura falla, queda con los numeros crudos para no tumbar la
    ''' asignacion o la baja por un detalle de la traza.
    ''' </para>
    ''' </summary>
    Private Function DescribirAsignacionConcepto(cn As NpgsqlConnection, empleadoId As Integer, conceptoId As Integer) As String
        ' Defaults such as "empleado 7" and "concepto 3" are what remains if either row is missing
        ' or the query fails.
        Dim nombreEmpleado As String = "empleado " & empleadoId
        Dim nombreConcepto As String = "concepto " & conceptoId
        Try
            ' The comma join returns one row only when both ids exist; if either is missing there
            ' is no row and both defaults stay.
            Using cmd As New NpgsqlCommand("SELECT TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) AS empleado, c.nombre AS concepto, c.tipo " & _
                   "FROM nom_empleados e, nom_conceptos c WHERE e.id=@e AND c.id=@c", cn)
                cmd.Parameters.AddWithValue("@e", empleadoId)
                cmd.Parameters.AddWithValue("@c", conceptoId)
                Using dr = cmd.ExecuteReader()
                    ' A found row yields text such as "Empleado: <name>, concepto: <concept>
                    ' (BONO)", with the concept type in parentheses.
                    If dr.Read() Then nombreEmpleado = dr(0).ToString() : nombreConcepto = dr(1).ToString() & " (" & dr(2).ToString() & ")"
                End Using
            End Using
        Catch
        End Try
        Return "Empleado: " & nombreEmpleado & ", concepto: " & nombreConcepto
    End Function

    Public Function ObtenerVariables() As DataTable
        ' Inactive variables are included, because this query has no activo filter.
        Return ConsultarTabla("SELECT id, nombre, descripcion, tipo_dato, origen, activo FROM nom_variables ORDER BY nombre")
    End Function

    Public Function GuardarVariable(id As Integer, nombre As String, descripcion As String, tipoDato As String, origen As String, activo As Boolean) As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The variable's identity is its name. Saving with a name that already exists updates
            ' that row and returns its id, whatever id was passed. The id argument only chooses
            ' the id of a newly inserted row, with 0 drawing the next serial value.
            Using cmd As New NpgsqlCommand("INSERT INTO nom_variables (id, nombre, descripcion, tipo_dato, origen, activo) VALUES " & _
                "(COALESCE(NULLIF(@id,0), nextval(pg_get_serial_sequence('nom_variables','id'))::int),@n,@d,@t,@o,@a) " & _
                "ON CONFLICT (nombre) DO UPDATE SET descripcion=EXCLUDED.descripcion, tipo_dato=EXCLUDED.tipo_dato, origen=EXCLUDED.origen, " & _
                "activo=EXCLUDED.activo RETURNING id", cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.Parameters.AddWithValue("@n", nombre) : cmd.Parameters.AddWithValue("@d", If(descripcion, ""))
                ' A null data type defaults to "NUMERO" and a null origin to "SISTEMA".
                cmd.Parameters.AddWithValue("@t", If(tipoDato, "NUMERO")) : cmd.Parameters.AddWithValue("@o", If(origen, "SISTEMA")) : cmd.Parameters.AddWithValue("@a", activo)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

#End Region

#Region "Reglas (condiciones y acciones)"

    Public Function ObtenerReglas(Optional incluirInactivas As Boolean = False) As DataTable
        ' Same active-only default as the other catalog lists; incluirInactivas True drops the
        ' WHERE.
        Return ConsultarTabla("SELECT id, nombre, descripcion, activo FROM nom_reglas" & If(incluirInactivas, "", " WHERE activo") & " ORDER BY nombre")
    End Function

    Public Function ObtenerRegla(id As Integer) As ReglaNominaDTO

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim dto As ReglaNominaDTO = Nothing
            Using cmd As New NpgsqlCommand("SELECT id, nombre, descripcion, activo FROM nom_reglas WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader()
                    ' An unknown id returns Nothing before the line queries run, so the loops
                    ' below always have a DTO to fill.
                    If Not dr.Read() Then Return Nothing
                    ' Descripcion is read with GetString, which throws on NULL; GuardarRegla
                    ' always writes at least an empty string there.
                    dto = New ReglaNominaDTO With {.Id = dr.GetInt32(0), .Nombre = dr.GetString(1), .Descripcion = dr.GetString(2), .Activo = dr.GetBoolean(3)}
                End Using
            End Using
            ' Only active lines are loaded, in their stored order. GuardarRegla renumbers that
            ' order from 1 on each save.
            Using cmd As New NpgsqlCommand("SELECT campo, operador, valor, orden FROM nom_reglas_condiciones WHERE regla_id=@id AND activo ORDER BY orden", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        dto.Condiciones.Add(New ReglaNominaLineaDTO With {.Campo = dr.GetString(0), .Operador = dr.GetString(1), .Valor = dr.GetString(2), .Orden = dr.GetInt32(3)})
                    End While
                End Using
            End Using
            Using cmd As New NpgsqlCommand("SELECT accion, valor, orden FROM nom_reglas_acciones WHERE regla_id=@id AND activo ORDER BY orden", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        dto.Acciones.Add(New ReglaNominaLineaDTO With {.Accion = dr.GetString(0), .Valor = dr.GetString(1), .Orden = dr.GetInt32(2)})
                    End While
                End Using
            End Using
            Return dto
        End Using
    End Function

    ''' <summary>Guarda la regla con todas sus condiciones y acciones en una transaccion.</summary>
    Public Function GuardarRegla(dto As ReglaNominaDTO) As Integer

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Everything up to Commit runs in one transaction. If any statement throws, the Using
            ' disposes the uncommitted transaction and Npgsql rolls it back, leaving the rule and
            ' its old lines untouched.
            Using tx = cn.BeginTransaction()
                Dim reglaId As Integer = dto.Id
                If reglaId > 0 Then
                    Using upd As New NpgsqlCommand("UPDATE nom_reglas SET nombre=@n, descripcion=@d, activo=@a WHERE id=@id", cn, tx)
                        upd.Parameters.AddWithValue("@n", If(dto.Nombre, "")) : upd.Parameters.AddWithValue("@d", If(dto.Descripcion, "")) : upd.Parameters.AddWithValue("@a", dto.Activo) : upd.Parameters.AddWithValue("@id", reglaId) : upd.ExecuteNonQuery()
                    End Using
                Else
                    Using ins As New NpgsqlCommand("INSERT INTO nom_reglas (nombre, descripcion, activo) VALUES (@n,@d,@a) RETURNING id", cn, tx)
                        ins.Parameters.AddWithValue("@n", If(dto.Nombre, "")) : ins.Parameters.AddWithValue("@d", If(dto.Descripcion, "")) : ins.Parameters.AddWithValue("@a", dto.Activo)
                        reglaId = CInt(ins.ExecuteScalar())
                    End Using
                End If
                ' Reemplaza condiciones y acciones de forma completa.
                For Each tabla In {"nom_reglas_condiciones", "nom_reglas_acciones"}
                    Using del As New NpgsqlCommand($"DELETE FROM {tabla} WHERE regla_id=@id", cn, tx)
                        del.Parameters.AddWithValue("@id", reglaId) : del.ExecuteNonQuery()
                    End Using
                Next
                ' Order numbers follow the list position, not the incoming Orden values: lines
                ' that carried 5 and 10 are stored as 1 and 2, and every re-inserted line is
                ' active.
                Dim orden As Integer = 1
                For Each linea In dto.Condiciones
                    Using cmd As New NpgsqlCommand("INSERT INTO nom_reglas_condiciones (regla_id, campo, operador, valor, orden, activo) VALUES (@r,@c,@o,@v,@n,TRUE)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", reglaId) : cmd.Parameters.AddWithValue("@c", If(linea.Campo, "")) : cmd.Parameters.AddWithValue("@o", If(linea.Operador, "")) : cmd.Parameters.AddWithValue("@v", If(linea.Valor, "")) : cmd.Parameters.AddWithValue("@n", orden) : cmd.ExecuteNonQuery()
                    End Using
                    orden += 1
                Next
                orden = 1
                ' Actions get their own numbering, also restarting at 1, independent of the
                ' conditions.
                For Each linea In dto.Acciones
                    Using cmd As New NpgsqlCommand("INSERT INTO nom_reglas_acciones (regla_id, accion, valor, orden, activo) VALUES (@r,@a,@v,@n,TRUE)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", reglaId) : cmd.Parameters.AddWithValue("@a", If(linea.Accion, "")) : cmd.Parameters.AddWithValue("@v", If(linea.Valor, "")) : cmd.Parameters.AddWithValue("@n", orden) : cmd.ExecuteNonQuery()
                    End Using
                    orden += 1
                Next
                tx.Commit()
                Return reglaId
            End Using
        End Using
    End Function

    Public Sub EliminarRegla(id As Integer)
        ' Only the header row is deleted here; what happens to its condition and action lines
        ' depends on the database.
        EjecutarPorId("DELETE FROM nom_reglas WHERE id=@id", id)
    End Sub

#End Region

#Region "Helpers internos"

    Friend Function Llenar(cmd As NpgsqlCommand) As DataTable

        Dim dt As New DataTable()
        ' The adapter fills the table from a connection the callers have already opened; the
        ' DataTable is returned after the Using disposes the adapter.
        Using ad As New NpgsqlDataAdapter(cmd) : ad.Fill(dt) : End Using
        Return dt
    End Function

    ''' <summary>
    ''' Meant for SQL with no parameters: the callers pass only fixed text plus fixed WHERE
    ''' fragments chosen by a flag.
    ''' </summary>
    Friend Function ConsultarTabla(sql As String) As DataTable

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                Return Llenar(cmd)
            End Using
        End Using
    End Function

    Friend Sub EjecutarPorId(sql As String, id As Integer)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", id) : cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Friend Function Opcional(valor As Integer?) As Object
        ' Zero and negative ids count as "no value": 5 is sent as 5, while 0, -1 and Nothing are
        ' all sent as DBNull.
        Return If(valor.HasValue AndAlso valor.Value > 0, CType(valor.Value, Object), DBNull.Value)
    End Function

    Friend Function Opcional(valor As Date?) As Object
        ' Every present date is sent unchanged; only Nothing becomes DBNull.
        Return If(valor.HasValue, CType(valor.Value, Object), DBNull.Value)
    End Function

    Friend Function TextoOpcional(valor As String) As Object
        ' Blank or whitespace-only text becomes DBNull, and anything else is sent trimmed.
        Return If(Not String.IsNullOrWhiteSpace(valor), CType(valor.Trim(), Object), DBNull.Value)
    End Function

    Friend Function NuloInt(dr As IDataRecord, i As Integer) As Integer?
        Return If(dr.IsDBNull(i), CType(Nothing, Integer?), dr.GetInt32(i))
    End Function

    Friend Function NuloTexto(dr As IDataRecord, i As Integer) As String
        ' A NULL text column is read as an empty string, so readers cannot tell it from a stored
        ' empty value.
        Return If(dr.IsDBNull(i), "", dr.GetString(i))
    End Function

    Friend Function NuloFecha(dr As IDataRecord, i As Integer) As Date?
        ' Dates come back through GetDateTime, so a date-only column arrives with a midnight time.
        Return If(dr.IsDBNull(i), CType(Nothing, Date?), dr.GetDateTime(i))
    End Function

#End Region

End Module

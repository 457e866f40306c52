Imports Xunit
Imports Npgsql
Imports TELTAREL

' Conexion is one shared setting for the whole library, so classes that point it at their own
' database must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Payroll, HR and clocks: the rules the prenomina, the vacations by law and the clock reading rest on.
' The database tests need TELTAREL_TEST_PG (PostgreSQL).
Public Class NominaRhTests
    Implements IClassFixture(Of BaseNominaPrueba)
    Private ReadOnly Base As String

    Public Sub New(b As BaseNominaPrueba)
        Base = b.Nombre
    End Sub

    <Fact>
    Public Sub Periodos_SonContiguosYRespetanElInicioDeSemana()
        ' Wednesday 15 May 2024 in weeks that start on Monday.
        Dim s = NominaPrenominaPos.PeriodoQueContiene(#2024-05-15#, "SEMANAL", 1)
        Assert.Equal(#2024-05-13#, s.Inicio) : Assert.Equal(#2024-05-19#, s.Fin)
        ' The second fortnight of a leap February ends on the 29th and the next one starts on 1 March.
        Dim q = NominaPrenominaPos.PeriodoQueContiene(#2024-02-20#, "QUINCENAL", 0)
        Assert.Equal(#2024-02-16#, q.Inicio) : Assert.Equal(#2024-02-29#, q.Fin)
        Assert.Equal(#2024-03-01#, NominaPrenominaPos.SiguientePeriodo(q.Fin, "QUINCENAL", 0).Inicio)
        ' Fourteen-day periods before their anchor (1 Jan 2024) still fall on the same grid.
        Dim c = NominaPrenominaPos.PeriodoQueContiene(#2023-12-29#, "CATORCENAL", 0)
        Assert.Equal(#2023-12-18#, c.Inicio) : Assert.Equal(#2023-12-31#, c.Fin)
    End Sub

    <Fact>
    Public Sub AjustarImporte_RedondeaOTruncaLosCentavos()
        Assert.Equal(2.35D, NominaPrenominaPos.AjustarImporte(2.345D, "REDONDEAR", 2))
        Assert.Equal(12.34D, NominaPrenominaPos.AjustarImporte(12.349D, "TRUNCAR", 2))
        Assert.Equal(-12.34D, NominaPrenominaPos.AjustarImporte(-12.349D, "TRUNCAR", 2))
    End Sub

    <Fact>
    Public Sub Festivos_DeLeyYSuPago()
        Dim f2024 = DiasFestivosPos.FechasDeLey(2024).Select(Function(x) x.Fecha).ToList()
        ' Election day (first Sunday of June) and the change of president (1 October) only in their years.
        Assert.Contains(#2024-06-02#, f2024) : Assert.Contains(#2024-10-01#, f2024)
        Assert.Contains(#2024-02-05#, f2024) : Assert.Contains(#2024-11-18#, f2024)
        Dim f2025 = DiasFestivosPos.FechasDeLey(2025).Select(Function(x) x.Fecha).ToList()
        Assert.Equal(7, f2025.Count) : Assert.Contains(#2025-03-17#, f2025)
        ' Rested holidays paid only with days worked: at most the days worked minus one.
        Assert.Equal(1, DiasFestivosPos.FestivosPagables(3, True, 2))
        Assert.Equal(3, DiasFestivosPos.FestivosPagables(3, False, 0))
        ' A worked holiday is paid double.
        Assert.Equal(3000D, DiasFestivosPos.PagoFestivoTrabajado(500D, 3, True))
        Assert.Equal(0D, DiasFestivosPos.PagoFestivoTrabajado(500D, 3, False))
    End Sub

    <Fact>
    Public Sub Prenomina_SueldoPorDiasYDescuentoPorFaltas()
        Usar()
        Dim periodo = CInt(Lista("INSERT INTO nom_periodos (descripcion, dias) VALUES ('Semanal', 7) RETURNING id")(0))
        Lista("INSERT INTO sis_sucursales (id, nombre) VALUES (7, 'Norte') ON CONFLICT DO NOTHING RETURNING id")
        ' Paid by the day, not on the clock: Monday to Saturday of a week that rests on Sunday.
        Dim diario = Empleado("Eva", "Sol", "201", #2024-01-01#, 7)
        Lista($"UPDATE nom_empleados SET sueldo=300, tipo_pago='DIARIO', periodo_id={periodo}, checa=FALSE, dia_descanso=0 WHERE id={diario} RETURNING id")
        ' Weekly pay on the clock: punches on four of the six working days leave two absences.
        Dim semanal = Empleado("Raul", "Mar", "202", #2024-01-01#, 7)
        Lista($"UPDATE nom_empleados SET sueldo=2100, tipo_pago='SEMANAL', periodo_id={periodo}, checa=TRUE, tipo_empleado_checada_id=2, dia_descanso=0 WHERE id={semanal} RETURNING id")
        For Each d In {3, 4, 5, 6}
            Lista($"INSERT INTO chk_checadas (empleado_id, fecha_hora, origen_registro, sucursal_reloj_id) VALUES ({semanal}, '2024-06-0{d} 07:25', 'MANUAL', 7) RETURNING id")
        Next
        Dim calc = NominaPrenominaPos.Calcular(periodo, 7, #2024-06-03#, #2024-06-09#)
        Assert.True(String.IsNullOrEmpty(calc.Bloqueo), calc.Bloqueo)
        Dim eva = calc.Empleados.Single(Function(x) x.EmpleadoId = diario)
        Assert.Equal((6, 1800D), (eva.DiasTrabajados, eva.SueldoBase))
        ' 2100 / 6 = 350 a day: two absences, plus one more day for attending under 75% (4 of 6).
        Dim raul = calc.Empleados.Single(Function(x) x.EmpleadoId = semanal)
        Assert.Equal((4, 2, 1050D, 1050D), (raul.DiasTrabajados, raul.Faltas, raul.DescuentoFaltas, raul.Neto))
    End Sub

    <Fact>
    Public Sub Prenomina_IngresoAMediaQuincenaCobraSoloSusDias()
        Usar()
        Dim periodo = CInt(Lista("INSERT INTO nom_periodos (descripcion, dias) VALUES ('Quincenal', 15) RETURNING id")(0))
        Lista("INSERT INTO sis_sucursales (id, nombre) VALUES (8, 'Sur') ON CONFLICT DO NOTHING RETURNING id")
        ' Hired on Monday 10 June 2024, resting on Sundays: 6 of the 13 working days of 1-15 June.
        Dim nuevo = Empleado("Ivan", "Luna", "301", #2024-06-10#, 8)
        Lista($"UPDATE nom_empleados SET sueldo=1300, tipo_pago='QUINCENAL', periodo_id={periodo}, checa=FALSE, dia_descanso=0 WHERE id={nuevo} RETURNING id")
        Dim calc = NominaPrenominaPos.Calcular(periodo, 8, #2024-06-01#, #2024-06-15#)
        Assert.True(String.IsNullOrEmpty(calc.Bloqueo), calc.Bloqueo)
        Dim ivan = calc.Empleados.Single(Function(x) x.EmpleadoId = nuevo)
        Assert.Equal((6, 600D), (ivan.DiasTrabajados, ivan.SueldoBase))
    End Sub

    <Fact>
    Public Sub VacacionesDeLey_PeriodosPorAnioConsumoPepsYPrescripcion()
        Usar()
        Dim emp = Empleado("Ana", "Ruiz", "101", #2017-03-01#)
        ' Seven years of service at the cut: 12, 14, 16, 18, 20 days, then 22 for years 6 to 10.
        Assert.Equal(7, RhVacacionesLeyPos.GenerarPeriodos(0, #2024-03-15#))
        Assert.Equal("12,14,16,18,20,22,22", String.Join(",", Lista("SELECT dias_derecho::int FROM rh_vacacion_periodos WHERE empleado_id=" & emp & " ORDER BY anio_servicio")))
        Assert.Equal(0, RhVacacionesLeyPos.GenerarPeriodos(0, #2024-03-15#))
        ' Only periods not yet prescribed (18 months after their end) are used, oldest first.
        Assert.Equal(0D, RhVacacionesLeyPos.ConsumirDias(emp, 30D, #2024-03-15#, "GOCE", "", "prueba"))
        Assert.Equal(6D, RhVacacionesLeyPos.ConsumirDias(emp, 20D, #2024-03-15#, "GOCE", "", "prueba"))
        Assert.Equal("0,0", String.Join(",", Lista("SELECT dias_saldo::int FROM rh_vacacion_periodos WHERE empleado_id=" & emp & " AND anio_servicio >= 6 ORDER BY anio_servicio")))
        ' The five older periods prescribe with their whole balance.
        Assert.Equal(5, RhVacacionesLeyPos.AplicarPrescripciones(#2024-03-15#, "prueba"))
        Assert.Equal("0", String.Join(",", Lista("SELECT COALESCE(SUM(dias_saldo),0)::int FROM rh_vacacion_periodos WHERE empleado_id=" & emp)))
    End Sub

    <Fact>
    Public Sub Checadores_LecturasRepetidasYHomologacion()
        Usar()
        Dim reloj = ChecadoresPos.GuardarReloj(New RelojDTO With {.Nombre = "Entrada", .Ip = "127.0.0.1", .Puerto = 4370})
        Assert.Equal(1, ChecadoresPos.SincronizarPadronReloj(reloj, New List(Of EmpleadoRelojDTO) From {New EmpleadoRelojDTO With {.NumeroChecada = 7, .Nombre = "LUIS"}}))
        Dim marca = #2024-06-03 08:01:00#
        Dim leidas As New List(Of LecturaRelojDTO) From {
            New LecturaRelojDTO With {.RelojId = reloj, .NumeroChecada = "7", .FechaHora = marca},
            New LecturaRelojDTO With {.RelojId = reloj, .NumeroChecada = "7", .FechaHora = marca},
            New LecturaRelojDTO With {.RelojId = reloj, .NumeroChecada = "x", .FechaHora = marca}}
        Dim r = ChecadoresPos.GuardarLecturas(leidas)
        Assert.Equal((1, 1, 1), (r.Insertados, r.Duplicados, r.Errores))
        ' The next read starts on the day of the last punch kept.
        Assert.Equal(marca.Date, ChecadoresPos.FechaCorteReloj(reloj))
        ' The clock number meets the employee with the same employee number; the orphan punch goes to them.
        Dim emp = Empleado("Luis", "Paz", "7", #2024-01-01#)
        Dim auto = ChecadoresPos.HomologarAutomatico(reloj)
        Assert.Equal((1, 1, 0, 1), (auto.Item1, auto.Item2, auto.Item3, auto.Item4))
        Assert.Equal("1", String.Join(",", Lista("SELECT COUNT(*) FROM chk_checadas WHERE empleado_id=" & emp)))
        ' Undoing the link leaves the punch without an owner again.
        ChecadoresPos.DeshacerHomologacion(CInt(Lista("SELECT id FROM chk_empleados_reloj WHERE reloj_origen_id=" & reloj)(0)))
        Assert.Equal("0", String.Join(",", Lista("SELECT COUNT(*) FROM chk_checadas WHERE empleado_id=" & emp)))
    End Sub

    <Fact>
    Public Sub Jornadas_LaSalidaDelTurnoNocturnoNoVuelveLaboradoElDescansoSiguiente()
        Usar()
        Dim emp = Empleado("Rosa", "Luna", "41", #2024-01-01#)
        Dim turno = CInt(Lista("INSERT INTO rh_turnos (clave, nombre, activo) VALUES ('NOC', 'Nocturno', TRUE) RETURNING id")(0))
        ' Monday 22:00 to 06:00 of Tuesday, and Tuesday is the rest day.
        Lista($"INSERT INTO rh_turno_detalle (turno_id, dia_semana, hora_entrada, hora_salida, cruza_medianoche) VALUES ({turno}, 1, '22:00', '06:00', TRUE) RETURNING id")
        Lista($"INSERT INTO rh_turno_detalle (turno_id, dia_semana, es_descanso) VALUES ({turno}, 2, TRUE) RETURNING id")
        RhTurnosPos.AsignarTurno(emp, turno, #2024-06-03#)
        Lista($"INSERT INTO chk_checadas (empleado_id, fecha_hora) VALUES ({emp}, '2024-06-03 21:58'), ({emp}, '2024-06-04 06:02') RETURNING id")
        RhJornadasPos.Procesar(0, #2024-06-03#, #2024-06-04#)
        ' The exit punch belongs to Monday's shift; Tuesday stays a rest day not worked.
        Assert.Equal("OK,DESCANSO", String.Join(",", Lista($"SELECT estado FROM rh_jornadas WHERE empleado_id={emp} ORDER BY fecha")))
    End Sub

    <Fact>
    Public Sub Embarque_ConCartaPorteExigeUnidadOperadorYUbicacionesCompletas()
        Usar()
        Dim veh = CInt(Lista("INSERT INTO log_vehiculos (placa, aplica_carta_porte, activo, sucursal_id) VALUES ('ABC123', TRUE, TRUE, 1) RETURNING id")(0))
        Dim cho = CInt(Lista("INSERT INTO log_choferes (codigo, nombre, activo) VALUES ('CH1', 'Pedro', TRUE) RETURNING id")(0))
        Dim docs As New List(Of Long) From {900001}
        ' A unit that travels under Carta Porte cannot leave with its data, its driver or its places incomplete.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() LogisticaPos.RegistrarEmbarque(1, veh, cho, #2024-06-03#, docs, "", 1))
        Assert.Contains("Vehiculo: configuracion vehicular", ex.Message)
        Assert.Contains("Operador: RFC valido", ex.Message)
        Assert.Contains("Ubicaciones: falta al menos un Origen", ex.Message)
        Lista($"UPDATE log_vehiculos SET config_vehicular_clave='C2', permiso_sct_tipo='TPAF01', permiso_sct_numero='123', aseguradora='X', numero_poliza='P1', anio=2020, peso_bruto_vehicular=3.5 WHERE id={veh} RETURNING id")
        Lista($"UPDATE log_choferes SET rfc='PEPJ800101AB1', licencia_numero='L1', tipo_figura_clave='01' WHERE id={cho} RETURNING id")
        Dim ubic As New List(Of LogisticaPos.UbicacionEmbarqueDTO) From {
            New LogisticaPos.UbicacionEmbarqueDTO With {.TipoUbicacion = "ORIGEN", .Rfc = "AAA010101AAA", .CodigoPostal = "64000"},
            New LogisticaPos.UbicacionEmbarqueDTO With {.TipoUbicacion = "DESTINO", .Orden = 1, .Rfc = "BBB010101BBB", .CodigoPostal = "66000"}}
        Dim emb = LogisticaPos.RegistrarEmbarque(1, veh, cho, #2024-06-03#, docs, "", 1, ubic)
        ' The Carta Porte tab then shows every concept ready.
        Dim estado = LogisticaPos.ObtenerEstadoCartaPorteEmbarque(emb)
        Assert.Equal("Unidad,Operador,Ubicaciones,Mercancia", String.Join(",", estado.Rows.Cast(Of Data.DataRow)().Select(Function(r) r("concepto"))))
        Assert.All(estado.Rows.Cast(Of Data.DataRow)(), Sub(r) Assert.Equal("OK", r("estado").ToString()))
    End Sub

    <Fact>
    Public Sub Adms_MarcasEmpujadasEntranUnaVezAlIntegrarlas()
        Usar()
        ' The clock pushes its punches (the same one twice); only one is kept.
        Assert.Equal(1, AdmsReceptorPos.RecibirAsistencia("ADMS77", "127.0.0.1", "31" & vbTab & "2024-06-04 08:02:00" & vbTab & "0" & vbTab & "1" & vbLf &
                                                                              "31" & vbTab & "2024-06-04 08:02:00" & vbTab & "0" & vbTab & "1" & vbLf))
        ' Linked to a clock of the catalogue, its punches reach chk_checadas once.
        Dim reloj = ChecadoresPos.GuardarReloj(New RelojDTO With {.Nombre = "Puerta ADMS", .UsaAdms = True})
        Dim dispositivo = CInt(Lista("SELECT id FROM chk_adms_dispositivos WHERE sn='ADMS77'")(0))
        ChecadoresPos.VincularDispositivoAdms(dispositivo, reloj)
        Assert.Equal(1, ChecadoresPos.IntegrarChecadasAdms(#2024-06-04#, #2024-06-04#))
        Assert.Equal(0, ChecadoresPos.IntegrarChecadasAdms(#2024-06-04#, #2024-06-04#))
        Assert.Equal("31 ADMS", String.Join(",", Lista($"SELECT numero_checada || ' ' || origen_registro FROM chk_checadas WHERE reloj_id={reloj}")))
    End Sub

    <Fact>
    Public Sub Flete_SeCobraUnaVezConUnDocumentoDeVentaLigadoAlEmbarque()
        Usar()
        Lista("INSERT INTO tes_empresas (id, codigo, nombre) VALUES (9,'E9','Fletes') RETURNING id")
        Lista("INSERT INTO sis_sucursales (id, nombre, codigo, empresa_id) VALUES (9,'Patio','S9',9) RETURNING id")
        Lista("INSERT INTO sis_monedas (codigo, nombre, tipo_cambio, activo, es_base) VALUES ('MXN','Peso',1,TRUE,TRUE) RETURNING id")
        Lista("INSERT INTO cat_almacenes (sucursal_id, codigo, nombre, activo) VALUES (9,'A9','Patio',TRUE) RETURNING id")
        Lista("INSERT INTO ven_tipos_documento (codigo, nombre, genero, naturaleza, afecta_cxc_cxp, activo) VALUES ('VS0101','Remision a credito','VENTA','CARGO',TRUE,TRUE) RETURNING id")
        Dim cliente = CInt(Lista("INSERT INTO cat_clientes (codigo, nombre, empresa_id, activo) VALUES ('C9','Cliente del flete',9,TRUE) RETURNING id")(0))
        Dim servicio = CInt(Lista("INSERT INTO cat_articulos (codigo, descripcion, tipo_producto, activo, empresa_id) VALUES ('FLETE9','Servicio de flete','SERVICIO',TRUE,9) RETURNING id")(0))
        Dim emb = CInt(Lista("INSERT INTO log_embarques (sucursal_id, estatus, fecha) VALUES (9,'PENDIENTE',now()) RETURNING id")(0))
        ' The freight is charged to the customer's account with one line of the service item.
        Assert.Equal("VS0101", LogisticaPos.ObtenerTiposDocumentoParaFlete().Rows(0)("id").ToString())
        Dim doc = LogisticaPos.FacturarFleteEmbarque(emb, "VS0101", cliente, servicio, 1500D, "", 1)
        Assert.Equal($"{doc} 1500", String.Join(",", Lista($"SELECT documento_venta_id || ' ' || importe_flete::int FROM log_embarques WHERE id={emb}")))
        Assert.Equal($"{cliente} 1500 1", String.Join(",", Lista($"SELECT cliente_id || ' ' || total::int || ' ' || (SELECT COUNT(*) FROM ven_documentos_detalle WHERE documento_id=d.id) FROM ven_documentos d WHERE id={doc}")))
        ' A shipment already charged is not charged again.
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() LogisticaPos.FacturarFleteEmbarque(emb, "VS0101", cliente, servicio, 1500D, "", 1))
        Assert.Contains("ya tiene el flete cobrado", ex.Message)
    End Sub

    ' Points the library at the test database, as the server configures it, with an administrator session.
    Private Sub Usar()
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        Conexion.ConfigurarComoServidor()
        ' The saved connection file is read once per process; read it first so these values stay.
        Conexion.CargarConfiguracionConexion()
        Conexion.Server = pg.Host : Conexion.Puerto = CStr(pg.Port) : Conexion.Usuario = pg.Username
        Conexion.Password = pg.Password : Conexion.BaseDatos = Base : Conexion.EsquemaEmpresa = "emp01"
        Sesion.EsAdministradorPerfil = True
    End Sub

    Private Shared Function Empleado(nombre As String, apellido As String, numero As String, ingreso As Date, Optional sucursal As Integer = 1) As Integer
        Return CInt(Lista($"INSERT INTO nom_empleados (nombre, apellido, numero_empleado, activo, fecha_ingreso, sucursal_id) " &
                          $"VALUES ('{nombre}', '{apellido}', '{numero}', TRUE, '{ingreso:yyyy-MM-dd}', {sucursal}) RETURNING id")(0))
    End Function

    Private Shared Function Lista(sql As String) As List(Of String)
        Dim l As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand(sql, cn), rd = cm.ExecuteReader()
                While rd.Read()
                    l.Add(Convert.ToString(rd.GetValue(0), Globalization.CultureInfo.InvariantCulture))
                End While
            End Using
        End Using
        Return l
    End Function
End Class

' A database of this test run alone, built from the shipped schema and dropped at the end.
Public Class BaseNominaPrueba
    Implements IDisposable
    Public ReadOnly Nombre As String = "teltarel_test_nomina_" & Environment.ProcessId

    Public Sub New()
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        Ejecutar(pg.ConnectionString, $"DROP DATABASE IF EXISTS {Nombre} WITH (FORCE); CREATE DATABASE {Nombre}")
        Dim d = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(Fuente()), "..", ".."))
        pg.Database = Nombre
        Ejecutar(pg.ConnectionString, "CREATE EXTENSION citext; CREATE EXTENSION unaccent; CREATE EXTENSION pg_trgm; CREATE SCHEMA emp01; CREATE SCHEMA global; " &
                                      "SET search_path=emp01,global,public; " & IO.File.ReadAllText(IO.Path.Combine(d, "database", "pg", "esquema_postgres.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        NpgsqlConnection.ClearAllPools()
        Ejecutar(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"), $"DROP DATABASE IF EXISTS {Nombre} WITH (FORCE)")
    End Sub

    Private Shared Sub Ejecutar(cadena As String, sql As String)
        Using cn As New NpgsqlConnection(cadena)
            cn.Open()
            Using cm As New NpgsqlCommand(sql, cn) : cm.ExecuteNonQuery() : End Using
        End Using
    End Sub

    Private Shared Function Fuente(<Runtime.CompilerServices.CallerFilePath> Optional archivo As String = "") As String
        Return archivo
    End Function
End Class

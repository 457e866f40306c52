Imports Xunit
Imports Npgsql
Imports TELTAREL

' Conexion is one shared setting for the whole library, so classes that point it at their own
' database must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Payroll, HR and clocks: the rules the prenomina, the vacations by law and the clock reading rest on.
' The database tests need TELTAREL_TEST_PG (PostgreSQL).
Public Class NominaRhTests
    Private Const Base As String = "teltarel_test_nomina"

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

    Private Shared ReadOnly Preparado As Boolean = Preparar()

    Private Shared Function Preparar() As Boolean
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        Using cn As New NpgsqlConnection(pg.ConnectionString)
            cn.Open()
            Using cm As New NpgsqlCommand($"DROP DATABASE IF EXISTS {Base} WITH (FORCE); CREATE DATABASE {Base}", cn) : cm.ExecuteNonQuery() : End Using
        End Using
        Dim d = IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(Fuente()), "..", ".."))
        pg.Database = Base
        Using cn As New NpgsqlConnection(pg.ConnectionString)
            cn.Open()
            Using cm As New NpgsqlCommand("CREATE EXTENSION citext; CREATE EXTENSION unaccent; CREATE EXTENSION pg_trgm; CREATE SCHEMA emp01; CREATE SCHEMA global; " &
                                          "SET search_path=emp01,global,public; " & IO.File.ReadAllText(IO.Path.Combine(d, "database", "pg", "esquema_postgres.sql")), cn)
                cm.ExecuteNonQuery()
            End Using
        End Using
        Return True
    End Function

    Private Shared Function Fuente(<Runtime.CompilerServices.CallerFilePath> Optional archivo As String = "") As String
        Return archivo
    End Function

    ' Points the library at the test database, as the server configures it, with an administrator session.
    Private Shared Sub Usar()
        Assert.True(Preparado)
        Dim pg As New NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("TELTAREL_TEST_PG"))
        Conexion.ConfigurarComoServidor()
        Conexion.Server = pg.Host : Conexion.Puerto = CStr(pg.Port) : Conexion.Usuario = pg.Username
        Conexion.Password = pg.Password : Conexion.BaseDatos = Base : Conexion.EsquemaEmpresa = "emp01"
        Sesion.EsAdministradorPerfil = True
    End Sub

    Private Shared Function Empleado(nombre As String, apellido As String, numero As String, ingreso As Date) As Integer
        Return CInt(Lista($"INSERT INTO nom_empleados (nombre, apellido, numero_empleado, activo, fecha_ingreso, sucursal_id) " &
                          $"VALUES ('{nombre}', '{apellido}', '{numero}', TRUE, '{ingreso:yyyy-MM-dd}', 1) RETURNING id")(0))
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

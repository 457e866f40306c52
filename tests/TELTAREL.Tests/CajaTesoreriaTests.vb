Imports System.IO
Imports System.Runtime.CompilerServices
Imports Npgsql
Imports Xunit
Imports TELTAREL

''' <summary>Reglas del dinero: el corte de caja y la tesoreria.</summary>
Public Class CajaTesoreriaTests

    <Fact>
    Public Sub Corte_ElFaltanteLlevaPagareDesdeLoPermitido()
        Assert.False(CorteTicketConfigPos.LlevaPagare(49.99D, 50D))
        Assert.True(CorteTicketConfigPos.LlevaPagare(50D, 50D))
        ' Sin faltante nunca hay pagare; con lo permitido apagado (0) cualquier faltante lo lleva.
        Assert.False(CorteTicketConfigPos.LlevaPagare(0D, 0D))
        Assert.False(CorteTicketConfigPos.LlevaPagare(-10D, 0D))
        Assert.True(CorteTicketConfigPos.LlevaPagare(0.01D, 0D))
    End Sub

    <Fact>
    Public Sub Corte_LoPermitidoYLasSeccionesSalenDeLaSucursalYLaEmpresaDelTurno()
        Using cn = BaseDePrueba.Abrir()
            Dim empresa = BaseDePrueba.Escalar(cn, "INSERT INTO tes_empresas (nombre, corte_secciones_ocultas) VALUES ('E', 'desglose; movimientos xyz') RETURNING id")
            Dim conPermitido = BaseDePrueba.Escalar(cn, "INSERT INTO sis_sucursales (nombre, empresa_id, faltante_permitido, faltante_permitido_activo) VALUES ('A', " & empresa & ", 80, true) RETURNING id")
            Dim apagado = BaseDePrueba.Escalar(cn, "INSERT INTO sis_sucursales (nombre, empresa_id, faltante_permitido, faltante_permitido_activo) VALUES ('B', " & empresa & ", 80, false) RETURNING id")
            Dim turnoA = BaseDePrueba.Escalar(cn, "INSERT INTO ven_caja_sesiones (sucursal_id) VALUES (" & conPermitido & ") RETURNING id")
            Dim turnoB = BaseDePrueba.Escalar(cn, "INSERT INTO ven_caja_sesiones (sucursal_id) VALUES (" & apagado & ") RETURNING id")

            Dim a = CorteTicketConfigPos.DeSesion(cn, turnoA)
            Assert.Equal(80D, a.Permitido)
            Assert.Equal(New String() {"DESGLOSE", "MOVIMIENTOS"}, a.Ocultas.OrderBy(Function(x) x).ToArray())
            Assert.Equal(0D, CorteTicketConfigPos.DeSesion(cn, turnoB).Permitido)
            ' Un turno que no existe toma lo de fabrica.
            Dim nada = CorteTicketConfigPos.DeSesion(cn, -1)
            Assert.Equal(CorteTicketConfigPos.FaltantePermitidoDeFabrica, nada.Permitido)
            Assert.Equal(New String() {"AUTORIZACIONES"}, nada.Ocultas.ToArray())
        End Using
    End Sub

End Class

''' <summary>Una base PostgreSQL propia de estas pruebas (TELTAREL_TEST_PG), creada una vez con el
''' esquema del programa, database/pg/esquema_postgres.sql.</summary>
Friend Module BaseDePrueba

    Private Const Nombre As String = "teltarel_pruebas_caja"
    Private ReadOnly candado As New Object()
    Private lista As Boolean

    Private Function Servidor() As String
        Dim v = Environment.GetEnvironmentVariable("TELTAREL_TEST_PG")
        Return If(String.IsNullOrWhiteSpace(v), "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres", v)
    End Function

    Private Function RaizDelRepositorio(<CallerFilePath> Optional archivo As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(archivo), "..", ".."))
    End Function

    Public Function Abrir() As NpgsqlConnection
        SyncLock candado
            If Not lista Then
                Using cn As New NpgsqlConnection(Servidor())
                    cn.Open()
                    Ejecutar(cn, "DROP DATABASE IF EXISTS " & Nombre & " WITH (FORCE)")
                    Ejecutar(cn, "CREATE DATABASE " & Nombre)
                End Using
                Using cn As New NpgsqlConnection(Cadena())
                    cn.Open()
                    Ejecutar(cn, "CREATE EXTENSION IF NOT EXISTS citext; CREATE EXTENSION IF NOT EXISTS unaccent")
                    Ejecutar(cn, File.ReadAllText(Path.Combine(RaizDelRepositorio(), "database", "pg", "esquema_postgres.sql")))
                End Using
                lista = True
            End If
        End SyncLock
        Dim c As New NpgsqlConnection(Cadena())
        c.Open()
        Return c
    End Function

    Private Function Cadena() As String
        Return New NpgsqlConnectionStringBuilder(Servidor()) With {.Database = Nombre}.ConnectionString
    End Function

    Public Sub Ejecutar(cn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Escalar(cn As NpgsqlConnection, sql As String) As Long
        Using cmd As New NpgsqlCommand(sql, cn)
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

End Module

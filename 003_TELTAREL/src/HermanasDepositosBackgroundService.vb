Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Cada minuto, en cada empresa activa de la instalacion, pasa a la bandeja los depositos que las
''' empresas hermanas registraron a su nombre y asienta los que entran solos
''' (HermanasDepositosPos.Revisar).
''' </summary>
Public Class HermanasDepositosBackgroundService
    Inherits BackgroundService

    Private Shared ReadOnly EsquemaValido As New System.Text.RegularExpressions.Regex("^[a-z_][a-z0-9_]{0,62}$")

    Private Shared Function Empresas() As List(Of String)
        Dim lista As New List(Of String)
        Using con = Conexion.ObtenerConexion()
            con.Open()
            ' PostgreSQL resolves every table of a statement before running it, so the list is read only
            ' once to_regclass has found the table.
            Dim hayTabla As Boolean
            Using cmdT As New Npgsql.NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", con)
                hayTabla = CBool(cmdT.ExecuteScalar())
            End Using
            Using cmd As New Npgsql.NpgsqlCommand(If(hayTabla, "SELECT string_agg(esquema, ',') FROM global.sis_instalacion_empresas WHERE activo", "SELECT ''"), con)
                For Each parte In If(Convert.ToString(cmd.ExecuteScalar()), "").Split(","c)
                    If EsquemaValido.IsMatch(parte.Trim()) Then lista.Add(parte.Trim())
                Next
            End Using
        End Using
        If lista.Count = 0 Then lista.Add("")
        Return lista
    End Function

    Protected Overrides Async Function ExecuteAsync(stoppingToken As Threading.CancellationToken) As Task
        Try
            Await Task.Delay(TimeSpan.FromSeconds(60), stoppingToken)
        Catch ex As TaskCanceledException
            Exit Function
        End Try
        Do While Not stoppingToken.IsCancellationRequested
            Try
                For Each esquema In Empresas()
                    Try
                        Sesion.EsquemaDeLaSesion = esquema
                        Using cn = Conexion.ObtenerConexion()
                            cn.Open()
                            HermanasDepositosPos.Revisar(cn)
                        End Using
                    Catch ex As Exception
                        Log.Warning(ex, "No se pudieron revisar los depositos de hermanas de {Esquema}", esquema)
                    Finally
                        Sesion.EsquemaDeLaSesion = ""
                    End Try
                Next
            Catch ex As Exception
                Log.Error(ex, "Error revisando los depositos de empresas hermanas")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromMinutes(1), stoppingToken)
            Catch ex As TaskCanceledException
            End Try
        Loop
    End Function
End Class
End Namespace

' Runs as a hosted background loop that recalculates reorder points without a user, but only
' between 18:00 and 06:00. After a 90-second start delay, it checks every 15 minutes. On each pass
' Empresas supplies the company schemas. Each schema is set on Sesion before PuntoReordenPos is
' asked whether to run, and it is cleared afterwards. A failure in one schema is logged, and the
' next schema still runs.
Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
Public Class ReordenAutoBackgroundService
    Inherits BackgroundService

    Private Const MinutosEntreRevisiones As Integer = 15

    Private Shared ReadOnly EsquemaValido As New System.Text.RegularExpressions.Regex("^[a-z_][a-z0-9_]{0,62}$")

    Public Shared Function EnVentanaDeMantenimiento(ahora As Date) As Boolean
        ' The window wraps midnight. For example, 05:59 is inside because hour 5 is less than 6,
        ' and 06:00 is outside.
        Return ahora.Hour >= 18 OrElse ahora.Hour < 6
    End Function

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
                    ' Only trimmed names matching the schema pattern are kept, so the blank piece
                    ' from an empty aggregate is dropped.
                    If EsquemaValido.IsMatch(parte.Trim()) Then lista.Add(parte.Trim())
                Next
            End Using
        End Using
        ' With no valid schema, the list holds one empty name, so the loop still makes one pass.
        If lista.Count = 0 Then lista.Add("")
        Return lista
    End Function

    Protected Overrides Async Function ExecuteAsync(stoppingToken As Threading.CancellationToken) As Task
        Try
            Await Task.Delay(TimeSpan.FromSeconds(90), stoppingToken)
        Catch ex As TaskCanceledException
            ' Cancellation during the start delay ends the service before any pass.
            Exit Function
        End Try

        Do While Not stoppingToken.IsCancellationRequested
            Try
                If EnVentanaDeMantenimiento(DateTime.Now) Then
                    For Each esquema In Empresas()
                        Try
                            Sesion.EsquemaDeLaSesion = esquema
                            If PuntoReordenPos.ObtenerConfiguracion().TocaCorrerSolo(DateTime.Now) Then
                                Dim res = PuntoReordenPos.RecalcularTodo()
                                Log.Information("Puntos de reorden recalculados solos en {Esquema}: {Con} con reorden, {Sin} sin existencia", esquema, res.ConReorden, res.SinExistencia)
                            End If
                        Catch ex As Exception
                            Log.Warning(ex, "No se pudo recalcular el punto de reorden de {Esquema}", esquema)
                        Finally
                            ' Clearing in Finally keeps a schema from leaking into the next
                            ' iteration, even after an exception.
                            Sesion.EsquemaDeLaSesion = ""
                        End Try
                    Next
                End If
            Catch ex As Exception
                Log.Error(ex, "Error en el recalculo automatico del punto de reorden")
            End Try
            Try
                ' Cancellation is swallowed here; the loop condition then ends the service.
                Await Task.Delay(TimeSpan.FromMinutes(MinutosEntreRevisiones), stoppingToken)
            Catch ex As TaskCanceledException
            End Try
        Loop
    End Function
End Class
End Namespace

' Reads one JSON request from standard input, connects to a ZKTeco time clock, runs the requested
' action and writes one JSON response to standard output. Main handles the input and output and
' turns any exception into a failed response. Ejecutar opens the connection, dispatches on the
' action name and fills the response. The same case-insensitive options are used both to read the
' request and to write the response.
Imports System.Text.Json

''' <summary>
''' Ejecutable del Relojero. Recibe UNA solicitud por stdin (JSON), usa el SDK del reloj ZKTeco
''' para traerse las checadas y responde por stdout (JSON). Lo invoca el agente.
''' </summary>
Public Class ProgramaRelojAgente

    Public Shared Function Main(ByVal args() As String) As Integer
        Dim opc As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Dim resp As New RespuestaRelojDTO
        Try
            ' Reads all of standard input at once, so the caller must close its end of the pipe
            ' before a request is parsed.
            Dim stdinTxt = New IO.StreamReader(Console.OpenStandardInput(), New System.Text.UTF8Encoding(False)).ReadToEnd
            Dim sol = JsonSerializer.Deserialize(Of SolicitudRelojDTO)(stdinTxt, opc)
            If sol Is Nothing Then Throw New InvalidOperationException("Solicitud vacia.")
            resp = Ejecutar(sol)
        Catch ex As Exception
            resp.Ok = False
            resp.Error = ex.Message
        End Try
        ' The false argument keeps a byte-order mark out of the output, so the JSON begins
        ' directly with its first character.
        Dim utf8 As New System.Text.UTF8Encoding(False)
        Dim json = JsonSerializer.Serialize(resp, opc)
        ' Raw bytes go straight to the standard output stream, which keeps the encoding
        ' independent of Console.Out settings.
        Dim so = Console.OpenStandardOutput()
        Dim bytes = utf8.GetBytes(json)
        so.Write(bytes, 0, bytes.Length)
        so.Flush()
        ' The exit code is 0 even on failure, so callers must read Ok and Error from the JSON.
        Return 0
    End Function

    Private Shared Function Ejecutar(ByVal s As SolicitudRelojDTO) As RespuestaRelojDTO
        Dim r As New RespuestaRelojDTO
        ' Using disposes the device on every exit, including the early returns after a failed
        ' connection.
        Using dev As New RelojZKTeco
            Dim conecto As Boolean
            Try
                conecto = dev.Conectar(s.Ip, s.Puerto)
            Catch ex As Exception
                r.Ok = False : r.Conecto = False : r.Error = ex.Message : Return r
            End Try
            r.Conecto = conecto
            If Not conecto Then
                r.Ok = False
                r.Error = "El reloj no contesta en " & s.Ip & ":" & CStr(s.Puerto) & " (apagado, otra red o puerto cerrado)."
                Return r
            End If

            Try
                ' A null action becomes an empty string, and both trimming and lowercasing apply,
                ' so " Hora " matches "hora". An empty action reaches Case Else.
                Select Case If(s.Accion, "").Trim().ToLowerInvariant()
                    Case "sincronizar"
                        r.Empleados = dev.LeerEmpleados(s.MachineNumber)
                        r.Checadas = dev.LeerChecadas(s.RelojId, s.MachineNumber, s.Corte)
                        r.Diagnostico = dev.Diagnostico
                        If s.NumerosSinFoto IsNot Nothing AndAlso s.NumerosSinFoto.Count > 0 Then
                            ' Photo errors are caught here, so a sync that already read employees
                            ' and punches still ends with Ok set to True.
                            Try
                                r.Fotos = dev.LeerFotos(s.MachineNumber, s.NumerosSinFoto)
                                r.DiagnosticoFotos = dev.DiagnosticoFotos
                            Catch ex As Exception
                                r.DiagnosticoFotos = "No se pudieron bajar las fotos: " & ex.Message
                            End Try
                        End If
                        r.HoraReloj = dev.LeerHora(s.MachineNumber)
                    Case "padron"
                        r.Empleados = dev.LeerEmpleados(s.MachineNumber)
                    Case "hora"
                        r.HoraReloj = dev.LeerHora(s.MachineNumber)
                        ' Only this action treats a missing clock time as an error. In
                        ' "sincronizar", HoraReloj may stay empty.
                        If Not r.HoraReloj.HasValue Then Throw New InvalidOperationException("El reloj contesto pero no entrego su hora (codigo del SDK " & CStr(dev.CodigoError()) & ").")
                    Case "serial"
                        r.Serial = dev.LeerSerial(s.MachineNumber)
                    Case "ajustar-hora"
                        r.HoraAjustada = dev.SincronizarHora(s.MachineNumber)
                        r.HoraReloj = dev.LeerHora(s.MachineNumber)
                    Case Else
                        Throw New InvalidOperationException("Accion desconocida: " & s.Accion)
                End Select
                r.Ok = True
            Catch ex As Exception
                r.Ok = False : r.Error = ex.Message
            End Try
        End Using
        Return r
    End Function

End Class

' Runs a separate helper program that talks to network fingerprint clocks through the ZKTeco SDK,
' so the server itself never loads the SDK. Each public operation looks up the clock, builds a
' request and passes it to Ejecutar. Ejecutar starts the helper (directly on Windows, through mono
' elsewhere), writes the request as JSON to its standard input and parses the JSON reply from its
' standard output. A module-wide semaphore lets only one helper run at a time, and each run waits
' at most ten minutes. After a sync, the roster, punches and photos go to PostgreSQL, and photos
' are stored only for active employees who still have none.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports Npgsql

''' <summary>
''' Punto de integración: llama al ayudante (TELTAREL.RelojAgente.exe) para hablar
''' con los checadores de huella por la red usando el SDK de ZKTeco; el servidor
''' no carga el SDK.
'''
''' Reglas: de uno en uno, con límite de minutos, y las fotos leídas se guardan
''' solo a empleados que aún no tienen foto.
''' </summary>
Public Module RelojAgentePos
    ''' <summary>
    ''' Ejecutar turns this into 10 × 60000 = 600000 ms for WaitForExit.
    ''' </summary>
    Private Const MinutosMaximos As Integer = 10
    ' Un solo ayudante trabajando a la vez.
    Private ReadOnly _fila As New SemaphoreSlim(1, 1)

    ''' <summary>
    ''' The helper is expected in a RelojAgente folder under the server's base directory, and that
    ''' folder is also its working directory.
    ''' </summary>
    Public Function RutaAgente() As String
        Return System.IO.Path.Combine(AppContext.BaseDirectory, "RelojAgente", "TELTAREL.RelojAgente.exe")
    End Function

    ''' <summary>mono en el PATH, o "" si no esta: fuera de Windows el ayudante corre con el.</summary>
    Private Function RutaMono() As String
        ' A null PATH is treated as empty, giving one empty entry that the check below skips.
        For Each carpeta In If(Environment.GetEnvironmentVariable("PATH"), "").Split(System.IO.Path.PathSeparator)
            Dim ruta = System.IO.Path.Combine(carpeta, "mono")
            ' Skipping empty entries matters: Combine("", "mono") yields the bare relative name
            ' "mono", which File.Exists would resolve against the current directory.
            If carpeta <> "" AndAlso File.Exists(ruta) Then Return ruta
        Next
        Return ""
    End Function

    Public Function Estado() As EstadoAgenteRelojDTO
        ' The platform is checked before the helper file, so a non-Windows server without mono
        ' gets the ADMS explanation even if the helper is installed.
        If Not Net48Compat.IsWindows() AndAlso RutaMono() = "" Then
            Return New EstadoAgenteRelojDTO With {
                .Disponible = False,
                .Mensaje = "Este servidor no es Windows: el SDK de ZKTeco solo existe para Windows. Los relojes se leen por ADMS (el reloj empuja sus marcas al servidor)."}
        End If
        If Not File.Exists(RutaAgente()) Then
            Return New EstadoAgenteRelojDTO With {
                .Disponible = False,
                .Mensaje = "Falta el ayudante de relojes (RelojAgente\TELTAREL.RelojAgente.exe) junto al servidor. Actualiza el servidor desde el portal."}
        End If
        Return New EstadoAgenteRelojDTO With {
            .Disponible = True,
            .Mensaje = "Listo: el servidor lee los relojes con el SDK de ZKTeco."}
    End Function

    '------------------------------------------------------------------
    ' Lanza el ayudante, le entrega la solicitud y espera su respuesta.
    '------------------------------------------------------------------
    Private Function Ejecutar(solicitud As SolicitudRelojDTO) As RespuestaRelojDTO
        ' Availability is re-checked on every call, so an unavailable setup returns Ok = False
        ' with Estado's message and never touches the semaphore.
        Dim est = Estado()
        If Not est.Disponible Then
            Return New RespuestaRelojDTO With {.Ok = False, .Error = est.Mensaje}
        End If
        ' Case-insensitive names let the helper's JSON casing differ from these DTOs; the same
        ' options serialize the request.
        Dim json As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        ' Wait sits outside the Try and Release in Finally, so the semaphore is released on every
        ' exit path after a successful Wait.
        _fila.Wait()
        Try
            ' Fuera de Windows el ayudante (.NET Framework) corre con mono.
            Dim enWindows = Net48Compat.IsWindows()
            ' On Windows the helper runs directly with no arguments; elsewhere mono is the program
            ' and the quoted helper path is its argument, so a path with spaces stays one
            ' argument.
            Using proc = Process.Start(New ProcessStartInfo(If(enWindows, RutaAgente(), RutaMono()),
                                                            If(enWindows, "", """" & RutaAgente() & """")) With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .RedirectStandardInput = True,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .StandardOutputEncoding = New UTF8Encoding(False),
                .StandardErrorEncoding = New UTF8Encoding(False),
                .WorkingDirectory = System.IO.Path.GetDirectoryName(RutaAgente())})
                ' Both output streams start draining in the background before input is written, so
                ' the helper cannot stall on a full pipe while the server is still writing or
                ' waiting.
                Dim salidaTask = proc.StandardOutput.ReadToEndAsync()
                Dim erroresTask = proc.StandardError.ReadToEndAsync()
                Dim pedido = JsonSerializer.Serialize(solicitud, json)
                ' The request is written as UTF-8 without a BOM, and closing the input marks its
                ' end so the helper can stop reading.
                Dim bytesPedido = New UTF8Encoding(False).GetBytes(pedido)
                proc.StandardInput.BaseStream.Write(bytesPedido, 0, bytesPedido.Length)
                proc.StandardInput.Close()
                ' On timeout the process tree is killed, with any error ignored, and the reply
                ' carries Conecto = True together with the timeout message.
                If Not proc.WaitForExit(MinutosMaximos * 60000) Then
                    Try
                        Net48Compat.KillTree(proc)
                    Catch
                    End Try
                    Return New RespuestaRelojDTO With {
                        .Ok = False, .Conecto = True,
                        .Error = $"El reloj no termino de responder en {MinutosMaximos} minutos; se cancelo la lectura."}
                End If
                ' The process has already exited, so Result only waits for the remaining output to
                ' be collected.
                Dim salida = salidaTask.Result
                ' Empty output counts as no reply; the message carries the exit code and whatever
                ' the helper wrote to standard error.
                If String.IsNullOrWhiteSpace(salida) Then
                    Return New RespuestaRelojDTO With {
                        .Ok = False,
                        .Error = $"El ayudante de relojes no contesto (codigo {proc.ExitCode}). {erroresTask.Result}"}
                End If
                Return JsonSerializer.Deserialize(Of RespuestaRelojDTO)(salida, json)
            End Using
        Catch ex As Exception
            ' Any exception while starting, writing or parsing becomes an Ok = False reply instead
            ' of propagating.
            Return New RespuestaRelojDTO With {.Ok = False, .Error = "No se pudo lanzar el ayudante de relojes: " & ex.Message}
        Finally
            _fila.Release()
        End Try
    End Function

    ''' <summary>
    ''' Localiza un reloj de lectura válido y ligado por red. Los que trabajan
    ''' por ADMS no salen por aquí: empujan sus marcas solos.
    ''' </summary>
    Private Function BuscarReloj(relojId As Integer) As RelojDTO
        ' Only clocks listed by ObtenerRelojesParaLectura can be found; anything else gets one
        ' message covering missing, inactive or mobile.
        Dim reloj = ChecadoresPos.ObtenerRelojesParaLectura().
                                  FirstOrDefault(Function(r) r.Id = relojId)
        If reloj Is Nothing Then Throw New InvalidOperationException("Ese reloj no existe, esta inactivo o es movil.")
        ' Checks run in order: existence, then ADMS, then IP, so an ADMS clock without an IP gets
        ' the ADMS message.
        If reloj.UsaAdms Then Throw New InvalidOperationException($"El reloj '{reloj.Nombre}' trabaja por ADMS: el aparato empuja sus marcas al servidor, no se lee con el SDK.")
        If String.IsNullOrWhiteSpace(reloj.Ip) Then Throw New InvalidOperationException($"El reloj '{reloj.Nombre}' no tiene direccion IP.")
        Return reloj
    End Function

    ''' <summary>
    ''' Lee las checadas de un reloj desde la fecha indicada (o desde su fecha
    ''' de corte) y, en el mismo viaje, su padrón de empleados y las fotos de
    ''' quienes aún están sin foto. Aunque el guardado falle, lo ya leído se reporta.
    ''' </summary>
    Public Function SincronizarReloj(relojId As Integer,
                                     Optional desde As Date? = Nothing) As ResultadoSincronizacionRelojDTO
        ' The result is created first, so every exit returns it with RelojId set; a lookup failure
        ' returns it with only Mensaje filled and Ok False.
        Dim r As New ResultadoSincronizacionRelojDTO With {.RelojId = relojId}
        Dim reloj As RelojDTO
        Try
            reloj = BuscarReloj(relojId)
        Catch ex As Exception
            r.Mensaje = ex.Message
            Return r
        End Try
        r.Reloj = reloj.Nombre

        ' Numbers without a photo are queried before the trip so the helper fetches those photos
        ' in the same run; with no desde, the cut date comes from FechaCorteReloj.
        Dim sinFoto = NumerosSinFoto(relojId)
        Dim pedido As New SolicitudRelojDTO With {
            .Accion = "sincronizar", .RelojId = relojId,
            .Ip = reloj.Ip, .Puerto = reloj.Puerto, .MachineNumber = reloj.MachineNumber,
            .Corte = If(desde.HasValue, desde.Value, ChecadoresPos.FechaCorteReloj(relojId)),
            .NumerosSinFoto = sinFoto}
        ' FotosPedidas, the diagnostics and the clock time are filled before Ok is checked, so
        ' they are reported even when the helper fails.
        r.FotosPedidas = sinFoto.Count
        Dim resp = Ejecutar(pedido)
        r.Conecto = resp.Conecto
        r.Diagnostico = resp.Diagnostico
        r.DiagnosticoFotos = resp.DiagnosticoFotos
        r.HoraReloj = resp.HoraReloj
        If Not resp.Ok Then
            r.Mensaje = resp.Error
            Return r
        End If
        ' Saving runs roster, then punches, then photos; an exception at any step jumps to the
        ' catch, which keeps counts already assigned but sets Ok False. For example, if
        ' GuardarFotos throws, Leidas and Insertados stay in the result.
        Try
            r.Padron = ChecadoresPos.SincronizarPadronReloj(relojId, resp.Empleados)
            r.Leidas = resp.Checadas.Count
            Dim resumen = ChecadoresPos.GuardarLecturas(resp.Checadas)
            r.Insertados = resumen.Insertados
            r.Duplicados = resumen.Duplicados
            r.Errores = resumen.Errores
            r.Detalle = resumen.Detalle
            r.FotosGuardadas = GuardarFotos(relojId, resp.Fotos)
            r.Ok = True
            r.Mensaje = $"Marcas nuevas: {r.Insertados}, ya estaban: {r.Duplicados}, con error: {r.Errores}. " &
                        $"Padron: {r.Padron}. Fotos guardadas: {r.FotosGuardadas} de {r.FotosPedidas} pedidas."
        Catch ex As Exception
            r.Ok = False
            r.Mensaje = "Se leyo el reloj pero no se pudo guardar: " & ex.Message
        End Try
        Return r
    End Function

    Public Function SincronizarTodos() As ResultadoSincronizacionDTO
        Dim salida As New ResultadoSincronizacionDTO
        ' ADMS clocks and clocks without an IP are filtered out with the same tests BuscarReloj
        ' uses, so they are skipped instead of reported as errors; the rest sync one after
        ' another.
        For Each reloj In ChecadoresPos.ObtenerRelojesParaLectura().
                                        Where(Function(x) Not x.UsaAdms AndAlso
                                              Not String.IsNullOrWhiteSpace(x.Ip))
            salida.Relojes.Add(SincronizarReloj(reloj.Id))
        Next
        Return salida
    End Function

    ''' <summary>Lee el serial de un reloj por su IP y puerto.</summary>
    Public Function LeerSerial(ip As String, puerto As Integer, machineNumber As Integer) As String
        Dim resp = Ejecutar(New SolicitudRelojDTO With {
            .Accion = "serial", .Ip = ip, .Puerto = puerto, .MachineNumber = machineNumber})
        ' A failure and a missing serial both return "", so the string alone does not tell them
        ' apart.
        Return If(resp.Ok, If(resp.Serial, ""), "")
    End Function

    Public Function LeerHoraReloj(relojId As Integer) As HoraRelojDTO
        ' Unlike SincronizarReloj, a lookup failure here is thrown to the caller, not turned into
        ' a message.
        Dim reloj = BuscarReloj(relojId)
        Dim resp = Ejecutar(New SolicitudRelojDTO With {
            .Accion = "hora", .RelojId = relojId,
            .Ip = reloj.Ip, .Puerto = reloj.Puerto, .MachineNumber = reloj.MachineNumber})
        ' HoraServidor is taken after the helper returns; Mensaje is empty on success and holds
        ' the helper's error otherwise.
        Return New HoraRelojDTO With {.Reloj = reloj.Nombre, .HoraReloj = resp.HoraReloj,
                                      .HoraServidor = DateTime.Now,
                                      .Mensaje = If(resp.Ok, "", resp.Error)}
    End Function

    Public Function AjustarHoraReloj(relojId As Integer) As HoraRelojDTO
        Dim reloj = BuscarReloj(relojId)
        Dim resp = Ejecutar(New SolicitudRelojDTO With {
            .Accion = "ajustar-hora", .RelojId = relojId,
            .Ip = reloj.Ip, .Puerto = reloj.Puerto, .MachineNumber = reloj.MachineNumber})
        ' Ajustada needs both Ok and HoraAjustada; the message separates an adjusted clock, a
        ' clock that refused, and a helper failure.
        Return New HoraRelojDTO With {.Reloj = reloj.Nombre, .HoraReloj = resp.HoraReloj,
                                      .HoraServidor = DateTime.Now,
                                      .Ajustada = resp.Ok AndAlso resp.HoraAjustada,
                                      .Mensaje = If(resp.Ok,
                                                    If(resp.HoraAjustada, "Hora ajustada.", "El reloj no acepto el cambio de hora."),
                                                    resp.Error)}
    End Function

    ''' <summary>
    ''' Números del reloj que pertenecen a empleados activos y SIN foto; el
    ''' ayudante trae la foto de esos números.
    ''' </summary>
    Private Function NumerosSinFoto(relojId As Integer) As List(Of String)
        Dim nums As New List(Of String)
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' DISTINCT collapses a clock number linked to several employees into one entry, and
            ' the sort gives a stable request order; a null and an empty foto both count as no
            ' photo.
            Using cmd As New NpgsqlCommand(
                "SELECT DISTINCT er.numero_checada FROM chk_empleados_reloj er " &
                "JOIN nom_empleados e ON e.id = er.empleado_id " &
                "WHERE er.reloj_origen_id=@r AND e.activo AND (e.foto IS NULL OR length(e.foto) = 0) " &
                "ORDER BY er.numero_checada", conn)
                cmd.Parameters.AddWithValue("@r", relojId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' numero_checada is read as a 32-bit integer and sent as text;
                        ' GuardarFotos parses it back.
                        nums.Add(dr.GetInt32(0).ToString())
                    End While
                End Using
            End Using
        End Using
        Return nums
    End Function

    ''' <summary>Guarda las fotos que trajo el viaje SOLO a quienes siguen sin foto.</summary>
    Private Function GuardarFotos(relojId As Integer, fotos As List(Of FotoRelojDTO)) As Integer
        ' Nothing and an empty list both give 0 without opening a connection.
        If fotos Is Nothing OrElse fotos.Count = 0 Then Return 0
        Dim guardadas = 0
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            For Each f In fotos
                Dim num As Integer
                ' Photos with no data or with a number that is not an integer are skipped.
                If f.Datos Is Nothing OrElse f.Datos.Length = 0 OrElse Not Integer.TryParse(f.NumeroChecada, num) Then Continue For
                ' The no-photo condition is repeated in the UPDATE, so a photo set since
                ' NumerosSinFoto ran, or by an earlier photo in this loop, is never overwritten.
                Using cmd As New NpgsqlCommand(
                    "UPDATE nom_empleados e SET foto=@f FROM chk_empleados_reloj er " &
                    "WHERE er.empleado_id = e.id AND er.numero_checada=@n AND er.reloj_origen_id=@r " &
                    "AND e.activo AND (e.foto IS NULL OR length(e.foto) = 0)", conn)
                    cmd.Parameters.AddWithValue("@f", f.Datos)
                    cmd.Parameters.AddWithValue("@n", num)
                    cmd.Parameters.AddWithValue("@r", relojId)
                    ' ExecuteNonQuery returns the rows updated, so the count is employees who got
                    ' a photo; a number linked to two employees without photos adds 2.
                    guardadas += cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return guardadas
    End Function
End Module

Imports System.IO
Imports System.Runtime.ExceptionServices
Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL

''' <summary>
''' Guard contra doble-submit para mutaciones (POST). El cliente manda un
''' encabezado X-TELTAREL-Intento con un identificador unico por intencion; el servidor
''' reserva la llave en sis_intentos_operacion antes de ejecutar el handler y, si la misma
''' intencion llega otra vez (p.ej. tras un corte de red en que el cliente no recibio
''' respuesta), devuelve la respuesta ya hecha en vez de ejecutar el handler dos veces.
''' La llave vive por intencion -no por peticion HTTP-; se conserva al exito y se libera
''' al fallo para permitir el reintento. Funciona para cualquier POST, no solo los de import.
''' </summary>
Public Class IntentoMiddleware
    Public Const Encabezado As String = "X-TELTAREL-Intento"
    Private Const MaxCuerpo As Integer = 5 * 1024 * 1024
    Private Shared ReadOnly Excluidas() As String = {
        "/api/sesion/", "/api/sync/", "/api/sistema/api-token", "/api/soporte/boleto",
        "/api/sistema/error-cliente", "/api/sat/descarga/", "/api/constancia-fiscal/leer",
        "/api/formatos/vista-previa", "/api/plantillas-ticket/simular",
        "/api/rh/minutas/pdf", "/api/exportar/excel", "/iclock/"}
    Private Shared _ultimaPoda As DateTime = DateTime.MinValue
    Private ReadOnly _siguiente As RequestDelegate

    Public Sub New(siguiente As RequestDelegate)
        _siguiente = siguiente
    End Sub

    Public Async Function InvokeAsync(context As HttpContext) As Task
        Dim intencion As String = context.Request.Headers(Encabezado).ToString().Trim()
        Dim ruta As String = If(context.Request.Path.Value, "")
        ' Requests without a key, non-POST methods, keys over 64 characters, no signed-in user (ID
        ' 0) and excluded path prefixes run without any reservation.
        If intencion = "" OrElse Not HttpMethods.IsPost(context.Request.Method) OrElse
           intencion.Length > 64 OrElse Sesion.UsuarioActualID = 0 OrElse
           Excluidas.Any(Function(e) ruta.StartsWith(e, StringComparison.OrdinalIgnoreCase)) Then
            Await _siguiente(context)
            Return
        End If

        ' The user ID prefix keeps equal keys from two users apart; user 7 with key "abc" becomes
        ' "7:abc".
        Dim llave As String = Sesion.UsuarioActualID & ":" & intencion
        If Not Await Reservar(llave, ruta) Then
            Await Repetir(context, llave, ruta)
            Return
        End If

        Dim salida As Stream = context.Response.Body
        Using buffer As New MemoryStream()
            ' The handler writes to memory so the exact bytes can be stored before anything
            ' reaches the client; the real stream is put back before copying or rethrowing.
            context.Response.Body = buffer
            Dim exito As Boolean = False
            Dim errorHandler As Exception = Nothing
            Try
                Await _siguiente(context)
                ' A status below 500 without the X-TELTAREL-Reintentable header counts as final, so
                ' 4xx responses are stored and replayed too.
                exito = context.Response.StatusCode < 500 AndAlso Not context.Response.Headers.ContainsKey("X-TELTAREL-Reintentable")
            Catch ex As Exception
                errorHandler = ex
            End Try
            context.Response.Body = salida
            ' Errors while storing or releasing are discarded so the handler's own result or
            ' exception still reaches the client. A failed release is tried once more; a failed
            ' store keeps the key, so a handler that already ran does not run again.
            Dim liberar As Boolean = True
            Try
                ' Bodies over 5 MB (5,242,880 bytes) are not stored; the key is released and a
                ' repeat runs the handler again.
                If exito AndAlso buffer.Length <= MaxCuerpo Then
                    liberar = False
                    Await Terminar(llave, context.Response.StatusCode, context.Response.ContentType, buffer.ToArray())
                Else
                    Await Soltar(llave)
                End If
                liberar = False
            Catch
            End Try
            If liberar Then
                Try
                    Await Soltar(llave)
                Catch
                End Try
            End If
            ' The handler's exception is rethrown with its original stack trace, and the buffered
            ' partial body is not sent.
            If errorHandler IsNot Nothing Then ExceptionDispatchInfo.Capture(errorHandler).Throw()
            ' Writing left the position at the end; without rewinding nothing would be copied.
            buffer.Position = 0
            Await buffer.CopyToAsync(salida)
        End Using
    End Function

    ' Reserva la llave. Si ya existe (la misma intencion se repite), nunca vuelve a
    ' "tomar" el trabajo y regresa False; la resolucion (repetido terminado, en curso o
    ' llave usada en otra ruta) la decide Repetir contra el estado real de la operacion y la ruta.
    ' Devuelve True solo al crear la reserva en este momento, momento en que el middleware
    ' envuelve la respuesta.
    Private Shared Async Function Reservar(llave As String, ruta As String) As Task(Of Boolean)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            Await cn.OpenAsync()
            ' Pruning runs at most once an hour per process and drops keys older than three days;
            ' after that a reused key runs the handler again.
            If (DateTime.Now - _ultimaPoda).TotalHours >= 1 Then
                _ultimaPoda = DateTime.Now
                Using del As New NpgsqlCommand("DELETE FROM sis_intentos_operacion WHERE creado_en < CURRENT_TIMESTAMP - INTERVAL '3 days'", cn)
                    Await del.ExecuteNonQueryAsync()
                End Using
            End If
            Using cmd As New NpgsqlCommand("INSERT INTO sis_intentos_operacion (llave, ruta, estado) VALUES (@l, @r, 'EN_CURSO')
                                            ON CONFLICT (llave) DO NOTHING RETURNING 1", cn)
                cmd.Parameters.AddWithValue("@l", llave)
                ' The stored route is cut to 200 characters, and Repetir compares against the same
                ' cut so long paths still match.
                cmd.Parameters.AddWithValue("@r", Left(ruta, 200))
                Return Await cmd.ExecuteScalarAsync() IsNot Nothing
            End Using
        End Using
    End Function

    Private Shared Async Function Terminar(llave As String, estado As Integer, tipo As String, cuerpo() As Byte) As Task
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            Await cn.OpenAsync()
            Using cmd As New NpgsqlCommand("UPDATE sis_intentos_operacion SET estado='LISTO', status=@s, content_type=@t, cuerpo=@c,
                                            terminado_en=CURRENT_TIMESTAMP WHERE llave=@l", cn)
                cmd.Parameters.AddWithValue("@l", llave)
                cmd.Parameters.AddWithValue("@s", estado)
                cmd.Parameters.AddWithValue("@t", If(tipo, ""))
                cmd.Parameters.AddWithValue("@c", cuerpo)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    Private Shared Async Function Soltar(llave As String) As Task
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            Await cn.OpenAsync()
            Using cmd As New NpgsqlCommand("DELETE FROM sis_intentos_operacion WHERE llave=@l", cn)
                cmd.Parameters.AddWithValue("@l", llave)
                Await cmd.ExecuteNonQueryAsync()
            End Using
        End Using
    End Function

    ' La llave ya tiene reserva. Decide que responder segun el estado real de la
    ' operacion: si la reserva ya no existe pide reintentar, si la llave se uso en otra
    ' ruta responde 422, si termino regresa la respuesta guardada, y si sigue corriendo
    ' espera hasta 60 segundos antes de responder un 409 de "aun en curso".
    Private Shared Async Function Repetir(context As HttpContext, llave As String, ruta As String) As Task
        ' With 300 ms between polls, the 60-second wait covers about 200 reads before the
        ' in-progress 409.
        Dim limite As DateTime = DateTime.Now.AddSeconds(60)
        Do
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                Await cn.OpenAsync()
                Using cmd As New NpgsqlCommand("SELECT estado, status, content_type, cuerpo, ruta FROM sis_intentos_operacion WHERE llave=@l", cn)
                    cmd.Parameters.AddWithValue("@l", llave)
                    Using reader As NpgsqlDataReader = Await cmd.ExecuteReaderAsync()
                        ' No row means the first attempt failed and its key was released, or the
                        ' row was pruned; the client may retry with the same key.
                        If Not Await reader.ReadAsync() Then
                            reader.Close()
                            context.Response.StatusCode = 409
                            context.Response.Headers("X-TELTAREL-Intento-Reintentar") = "1"
                            Await context.Response.WriteAsJsonAsync(New CuerpoError(Of String)("La operacion anterior no se completo; vuelve a intentarlo."))
                            Return
                        End If
                        If Not String.Equals(reader.GetString(4), Left(ruta, 200), StringComparison.OrdinalIgnoreCase) Then
                            context.Response.StatusCode = 422
                            Await context.Response.WriteAsJsonAsync(New CuerpoError(Of String)("Ese identificador de operacion ya se uso para otra cosa."))
                            Return
                        End If
                        ' Any other state is still running, so the loop waits and reads again.
                        If reader.GetString(0) = "LISTO" Then
                            context.Response.StatusCode = reader.GetInt32(1)
                            Dim tipo As String = If(reader.IsDBNull(2), "", reader.GetString(2))
                            If tipo <> "" Then context.Response.ContentType = tipo
                            context.Response.Headers("X-TELTAREL-Intento-Repetido") = "1"
                            If Not reader.IsDBNull(3) Then
                                Dim cuerpo() As Byte = CType(reader.GetValue(3), Byte())
                                Await context.Response.Body.WriteAsync(cuerpo)
                            End If
                            Return
                        End If
                    End Using
                End Using
            End Using
            If DateTime.Now > limite Then
                context.Response.StatusCode = 409
                context.Response.Headers("X-TELTAREL-Intento-EnCurso") = "1"
                Await context.Response.WriteAsJsonAsync(New CuerpoError(Of String)("La operacion sigue en proceso; espera un momento antes de repetirla."))
                Return
            End If
            Await Task.Delay(300)
        Loop
    End Function
End Class

End Namespace

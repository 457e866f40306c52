' Runs an end-to-end check of the offline queue for the case where a shift opening made without
' the server collides with another opening for the same cashier that reached the server first. It
' prepares the register, takes the delivery lock so nothing drains the queue early, and forces
' offline mode. It then queues an opening plus a deposit tied to that opening's local id, opens a
' second shift directly on the server and plants an unrelated rejected row. After it releases the
' lock and leaves offline mode, it calls Entregar and reads the queue rows back to verify the
' retry, the id link and the untouched rejection.
Imports System.IO
Imports System.Net
Imports System.Text.Json.Nodes

Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    Public Shared Function ProbarAperturaQueChoco(escribir As Action(Of String),
                                                  cajaId As Integer, sucursalId As Integer,
                                                  usuarioId As Integer, bandera As String) As Integer
        ' Counts failed checks; the returned value is zero only when every check passed.
        Dim fallas As Integer = 0
        Dim chequear = Sub(ok As Boolean, label As String)
                           If ok Then
                               escribir("ok   " & label)
                           Else
                               escribir("FAIL " & label)
                               fallas += 1
                           End If
                       End Sub

        ' Polls cond every 150 ms until the deadline, then evaluates it once more, so a condition
        ' that turns true right at the deadline still counts.
        Dim hecha = Function(cond As Func(Of Boolean), segundos As Integer) As Boolean
                        Dim sw = Diagnostics.Stopwatch.StartNew()
                        Do While sw.Elapsed.TotalSeconds < segundos
                            If cond() Then Return True
                            Threading.Thread.Sleep(150)
                        Loop
                        Return cond()
                    End Function

        Preparar(cajaId)
        chequear(hecha(Function() _llave IsNot Nothing, 120),
                 "la caja " & cajaId & " quedo preparada para trabajar sin servidor")
        ' Returns at least 1 so a missing key is always reported as a failure.
        If _llave Is Nothing Then Return Math.Max(fallas, 1)

        Dim seqA As Long
        Dim seqM As Long
        Dim seqR As Long

        ' La prueba toma el cerrojo de la entrega mientras arma la cola.
        If Not hecha(Function() Threading.Interlocked.CompareExchange(_entregando, 1, 0) = 0, 30) Then
            ' The lock was never taken here, so returning before the Try leaves nothing to
            ' release.
            chequear(False, "la prueba tomo el cerrojo de la entrega")
            Return fallas
        End If
        ' From here on the Finally releases the lock and leaves offline mode on every exit path.
        Try
            ModoOffline.Forzar(True)
            ' Despeja lo que quedo de pruebas anteriores.
            OfflineStore.Transaccion(Sub(cn)
                                         ' Old QA rows are marked REVISADA so leftover pending or
                                         ' rejected items from earlier runs cannot change what
                                         ' Entregar does below.
                                         OfflineStore.Ejecutar(cn,
                                             "UPDATE cola SET estado='REVISADA' " &
                                             "WHERE estado IN ('RECHAZADA','PENDIENTE') AND " &
                                             "(cuerpo LIKE '%QA apertura que choco%' OR nota LIKE 'QA:%')")
                                     End Sub)
            GuardarTurno(Nothing)   ' limpia turno previo de pruebas anteriores
            Dim urlBase = ClienteApi.UrlBase

            Dim ta = Guid.NewGuid().ToString()
            ' The fresh GUID is the attempt key; the queued row is looked up by it right after.
            Dim a = RespuestaPostLocal(urlBase & "/api/caja/abrir",
                New JsonObject() From {
                    {"SucursalId", sucursalId}, {"UsuarioId", usuarioId},
                    {"FondoInicial", 1500D}, {"CajaId", cajaId},
                    {"Observaciones", "QA apertura que choco"}}.ToJsonString(), ta)
            chequear(a IsNot Nothing AndAlso a.StatusCode = HttpStatusCode.OK, "abre turno sin servidor")

            seqA = OfflineStore.Escalar(Of Long)("SELECT seq FROM cola WHERE intento=@i", ("@i", CObj(ta)))
            ' A queued operation is addressed locally by its negated seq: seq 42 gives session id
            ' -42, which the deposit below references.
            Dim idLocalA = -seqA

            ' Un deposito en ese turno.
            Dim tm = Guid.NewGuid().ToString()
            Dim dep = RespuestaPostLocal(urlBase & "/api/caja/movimiento-manual",
                New JsonObject() From {
                    {"CajaSesionId", idLocalA}, {"TipoMovimiento", "DEPOSITO"},
                    {"Naturaleza", "INGRESO"}, {"Importe", 10D},
                    {"Concepto", "QA apertura que choco"}, {"UsuarioId", usuarioId}}.ToJsonString(), tm)
            chequear(dep IsNot Nothing AndAlso dep.StatusCode = HttpStatusCode.OK,
                     "deposito sin servidor en ese turno" &
                     If(dep Is Nothing, "", " (" & CInt(dep.StatusCode) & ")"))
            seqM = OfflineStore.Escalar(Of Long)("SELECT seq FROM cola WHERE intento=@i", ("@i", CObj(tm)))

            ' Waits past one second so the direct opening's timestamp, formatted only to whole
            ' seconds, falls in a later second than the queued operations.
            Threading.Thread.Sleep(1100)

            ' Otra apertura del mismo cajero que llega directo al servidor y abre OTRO turno.
            Dim tb = Guid.NewGuid().ToString()
            Dim cuerpoB = New JsonObject() From {
                {"SucursalId", sucursalId}, {"UsuarioId", usuarioId},
                {"FondoInicial", 1500D}, {"CajaId", cajaId},
                {"Observaciones", "QA apertura que choco (la que entro primero)"},
                {"Contingencia", ContingenciaDeTurno(tb, "ABRIR", DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", _inv),
                                                     cajaId, usuarioId, 0L, 1500D)}}.ToJsonString()
            Dim b = ClienteApi.OffCrudoPost("/api/caja/abrir", cuerpoB, tb)
            chequear(b.Item1 = 200, "el servidor abre el otro turno del mismo cajero (" & b.Item1 & " " & b.Item2 & ")")
            ' idRealB stays 0 when the server refused, and the later link check then fails because
            ' it also requires idRealB > 0.
            Dim idRealB = If(b.Item1 = 200, Convert.ToInt64(Dec(Campo(JsonNode.Parse(b.Item2), "documentoId"))), 0L)

            ' Un rechazo ajeno que debe quedar como esta.
            OfflineStore.Transaccion(Sub(cn)
                                         ' Copies the deposit's body into a new REJECTED row with
                                         ' its own attempt key; it is found again by its note
                                         ' through MAX(seq).
                                         OfflineStore.Ejecutar(cn,
                                             "INSERT INTO cola (intento, estado, cuerpo, nota) " &
                                             "SELECT @i, 'RECHAZADA', cuerpo, 'QA: rechazada que se queda' FROM cola WHERE seq=@s",
                                             ("@i", CObj(Guid.NewGuid().ToString())), ("@s", CObj(seqM)))
                                     End Sub)
            seqR = OfflineStore.Escalar(Of Long)("SELECT MAX(seq) FROM cola WHERE nota='QA: rechazada que se queda'")
            ' Emptied so the later check proves a diagnostic was stored during this run.
            OfflineStore.GuardarValor("diag:huella", "")
            If bandera <> "" Then
                ' Handshake with an external script: writes "usuarioId:attempt" to the .plantar
                ' file and waits up to 60 s for the script to delete it.
                File.WriteAllText(bandera & ".plantar", usuarioId & ":" & ta)
                chequear(hecha(Function() Not File.Exists(bandera & ".plantar"), 60),
                         "el script planto el rechazo guardado del intento viejo")
            End If

            ModoOffline.Forzar(False)
            ' The lock is released before Entregar runs so delivery is not blocked by this test.
            Threading.Volatile.Write(_entregando, 0)
            Entregar()
            Dim estado = Function(s As Long) OfflineStore.Escalar(Of String)("SELECT estado FROM cola WHERE seq=@s", ("@s", CObj(s)))
            chequear(estado(seqA) = "ENTREGADA", "la apertura rechazada se reintento sola y entro (" & estado(seqA) & ")")
            Dim intento = OfflineStore.Escalar(Of String)("SELECT intento FROM cola WHERE seq=@s", ("@s", CObj(seqA)))
            ' The delivered row must carry a different attempt key than the one first used.
            chequear(intento <> ta, "con un intento NUEVO (el viejo tenia guardado el rechazo)")
            chequear(IdReal(idLocalA) = idRealB AndAlso idRealB > 0,
                     "el turno local quedo ligado al turno abierto del servidor (" & IdReal(idLocalA) & " = " & idRealB & ")")
            chequear(estado(seqM) = "ENTREGADA",
                     "lo que colgaba de esa apertura entro (" & estado(seqM) & ": " &
                     OfflineStore.Escalar(Of String)("SELECT COALESCE(nota,'') FROM cola WHERE seq=@s", ("@s", CObj(seqM))) & ")")
            chequear(estado(seqR) = "RECHAZADA", "lo demas rechazado no se toca")
            chequear(OfflineStore.LeerValor("diag:huella") <> "", "la caja mando sola su diagnostico al servidor")
            ' The marker key is seqA formatted with the invariant culture and must hold exactly
            ' "1".
            chequear(OfflineStore.LeerValor("autoReintento:" & seqA.ToString(_inv)) = "1",
                     "el reintento automatico queda marcado (una sola vez)")
            escribir("    turno real " & idRealB & " terminal " & _terminal & " seqA " & seqA & " seqM " & seqM)
            If bandera <> "" Then
                ' Hands the server shift id, terminal and both attempt keys to the script,
                ' separated by "|".
                File.WriteAllText(bandera & ".datos", idRealB & "|" & _terminal & "|" & ta & "|" & intento)
            End If
        Finally
            ' Repeats the release so the lock and offline mode are restored even when a check
            ' threw midway.
            Threading.Volatile.Write(_entregando, 0)
            ModoOffline.Forzar(False)
            Try
                ' seqR stays 0 when the rejected row was never inserted, in which case there is
                ' nothing to close.
                If seqR > 0 Then
                    OfflineStore.Transaccion(Sub(cn)
                                                 OfflineStore.Ejecutar(cn,
                                                     "UPDATE cola SET estado='REVISADA' WHERE seq=@s",
                                                     ("@s", CObj(seqR)))
                                             End Sub)
                End If
                ' Errors during cleanup are swallowed so they cannot replace the failure count as
                ' the outcome.
                GuardarTurno(Nothing)
            Catch
            End Try
        End Try

        Return fallas
    End Function

End Class
End Namespace

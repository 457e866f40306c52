' Runs the satellite side of a sync between this site and a central server. A full cycle checks
' that the link is configured and that the price model matches, moves history from before the
' link, uploads deletions, fact rows, binaries and queued requests, downloads the catalog, then
' drains and applies the items the central has pushed and compares counts on both sides. Every
' call is a JSON POST to a route under /api/sync on the central's URL, carrying this site's code
' and token. The semaphore _unCiclo lets only one sync operation at a time touch the link, while
' _unDrenado and the _otraVez flag keep to one drain of pushed items and make it sweep again when
' a new notice arrives mid-drain. Progress is kept as per-central marks in PostgreSQL, under
' direction "SUBE" for uploads and "BAJA" for downloads, so that a failed delivery is sent again
' instead of skipped.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports Npgsql

Public Module SincronizacionAgente

    ''' <summary>
    ''' Download mark key. While its stored value is below GeneracionRealineado, Bajar asks for the
    ''' whole catalog with no date filter.
    ''' </summary>
    Public Const MarcaRealineado As String = "__realineado__"
    ''' <summary>
    ''' Value Bajar writes under MarcaRealineado once a full download finishes without postponement,
    ''' so later cycles go back to incremental downloads.
    ''' </summary>
    Public Const GeneracionRealineado As Long = 3
    ''' <summary>
    ''' Download mark that holds the day, as an eight-digit yyyyMMdd number, of the last full
    ''' download. It limits full downloads to one per day while a shift is open.
    ''' </summary>
    Public Const MarcaCompletoConTurno As String = "__completo_con_turno__"
    ''' <summary>
    ''' Row cap per upload batch. Subir starts with the size from TamanoTanda and falls back to this
    ''' cap from the second round on.
    ''' </summary>
    Public Const FilasPorTanda As Integer = 2000
    ''' <summary>
    ''' Shared by every thread, not thread-static. DrenarProtegido sets it to ask for another sweep
    ''' and its loop clears it before each round, so a notice that lands during a drain is not lost.
    ''' </summary>
    Private _otraVez As Boolean
    ''' <summary>
    ''' True only on the thread currently inside Ciclo. SubirTrasPeticiones reads it to know that
    ''' this thread already holds _unCiclo, which SemaphoreSlim does not let the same thread take
    ''' twice.
    ''' </summary>
    <ThreadStatic> Private _enCiclo As Boolean
    ''' <summary>
    ''' Client for the sync routes, with a 300-second timeout so large packages can finish.
    ''' </summary>
    Private ReadOnly _http As HttpClient = CrearHttp()
    ''' <summary>
    ''' Client with a 6-second timeout, used only for the interactive stock lookup in
    ''' ExistenciasDelGrupoEnCentral.
    ''' </summary>
    Private ReadOnly _httpConsulta As HttpClient = CrearHttp(6)
    ''' <summary>
    ''' Case-insensitive property matching, so replies from the central deserialize whatever the
    ''' casing of their JSON names.
    ''' </summary>
    Private ReadOnly _opciones As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    ''' <summary>
    ''' Every client sends the site version header on each request. TryAddWithoutValidation adds it
    ''' without header-format checks.
    ''' </summary>
    Private Function CrearHttp(Optional segundos As Integer = 300) As HttpClient
        Dim h As New HttpClient With {.Timeout = TimeSpan.FromSeconds(segundos)}
        h.DefaultRequestHeaders.TryAddWithoutValidation("X-TELTAREL-Version-Sitio", "3.760")
        Return h
    End Function


    ''' <summary>
    ''' Asks the central for the stock of an article's group across sites and returns it as a
    ''' DataTable. It gives Nothing when this install is the central, is inactive, or has no central
    ''' URL or token, so callers must handle Nothing as "no lookup possible". It does not take
    ''' _unCiclo, so it can run during a sync cycle.
    ''' </summary>
    Public Function ExistenciasDelGrupoEnCentral(codigoArticulo As String, descripcion As String) As DataTable
        Dim local As SitioSyncDTO, central As SitioSyncDTO, token As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            local = SincronizacionPos.SitioLocal(cn)
            ' The connection is closed before the HTTP call, so no database connection stays open
            ' while waiting up to six seconds on the network.
            If local Is Nothing OrElse local.EsCentral OrElse Not local.Activo Then Return Nothing
            central = SincronizacionPos.SitioCentral(cn)
            If central Is Nothing OrElse central.UrlCentral = "" Then Return Nothing
            token = TokenLocal(cn)
            If token = "" Then Return Nothing
        End Using
        Dim sobre As New ExistenciasGrupoSolicitudDTO With {
            .Codigo = local.Codigo, .Token = token, .ArticuloCodigo = codigoArticulo, .ArticuloDescripcion = descripcion}
        Dim cuerpo As New StringContent(JsonSerializer.Serialize(sobre, _opciones), Encoding.UTF8, "application/json")
        ' A trailing slash on the stored URL is trimmed so the route joins with exactly one slash.
        Dim resp = _httpConsulta.PostAsync(central.UrlCentral.TrimEnd("/"c) &
            "/api/sync/existencias-grupo", cuerpo).GetAwaiter().GetResult()
        Dim texto = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        ' A 404 is read as a central too old to have this route. Any other non-success code throws
        ' with the first 200 characters of the reply body.
        If resp.StatusCode = Net.HttpStatusCode.NotFound Then _
            Throw New InvalidOperationException("la matriz tiene una version anterior; hay que actualizarla")
        If Not resp.IsSuccessStatusCode Then _
            Throw New InvalidOperationException("la matriz contesto " & CInt(resp.StatusCode) & ": " & Recortar(texto, 200))
        ' The reply body is a serialized table that DataTableJson.DeJson turns back into a
        ' DataTable.
        Return DataTableJson.DeJson(JsonSerializer.Deserialize(Of DataTableJsonDTO)(texto, _opciones))
    End Function


    ''' <summary>
    ''' Lets one sync operation run at a time. It is taken by Ciclo, BajarAhora, SubirAhora,
    ''' SubirSolicitudesAhora, AdoptarCatalogoDelCentral and, outside a cycle, SubirTrasPeticiones.
    ''' </summary>
    Private ReadOnly _unCiclo As New Threading.SemaphoreSlim(1, 1)


    ''' <summary>
    ''' Lets only one drain of pushed items run. DrenarProtegido takes it with a zero timeout, so a
    ''' second caller never waits for it.
    ''' </summary>
    Private ReadOnly _unDrenado As New Threading.SemaphoreSlim(1, 1)

    ''' <summary>
    ''' Entry point for a scheduled cycle. If another operation has held _unCiclo for two minutes,
    ''' it returns False with a message saying the next cycle will retry, and resultado is a fresh
    ''' object with only that message.
    ''' </summary>
    Public Function Ciclo(ByRef resultado As ResultadoCicloDTO) As Boolean
        If Not _unCiclo.Wait(TimeSpan.FromMinutes(2)) Then
            resultado = New ResultadoCicloDTO With {
                .Mensaje = "Hay una sincronizacion corriendo desde hace mas de dos minutos; se reintenta en el siguiente ciclo."}
            Return False
        End If
        Try
            ' Set inside the protected region and cleared in Finally before the release, so the
            ' flag is never True on a thread that does not hold _unCiclo.
            _enCiclo = True
            Return CicloUnico(resultado)
        Finally
            _enCiclo = False
            _unCiclo.Release()
        End Try
    End Function

    ''' <summary>
    ''' Uploads what the PETICION items just wrote locally. Inside Ciclo the lock is already held on
    ''' this thread and is not taken again. From other threads it waits up to 20 seconds and gives
    ''' up silently if the lock stays busy. Errors are logged, not thrown, so the drain that called
    ''' it goes on to confirm its items.
    ''' </summary>
    Private Sub SubirTrasPeticiones(local As SitioSyncDTO, central As SitioSyncDTO, token As String)
        Dim libere As Boolean = False
        Try
            ' Without this check, a call from inside Ciclo would block 20 seconds on a semaphore
            ' its own thread holds and then skip the upload.
            If Not _enCiclo Then
                libere = _unCiclo.Wait(TimeSpan.FromSeconds(20))
                If Not libere Then Return
            End If
            ' Deletions go first. SubirLoDemas then calls SubirBorrados again, which sends
            ' whatever the first call left after its ten-round limit.
            Dim borradas = SubirBorrados(local, central, token)
            Dim subidas = borradas + Subir(local, central, token)
            subidas += SubirLoDemas(local, central, token)
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIDA_PETICION", "OK", subidas,
                "Subieron " & subidas & " filas de lo que pidio el central.")
        Catch ex As Exception
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIDA_PETICION", "ERROR", 0, Recortar(ex.Message, 400))
        Finally
            ' Releases only what this method took. When it ran inside Ciclo, libere stays False
            ' and Ciclo releases the lock itself.
            If libere Then _unCiclo.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Fire-and-forget reaction to a notice from the central. It queues the work on the thread pool
    ''' and returns True at once. Any exception inside the task is swallowed, so callers get no
    ''' error from it.
    ''' </summary>
    Public Function Despertar() As Boolean
        Task.Run(Sub()
                     Try
                         Dim local As SitioSyncDTO = Nothing, central As SitioSyncDTO = Nothing, token As String = ""
                         ' No result object is passed, so link-check failure reasons are discarded
                         ' here.
                         If Not PrepararEnlace(local, central, token, Nothing) Then Return

                         BajarAhora(local, central, token)
                         ' The drain runs after BajarAhora has released _unCiclo and does not hold
                         ' that lock itself. Only _unDrenado guards it.
                         DrenarProtegido(local, central, token)
                     Catch
                     End Try
                 End Sub)
        Return True
    End Function

    ''' <summary>
    ''' Immediate download outside a full cycle. It waits up to two minutes for _unCiclo and returns
    ''' quietly if it cannot get it.
    ''' </summary>
    Private Sub BajarAhora(local As SitioSyncDTO, central As SitioSyncDTO, token As String)
        If Not _unCiclo.Wait(TimeSpan.FromMinutes(2)) Then Return
        Try
            Dim bajados = Bajar(local, central, token)
            ' The connection time is recorded even when nothing came down, but the log gets an
            ' entry only when rows were applied.
            SincronizacionPos.MarcarConexion(local.Id, False, bajados > 0, "")
            If bajados > 0 Then _
                SincronizacionPos.RegistrarBitacoraSync(local.Id, "BAJADA_INMEDIATA", "OK", bajados,
                    "Bajaron " & bajados & " filas al momento (aviso del principal).")
        Catch ex As Exception
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "BAJADA_INMEDIATA", "ERROR", 0, Recortar(ex.Message, 400))
        Finally
            _unCiclo.Release()
        End Try
    End Sub

    ''' <summary>
    ''' Fetches and applies pushed items until no new notice is pending, and returns the total that
    ''' DrenarPendientes reports.
    ''' </summary>
    Private Function DrenarProtegido(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        ' Raised before trying the lock. If another drain holds it, this call returns at once and
        ' that drain sees the flag and sweeps again on behalf of this caller.
        _otraVez = True

        Dim total As Integer = 0
        Dim vueltas As Integer = 0

        Do
            ' Si llega otro aviso a mitad de un drenado, vuelve a barrer
            ' (tope de 20 vueltas para no caer en un ciclo infinito).
            If Not _unDrenado.Wait(0) Then Return total
            Try
                While _otraVez AndAlso vueltas < 20
                    _otraVez = False
                    vueltas += 1
                    total += DrenarPendientes(local, central, token)
                End While
            Finally
                _unDrenado.Release()
            End Try
        Loop While _otraVez AndAlso vueltas < 20
        Return total
    End Function

    ''' <summary>
    ''' Loads this site, the central and the token, and fills the ByRef arguments for the caller. It
    ''' returns False, with a reason in resultado when one is given, if sync is inactive, this
    ''' install is the central, the central URL is missing or the token is empty. resultado may be
    ''' Nothing, as Despertar and EscucharInmediatos pass.
    ''' </summary>
    Private Function PrepararEnlace(ByRef local As SitioSyncDTO,
                                    ByRef central As SitioSyncDTO,
                                    ByRef token As String,
                                    resultado As ResultadoCicloDTO) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            Dim motivo As String = ""
            If Not SincronizacionPos.Activa(cn, motivo) Then
                If resultado IsNot Nothing Then resultado.Mensaje = motivo
                Return False
            End If

            local = SincronizacionPos.SitioLocal(cn)
            ' SitioLocal is used without a null check here, unlike ExistenciasDelGrupoEnCentral
            ' and Saludar.
            If local.EsCentral Then
                If resultado IsNot Nothing Then resultado.Mensaje = "Esta instalacion es el central: recibe, no marca."
                Return False
            End If

            central = SincronizacionPos.SitioCentral(cn)
            If central Is Nothing OrElse central.UrlCentral = "" Then
                If resultado IsNot Nothing Then resultado.Mensaje = "No esta configurada la direccion del central."
                Return False
            End If

            token = TokenLocal(cn)
            If token = "" Then
                If resultado IsNot Nothing Then resultado.Mensaje = "Este sitio no tiene token. Registralo en el central y capturalo aqui."
                Return False
            End If
        End Using

        ' Antes de subir nada se compara el modelo de precios con el del central.
        Try
            ' Handshake sent with the site version. Only an Ok reply whose price-model version is
            ' incompatible stops the link. A failed call or a reply without Ok lets the caller
            ' carry on.
            Dim hola = Llamar(Of RespuestaHolaDTO)(
                central.UrlCentral, "/api/sync/hola",
                New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760"})
            If hola IsNot Nothing AndAlso hola.Ok AndAlso
               Not SincronizacionPos.ModeloPreciosCompatible(hola.VersionCentral) Then
                If resultado IsNot Nothing Then _
                    resultado.Mensaje = SincronizacionPos.MotivoModeloPrecios("El central", hola.VersionCentral)
                Return False
            End If
        Catch
            ' Sin conexion: el ciclo ya lo notara, no duplica el aviso.
        End Try

        Return True
    End Function

    ''' <summary>
    ''' One full cycle, in this order: link check, handshake for identity, history move, uploads,
    ''' download, drain of pushed items, two-sided verification. Only errors from the upload,
    ''' download or drain steps mark the cycle failed. Handshake, history and verification errors
    ''' are recorded but do not stop it.
    ''' </summary>
    Private Function CicloUnico(ByRef resultado As ResultadoCicloDTO) As Boolean
        resultado = New ResultadoCicloDTO()

        Dim local As SitioSyncDTO = Nothing, central As SitioSyncDTO = Nothing, token As String = ""
        ' resultado is replaced at the top, so on an early return the caller sees only the reason
        ' from PrepararEnlace.
        If Not PrepararEnlace(local, central, token, resultado) Then Return False
        Try
            ' Saludar posts to the same handshake route again, this time to apply the interval and
            ' identity the central returns. Its errors are ignored.
            Saludar()
        Catch
        End Try

        ' La historia de antes del enlace se mueve ANTES de sincronizar.
        Dim notaHistoria As String = ""
        Try
            ' History is moved before any upload, so the rows being moved go out in this same
            ' cycle. A failure is logged under TRASLADAR_HISTORIA and the cycle continues.
            notaHistoria = TrasladarHistoria(local, central, token)
        Catch ex As Exception
            notaHistoria = "No se pudo trasladar la historia previa al enlace: " & ex.Message
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "TRASLADAR_HISTORIA", "ERROR", 0, notaHistoria)
        End Try

        Dim subidos As Integer = 0, bajados As Integer = 0, ordenesCentral As Integer = 0

        ' subidos and bajados are declared outside this Try so the error path can still report how
        ' much moved before the failure.
        Try
            Dim yaSubio As Boolean = False
            Try
                ' The first upload pass runs before any download. If it fails only because the
                ' central lacks a referenced row, the download runs and the upload is tried again.
                subidos = SubirBorrados(local, central, token)
                subidos += Subir(local, central, token)
                subidos += SubirLoDemas(local, central, token)
            Catch ex As Exception When ex.Message.Contains("NO existe en esta central")
                bajados = Bajar(local, central, token)
                yaSubio = True
                subidos += Subir(local, central, token)
                subidos += SubirLoDemas(local, central, token)
            End Try

            ' yaSubio stops the download from running twice when the retry path already did it.
            If Not yaSubio Then bajados = Bajar(local, central, token)

            ' Runs while this thread holds _unCiclo with _enCiclo set, so any PETICION upload
            ' inside the drain reuses the lock instead of waiting for it.
            ordenesCentral = DrenarProtegido(local, central, token)

            ' Records whether data went each way. An empty error text marks the connection
            ' healthy.
            SincronizacionPos.MarcarConexion(local.Id, subidos > 0, bajados > 0, "")

            Try
                ' A verification failure is saved as a failed verification but does not turn the
                ' cycle into a failure.
                VerificarDosLados(local, central, token)
            Catch ex As Exception
                SincronizacionHistoria.GuardarVerificacion(local.Id,
                    "No se pudo verificar contra la central: " & Recortar(ex.Message, 400), False)
            End Try

            SincronizacionPos.RegistrarBitacoraSync(local.Id, "CICLO", "OK", subidos + bajados + ordenesCentral,
                "Subieron " & subidos & " filas, bajaron " & bajados & ", push " & ordenesCentral & ".")
            resultado.Ok = True
            resultado.Subidos = subidos
            ' Rows applied from the drain are reported together with downloaded rows, while the
            ' log message keeps them apart as "push".
            resultado.Bajados = bajados + ordenesCentral
            resultado.Mensaje = "Subieron " & subidos & ", bajaron " & bajados & ", push " & ordenesCentral & "."
            Return True
        Catch ex As Exception
            ' On error the counts reached so far are still recorded, and the message is cut to 480
            ' characters for the connection record.
            SincronizacionPos.MarcarConexion(local.Id, subidos > 0, bajados > 0, Recortar(ex.Message, 480))
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "CICLO", "ERROR", subidos + bajados, ex.Message)
            resultado.Mensaje = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uploads fact rows in batches of up to the batch size, for at most 20 rounds, saving the
    ''' marks the central returns after each round. The snapshot mark __xmin__ is written only at
    ''' the end, so a cut-off run restarts from the same snapshot. It returns the number of rows
    ''' sent, not the number the central applied.
    ''' </summary>
    Private Function Subir(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        Dim subidos As Integer = 0
        ' The first batch size comes from SincronizacionHistoria. Later rounds use FilasPorTanda.
        Dim tanda As Integer = SincronizacionHistoria.TamanoTanda(local, central.Id, FilasPorTanda)
        ' La marca __xmin__ solo avanza al terminar de subir todo lo del snapshot.
        Dim xminTope As Long = 0
        Dim snapshotPendiente As Boolean
        Using cnL As NpgsqlConnection = Conexion.ObtenerConexion()
            cnL.Open()
            ' True when a __xmin__ upload mark above zero already exists. With no mark yet, the
            ' snapshot value is saved however the loop ends.
            snapshotPendiente = SincronizacionPos.ObtenerMarca(cnL, central.Id, "__xmin__", "SUBE") > 0
        End Using
        Dim soloAnclo As Boolean = False
        ' The 20-round limit bounds one call. Anything left waits for the next cycle.
        For t As Integer = 1 To 20
            Dim paquete = SincronizacionPos.ArmarPaqueteHechos(local, central.Id, tanda)
            ' Only the first package's snapshot value is kept, so the mark saved at the end
            ' matches the snapshot this run began from.
            If xminTope = 0 Then xminTope = paquete.SnapshotXmin
            ' Una tanda vacia significa snapshot completo y cola al dia, no una falla.
            If paquete.TotalFilas = 0 Then
                soloAnclo = True
                Exit For
            End If
            Dim peticion As New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760", .Paquete = paquete}
            Dim respuesta = Llamar(Of ResultadoSyncDTO)(central.UrlCentral, "/api/sync/subir", peticion)
            Using cnM As NpgsqlConnection = Conexion.ObtenerConexion()
                cnM.Open()
                ' Each mark the central reports is saved as an upload cursor, so the next package
                ' starts after what it already accepted.
                For Each m As KeyValuePair(Of String, Long) In respuesta.Marcas
                    SincronizacionPos.GuardarMarca(cnM, central.Id, m.Key, "SUBE", m.Value, 0)
                Next
                ' Y la marca de versiones de cada tabla.
                For Each tb As TablaSyncDTO In paquete.Tablas
                    If tb.UltimaVersion > 0 Then
                        ' A per-table version mark is kept under the table name plus "#ver", and
                        ' only when the package carried a version above zero.
                        SincronizacionPos.GuardarMarca(cnM, central.Id, tb.Tabla & "#ver", "SUBE", tb.UltimaVersion, 0)
                    End If
                Next
            End Using
            ' Counts rows sent even if the central applied fewer.
            subidos += paquete.TotalFilas

            ' El central no dio ninguna marca de esta tanda.
            If respuesta.Marcas.Count = 0 Then Exit For
            ' Ninguna tabla se corto por el tope de la tanda: el snapshot quedo completo.
            If Not paquete.Tablas.Any(Function(tb) tb.Filas.Count >= tanda OrElse tb.Truncada) Then
                ' Example with a batch of 2000: a table that returned 2000 rows, or one flagged
                ' Truncada, keeps the loop going. If every table returned fewer, say 1500, and
                ' none was flagged, the snapshot is complete.
                soloAnclo = True
                Exit For
            End If
            ' When the central applied nothing and a snapshot mark already existed, the loop
            ' continues instead of stopping, so the snapshot can still reach its end.
            If respuesta.Aplicados = 0 AndAlso Not snapshotPendiente Then Exit For

            ' After the first round the batch size goes back to the fixed cap.
            tanda = FilasPorTanda
        Next

        ' La marca __xmin__ se guarda si el snapshot termino o si aun no habia marca.
        If soloAnclo OrElse Not snapshotPendiente Then

            ' With soloAnclo False and an existing mark, for example after 20 full rounds, the old
            ' mark stays and the next call picks up the same snapshot.
            If xminTope > 0 Then
                Using cnM As NpgsqlConnection = Conexion.ObtenerConexion()
                    cnM.Open()
                    SincronizacionPos.GuardarMarca(cnM, central.Id, "__xmin__", "SUBE", xminTope, 0)
                End Using
            End If
        End If
        Return subidos
    End Function

    ' Empuja a la central lo que no es de hechos: los borrados, los archivos
    ' binarios y la cola de solicitudes al central. Corre en todos los ciclos:
    ' cada pieza avanza su propia marca y no arrastra a las demas.
    Private Function SubirLoDemas(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        ' Deletions are sent before binaries and requests. Each part catches and logs its own
        ' errors, so one failing does not stop the other.
        Return SubirBorrados(local, central, token) + SubirBinariosYDemas(local, central, token)
    End Function

    ''' <summary>
    ''' Sends queued deletions in up to ten rounds. Errors are logged under SUBIR_BORRADOS and the
    ''' count so far is returned, so callers never get an exception from this method.
    ''' </summary>
    Private Function SubirBorrados(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        Dim subidos As Integer = 0
        Try
            ' Ten rounds with the batch cap bound one call. A queue still truncated after that is
            ' continued by the next call.
            For t As Integer = 1 To 10
                Dim paquete = SincronizacionVersiones.ArmarPaqueteBorrados(local, central.Id, FilasPorTanda)
                If paquete.TotalFilas = 0 Then Exit For
                Dim peticion As New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760", .Paquete = paquete}
                Dim respuesta = Llamar(Of ResultadoSyncDTO)(central.UrlCentral, "/api/sync/subir-borrados", peticion)

                ' El cursor solo avanza si el central dio su marca: una entrega caida
                ' deja pendiente el paquete y lo vuelve a buscar en el siguiente
                ' ciclo, sin huecos ni duplicados.
                Dim tope As Long = 0
                If respuesta Is Nothing OrElse Not respuesta.Marcas.TryGetValue("sync_borrados", tope) OrElse tope <= 0 Then Exit For
                ' The cursor moves to the central's reported sync_borrados mark, not to the local
                ' count, so rows the central did not record are read again next time.
                SincronizacionVersiones.AnotarBorradosEnviados(central.Id, tope)

                subidos += paquete.TotalFilas

                ' Si vino truncado, siguen los demas hasta vaciar la cola
                If Not paquete.Tablas(0).Truncada Then Exit For
            Next
        Catch ex As Exception
            ' Rows already confirmed in earlier rounds stay counted when a later round fails.
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIR_BORRADOS", "ERROR", 0, Recortar(ex.Message, 400))
        End Try
        Return subidos
    End Function

    ''' <summary>
    ''' Uploads binary files in up to 20 rounds, then the queue of requests to the central. The two
    ''' parts have separate error handlers.
    ''' </summary>
    Private Function SubirBinariosYDemas(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        Dim subidos As Integer = 0

        Try
            For i As Integer = 1 To 20
                Dim topesH As Dictionary(Of String, Long) = Nothing
                Dim faltantes As List(Of String) = Nothing
                ' The package builder fills topesH and faltantes through ByRef arguments.
                ' faltantes is read right after without a null check, so the builder must give
                ' back a list.
                Dim paquete = SincronizacionVersiones.ArmarPaqueteBinarios(local, central.Id, topesH, faltantes)

                ' Los archivos demasiado grandes para subirse no entran: se avisa
                ' su nombre en la bitacora.
                If faltantes.Count > 0 Then _
                 SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIR_BINARIOS",
                  "AVISO", faltantes.Count,
                  "Archivos demasiado grandes para subir: " & Recortar(String.Join(", ", faltantes), 400))
                ' Con cero filas no hay paquete que mandar al central.
                Dim rm As ResultadoSyncDTO = Nothing
                ' With zero rows nothing is posted, and rm stays Nothing for the bookkeeping call
                ' below.
                If paquete.TotalFilas > 0 Then
                    Dim peticion As New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760", .Paquete = paquete}
                    rm = Llamar(Of ResultadoSyncDTO)(central.UrlCentral, "/api/sync/subir-binarios", peticion)
                End If
                ' Called even when nothing was posted, with the limits and oversized names from
                ' this round, so the local record can be updated either way.
                SincronizacionVersiones.AnotarBinariosEnviados(central.Id, paquete, rm, topesH, faltantes)
                subidos += paquete.TotalFilas

                ' Sin paquete no hay nada mas que barrer en este ciclo.
                If paquete.TotalFilas = 0 Then Exit For

                ' Mientras siga truncado sigue yendo a por ellos, vuelta tras vuelta.
                If Not paquete.Tablas.Any(Function(t) t.Truncada) Then Exit For
            Next
        Catch ex As Exception
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIR_BINARIOS", "ERROR", 0, Recortar(ex.Message, 400))
        End Try

        ' La cola de solicitudes al central sale en cada ciclo, aislada en su
        ' propio try: si falla, no arrastra a las demas piezas.
        Try
            ' Runs after binaries whether or not they failed. Its error log is itself wrapped so
            ' that a failing log write cannot escape.
            subidos += SubirSolicitudesAlCentral(local, central, token)
        Catch ex As Exception
            Try : SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIR_SOLICITUDES", "ERROR", 0, Recortar(ex.Message, 400)) : Catch : End Try
        End Try
        Return subidos
    End Function

    ''' <summary>
    ''' Sends up to 50 pending requests in one call and returns how many the central accepted. A
    ''' network or HTTP failure marks every sent item as failed and rethrows. Rejected items are
    ''' marked failed and logged one by one.
    ''' </summary>
    Private Function SubirSolicitudesAlCentral(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        ' Example: with 70 pending, this call sends 50 and the other 20 wait for a later call.
        Dim pendientes = SolicitudesAlCentralPos.PendientesDeSubir(50)
        If pendientes.Count = 0 Then Return 0

        Dim resp As ResultadoSolicitudesDTO
        Try
            resp = LlamarObj(Of ResultadoSolicitudesDTO)(central.UrlCentral, "/api/sync/solicitud-subir",
                New SobreSolicitudesDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760",
                                              .Solicitudes = pendientes})
        Catch
            ' Se cayo la red a mitad: se anota el fallo de cada pendiente.
            SolicitudesAlCentralPos.MarcarFallo(pendientes.Select(Function(x) x.Uid))
            ' Rethrown so SubirBinariosYDemas or SubirSolicitudesAhora handles it. The items are
            ' already marked failed.
            Throw
        End Try
        ' A JSON null reply leaves the items untouched and reports zero.
        If resp Is Nothing Then Return 0

        ' Acceptances are written before failures are written.
        SolicitudesAlCentralPos.MarcarSubidas(resp.Aceptadas)
        ' Las que el central rechazo se marcan con fallo y quedan en la bitacora.
        SolicitudesAlCentralPos.MarcarFallo(resp.Errores.Keys)
        For Each er In resp.Errores
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIR_SOLICITUDES", "ERROR", 0,
                er.Key & ": " & Recortar(er.Value, 300))
        Next
        ' Only accepted items are counted, so rejected items add nothing to the cycle total.
        Return resp.Aceptadas.Count
    End Function
    ''' <summary>
    ''' Immediate send of the request queue, used outside the cycle. It returns quietly when the
    ''' queue is empty, when that check fails, when _unCiclo stays busy for 20 seconds, or on any
    ''' error, so callers get no feedback.
    ''' </summary>
    Public Sub SubirSolicitudesAhora()
        Try
            ' Checking for one pending item first avoids taking the lock and checking the link
            ' when there is nothing to send.
            If SolicitudesAlCentralPos.PendientesDeSubir(1).Count = 0 Then Return
        Catch
            Return
        End Try
        If _unCiclo.Wait(TimeSpan.FromSeconds(20)) Then
            Try
                Dim local As SitioSyncDTO = Nothing, central As SitioSyncDTO = Nothing, token As String = ""
                Dim resDummy As New ResultadoCicloDTO
                ' A throwaway result object is passed here. The Return still goes through Finally,
                ' so the lock is released.
                If Not PrepararEnlace(local, central, token, resDummy) Then Return
                SubirSolicitudesAlCentral(local, central, token)
            Catch
            Finally
                _unCiclo.Release()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Uploads at once without downloading or draining: deletions, facts, then the rest, under
    ''' _unCiclo. resultado is always replaced, so EscucharInmediatos can pass Nothing.
    ''' </summary>
    Public Function SubirAhora(ByRef resultado As ResultadoCicloDTO) As Boolean
        resultado = New ResultadoCicloDTO()

        If Not _unCiclo.Wait(TimeSpan.FromMinutes(2)) Then
            resultado.Mensaje = "Hay una sincronizacion corriendo desde hace mas de dos minutos."
            Return False
        End If

        Try
            Dim local As SitioSyncDTO = Nothing, central As SitioSyncDTO = Nothing, token As String = ""
            If Not PrepararEnlace(local, central, token, resultado) Then Return False

            Dim subidos As Integer = 0
            Try
                subidos = SubirBorrados(local, central, token)
                subidos += Subir(local, central, token)
                subidos += SubirLoDemas(local, central, token)

                ' The download flag is False because this path never downloads.
                SincronizacionPos.MarcarConexion(local.Id, subidos > 0, False, "")
                SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIDA_INMEDIATA", "OK", subidos,
                    "Subieron " & subidos & " filas al momento.")
                resultado.Ok = True
                resultado.Subidos = subidos
                resultado.Mensaje = "Subieron " & subidos & " al momento."
                Return True
            Catch ex As Exception
                SincronizacionPos.MarcarConexion(local.Id, False, False, Recortar(ex.Message, 480))
                SincronizacionPos.RegistrarBitacoraSync(local.Id, "SUBIDA_INMEDIATA", "ERROR", 0, ex.Message)
                resultado.Mensaje = ex.Message
                Return False
            End Try
        Finally
            _unCiclo.Release()
        End Try
    End Function

    ''' <summary>
    ''' Background loop that uploads as soon as the local database raises a notification on
    ''' teltarel_sync_inmediato. It reconnects every five minutes and after errors, and exits only
    ''' when detener is cancelled.
    ''' </summary>
    Public Sub EscucharInmediatos(detener As Threading.CancellationToken)

        Do While Not detener.IsCancellationRequested
            Try
                Dim local As SitioSyncDTO = Nothing, central As SitioSyncDTO = Nothing, token As String = ""
                ' An unready link is checked again after 60 seconds. WaitOne on the token's handle
                ' returns early when cancellation is requested.
                If Not PrepararEnlace(local, central, token, Nothing) Then
                    detener.WaitHandle.WaitOne(TimeSpan.FromSeconds(60))
                    Continue Do
                End If

                Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn.Open()
                    Dim llego As Boolean = False
                    ' The handler only raises a flag. The waiting loop reads it, because
                    ' notifications are delivered during cn.Wait on this same thread.
                    AddHandler cn.Notification, Sub(o, e) llego = True
                    ' LISTEN is per session, so it is issued again on every new connection.
                    Using cmd As New NpgsqlCommand("LISTEN teltarel_sync_inmediato", cn)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' Never updated inside the loop, so the connection is dropped five minutes
                    ' after it was opened even if notices keep arriving.
                    Dim ultimaVuelta As DateTime = DateTime.UtcNow
                    Do While Not detener.IsCancellationRequested
                        ' Returns when a notification arrives or after 20 seconds, so cancellation
                        ' and the five-minute limit are checked at least that often.
                        cn.Wait(TimeSpan.FromSeconds(20))
                        If llego Then


                            Dim inicio As DateTime = DateTime.UtcNow

                            ' Debounce: it keeps waiting 1.5 seconds while notices keep coming, up
                            ' to 10 seconds from the first. Example: notices at 0, 1 and 2
                            ' seconds, then silence, end the wait at about 3.5 seconds with one
                            ' upload.
                            Do
                                llego = False
                                cn.Wait(TimeSpan.FromMilliseconds(1500))
                                If Not llego Then Exit Do
                            Loop While (DateTime.UtcNow - inicio).TotalSeconds < 10
                            ' Its result is thrown away. SubirAhora logs the outcome itself.
                            SubirAhora(Nothing)
                        End If
                        ' Leaving the inner loop disposes the connection, and the outer loop
                        ' checks the link again and opens a new LISTEN.
                        If (DateTime.UtcNow - ultimaVuelta).TotalMinutes >= 5 Then Exit Do
                    Loop
                End Using
            Catch
                ' Any failure, including a lost connection, pauses 30 seconds before trying again,
                ' or less if cancellation comes first.
                detener.WaitHandle.WaitOne(TimeSpan.FromSeconds(30))
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Manual verification. texto returns either the reason it could not run or the verification
    ''' text stored for this site, and the return value is that stored success flag.
    ''' </summary>
    Public Function VerificarAhora(ByRef texto As String) As Boolean
        Dim local As SitioSyncDTO, central As SitioSyncDTO, token As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim motivo As String = ""
            If Not SincronizacionPos.Activa(cn, motivo) Then
                texto = motivo
                Return False
            End If
            local = SincronizacionPos.SitioLocal(cn)
            If local.EsCentral Then
                texto = "Este es el central: la verificacion la corre cada satelite y aqui se ve por sitio."
                Return False
            End If
            central = SincronizacionPos.SitioCentral(cn)
            If central Is Nothing OrElse central.UrlCentral = "" Then
                texto = "No esta configurada la direccion del central."
                Return False
            End If
            token = TokenLocal(cn)
        End Using

        Try
            ' Unlike CicloUnico, this runs without taking _unCiclo.
            VerificarDosLados(local, central, token)
        Catch ex As Exception
            texto = "No se pudo verificar contra la central: " & Recortar(ex.Message, 400)
            SincronizacionHistoria.GuardarVerificacion(local.Id, texto, False)
            Return False
        End Try

        ' The site is read again after verification so the text and flag come from what
        ' VerificarDosLados stored.
        Dim sitio = SincronizacionPos.SitioLocal
        texto = sitio.Verificacion
        ' A missing flag counts as False.
        Return sitio.VerificacionOk.GetValueOrDefault
    End Function

    ''' <summary>
    ''' Moves local history rows that lie outside this site's block into it, using the central's
    ''' per-table answer from the existen route. It returns "" when there were no candidates or
    ''' nothing moved, otherwise a summary with the total row count in N0 format.
    ''' </summary>
    Private Function TrasladarHistoria(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As String
        Dim candidatos = SincronizacionHistoria.CandidatosFueraDelBloque(local.BloqueId)
        If candidatos.Count = 0 Then Return ""
        Dim existen = LlamarObj(Of Dictionary(Of String, List(Of String)))(central.UrlCentral, "/api/sync/existen",
            New ExistenSolicitudDTO With {.Codigo = local.Codigo, .Token = token, .Tablas = candidatos})
        ' The reply may leave tables out, and LlevarHistoriaAlBloque receives it as is.
        Dim movidos = SincronizacionHistoria.LlevarHistoriaAlBloque(local.Id, local.BloqueId, candidatos, existen)
        If movidos.Count = 0 Then Return ""
        ' The count is the sum of the per-table counts LlevarHistoriaAlBloque returns.
        Return "Historia trasladada al bloque: " & movidos.Values.Sum().ToString("N0") & " fila(s)."
    End Function

    ''' <summary>
    ''' Sends the local per-table counts and the number of history rows still outside the block to
    ''' the cuadre route. The central's verdict is saved as this site's verification and logged
    ''' under VERIFICAR.
    ''' </summary>
    Private Sub VerificarDosLados(local As SitioSyncDTO, central As SitioSyncDTO, token As String)
        Dim nota As String = ""
        ' CuadreLocal fills nota through its ByRef argument, and nota goes to the central with the
        ' counts.
        Dim cuadre = SincronizacionHistoria.CuadreLocal(local, central.Id, nota)
        Dim historiaSinSubir As Long = 0
        Dim candidatos = SincronizacionHistoria.CandidatosFueraDelBloque(local.BloqueId)
        If candidatos.Count > 0 Then
            Dim existen = LlamarObj(Of Dictionary(Of String, List(Of String)))(central.UrlCentral, "/api/sync/existen",
                New ExistenSolicitudDTO With {.Codigo = local.Codigo, .Token = token, .Tablas = candidatos})
            For Each c As KeyValuePair(Of String, List(Of String)) In candidatos
                ' Compares identifiers case-insensitively. A table missing from the reply gets an
                ' empty set, so all its candidates are counted.
                Dim porSubir As New HashSet(Of String)(If(existen IsNot Nothing AndAlso existen.ContainsKey(c.Key),
                    existen(c.Key), New List(Of String)), StringComparer.OrdinalIgnoreCase)
                ' Example: candidates u1, u2 and u3 in one table and a reply listing U1 for that
                ' table add 2 to the total.
                historiaSinSubir += c.Value.LongCount(Function(u) Not porSubir.Contains(u))
            Next
        End If
        ' resp is read without a null check, so a JSON null reply ends up in the caller's catch.
        Dim resp = LlamarObj(Of ResultadoCuadreDTO)(central.UrlCentral, "/api/sync/cuadre",
            New CuadreSolicitudDTO With {.Codigo = local.Codigo, .Token = token, .Tablas = cuadre,
                                         .NotaSatelite = nota, .HistoriaSinSubir = historiaSinSubir})
        SincronizacionHistoria.GuardarVerificacion(local.Id, resp.Texto, resp.Ok)
        SincronizacionPos.RegistrarBitacoraSync(local.Id, "VERIFICAR", If(resp.Ok, "OK", "ERROR"), 0, resp.Texto)
    End Sub

    ''' <summary>
    ''' Fetches the items the central has pending for this site, applies each according to its type,
    ''' and confirms the applied ids, errors and reply messages in one call. An item that fails is
    ''' recorded in porError and the log, and the loop carries on. It returns one per applied item,
    ''' plus the row count for data-package items.
    ''' </summary>
    Private Function DrenarPendientes(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        Dim sobrePush As New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760"}
        ' An empty or null list returns 0 at once, with no confirmation sent.
        Dim pendientes = Llamar(Of List(Of PushPendienteDTO))(central.UrlCentral, "/api/sync/mis-pendientes", sobrePush)

        If pendientes Is Nothing OrElse pendientes.Count = 0 Then Return 0
        Dim aplicados As Integer = 0
        Dim ids As New List(Of Long)
        Dim porError As New Dictionary(Of Long, String)
        ' Lo que contesta cada peticion u orden aplicada, para que el central lo apunte
        Dim mensajes As New Dictionary(Of Long, String)
        Dim peticiones As Integer = 0
        ' Types are compared case-insensitively and in this order, so MOVIMIENTO and TRASPASO
        ' never reach the OrdenesDocumentoRemotasPos check. Types that match no branch are read as
        ' data packages.
        For Each p In pendientes
            ' Una peticion es un MENSAJE: el sitio la ejecuta y avisa el resultado al central.
            If String.Equals(p.Tipo, "PETICION", StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' The text the request returns is kept by id and sent back to the central in
                    ' the confirmation.
                    mensajes(p.Id) = ReenvioSitioPos.EjecutarPeticion(p.Payload)
                    peticiones += 1
                    aplicados += 1
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "PETICION_CENTRAL", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            ElseIf String.Equals(p.Tipo, "MOVIMIENTO", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(p.Tipo, "TRASPASO", StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' Unlike the document-order branch, these orders return no message.
                    OrdenesRemotasPos.Aplicar(p.Payload)
                    aplicados += 1
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "ORDEN_REMOTA", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            ElseIf OrdenesDocumentoRemotasPos.EsTipo(p.Tipo) Then
                Try
                    mensajes(p.Id) = OrdenesDocumentoRemotasPos.Aplicar(p.Payload)
                    aplicados += 1
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "ORDEN_DOCUMENTO", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            ElseIf String.Equals(p.Tipo, "SOLICITUD_TRASPASO", StringComparison.OrdinalIgnoreCase) Then
                Try
                    SolicitudesTraspasoRemotasPos.Aplicar(p.Payload)
                    aplicados += 1
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "SOLICITUD_TRASPASO", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            ElseIf String.Equals(p.Tipo, "RECEPCION_TRASPASO", StringComparison.OrdinalIgnoreCase) Then
                Try
                    SolicitudesTraspasoRemotasPos.AplicarRecepcion(p.Payload)
                    aplicados += 1
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "RECEPCION_TRASPASO", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            ElseIf String.Equals(p.Tipo, "AUTORIZACION_RESUELTA", StringComparison.OrdinalIgnoreCase) Then
                Try
                    SolicitudesAlCentralPos.AterrizarResolucion(p.Payload)
                    aplicados += 1
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "AUTORIZACION_RESUELTA", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            ElseIf String.Equals(p.Tipo, "BANDEJA_HERMANA", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(p.Tipo, "BANDEJA_HERMANA_CANCELA", StringComparison.OrdinalIgnoreCase) Then
                Try
                    ' Both variants share one error path and log tag, and only the method called
                    ' differs.
                    If String.Equals(p.Tipo, "BANDEJA_HERMANA", StringComparison.OrdinalIgnoreCase) Then
                        HermanasBandejaPos.AterrizarRemoto(p.Payload)
                    Else
                        HermanasBandejaPos.CancelarRemoto(p.Payload)
                    End If
                    aplicados += 1
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "BANDEJA_HERMANA", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            Else


                Try
                    Dim paquete = JsonSerializer.Deserialize(Of PaqueteSyncDTO)(p.Payload, _opciones)
                    ' Any other kind is read as a data package, and aplicados grows by the rows
                    ' applied, not by one. A failure here goes into porError and the log, like
                    ' the other kinds.
                    aplicados += SincronizacionPos.AplicarPush(p.Tipo, paquete)
                    ids.Add(p.Id)
                Catch ex As Exception
                    porError(p.Id) = ex.Message
                    SincronizacionPos.RegistrarBitacoraSync(local.Id, "PUSH_DATOS", "ERROR", 0, p.UidDoc & ": " & ex.Message)
                End Try
            End If
        Next


        ' Lo que las peticiones escribieron aqui sube de una vez al central.
        If peticiones > 0 Then SubirTrasPeticiones(local, central, token)

        ' Confirmation goes out if anything was applied or failed. Its errors are swallowed, so a
        ' failed confirmation does not undo local changes or change the return value.
        If ids.Count > 0 OrElse porError.Count > 0 Then
            Try
                ' Sent after SubirTrasPeticiones, so the rows the requests wrote are already
                ' uploaded when the central learns they ran.
                LlamarSinRespuesta(central.UrlCentral, "/api/sync/confirmar-push",
                                   New ConfirmarPushDTO With {.Codigo = local.Codigo, .Token = token, .Ids = ids, .Errores = porError, .Mensajes = mensajes})
            Catch
            End Try
        End If


        ' A count of work done, not of items, because data packages add their row counts.
        Return aplicados
    End Function

    ''' <summary>
    ''' Posts without reading a result. Only a non-success code is checked, and it throws with the
    ''' first 300 characters of the body.
    ''' </summary>
    Private Sub LlamarSinRespuesta(url As String, ruta As String, cuerpoObj As Object)
        Dim direccion As String = url.TrimEnd("/"c) & ruta
        Dim cuerpoJson As String = JsonSerializer.Serialize(cuerpoObj, _opciones)
        Dim cuerpo As New StringContent(cuerpoJson, Encoding.UTF8, "application/json")
        Dim resp As HttpResponseMessage = _http.PostAsync(direccion, cuerpo).GetAwaiter().GetResult()
        If Not resp.IsSuccessStatusCode Then
            Dim err = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Throw New InvalidOperationException("El central contesto " & CInt(resp.StatusCode) & ": " & Recortar(err, 300))
        End If
    End Sub

    ''' <summary>
    ''' Downloads the catalog from the central and applies it, and returns the number of rows
    ''' applied. The download is incremental from the stored catalog date, unless a realignment is
    ''' still due, in which case it is complete. Marks, the catalog date and the realignment markers
    ''' are saved after applying.
    ''' </summary>
    Private Function Bajar(local As SitioSyncDTO, central As SitioSyncDTO, token As String) As Integer
        Dim desde As DateTime?

        Dim faltaRealinear As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            ' Nothing here means no date filter, so the central sends everything.
            desde = SincronizacionPos.ObtenerFechaCatalogo(cn, central.Id)

            ' Mientras falte el realineado se trae todo sin filtro de fecha;
            ' con el turno abierto, solo una vez al dia.
            Dim hoyInt As Long = CLng(Date.Today.ToString("yyyyMMdd"))
            ' Example: with a realignment mark below GeneracionRealineado and no open shift, a
            ' full download happens. With an open shift, it happens only if MarcaCompletoConTurno
            ' does not already hold today's yyyyMMdd number.
            faltaRealinear = SincronizacionPos.ObtenerMarca(cn, central.Id, MarcaRealineado, "BAJA") < GeneracionRealineado AndAlso
                (Not SincronizacionRealineacion.HayTurnoAbierto(cn) OrElse
                 Not SincronizacionPos.ObtenerMarca(cn, central.Id, MarcaCompletoConTurno, "BAJA") = hoyInt)
            If faltaRealinear Then
                ' Clearing desde asks the central for the whole catalog.
                desde = Nothing
            End If
        End Using

        ' Called before the request. ConfirmarBajada at the end completes it, and a Nothing reply
        ' returns before that point and before any mark or date is saved.
        SincronizacionRealineacion.IniciarBajada()
        Dim sobre As New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760", .DesdeCatalogo = desde}
        Dim paquete = Llamar(Of PaqueteSyncDTO)(central.UrlCentral, "/api/sync/bajar", sobre)
        If paquete Is Nothing Then Return 0

        Dim resultado As ResultadoSyncDTO = Nothing
        If paquete.TotalFilas > 0 Then
            ' Zero rows skips the apply, and resultado stays Nothing, which means no marks and a
            ' return of 0.
            resultado = SincronizacionPos.AplicarPaquete(paquete, SincronizacionPos.ModoAplicacion.Catalogo)
        End If

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            If resultado IsNot Nothing Then
                For Each m As KeyValuePair(Of String, Long) In resultado.Marcas
                    SincronizacionPos.GuardarMarca(cn, central.Id, m.Key, "BAJA", m.Value, 0)
                Next
            End If

            ' The central's generation time becomes the next incremental start, even when no rows
            ' came.
            SincronizacionPos.GuardarFechaCatalogo(cn, central.Id, paquete.Generado)

            ' Se anota la bajada completa de hoy y, si no esta pospuesto, el realineado.
            If faltaRealinear Then
                SincronizacionPos.GuardarMarca(cn, central.Id, MarcaCompletoConTurno, "BAJA", CLng(Date.Today.ToString("yyyyMMdd")), 0)
                ' If the realignment was postponed, only the daily marker is written, so the full
                ' download comes back tomorrow or once the shift closes.
                If Not SincronizacionRealineacion.Pospuesto Then SincronizacionPos.GuardarMarca(cn, central.Id, MarcaRealineado, "BAJA", GeneracionRealineado, 0)
            End If

            ' El testigo de versiones se acomoda al termino de cada bajada. Un
            ' error al acomodarlo no tumba la bajada: el siguiente aviso o ciclo
            ' reintenta.
            Try
                SincronizacionVersiones.Asegurar(cn)
            Catch ex As Exception
                SincronizacionPos.RegistrarBitacoraSync(local.Id, "TESTIGO", "ERROR", 0,
                    "No se pudo acomodar el testigo de versiones: " & ex.Message)
            End Try
        End Using

        Try
            ' Runs after the connection is closed. The log text says a failure here leaves the
            ' scale's box numbering pending.
            SincronizacionRealineacion.ConfirmarBajada()
        Catch ex As Exception
            SincronizacionPos.RegistrarBitacoraSync(local.Id, "REALINEAR", "ERROR", 0,
                "La base quedo realineada pero no se pudo renumerar la caja de la bascula: " & ex.Message)
        End Try

        ' Reports rows applied, not rows received.
        Return If(resultado Is Nothing, 0, resultado.Aplicados)
    End Function


    ''' <summary>
    ''' Replaces the local catalog with the central's full catalog. It throws if sync is inactive,
    ''' the central is not configured or the lock stays busy for two minutes. mensaje is filled by
    ''' AdoptarCatalogo, and the adopted row count is returned.
    ''' </summary>
    Public Function AdoptarCatalogoDelCentral(ByRef mensaje As String) As Integer
        Dim local As SitioSyncDTO, central As SitioSyncDTO, token As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim motivo As String = ""
            If Not SincronizacionPos.Activa(cn, motivo) Then Throw New InvalidOperationException(motivo)
            local = SincronizacionPos.SitioLocal(cn)
            central = SincronizacionPos.SitioCentral(cn)
            If central Is Nothing OrElse central.UrlCentral = "" Then _
                Throw New InvalidOperationException("Falta configurar la direccion del central.")
            token = TokenLocal(cn)
        End Using

        ' The lock is taken only after the settings are read and is released before the
        ' bookkeeping below.
        If Not _unCiclo.Wait(TimeSpan.FromMinutes(2)) Then _
            Throw New InvalidOperationException("Hay una sincronizacion corriendo desde hace mas de dos minutos; intenta adoptar otra vez en un momento.")
        Dim paquete As PaqueteSyncDTO, adoptados As Integer
        Try
            ' No DesdeCatalogo is set, so the central sends the complete catalog.
            paquete = Llamar(Of PaqueteSyncDTO)(central.UrlCentral, "/api/sync/bajar",
                New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760"})
            ' The third argument is passed as False. Its meaning is defined in SincronizacionPos.
            adoptados = SincronizacionPos.AdoptarCatalogo(paquete, mensaje, False)
        Finally
            _unCiclo.Release()
        End Try

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Saving the central's generation time means the next Bajar continues incrementally
            ' from this adoption.
            SincronizacionPos.GuardarFechaCatalogo(cn, central.Id, paquete.Generado)
        End Using
        SincronizacionPos.MarcarConexion(local.Id, False, True, "")
        SincronizacionPos.RegistrarBitacoraSync(local.Id, "ADOPTAR_CATALOGO", "OK", adoptados, mensaje)
        Return adoptados
    End Function


    ''' <summary>
    ''' Sends this station's own catalog, up to 100000 rows, to the central's incorporar route so
    ''' the central adopts it. It throws on configuration problems or when this install is the
    ''' central, returns 0 with a message when the catalog is empty, and otherwise returns the count
    ''' the central reports.
    ''' </summary>
    Public Function EntregarCatalogoAlCentral(ByRef mensaje As String) As Integer
        Dim local As SitioSyncDTO, central As SitioSyncDTO, token As String, sitio As SitioSyncDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim motivo As String = ""
            If Not SincronizacionPos.Activa(cn, motivo) Then Throw New InvalidOperationException(motivo)

            local = SincronizacionPos.SitioLocal(cn)
            If local.EsCentral Then Throw New InvalidOperationException("Esta base ES el central: no le entrega su catalogo a nadie, lo reparte.")
            central = SincronizacionPos.SitioCentral(cn)
            If central Is Nothing OrElse central.UrlCentral = "" Then _
                Throw New InvalidOperationException("Falta configurar la direccion del central.")
            token = TokenLocal(cn)

            ' The package is built from the site record SitioParaFundar returns, not from local
            ' directly.
            sitio = SincronizacionPos.SitioParaFundar(cn, local)
        End Using

        ' A catalog bigger than this cap goes in one package limited to 100000 rows. No further
        ' batches are sent.
        Dim paquete = SincronizacionPos.ArmarPaqueteCatalogo(sitio, 100000, Nothing)
        If paquete.TotalFilas = 0 Then
            mensaje = "Esta estacion no tiene catalogo que entregar."
            Return 0
        End If

        Dim peticion As New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760", .Paquete = paquete}
        ' Runs without _unCiclo, alongside any cycle.
        Dim respuesta = Llamar(Of ResultadoSyncDTO)(central.UrlCentral, "/api/sync/incorporar", peticion)
        mensaje = If(respuesta Is Nothing, "", respuesta.Mensaje)
        Dim aplicados As Integer = If(respuesta Is Nothing, 0, respuesta.Aplicados)

        SincronizacionPos.MarcarConexion(local.Id, True, False, "")
        SincronizacionPos.RegistrarBitacoraSync(local.Id, "ENTREGAR_CATALOGO", "OK", aplicados,
            "El central adopto el catalogo de esta estacion: " & aplicados & " fila(s). " & mensaje)
        Return aplicados
    End Function

    ''' <summary>
    ''' Posts to the handshake route and applies the interval and identity from an Ok reply. Errors
    ''' come back as a reply with Ok False and the error message instead of being thrown.
    ''' </summary>
    Public Function Saludar() As RespuestaHolaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim local = SincronizacionPos.SitioLocal(cn)
            Dim central = SincronizacionPos.SitioCentral(cn)
            ' Missing setup gives a reply with Ok False and no network call. An empty token is
            ' still sent.
            If local Is Nothing OrElse central Is Nothing OrElse central.UrlCentral = "" Then
                Return New RespuestaHolaDTO With {.Ok = False, .Mensaje = "Falta configurar el sitio o el central."}
            End If
            Dim token = TokenLocal(cn)

            Try
                Dim resp = Llamar(Of RespuestaHolaDTO)(central.UrlCentral, "/api/sync/hola",
                    New SobreSyncDTO With {.Codigo = local.Codigo, .Token = token, .Version = "3.760"})

                ' Applied before returning, so the caller sees the reply after local settings have
                ' already changed.
                CablearIdentidad(resp)
                Return resp
            Catch ex As Exception
                ' The database connection stays open during the HTTP call, because the Using block
                ' encloses it.
                Return New RespuestaHolaDTO With {.Ok = False, .Mensaje = ex.Message}
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Copies settings from an Ok handshake reply into local configuration. Each change sits in its
    ''' own Try, so one failing does not stop the other or the caller.
    ''' </summary>
    Private Sub CablearIdentidad(r As RespuestaHolaDTO)
        If r Is Nothing OrElse Not r.Ok Then Return


        ' Zero or negative intervals are ignored and the local value is kept.
        If r.IntervaloSegundos > 0 Then
            Try : SincronizacionPos.FijarIntervaloLocal(r.IntervaloSegundos) : Catch : End Try
        End If

        ' Identity is declared when there is a company id above zero or a non-empty branch list.
        If r.EmpresaId > 0 OrElse (r.Sucursales IsNot Nothing AndAlso r.Sucursales.Count <> 0) Then
            Try : SincronizacionPos.DeclararIdentidadLocal(r.EmpresaId, r.Sucursales) : Catch : End Try
        End If
    End Sub

    ''' <summary>
    ''' Generic POST for any body type. A 404 throws a message saying the central needs updating,
    ''' and other failures throw with the first 300 characters of the body. A JSON null body returns
    ''' Nothing.
    ''' </summary>
    Private Function LlamarObj(Of T)(url As String, ruta As String, cuerpoObj As Object) As T
        Dim direccion As String = url.TrimEnd("/"c) & ruta
        Dim cuerpoJson As String = JsonSerializer.Serialize(cuerpoObj, _opciones)
        Dim cuerpo As New StringContent(cuerpoJson, Encoding.UTF8, "application/json")
        Dim resp As HttpResponseMessage = _http.PostAsync(direccion, cuerpo).GetAwaiter().GetResult()
        Dim texto As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        If Not resp.IsSuccessStatusCode Then
            ' The 404 case is told apart here. Llamar, which takes only SobreSyncDTO bodies,
            ' treats a 404 like any other error code.
            If resp.StatusCode = Net.HttpStatusCode.NotFound Then _
                Throw New InvalidOperationException("El central no conoce " & ruta & ": es una version anterior a la 3.351, actualizalo.")
            Throw New InvalidOperationException("El central contesto " & CInt(resp.StatusCode) & ": " & Recortar(texto, 300))
        End If
        ' Matching is case-insensitive through _opciones. A body that is not JSON throws
        ' JsonException to the caller.
        Return JsonSerializer.Deserialize(Of T)(texto, _opciones)
    End Function

    ''' <summary>
    ''' Same pattern as LlamarObj for SobreSyncDTO bodies, with the 300-second client and no
    ''' separate 404 message.
    ''' </summary>
    Private Function Llamar(Of T)(url As String, ruta As String, sobre As SobreSyncDTO) As T
        Dim direccion As String = url.TrimEnd("/"c) & ruta
        Dim cuerpoJson As String = JsonSerializer.Serialize(sobre, _opciones)
        Dim cuerpo As New StringContent(cuerpoJson, Encoding.UTF8, "application/json")
        Dim resp As HttpResponseMessage = _http.PostAsync(direccion, cuerpo).GetAwaiter().GetResult()
        Dim texto As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        ' The status code and the first 300 characters of the reply go into the exception message,
        ' and CicloUnico's filter matches on that text.
        If Not resp.IsSuccessStatusCode Then Throw New InvalidOperationException("El central contesto " & CInt(resp.StatusCode) & ": " & Recortar(texto, 300))
        Return JsonSerializer.Deserialize(Of T)(texto, _opciones)
    End Function

    ''' <summary>
    ''' Reads the token stored on the row marked es_central. That row is the one ConfigurarCentral
    ''' writes, and its token is the one sent in every envelope.
    ''' </summary>
    Private Function TokenLocal(cn As NpgsqlConnection) As String
        ' COALESCE turns a NULL token into an empty string. No row at all gives Nothing from
        ' ExecuteScalar, which the next line also maps to "".
        Using cmd As New NpgsqlCommand("SELECT COALESCE(token,'') FROM sync_sitios WHERE es_central = TRUE LIMIT 1", cn)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse v Is DBNull.Value, "", CStr(v))
        End Using
    End Function
    ''' <summary>
    ''' Saves the central's code, name, URL and token. Any other non-local row marked central is
    ''' demoted first, so TokenLocal and SitioCentral find this row.
    ''' </summary>
    Public Sub ConfigurarCentral(codigoCentral As String, nombre As String, url As String, token As String)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Example: " central1 " is stored as "CENTRAL1". A blank code becomes "CENTRAL".
            Dim codigo As String = If(String.IsNullOrWhiteSpace(codigoCentral), "CENTRAL", codigoCentral.Trim().ToUpperInvariant())
            ' The citext cast makes the code comparison case-insensitive, and the local site's row
            ' is never demoted.
            Using cmdV As New NpgsqlCommand("UPDATE sync_sitios SET es_central=FALSE
                 WHERE es_central = TRUE AND es_local = FALSE AND codigo <> @c::citext", cn)
                cmdV.Parameters.AddWithValue("@c", codigo)
                cmdV.ExecuteNonQuery()
            End Using
            ' Upsert on codigo. An existing row keeps its es_local and bloque_id, and only name,
            ' central flag, URL and token change.
            Using cmd As New NpgsqlCommand("INSERT INTO sync_sitios (codigo,nombre,es_central,es_local,bloque_id,url_central,token)
                 VALUES (@c::citext,@n,TRUE,FALSE,0,@u,@t)
                 ON CONFLICT (codigo) DO UPDATE SET nombre=EXCLUDED.nombre, es_central=TRUE,
                    url_central=EXCLUDED.url_central, token=EXCLUDED.token", cn)
                cmd.Parameters.AddWithValue("@c", codigo)
                ' Null arguments fall back to "Central" for the name and empty strings for URL and
                ' token.
                cmd.Parameters.AddWithValue("@n", If(nombre, "Central"))
                cmd.Parameters.AddWithValue("@u", If(url, ""))
                cmd.Parameters.AddWithValue("@t", If(token, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Cuts text for log and error messages. Null or empty gives "", and longer text is cut to its
    ''' first n characters, so "abcdef" with n = 3 gives "abc".
    ''' </summary>
    Private Function Recortar(v As String, n As Integer) As String
        If String.IsNullOrEmpty(v) Then Return ""
        Return If(v.Length <= n, v, v.Substring(0, n))
    End Function
End Module

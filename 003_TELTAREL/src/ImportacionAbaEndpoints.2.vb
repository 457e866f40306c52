Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Results
Imports Microsoft.Extensions.DependencyInjection
Imports Npgsql

Namespace TELTAREL
''' <summary>
'''   La importacion del ABA viejo desde el API. Solo corre en el
'''   servidor de Windows (el importador lleva su Python). Usa el
'''   puerto propio del servicio, para que vuelva a la misma empresa
'''   por la que entro la orden.
'''
'''   Como tarda varios minutos, no responde al terminar: el POST se
'''   lanza y se va (202), y el seguimiento es por GET de estado. Solo
'''   hay una importacion a la vez.
''' </summary>
Public Module ImportacionAbaEndpoints
    ''' <summary>
    ''' This lock guards _actual and the fields of the running state. Request threads read them
    ''' while the background task writes them.
    ''' </summary>
    Private ReadOnly _candado As New Object()
    Private _actual As New EstadoImportacionAbaDTO()

    ''' <summary>
    '''   Aqui aterriza la copia del mdb que deja una importacion y el
    '''   reporte de cada corrida.
    ''' </summary>
    Private ReadOnly Property CarpetaTrabajo() As String
        Get
            Return CarpetaMaquina.Carpeta("importaciones")
        End Get
    End Property

    Public Sub Mapear(app As WebApplication)
        app.MapPost("/api/importaciones/aba/importar",
            Function(req As ImportarAbaRequestDTO) Lanzar(req, app))

        ' Solo las fotos, con la base ya importada.
        app.MapPost("/api/importaciones/aba/fotos",
            Function(req As ImportarAbaRequestDTO) As IResult
                ' The endpoints check the session before filling defaults. A user session gets 403
                ' before any server folder is looked at, even though Lanzar checks again.
                If Not Sesion.EsIntegracion Then
                    Return Json(New ErrorResponseDTO() With {
                        .Mensaje = "Importar es tecnico: se lanza con el token de servidor o desde el Panel, " &
                                   "no con un usuario."}, statusCode:=403)
                End If
                If req Is Nothing Then req = New ImportarAbaRequestDTO()
                ' The mode flag is forced here, whatever the body says, so this endpoint can only
                ' run the photos branch of Correr.
                req.SoloFotos = True
                ' Sin el .mdb se trabaja con la copia de la importacion
                ' anterior. Esa copia no esta junto a las imagenes, asi
                ' que hay que decir donde estan.
                If String.IsNullOrWhiteSpace(req.Archivo) Then
                    Dim copazo() As String =
                        If(System.IO.Directory.Exists(System.IO.Path.Combine(CarpetaTrabajo, "aba-copia")),
                           System.IO.Directory.GetFiles(System.IO.Path.Combine(CarpetaTrabajo, "aba-copia"), "*.mdb"),
                           {})
                    ' GetFiles returns an empty array, or an empty array stands in when the folder
                    ' is missing, so both cases end here with 400.
                    If copazo.Length = 0 Then _
                        Return BadRequest(New ErrorResponseDTO() With {
                            .Mensaje = "Falta Archivo: no hay copia de una importacion anterior en el servidor."})
                    ' The first .mdb listed is used. A full copy recreates aba-copia with a single
                    ' file, so normally there is only one.
                    req.Archivo = copazo(0)
                    ' CarpetaFotos is required only when the server copy was filled in above. A
                    ' caller who sends Archivo may leave it empty.
                    If String.IsNullOrWhiteSpace(req.CarpetaFotos) Then _
                        Return BadRequest(New ErrorResponseDTO() With {
                            .Mensaje = "Con la copia del servidor hay que decir CarpetaFotos: " &
                                       "la copia no esta junto a las imagenes."})
                End If
                Return Lanzar(req, app)
            End Function)

        ' Solo las EXISTENCIAS: con la copia del .mdb que dejo una
        ' importacion anterior en el servidor, sin pedir el archivo otra
        ' vez, y sin revolver el catalogo.
        app.MapPost("/api/importaciones/aba/existencias",
            Function(req As ImportarAbaRequestDTO) As IResult
                If Not Sesion.EsIntegracion Then
                    Return Json(New ErrorResponseDTO() With {
                        .Mensaje = "Importar es tecnico: se lanza con el token de servidor o desde el Panel, " &
                                   "no con un usuario."}, statusCode:=403)
                End If
                If req Is Nothing Then req = New ImportarAbaRequestDTO()
                req.SoloExistencias = True
                ' Sin el .mdb se usa la copia que dejo la importacion
                ' anterior en el servidor.
                If String.IsNullOrWhiteSpace(req.Archivo) Then
                    Dim copas() As String =
                        If(System.IO.Directory.Exists(System.IO.Path.Combine(CarpetaTrabajo, "aba-copia")),
                           System.IO.Directory.GetFiles(System.IO.Path.Combine(CarpetaTrabajo, "aba-copia"), "*.mdb"),
                           {})
                    If copas.Length = 0 Then _
                        Return BadRequest(New ErrorResponseDTO() With {
                            .Mensaje = "Falta Archivo: no hay copia de una importacion anterior en el servidor."})
                    req.Archivo = copas(0)
                End If
                Return Lanzar(req, app)
            End Function)

        ' Solo los SALDOS (CxC y CxP), con el mismo mdb en el servidor.
        app.MapPost("/api/importaciones/aba/saldos",
            Function(req As ImportarAbaRequestDTO) As IResult
                If Not Sesion.EsIntegracion Then
                    Return Json(New ErrorResponseDTO() With {
                        .Mensaje = "Importar es tecnico: se lanza con el token de servidor o desde el Panel, " &
                                   "no con un usuario."}, statusCode:=403)
                End If
                If req Is Nothing Then req = New ImportarAbaRequestDTO()
                req.SoloSaldos = True
                If String.IsNullOrWhiteSpace(req.Archivo) Then
                    Dim copas() As String =
                        If(System.IO.Directory.Exists(System.IO.Path.Combine(CarpetaTrabajo, "aba-copia")),
                           System.IO.Directory.GetFiles(System.IO.Path.Combine(CarpetaTrabajo, "aba-copia"), "*.mdb"),
                           {})
                    If copas.Length = 0 Then _
                        Return BadRequest(New ErrorResponseDTO() With {
                            .Mensaje = "Falta Archivo: no hay copia de una importacion anterior en el servidor."})
                    req.Archivo = copas(0)
                End If
                Return Lanzar(req, app)
            End Function)

        ' CUADRAR LA CARTERA con una FOTO que ya viene como datos (CxC y
        ' CxP), no del .mdb como las demas. Solo con token de servidor
        ' (Aplicar=false es solo la vista previa). Ver
        ' CarteraAbaPos.ReemplazarCarteraConFotoAba.
        app.MapPost("/api/importaciones/aba/saldos/cuadrar",
            Function(req As CuadreCarteraRequestDTO) As IResult
                If Not Sesion.EsIntegracion Then
                    Return Json(New ErrorResponseDTO() With {
                        .Mensaje = "Reemplazar la cartera es tecnico: se lanza con el token de " &
                                   "servidor o desde el Panel, no con un usuario."}, statusCode:=403)
                End If
                ' The snapshot is rejected only when both CxC and CxP are missing or empty. Either
                ' side alone is enough.
                If req Is Nothing OrElse
                   ((req.Cxc Is Nothing OrElse req.Cxc.Count = 0) AndAlso
                    (req.Cxp Is Nothing OrElse req.Cxp.Count = 0)) Then _
                    Return BadRequest(New ErrorResponseDTO() With {
                        .Mensaje = "La foto de cartera de ABA viene vacia."})
                Try
                    Dim empresaId As Integer = 0
                    Dim usuario As Integer = Sesion.UsuarioActualID
                    Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                        con.Open()
                        Using cmd As New NpgsqlCommand("SELECT MIN(id) FROM tes_empresas", con)
                            Dim v = cmd.ExecuteScalar()
                            ' This takes the lowest company id, or 0 when tes_empresas is empty.
                            ' Unlike Lanzar, a 0 is passed on, not rejected here.
                            empresaId = If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
                        End Using
                        ' Sin usuario en la sesion se acredita el primero
                        ' activo.
                        If usuario <= 0 Then
                            Using cmd As New NpgsqlCommand(
                                "SELECT id FROM sis_usuarios WHERE activo ORDER BY id LIMIT 1", con)
                                Dim v = cmd.ExecuteScalar()
                                usuario = If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
                            End Using
                        End If
                    End Using

                    Return Ok(CarteraAbaPos.ReemplazarCarteraConFotoAba(empresaId, usuario,
                        req.Cxc, req.Cxp, req.Aplicar))
                Catch ex As Exception
                    ' Only the innermost exception message goes back, as 400, with no stack trace.
                    Return BadRequest(New ErrorResponseDTO() With {
                        .Mensaje = ex.GetBaseException().Message})
                End Try
            End Function)

        ' CUADRAR contra la FOTO de ABA que ya viene como datos (no del
        ' .mdb como las demas). Solo con token de servidor
        ' (Aplicar=false es solo la vista previa). Ver
        ' CuadreExistenciasAbaPos.CuadrarExistenciasConFotoAba.
        app.MapPost("/api/importaciones/aba/existencias/cuadrar",
            Function(req As CuadreExistenciasRequestDTO) As IResult
                If Not Sesion.EsIntegracion Then
                    Return Json(New ErrorResponseDTO() With {
                        .Mensaje = "Cuadrar contra ABA es tecnico: se lanza con el token de " &
                                   "servidor o desde el Panel, no con un usuario."}, statusCode:=403)
                End If
                If req Is Nothing OrElse req.Filas Is Nothing OrElse req.Filas.Count = 0 Then _
                    Return BadRequest(New ErrorResponseDTO() With {
                        .Mensaje = "La foto de ABA viene vacia."})

                Try
                    Dim empresaId As Integer = 0
                    Dim usuario As Integer = Sesion.UsuarioActualID
                    Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                        con.Open()
                        Using cmd As New NpgsqlCommand("SELECT MIN(id) FROM tes_empresas", con)
                            Dim v = cmd.ExecuteScalar()
                            empresaId = If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
                        End Using
                        ' Sin usuario en la sesion, cualquiera activo.
                        If usuario <= 0 Then
                            Using cmd As New NpgsqlCommand(
                                "SELECT id FROM sis_usuarios WHERE activo ORDER BY id LIMIT 1", con)
                                Dim v = cmd.ExecuteScalar()
                                usuario = If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
                            End Using
                        End If
                    End Using

                    ' CorridaId and CeroAusentes are passed through untouched; this endpoint does
                    ' not validate them.
                    Return Ok(CuadreExistenciasAbaPos.CuadrarExistenciasConFotoAba(
                        empresaId, usuario, req.Filas, req.Aplicar, req.CeroAusentes, req.CorridaId))
                Catch ex As Exception
                    Return BadRequest(New ErrorResponseDTO() With {
                        .Mensaje = ex.GetBaseException().Message})
                End Try
            End Function)

        ' Como va una importacion: el estado y una copia del reporte
        ' hasta ahora.
        app.MapGet("/api/importaciones/aba/estado",
            Function() As IResult
                If Not Sesion.EsIntegracion Then
                    Return Json(New ErrorResponseDTO() With {
                        .Mensaje = "Solo con el token de servidor o desde el Panel."}, statusCode:=403)
                End If
                SyncLock _candado
                    ' The lists are copied under the lock. The background task keeps adding lines
                    ' to Reporte and Errores while the response is serialized, and the copy gives
                    ' the caller a consistent snapshot.
                    Return Ok(New EstadoImportacionAbaDTO() With {
                        .Id = _actual.Id, .Estado = _actual.Estado, .Paso = _actual.Paso,
                        .Esquema = _actual.Esquema, .EmpresaId = _actual.EmpresaId,
                        .Archivo = _actual.Archivo, .SoloAnalizar = _actual.SoloAnalizar,
                        .Inicio = _actual.Inicio, .Fin = _actual.Fin,
                        .Errores = _actual.Errores.ToList(),
                        .Reporte = _actual.Reporte.ToList(),
                        .ArchivoReporte = _actual.ArchivoReporte})
                End SyncLock
            End Function)
    End Sub

    Private Function Lanzar(req As ImportarAbaRequestDTO, app As WebApplication) As IResult
        ' Importar la base es tecnico: se lanza con el token de servidor
        ' o desde el Panel.
        If Not Sesion.EsIntegracion Then
            Return Json(New ErrorResponseDTO() With {
                .Mensaje = "Importar es tecnico: se lanza con el token de servidor " &
                           "o desde el Panel, no con un usuario."}, statusCode:=403)
        End If
        If Not OperatingSystem.IsWindows() Then _
            Return BadRequest(New ErrorResponseDTO() With {
                .Mensaje = "El importador de ABA corre en el servidor de Windows " &
                           "(lleva su Python)."})

        Dim archivo As String = If(req?.Archivo, "").Trim()
        If archivo = "" Then _
            Return BadRequest(New ErrorResponseDTO() With {
                .Mensaje = "Falta Archivo: la ruta del .mdb vista desde el servidor."})
        ' These are the bounds for the junk rule: Meses at least 1 and ValorMinimo not negative.
        ' Anything else is refused before a run starts.
        If req.Meses < 1 OrElse req.ValorMinimo < 0 Then _
            Return BadRequest(New ErrorResponseDTO() With {
                .Mensaje = "Revisa la regla de basura: ValorMinimo >= 0 y Meses >= 1."})
        ' This only applies to drive-letter paths: "Z:\ABA\ABA2006.MDB" tests "Z:\". UNC paths
        ' have "\" at index 1 and skip this check.
        If archivo.Length >= 2 AndAlso archivo(1) = ":"c AndAlso
           Not System.IO.Directory.Exists(archivo.Substring(0, 2) & "\") Then
            Return BadRequest(New ErrorResponseDTO() With {
                .Mensaje = "La unidad " & archivo.Substring(0, 2) & " no existe para el servicio: " &
                           "una unidad conectada es de la sesion de Windows de quien la conecto, " &
                           "y el servicio corre como SYSTEM. Usa la ruta de red " &
                           "(\\equipo\recurso\ABA2006.MDB) con UsuarioRed y ClaveRed."})
        End If

        ' La empresa es la de la sesion que lanza la orden: su esquema
        ' y su id.
        Dim esquema As String = If(Sesion.Actual.EsquemaEmpresa, "")
        Dim empresaId As Integer
        Try
            Using con As NpgsqlConnection = Conexion.ObtenerConexion()
                con.Open()
                Using cmd As New NpgsqlCommand("SELECT MIN(id) FROM tes_empresas", con)
                    Dim v = cmd.ExecuteScalar()
                    empresaId = If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
                End Using
            End Using
        Catch ex As Exception
            Return BadRequest(New ErrorResponseDTO() With {.Mensaje = "No se pudo leer la empresa: " & ex.Message})
        End Try
        ' 0 means the query returned NULL, meaning no company row, and the import needs a real id.
        If empresaId = 0 Then
            Return BadRequest(New ErrorResponseDTO() With {
                .Mensaje = "La empresa (esquema '" & esquema & "') no tiene renglon en tes_empresas."})
        End If

        ' El puerto propio del servicio, para que el importador vuelva
        ' a la misma empresa.
        Dim puerto As Integer = PuertoHttpPropio(app)

        SyncLock _candado
            ' The check and the replacement of _actual happen under one lock. Two POSTs arriving
            ' together cannot both see a finished state and both start; the second gets 409.
            If _actual.Estado = "CORRIENDO" Then _
                Return Json(New ErrorResponseDTO() With {
                    .Mensaje = "Ya hay una importacion corriendo (id " & _actual.Id & ", desde " &
                               FormatoPos.Fecha(_actual.Inicio, True) &
                               "). Consulta /api/importaciones/aba/estado."}, statusCode:=409)
            ' The id is local time to the second, and it also names the log file. The state object
            ' stays readable after the run ends, until the next launch replaces it.
            _actual = New EstadoImportacionAbaDTO() With {
                .Id = DateTime.Now.ToString("yyyyMMdd-HHmmss"), .Estado = "CORRIENDO",
                .Esquema = esquema, .EmpresaId = empresaId, .Archivo = archivo,
                .SoloAnalizar = req.SoloAnalizar, .Inicio = DateTime.Now}
            _actual.ArchivoReporte = System.IO.Path.Combine(CarpetaTrabajo, "aba-" & _actual.Id & ".log")
        End SyncLock

        Dim t As EstadoImportacionAbaDTO = _actual
        ' The task gets the local t, not _actual, so it keeps writing to this run's state. _actual
        ' is only replaced while no run is CORRIENDO, and t stays CORRIENDO until Terminar, so the
        ' status endpoint keeps pointing at this object for the whole run.
        Task.Run(Sub() Correr(t, req, puerto))
        Return Json(New With {.Id = t.Id, .Estado = t.Estado, .Empresa = empresaId, .Esquema = esquema,
                              .Seguimiento = "/api/importaciones/aba/estado"}, statusCode:=202)
    End Function

    ' El puerto de este mismo servicio: el primer http:// en el que
    ' escucha. Si no se logra, el puerto por omision.
    ' El servicio puede atender un puerto por EMPRESA, y las fotos
    ' salen de la carpeta del puerto por el que entro la orden. Si se
    ' importara por el puerto de otra, se estaria importando una
    ' empresa con las fotos de la otra. Por eso se pregunta el puerto
    ' propio.
    Private Function PuertoHttpPropio(app As WebApplication) As Integer
        Try
            Dim direcciones = app.Services.GetRequiredService(Of Microsoft.AspNetCore.Hosting.Server.IServer) _
                .Features.Get(Of Microsoft.AspNetCore.Hosting.Server.Features.IServerAddressesFeature)()?.Addresses
            If direcciones IsNot Nothing Then
                For Each d As String In direcciones
                    If d.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                        Dim u As System.Uri = Nothing
                        If System.Uri.TryCreate(d.Replace("://+", "://localhost").Replace("://*", "://localhost"),
                                               UriKind.Absolute, u) Then Return u.Port
                    End If
                Next
            End If
        Catch
        End Try
        ' This is used when the server reports no http address or the lookup throws.
        Return 5080
    End Function

    ' Una linea al reporte vivo y al archivo.
    Private Sub Escribir(t As EstadoImportacionAbaDTO, linea As String)
        SyncLock _candado
            ' Reporte is added to under the lock because the status endpoint copies it from
            ' another thread. The file write is outside the lock, and its failures are swallowed
            ' so a log problem never stops the import.
            t.Reporte.Add(linea)
        End SyncLock
        Try
            ' The folder is created on every line, so a work folder removed mid-run does not stop
            ' the log.
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(t.ArchivoReporte))
            System.IO.File.AppendAllText(t.ArchivoReporte, linea & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Paso is cleared so a finished run no longer shows a step in progress.
    ''' </summary>
    Private Sub Terminar(t As EstadoImportacionAbaDTO, estado As String)
        SyncLock _candado
            t.Estado = estado
            t.Fin = DateTime.Now
            t.Paso = ""
        End SyncLock
    End Sub

    ''' <summary>
    ''' This runs on the thread pool. Every path ends in Terminar with TERMINADA, CON_ERRORES,
    ''' CANCELADA or FALLO. Any exception in the Try lands in the Catch as FALLO, so the state does
    ''' not stay CORRIENDO.
    ''' </summary>
    Private Sub Correr(t As EstadoImportacionAbaDTO, req As ImportarAbaRequestDTO, puerto As Integer)
        Dim chrono As Stopwatch = Stopwatch.StartNew()
        Dim recursoRed As String = Nothing
        Dim archivoLocal As String = Nothing
        Try
            Escribir(t, "Importacion ABA por el API -- " & t.Archivo & " -> esquema '" & t.Esquema &
                        "', empresa id " & t.EmpresaId & If(req.SoloAnalizar, "   [SOLO ANALIZAR: " &
                        "no se escribe nada]", ""))
            Escribir(t, "Iniciada " & FormatoPos.FechaHora(DateTime.Now))
            Escribir(t, "")

            ' El .mdb vive en la red y el servicio, como SYSTEM, no tiene
            ' tu sesion: conecta el recurso con la cuenta que trae la
            ' orden.
            If t.Archivo.StartsWith("\\") Then
                ' The share is computed for every UNC path, but it is connected, and later
                ' disconnected in Finally, only when UsuarioRed is given. Both steps use the same
                ' condition and the same key.
                recursoRed = RecursoDeRed(t.Archivo)
                If Not String.IsNullOrWhiteSpace(req.UsuarioRed) Then
                    ConexionRed.Conectar(recursoRed, req.UsuarioRed, req.ClaveRed)
                    Escribir(t, "Conectado a " & recursoRed & " como " & req.UsuarioRed & ".")
                End If
            End If
            ' This check runs after the share is connected, so the credentials from the request
            ' apply to it.
            If Not System.IO.File.Exists(t.Archivo) Then
                Throw New System.IO.FileNotFoundException(
                    "El servidor no ve el archivo " & t.Archivo &
                    ". Revisa la ruta, el recurso compartido y el usuario de red.")
            End If

            ' PRIMERO la copia local del .mdb: se abre compartida, para no
            ' pelear con ABA si lo tiene abierto, y despues todo se lee de
            ' la copia.
            '
            ' Si el archivo que se manda ya es la copia que dejo una
            ' importacion anterior y se pidio solo existencias, saldos o
            ' fotos, se trabaja esa sin ir por la red de nuevo. Si es la copia
            ' de aba-copia, tambien en la importacion completa.
            If ((req.SoloFotos OrElse req.SoloExistencias OrElse req.SoloSaldos) AndAlso
               IO.Path.GetFullPath(t.Archivo).StartsWith(IO.Path.GetFullPath(CarpetaTrabajo),
                                                         StringComparison.OrdinalIgnoreCase)) OrElse
               IO.Path.GetFullPath(t.Archivo).StartsWith(
                   IO.Path.GetFullPath(System.IO.Path.Combine(CarpetaTrabajo, "aba-copia")) & IO.Path.DirectorySeparatorChar,
                   StringComparison.OrdinalIgnoreCase) Then
                archivoLocal = t.Archivo
                Escribir(t, "Se usa la copia del .mdb que dejo la importacion anterior: " & archivoLocal)
            Else
                SyncLock _candado
                    t.Paso = "Copiando el archivo al servidor"
                End SyncLock
                Dim carpetaCopia As String = System.IO.Path.Combine(CarpetaTrabajo, "aba-copia")
                Try
                    ' A full copy wipes aba-copia first, so the .mdb it leaves is the one the
                    ' fotos, existencias and saldos endpoints pick up later. If the delete fails
                    ' it is ignored: CreateDirectory still succeeds, and FileMode.Create
                    ' overwrites a file with the same name.
                    If System.IO.Directory.Exists(carpetaCopia) Then System.IO.Directory.Delete(carpetaCopia, True)
                Catch
                End Try
                System.IO.Directory.CreateDirectory(carpetaCopia)
                archivoLocal = System.IO.Path.Combine(carpetaCopia, System.IO.Path.GetFileName(t.Archivo))
                Dim crono As Stopwatch = Stopwatch.StartNew()
                Dim bytes As Long
                ' FileShare.ReadWrite plus Delete lets ABA keep the file open, and even write to
                ' it, while it is copied. Everything after this step reads only the local copy,
                ' never the live file.
                Using origen As New System.IO.FileStream(t.Archivo, System.IO.FileMode.Open,
                                                         System.IO.FileAccess.Read,
                                                         System.IO.FileShare.ReadWrite Or System.IO.FileShare.Delete,
                                                         4 * 1024 * 1024),
                      destino As New System.IO.FileStream(archivoLocal, System.IO.FileMode.Create,
                                                          System.IO.FileAccess.Write, System.IO.FileShare.None,
                                                          4 * 1024 * 1024)
                    origen.CopyTo(destino, 4 * 1024 * 1024)
                    bytes = destino.Length
                End Using
                crono.Stop()
                ' For example, 512 MB copied in 8 s reports 64.0 MB/s and 512 Mbps. Math.Max with
                ' 0.001 avoids dividing by zero when the copy is near instant.
                Dim mb As Double = bytes / (1024.0 * 1024.0)
                Escribir(t, "Copia de " & System.IO.Path.GetFileName(t.Archivo) & ": " & mb.ToString("N0") & " MB en " &
                         ImportacionAba.Tiempo(crono.Elapsed) & " (" &
                         (mb / Math.Max(crono.Elapsed.TotalSeconds, 0.001)).ToString("N1") & " MB/s, " &
                         (mb * 8 / Math.Max(crono.Elapsed.TotalSeconds, 0.001)).ToString("N0") & " Mbps)")
            End If

            ' El panel cliente del mismo servicio, por el puerto propio.
            Dim pc As New PanelApi(puerto, t.Esquema, t.EmpresaId)
            ' ResolverCarpetaFotos gets the original path, not the local copy, because the images
            ' sit next to the source and not in aba-copia.
            Dim imp As New ImportacionAba(pc, t.EmpresaId, archivoLocal,
                System.IO.Path.GetFileName(t.Archivo),
                ImportacionAba.ResolverCarpetaFotos(t.Archivo, req.CarpetaFotos),
                req.ValorMinimo, req.Meses, req.UnirEtiquetas) With {
                .AlEscribir = Sub(l) Escribir(t, l),
                .AlEstado = Sub(s)
                                SyncLock _candado
                                    t.Paso = s
                                End SyncLock
                            End Sub
            }

            ' SOLO EXISTENCIAS: cuadrar contra la foto de ABA, sin
            ' catalogos ni movimientos. Con AplicarCuadre=false es la
            ' vista previa; con AplicarCuadre=true se aplica.
            If req.SoloExistencias Then
                Escribir(t, If(req.AplicarCuadre,
                    "CUADRE DE EXISTENCIAS contra la foto de ABA (se APLICA).",
                    "CUADRE DE EXISTENCIAS contra la foto de ABA: VISTA PREVIA, no se escribe nada."))
                Dim mov As String
                SyncLock _candado
                    t.Paso = "Existencias"
                End SyncLock
                Try
                    ' In the partial modes, failures become an "ERROR - " string, not a FALLO. The
                    ' final state and the Errores entry are decided by that prefix.
                    mov = imp.CuadrarExistencias(req.AplicarCuadre, req.CeroAusentes, t.Id)
                Catch ex As Exception
                    mov = "ERROR - " & ex.GetBaseException().Message
                End Try
                Escribir(t, "Existencias: " & mov)
                Escribir(t, "TIEMPO TOTAL: " & ImportacionAba.Tiempo(chrono.Elapsed))
                If mov.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                    SyncLock _candado
                        t.Errores.Add(mov)
                    End SyncLock
                End If
                Terminar(t, If(mov.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase),
                               "CON_ERRORES", "TERMINADA"))
                Return
            End If

            ' SOLO SALDOS (CxC y CxP): cuadra la cartera contra ABA. Con
            ' AplicarCuadre=false es la vista previa.
            If req.SoloSaldos Then
                Escribir(t, If(req.AplicarCuadre,
                    "CARTERA (CxC y CxP) contra la foto de ABA (se APLICA).",
                    "CARTERA (CxC y CxP) contra la foto de ABA: VISTA PREVIA, no se escribe nada."))
                Dim mov As String
                SyncLock _candado
                    t.Paso = "Cartera"
                End SyncLock
                Try
                    mov = imp.CuadrarSaldos(req.AplicarCuadre, t.Id)
                Catch ex As Exception
                    mov = "ERROR - " & ex.GetBaseException().Message
                End Try
                Escribir(t, "Cartera: " & mov)
                Escribir(t, "TIEMPO TOTAL: " & ImportacionAba.Tiempo(chrono.Elapsed))
                If mov.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                    SyncLock _candado
                        t.Errores.Add(mov)
                    End SyncLock
                End If
                Terminar(t, If(mov.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase),
                               "CON_ERRORES", "TERMINADA"))
                Return
            End If

            ' SOLO FOTOS: actualizar solo las fotos, con la base ya bien.
            If req.SoloFotos Then
                Escribir(t, "Carpeta de fotos: " & If(imp.CarpetaFotos = "", "(no se encontro)", imp.CarpetaFotos))
                Dim mov As String
                SyncLock _candado
                    t.Paso = "Fotos"
                End SyncLock
                ' No inner Try here, so an exception from the photos load ends the run as FALLO
                ' through the outer Catch.
                mov = imp.CargarSoloFotos()
                Escribir(t, "21 Fotos: " & mov)
                Escribir(t, "TIEMPO TOTAL: " & ImportacionAba.Tiempo(chrono.Elapsed))
                If mov.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                    SyncLock _candado
                        t.Errores.Add(mov)
                    End SyncLock
                End If
                Terminar(t, If(mov.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase),
                               "CON_ERRORES", "TERMINADA"))
                Return
            End If

            ' EL ANALISIS de la base, del archivo local.
            Dim analizado As ImportacionAba.Analisis = imp.Analizar()

            Dim advertencias As String = ImportacionAba.TextoAdvertencias(analizado)
            If advertencias <> "" Then
                Escribir(t, "")
                ' CR is removed before splitting on LF, so warnings with either CRLF or LF line
                ' ends give one report line each.
                For Each l As String In advertencias.Replace(vbCr, "").Split(ControlChars.Lf)
                    Escribir(t, l)
                Next
            End If

            ' LAS DECISIONES: las que dijo el operador, o las sugeridas.
            Dim decisiones As ImportacionAba.Decisiones =
                ImportacionAba.DecisionesSugeridas(analizado)
            If Not String.IsNullOrWhiteSpace(req.AlmacenPrincipal) Then
                ' The requested warehouse must match an ABA code after trimming, ignoring case.
                ' Otherwise the run stops as FALLO and lists the codes found. The stored value
                ' takes ABA's spelling: "a01" is kept as "A01".
                If analizado.FilasAlmacen Is Nothing OrElse
                   Not analizado.FilasAlmacen.Any(Function(f) String.Equals(f.Codigo, req.AlmacenPrincipal.Trim(), StringComparison.OrdinalIgnoreCase)) Then _
                    Throw New InvalidOperationException(
                        "AlmacenPrincipal '" & req.AlmacenPrincipal & "' no esta entre los almacenes de ABA: " &
                        If(analizado.FilasAlmacen IsNot Nothing, String.Join(", ", analizado.FilasAlmacen.Select(Function(f) f.Codigo)), "(el archivo no trae almacenes)"))
                decisiones.AlmacenPrincipal =
                    analizado.FilasAlmacen.First(Function(f) String.Equals(f.Codigo, req.AlmacenPrincipal.Trim(), StringComparison.OrdinalIgnoreCase)).Codigo
            End If
            ' When sent, the caller's merge list fully replaces the suggested one. An empty list
            ' means no merges at all.
            If req.Fusiones IsNot Nothing Then _
                decisiones.Fusiones = req.Fusiones.Select(Function(f) (f.Huerfana, f.Oficial)).ToList()

            ' Las decisiones tomadas se dicen en el reporte, para quien
            ' lo revise.
            Escribir(t, "")
            If analizado.AlmacenExistente IsNot Nothing Then _
                Escribir(t, "Decision: el almacen " & decisiones.AlmacenPrincipal &
                            " de ABA sustituye a " & analizado.AlmacenExistente.Codigo &
                            " (" & analizado.AlmacenExistente.Nombre & "); " &
                            "ABA trae " & analizado.FilasAlmacen.Count & ": " &
                            String.Join(", ", analizado.FilasAlmacen.Select(
                                Function(f) f.Codigo & " (" & f.Existencias.ToString("N0") & " exist.)")))
            ' Each merge's orphan id must be in ListasHuerfanas, or First throws and the run ends
            ' as FALLO. A target missing from ListasVacias only prints an empty code.
            If analizado.PideFusion Then _
                Escribir(t, "Decision: listas huerfanas " &
                            String.Join(", ", analizado.ListasHuerfanas.Select(Function(h) h.Codigo)) &
                            If(decisiones.Fusiones.Count = 0, " -- no se fusiona ninguna.",
                               " -- se fusionan: " & String.Join(", ", decisiones.Fusiones.Select(
                                   Function(f) analizado.ListasHuerfanas.First(Function(h) h.Id = f.Item1).Codigo & "->" &
                                               analizado.ListasVacias.FirstOrDefault(Function(v) v.Id = f.Item2)?.Codigo))))

            ' Analysis-only returns before the warnings check, so the analysis always finishes and
            ' reports even with warnings. The generated SQL folder is discarded because nothing
            ' will apply it.
            If req.SoloAnalizar Then
                Escribir(t, "")
                Escribir(t, "SOLO ANALIZAR: no se escribio nada. Tiempo: " & ImportacionAba.Tiempo(chrono.Elapsed))
                Try : System.IO.Directory.Delete(analizado.CarpetaSql, True) : Catch : End Try
                Terminar(t, "TERMINADA")
                Return
            End If

            ' With warnings present and AceptarAdvertencias off, nothing is written, and the state
            ' is CANCELADA rather than FALLO.
            If advertencias <> "" AndAlso Not req.AceptarAdvertencias Then
                Escribir(t, "")
                Escribir(t, "Cancelada antes de escribir nada: hay advertencias y AceptarAdvertencias = false.")
                Try : System.IO.Directory.Delete(analizado.CarpetaSql, True) : Catch : End Try
                Terminar(t, "CANCELADA")
                Return
            End If

            ' The return value lists the names of the steps that failed. An empty list means the
            ' import finished clean.
            Dim errores As List(Of String) = imp.Aplicar(analizado, decisiones)

            Escribir(t, "")
            Escribir(t, "TIEMPO TOTAL: " & ImportacionAba.Tiempo(chrono.Elapsed))
            Escribir(t, If(errores.Count = 0, "Sin errores.",
                           "CON ERRORES en: " & String.Join(", ", errores)))
            ' Se guarda lo de esta ejecucion, con la lista de errores.
            Escribir(t, imp.GuardarEjecucion(analizado, errores))

            SyncLock _candado
                ' The run's error list replaces Errores under the lock, since the status endpoint
                ' may be copying it.
                t.Errores = errores
            End SyncLock
            Terminar(t, If(errores.Count = 0, "TERMINADA", "CON_ERRORES"))
        Catch ex As Exception
            Escribir(t, "")
            Escribir(t, "SE DETUVO: " & ex.GetBaseException().Message)
            SyncLock _candado
                t.Errores.Add(ex.GetBaseException().Message)
            End SyncLock
            Terminar(t, "FALLO")
        Finally
            ' El recurso de red que conecto este servicio se libera.
            If recursoRed IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(req.UsuarioRed) Then _
                ConexionRed.Desconectar(recursoRed)
        End Try
    End Sub

    ' \\servidor\recurso\base -> \\servidor\recurso, para conectar y
    ' desconectar con la misma llave.
    Private Function RecursoDeRed(unc As String) As String
        ' For example, "\\srv\datos\ABA\ABA2006.MDB" becomes "srv", "datos", ... and returns
        ' "\\srv\datos". Fewer than two parts throws.
        Dim p() As String = unc.TrimStart("\"c).Split("\"c)
        If p.Length < 2 Then Throw New ArgumentException("Ruta de red incompleta: " & unc)
        Return "\\" & p(0) & "\" & p(1)
    End Function
End Module
End Namespace

' Registers the HTTP endpoints that start an ABA import from an .mdb file in the background,
' reconcile stock and receivables/payables against a snapshot the caller sends, and report
' progress. Every endpoint first requires Sesion.EsIntegracion. The import-style endpoints fill an
' ImportarAbaRequestDTO and pass it to Lanzar, which validates it, finds the company id and claims
' the single _actual slot under _candado. Lanzar then hands the work to Correr on a thread-pool
' task. Correr copies the file into aba-copia, drives ImportacionAba through PanelApi on the
' process's own HTTP port, and writes each log line both to _actual.Reporte and to a log file. The
' estado endpoint returns a copy of _actual taken under the same lock.
#If WEBAPP Then
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports Npgsql
Imports System.Diagnostics
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading.Tasks
Imports TELTAREL
Imports TELTAREL.ConexionRed

Namespace TELTAREL
''' <summary>
''' Lanza la importacion de ABA en segundo plano, guarda su estado y su
''' bitacora y los expone para que se puedan consultar.
''' </summary>
Public Module ImportacionAbaEndpoints

    ''' <summary>
    ''' Guards _actual and the members Correr changes while it runs (Reporte, Errores, Paso, Estado,
    ''' Fin). Every read in the estado endpoint and every write in Escribir, Terminar and Correr
    ''' takes this lock.
    ''' </summary>
    Private ReadOnly _candado As New Object()
    ''' <summary>
    ''' The run in progress, or the last one. Lanzar replaces the object instead of resetting it, so
    ''' a task started earlier keeps writing to its own instance and cannot touch the new run's log
    ''' or state.
    ''' </summary>
    Private _actual As New EstadoImportacionAbaDTO()

    Private ReadOnly Property CarpetaTrabajo As String
        Get
            ' Recomputed on each access. It holds the aba-copia folder with the working copy of
            ' the .mdb and the aba-<Id>.log files.
            Return CarpetaMaquina.Carpeta("importaciones")
        End Get
    End Property

    ''' <summary>
    ''' Called once at startup. The app is captured by the full-import route and passed to Lanzar
    ''' only so PuertoHttpPropio can read the addresses the server listens on.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' The full import passes the body straight to Lanzar, which performs the integration,
        ' platform, path and rule checks.
        app.MapPost("/api/importaciones/aba/importar",
            Function(req As ImportarAbaRequestDTO) Lanzar(req, app))

        ' Solo las fotos. Por defecto retoma la copia del .mdb ya dejada en el
        ' servidor.
        app.MapPost("/api/importaciones/aba/fotos",
            Function(req As ImportarAbaRequestDTO)
                ' Lanzar repeats this check. Running it here first keeps an ordinary user from
                ' reaching the lookup in the server's work folder.
                If Not Sesion.EsIntegracion Then
                    Return Results.Json(New ErrorResponseDTO _
                        With {.Mensaje = "Importar es tecnico: se lanza con el token de servidor o desde el Panel, no con un usuario."},
                        statusCode:=403)
                End If
                ' A missing body becomes a default request so the mode flag can still be set on
                ' it.
                If req Is Nothing Then req = New ImportarAbaRequestDTO()
                ' Makes Correr skip analysis and call only CargarSoloFotos.
                req.SoloFotos = True
                ' When a path is given it is used as sent, and CarpetaFotos stays optional; Correr
                ' resolves it with ResolverCarpetaFotos from the original path.
                If String.IsNullOrWhiteSpace(req.Archivo) Then
                    ' Sin ruta: se usa la copia que quedo en el servidor la
                    ' ultima vez. Esa copia no esta junto a las imagenes, asi
                    ' que hay que decir CarpetaFotos.
                    Dim existente = If(Directory.Exists(Path.Combine(CarpetaTrabajo, "aba-copia")),
                        Directory.GetFiles(Path.Combine(CarpetaTrabajo, "aba-copia"), "*.mdb"), {})
                    ' A missing folder and a folder with no .mdb both give an empty array and end
                    ' in a 400.
                    If existente.Length = 0 Then
                        Return Results.BadRequest(New ErrorResponseDTO _
                            With {.Mensaje = "Falta Archivo: no hay copia de una importacion anterior en el servidor."})
                    End If
                    ' Correr's copy step deletes .mdb files with any other name, so after a
                    ' completed copy only one file remains here.
                    req.Archivo = existente(0)
                    ' This check applies only when the server copy is reused, because a
                    ' caller-given path lets the photo folder be found next to the original file.
                    If String.IsNullOrWhiteSpace(req.CarpetaFotos) Then
                        Return Results.BadRequest(New ErrorResponseDTO _
                            With {.Mensaje = "Con la copia del servidor hay que decir CarpetaFotos: la copia no esta junto a las imagenes."})
                    End If
                End If
                ' The path is inside CarpetaTrabajo and SoloFotos is set, so Correr reuses this
                ' file instead of copying it again.
                Return Lanzar(req, app)
            End Function)

        ' Solo el stock: cuadra existencias contra la foto de ABA. Misma regla
        ' de seguridad: solo el servicio.
        app.MapPost("/api/importaciones/aba/existencias",
            Function(req As ImportarAbaRequestDTO)
                If Not Sesion.EsIntegracion Then
                    Return Results.Json(New ErrorResponseDTO _
                        With {.Mensaje = "Importar es tecnico: se lanza con el token de servidor o desde el Panel, no con un usuario."},
                        statusCode:=403)
                End If
                If req Is Nothing Then req = New ImportarAbaRequestDTO()
                ' Makes Correr call CuadrarExistencias with AplicarCuadre and CeroAusentes. No
                ' further stages run.
                req.SoloExistencias = True
                ' Unlike the photos route, this route needs no CarpetaFotos, because reconciling
                ' stock reads only the .mdb.
                If String.IsNullOrWhiteSpace(req.Archivo) Then
                    Dim existente = If(Directory.Exists(Path.Combine(CarpetaTrabajo, "aba-copia")),
                        Directory.GetFiles(Path.Combine(CarpetaTrabajo, "aba-copia"), "*.mdb"), {})
                    If existente.Length = 0 Then
                        Return Results.BadRequest(New ErrorResponseDTO _
                            With {.Mensaje = "Falta Archivo: no hay copia de una importacion anterior en el servidor."})
                    End If
                    req.Archivo = existente(0)
                End If
                Return Lanzar(req, app)
            End Function)

        ' Solo la cartera (CxC y CxP): cuadra contra la foto de ABA. Misma regla
        ' de seguridad: solo el servicio.
        app.MapPost("/api/importaciones/aba/saldos",
            Function(req As ImportarAbaRequestDTO)
                If Not Sesion.EsIntegracion Then
                    Return Results.Json(New ErrorResponseDTO _
                        With {.Mensaje = "Importar es tecnico: se lanza con el token de servidor o desde el Panel, no con un usuario."},
                        statusCode:=403)
                End If
                If req Is Nothing Then req = New ImportarAbaRequestDTO()
                ' Makes Correr call CuadrarSaldos with AplicarCuadre. No further stages run.
                req.SoloSaldos = True
                If String.IsNullOrWhiteSpace(req.Archivo) Then
                    Dim existente = If(Directory.Exists(Path.Combine(CarpetaTrabajo, "aba-copia")),
                        Directory.GetFiles(Path.Combine(CarpetaTrabajo, "aba-copia"), "*.mdb"), {})
                    If existente.Length = 0 Then
                        Return Results.BadRequest(New ErrorResponseDTO _
                            With {.Mensaje = "Falta Archivo: no hay copia de una importacion anterior en el servidor."})
                    End If
                    req.Archivo = existente(0)
                End If
                ' As with the other partial modes, a path under CarpetaTrabajo is reused without
                ' copying.
                Return Lanzar(req, app)
            End Function)

        ' El reemplazo de la cartera con la foto de ABA que manda el llamador.
        ' Es tecnico (solo el servidor); con Aplicar = False es la vista previa.
        app.MapPost("/api/importaciones/aba/saldos/cuadrar",
            Function(req As CuadreCarteraRequestDTO)
                If Not Sesion.EsIntegracion Then
                    Return Results.Json(New ErrorResponseDTO _
                        With {.Mensaje = "Reemplazar la cartera es tecnico: se lanza con el token de servidor o desde el Panel, no con un usuario."},
                        statusCode:=403)
                End If
                ' The request is rejected only when both lists are null or empty. A snapshot with
                ' just CxC or just CxP is accepted and passed on, with the other side as sent.
                If req Is Nothing OrElse
                   ((req.Cxc Is Nothing OrElse req.Cxc.Count = 0) AndAlso
                    (req.Cxp Is Nothing OrElse req.Cxp.Count = 0)) Then
                    Return Results.BadRequest(New ErrorResponseDTO _
                        With {.Mensaje = "La foto de cartera de ABA viene vacia."})
                End If
                Try
                    ' Stays 0 when tes_empresas has no rows. No zero check follows here, so the
                    ' value goes to the reconciliation as it is.
                    Dim empresaId As Integer = 0
                    Dim usuarioId As Integer = Sesion.UsuarioActualID
                    Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                        cn.Open()
                        Using cmdEmp = New NpgsqlCommand("SELECT MIN(id) FROM tes_empresas", cn)
                            Dim o = cmdEmp.ExecuteScalar()
                            ' MIN over an empty table returns one row holding NULL, so the
                            ' IsDBNull branch is what covers an empty tes_empresas.
                            empresaId = If(o Is Nothing OrElse IsDBNull(o), 0, Convert.ToInt32(o))
                        End Using
                        ' En servidor la sesion no trae un usuario del sistema,
                        ' asi que se usa el primer usuario ACTIVO como
                        ' responsable.
                        If usuarioId <= 0 Then
                            ' Picks the lowest id among active users. If none is active, usuarioId
                            ' stays 0.
                            Using cmdU = New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE activo ORDER BY id LIMIT 1", cn)
                                Dim o = cmdU.ExecuteScalar()
                                usuarioId = If(o Is Nothing OrElse IsDBNull(o), 0, Convert.ToInt32(o))
                            End Using
                        End If
                    End Using
                    ' This reconciliation runs synchronously inside the request and does not use
                    ' _actual. The connection has already been closed by the end of the Using
                    ' block.
                    Return Results.Ok(
                        CarteraAbaPos.ReemplazarCarteraConFotoAba(empresaId, usuarioId, req.Cxc, req.Cxp, req.Aplicar))
                Catch ex As Exception
                    ' Any failure, from the lookups or from the reconciliation, becomes a 400
                    ' carrying the innermost exception's message.
                    Return Results.BadRequest(New ErrorResponseDTO _
                        With {.Mensaje = ex.GetBaseException().Message})
                End Try
            End Function)

        ' El cuadre de Existencias contra la foto de ABA que manda el llamador;
        ' "Aplicar" dice si se escribe o solo se calculan las diferencias. Es
        ' tecnico: solo el servicio, no un usuario.
        app.MapPost("/api/importaciones/aba/existencias/cuadrar",
            Function(req As CuadreExistenciasRequestDTO)
                If Not Sesion.EsIntegracion Then
                    Return Results.Json(New ErrorResponseDTO _
                        With {.Mensaje = "Cuadrar contra ABA es tecnico: se lanza con el token de servidor o desde el Panel, no con un usuario."},
                        statusCode:=403)
                End If
                ' Filas is the whole snapshot. A null or empty list is refused before any database
                ' access.
                If req Is Nothing OrElse req.Filas Is Nothing OrElse req.Filas.Count = 0 Then
                    Return Results.BadRequest(New ErrorResponseDTO _
                        With {.Mensaje = "La foto de ABA viene vacia."})
                End If
                Try
                    Dim empresaId As Integer = 0
                    Dim usuarioId As Integer = Sesion.UsuarioActualID
                    Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                        cn.Open()
                        Using cmdEmp = New NpgsqlCommand("SELECT MIN(id) FROM tes_empresas", cn)
                            Dim o = cmdEmp.ExecuteScalar()
                            empresaId = If(o Is Nothing OrElse IsDBNull(o), 0, Convert.ToInt32(o))
                        End Using
                        ' Sin usuario en la sesion, el responsable es el primer
                        ' usuario ACTIVO.
                        If usuarioId <= 0 Then
                            Using cmdU = New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE activo ORDER BY id LIMIT 1", cn)
                                Dim o = cmdU.ExecuteScalar()
                                usuarioId = If(o Is Nothing OrElse IsDBNull(o), 0, Convert.ToInt32(o))
                            End Using
                        End If
                    End Using
                    ' Aplicar chooses between writing and preview. CeroAusentes and CorridaId are
                    ' passed through unchanged from the request.
                    Return Results.Ok(
                        CuadreExistenciasAbaPos.CuadrarExistenciasConFotoAba(
                            empresaId, usuarioId, req.Filas, req.Aplicar, req.CeroAusentes,
                            req.CorridaId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO _
                        With {.Mensaje = ex.GetBaseException().Message})
                End Try
            End Function)

        ' El estado y la bitacora de la importacion en curso (o la ultima).
        app.MapGet("/api/importaciones/aba/estado",
            Function()
                If Not Sesion.EsIntegracion Then
                    Return Results.Json(New ErrorResponseDTO _
                        With {.Mensaje = "Solo con el token de servidor o desde el Panel."},
                        statusCode:=403)
                End If
                ' The copy is built under the lock, and ToList gives new lists. Serialising the
                ' response after the lock is released therefore does not race with Escribir
                ' appending lines.
                SyncLock _candado
                    Return Results.Ok(New EstadoImportacionAbaDTO With {
                        .Id = _actual.Id, .Estado = _actual.Estado, .Paso = _actual.Paso,
                        .Esquema = _actual.Esquema, .EmpresaId = _actual.EmpresaId,
                        .Archivo = _actual.Archivo, .SoloAnalizar = _actual.SoloAnalizar,
                        .Inicio = _actual.Inicio, .Fin = _actual.Fin,
                        .Errores = _actual.Errores.ToList(), .Reporte = _actual.Reporte.ToList(),
                        .ArchivoReporte = _actual.ArchivoReporte
                    })
                End SyncLock
            End Function)

    End Sub

#Region "Lanzar"

    ''' <summary>
    ''' Validates the request, resolves the company, claims the single run slot and starts Correr.
    ''' It returns 202 at once with the id to poll.
    ''' </summary>
    Private Function Lanzar(req As ImportarAbaRequestDTO, app As WebApplication) As IResult

        If Not Sesion.EsIntegracion Then
            Return Results.Json(New ErrorResponseDTO _
                With {.Mensaje = "Importar es tecnico: se lanza con el token de servidor o desde el Panel, no con un usuario."},
                statusCode:=403)
        End If

        ' El importador corre en el servidor de Windows, donde vive su Python.
        If Not OperatingSystem.IsWindows() Then
            Return Results.BadRequest(New ErrorResponseDTO _
                With {.Mensaje = "El importador de ABA corre en el servidor de Windows (lleva su Python)."})
        End If

        ' req?.Archivo tolerates a null request here; surrounding spaces are removed before the
        ' empty check.
        Dim archivo = If(req?.Archivo, "").Trim()
        If archivo = "" Then
            Return Results.BadRequest(New ErrorResponseDTO _
                With {.Mensaje = "Falta Archivo: la ruta del .mdb vista desde el servidor."})
        End If
        ' Meses = 0 or ValorMinimo = -1 is rejected. Meses = 1 with ValorMinimo = 0 passes.
        If req.Meses < 1 OrElse req.ValorMinimo < 0 Then
            Return Results.BadRequest(New ErrorResponseDTO _
                With {.Mensaje = "Revisa la regla de basura: ValorMinimo >= 0 y Meses >= 1."})
        End If

        ' Mejor decirlo aqui que dejar que reviente al abrir el archivo: la causa
        ' mas usual es una unidad de red -> el servicio corre como SYSTEM y ahi
        ' no existe una unidad que alguien mas esta manteniendo conectada.
        If archivo.Length >= 2 AndAlso archivo(1) = ":"c AndAlso
           Not Directory.Exists(archivo.Substring(0, 2) & "\") Then
            ' For "Z:\ABA\ABA2006.MDB" the check looks for "Z:\". A UNC path such as
            ' \\equipo\recurso\... has '\' at index 1 and skips this branch.
            Return Results.BadRequest(New ErrorResponseDTO With {
                .Mensaje = $"La unidad {archivo.Substring(0, 2)} no existe para el servicio: " &
                    "una unidad conectada es de la sesion de Windows de quien la conecto, " &
                    "y el servicio corre como SYSTEM. Usa la ruta de red " &
                    "(\\equipo\recurso\ABA2006.MDB) con UsuarioRed y ClaveRed."})
        End If

        ' La empresa es la primera de tes_empresas: es de un solo renglon.
        Dim esquema = If(Sesion.Actual.EsquemaEmpresa, "")
        ' The company is resolved before the lock is taken, so a database failure returns 400
        ' without touching _actual.
        Dim empresaId As Integer
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmdEmp = New NpgsqlCommand("SELECT MIN(id) FROM tes_empresas", cn)
                    Dim o = cmdEmp.ExecuteScalar()
                    empresaId = If(o Is Nothing OrElse IsDBNull(o), 0, Convert.ToInt32(o))
                End Using
            End Using
        Catch ex As Exception
            Return Results.BadRequest(New ErrorResponseDTO _
                With {.Mensaje = "No se pudo leer la empresa: " & ex.Message})
        End Try
        ' 0 means MIN returned NULL, which happens when tes_empresas is empty.
        If empresaId = 0 Then
            Return Results.BadRequest(New ErrorResponseDTO _
                With {.Mensaje = $"La empresa (esquema '{esquema}') no tiene renglon en tes_empresas."})
        End If

        ' The port is resolved here because Correr never receives app. The value travels into the
        ' task as a parameter.
        Dim puerto = PuertoHttpPropio(app)

        ' Una importacion a la vez.
        SyncLock _candado
            ' Testing and replacing under one lock means two simultaneous POSTs cannot both start.
            ' The second one gets 409 with the running id.
            If _actual.Estado = "CORRIENDO" Then
                Return Results.Json(New ErrorResponseDTO With {
                    .Mensaje = $"Ya hay una importacion corriendo (id {_actual.Id}, desde {FormatoPos.Fecha(_actual.Inicio, True)}). Consulta /api/importaciones/aba/estado."},
                    statusCode:=409)
            End If
            ' The Id is local time to the second in the form yyyyMMdd-HHmmss. It also names the
            ' log file and is passed to the reconciliation calls as the run id.
            _actual = New EstadoImportacionAbaDTO With {
                .Id = Date.Now.ToString("yyyyMMdd-HHmmss"),
                .Estado = "CORRIENDO",
                .Esquema = esquema,
                .EmpresaId = empresaId,
                .Archivo = archivo,
                .SoloAnalizar = req.SoloAnalizar,
                .Inicio = Date.Now
            }
            ' The log lives next to aba-copia in CarpetaTrabajo. Escribir creates the folder if
            ' needed.
            _actual.ArchivoReporte = Path.Combine(CarpetaTrabajo, $"aba-{_actual.Id}.log")
        End SyncLock

        ' Captured in a local so the closure keeps this run's object even after _actual is
        ' replaced later.
        Dim estado = _actual
        ' Fire-and-forget: nothing awaits the task. Correr catches its own exceptions and records
        ' them as FALLO in the state.
        Task.Run(Sub() Correr(estado, req, puerto))

        ' 202 Accepted, with the id and the URL to poll for progress.
        Return Results.Json(New With {.id = estado.Id, .estado = estado.Estado,
                                      .empresaId = empresaId, .esquema = esquema,
                                      .consultar = "/api/importaciones/aba/estado"}, statusCode:=202)
    End Function

#End Region

#Region "Puerto"

    ''' <summary>
    ''' El puerto HTTP en el que escucha el propio proceso, salido de sus
    ''' direcciones. El importador conversa con el Panel por ahi.
    ''' </summary>
    Private Function PuertoHttpPropio(app As WebApplication) As Integer
        Try
            Dim feature = app.Services.GetRequiredService(Of Microsoft.AspNetCore.Hosting.Server.IServer)().
                Features.Get(Of Microsoft.AspNetCore.Hosting.Server.Features.IServerAddressesFeature)()
            Dim addrs = feature?.Addresses
            If addrs IsNot Nothing Then
                For Each a In addrs
                    If a.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                        Dim u As Uri = Nothing
                        If Uri.TryCreate(a.Replace("://+", "://localhost").Replace("://*", "://localhost"),
                                         UriKind.Absolute, u) Then Return u.Port
                    End If
                Next
            End If
        Catch
            ' sin direcciones, el de siempre
        End Try
        ' Used when there is no address feature, no http address or an exception occurs.
        Return 5080
    End Function

#End Region

#Region "Corrida"

    ''' <summary>
    ''' Appends the line to the in-memory report under the lock, then to the log file outside it. A
    ''' file error loses the line only from the file.
    ''' </summary>
    Private Sub Escribir(t As EstadoImportacionAbaDTO, linea As String)
        SyncLock _candado
            t.Reporte.Add(linea)
        End SyncLock
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(t.ArchivoReporte))
            File.AppendAllText(t.ArchivoReporte, linea & Environment.NewLine)
        Catch
            ' que la bitacora falte no justifica tirar la corrida
        End Try
    End Sub

    ''' <summary>
    ''' Sets the final state and end time. Paso is cleared, so the estado endpoint shows no step
    ''' once a run has ended, whatever the outcome.
    ''' </summary>
    Private Sub Terminar(t As EstadoImportacionAbaDTO, estado As String)
        SyncLock _candado
            t.Estado = estado
            t.Fin = Date.Now
            t.Paso = ""
        End SyncLock
    End Sub

    ''' <summary>
    ''' Corre la importacion en segundo plano y deja su estado y bitacora.
    ''' </summary>
    Private Sub Correr(t As EstadoImportacionAbaDTO, req As ImportarAbaRequestDTO, puerto As Integer)

        ' Times the whole run, copy included. It is reported as TIEMPO TOTAL.
        Dim cronometro = Stopwatch.StartNew()
        ' Set only for UNC paths. Finally disconnects only when UsuarioRed was also given, which
        ' is the same condition under which Conectar ran.
        Dim recurso As String = Nothing
        Dim copia As String = Nothing

        Try
            Escribir(t, $"Importacion ABA por el API -- {t.Archivo} -> esquema '{t.Esquema}', empresa id {t.EmpresaId}" &
                        If(req.SoloAnalizar, "   [SOLO ANALIZAR: no se escribe nada]", ""))
            Escribir(t, $"Iniciada {FormatoPos.FechaHora(Date.Now)}")
            Escribir(t, "")

            If t.Archivo.StartsWith("\\") Then
                ' Reduces the path to the share root, which is what Conectar and Desconectar take.
                recurso = RecursoDeRed(t.Archivo)
                If Not String.IsNullOrWhiteSpace(req.UsuarioRed) Then
                    Conectar(recurso, req.UsuarioRed, req.ClaveRed)
                    Escribir(t, $"Conectado a {recurso} como {req.UsuarioRed}.")
                End If
            End If
            ' Checked after connecting, so a share that needs the given credentials is visible by
            ' this point.
            If Not File.Exists(t.Archivo) Then
                Throw New IO.FileNotFoundException("El servidor no ve el archivo " & t.Archivo &
                    ". Revisa la ruta, el recurso compartido y el usuario de red.")
            End If

            ' Un .mdb en red es lento. Se copia una sola vez al disco del
            ' servidor y se trabaja sobre esa copia.
            If ((req.SoloFotos OrElse req.SoloExistencias OrElse req.SoloSaldos) AndAlso
               Path.GetFullPath(t.Archivo).StartsWith(Path.GetFullPath(CarpetaTrabajo),
                                                      StringComparison.OrdinalIgnoreCase)) OrElse
               Path.GetFullPath(t.Archivo).StartsWith(Path.GetFullPath(Path.Combine(CarpetaTrabajo, "aba-copia")) & Path.DirectorySeparatorChar,
                                                      StringComparison.OrdinalIgnoreCase) Then
                ' Ya es la copia que dejo la corrida anterior en esta misma
                ' carpeta (en aba-copia, tambien en la importacion completa):
                ' no se vuelve a copiar.
                copia = t.Archivo
                ' For the partial modes, any path under CarpetaTrabajo counts as an existing copy.
                ' For the full import, only paths inside aba-copia count. With work folder W,
                ' W\aba-copia\A.mdb is reused in every mode, while W\A.mdb is reused only for
                ' photos, stock or balances.
                Escribir(t, "Se usa la copia del .mdb que dejo la importacion anterior: " & copia)
            Else
                ' Removing the whole folder leaves exactly one .mdb in aba-copia. The fotos,
                ' existencias and saldos endpoints take the first *.mdb they find there, so a
                ' leftover file could be picked instead of this copy. A leftover .mdb with another
                ' name stops the run; FileMode.Create below still overwrites a file of the same name.
                SyncLock _candado
                    ' Lets the estado endpoint show that the run is copying.
                    t.Paso = "Copiando el archivo al servidor"
                End SyncLock
                Dim carpetaCopia = Path.Combine(CarpetaTrabajo, "aba-copia")
                Try
                    ' A failed delete, for example a file held open, is ignored. CreateDirectory
                    ' then finds the folder present, and the loop below removes .mdb files with
                    ' other names.
                    If Directory.Exists(carpetaCopia) Then Directory.Delete(carpetaCopia, recursive:=True)
                Catch
                End Try
                Directory.CreateDirectory(carpetaCopia)
                copia = Path.Combine(carpetaCopia, Path.GetFileName(t.Archivo))
                ' Only names that differ from the new copy are deleted; a same-name file is
                ' truncated by FileMode.Create.
                For Each viejo In Directory.GetFiles(carpetaCopia, "*.mdb")
                    If Not String.Equals(Path.GetFileName(viejo), Path.GetFileName(copia), StringComparison.OrdinalIgnoreCase) Then
                        File.Delete(viejo)
                    End If
                Next
                Dim sw = Stopwatch.StartNew()
                Dim bytes As Long
                ' FileShare.ReadWrite and FileShare.Delete let the source be read while ABA or
                ' another process still has it open. Both streams and CopyTo use 4 MiB buffers.
                Using origen = New FileStream(t.Archivo, FileMode.Open, FileAccess.Read,
                                              FileShare.ReadWrite Or FileShare.Delete, 4 * 1024 * 1024)
                    Using destino = New FileStream(copia, FileMode.Create, FileAccess.Write,
                                                   FileShare.None, 4 * 1024 * 1024)
                        origen.CopyTo(destino, 4 * 1024 * 1024)
                        ' Bytes are taken from the destination length after the copy, so the log
                        ' reports what actually landed on disk.
                        bytes = destino.Length
                    End Using
                End Using
                sw.Stop()
                ' Example: 200 MiB in 8 s logs 200 MB, 25.0 MB/s and 200 Mbps. The 0.001 s floor
                ' avoids dividing by zero on an instant copy.
                Dim mb = bytes / (1024 * 1024)
                Escribir(t, $"Copia de {Path.GetFileName(t.Archivo)}: {mb:N0} MB en {ImportacionAba.Tiempo(sw.Elapsed)} " &
                            $"({mb / Math.Max(sw.Elapsed.TotalSeconds, 0.001):N1} MB/s, {mb * 8 / Math.Max(sw.Elapsed.TotalSeconds, 0.001):N0} Mbps)")
            End If

            ' El importador escribe a traves del Panel, por el puerto HTTP del
            ' propio proceso.
            Dim panel As New PanelApi(puerto, t.Esquema, t.EmpresaId)
            ' The importer reads the local copy but receives the original file name and path.
            ' ResolverCarpetaFotos therefore looks for photos relative to where the file really
            ' lives. Its callbacks feed Escribir and Paso under the lock.
            Dim importador As New ImportacionAba(panel, t.EmpresaId, copia,
                Path.GetFileName(t.Archivo), ImportacionAba.ResolverCarpetaFotos(t.Archivo, req.CarpetaFotos),
                req.ValorMinimo, req.Meses, req.UnirEtiquetas) With {
                .AlEscribir = Sub(l) Escribir(t, l),
                .AlEstado = Sub(s)
                                SyncLock _candado
                                    t.Paso = s
                                End SyncLock
                            End Sub
            }

            ' El cuadre de existencias contra la foto de ABA: se calculan las
            ' diferencias y, si se pide, se aplican.
            If req.SoloExistencias Then
                ' The modes are checked in the order stock, balances, photos. Each endpoint sets
                ' one flag, but a body posted to the full import may set several, and then the
                ' first one checked wins.
                Escribir(t, If(req.AplicarCuadre,
                    "CUADRE DE EXISTENCIAS contra la foto de ABA (se APLICA).",
                    "CUADRE DE EXISTENCIAS contra la foto de ABA: VISTA PREVIA, no se escribe nada."))
                SyncLock _candado
                    t.Paso = "Existencias"
                End SyncLock
                Dim resumen As String
                Try
                    ' The run Id goes to CuadrarExistencias to identify this run.
                    resumen = importador.CuadrarExistencias(req.AplicarCuadre, req.CeroAusentes, t.Id)
                Catch ex As Exception
                    ' An exception is turned into a summary starting with "ERROR", so it follows
                    ' the same path as an error summary returned by the method itself.
                    resumen = "ERROR - " & ex.GetBaseException().Message
                End Try
                Escribir(t, "Existencias: " & resumen)
                Escribir(t, $"TIEMPO TOTAL: {ImportacionAba.Tiempo(cronometro.Elapsed)}")
                ' Whether the run has errors is decided only by this case-insensitive prefix of
                ' the summary.
                If resumen.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                    SyncLock _candado
                        t.Errores.Add(resumen)
                    End SyncLock
                End If
                Terminar(t, If(resumen.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase),
                               "CON_ERRORES", "TERMINADA"))
                ' Returning inside the Try still runs Finally, so the network share is
                ' disconnected.
                Return
            End If

            ' El cuadre de la cartera (CxC y CxP) contra la foto de ABA. Mismo
            ' modelo que existencias: se calculan las diferencias y, si se pide,
            ' se aplican.
            If req.SoloSaldos Then
                Escribir(t, If(req.AplicarCuadre,
                    "CARTERA (CxC y CxP) contra la foto de ABA (se APLICA).",
                    "CARTERA (CxC y CxP) contra la foto de ABA: VISTA PREVIA, no se escribe nada."))
                SyncLock _candado
                    t.Paso = "Cartera"
                End SyncLock
                Dim resumen As String
                Try
                    ' Same model as stock: AplicarCuadre chooses between writing and preview, and
                    ' the run Id identifies the run.
                    resumen = importador.CuadrarSaldos(req.AplicarCuadre, t.Id)
                Catch ex As Exception
                    resumen = "ERROR - " & ex.GetBaseException().Message
                End Try
                Escribir(t, "Cartera: " & resumen)
                Escribir(t, $"TIEMPO TOTAL: {ImportacionAba.Tiempo(cronometro.Elapsed)}")
                If resumen.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                    SyncLock _candado
                        t.Errores.Add(resumen)
                    End SyncLock
                End If
                Terminar(t, If(resumen.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase),
                               "CON_ERRORES", "TERMINADA"))
                Return
            End If

            ' Solo las fotos.
            If req.SoloFotos Then
                Escribir(t, "Carpeta de fotos: " & If(importador.CarpetaFotos = "", "(no se encontro)", importador.CarpetaFotos))
                SyncLock _candado
                    t.Paso = "Fotos"
                End SyncLock
                ' Unlike the two reconciliations, this call has no inner Try. An exception from it
                ' reaches the outer Catch and ends the run as FALLO instead of CON_ERRORES.
                Dim resumenFotos = importador.CargarSoloFotos()
                Escribir(t, "21 Fotos: " & resumenFotos)
                Escribir(t, $"TIEMPO TOTAL: {ImportacionAba.Tiempo(cronometro.Elapsed)}")
                If resumenFotos.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then
                    SyncLock _candado
                        t.Errores.Add(resumenFotos)
                    End SyncLock
                End If
                Terminar(t, If(resumenFotos.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase),
                               "CON_ERRORES", "TERMINADA"))
                Return
            End If

            ' Full import: analysis runs first and produces the warnings, the suggested decisions
            ' and a CarpetaSql folder.
            Dim analisis = importador.Analizar()

            Dim advert = ImportacionAba.TextoAdvertencias(analisis)
            If advert <> "" Then
                Escribir(t, "")
                ' Each warning line is logged separately. CR characters are removed before
                ' splitting on LF, so CRLF text does not leave stray characters.
                For Each l In advert.Replace(vbCr, "").Split(ChrW(10))
                    Escribir(t, l)
                Next
            End If

            ' Starts from the suggested decisions. AlmacenPrincipal and Fusiones from the request
            ' override them only when sent.
            Dim dec = ImportacionAba.DecisionesSugeridas(analisis)
            If Not String.IsNullOrWhiteSpace(req.AlmacenPrincipal) Then
                ' The match is trimmed and case-insensitive. " alm1 " matches ABA's "ALM1", and
                ' dec stores "ALM1" as ABA spells it. An unknown code throws and lists the valid
                ' codes, so the run ends as FALLO before anything is written.
                If analisis.FilasAlmacen Is Nothing OrElse Not analisis.FilasAlmacen.Any(
                    Function(f) String.Equals(f.Codigo, req.AlmacenPrincipal.Trim(), StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidOperationException($"AlmacenPrincipal '{req.AlmacenPrincipal}' no esta entre los almacenes de ABA: " &
                        If(analisis.FilasAlmacen IsNot Nothing, String.Join(", ", analisis.FilasAlmacen.Select(Function(f) f.Codigo)), "(el archivo no trae almacenes)"))
                End If
                dec.AlmacenPrincipal = analisis.FilasAlmacen.First(
                    Function(f) String.Equals(f.Codigo, req.AlmacenPrincipal.Trim(), StringComparison.OrdinalIgnoreCase)).Codigo
            End If
            If req.Fusiones IsNot Nothing Then
                ' When sent, the caller's list replaces the suggested fusions entirely. Each pair
                ' is (orphan list id, official list id).
                dec.Fusiones = req.Fusiones.Select(Function(f) (f.Huerfana, f.Oficial)).ToList()
            End If

            Escribir(t, "")
            If analisis.AlmacenExistente IsNot Nothing Then
                Escribir(t, $"Decision: el almacen {dec.AlmacenPrincipal} de ABA sustituye a {analisis.AlmacenExistente.Codigo} ({analisis.AlmacenExistente.Nombre}); " &
                         $"ABA trae {analisis.FilasAlmacen.Count}: {String.Join(", ", analisis.FilasAlmacen.Select(Function(f) $"{f.Codigo} ({f.Existencias:N0} exist.)"))}")
            End If
            ' Log only: each fused orphan id is shown by its code, and its target by the code of
            ' the matching empty list, which is blank if none matches.
            If analisis.PideFusion Then
                Escribir(t, "Decision: listas huerfanas " & String.Join(", ", analisis.ListasHuerfanas.Select(Function(h) h.Codigo)) &
                         If(dec.Fusiones.Count = 0, " -- no se fusiona ninguna.",
                            " -- se fusionan: " & String.Join(", ", dec.Fusiones.Select(Function(f) $"{analisis.ListasHuerfanas.First(Function(h) h.Id = f.Item1).Codigo}->{analisis.ListasVacias.FirstOrDefault(Function(v) v.Id = f.Item2)?.Codigo}"))))
            End If

            ' Preview ends here after the analysis. The SQL folder it produced is removed, and a
            ' failed delete is ignored.
            If req.SoloAnalizar Then
                Escribir(t, "")
                Escribir(t, $"SOLO ANALIZAR: no se escribio nada. Tiempo: {ImportacionAba.Tiempo(cronometro.Elapsed)}")
                Try
                    Directory.Delete(analisis.CarpetaSql, recursive:=True)
                Catch
                End Try
                Terminar(t, "TERMINADA")
                Return
            End If

            ' Any warning blocks writing unless the caller accepted it. The run ends as CANCELADA
            ' and its SQL folder is discarded.
            If advert <> "" AndAlso Not req.AceptarAdvertencias Then
                Escribir(t, "")
                Escribir(t, "Cancelada antes de escribir nada: hay advertencias y AceptarAdvertencias = false.")
                Try
                    Directory.Delete(analisis.CarpetaSql, recursive:=True)
                Catch
                End Try
                Terminar(t, "CANCELADA")
                Return
            End If

            ' Aplicar returns the names of the failed steps. An empty list means TERMINADA.
            Dim errores = importador.Aplicar(analisis, dec)
            Escribir(t, "")
            Escribir(t, $"TIEMPO TOTAL: {ImportacionAba.Tiempo(cronometro.Elapsed)}")
            Escribir(t, If(errores.Count = 0, "Sin errores.", $"CON ERRORES en: {String.Join(", ", errores)}"))
            ' GuardarEjecucion returns a line, which goes into the log.
            Escribir(t, importador.GuardarEjecucion(analisis, errores))

            SyncLock _candado
                ' Replaces the error list rather than appending to it.
                t.Errores = errores
            End SyncLock
            Terminar(t, If(errores.Count = 0, "TERMINADA", "CON_ERRORES"))

        Catch ex As Exception
            ' Any exception reaching here, such as a missing file, a failed copy, a bad
            ' AlmacenPrincipal or a photo load, ends the run as FALLO with its innermost message.
            Escribir(t, "")
            Escribir(t, "SE DETUVO: " & ex.GetBaseException().Message)
            SyncLock _candado
                t.Errores.Add(ex.GetBaseException().Message)
            End SyncLock
            Terminar(t, "FALLO")
        Finally
            ' Runs on every exit, including the early Returns of the partial modes and preview.
            If recurso IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(req.UsuarioRed) Then
                Desconectar(recurso)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' "\\equipo\recurso\ABA2006.MDB" splits into equipo, recurso and ABA2006.MDB, and the result
    ''' is "\\equipo\recurso". "\\equipo" alone has one part and throws.
    ''' </summary>
    Private Function RecursoDeRed(unc As String) As String
        Dim p = unc.TrimStart("\"c).Split("\"c)
        If p.Length < 2 Then Throw New ArgumentException("Ruta de red incompleta: " & unc)
        Return "\\" & p(0) & "\" & p(1)
    End Function

#End Region

End Module
End Namespace
#End If

' Registers the point-of-sale contingency HTTP API on an ASP.NET Core app. Its endpoints give a
' till the data it needs to keep selling offline, issue it a key and collect its state and
' diagnostics, and they let reviewers reconcile and close out what happened. Mapear must run
' during startup, before the app serves requests, so the routes exist. Most handlers first call
' PermisosApi.Denegado and return its result unchanged when it is not Nothing; the body then runs
' inside Try. The only state shared across requests is the package cache, guarded by one lock
' object.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Body of the POST that issues a contingency key; both values pass straight to
''' ContingenciaVentaPos.EmitirLlave with no checks in this file.
''' </summary>
Public Class LlaveContingenciaRequestDTO
    Public Property CajaId As Integer
    Public Property Terminal As String
End Class

Public Module ContingenciaEndpoints

    ' Cache del paquete de contingencia 30 segundos, el catalogo no deberia
    ' cambiar mas frecuente y asi aliviamos consultas repetidas al perder la
    ' conexion.
    Private ReadOnly candado As New Object()
    ''' <summary>
    ''' Maps "schema|cajaId" to the UTC time the package was built and the package itself. Entries
    ''' are only overwritten and never removed, so an expired entry stays until the next miss for
    ''' the same key replaces it. Every read and write goes through candado because a plain
    ''' Dictionary is not built for concurrent access.
    ''' </summary>
    Private ReadOnly cache As New Dictionary(Of String, (DateTime, PaqueteContingenciaDTO))

    ''' <summary>
    ''' Only adds route handlers; none of the lambdas run until a matching request arrives.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' cajaId and version bind from the query string; version is the one the client already
        ' holds, which lets it skip the download when nothing changed.
        app.MapGet("/api/pos/paquete-contingencia", Function(cajaId As Integer, version As String) As IResult
                                                        ' "posVenta" gates the endpoints a till uses while
                                                        ' selling; a non-Nothing result is the ready-made
                                                        ' denial response.
                                                        Dim denegado = PermisosApi.Denegado("posVenta")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            ' Runs before the cache lookup, so a disabled till
                                                            ' is rejected even while a package for it is still
                                                            ' cached; its exception lands in the Catch as a 400.
                                                            PaqueteContingenciaPos.ExigirCajaHabilitada(cajaId)

                                                            ' La key del cache incluye el esquema activo. Sin esto una
                                                            ' caja en RP1 y otra en RPSERVER compartirian el mismo paquete
                                                            ' porque la misma CajaID puede repetirse con el mismo numero
                                                            ' en cada esquema. Cachear paquetes cruzados seria un hallazgo
                                                            ' critico de integridad.
                                                            Dim keyCache As String = Conexion.EsquemaEfectivo & "|" & cajaId

                                                            Dim paquete As PaqueteContingenciaDTO = Nothing
                                                            SyncLock candado
                                                                ' A hit needs the key present and an entry younger
                                                                ' than 30 seconds: built at 10:00:00, a request at
                                                                ' 10:00:29 reuses it, while one at 10:00:30 falls
                                                                ' through to a rebuild.
                                                                If cache.ContainsKey(keyCache) AndAlso (DateTime.UtcNow - cache(keyCache).Item1).TotalSeconds < 30 Then
                                                                    paquete = cache(keyCache).Item2
                                                                End If
                                                            End SyncLock

                                                            If paquete Is Nothing Then
                                                                ' Built outside the lock so a slow build does not
                                                                ' block other tills' lookups; two requests that miss
                                                                ' at the same time may each build, and the later
                                                                ' write replaces the earlier one.
                                                                paquete = PaqueteContingenciaPos.Construir(cajaId)
                                                                SyncLock candado
                                                                    ' The timestamp is taken after building, so the
                                                                    ' 30-second window starts when the package was
                                                                    ' ready, not when the request arrived.
                                                                    cache(keyCache) = (DateTime.UtcNow, paquete)
                                                                End SyncLock
                                                            End If

                                                            ' A null or empty version always gets the full
                                                            ' package. Only an exact, case-sensitive match with
                                                            ' the current package's Version returns the short
                                                            ' sinCambios reply. Any other value, such as an
                                                            ' older version, receives the whole package again.
                                                            If Not String.IsNullOrEmpty(version) AndAlso version = paquete.Version Then
                                                                Return Results.Ok(New With {.sinCambios = True, .version = paquete.Version})
                                                            End If

                                                            Return Results.Ok(paquete)
                                                        Catch ex As Exception
                                                            ' Every handler maps any exception to a 400 with
                                                            ' only ex.Message, so callers cannot tell a rejected
                                                            ' till from a server error by status code.
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try

                                                    End Function)

        ' Returns whatever ClientesPos.CreditoParaContingencia gives for the till; unlike the
        ' package, this result is not cached.
        app.MapGet("/api/pos/credito-contingencia", Function(cajaId As Integer) As IResult
                                                        Dim denegado = PermisosApi.Denegado("posVenta")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            Return Results.Ok(ClientesPos.CreditoParaContingencia(cajaId))
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try

                                                    End Function)

        ' Takes no parameters; the supervisor list is fetched from
        ' ClavesAutorizacionPos.SupervisoresParaContingencia on every call, with no caching.
        app.MapGet("/api/pos/claves-supervisor-contingencia", Function() As IResult
                                                                  Dim denegado = PermisosApi.Denegado("posVenta")
                                                                  If denegado IsNot Nothing Then Return denegado
                                                                  Try
                                                                      Return Results.Ok(ClavesAutorizacionPos.SupervisoresParaContingencia())
                                                                  Catch ex As Exception
                                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                  End Try

                                                              End Function)

        ' The body binds from JSON into LlaveContingenciaRequestDTO; a missing Terminal arrives as
        ' Nothing and a missing CajaId as 0.
        app.MapPost("/api/pos/contingencia/llave", Function(req As LlaveContingenciaRequestDTO) As IResult
                                                       Dim denegado = PermisosApi.Denegado("posVenta")
                                                       If denegado IsNot Nothing Then Return denegado
                                                       Try
                                                           Return Results.Ok(ContingenciaVentaPos.EmitirLlave(req.CajaId, req.Terminal))
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try

                                                   End Function)

        ' Stores the reported terminal state and answers only ok = True, so a successful call
        ' tells the caller nothing else.
        app.MapPost("/api/pos/contingencia/estado", Function(req As EstadoTerminalContingenciaDTO) As IResult
                                                        Dim denegado = PermisosApi.Denegado("posVenta")
                                                        If denegado IsNot Nothing Then Return denegado
                                                        Try
                                                            ContingenciaVentaPos.RegistrarEstadoTerminal(req)
                                                            Return Results.Ok(New With {.ok = True})
                                                        Catch ex As Exception
                                                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                        End Try
                                                    End Function)

        ' Records a terminal's diagnostic report together with Sesion.UsuarioActualID and answers
        ' ok = True.
        app.MapPost("/api/pos/contingencia/diagnostico", Function(req As DiagnosticoTerminalContingenciaDTO) As IResult
                                                             Try
                                                                 ContingenciaVentaPos.RegistrarDiagnosticoTerminal(req, Sesion.UsuarioActualID)
                                                                 Return Results.Ok(New With {.ok = True})
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        ' Review endpoints use the separate "posRevisionContingencia" permission; terminal comes
        ' from the query string and may be absent, in which case Nothing is passed on.
        app.MapGet("/api/pos/contingencia/diagnosticos", Function(terminal As String) As IResult
                                                             Dim denegadoDiag = PermisosApi.Denegado("posRevisionContingencia")
                                                             If denegadoDiag IsNot Nothing Then Return denegadoDiag
                                                             Try
                                                                 Return Results.Ok(ContingenciaVentaPos.DiagnosticosDeTerminales(terminal))
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        app.MapGet("/api/pos/contingencia/conciliacion", Function() As IResult
                                                             Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 ' Conciliar always receives Nothing here, since this
                                                                 ' route accepts no filter.
                                                                 Return Results.Ok(ContingenciaVentaPos.Conciliar(Nothing))
                                                             Catch ex As Exception
                                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                             End Try
                                                         End Function)

        app.MapPost("/api/pos/contingencia/faltantes/atender", Function(req As AtenderFaltantesRequestDTO) As IResult
                                                                   Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                                                                   If denegado IsNot Nothing Then Return denegado
                                                                   Try
                                                                       ' AtenderFaltantes receives the request body and the
                                                                       ' current user's ID, and its result is returned
                                                                       ' under the name atendidos.
                                                                       Return Results.Ok(New With {.atendidos = ContingenciaVentaPos.AtenderFaltantes(req, Sesion.UsuarioActualID)})
                                                                   Catch ex As Exception
                                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                   End Try
                                                               End Function)

        app.MapGet("/api/pos/contingencia/revisiones", Function(soloPendientes As Boolean?, tope As Integer?) As IResult
                                                           Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Try
                                                               ' Omitted query values fall back to pending-only and
                                                               ' a cap of 200: a bare /revisiones call passes
                                                               ' (True, 200), while ?soloPendientes=false&tope=50
                                                               ' passes (False, 50).
                                                               Return Results.Ok(ContingenciaVentaPos.ListarRevisiones(If(soloPendientes, True), If(tope, 200)))
                                                           Catch ex As Exception
                                                               Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                           End Try
                                                       End Function)

        ' The {id:long} route constraint means a non-numeric id does not match this route at all.
        app.MapPost("/api/pos/contingencia/revisiones/{id:long}/revisada", Function(id As Long) As IResult
                                                                               Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                                                                               If denegado IsNot Nothing Then Return denegado
                                                                               Try
                                                                                   ' A False result becomes a 400 with one fixed
                                                                                   ' message that covers both an unknown id and one
                                                                                   ' already marked; exceptions still fall through to
                                                                                   ' the Catch.
                                                                                   If Not ContingenciaVentaPos.MarcarRevisada(id, Sesion.UsuarioActualID) Then
                                                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Esa revision ya estaba atendida o no existe."})
                                                                                   End If
                                                                                   Return Results.Ok(New With {.ok = True})
                                                                               Catch ex As Exception
                                                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                               End Try
                                                                           End Function)

    End Sub

End Module
End Namespace

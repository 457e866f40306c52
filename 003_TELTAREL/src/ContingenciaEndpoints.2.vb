' Registers the POS contingency-sale HTTP endpoints: a per-register contingency package with a
' short in-memory cache and a version check, preloaded credit balances and supervisor keys, key
' issuance, terminal state reporting, and a reviewer flow for reconciling, attending missing items
' and marking reviews. Each handler first calls PermisosApi.Denegado and returns its result when
' it is not Nothing. Selling endpoints check posVenta and review endpoints check
' posRevisionContingencia. The work is delegated to PaqueteContingenciaPos, ClientesPos,
' ClavesAutorizacionPos and ContingenciaVentaPos. Any exception they throw becomes a 400 whose
' ErrorResponseDTO carries the exception message.
Option Strict On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
    ''' <summary>Flujo de contingencia de VENTA (modo pesimista): paquete sin stock, llave, conciliación (C7).</summary>
    Public Module ContingenciaEndpoints

        ' Caché breve del paquete (el POS lo consulta seguido para detectar cambios de stock/precio).
        ' Keyed por "esquema|cajaId" para no mezclar sucursales remotas que comparten API.
        Private ReadOnly candado As New Object()
        ''' <summary>
        ''' Shared by all requests and guarded by candado. Each value pairs the UTC time the package
        ''' was built with the package itself. Entries are overwritten on refresh but are not
        ''' removed anywhere here.
        ''' </summary>
        Private ReadOnly cache As New Dictionary(Of String, (Fecha As Date, Paquete As PaqueteContingenciaDTO))

        Public Sub Mapear(app As WebApplication)
            app.MapGet("/api/pos/paquete-contingencia",
                Function(cajaId As Integer, version As String) As IResult
                    Dim denegado = PermisosApi.Denegado("posVenta")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' Runs before the cache lookup, so a register that is no longer enabled is
                        ' rejected even while a fresh cached package for it exists.
                        PaqueteContingenciaPos.ExigirCajaHabilitada(cajaId)
                        ' Example: schema "A" and register 3 give the key "A|3", so the same
                        ' register id under another schema gets its own entry.
                        Dim clave = Conexion.EsquemaEfectivo & "|" & cajaId
                        Dim paquete As PaqueteContingenciaDTO = Nothing
                        SyncLock candado
                            If cache.ContainsKey(clave) Then
                                ' An entry is reused only while it is younger than 30 seconds. For
                                ' a package built at second 0, a read at second 29 reuses it and a
                                ' read at second 30 rebuilds it.
                                If (Date.UtcNow - cache(clave).Fecha).TotalSeconds < 30 Then paquete = cache(clave).Paquete
                            End If
                        End SyncLock
                        If paquete Is Nothing Then
                            ' The build runs outside the lock, so a slow build does not block
                            ' other registers. Two concurrent misses for the same key may both
                            ' build, and the later write wins.
                            paquete = PaqueteContingenciaPos.Construir(cajaId)
                            SyncLock candado
                                cache(clave) = (Date.UtcNow, paquete)
                            End SyncLock
                        End If
                        ' Si el llamador ya tiene esta versión, avisamos y no reenviamos el paquete (costoso).
                        If Not String.IsNullOrEmpty(version) AndAlso version = paquete.Version Then
                            ' Reached only when the caller sent a non-empty version equal to the
                            ' current one. A null or empty version always falls through to the
                            ' full package.
                            Return Results.Ok(New With {.Igual = True, .Version = paquete.Version})
                        End If
                        Return Results.Ok(paquete)
                    Catch ex As Exception
                        ' The cache is written only after a successful build, so a failed enabling
                        ' check or build caches nothing.
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Saldos de crédito para contingencia, precargados UNA vez (C4).
            app.MapGet("/api/pos/credito-contingencia",
                Function(cajaId As Integer) As IResult
                    Dim denegado = PermisosApi.Denegado("posVenta")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        Return Results.Ok(ClientesPos.CreditoParaContingencia(cajaId))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Claves de supervisor para autorizar cancelar/cambiar precio con contingencia activa.
            app.MapGet("/api/pos/claves-supervisor-contingencia",
                Function() As IResult
                    Dim denegado = PermisosApi.Denegado("posVenta")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        Return Results.Ok(ClavesAutorizacionPos.SupervisoresParaContingencia())
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' ── Flujo contingencia legacy (llave/estado/conciliación sobre la copia local) ──
            app.MapPost("/api/pos/contingencia/llave",
                Function(req As LlaveContingenciaRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posVenta")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' Only CajaId and Terminal are taken from the request. The key is returned
                        ' exactly as EmitirLlave produces it.
                        Return Results.Ok(ContingenciaVentaPos.EmitirLlave(req.CajaId, req.Terminal))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapPost("/api/pos/contingencia/estado",
                Function(req As EstadoTerminalContingenciaDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posVenta")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' The caller gets a fixed OK acknowledgement rather than any stored data.
                        ContingenciaVentaPos.RegistrarEstadoTerminal(req)
                        Return Results.Ok(New With {.OK = True})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapGet("/api/pos/contingencia/conciliacion",
                Function() As IResult
                    Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' Conciliar receives Nothing, so the caller cannot pass a filter here.
                        Return Results.Ok(ContingenciaVentaPos.Conciliar(Nothing))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Atender/validar los artículos faltantes de una venta por contingencia:
            ' descuenta stock y registra transferencia+entrega en la(s) sucursal(es) origen.
            app.MapPost("/api/pos/contingencia/faltantes/atender",
                Function(req As AtenderFaltantesRequestDTO) As IResult
                    Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' The current user from Sesion is passed as the one attending the items.
                        ' Whatever AtenderFaltantes returns is wrapped as Aplicados.
                        Return Results.Ok(New With {.Aplicados = ContingenciaVentaPos.AtenderFaltantes(req, Sesion.UsuarioActualID)})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Bandeja del revisor: ventas re-conciliadas desde contingencia (no atendidas).
            app.MapGet("/api/pos/contingencia/revisiones",
                Function(soloPendientes As Boolean?, tope As Integer?) As IResult
                    Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' Omitted query values default to pending-only and a limit of 200. A call
                        ' with no parameters becomes ListarRevisiones(True, 200), and tope=50
                        ' alone becomes ListarRevisiones(True, 50).
                        Return Results.Ok(ContingenciaVentaPos.ListarRevisiones(soloPendientes.GetValueOrDefault(True), tope.GetValueOrDefault(200)))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Marca una revision (item de contingencia) como atendida.
            app.MapPost("/api/pos/contingencia/revisiones/{id:long}/revisada",
                Function(id As Long) As IResult
                    Dim denegado = PermisosApi.Denegado("posRevisionContingencia")
                    If denegado IsNot Nothing Then Return denegado
                    Try
                        ' A False result covers both an already attended review and a missing one.
                        ' It is answered with a fixed 400 message rather than an exception.
                        If Not ContingenciaVentaPos.MarcarRevisada(id, Sesion.UsuarioActualID) Then
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Esa revision ya estaba atendida o no existe."})
                        End If
                        Return Results.Ok(New With {.OK = True})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)
        End Sub

    End Module

    ''' <summary>
    ''' Request body for the key endpoint, naming the register and the terminal that asks for a
    ''' contingency key.
    ''' </summary>
    Public Class LlaveContingenciaRequestDTO
        Public Property CajaId As Integer
        Public Property Terminal As String
    End Class

End Namespace

Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Los canales de sincronizacion bajo /api/sync.
''' 
''' El sitio manda y el central contesta. La logica esta en SincronizacionPos y sus
''' vecinos; aqui solo se recibe el sobre HTTP, se comprueba el token del sitio o el
''' permiso del usuario y se devuelve el resultado.
'''</summary>
Public Module SincronizacionEndpoints
    Public Sub Mapear(ByVal app As WebApplication)
        app.MapPost("/api/sync/hola",
        Function(sobre As SobreSyncDTO, ctx As HttpContext) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(sobre, sitio)
            If denegado IsNot Nothing Then Return denegado
            'Apuntar la IP desde la que conecta el sitio, para saber donde esta.
            Try
                SincronizacionPos.AnotarIpSitio(sitio.Id, If(ctx.Connection.RemoteIpAddress?.MapToIPv4().ToString(), ""))
            Catch
            End Try
            SincronizacionPos.MarcarConexion(sitio.Id, False, False, Nothing)
            'El sitio recibe su identidad (empresa y sucursales) para que su operador
            'no tenga que escribir ningun id.
            Dim ident = SincronizacionPos.IdentidadDeSitioRemoto(sitio.Id)
            Return Results.Ok(New RespuestaHolaDTO With {
                .Ok = True,
                .SitioNombre = sitio.Nombre,
                .IntervaloSegundos = sitio.IntervaloSegundos,
                .VersionCentral = "3.760",
                .EmpresaId = ident.EmpresaId,
                .EmpresaNombre = ident.Empresa,
                .Sucursales = ident.SucursalIds,
                .SucursalNombre = ident.Sucursal
            })
        End Function)

        app.MapPost("/api/sync/subir",
        Function(sobre As SobreSyncDTO) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(sobre, sitio)
            If denegado IsNot Nothing Then Return denegado
            If sobre.Paquete Is Nothing Then Return Results.Ok(New ResultadoSyncDTO())

            Try
                Dim res = SincronizacionPos.AplicarPaquete(sobre.Paquete, SincronizacionPos.ModoAplicacion.Hechos)
                'Se guardan las marcas de lo que el sitio ya subio, para no pedirlo de nuevo.
                Using conn = Conexion.ObtenerConexion()
                    conn.Open()
                    For Each kv In res.Marcas
                        SincronizacionPos.GuardarMarca(conn, sitio.Id, kv.Key, "SUBE", kv.Value, 0)
                    Next
                End Using
                'Se reconstruyen las proyecciones de los documentos que entraron.
                SincronizacionPos.ReconstruirProyecciones(sitio.Id, res.DocumentosAplicados)
                SincronizacionPos.MarcarConexion(sitio.Id, True, False, "")
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR", "OK", res.Aplicados,
                    "Aplicados " & res.Aplicados & ", ya estaban " & res.Omitidos & ".")
                Return Results.Ok(res)
            Catch ex As Exception
                Dim msg = SincronizacionPos.ExplicarFalloAlAplicar(ex, sobre.Paquete)
                'El paquete que no se pudo aplicar se pone en cuarentena y el fallo queda
                'anotado en la bitacora y en la conexion del sitio.
                Try
                    SincronizacionPos.GuardarEnCuarentena(sitio.Id, "RECIBIR", sobre.Paquete, msg)
                    SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR", "ERROR", 0, msg)
                    SincronizacionPos.MarcarConexion(sitio.Id, False, False, msg)
                Catch inner As Exception
                    'Si no se pudo dejar constancia, se registra en el diario de la
                    'aplicacion.
                    Log.Error(inner, "No se pudo dejar constancia del fallo de sincronizacion del sitio {Sitio}; se contesta igual.", sitio.Id)
                End Try
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = msg}, statusCode:=500)
            End Try
        End Function)

        'Los borrados que manda el sitio. Se guarda la marca mas alta aplicada, para no
        'pedirlos de nuevo en el siguiente envio.
        app.MapPost("/api/sync/subir-borrados",
        Function(sobre As SobreSyncDTO) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(sobre, sitio)
            If denegado IsNot Nothing Then Return denegado
            If sobre.Paquete Is Nothing Then Return Results.Ok(New ResultadoSyncDTO())

            Try
                Dim res = SincronizacionVersiones.AplicarBorrados(sitio.Id, sobre.Paquete)
                Dim maximo As Long = 0
                If res.Marcas.TryGetValue("sync_borrados", maximo) Then
                    Using conn = Conexion.ObtenerConexion()
                        conn.Open()
                        SincronizacionPos.GuardarMarca(conn, sitio.Id, "sync_borrados", "SUBE", maximo, 0)
                    End Using
                End If
                If res.DocumentosAplicados.Count > 0 Then
                    SincronizacionPos.ReconstruirProyecciones(sitio.Id, res.DocumentosAplicados)
                End If
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR_BORRADOS", "OK", res.Aplicados,
                    "Borrados " & res.Aplicados & ", sin borrar " & res.Omitidos & ".")
                Return Results.Ok(res)
            Catch ex As Exception
                Dim msg = SincronizacionPos.ExplicarFalloAlAplicar(ex, sobre.Paquete)
                Try
                    SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR_BORRADOS", "ERROR", 0, msg)
                Catch
                End Try
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = msg}, statusCode:=500)
            End Try
        End Function)

        'Los binarios (fotos e imagenes) que manda el sitio; se aplica el que es mas
        'nuevo aqui y se salta el que no.
        app.MapPost("/api/sync/subir-binarios",
        Function(sobre As SobreSyncDTO) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(sobre, sitio)
            If denegado IsNot Nothing Then Return denegado
            If sobre.Paquete Is Nothing Then Return Results.Ok(New ResultadoSyncDTO())

            Try
                Dim res = SincronizacionVersiones.AplicarBinarios(sobre.Paquete)
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR_BINARIOS", "OK", res.Aplicados,
                    "Binarios aplicados " & res.Aplicados & ", sin fila o mas nuevos aqui " & res.Omitidos & ".")
                Return Results.Ok(res)
            Catch ex As Exception
                Dim msg = SincronizacionPos.ExplicarFalloAlAplicar(ex, sobre.Paquete)
                Try
                    SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "RECIBIR_BINARIOS", "ERROR", 0, msg)
                Catch
                End Try
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = msg}, statusCode:=500)
            End Try
        End Function)

        app.MapPost("/api/sync/existen",
        Function(sol As ExistenSolicitudDTO, ctx As HttpContext) As IResult
            If sol Is Nothing Then Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Falta el cuerpo."}, statusCode:=400)
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(New SobreSyncDTO With {.Codigo = sol.Codigo, .Token = sol.Token, .Version = VersionDelSitio(ctx)}, sitio)
            If denegado IsNot Nothing Then Return denegado

            Return Results.Ok(SincronizacionHistoria.UidsQueYaExisten(sol))
        End Function)

        'Las existencias de un articulo en los almacenes del grupo, limitadas a las
        'sucursales del sitio que pregunta.
        app.MapPost("/api/sync/existencias-grupo",
        Function(sol As ExistenciasGrupoSolicitudDTO, ctx As HttpContext) As IResult
            If sol Is Nothing OrElse String.IsNullOrWhiteSpace(sol.ArticuloCodigo) Then Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Falta la clave del articulo."}, statusCode:=400)
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(New SobreSyncDTO With {.Codigo = sol.Codigo, .Token = sol.Token, .Version = VersionDelSitio(ctx)}, sitio)
            If denegado IsNot Nothing Then Return denegado

            Dim schema As String
            Using conn = Conexion.ObtenerConexion()
                conn.Open()
                Using cmd As New NpgsqlCommand("SELECT current_schema()", conn)
                    schema = Convert.ToString(cmd.ExecuteScalar())
                End Using
            End Using
            Dim ident = SincronizacionPos.IdentidadDeSitioRemoto(sitio.Id)
            Return Results.Ok(DataTableJson.AJson(ExistenciasGrupoPos.ConsultarParaSitio(sol.ArticuloCodigo.Trim(), If(sol.ArticuloDescripcion, ""), schema, ident.SucursalIds)))
        End Function)

        'El cuadre de existencias que pide el sitio; lo resuelve el central.
        app.MapPost("/api/sync/cuadre",
        Function(sol As CuadreSolicitudDTO, ctx As HttpContext) As IResult
            If sol Is Nothing Then Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Falta el cuerpo."}, statusCode:=400)
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(New SobreSyncDTO With {.Codigo = sol.Codigo, .Token = sol.Token, .Version = VersionDelSitio(ctx)}, sitio)
            If denegado IsNot Nothing Then Return denegado

            Return Results.Ok(SincronizacionHistoria.CuadrarEnCentral(sitio, sol))
        End Function)

        'INCORPORAR: el central adopta el catalogo que le manda un sitio.
        app.MapPost("/api/sync/incorporar",
        Function(sobre As SobreSyncDTO) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(sobre, sitio)
            If denegado IsNot Nothing Then Return denegado
            If sobre.Paquete Is Nothing OrElse sobre.Paquete.TotalFilas = 0 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "La estacion no mando catalogo."})

            Try
                Dim adv As String = ""
                Dim n As Integer = SincronizacionPos.AdoptarCatalogo(sobre.Paquete, adv, True)
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "INCORPORAR", "OK", n, "El central adopto el catalogo de " & sitio.Codigo & ": " & n & " fila(s). " & adv)
                Return Results.Ok(New ResultadoSyncDTO With {.Aplicados = n, .Mensaje = adv})
            Catch ex As Exception
                'El fallo queda en la bitacora y en la conexion del sitio.
                Dim msg = SincronizacionPos.ExplicarFalloAlAplicar(ex, Nothing)
                Try
                    SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "INCORPORAR", "ERROR", 0, msg)
                    SincronizacionPos.MarcarConexion(sitio.Id, False, False, msg)
                Catch inner As Exception
                    Log.Error(inner, "No se pudo dejar constancia del fallo de INCORPORAR del sitio {Sitio}; se contesta igual.", sitio.Id)
                End Try
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = ex.Message}, statusCode:=409)
            End Try
        End Function)

        'ENTREGAR-CATALOGO: esta instalacion le entrega su catalogo al central.
        app.MapPost("/api/sync/entregar-catalogo",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim adv As String = ""
                Dim n As Integer = SincronizacionAgente.EntregarCatalogoAlCentral(adv)
                Return Results.Ok(New ResultadoSyncDTO With {.Aplicados = n, .Mensaje = adv})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'MIS-PENDIENTES: los pendientes de push del sitio, hasta 50, filtrados por la
        'version que el sitio declara.
        app.MapPost("/api/sync/mis-pendientes",
        Function(sobre As SobreSyncDTO) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(sobre, sitio)
            If denegado IsNot Nothing Then Return denegado

            Try
                Return Results.Ok(SincronizacionPos.MisPendientesPush(sitio.Id, 50, sobre.Version))
            Catch ex As Exception
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = SincronizacionPos.ExplicarFalloAlAplicar(ex, Nothing)}, statusCode:=500)
            End Try
        End Function)

        app.MapPost("/api/sync/solicitud-subir",
        Function(dto As SobreSolicitudesDTO) As IResult
            'Las solicitudes que sube el sitio se reciben una por una; la que falla se
            'anota aparte y no detiene el resto.
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(New SobreSyncDTO With {.Codigo = dto.Codigo, .Token = dto.Token, .Version = dto.Version}, sitio)
            If denegado IsNot Nothing Then Return denegado

            Dim res As New ResultadoSolicitudesDTO
            For Each s In dto.Solicitudes
                Try
                    SolicitudesAlCentralPos.RecibirDelSitio(sitio.Id, s)
                    res.Aceptadas.Add(s.Uid)
                Catch ex As Exception
                    res.Errores(If(s.Uid, "?")) = ex.Message
                End Try
            Next
            Return Results.Ok(res)
        End Function)

        'CONFIRMAR-PUSH: el sitio confirma los pushes que aplico y rechaza los que no
        'pudo aplicar.
        app.MapPost("/api/sync/confirmar-push",
        Function(dto As ConfirmarPushDTO, ctx As HttpContext) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(New SobreSyncDTO With {.Codigo = dto.Codigo, .Token = dto.Token, .Version = VersionDelSitio(ctx)}, sitio)
            If denegado IsNot Nothing Then Return denegado

            Try
                SincronizacionPos.ConfirmarPush(sitio.Id, dto.Ids, dto.Mensajes)
                SincronizacionPos.RechazarPush(sitio.Id, dto.Errores)
                Return Results.Ok()
            Catch ex As Exception
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = SincronizacionPos.ExplicarFalloAlAplicar(ex, Nothing)}, statusCode:=500)
            End Try
        End Function)

        'ORDENES-REMOTAS: lista de las ordenes remotas; abiertas=true solo las pendientes.
        app.MapGet("/api/sync/ordenes-remotas",
        Function(abiertas As Boolean?) As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion", "invMovimiento")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(OrdenesRemotasPos.Listar(abiertas.GetValueOrDefault()))
        End Function)

        'REENVIAR-ORDEN: regresa una orden atorada a su cola para que se vuelva a mandar
        'en el siguiente ciclo.
        app.MapPost("/api/sync/ordenes-remotas/{uid}/reenviar",
        Function(uid As String) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion", "invMovimiento")
            If denegado IsNot Nothing Then Return denegado
            Try
                OrdenesRemotasPos.Reenviar(uid)
                Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True,
                    .Mensaje = "La orden se vuelve a mandar en el siguiente ciclo de la caja."})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'EMPUJAR-PRECIOS: el central encola los precios para un solo sitio.
        app.MapPost("/api/sync/empujar-precios",
        Function(dto As EmpujarPreciosRequestDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim n = SincronizacionPos.EmpujarPreciosASitio(dto.SitioCodigo)
                Dim r As New ResultadoSyncDTO
                r.Aplicados = n
                r.Mensaje = "Se encolaron los precios de " & n & " renglon(es) para " & dto.SitioCodigo & "."
                Return Results.Ok(r)
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'BAJAR: el sitio pide el paquete de catalogo que le toca desde su ultima marca.
        app.MapPost("/api/sync/bajar",
        Function(sobre As SobreSyncDTO) As IResult
            Dim sitio As SitioSyncDTO = Nothing
            Dim denegado = Autenticar(sobre, sitio)
            If denegado IsNot Nothing Then Return denegado

            Try
                Dim paquete = SincronizacionPos.ArmarPaqueteCatalogo(sitio, 0, sobre.DesdeCatalogo)
                SincronizacionPos.MarcarConexion(sitio.Id, False, True, "")
                SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "ENVIAR_CATALOGO", "OK", paquete.TotalFilas, "")
                Return Results.Ok(paquete)
            Catch ex As Exception
                Dim msg = SincronizacionPos.ExplicarFalloAlAplicar(ex, Nothing)
                Try
                    SincronizacionPos.RegistrarBitacoraSync(sitio.Id, "ENVIAR_CATALOGO", "ERROR", 0, msg)
                    SincronizacionPos.MarcarConexion(sitio.Id, False, False, msg)
                Catch inner As Exception
                    Log.Error(inner, "No se pudo dejar constancia del fallo de ENVIAR_CATALOGO del sitio {Sitio}; se contesta igual.", sitio.Id)
                End Try
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = msg}, statusCode:=500)
            End Try
        End Function)

        app.MapGet("/api/sync/sitios",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(SincronizacionPos.ObtenerSitios())
        End Function)

        'CATALOGO-TABLAS: las tablas que forman el catalogo de sincronizacion.
        app.MapGet("/api/sync/catalogo-tablas",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion", "sisEstadoSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(SincronizacionPos.TablasDeCatalogo())
        End Function)

        app.MapGet("/api/sync/hechos-tablas",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion", "sisEstadoSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(SincronizacionPos.TablasHechos.ToList())
        End Function)

        app.MapGet("/api/sync/inmediatos",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(SincronizacionVersiones.ObtenerInmediatos())
        End Function)

        app.MapPost("/api/sync/inmediatos/guardar",
        Function(dto As GuardarInmediatosRequestDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Dim msg As String = ""
            If Not SincronizacionVersiones.GuardarInmediatos(dto, msg) Then
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = msg}, statusCode:=409)
            End If
            SincronizacionPos.RegistrarBitacoraSync(0, "CONFIG_INMEDIATOS", "OK", 0, msg)
            Return Results.Ok(SincronizacionVersiones.ObtenerInmediatos())
        End Function)

        'La configuracion de las existencias del grupo, para el tablero.
        app.MapGet("/api/sync/existencias-grupo/config",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(ExistenciasGrupoConfigPos.Obtener())
        End Function)

        'Guarda la configuracion de las existencias del grupo desde el tablero.
        app.MapPost("/api/sync/existencias-grupo/config",
        Function(req As GuardarExistenciasGrupoConfigDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                ExistenciasGrupoConfigPos.Guardar(req)
            Catch ex As ArgumentException
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
            'Devuelve la configuracion ya guardada, para que el tablero se refresque sin
            'otra llamada.
            Return Results.Ok(ExistenciasGrupoConfigPos.Obtener())
        End Function)

        app.MapGet("/api/sync/estado",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(SincronizacionPos.ObtenerEstado())
        End Function)

        'TABLERO: la foto del estado de la replica. Solo lectura; la bitacora se trae
        'aparte en /api/sync/bitacora.
        app.MapGet("/api/sync/tablero",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(SincronizacionTablero.Obtener())
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'La bitacora del canal, por sitio y con un limite de filas (300 si no se indica).
        app.MapGet("/api/sync/bitacora",
        Function(sitio As String, limite As Integer?) As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(SincronizacionTablero.Bitacora(If(sitio, ""), If(limite, 300)))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        '--- sitios de sincronizacion ---

        'ACTIVAR-LOCAL: da de alta a esta misma instalacion como sitio.
        app.MapPost("/api/sync/activar-local",
        Function(dto As ActivarSitioRequestDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim codigo As String = SincronizacionPos.ActivarSitioLocal(dto.Codigo, dto.Nombre, dto.EsCentral, dto.BloqueId, dto.UrlCentral, dto.EmpresaId, dto.Sucursales, dto.Reemplazar)
                'La identidad de la instalacion cambia: lo que ya se recordaba se olvida.
                SesionEndpoints.OlvidarIdentidad()
                Return Results.Ok(New ActivarSitioResponseDTO With {.Codigo = codigo})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'IDENTIDAD-LOCAL: la empresa y las sucursales que atiende esta instalacion.
        app.MapGet("/api/sync/identidad",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(SincronizacionPos.IdentidadDeLaInstalacion())
        End Function)

        app.MapPost("/api/sync/identidad/guardar",
        Function(dto As IdentidadLocalRequestDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                SincronizacionPos.DeclararIdentidadLocal(dto.EmpresaId, dto.Sucursales)
                'La identidad de la instalacion cambia: lo que ya se recordaba se olvida.
                SesionEndpoints.OlvidarIdentidad()
                Return Results.Ok(SincronizacionPos.IdentidadDeLaInstalacion())
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'CONFIGURAR-CENTRAL: guarda los datos del central y su token para el agente.
        app.MapPost("/api/sync/configurar-central",
        Function(dto As ConfigurarCentralRequestDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                SincronizacionAgente.ConfigurarCentral(dto.Codigo, dto.Nombre, dto.Url, dto.Token)
                Return Results.Ok()
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        '--- cuarentena: donde caen los paquetes que el canal no pudo aplicar ---

        app.MapGet("/api/sync/cuarentena",
        Function(todos As Boolean?) As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(SincronizacionPos.ObtenerCuarentena(todos.HasValue AndAlso todos.Value))
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'REINTENTAR-CUARENTENA: sin id, todas las filas; con uno, esa fila.
        app.MapPost("/api/sync/cuarentena/reintentar",
        Function(id As Long?) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim r = SincronizacionPos.ReintentarCuarentena(If(id, 0))
                Return Results.Ok(New With {.aplicados = r.Item1, .pendientes = r.Item2, .filas = r.Item3})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        app.MapPost("/api/sync/cuarentena/descartar-resueltos",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Return Results.Ok(New With {.descartados = SincronizacionPos.DescartarCuarentenaResuelta(0)})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'DIAS-DE-CUARENTENA-RESUELTA: cuantos dias se conserva en cuarentena una fila ya
        'resuelta antes de descartarse.
        app.MapGet("/api/sync/cuarentena/dias",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(New With {.dias = SincronizacionPos.DiasCuarentenaResuelta(Nothing)})
        End Function)

        app.MapPost("/api/sync/cuarentena/dias",
        Function(dias As Integer) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                SincronizacionPos.GuardarDiasCuarentenaResuelta(dias)
                Return Results.Ok(New With {.dias = dias})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        '--- registro de sitios remotos ---

        'REGISTRAR-SITIO: el central da de alta un sitio remoto y devuelve su token.
        app.MapPost("/api/sync/sitios/registrar",
        Function(dto As RegistrarSitioRequestDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                'Sin sucursal fuente de precios (cero o menos), se guarda nulo.
                Dim fuente As Integer? = If(dto.SucursalFuentePrecios <= 0, CType(Nothing, Integer?), dto.SucursalFuentePrecios)
                Dim tok = SincronizacionPos.RegistrarSitioRemoto(dto.Sitio, dto.Sucursales, fuente)
                Return Results.Ok(New RegistrarSitioResponseDTO With {.Token = tok})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'Las sucursales libres de la empresa, para el registro de un sitio.
        app.MapGet("/api/sync/sucursales-libres",
        Function(empresa As Integer?) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Return Results.Ok(SincronizacionPos.SucursalesLibres(If(empresa, 0)))
        End Function)

        app.MapPost("/api/sync/sitios/{codigo}/eliminar",
        Function(codigo As String) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                SincronizacionPos.EliminarSitio(codigo)
                SesionEndpoints.OlvidarIdentidad()
                Return Results.Ok()
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'INICIALIZACION DEL SITIO: el archivo que el central entrega a un sitio nuevo,
        'como descarga; la url del central viene en la peticion.
        app.MapGet("/api/sync/inicializacion/{codigo}",
        Function(codigo As String, url As String) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim inicializacion = InicializacionSitioPos.Exportar(codigo, Sesion.NombreUsuarioActual, If(url, ""))
                Dim bytes = System.Text.Encoding.UTF8.GetBytes(InicializacionSitioPos.ATexto(inicializacion))
                Return Results.File(bytes, "application/json", "teltarel-inicializacion-" & inicializacion.SitioCodigo & ".json")
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'APLICAR INICIALIZACION: esta caja importa el archivo de inicializacion recibido.
        app.MapPost("/api/sync/inicializacion/aplicar",
        Function(req As AplicarInicializacionRequestDTO) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.Contenido) Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No llego el archivo."})
            Try
                Dim inicializacion = InicializacionSitioPos.DeTexto(req.Contenido)
                Dim res = InicializacionSitioPos.Importar(inicializacion, req.Reemplazar)
                Dim resultado As New ResultadoCicloDTO
                resultado.Ok = True
                resultado.Bajados = res.Aplicados
                resultado.Mensaje = "Esta caja nacio como '" & inicializacion.SitioCodigo & "' de " & inicializacion.EmpresaNombre & ": " & res.Aplicados & " renglones de catalogo."
                Return Results.Ok(resultado)
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        'ADOPTAR-CATALOGO: esta instalacion adopta el catalogo del central.
        app.MapPost("/api/sync/adoptar-catalogo",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Dim adv As String = ""
                Dim n As Integer = SincronizacionAgente.AdoptarCatalogoDelCentral(adv)
                Return Results.Ok(New ResultadoCicloDTO With {.Ok = True, .Bajados = n, .Mensaje = adv})
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)

        '--- el agente de sincronizacion ---

        'DESPERTAR: pide al agente que haga su ciclo cuanto antes.
        app.MapPost("/api/sync/despertar",
        Function() As IResult
            Return Results.Ok(New With {.aceptado = SincronizacionAgente.Despertar()})
        End Function)

        'CICLO: corre un ciclo del agente ahora mismo.
        app.MapPost("/api/sync/ciclo",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Dim res As ResultadoCicloDTO = Nothing
            SincronizacionAgente.Ciclo(res)
            SesionEndpoints.OlvidarIdentidad()
            Return Results.Ok(res)
        End Function)

        'VERIFICAR: prueba la conexion con el central y devuelve la razon de la falla.
        app.MapPost("/api/sync/verificar",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Dim razon As String = ""
            Return Results.Ok(New With {.Ok = SincronizacionAgente.VerificarAhora(razon), .Texto = razon})
        End Function)

        'PROBAR: saluda al central por el canal hola y devuelve su respuesta.
        app.MapPost("/api/sync/probar",
        Function() As IResult
            Dim denegado = PermisosApi.Denegado("sisEstadoSincronizacion", "sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Dim resultado = SincronizacionAgente.Saludar()
            SesionEndpoints.OlvidarIdentidad()
            Return Results.Ok(resultado)
        End Function)

        'REINICIAR-MARCAS: reinicia las marcas de un sitio en la direccion indicada.
        app.MapPost("/api/sync/sitios/{codigo}/reiniciar-marcas",
        Function(codigo As String, direccion As String) As IResult
            Dim denegado = PermisosApi.Denegado("sisSitiosSincronizacion")
            If denegado IsNot Nothing Then Return denegado
            Try
                Using conn = Conexion.ObtenerConexion()
                    conn.Open()
                    Dim sitio = SincronizacionPos.SitioPorCodigo(conn, codigo)
                    If sitio Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No existe el sitio " & codigo & "."})
                    SincronizacionPos.ReiniciarMarcas(sitio.Id, If(direccion, ""))
                End Using
                Return Results.Ok()
            Catch ex As Exception
                Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
            End Try
        End Function)
    End Sub

    ''' <summary>
    ''' La version de la base del sitio, que llega en un encabezado. Sin valor, devuelve
    ''' cadena vacia.
    ''' </summary>
    Private Function VersionDelSitio(ByVal ctx As HttpContext) As String
        If ctx Is Nothing Then Return ""
        Return ctx.Request.Headers("X-TELTAREL-Version-Sitio").ToString()
    End Function

    ''' <summary>
    ''' Valida el sobre contra el token del sitio. Si es valido, devuelve Nothing y el
    ''' sitio en el parametro; si no, el resultado de error que se contesta.
    ''' </summary>
    Private Function Autenticar(ByVal sobre As SobreSyncDTO, ByRef sitio As SitioSyncDTO) As IResult
        If sobre Is Nothing Then Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Falta el sobre."}, statusCode:=400)
        Dim schemas As String = ""
        sitio = SincronizacionPos.AutenticarSitioEnAlgunEsquema(sobre.Codigo, sobre.Token, schemas)
        If sitio Is Nothing Then
            'Si la licencia no trae el modulo MULTISITIO, se dice eso en lugar de un
            'token invalido.
            Try
                Using conn = Conexion.ObtenerConexion()
                    conn.Open()
                    If Not LicenciaPos.ModulosDisponibles(conn).Contains("MULTISITIO") Then
                        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Este TELTAREL no tiene el modulo MULTISITIO en su licencia, asi que no acepta sitios."}, statusCode:=409)
                    End If
                End Using
            Catch
            End Try
            Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Sitio o token invalidos."}, statusCode:=401)
        End If
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            If Not LicenciaPos.ModulosDisponibles(conn).Contains("MULTISITIO") Then
                Return Results.Json(New ErrorResponseDTO With {.Mensaje = "Este TELTAREL no tiene el modulo MULTISITIO en su licencia, asi que no acepta sitios."}, statusCode:=409)
            End If
        End Using
        If Not SincronizacionPos.ModeloPreciosCompatible(sobre.Version) Then
            Dim motivo = SincronizacionPos.MotivoModeloPrecios("La caja " & sitio.Nombre, sobre.Version)
            'Se apunta en el sitio el motivo igual que cualquier otro fallo, asi el
            'tablero ve por que no conecta.
            Try
                SincronizacionPos.MarcarConexion(sitio.Id, False, False, motivo)
            Catch
            End Try
            Return Results.Json(New ErrorResponseDTO With {.Mensaje = motivo}, statusCode:=409)
        End If
        Return Nothing
    End Function
End Module
End Namespace

''' <summary>
''' Lo que piden las pantallas del menu Sistema y Replica: autorizaciones y claves del supervisor,
''' bitacoras, folios, sucursales, bascula del servidor y enlaces pendientes entre empresas.
''' </summary>
Partial Public Module ClienteApi

    ''' <summary>Las autorizaciones registradas entre dos fechas; el filtro busca en su texto.</summary>
    Public Function ObtenerAutorizaciones(desde As Date, hasta As Date, filtro As String) As DataTable
        Return ApiTabla($"/api/auditoria/autorizaciones?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&filtro={Uri.EscapeDataString(If(filtro, ""))}")
    End Function

    ''' <summary>La clave del supervisor que sigue vigente (texto y hora en que se genero); Nothing si no hay.</summary>
    Public Function ObtenerClaveVigente(usuarioId As Integer) As (String, DateTime)?
        Dim r = ObtenerJsonOPcional(Of ClaveVigenteDTO)($"/api/claves-autorizacion/vigente/{usuarioId}")
        If r Is Nothing OrElse String.IsNullOrEmpty(r.Clave) Then Return Nothing
        Return (r.Clave, r.FechaGeneracion)
    End Function

    ''' <summary>Genera la clave de autorizacion del usuario; la anterior deja de valer.</summary>
    Public Function GenerarClaveAutorizacion(usuarioId As Integer) As String
        Dim r = PostearJson(Of GenerarClaveRequestDTO, ClaveGeneradaDTO)("/api/claves-autorizacion/generar",
            New GenerarClaveRequestDTO With {.UsuarioId = usuarioId})
        Return If(r?.Clave, "")
    End Function

    ''' <summary>Los valores distintos de la bitacora en el periodo, un renglon por valor con su tipo (usuario, accion, modulo, formulario).</summary>
    Public Function ObtenerValoresFiltroBitacora(desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/auditoria/bitacora-valores-filtro?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    ''' <summary>La bitacora general; un filtro Nothing no filtra.</summary>
    Public Function ObtenerBitacora(desde As Date, hasta As Date, filtro As String, usuario As String, accion As String,
                                    modulo As String, formulario As String) As DataTable
        Return ApiTabla($"/api/auditoria/bitacora?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
                        $"&filtro={Uri.EscapeDataString(If(filtro, ""))}" & ParametroOpcional("usuario", usuario) &
                        ParametroOpcional("accion", accion) & ParametroOpcional("modulo", modulo) & ParametroOpcional("formulario", formulario))
    End Function

    Public Function ObtenerProcesosEjecutados(desde As Date, hasta As Date, usuario As String) As DataTable
        Return ApiTabla($"/api/auditoria/procesos-ejecutados?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" & ParametroOpcional("usuario", usuario))
    End Function

    ''' <summary>La bitacora del canal de replica de un sitio ("" = todos), hasta el limite de renglones.</summary>
    Public Function ObtenerBitacoraReplica(sitio As String, limite As Integer) As List(Of BitacoraSyncDTO)
        Return If(ObtenerJson(Of List(Of BitacoraSyncDTO))($"/api/sync/bitacora?sitio={Uri.EscapeDataString(If(sitio, ""))}&limite={limite}"),
                  New List(Of BitacoraSyncDTO)())
    End Function

    ''' <summary>Los modulos que tienen tipos de documento (para filtrar los folios).</summary>
    Public Function ObtenerModulosDistintosTiposDocumento() As List(Of String)
        Dim r = ObtenerJson(Of ModulosResponseDTO)("/api/tipos-documento-admin/modulos")
        Return If(r?.Modulos, New List(Of String)())
    End Function

    Public Function ObtenerReporteFolios(empresaId As Integer?, sucursalId As Integer?, moduloCodigo As String,
                                         tipoDocumentoId As Integer?, soloActivas As Boolean) As DataTable
        Return ApiTabla("/api/folios/reporte?soloActivas=" & soloActivas.ToString().ToLowerInvariant() &
                        If(empresaId.HasValue, $"&empresaId={empresaId.Value}", "") &
                        If(sucursalId.HasValue, $"&sucursalId={sucursalId.Value}", "") &
                        ParametroOpcional("moduloCodigo", moduloCodigo) &
                        If(tipoDocumentoId.HasValue, $"&tipoDocumentoId={tipoDocumentoId.Value}", ""))
    End Function

    ''' <summary>Las sucursales con todos sus datos (activas e inactivas).</summary>
    Public Function ObtenerSucursalesCatalogo() As DataTable
        Return ApiTabla("/api/sucursales/catalogo")
    End Function

    ''' <summary>Alta (id 0) o cambio de una sucursal; devuelve su id.</summary>
    Public Function GuardarSucursal(id As Integer, nombre As String, domicilio As String, telefono As String, activo As Boolean,
                                    codigoPostal As String, posOcultarSinExistencia As Boolean?, bloquearVentaBajoCosto As Boolean?,
                                    redondearTotal As Boolean?, redondeoPaso As Decimal?, faltantePermitido As Decimal?,
                                    faltantePermitidoActivo As Boolean?, valeDevolucionDias As Integer?) As Integer
        Dim r = PostearJson(Of GuardarSucursalRequestDTO, IdResponseDTO)("/api/sucursales/guardar", New GuardarSucursalRequestDTO With {
            .Id = id, .Nombre = nombre, .Domicilio = domicilio, .Telefono = telefono, .Activo = activo, .CodigoPostal = codigoPostal,
            .PosOcultarSinExistencia = posOcultarSinExistencia, .BloquearVentaBajoCosto = bloquearVentaBajoCosto,
            .RedondearTotal = redondearTotal, .RedondeoPaso = redondeoPaso, .FaltantePermitido = faltantePermitido,
            .FaltantePermitidoActivo = faltantePermitidoActivo, .ValeDevolucionDias = valeDevolucionDias})
        Return If(r Is Nothing, 0, CInt(r.Id))
    End Function

    ''' <summary>La cuenta de banco por default de la sucursal; Nothing la quita.</summary>
    Public Sub AsignarBancoDeSucursal(sucursalId As Integer, repositorioBancoId As Integer?)
        PostearJson(Of Object, Object)($"/api/sucursales/{sucursalId}/banco" &
            If(repositorioBancoId.HasValue, $"?repositorioBancoId={repositorioBancoId.Value}", ""), Nothing)
    End Sub

    Public Function ObtenerEmpresasParaGrid() As DataTable
        Return ApiTabla("/api/empresas/grid")
    End Function

    ''' <summary>La bascula conectada al servidor: su configuracion y los puertos que el servidor ve.</summary>
    Public Function ObtenerBasculaServidor() As BasculaServidorEstadoDTO
        Return ObtenerJson(Of BasculaServidorEstadoDTO)("/api/bascula/estado")
    End Function

    Public Function GuardarBasculaServidor(config As BasculaServidorConfigDTO) As BasculaServidorEstadoDTO
        Return PostearJson(Of BasculaServidorConfigDTO, BasculaServidorEstadoDTO)("/api/bascula/configurar", config)
    End Function

    ''' <summary>Una lectura de la bascula del servidor para la caja que la tiene asignada.</summary>
    Public Function LeerPesoDelServidor(cajaId As Integer) As PesoBasculaDTO
        Return ObtenerJson(Of PesoBasculaDTO)($"/api/bascula/peso?cajaId={cajaId}")
    End Function

    ''' <summary>Los documentos que esperan generarse en otra empresa del grupo; estado "" = todos, empresa 0 = todas.</summary>
    Public Function ObtenerEnlacesPendientes(estado As String, empresaDestinoId As Integer) As List(Of EnlacePendienteDTO)
        Return If(ObtenerJson(Of List(Of EnlacePendienteDTO))(
            $"/api/enlaces-empresa/pendientes?estado={Uri.EscapeDataString(If(estado, ""))}&empresaDestinoId={empresaDestinoId}"),
            New List(Of EnlacePendienteDTO)())
    End Function

    ''' <summary>Genera en la empresa destino el documento del pendiente, a nombre del usuario de la sesion.</summary>
    Public Function GenerarEnlacePendiente(pendienteId As Long) As GenerarEnlaceResultadoDTO
        Return PostearJson(Of GenerarEnlaceRequestDTO, GenerarEnlaceResultadoDTO)("/api/enlaces-empresa/generar",
            New GenerarEnlaceRequestDTO With {.PendienteId = pendienteId, .UsuarioId = Sesion.UsuarioActualID})
    End Function

    Public Sub DescartarEnlacePendiente(pendienteId As Long)
        PostearJson(Of GenerarEnlaceRequestDTO, Object)("/api/enlaces-empresa/descartar",
            New GenerarEnlaceRequestDTO With {.PendienteId = pendienteId, .UsuarioId = Sesion.UsuarioActualID})
    End Sub

    ''' <summary>Guarda la politica de las cajas (faltantes, prestamo y bono).</summary>
    Public Function GuardarPoliticaCaja(politica As PoliticaCajaDTO) As ResultadoSimpleDTO
        Return PostearJson(Of PoliticaCajaDTO, ResultadoSimpleDTO)("/api/caja/politica", politica)
    End Function

    ''' <summary>Los almacenes (sucursal 0 = todas; el nombre filtra por contenido).</summary>
    Public Function ObtenerAlmacenesCatalogo(filtroSucursalId As Integer, filtroNombre As String) As DataTable
        Return ApiTabla($"/api/almacenes/catalogo?filtroSucursalId={filtroSucursalId}&filtroNombre={Uri.EscapeDataString(If(filtroNombre, ""))}")
    End Function

    Public Function ObtenerAlmacenDetalle(id As Integer) As DataTable
        Return ApiTabla($"/api/almacenes/{id}/detalle")
    End Function

    ''' <summary>Alta (Id 0) o cambio de un almacen; devuelve su id.</summary>
    Friend Function GuardarAlmacen(req As GuardarAlmacenRequestDTO) As Integer
        Dim r = PostearJson(Of GuardarAlmacenRequestDTO, IdResponseDTO)("/api/almacenes/guardar", req)
        Return If(r Is Nothing, 0, r.Id)
    End Function

    ''' <summary>Los usuarios del sistema (sin los de prueba ni los que la licencia oculta).</summary>
    Public Function ObtenerUsuariosGrid() As DataTable
        Return ApiTabla("/api/usuarios-admin/grid")
    End Function

    Public Function ObtenerEmpleadosLigables() As List(Of EmpleadoLigableDTO)
        Return If(ObtenerJson(Of List(Of EmpleadoLigableDTO))("/api/usuarios-admin/empleados-ligables"), New List(Of EmpleadoLigableDTO)())
    End Function

    ''' <summary>Las sucursales activas con el rol que el usuario tiene en cada una (0 = usuario nuevo).</summary>
    Public Function ObtenerSucursalesRolesUsuario(usuarioId As Integer) As List(Of SucursalRolDTO)
        Return If(ObtenerJson(Of List(Of SucursalRolDTO))($"/api/usuarios-admin/{usuarioId}/sucursales-roles"), New List(Of SucursalRolDTO)())
    End Function

    Public Function ObtenerAlmacenesAccesoUsuario(usuarioId As Integer) As List(Of AlmacenAccesoDTO)
        Return If(ObtenerJson(Of List(Of AlmacenAccesoDTO))($"/api/usuarios-admin/{usuarioId}/almacenes-acceso"), New List(Of AlmacenAccesoDTO)())
    End Function

    ''' <summary>Alta (Id 0) o cambio de un usuario con sus sucursales y almacenes; devuelve su id.</summary>
    Public Function GuardarUsuario(dto As UsuarioGuardarDTO) As Integer
        Dim r = PostearJson(Of UsuarioGuardarDTO, GuardarCatalogoSimpleResponseDTO)("/api/usuarios-admin/guardar", dto)
        Return If(r Is Nothing, 0, r.Id)
    End Function

    Public Function ObtenerPerfiles() As DataTable
        Return ApiTabla("/api/perfiles")
    End Function

    ''' <summary>Cada pantalla del sistema con lo que el perfil permite (0 = perfil nuevo).</summary>
    Public Function ObtenerFormulariosDePerfil(perfilId As Integer) As DataTable
        Return ApiTabla($"/api/perfiles/{perfilId}/formularios")
    End Function

    Friend Function GuardarPerfil(req As GuardarPerfilRequestDTO) As GuardarPerfilResponseDTO
        Return PostearJson(Of GuardarPerfilRequestDTO, GuardarPerfilResponseDTO)("/api/perfiles/guardar", req)
    End Function

    ''' <summary>Los permisos efectivos de una cuenta: los suyos propios y, si no tiene, los de su perfil.</summary>
    Public Function ObtenerPermisosDeUsuario(usuarioId As Integer) As DataTable
        Return ApiTabla($"/api/permisos/usuario/{usuarioId}")
    End Function

    Public Sub GuardarPermisosUsuario(usuarioId As Integer, permisos As List(Of PermisoFormularioInfo))
        PostearJson(Of GuardarPermisosUsuarioRequestDTO, Object)("/api/permisos/usuario/guardar",
            New GuardarPermisosUsuarioRequestDTO With {.UsuarioId = usuarioId, .Permisos = permisos})
    End Sub

    Public Function ObtenerEmpresaDetalle(empresaId As Integer) As DataTable
        Return ApiTabla($"/api/empresas/{empresaId}/detalle")
    End Function

    ''' <summary>Las listas de precio de la empresa (codigo y nombre).</summary>
    Public Function ObtenerListasPrecioEmpresa(empresaId As Integer) As DataTable
        Return ApiTabla($"/api/empresas/{empresaId}/listas-precio")
    End Function

    ''' <summary>Alta (Id 0) o cambio de una empresa con sus impuestos y listas; devuelve su id.</summary>
    Public Function GuardarEmpresa(dto As EmpresaGuardarDTO) As Integer
        Dim r = PostearJson(Of EmpresaGuardarDTO, GuardarCatalogoSimpleResponseDTO)("/api/empresas/guardar", dto)
        Return If(r Is Nothing, 0, r.Id)
    End Function

    Public Sub DesactivarEmpresa(empresaId As Integer)
        PostearJson(Of Object, Object)($"/api/empresas/{empresaId}/desactivar", Nothing)
    End Sub

    ''' <summary>Lo que se mandaron y recibieron las empresas hermanas; direccion ENVIADO/RECIBIDO y estado "" = todos.</summary>
    Public Function ObtenerMovimientosHermanas(direccion As String, estado As String) As List(Of MovimientoHermanaDTO)
        Return If(ObtenerJson(Of List(Of MovimientoHermanaDTO))(
            $"/api/hermanas/movimientos?direccion={Uri.EscapeDataString(If(direccion, ""))}&estado={Uri.EscapeDataString(If(estado, ""))}"),
            New List(Of MovimientoHermanaDTO)())
    End Function

    Public Function ObtenerRenglonesBandejaHermana(id As Long) As List(Of BandejaRenglonDTO)
        Return If(ObtenerJson(Of List(Of BandejaRenglonDTO))($"/api/hermanas/bandeja/{id}/renglones"), New List(Of BandejaRenglonDTO)())
    End Function

    ''' <summary>Las reglas de una hermana (por su cuenta de cliente); lo que va en Nothing no se cambia.</summary>
    Public Function GuardarConfigHermana(clienteId As Integer, vendeAlCosto As Boolean?, costoBase As String, surtidoParcial As Boolean?,
                                         pagosDesde As Date?, pagosAutomatico As Boolean?) As ResultadoSimpleDTO
        Dim ruta = $"/api/hermanas/{clienteId}/config?costoBase={Uri.EscapeDataString(If(costoBase, ""))}"
        If vendeAlCosto.HasValue Then ruta &= "&vendeAlCosto=" & vendeAlCosto.Value.ToString().ToLowerInvariant()
        If surtidoParcial.HasValue Then ruta &= "&surtidoParcial=" & surtidoParcial.Value.ToString().ToLowerInvariant()
        If pagosDesde.HasValue Then ruta &= $"&pagosDesde={pagosDesde.Value:yyyy-MM-dd}"
        If pagosAutomatico.HasValue Then ruta &= "&pagosAutomatico=" & pagosAutomatico.Value.ToString().ToLowerInvariant()
        Return PostearJson(Of Object, ResultadoSimpleDTO)(ruta, Nothing)
    End Function

    ''' <summary>Los cambios a los catalogos vigilados en el periodo; un filtro Nothing o vacio no filtra.</summary>
    Public Function ObtenerAuditoriaCatalogos(desde As Date, hasta As Date, tabla As String, usuario As String, campo As String,
                                              filtro As String, soloFueraDeLaApp As Boolean) As DataTable
        Return ApiTabla($"/api/auditoria/catalogos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" & ParametroOpcional("tabla", tabla) &
                        ParametroOpcional("usuario", usuario) & ParametroOpcional("campo", campo) & ParametroOpcional("filtro", filtro) &
                        "&soloFueraDeLaApp=" & soloFueraDeLaApp.ToString().ToLowerInvariant())
    End Function

    ''' <summary>Todos los cambios de un registro de una tabla, del mas nuevo al mas viejo.</summary>
    Public Function ObtenerHistorialCatalogo(tabla As String, registroId As String) As DataTable
        Return ApiTabla($"/api/auditoria/catalogos/historial?tabla={Uri.EscapeDataString(If(tabla, ""))}&registroId={Uri.EscapeDataString(If(registroId, ""))}")
    End Function

    ''' <summary>Las tablas, usuarios y campos con cambios en el periodo (columnas tipo, valor, etiqueta).</summary>
    Public Function ObtenerValoresFiltroAuditoriaCatalogos(desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/auditoria/catalogos/valores-filtro?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerEstadoAuditoriaCatalogos() As AuditoriaCatalogosEstadoDTO
        Return ObtenerJson(Of AuditoriaCatalogosEstadoDTO)("/api/auditoria/catalogos/estado")
    End Function

    ''' <summary>Los tipos de documento; un filtro vacio no filtra.</summary>
    Public Function ObtenerTiposDocumentoGrid(genero As String, modulo As String, texto As String) As DataTable
        Return ApiTabla("/api/tipos-documento-admin/grid?" & ParametroOpcional("filtroGenero", genero) &
                        ParametroOpcional("filtroModulo", modulo) & ParametroOpcional("filtroTexto", texto))
    End Function

    Public Function ObtenerGenerosTiposDocumento() As List(Of String)
        Return If(ObtenerJson(Of GenerosResponseDTO)("/api/tipos-documento-admin/generos")?.Generos, New List(Of String)())
    End Function

    Public Function ObtenerProcesosTiposDocumento() As List(Of String)
        Return If(ObtenerJson(Of ProcesosResponseDTO)("/api/tipos-documento-admin/procesos")?.Procesos, New List(Of String)())
    End Function

    ''' <summary>Las series de folios del tipo de documento.</summary>
    Public Function ObtenerFoliosTipoDocumento(tipoDocumentoId As Integer) As DataTable
        Return ApiTabla($"/api/tipos-documento-admin/{tipoDocumentoId}/folios")
    End Function

    ''' <summary>Alta (Id 0) o cambio de un tipo de documento; devuelve su id.</summary>
    Public Function GuardarTipoDocumento(dto As TipoDocumentoGuardarDTO) As Integer
        Dim r = PostearJson(Of TipoDocumentoGuardarDTO, GuardarCatalogoSimpleResponseDTO)("/api/tipos-documento-admin/guardar", dto)
        Return If(r Is Nothing, 0, r.Id)
    End Function

    Public Sub DesactivarTipoDocumento(id As Integer)
        PostearJson(Of Object, Object)($"/api/tipos-documento-admin/{id}/desactivar", Nothing)
    End Sub

    ''' <summary>Las solicitudes de autorizacion que el usuario de la sesion puede resolver.</summary>
    Public Function ObtenerSolicitudesPendientes() As List(Of SolicitudPendienteDTO)
        Return If(ObtenerJson(Of List(Of SolicitudPendienteDTO))("/api/solicitudes-autorizacion/pendientes"), New List(Of SolicitudPendienteDTO)())
    End Function

    ''' <summary>Aprueba la solicitud; devuelve la clave con que la caja sigue.</summary>
    Public Function AprobarSolicitud(id As Long) As String
        Return If(PostearJson(Of Object, ClaveGeneradaDTO)($"/api/solicitudes-autorizacion/{id}/aprobar", Nothing)?.Clave, "")
    End Function

    Public Sub RechazarSolicitud(id As Long, motivo As String)
        PostearJson(Of RechazarSolicitudRequestDTO, Object)($"/api/solicitudes-autorizacion/{id}/rechazar",
            New RechazarSolicitudRequestDTO With {.MotivoRechazo = motivo})
    End Sub

    ''' <summary>El soporte remoto: si esta encendido, el modo con que se entra y los equipos que se pueden ver.</summary>
    Public Function ObtenerSoporteConfig() As SoporteConfigDTO
        Return ObtenerJson(Of SoporteConfigDTO)("/api/soporte/config")
    End Function

    Public Function GuardarSoporteConfig(activo As Boolean, modoInicial As String) As SoporteConfigDTO
        Return PostearJson(Of GuardarSoporteConfigDTO, SoporteConfigDTO)("/api/soporte/config",
            New GuardarSoporteConfigDTO With {.Activo = activo, .ModoInicial = modoInicial})
    End Function

    ''' <summary>Alta (Id 0) o cambio de un equipo; una clave Nothing conserva la que tiene.</summary>
    Public Function GuardarSoporteEquipo(dto As GuardarSoporteEquipoDTO) As Integer
        Dim r = PostearJson(Of GuardarSoporteEquipoDTO, IdResponseDTO)("/api/soporte/equipos/guardar", dto)
        Return If(r Is Nothing, 0, CInt(r.Id))
    End Function

    Public Sub EliminarSoporteEquipo(id As Integer)
        PostearJson(Of Object, Object)($"/api/soporte/equipos/{id}/eliminar", Nothing)
    End Sub

    Public Function ObtenerClaveSoporte(id As Integer) As ClaveSoporteDTO
        Return ObtenerJson(Of ClaveSoporteDTO)($"/api/soporte/equipos/{id}/clave")
    End Function

    ''' <summary>El boleto de una sola vez con que el visor abre la pantalla del equipo.</summary>
    Public Function PedirBoletoSoporte(equipoId As Integer, control As Boolean) As BoletoSoporteDTO
        Return PostearJson(Of PedirBoletoSoporteDTO, BoletoSoporteDTO)("/api/soporte/boleto",
            New PedirBoletoSoporteDTO With {.EquipoId = equipoId, .Control = control})
    End Function

    ''' <summary>La direccion websocket del puente de pantalla para un boleto.</summary>
    Public Function UrlPantallaSoporte(boleto As String) As String
        Dim baseWs = If(_urlServidor, "").TrimEnd("/"c)
        baseWs = If(baseWs.StartsWith("https:", StringComparison.OrdinalIgnoreCase), "wss:" & baseWs.Substring(6), "ws:" & baseWs.Substring(baseWs.IndexOf(":"c) + 1))
        Return baseWs & "/api/soporte/pantalla?boleto=" & Uri.EscapeDataString(boleto)
    End Function

    Public Function ObtenerGrabadoresVideo() As List(Of VideoPos.GrabadorDTO)
        Return If(ObtenerJson(Of List(Of VideoPos.GrabadorDTO))("/api/video/grabadores"), New List(Of VideoPos.GrabadorDTO)())
    End Function

    ''' <summary>Alta (Id 0) o cambio de un grabador; una clave vacia conserva la guardada. Devuelve su id.</summary>
    Public Function GuardarGrabadorVideo(g As VideoPos.GrabadorDTO) As Integer
        Dim r = PostearJson(Of VideoPos.GrabadorDTO, ResultadoSimpleDTO)("/api/video/grabadores", g)
        Dim id As Integer
        Integer.TryParse(r?.Mensaje, id)
        Return id
    End Function

    Public Sub EliminarGrabadorVideo(id As Integer)
        PostearJson(Of Object, ResultadoSimpleDTO)($"/api/video/grabadores/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>Se conecta al grabador y devuelve lo que contesto (modelo, serie, canales).</summary>
    Public Function ProbarGrabadorVideo(id As Integer) As String
        Return PostearJson(Of Object, ResultadoSimpleDTO)($"/api/video/grabadores/{id}/probar", Nothing)?.Mensaje
    End Function

    Public Function ObtenerCanalesGrabador(id As Integer) As List(Of VideoPos.CanalDTO)
        Return If(ObtenerJson(Of List(Of VideoPos.CanalDTO))($"/api/video/grabadores/{id}/canales"), New List(Of VideoPos.CanalDTO)())
    End Function

    ''' <summary>La foto en vivo (JPG) de un canal del grabador.</summary>
    Public Function FotoCanalGrabador(id As Integer, canal As Integer) As Byte()
        Return ObtenerPdf($"/api/video/grabadores/{id}/canales/{canal}/foto", "El grabador no dio la foto del canal.")
    End Function

    Public Function ObtenerRelojGrabador(id As Integer) As VideoPos.RelojGrabadorDTO
        Return ObtenerJson(Of VideoPos.RelojGrabadorDTO)($"/api/video/grabadores/{id}/reloj")
    End Function

    Public Function SincronizarRelojGrabador(id As Integer) As VideoPos.RelojGrabadorDTO
        Return PostearJson(Of Object, VideoPos.RelojGrabadorDTO)($"/api/video/grabadores/{id}/sincronizar-reloj", Nothing)
    End Function

    Public Sub GuardarConfigVideo(c As VideoPos.ConfigVideoDTO)
        PostearJson(Of VideoPos.ConfigVideoDTO, ResultadoSimpleDTO)("/api/video/config", c)
    End Sub

    ''' <summary>Las sucursales de la empresa que ningun sitio tiene todavia (empresa 0 = todas).</summary>
    Public Function ObtenerSucursalesLibresSync(empresaId As Integer) As List(Of OpcionIdentidadDTO)
        Return If(ObtenerJson(Of List(Of OpcionIdentidadDTO))($"/api/sync/sucursales-libres?empresa={empresaId}"), New List(Of OpcionIdentidadDTO)())
    End Function

    ''' <summary>El central registra un sitio remoto con sus sucursales; devuelve el token en claro (se da una sola vez).</summary>
    Public Function RegistrarSitioRemoto(sitio As SitioSyncDTO, sucursales As List(Of Integer), sucursalFuentePrecios As Integer) As String
        Return If(PostearJson(Of RegistrarSitioRequestDTO, RegistrarSitioResponseDTO)("/api/sync/sitios/registrar",
            New RegistrarSitioRequestDTO With {.Sitio = sitio, .Sucursales = sucursales, .SucursalFuentePrecios = sucursalFuentePrecios})?.Token, "")
    End Function

    ''' <summary>Este sitio se conecta a su central con la URL y el token que el central le dio.</summary>
    Public Sub ConfigurarCentralSincronizacion(codigo As String, nombre As String, url As String, token As String)
        PostearJson(Of ConfigurarCentralRequestDTO, Object)("/api/sync/configurar-central",
            New ConfigurarCentralRequestDTO With {.Codigo = codigo, .Nombre = nombre, .Url = url, .Token = token})
    End Sub

    ''' <summary>Saluda al central con la configuracion guardada.</summary>
    Public Function ProbarConexionCentral() As RespuestaHolaDTO
        Return PostearJson(Of Object, RespuestaHolaDTO)("/api/sync/probar", Nothing)
    End Function

    ''' <summary>Las ordenes (traspasos, pedidos...) que viajan entre sitios; abiertas = solo las que no se aplicaron.</summary>
    Public Function ObtenerOrdenesRemotas(abiertas As Boolean) As List(Of OrdenRemotaDTO)
        Return If(ObtenerJson(Of List(Of OrdenRemotaDTO))("/api/sync/ordenes-remotas?abiertas=" & abiertas.ToString().ToLowerInvariant()),
                  New List(Of OrdenRemotaDTO)())
    End Function

    Public Function ReenviarOrdenRemota(uid As String) As ResultadoSimpleDTO
        Return PostearJson(Of Object, ResultadoSimpleDTO)($"/api/sync/ordenes-remotas/{Uri.EscapeDataString(uid)}/reenviar", Nothing)
    End Function

    ''' <summary>Las impresoras que ve el servidor y las que tiene elegidas para tickets y para hojas.</summary>
    Friend Function ObtenerImpresoraServidor() As ImpresoraServidorRespuestaDTO
        Return ObtenerJson(Of ImpresoraServidorRespuestaDTO)("/api/tickets/impresora-servidor")
    End Function

    ''' <summary>Guarda las impresoras del servidor; una en Nothing no se cambia.</summary>
    Public Function GuardarImpresoraServidor(elegida As String, elegidaHojas As String) As ResultadoSimpleDTO
        Return PostearJson(Of ImpresoraServidorRespuestaDTO, ResultadoSimpleDTO)("/api/tickets/impresora-servidor",
            New ImpresoraServidorRespuestaDTO With {.Elegida = elegida, .ElegidaHojas = elegidaHojas})
    End Function

    ''' <summary>Un ticket (hojas = False) o una hoja de prueba en la impresora del servidor.</summary>
    Public Function ProbarImpresoraServidor(hojas As Boolean) As ResultadoSimpleDTO
        Return PostearJson(Of Object, ResultadoSimpleDTO)(If(hojas, "/api/tickets/impresora-servidor/probar-hojas", "/api/tickets/impresora-servidor/probar"), Nothing)
    End Function

    ' Lo que dio la ultima lista de formatos de ticket: guardar conserva la descripcion y el codigo de cada uno.
    Private _plantillasTicket As New List(Of PlantillaTicketClienteDTO)

    ''' <summary>Los formatos de ticket (uno por documento que se imprime) con su letra y su cuerpo.</summary>
    Public Function ObtenerPlantillasTicket() As List(Of PlantillaTicketClienteDTO)
        _plantillasTicket = If(ObtenerJson(Of List(Of PlantillaTicketClienteDTO))("/api/plantillas-ticket"), New List(Of PlantillaTicketClienteDTO)())
        Return _plantillasTicket
    End Function

    ''' <summary>El cuerpo del formato que se manda a guardar o a simular, con su codigo y descripcion.</summary>
    Private Function FormatoTicket(id As Integer, codigo As String, nombre As String, ancho As Integer, negrita As Boolean, escala As Decimal,
                                   cuerpo As String, fuente As String, tamano As Decimal, cursiva As Boolean) As Object
        Dim p = _plantillasTicket.FirstOrDefault(Function(x) x.Id = id)
        Return New With {.Id = id, .Codigo = If(codigo, p?.Codigo), .Nombre = nombre, .Descripcion = p?.Descripcion, .Ancho = ancho,
                         .Negrita = negrita, .EscalaLetra = escala, .Cuerpo = cuerpo, .Activo = True, .Fuente = fuente,
                         .TamanoLetra = tamano, .Cursiva = cursiva}
    End Function

    Public Sub GuardarPlantillaTicket(id As Integer, nombre As String, ancho As Integer, negrita As Boolean, escala As Decimal, cuerpo As String,
                                      fuente As String, tamano As Decimal, cursiva As Boolean)
        PostearJson(Of Object, Object)("/api/plantillas-ticket/guardar", FormatoTicket(id, Nothing, nombre, ancho, negrita, escala, cuerpo, fuente, tamano, cursiva))
    End Sub

    ''' <summary>Borra lo editado del formato y lo vuelve a sembrar de fabrica.</summary>
    Public Sub VolverPlantillaTicketAFabrica(id As Integer)
        PostearJson(Of Object, Object)($"/api/plantillas-ticket/{id}/fabrica", Nothing)
    End Sub

    ''' <summary>Las versiones anteriores del formato, de la mas nueva a la mas vieja.</summary>
    Public Function HistorialPlantillaTicket(id As Integer) As List(Of VersionTicketCliente)
        Return If(ObtenerJson(Of List(Of VersionTicketCliente))($"/api/plantillas-ticket/{id}/historial"), New List(Of VersionTicketCliente)())
    End Function

    Public Sub RestaurarPlantillaTicket(id As Integer, historialId As Integer)
        PostearJson(Of Object, Object)($"/api/plantillas-ticket/{id}/restaurar", New With {.HistorialId = historialId})
    End Sub

    ''' <summary>El ticket de una venta (0 = la mas reciente) con los formatos guardados.</summary>
    Public Function VistaPreviaTicket(documentoId As Long) As String
        Return If(ObtenerJson(Of TextoTicketResponseDTO)($"/api/plantillas-ticket/vista-previa?documentoId={documentoId}")?.Texto, "")
    End Function

    ''' <summary>Como saldria el documento (0 = el mas reciente de su tipo) con el formato tal como esta en el editor, sin guardarlo.</summary>
    Public Function SimularTicket(documentoId As Long, id As Integer, codigo As String, nombre As String, ancho As Integer, negrita As Boolean,
                                  escala As Decimal, cuerpo As String, fuente As String, tamano As Decimal, cursiva As Boolean) As String
        Return If(PostearJson(Of Object, TextoTicketResponseDTO)("/api/plantillas-ticket/simular", New With {.DocumentoId = documentoId,
            .Plantilla = FormatoTicket(id, codigo, nombre, ancho, negrita, escala, cuerpo, fuente, tamano, cursiva)})?.Texto, "")
    End Function

    ''' <summary>Documentos reales del tipo del formato para simularlo; el texto busca en folio y cliente.</summary>
    Public Function DocumentosParaSimular(texto As String, codigo As String) As List(Of DocumentoSimuladorCliente)
        Return If(ObtenerJson(Of List(Of DocumentoSimuladorCliente))(
            $"/api/plantillas-ticket/documentos?texto={Uri.EscapeDataString(If(texto, ""))}&codigo={Uri.EscapeDataString(If(codigo, ""))}"),
            New List(Of DocumentoSimuladorCliente)())
    End Function

    ''' <summary>Una version guardada de un formato de ticket (la otra parte de la clase esta en ClienteApi.5.2).</summary>
    Partial Public Class VersionTicketCliente
        Public Property Id As Integer
        Public Property Nombre As String
        Public Property Ancho As Integer
        Public Property Negrita As Boolean
        Public Property EscalaLetra As Decimal
        Public Property Cuerpo As String
        Public Property Fuente As String
    End Class

    ''' <summary>El presupuesto de un proyecto: inicial, ampliado, final y lo ejercido; Nothing si no existe.</summary>
    Public Function ObtenerResumenProyecto(proyectoId As Integer) As ProyectoDTO
        Return ObtenerJsonOPcional(Of ProyectoDTO)($"/api/proyectos/{proyectoId}/resumen")
    End Function

    ''' <summary>Los conceptos de gasto para los filtros de los reportes (con su familia_id).</summary>
    Public Function ObtenerConceptosGastoParaFiltro() As DataTable
        Return ApiTabla("/api/gastos/conceptos-para-filtro")
    End Function

    ''' <summary>La letra y los tamanos de los reportes impresos de la empresa.</summary>
    Public Function ObtenerEstiloReportes() As EstiloImpresionDTO
        Return ObtenerJson(Of EstiloImpresionDTO)("/api/formatos/estilo-reportes")
    End Function

    Public Function GuardarEstiloReportes(estilo As EstiloImpresionDTO) As EstiloImpresionDTO
        Return PostearJson(Of EstiloImpresionDTO, EstiloImpresionDTO)("/api/formatos/estilo-reportes", estilo)
    End Function

    ''' <summary>Los formatos de impresion (facturas, remisiones, recibos...) con su origen y version.</summary>
    Public Function ListarFormatosImpresos() As List(Of FormatoImpresoPos.FormatoListaDTO)
        Return If(ObtenerJson(Of List(Of FormatoImpresoPos.FormatoListaDTO))("/api/formatos"), New List(Of FormatoImpresoPos.FormatoListaDTO)())
    End Function

    ''' <summary>La plantilla que manda para un formato (la copia de la empresa o la de fabrica).</summary>
    Friend Function ObtenerFormatoImpreso(codigo As String) As FormatoDetalleDTO
        Return ObtenerJson(Of FormatoDetalleDTO)($"/api/formatos/{Uri.EscapeDataString(codigo)}")
    End Function

    ''' <summary>Los campos que una familia de formatos puede poner ("" = documentos comunes).</summary>
    Public Function CamposFormatoImpreso(familia As String) As List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
        Return If(ObtenerJson(Of List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO))($"/api/formatos/campos?familia={Uri.EscapeDataString(If(familia, ""))}"),
                  New List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)())
    End Function

    ''' <summary>Documentos ya existentes de la familia para usarlos de muestra; q busca en ellos.</summary>
    Public Function DocumentosMuestraFormato(familia As String, q As String) As List(Of FormatoImpresoPos.DocumentoMuestraDTO)
        Return If(ObtenerJson(Of List(Of FormatoImpresoPos.DocumentoMuestraDTO))(
            $"/api/formatos/documentos-muestra?familia={Uri.EscapeDataString(If(familia, ""))}&q={Uri.EscapeDataString(If(q, ""))}"),
            New List(Of FormatoImpresoPos.DocumentoMuestraDTO)())
    End Function

    ''' <summary>El PDF del documento (0 = datos de ejemplo; o un XML de CFDI) con la plantilla tal como esta en el editor.</summary>
    Public Function VistaPreviaFormatoImpreso(plantillaJson As String, documentoId As Long, xml As String, clave As String) As Byte()
        Using plantilla = System.Text.Json.JsonDocument.Parse(plantillaJson)
            Return PostearArchivo("/api/formatos/vista-previa", New With {.DocumentoId = documentoId, .Xml = xml, .Clave = clave,
                                  .Plantilla = plantilla.RootElement}, "No se pudo armar la vista previa.")
        End Using
    End Function

    ''' <summary>Guarda la plantilla como la copia de la empresa de ese formato.</summary>
    Public Sub GuardarFormatoImpreso(codigo As String, plantillaJson As String)
        Using plantilla = System.Text.Json.JsonDocument.Parse(plantillaJson)
            PostearJson(Of System.Text.Json.JsonElement, Object)($"/api/formatos/{Uri.EscapeDataString(codigo)}", plantilla.RootElement)
        End Using
    End Sub

    ''' <summary>Borra la copia de la empresa: el formato vuelve a ser el de fabrica.</summary>
    Public Sub VolverFormatoImpresoAFabrica(codigo As String)
        PostearJson(Of Object, Object)($"/api/formatos/{Uri.EscapeDataString(codigo)}/fabrica", Nothing)
    End Sub

    ''' <summary>Manda un PDF a la impresora de hojas del servidor; devuelve su leyenda.</summary>
    Public Function ImprimirPdfEnServidor(titulo As String, pdf As Byte()) As String
        Return PostearJson(Of Object, ResultadoSimpleDTO)("/api/tickets/imprimir-pdf",
            New With {.Titulo = titulo, .PdfBase64 = Convert.ToBase64String(pdf)})?.Mensaje
    End Function

    ''' <summary>El detalle de un formato de impresion para su editor.</summary>
    Friend Class FormatoDetalleDTO
        Public Property Codigo As String = ""
        Public Property Familia As String = ""
        Public Property Nombre As String = ""
        Public Property Origen As String = ""
        Public Property FabricaMasNueva As Boolean
        Public Property VersionFabrica As Integer
        Public Property GuardadoPor As String = ""
        Public Property GuardadoEl As String = ""
        Public Property Definicion As String = ""
    End Class

    ''' <summary>Los enlaces entre empresas (que documento de una genera cual en otra).</summary>
    Public Function ObtenerEnlacesEmpresa(soloActivos As Boolean) As List(Of EnlaceEmpresaDTO)
        Return If(ObtenerJson(Of List(Of EnlaceEmpresaDTO))("/api/enlaces-empresa?soloActivos=" & soloActivos.ToString().ToLowerInvariant()),
                  New List(Of EnlaceEmpresaDTO)())
    End Function

    ''' <summary>Los tipos de documento de un esquema ("" = el de esta empresa) para un enlace.</summary>
    Public Function ObtenerTiposDocumentoParaEnlace(esquema As String) As List(Of OpcionEnlaceDTO)
        Return If(ObtenerJson(Of List(Of OpcionEnlaceDTO))($"/api/enlaces-empresa/opciones/tipos?esquema={Uri.EscapeDataString(If(esquema, ""))}"),
                  New List(Of OpcionEnlaceDTO)())
    End Function

    ''' <summary>Las empresas instaladas en otros esquemas de la misma base.</summary>
    Public Function ObtenerOtrasEmpresasParaEnlace() As List(Of OpcionEnlaceDTO)
        Return If(ObtenerJson(Of List(Of OpcionEnlaceDTO))("/api/enlaces-empresa/opciones/otras-empresas"), New List(Of OpcionEnlaceDTO)())
    End Function

    ''' <summary>Los clientes (esCliente) o proveedores de una empresa para el enlace.</summary>
    Public Function ObtenerContrapartesParaEnlace(empresaId As Integer, esCliente As Boolean, esquema As String) As List(Of OpcionEnlaceDTO)
        Return If(ObtenerJson(Of List(Of OpcionEnlaceDTO))($"/api/enlaces-empresa/opciones/contrapartes?empresaId={empresaId}" &
            $"&esCliente={esCliente.ToString().ToLowerInvariant()}&esquema={Uri.EscapeDataString(If(esquema, ""))}"), New List(Of OpcionEnlaceDTO)())
    End Function

    Public Function ObtenerAlmacenesParaEnlace(empresaId As Integer, esquema As String) As List(Of OpcionEnlaceDTO)
        Return If(ObtenerJson(Of List(Of OpcionEnlaceDTO))($"/api/enlaces-empresa/opciones/almacenes?empresaId={empresaId}&esquema={Uri.EscapeDataString(If(esquema, ""))}"),
                  New List(Of OpcionEnlaceDTO)())
    End Function

    ''' <summary>Alta (Id 0) o cambio de un enlace; devuelve su id.</summary>
    Public Function GuardarEnlaceEmpresa(dto As EnlaceEmpresaDTO) As Integer
        Dim r = PostearJson(Of EnlaceEmpresaDTO, GuardarCatalogoSimpleResponseDTO)("/api/enlaces-empresa/guardar", dto)
        Return If(r Is Nothing, 0, r.Id)
    End Function

    Public Sub EliminarEnlaceEmpresa(id As Integer)
        PostearJson(Of Object, Object)($"/api/enlaces-empresa/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>Las series de folios; el texto filtra.</summary>
    Public Function ObtenerGridFolios(filtro As String) As DataTable
        Return ApiTabla($"/api/folios/grid?filtroTexto={Uri.EscapeDataString(If(filtro, ""))}")
    End Function

    ''' <summary>Los sitios de replica (este, el central y los remotos) con su ultima conexion.</summary>
    Public Function ObtenerSitiosSincronizacion() As List(Of SitioSyncDTO)
        Return If(ObtenerJson(Of List(Of SitioSyncDTO))("/api/sync/sitios"), New List(Of SitioSyncDTO)())
    End Function

    ''' <summary>El tablero de la replica: este sitio, los demas y lo que tienen pendiente.</summary>
    Public Function ObtenerTableroReplica() As TableroReplicaDTO
        Return ObtenerJson(Of TableroReplicaDTO)("/api/sync/tablero")
    End Function

    Public Function ObtenerIdentidadSitio() As IdentidadSitioDTO
        Return ObtenerJson(Of IdentidadSitioDTO)("/api/sync/identidad")
    End Function

    Public Function ObtenerEstadoSincronizacion() As EstadoSyncDTO
        Return ObtenerJson(Of EstadoSyncDTO)("/api/sync/estado")
    End Function

    ''' <summary>Declara esta instalacion como sitio (central o remoto con su bloque); devuelve su codigo.</summary>
    Public Function ActivarSitioLocal(codigo As String, nombre As String, esCentral As Boolean, bloqueId As Integer) As String
        Return PostearJson(Of ActivarSitioRequestDTO, ActivarSitioResponseDTO)("/api/sync/activar-local", New ActivarSitioRequestDTO With {
            .Codigo = If(codigo, "").Trim(), .Nombre = If(nombre, "").Trim(), .EsCentral = esCentral, .BloqueId = bloqueId})?.Codigo
    End Function

    ''' <summary>El archivo de nacimiento (JSON) con que el sitio remoto se inicializa contra la URL del central.</summary>
    Public Function ObtenerInicializacionSitio(codigo As String, urlCentral As String) As String
        Return Encoding.UTF8.GetString(ObtenerPdf($"/api/sync/inicializacion/{Uri.EscapeDataString(codigo)}?url={Uri.EscapeDataString(If(urlCentral, ""))}",
                                                  "No se pudo armar el archivo de inicializacion."))
    End Function

    ''' <summary>Este sitio baja el catalogo completo del central.</summary>
    Public Function AdoptarCatalogoDelCentral() As ResultadoCicloDTO
        Return PostearJson(Of Object, ResultadoCicloDTO)("/api/sync/adoptar-catalogo", Nothing)
    End Function

    Public Sub EliminarSitioSincronizacion(codigo As String)
        PostearJson(Of Object, Object)($"/api/sync/sitios/{Uri.EscapeDataString(codigo)}/eliminar", Nothing)
    End Sub

    ''' <summary>Vuelve a mandar todo a un sitio; direccion "" = subida y bajada.</summary>
    Public Sub ReiniciarMarcasSincronizacion(codigo As String, direccion As String)
        PostearJson(Of Object, Object)($"/api/sync/sitios/{Uri.EscapeDataString(codigo)}/reiniciar-marcas?direccion={Uri.EscapeDataString(If(direccion, ""))}", Nothing)
    End Sub

    ''' <summary>El central encola sus precios para un sitio.</summary>
    Public Function EmpujarPreciosASitio(codigo As String) As ResultadoSyncDTO
        Return PostearJson(Of EmpujarPreciosRequestDTO, ResultadoSyncDTO)("/api/sync/empujar-precios", New EmpujarPreciosRequestDTO With {.SitioCodigo = codigo})
    End Function

    ''' <summary>Un ciclo de replica ahora (subir y bajar).</summary>
    Public Function SincronizarAhora() As ResultadoCicloDTO
        Return PostearJson(Of Object, ResultadoCicloDTO)("/api/sync/ciclo", Nothing)
    End Function

    ''' <summary>Compara lo de este sitio con el central.</summary>
    Public Function VerificarSincronizacion() As (Ok As Boolean, Texto As String)
        Dim r = PostearJson(Of Object, VerificacionSyncDTO)("/api/sync/verificar", Nothing)
        Return (r IsNot Nothing AndAlso r.Ok, If(r?.Texto, ""))
    End Function

    ''' <summary>Los paquetes que el canal no pudo aplicar (todos = tambien los ya resueltos).</summary>
    Public Function ObtenerCuarentenaReplica(todos As Boolean) As List(Of CuarentenaSyncDTO)
        Return If(ObtenerJson(Of List(Of CuarentenaSyncDTO))("/api/sync/cuarentena?todos=" & todos.ToString().ToLowerInvariant()), New List(Of CuarentenaSyncDTO)())
    End Function

    ''' <summary>Vuelve a aplicar un paquete en cuarentena (0 = todos).</summary>
    Public Function ReintentarCuarentenaReplica(id As Long) As (Aplicados As Integer, Pendientes As Integer, Filas As Integer)
        Dim r = PostearJson(Of Object, ReintentoCuarentenaDTO)("/api/sync/cuarentena/reintentar" & If(id > 0, $"?id={id}", ""), Nothing)
        Return If(r Is Nothing, (0, 0, 0), (r.Aplicados, r.Pendientes, r.Filas))
    End Function

    Public Function DescartarCuarentenaResuelta() As Integer
        Return If(PostearJson(Of Object, DescarteCuarentenaDTO)("/api/sync/cuarentena/descartar-resueltos", Nothing)?.Descartados, 0)
    End Function

    ''' <summary>Los dias que se guardan los paquetes ya resueltos.</summary>
    Public Function ObtenerDiasCuarentenaResuelta() As Integer
        Return If(ObtenerJson(Of DiasCuarentenaDTO)("/api/sync/cuarentena/dias")?.Dias, 0)
    End Function

    Public Sub GuardarDiasCuarentenaResuelta(dias As Integer)
        PostearJson(Of Object, DiasCuarentenaDTO)($"/api/sync/cuarentena/dias?dias={dias}", Nothing)
    End Sub

    ''' <summary>Los movimientos que suben al central en cuanto se hacen, y cada cuanto.</summary>
    Public Function ObtenerInmediatosSync() As InmediatosSyncDTO
        Return ObtenerJson(Of InmediatosSyncDTO)("/api/sync/inmediatos")
    End Function

    Public Function GuardarInmediatosSync(req As GuardarInmediatosRequestDTO) As InmediatosSyncDTO
        Return PostearJson(Of GuardarInmediatosRequestDTO, InmediatosSyncDTO)("/api/sync/inmediatos/guardar", req)
    End Function

    Private Class VerificacionSyncDTO
        Public Property Ok As Boolean
        Public Property Texto As String
    End Class

    Private Class ReintentoCuarentenaDTO
        Public Property Aplicados As Integer
        Public Property Pendientes As Integer
        Public Property Filas As Integer
    End Class

    ''' <summary>La serie de folios que ya existe para esa sucursal, tipo y serie (Id 0 si no hay).</summary>
    Public Function BuscarSerieFolioExistente(sucursalId As Integer, tipoDocumentoId As Integer, serie As String) As FolioSerieExistenteDTO
        Return If(ObtenerJson(Of FolioSerieExistenteDTO)($"/api/folios/serie-existente?sucursalId={sucursalId}&tipoDocumentoId={tipoDocumentoId}" &
                                                          $"&serie={Uri.EscapeDataString(If(serie, ""))}"), New FolioSerieExistenteDTO())
    End Function

    ''' <summary>Alta (Id 0) o cambio del consecutivo de una serie; devuelve su id.</summary>
    Public Function GuardarSerieFolio(dto As SerieFolioGuardarDTO) As Integer
        Dim r = PostearJson(Of SerieFolioGuardarDTO, GuardarCatalogoSimpleResponseDTO)("/api/folios/guardar", dto)
        Return If(r Is Nothing, 0, r.Id)
    End Function

    ''' <summary>Deja esa serie como la activa de su sucursal y tipo.</summary>
    Public Sub MarcarSerieFolioActiva(id As Integer)
        PostearJson(Of Object, Object)($"/api/folios/{id}/marcar-activa", Nothing)
    End Sub

    ''' <summary>"&amp;nombre=valor" escapado, o nada si el valor es Nothing o vacio.</summary>
    Private Function ParametroOpcional(nombre As String, valor As String) As String
        If String.IsNullOrEmpty(valor) Then Return ""
        Return $"&{nombre}={Uri.EscapeDataString(valor)}"
    End Function

End Module

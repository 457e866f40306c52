Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json

Partial Public Module ClienteApi

#Region "Timbre fiscal de nóminas (CFDI)"

    ''' <summary>Timbra fiscalmente todos los trabajadores de la prenómina.</summary>
    Public Function NominaFiscalTimbrarPrenomina(ByVal prenominaId As Integer) As List(Of ResultadoTimbreNominaDTO)
        ' There is no body object; the Id in the path selects the prenomina. One result is
        ' returned per stamped worker.
        Return PostearJson(Of Object, List(Of ResultadoTimbreNominaDTO))("/api/nomina/fiscal/timbrar-prenomina/" & prenominaId, Nothing)
    End Function

    Public Function NominaFiscalTimbres(ByVal prenominaId As Integer) As DataTable
        ' Tabular endpoints return a DataTableJsonDTO, which DataTableJson.DeJson turns into a
        ' DataTable before it reaches the caller.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/timbres/" & prenominaId))
    End Function

    Public Function NominaFiscalXmlTimbre(ByVal timbreId As Long) As String
        ' The XML comes back wrapped in TextoResponseDTO, and only its Valor is returned.
        Return ObtenerJson(Of TextoResponseDTO)("/api/nomina/fiscal/timbres/" & timbreId & "/xml").Valor
    End Function

#End Region

#Region "Checadores / Reloj"

    ''' <summary>Carga los relojes registrados. <paramref name="incluirInactivos"/> en False
    ''' solo trae los activos.</summary>
    Public Function ChecadoresRelojes(Optional ByVal incluirInactivos As Boolean = False) As DataTable
        ' Concatenating a Boolean writes it as "True" or "False" in the query string. The
        ' conversation list instead writes lowercase "true"/"false".
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/relojes?incluirInactivos=" & incluirInactivos))
    End Function

    ''' <summary>Da de alta o modifica un reloj; devuelve su Id.</summary>
    Public Function ChecadoresGuardarReloj(ByVal dto As RelojDTO) As Integer
        Return PostearJson(Of RelojDTO, IdResponseDTO)("/api/checadores/relojes", dto).Id
    End Function

    ''' <summary>Elimina un reloj; devuelve el texto de respuesta del servidor.</summary>
    Public Function ChecadoresEliminarReloj(ByVal id As Integer) As String
        ' Deletion goes through a POST to an /eliminar path, and only the server's text reply is
        ' returned.
        Return PostearJson(Of Object, TextoResponseDTO)("/api/checadores/relojes/" & id & "/eliminar", Nothing).Valor
    End Function

    ''' <summary>Estado del agente de sincronización de relojes.</summary>
    Public Function ChecadoresEstadoSincronizacion() As EstadoAgenteRelojDTO
        Return ObtenerJson(Of EstadoAgenteRelojDTO)("/api/checadores/sincronizacion/estado")
    End Function

    ''' <summary>Lanza una sincronización manual bajo demanda. <paramref name="relojId"/> 0 = todos;
    ''' <paramref name="desde"/> define la fecha de corte (nulo = la que decida el servidor).
    ''' La sincronización puede tardar, de ahí el cliente de importación larga.</summary>
    Public Function ChecadoresSincronizar(Optional ByVal relojId As Integer = 0, Optional ByVal desde As System.Nullable(Of Date) = Nothing) As ResultadoSincronizacionDTO
        ' desde is the only date in these calls sent with its time of day, as yyyy-MM-ddTHH:mm:ss.
        ' When it is Nothing the parameter is left out entirely.
        Return PostearJson(Of Object, ResultadoSincronizacionDTO)("/api/checadores/sincronizar?relojId=" & relojId & If(desde.HasValue, "&desde=" & desde.Value.ToString("yyyy-MM-ddTHH:mm:ss"), ""), Nothing, _httpImportacionLarga)
    End Function

    ''' <summary>Lee la hora actual de UN reloj.</summary>
    Public Function ChecadoresHoraReloj(ByVal relojId As Integer) As HoraRelojDTO
        Return ObtenerJson(Of HoraRelojDTO)("/api/checadores/relojes/" & relojId & "/hora")
    End Function

    ''' <summary>Ajusta la hora de UN reloj y devuelve la nueva hora.</summary>
    Public Function ChecadoresAjustarHoraReloj(ByVal relojId As Integer) As HoraRelojDTO
        ' Adjusting the time uses the long-import client, as the manual sync does. Reading the
        ' time uses the regular client.
        Return PostearJson(Of Object, HoraRelojDTO)("/api/checadores/relojes/" & relojId & "/ajustar-hora", Nothing, _httpImportacionLarga)
    End Function

    ''' <summary>Carga los relojes preparados para lectura.</summary>
    Public Function ChecadoresRelojesParaLectura() As List(Of RelojDTO)
        Return ObtenerJson(Of List(Of RelojDTO))("/api/checadores/relojes-para-lectura")
    End Function

    ''' <summary>Fecha de corte del reloj: la más reciente hasta la cual ya se leyeron sus checadas.</summary>
    Public Function ChecadoresFechaCorte(ByVal relojId As Integer) As Date
        ' Only the Fecha of the response is returned; the cutoff itself is decided by the server.
        Return ObtenerJson(Of FechaResponseDTO)("/api/checadores/relojes/" & relojId & "/fecha-corte").Fecha
    End Function

    ''' <summary>Guarda un lote de checadas leídas de los relojes. Devuelve el resumen de la ingesta.</summary>
    Public Function ChecadoresGuardarLecturas(ByVal lecturas As List(Of LecturaRelojDTO)) As ResumenIngestaDTO
        ' The batch is wrapped in RelojLecturaRequestDTO rather than sent as a bare list.
        Return PostearJson(Of RelojLecturaRequestDTO, ResumenIngestaDTO)("/api/checadores/lecturas", New RelojLecturaRequestDTO() With {.Lecturas = lecturas})
    End Function

    ''' <summary>Sincroniza el padrón de empleados de un reloj. Devuelve el total que devolvió el servidor.</summary>
    Public Function ChecadoresSincronizarPadron(ByVal relojId As Integer, ByVal empleados As List(Of EmpleadoRelojDTO)) As Integer
        ' The clock Id and its employee list travel together in one request. Only the server's
        ' Total is kept from the response.
        Dim resp = PostearJson(Of PadronRelojRequestDTO, ConteoResponseDTO)("/api/checadores/padron", New PadronRelojRequestDTO() With {.RelojId = relojId, .Empleados = empleados})
        Return resp.Total
    End Function

    ''' <summary>Registra una checada manual para un empleado. Devuelve el Id de la checada creada.</summary>
    Public Function ChecadoresChecadaManual(ByVal empleadoId As Integer, ByVal fechaHora As Date, ByVal tipoMarca As Integer, ByVal motivo As String) As Long
        ' Checada Ids are Long, unlike the Integer clock Ids, so the response is read as
        ' IdLargoResponseDTO.
        Return PostearJson(Of ChecadaManualRequestDTO, IdLargoResponseDTO)("/api/checadores/checada-manual", New ChecadaManualRequestDTO() With {.EmpleadoId = empleadoId, .FechaHora = fechaHora, .TipoMarca = tipoMarca, .Motivo = motivo}).Id
    End Function

#End Region

#Region "Checadores — homologación empleados del reloj"

    ''' <summary>Bitácora de descargas del periodo.</summary>
    Public Function ChecadoresBitacoraDescargas(ByVal desde As Date, ByVal hasta As Date) As DataTable
        ' Only the calendar day of desde and hasta is sent. Any time of day carried by the Date
        ' values is dropped.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/bitacora-descargas?desde=" & desde.ToString("yyyy-MM-dd") & "&hasta=" & hasta.ToString("yyyy-MM-dd")))
    End Function

    ''' <summary>Empleados del padrón del reloj; <paramref name="relojId"/> 0 = todos los relojes. Con
    ''' <paramref name="soloSinHomologar"/> trae solo los que aún no están homologados.</summary>
    Public Function ChecadoresEmpleadosReloj(Optional ByVal relojId As Integer = 0, Optional ByVal soloSinHomologar As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/empleados-reloj?relojId=" & relojId & "&soloSinHomologar=" & soloSinHomologar))
    End Function

    ''' <summary>Homologa un empleado del reloj con un empleado existente. Devuelve el total que
    ''' devolvió el servidor.</summary>
    Public Function ChecadoresHomologar(ByVal empleadoRelojId As Integer, ByVal empleadoId As Integer) As Integer
        Return PostearJson(Of HomologarRequestDTO, ConteoResponseDTO)("/api/checadores/homologar", New HomologarRequestDTO() With {.EmpleadoRelojId = empleadoRelojId, .EmpleadoId = empleadoId}).Total
    End Function

    ''' <summary>Deshace la homologación de un empleado del reloj.</summary>
    Public Sub ChecadoresDeshomologar(ByVal empleadoRelojId As Integer)
        PostearJson(Of Object, Object)("/api/checadores/deshomologar/" & empleadoRelojId, Nothing)
    End Sub

    ''' <summary>Homologaciones sugeridas para los empleados del reloj sin homologar.</summary>
    Public Function ChecadoresHomologacionesSugeridas() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/homologaciones-sugeridas"))
    End Function

    ''' <summary>Homologa automáticamente los empleados del reloj indicado (0 = todos). Devuelve
    ''' (analizados, vinculados, creados, checadas devueltas) y SinResolver (número, nombre, motivo).</summary>
    Public Function ChecadoresHomologarAutomatico(Optional ByVal relojId As Integer = 0) As (Analizados As Integer, Vinculados As Integer, Creados As Integer, ChecadasDevueltas As Integer, SinResolver As List(Of (Numero As Integer, Nombre As String, Motivo As String)))
        Dim resp = PostearJson(Of Object, HomologacionAutomaticaResponseDTO)("/api/checadores/homologar-automatico?relojId=" & relojId, Nothing)
        ' A response without SinResolver is treated as an empty list, so the returned tuple never
        ' carries a null list.
        Dim sin = If(resp.SinResolver, New List(Of EnrolamientoSinResolverDTO))
        ' Each unresolved entry is flattened into a (Numero, Nombre, Motivo) tuple, so callers do
        ' not depend on EnrolamientoSinResolverDTO.
        Return (resp.Analizados, resp.Vinculados, resp.Creados, resp.ChecadasDevueltas, sin.Select(Function(s) (s.Numero, s.Nombre, s.Motivo)).ToList())
    End Function

#End Region

#Region "Checadores — horas de los empleados"

    ''' <summary>Checadas del reloj del periodo, filtrables por empleado y sucursal.
    ''' <paramref name="soloSinResolver"/>=True devuelve solo las que están sin resolver.</summary>
    Public Function ChecadoresChecadas(ByVal desde As Date, ByVal hasta As Date, Optional ByVal empleadoId As Integer = 0, Optional ByVal sucursalId As Integer = 0, Optional soloSinResolver As Boolean = False) As DataTable
        ' The format specifiers inside the interpolation drop the time of day from desde and
        ' hasta. soloSinResolver is written as True or False.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/checadores/checadas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&empleadoId={empleadoId}&sucursalId={sucursalId}&soloSinResolver={soloSinResolver}"))
    End Function

    ''' <summary>Checadas ya analizadas por empleado/sucursal, filtrables por <paramref name="estado"/>.</summary>
    Public Function ChecadoresChecadasPorEmpleado(ByVal desde As Date, ByVal hasta As Date, Optional ByVal empleadoId As Integer = 0, Optional ByVal sucursalId As Integer = 0, Optional estado As String = "") As DataTable
        ' estado is free text, so it is escaped. Nothing is replaced by an empty string because
        ' Uri.EscapeDataString throws on a null argument, so Nothing sends an empty estado=
        ' parameter.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/checadores/checadas-por-empleado?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&empleadoId={empleadoId}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>Elimina una checada del reloj indicando el motivo.</summary>
    Public Sub ChecadoresEliminarChecada(ByVal id As Long, ByVal motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)("/api/checadores/checadas/" & id & "/eliminar", New MotivoRequestDTO() With {.Motivo = motivo})
    End Sub

#End Region

#Region "Checadores — aperturas"

    ''' <summary>Encargados de apertura de una sucursal.</summary>
    Public Function ChecadoresEncargadosApertura(ByVal sucursalId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/encargados-apertura/" & sucursalId))
    End Function

    ''' <summary>Marca (o actualiza) a un empleado como encargado de apertura de una sucursal.</summary>
    Public Sub ChecadoresGuardarEncargadoApertura(ByVal sucursalId As Integer, ByVal empleadoId As Integer, ByVal activo As Boolean)
        PostearJson(Of EncargadoAperturaRequestDTO, Object)("/api/checadores/encargados-apertura", New EncargadoAperturaRequestDTO() With {.SucursalId = sucursalId, .EmpleadoId = empleadoId, .Activo = activo})
    End Sub

    ''' <summary>Quita el rol de encargado de apertura del registro dado.</summary>
    Public Sub ChecadoresQuitarEncargadoApertura(ByVal id As Integer)
        PostearJson(Of Object, Object)("/api/checadores/encargados-apertura/" & id & "/eliminar", Nothing)
    End Sub

    ''' <summary>Aperturas del periodo; <paramref name="sucursalId"/> 0 = todas las sucursales.</summary>
    Public Function ChecadoresAperturas(ByVal desde As Date, ByVal hasta As Date, Optional ByVal sucursalId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/aperturas?desde=" & desde.ToString("yyyy-MM-dd") & "&hasta=" & hasta.ToString("yyyy-MM-dd") & "&sucursalId=" & sucursalId))
    End Function

#End Region

#Region "Checadores — recepciones por API directa del digitalizador"

    ''' <summary>Catálogo de dispositivos que conectan por API directa (ADMS).</summary>
    Public Function ChecadoresDispositivosAdms() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/adms"))
    End Function

    ''' <summary>Vincula un dispositivo ADMS a un reloj; pasa relojId nulo para desvincularlo.</summary>
    Public Sub ChecadoresVincularAdms(ByVal dispositivoId As Integer, ByVal relojId As System.Nullable(Of Integer))
        PostearJson(Of VincularAdmsRequestDTO, Object)("/api/checadores/adms/vincular", New VincularAdmsRequestDTO() With {.DispositivoId = dispositivoId, .RelojId = relojId})
    End Sub

    ''' <summary>Integra las recepciones ADMS del periodo. Devuelve cuántas integró.</summary>
    Public Function ChecadoresIntegrarAdms(ByVal desde As Date, ByVal hasta As Date) As Integer
        ' Only the day part of the period is sent. The returned number is the server's Total.
        Return PostearJson(Of Object, ConteoResponseDTO)("/api/checadores/adms/integrar?desde=" & desde.ToString("yyyy-MM-dd") & "&hasta=" & hasta.ToString("yyyy-MM-dd"), Nothing).Total
    End Function

#End Region

#Region "Checadores — reportes del periodo"

    ''' <summary>Catálogo de tipos de empleado.</summary>
    Public Function ChecadoresTiposEmpleado() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/tipos-empleado"))
    End Function

    ''' <summary>Reporte del periodo agrupado por reloj.</summary>
    Public Function ChecadoresReportePorReloj(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/reportes/por-reloj?desde=" & desde.ToString("yyyy-MM-dd") & "&hasta=" & hasta.ToString("yyyy-MM-dd")))
    End Function

    ''' <summary>Reporte del periodo de las checadas en otra sucursal.</summary>
    Public Function ChecadoresReporteOtraSucursal(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/reportes/otra-sucursal?desde=" & desde.ToString("yyyy-MM-dd") & "&hasta=" & hasta.ToString("yyyy-MM-dd")))
    End Function

    ''' <summary>Reporte de homologación de los empleados del reloj.</summary>
    Public Function ChecadoresReporteHomologacion() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/reportes/homologacion"))
    End Function

#End Region

#Region "Reportes personalizados"

    Public Function ObtenerReportesDisponibles() As List(Of ReportesPos.ReporteDTO)
        Return ObtenerJson(Of List(Of ReportesPos.ReporteDTO))("/api/reportes")
    End Function

    ''' <summary>Catálogo completo de reportes, usado por la pantalla "Configurar reportes".</summary>
    Public Function ObtenerReportesTodos() As List(Of ReportesPos.ReporteDTO)
        Return ObtenerJson(Of List(Of ReportesPos.ReporteDTO))("/api/reportes/todas")
    End Function

    Public Function ObtenerReporte(ByVal id As Integer) As ReportesPos.ReporteDTO
        Return ObtenerJson(Of ReportesPos.ReporteDTO)("/api/reportes/" & id)
    End Function

    ''' <summary>Datos de entorno que se ofrecen como opciones en la pantalla de reportes.</summary>
    Public Function ObtenerEntornoReportes() As ReportesPos.ReporteEntornoDTO
        Return ObtenerJson(Of ReportesPos.ReporteEntornoDTO)("/api/reportes/entorno")
    End Function

    Public Function GuardarReporte(ByVal dto As ReportesPos.ReporteDTO) As Integer
        Return PostearJson(Of ReportesPos.ReporteDTO, GuardarCatalogoSimpleResponseDTO)("/api/reportes/guardar", dto).Id
    End Function

    Public Sub EliminarReporte(ByVal id As Integer)
        PostearJson(Of Object, Object)("/api/reportes/" & id & "/eliminar", Nothing)
    End Sub

    Public Function EjecutarReporte(ByVal id As Integer, ByVal valores As Dictionary(Of String, String)) As DataTable
        Dim dto As New EjecutarReporteRequestDTO() With {
            .Valores = valores
        }
        ' The values go as text keyed by name, and the rows come back as DataTableJsonDTO to be
        ' converted locally.
        Return DataTableJson.DeJson(PostearJson(Of EjecutarReporteRequestDTO, DataTableJsonDTO)("/api/reportes/" & id & "/ejecutar", dto))
    End Function

    ''' <summary>Prueba un SQL no guardado con un tope de filas y los valores de prueba de sus
    ''' parámetros.</summary>
    Public Function ProbarReporte(ByVal sql As String, ByVal tope As Integer, ByVal valores As Dictionary(Of String, String), Optional ByVal parametros As List(Of ReportesPos.ReporteParametroDTO) = Nothing) As DataTable
        ' tope caps the rows returned by the test. Parametros is optional and goes as Nothing when
        ' it is not given.
        Dim dto As New ProbarReporteRequestDTO() With {
            .Sql = sql,
            .Tope = tope,
            .Valores = valores,
            .Parametros = parametros
        }
        Return DataTableJson.DeJson(PostearJson(Of ProbarReporteRequestDTO, DataTableJsonDTO)("/api/reportes/probar", dto))
    End Function

    ''' <summary>Adopta la versión de fábrica más reciente de un reporte.</summary>
    Public Sub AdoptarVersionDeFabrica(ByVal id As Integer)
        PostearJson(Of Object, Object)("/api/reportes/" & id & "/adoptar-fabrica", Nothing)
    End Sub

    Public Function ExportarReporte(ByVal id As Integer) As String
        Return ObtenerJson(Of ExportarReporteResponseDTO)("/api/reportes/" & id & "/exportar").Contenido
    End Function

    Public Function ImportarReporte(ByVal contenido As String, ByVal empresaId As System.Nullable(Of Integer)) As Integer
        ' empresaId may be Nothing. The returned Id is the one the server assigned to the imported
        ' report.
        Dim dto As New ImportarReporteRequestDTO() With {.Contenido = contenido, .EmpresaId = empresaId}
        Return PostearJson(Of ImportarReporteRequestDTO, GuardarCatalogoSimpleResponseDTO)("/api/reportes/importar", dto).Id
    End Function

#End Region

#Region "Historial de ventas (API)"

    ''' <summary>Devuelve los documentos recientes de un cliente. Si se indican fechas se filtra por
    ''' periodo.</summary>
    Public Function ObtenerDocumentosDeCliente(ByVal clienteId As Integer, ByVal desde As System.Nullable(Of DateTime), ByVal hasta As System.Nullable(Of DateTime), ByVal tope As Integer) As DataTable
        ' tope is always sent, so the query starts with it and the optional dates are appended
        ' with &. Either date can be given without the other.
        Dim url = "?tope=" & tope
        ' Only the day part of each date goes to the server.
        If desde.HasValue Then url &= "&desde=" & desde.Value.ToString("yyyy-MM-dd")
        If hasta.HasValue Then url &= "&hasta=" & hasta.Value.ToString("yyyy-MM-dd")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/historial-ventas/cliente/" & clienteId & url))
    End Function

    ''' <summary>Devuelve las partidas de un documento.</summary>
    Public Function ObtenerPartidasDeDocumento(ByVal documentoId As Long) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/historial-ventas/documento/" & documentoId & "/partidas"))
    End Function

    ''' <summary>Devuelve los últimos precios por cliente de un artículo.</summary>
    Public Function ObtenerUltimosPreciosPorCliente(ByVal articuloId As Integer, ByVal tope As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/historial-ventas/articulo/" & articuloId & "/ultimos-precios?tope=" & tope))
    End Function

#End Region


#Region "WhatsApp Business (Cloud API)"

    ''' <summary>Configuración del módulo de WhatsApp.</summary>
    Public Function ObtenerConfigWhatsApp() As WhatsAppPos.WhatsAppConfigDTO
        Return ObtenerJson(Of WhatsAppPos.WhatsAppConfigDTO)("/api/whatsapp/config")
    End Function

    ''' <summary>Guarda la configuración junto con <paramref name="nuevoAppSecret"/>. Devuelve la config
    ''' que responde el servidor.</summary>
    Public Function GuardarConfigWhatsApp(ByVal config As WhatsAppPos.WhatsAppConfigDTO, Optional nuevoAppSecret As String = "") As WhatsAppPos.WhatsAppConfigDTO
        ' nuevoAppSecret defaults to an empty string rather than Nothing.
        Return PostearJson(Of GuardarConfigWhatsAppRequestDTO, WhatsAppPos.WhatsAppConfigDTO)("/api/whatsapp/config", New GuardarConfigWhatsAppRequestDTO() With {.Config = config, .NuevoAppSecret = nuevoAppSecret})
    End Function

    ''' <summary>Prueba la conexión con el token indicado.</summary>
    Public Function ProbarWhatsApp(ByVal nuevoToken As String) As WhatsAppPos.WhatsAppResultadoDTO
        ' The test reuses the save request shape with a fresh config holding only the new token.
        ' NuevoAppSecret and the other config fields keep their defaults, so nothing from the
        ' stored config is sent.
        Return PostearJson(Of GuardarConfigWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/probar", New GuardarConfigWhatsAppRequestDTO() With {.Config = New WhatsAppPos.WhatsAppConfigDTO() With {.NuevoToken = nuevoToken}})
    End Function

    ''' <summary>Envía un mensaje de prueba con la plantilla indicada.</summary>
    Public Function EnviarPruebaWhatsApp(ByVal telefono As String, ByVal plantillaId As Integer) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of EnvioPruebaWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/enviar-prueba", New EnvioPruebaWhatsAppRequestDTO() With {.Telefono = telefono, .PlantillaId = plantillaId})
    End Function

    ''' <summary>Catálogo de eventos (alertas) de WhatsApp.</summary>
    Public Function ObtenerEventosWhatsApp() As List(Of WhatsAppEventosPos.EventoDTO)
        Return ObtenerJson(Of List(Of WhatsAppEventosPos.EventoDTO))("/api/whatsapp/eventos")
    End Function

    Public Sub GuardarEventoWhatsApp(ByVal evento As WhatsAppEventosPos.EventoDTO)
        PostearJson(Of WhatsAppEventosPos.EventoDTO, Object)("/api/whatsapp/eventos", evento)
    End Sub

    ''' <summary>Activa o desactiva los eventos de un módulo.</summary>
    Public Function ActivarModuloWhatsApp(ByVal modulo As String, ByVal activo As Boolean) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of ActivarModuloWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/eventos/modulo", New ActivarModuloWhatsAppRequestDTO() With {.Modulo = modulo, .Activo = activo})
    End Function

    ''' <summary>Catálogo de plantillas.</summary>
    Public Function ObtenerPlantillasWhatsApp() As List(Of WhatsAppPlantillasPos.PlantillaDTO)
        Return ObtenerJson(Of List(Of WhatsAppPlantillasPos.PlantillaDTO))("/api/whatsapp/plantillas")
    End Function

    ''' <summary>Guarda una plantilla; devuelve su Id.</summary>
    Public Function GuardarPlantillaWhatsApp(ByVal plantilla As WhatsAppPlantillasPos.PlantillaDTO) As Integer
        Return PostearJson(Of WhatsAppPlantillasPos.PlantillaDTO, WhatsAppIdResponseDTO)("/api/whatsapp/plantillas", plantilla).Id
    End Function

    ''' <summary>Restablece una plantilla a su definición de fábrica.</summary>
    Public Function AdoptarPlantillaDeFabricaWhatsApp(ByVal id As Integer) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of Object, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/plantillas/" & id & "/adoptar-fabrica", Nothing)
    End Function

    ''' <summary>Cola de mensajes en un rango de fechas, filtrada por <paramref name="estado"/>
    ''' (nulo = TODOS).</summary>
    Public Function ObtenerColaWhatsApp(ByVal desde As DateTime, ByVal hasta As DateTime, ByVal estado As String) As List(Of WhatsAppPos.WhatsAppMensajeDTO)
        Return ObtenerJson(Of List(Of WhatsAppPos.WhatsAppMensajeDTO))("/api/whatsapp/cola?desde=" & desde.ToString("yyyy-MM-dd") & "&hasta=" & hasta.ToString("yyyy-MM-dd") & "&estado=" & Uri.EscapeDataString(If(estado, "TODOS")))
    End Function

    ''' <summary>Estadísticas de los mensajes del periodo.</summary>
    Public Function ObtenerEstadisticasWhatsApp(ByVal desde As DateTime, ByVal hasta As DateTime) As WhatsAppPos.WhatsAppEstadisticasDTO
        Return ObtenerJson(Of WhatsAppPos.WhatsAppEstadisticasDTO)("/api/whatsapp/estadisticas?desde=" & desde.ToString("yyyy-MM-dd") & "&hasta=" & hasta.ToString("yyyy-MM-dd"))
    End Function

    ''' <summary>Reintenta los mensajes dados.</summary>
    Public Function ReintentarWhatsApp(ByVal ids As List(Of Long)) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of IdsWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/cola/reintentar", New IdsWhatsAppRequestDTO() With {.Ids = ids})
    End Function

    ''' <summary>Cancela los mensajes dados.</summary>
    Public Function CancelarWhatsApp(ByVal ids As List(Of Long)) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of IdsWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/cola/cancelar", New IdsWhatsAppRequestDTO() With {.Ids = ids})
    End Function

    ''' <summary>Pide al servidor enviar ahora la cola.</summary>
    Public Function EnviarAhoraWhatsApp() As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of Object, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/cola/enviar-ahora", Nothing)
    End Function

    ''' <summary>Los canales del usuario actual en el Centro de WhatsApp.</summary>
    Public Function CanalesWhatsAppMios() As List(Of WhatsAppCanalesPos.CanalDTO)
        Return ObtenerJson(Of List(Of WhatsAppCanalesPos.CanalDTO))("/api/whatsapp/canales/mios")
    End Function

    ''' <summary>Bandeja de conversaciones. <paramref name="soloPendientes"/> filtra las pendientes,
    ''' <paramref name="dias"/> define el rango y <paramref name="canalId"/> 0 = todos los canales.</summary>
    Public Function ConversacionesWhatsApp(ByVal soloPendientes As Boolean, ByVal dias As Integer, Optional ByVal canalId As Integer = 0) As List(Of WhatsAppPanelPos.ConversacionDTO)
        ' The Booleans are written explicitly as lowercase true/false here. canalId 0 asks for
        ' every channel.
        Return ObtenerJson(Of List(Of WhatsAppPanelPos.ConversacionDTO))("/api/whatsapp/conversaciones?soloPendientes=" & If(soloPendientes, "true", "false") & "&dias=" & dias & "&canalId=" & canalId)
    End Function

    ''' <summary>Indica si el módulo de WhatsApp está configurado; ante cualquier error devuelve False.</summary>
    Public Function WhatsAppConfigurado() As Boolean
        ' Every exception is swallowed and reported as not configured, including one from loading
        ' the URL, a network error or a read failure.
        Try
            CargarUrlServidor()
            ' GetAwaiter().GetResult() blocks the calling thread until the response arrives.
            ' Unlike .Result it surfaces the original exception rather than an AggregateException,
            ' and here the Catch absorbs it.
            Dim respuesta = _http.GetAsync(_urlServidor & "/api/whatsapp/estado").GetAwaiter().GetResult()
            If Not respuesta.IsSuccessStatusCode Then Return False
            ' Removing spaces lets both {"configurado": true} and {"configurado":true} match the
            ' check below.
            Dim json = respuesta.Content.ReadAsStringAsync().GetAwaiter().GetResult().Replace(" ", "")
            ' The body is matched as text, not deserialized. The key must be exactly lowercase
            ' "configurado" and the value a literal lowercase true. Any other casing, a quoted
            ' "true" or a missing key gives False.
            Return json.Contains("""configurado"":true")
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Total de conversaciones pendientes; ante cualquier error devuelve 0.</summary>
    Public Function PendientesWhatsApp() As Integer
        ' Nothing reaches the caller on failure. A transport error, a non-success status or an
        ' unparsable body all return 0.
        Try
            CargarUrlServidor()
            Dim respuesta = _http.GetAsync(_urlServidor & "/api/whatsapp/conversaciones/pendientes").GetAwaiter().GetResult()
            If Not respuesta.IsSuccessStatusCode Then Return 0
            ' The count may arrive as a bare JSON number or as a quoted string. Trimming
            ' whitespace and then the quotes makes both parse, so 7 and "7" both give 7. Any text
            ' that is not an integer falls back to 0.
            Dim cadena = respuesta.Content.ReadAsStringAsync().GetAwaiter().GetResult().Trim.Trim(""""c)
            Dim numero As Integer
            Return If(Integer.TryParse(cadena, numero), numero, 0)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>Detalle de una conversación.</summary>
    Public Function ConversacionWhatsApp(ByVal telefono As String) As WhatsAppPanelPos.DetalleConversacionDTO
        ' The phone number becomes a path segment, so characters such as + or spaces are escaped
        ' to keep it in one segment. Nothing yields an empty segment.
        Return ObtenerJson(Of WhatsAppPanelPos.DetalleConversacionDTO)("/api/whatsapp/conversaciones/" & Uri.EscapeDataString(If(telefono, "")))
    End Function

    ''' <summary>Bytes de la imagen de un comprobante (Nothing si el servidor ya no la tiene).</summary>
    Public Function ImagenComprobanteWhatsApp(ByVal comprobanteId As Long) As Byte()
        ' _urlServidor must be loaded before the URL is built. Each direct HttpClient call in this
        ' module calls CargarUrlServidor first.
        CargarUrlServidor()
        Dim respuesta = _http.GetAsync($"{_urlServidor}/api/whatsapp/comprobantes/{comprobanteId}/imagen").GetAwaiter().GetResult()
        ' Only a 404 is turned into Nothing, and that check runs before AsegurarExito. Every other
        ' status goes through AsegurarExito.
        If respuesta.StatusCode = System.Net.HttpStatusCode.NotFound Then Return Nothing
        AsegurarExito(respuesta)
        Return respuesta.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
    End Function

    ''' <summary>Envía un mensaje de texto libre a la conversación.</summary>
    Public Function ResponderConversacionWhatsApp(ByVal telefono As String, ByVal texto As String) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of ResponderConversacionRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/conversaciones/responder", New ResponderConversacionRequestDTO() With {.Telefono = telefono, .Texto = texto})
    End Function

    ''' <summary>Da por atendida la conversación.</summary>
    Public Function AtenderConversacionWhatsApp(ByVal telefono As String) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of ResponderConversacionRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/conversaciones/atender", New ResponderConversacionRequestDTO() With {.Telefono = telefono})
    End Function


    ''' <summary>Liga el teléfono de la conversación a un cliente existente.</summary>
    Public Function AsignarClienteConversacionWhatsApp(ByVal telefono As String, ByVal clienteId As Integer) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of AsignarClienteConversacionRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/conversaciones/asignar", New AsignarClienteConversacionRequestDTO() With {.Telefono = telefono, .ClienteId = clienteId})
    End Function
#End Region

#Region "WhatsApp Business — Consentimiento conversacional"


    ''' <summary>Listado de consentimientos por <paramref name="estado"/> (nulo = TODOS).</summary>
    Public Function ObtenerConsentimientosWhatsApp(ByVal estado As String) As List(Of WhatsAppPos.WhatsAppConsentimientoDTO)
        Return ObtenerJson(Of List(Of WhatsAppPos.WhatsAppConsentimientoDTO))("/api/whatsapp/consentimiento?estado=" & Uri.EscapeDataString(If(estado, "TODOS")))
    End Function

    ''' <summary>Candidatos a pedirles consentimiento, por <paramref name="tipo"/> (nulo = CLIENTE).</summary>
    Public Function ObtenerCandidatosConsentimientoWhatsApp(ByVal tipo As String) As List(Of WhatsAppPos.WhatsAppConsentimientoDTO)
        ' Nothing becomes CLIENTE. Any other value, including an empty string, is sent as given
        ' after escaping.
        Return ObtenerJson(Of List(Of WhatsAppPos.WhatsAppConsentimientoDTO))("/api/whatsapp/consentimiento/candidatos?tipo=" & Uri.EscapeDataString(If(tipo, "CLIENTE")))
    End Function

    ''' <summary>Guarda un consentimiento.</summary>
    Public Sub GuardarConsentimientoWhatsApp(ByVal dto As WhatsAppPos.WhatsAppConsentimientoDTO)
        PostearJson(Of WhatsAppPos.WhatsAppConsentimientoDTO, Object)("/api/whatsapp/consentimiento", dto)
    End Sub
#End Region

#Region "Artículos — cambios en cola (catch-up global)"
    Public Class CambiosPreciosRespuesta
        Public Property Gen As Long

        Public Property Articulos As List(Of Int32)

    End Class

#End Region

#Region "Versiones de tickets del cliente — espejo local"
    ''' <summary>Una versión del diseño de ticket guardada para un cliente.</summary>
    Partial Public Class VersionTicketCliente
        Public Property Id As Integer
        Public Property Nombre As String
        Public Property Ancho As Integer
        Public Property Negrita As Boolean
        Public Property EscalaLetra As Decimal
        Public Property Cuerpo As String
        Public Property Fuente As String
    End Class
#End Region

End Module

Partial Module ClienteApi
    Public Class ResultadoCancelacion
        ''' <summary>El Id del documento que se canceló.</summary>
        Public Property DocumentoId As Long
        ''' <summary>Texto de cómo se movió el dinero.</summary>
        Public Property Dinero As String

        ''' <summary>El texto listo para mostrar: qué pasó con el dinero. Si el documento no
        ''' movió dinero, lo indica en vez de dejar el texto vacío.</summary>
        Public ReadOnly Property TextoDinero As String
            Get
                ' A blank or whitespace-only Dinero counts as empty. The text therefore always has
                ' the heading line followed by either the money detail or "(no movió dinero)".
                Return "A dónde quedó el dinero:" &
                       Environment.NewLine &
                       If(String.IsNullOrWhiteSpace(Dinero), "  (no movió dinero)", Dinero)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Generic wrapper for responses whose payload sits in a single Valor property.
    ''' </summary>
    Private Class ValorDTO(Of T)
        Public Property Valor As T
    End Class


End Module

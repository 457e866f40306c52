' Wraps the server's REST endpoints as blocking calls, grouped by topic: payroll stamps, time
' clocks and their punches, configurable reports, sales history, WhatsApp and carta porte. Most
' methods build a relative path and query string, then hand it to ObtenerJson for reads or
' PostearJson for writes. Dates go out as yyyy-MM-dd and free text is escaped with
' Uri.EscapeDataString. Small response DTOs are unwrapped to a single field, and tabular answers
' arrive as a DataTableJsonDTO that DataTableJson.DeJson turns into a DataTable. A few WhatsApp
' methods skip those helpers so they can read the raw status or body themselves. Each of them
' calls CargarUrlServidor before reading the shared _urlServidor and sending through the shared
' _http client.
Imports System.Data.OleDb
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json

Partial Public Module ClienteApi


#Region "Timbres fiscales (nomina)"

    ''' <summary>
    ''' The prenomina is named only in the path and the POST body is Nothing; the list the server
    ''' returns is passed back as is.
    ''' </summary>
    Public Function NominaFiscalTimbrarPrenomina(prenominaId As Integer) As List(Of ResultadoTimbreNominaDTO)
        Return PostearJson(Of Object, List(Of ResultadoTimbreNominaDTO))($"/api/nomina/fiscal/timbrar-prenomina/{prenominaId}", Nothing)
    End Function

    ''' <summary>
    ''' Returns the stamps stored for one prenomina as a table, with its columns set by the server's
    ''' DataTableJsonDTO.
    ''' </summary>
    Public Function NominaFiscalTimbres(prenominaId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/fiscal/timbres/{prenominaId}"))
    End Function

    ''' <summary>
    ''' Only the Valor text of the response is returned, so the caller gets the XML as a string; if
    ''' ObtenerJson yields Nothing, reading .Valor throws NullReferenceException.
    ''' </summary>
    Public Function NominaFiscalXmlTimbre(timbreId As Long) As String
        Return ObtenerJson(Of TextoResponseDTO)($"/api/nomina/fiscal/timbres/{timbreId}/xml").Valor
    End Function

#End Region

#Region "Checadores - Relojes"

    ''' <summary>
    ''' A Boolean placed in an interpolated string renders as "True" or "False", so the query reads
    ''' incluirInactivos=False by default.
    ''' </summary>
    Public Function ChecadoresRelojes(Optional incluirInactivos As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/checadores/relojes?incluirInactivos={incluirInactivos}"))
    End Function

    ''' <summary>
    ''' Returns only the Id field of the IdResponseDTO the server sends back for the saved clock.
    ''' </summary>
    Public Function ChecadoresGuardarReloj(dto As RelojDTO) As Integer
        Return PostearJson(Of RelojDTO, IdResponseDTO)("/api/checadores/relojes", dto).Id
    End Function

    ''' <summary>
    ''' The server's list of local networks comes back as one text value, not a collection.
    ''' </summary>
    Public Function ChecadoresRedesLocales() As String
        Return ObtenerJson(Of TextoResponseDTO)("/api/checadores/redes-locales").Valor
    End Function

    ''' <summary>
    ''' The networks travel as a single string inside BuscarRedRequestDTO, the same shape
    ''' ChecadoresRedesLocales returns.
    ''' </summary>
    Public Function ChecadoresBuscarRed(redes As String) As ResultadoBuscarRedDTO
        Return PostearJson(Of BuscarRedRequestDTO, ResultadoBuscarRedDTO)("/api/checadores/buscar-red", New BuscarRedRequestDTO With {.Redes = redes})
    End Function

    ''' <summary>
    ''' The IdResponseDTO answer is read but discarded, so callers get no value back from applying
    ''' the address.
    ''' </summary>
    Public Sub ChecadoresAplicarIp(relojId As Integer, ip As String, puerto As Integer, serial As String)
        PostearJson(Of AplicarIpRequestDTO, IdResponseDTO)($"/api/checadores/relojes/{relojId}/aplicar-ip",
            New AplicarIpRequestDTO With {.Ip = ip, .Puerto = puerto, .Serial = serial})
    End Sub

    ''' <summary>
    ''' Deletion goes through a POST to an .../eliminar route with no body, and the server's text
    ''' reply is returned to the caller.
    ''' </summary>
    Public Function ChecadoresEliminarReloj(id As Integer) As String
        Return PostearJson(Of Object, TextoResponseDTO)($"/api/checadores/relojes/{id}/eliminar", Nothing).Valor
    End Function

    ''' <summary>
    ''' Reads the reloj agent's synchronization state as a typed DTO, with no parameters.
    ''' </summary>
    Public Function ChecadoresEstadoSincronizacion() As EstadoAgenteRelojDTO
        Return ObtenerJson(Of EstadoAgenteRelojDTO)("/api/checadores/sincronizacion/estado")
    End Function

    ''' <summary>
    ''' relojId is always sent, as 0 when omitted. desde is appended only when it has a value, using
    ''' the custom format yyyy-MM-ddTHH:mm:ss, where the T is copied literally. This call and
    ''' ChecadoresAjustarHoraReloj are the only ones here that pass _httpImportacionLarga as a third
    ''' argument to PostearJson.
    ''' </summary>
    Public Function ChecadoresSincronizar(Optional relojId As Integer = 0, Optional desde As Date? = Nothing) As ResultadoSincronizacionDTO
        Return PostearJson(Of Object, ResultadoSincronizacionDTO)($"/api/checadores/sincronizar?relojId={relojId}" &
            If(desde.HasValue, $"&desde={desde.Value:yyyy-MM-ddTHH:mm:ss}", ""), Nothing, _httpImportacionLarga)
    End Function

    ''' <summary>
    ''' Reads the clock's time as reported through the server.
    ''' </summary>
    Public Function ChecadoresHoraReloj(relojId As Integer) As HoraRelojDTO
        Return ObtenerJson(Of HoraRelojDTO)($"/api/checadores/relojes/{relojId}/hora")
    End Function

    ''' <summary>
    ''' Posts with no body and, like ChecadoresSincronizar, passes _httpImportacionLarga, then
    ''' returns the HoraRelojDTO the server answers with.
    ''' </summary>
    Public Function ChecadoresAjustarHoraReloj(relojId As Integer) As HoraRelojDTO
        Return PostearJson(Of Object, HoraRelojDTO)($"/api/checadores/relojes/{relojId}/ajustar-hora", Nothing, _httpImportacionLarga)
    End Function

#End Region

#Region "Checadores - Agente lector (CLI)"

    ''' <summary>
    ''' Supplies the reader agent with the clocks it should read, as typed RelojDTO objects rather
    ''' than a table.
    ''' </summary>
    Public Function ChecadoresRelojesParaLectura() As List(Of RelojDTO)
        Return ObtenerJson(Of List(Of RelojDTO))("/api/checadores/relojes-para-lectura")
    End Function

    ''' <summary>
    ''' Returns only the Fecha of the response: the cutoff date the server holds for that clock.
    ''' </summary>
    Public Function ChecadoresFechaCorte(relojId As Integer) As Date
        Return ObtenerJson(Of FechaResponseDTO)($"/api/checadores/relojes/{relojId}/fecha-corte").Fecha
    End Function

    ''' <summary>
    ''' The readings are wrapped in RelojLecturaRequestDTO under Lecturas, and the server's intake
    ''' summary is returned.
    ''' </summary>
    Public Function ChecadoresGuardarLecturas(lecturas As List(Of LecturaRelojDTO)) As ResumenIngestaDTO
        Return PostearJson(Of RelojLecturaRequestDTO, ResumenIngestaDTO)("/api/checadores/lecturas",
            New RelojLecturaRequestDTO With {.Lecturas = lecturas})
    End Function

    ''' <summary>
    ''' Sends the clock's employee roster in one request and returns only the Total count the server
    ''' reports.
    ''' </summary>
    Public Function ChecadoresSincronizarPadron(relojId As Integer, empleados As List(Of EmpleadoRelojDTO)) As Integer
        Return PostearJson(Of PadronRelojRequestDTO, ConteoResponseDTO)("/api/checadores/padron",
            New PadronRelojRequestDTO With {.RelojId = relojId, .Empleados = empleados}).Total
    End Function

    ''' <summary>
    ''' The new manual punch id comes back as a Long through IdLargoResponseDTO, unlike the Integer
    ''' ids used for clocks.
    ''' </summary>
    Public Function ChecadoresChecadaManual(empleadoId As Integer, fechaHora As Date, tipoMarca As Integer, motivo As String) As Long
        Return PostearJson(Of ChecadaManualRequestDTO, IdLargoResponseDTO)("/api/checadores/checada-manual",
            New ChecadaManualRequestDTO With {.EmpleadoId = empleadoId, .FechaHora = fechaHora, .TipoMarca = tipoMarca, .Motivo = motivo}).Id
    End Function

    ''' <summary>
    ''' Only the date part of desde and hasta is sent, so any time of day on the arguments is
    ''' dropped.
    ''' </summary>
    Public Function ChecadoresBitacoraDescargas(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/checadores/bitacora-descargas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

#End Region

#Region "Checadores - Homologacion"

    ''' <summary>
    ''' Both filters are always sent; relojId=0 and soloSinHomologar=False go out when the caller
    ''' omits them.
    ''' </summary>
    Public Function ChecadoresEmpleadosReloj(Optional relojId As Integer = 0, Optional soloSinHomologar As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/checadores/empleados-reloj?relojId={relojId}&soloSinHomologar={soloSinHomologar}"))
    End Function

    ''' <summary>
    ''' Links one clock employee to one system employee and returns the server's Total count from
    ''' ConteoResponseDTO.
    ''' </summary>
    Public Function ChecadoresHomologar(empleadoRelojId As Integer, empleadoId As Integer) As Integer
        Return PostearJson(Of HomologarRequestDTO, ConteoResponseDTO)("/api/checadores/homologar",
            New HomologarRequestDTO With {.EmpleadoRelojId = empleadoRelojId, .EmpleadoId = empleadoId}).Total
    End Function

    ''' <summary>
    ''' No body is sent and the Object response is ignored.
    ''' </summary>
    Public Sub ChecadoresDeshomologar(empleadoRelojId As Integer)
        PostearJson(Of Object, Object)($"/api/checadores/deshomologar/{empleadoRelojId}", Nothing)
    End Sub

    ''' <summary>
    ''' Returns the server's suggested pairings as a table, with no filters sent.
    ''' </summary>
    Public Function ChecadoresHomologacionesSugeridas() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/homologaciones-sugeridas"))
    End Function

    ''' <summary>Empareja los num_empleado del reloj contra el catalogo de empleados del
    ''' sistema y vincula los unicos/claros; el resto queda en resueltos para el reporte.</summary>
    Public Function ChecadoresHomologarAutomatico(Optional relojId As Integer = 0) As (Analizados As Integer, Vinculados As Integer, Creados As Integer, Devueltas As Integer, Resueltos As List(Of (Numero As Integer, Nombre As String, Motivo As String)))
        ' relojId travels in the query, with 0 when omitted, and the POST carries no body.
        Dim r = PostearJson(Of Object, HomologacionAutomaticaResponseDTO)($"/api/checadores/homologar-automatico?relojId={relojId}", Nothing)
        ' A missing SinResolver list becomes an empty list, so Resueltos is never Nothing; each
        ' unresolved entry becomes a (Numero, Nombre, Motivo) tuple.
        Dim resueltos = If(r.SinResolver, New List(Of EnrolamientoSinResolverDTO)).
            Select(Function(s) (s.Numero, s.Nombre, s.Motivo)).ToList()
        ' The server's ChecadasDevueltas field is returned under the tuple name Devueltas; the
        ' other counts keep their names.
        Return (r.Analizados, r.Vinculados, r.Creados, r.ChecadasDevueltas, resueltos)
    End Function

#End Region

#Region "Checadores - Checadas y bitacora"

    ''' <summary>
    ''' Every filter is always in the query, zeros and False included, so whatever treatment 0 gets
    ''' is left to the server.
    ''' </summary>
    Public Function ChecadoresChecadas(desde As Date, hasta As Date, Optional empleadoId As Integer = 0,
            Optional sucursalId As Integer = 0, Optional soloSinResolver As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/checadores/checadas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&empleadoId={empleadoId}&sucursalId={sucursalId}&soloSinResolver={soloSinResolver}"))
    End Function

    ''' <summary>
    ''' estado is escaped, and an explicit Nothing is sent as an empty value instead of failing in
    ''' Uri.EscapeDataString.
    ''' </summary>
    Public Function ChecadoresChecadasPorEmpleado(desde As Date, hasta As Date, Optional empleadoId As Integer = 0,
            Optional sucursalId As Integer = 0, Optional estado As String = "") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/checadores/checadas-por-empleado?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&empleadoId={empleadoId}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' The reason for deleting the punch travels in the body as MotivoRequestDTO; the response is
    ''' ignored.
    ''' </summary>
    Public Sub ChecadoresEliminarChecada(id As Long, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/checadores/checadas/{id}/eliminar", New MotivoRequestDTO With {.Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Lists the opening managers registered for one branch as a table.
    ''' </summary>
    Public Function ChecadoresEncargadosApertura(sucursalId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/checadores/encargados-apertura/{sucursalId}"))
    End Function

    ''' <summary>
    ''' Branch, employee and the Activo flag go in one request, and the response is ignored.
    ''' </summary>
    Public Sub ChecadoresGuardarEncargadoApertura(sucursalId As Integer, empleadoId As Integer, activo As Boolean)
        PostearJson(Of EncargadoAperturaRequestDTO, Object)("/api/checadores/encargados-apertura",
            New EncargadoAperturaRequestDTO With {.SucursalId = sucursalId, .EmpleadoId = empleadoId, .Activo = activo})
    End Sub

    ''' <summary>
    ''' Removal is keyed by the record id in the path, not by branch and employee; the response is
    ''' ignored.
    ''' </summary>
    Public Sub ChecadoresQuitarEncargadoApertura(id As Integer)
        PostearJson(Of Object, Object)($"/api/checadores/encargados-apertura/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>
    ''' sucursalId defaults to 0 and is always sent along with the two dates.
    ''' </summary>
    Public Function ChecadoresAperturas(desde As Date, hasta As Date, Optional sucursalId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/checadores/aperturas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}"))
    End Function

#End Region

#Region "Checadores - Reportes"

    ''' <summary>
    ''' Returns the registered ADMS devices as a table.
    ''' </summary>
    Public Function ChecadoresDispositivosAdms() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/adms"))
    End Function

    ''' <summary>
    ''' RelojId is Integer?, so a caller can pass Nothing in the request instead of a clock id.
    ''' </summary>
    Public Sub ChecadoresVincularAdms(dispositivoId As Integer, relojId As Integer?)
        PostearJson(Of VincularAdmsRequestDTO, Object)("/api/checadores/adms/vincular",
            New VincularAdmsRequestDTO With {.DispositivoId = dispositivoId, .RelojId = relojId})
    End Sub

    ''' <summary>
    ''' Sends the date range in the query with no body and returns only the Total count from
    ''' ConteoResponseDTO.
    ''' </summary>
    Public Function ChecadoresIntegrarAdms(desde As Date, hasta As Date) As Integer
        Return PostearJson(Of Object, ConteoResponseDTO)($"/api/checadores/adms/integrar?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}",
            Nothing).Total
    End Function

    ''' <summary>
    ''' Returns the employee types as a table, with no parameters.
    ''' </summary>
    Public Function ChecadoresTiposEmpleado() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/tipos-empleado"))
    End Function

    ''' <summary>
    ''' Per-clock report over a range; only the dates are sent, with no branch or employee filter.
    ''' </summary>
    Public Function ChecadoresReportePorReloj(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/checadores/reportes/por-reloj?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    ''' <summary>
    ''' Same date-only range as the per-clock report, sent to the otra-sucursal route.
    ''' </summary>
    Public Function ChecadoresReporteOtraSucursal(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/checadores/reportes/otra-sucursal?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    ''' <summary>
    ''' Takes no parameters and returns the homologation report as a table.
    ''' </summary>
    Public Function ChecadoresReporteHomologacion() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/checadores/reportes/homologacion"))
    End Function

#End Region

#Region "REPORTES (catalogo configurable)"

    ''' <summary>
    ''' Reads /api/reportes, while ObtenerReportesTodos reads /api/reportes/todas; both give typed
    ''' ReporteDTO lists.
    ''' </summary>
    Public Function ObtenerReportesDisponibles() As List(Of ReportesPos.ReporteDTO)
        Return ObtenerJson(Of List(Of ReportesPos.ReporteDTO))("/api/reportes")
    End Function

    Public Function ObtenerReportesTodos() As List(Of ReportesPos.ReporteDTO)
        Return ObtenerJson(Of List(Of ReportesPos.ReporteDTO))("/api/reportes/todas")
    End Function

    ''' <summary>
    ''' Fetches one report definition by id as a typed DTO.
    ''' </summary>
    Public Function ObtenerReporte(id As Integer) As ReportesPos.ReporteDTO
        Return ObtenerJson(Of ReportesPos.ReporteDTO)($"/api/reportes/{id}")
    End Function

    ''' <summary>
    ''' Returns the ReporteEntornoDTO the server sends for the reports feature.
    ''' </summary>
    Public Function ObtenerEntornoReportes() As ReportesPos.ReporteEntornoDTO
        Return ObtenerJson(Of ReportesPos.ReporteEntornoDTO)("/api/reportes/entorno")
    End Function

    ''' <summary>
    ''' Returns only the Id from GuardarCatalogoSimpleResponseDTO after saving the definition.
    ''' </summary>
    Public Function GuardarReporte(dto As ReportesPos.ReporteDTO) As Integer
        Return PostearJson(Of ReportesPos.ReporteDTO, GuardarCatalogoSimpleResponseDTO)("/api/reportes/guardar", dto).Id
    End Function

    ''' <summary>
    ''' No body is sent and the response is ignored.
    ''' </summary>
    Public Sub EliminarReporte(id As Integer)
        PostearJson(Of Object, Object)($"/api/reportes/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>
    ''' valores is sent as is inside EjecutarReporteRequestDTO, a map of string keys to string
    ''' values, and the table answer is decoded with DataTableJson.DeJson.
    ''' </summary>
    Public Function EjecutarReporte(id As Integer, valores As Dictionary(Of String, String)) As DataTable
        Dim req As New EjecutarReporteRequestDTO With {.Valores = valores}
        Return DataTableJson.DeJson(PostearJson(Of EjecutarReporteRequestDTO, DataTableJsonDTO)($"/api/reportes/{id}/ejecutar", req))
    End Function

    ''' <summary>
    ''' Sends raw SQL, the row cap tope and the values to the probar route without saving anything
    ''' here; parametros stays Nothing unless the caller supplies it.
    ''' </summary>
    Public Function ProbarReporte(sql As String, tope As Integer, valores As Dictionary(Of String, String), Optional parametros As List(Of ReportesPos.ReporteParametroDTO) = Nothing) As DataTable
        Dim req As New ProbarReporteRequestDTO With {.Sql = sql, .Tope = tope, .Valores = valores, .Parametros = parametros}
        Return DataTableJson.DeJson(PostearJson(Of ProbarReporteRequestDTO, DataTableJsonDTO)("/api/reportes/probar", req))
    End Function

    ''' <summary>
    ''' Posts with no body to the report's adoptar-fabrica route; the response is ignored.
    ''' </summary>
    Public Sub AdoptarVersionDeFabrica(id As Integer)
        PostearJson(Of Object, Object)($"/api/reportes/{id}/adoptar-fabrica", Nothing)
    End Sub

    ''' <summary>
    ''' Returns the Contenido string, which is the same kind of text ImportarReporte takes as
    ''' contenido.
    ''' </summary>
    Public Function ExportarReporte(id As Integer) As String
        Return ObtenerJson(Of ExportarReporteResponseDTO)($"/api/reportes/{id}/exportar").Contenido
    End Function

    ''' <summary>
    ''' empresaId is Integer?, so Nothing can be sent; the saved report's Id is returned.
    ''' </summary>
    Public Function ImportarReporte(contenido As String, empresaId As Integer?) As Integer
        Dim req As New ImportarReporteRequestDTO With {.Contenido = contenido, .EmpresaId = empresaId}
        Return PostearJson(Of ImportarReporteRequestDTO, GuardarCatalogoSimpleResponseDTO)("/api/reportes/importar", req).Id
    End Function

#End Region

#Region "HISTORIAL DE VENTAS (web)"

    ''' <summary>
    ''' The query is built piece by piece. For example, tope=50 with only desde set gives
    ''' ?tope=50&amp;desde=yyyy-MM-dd, and an unset date is left out entirely.
    ''' </summary>
    Public Function ObtenerDocumentosDeCliente(clienteId As Integer, desde As Date?, hasta As Date?, tope As Integer) As DataTable
        Dim qs = "?tope=" & tope
        If desde.HasValue Then qs &= "&desde=" & desde.Value.ToString("yyyy-MM-dd")
        If hasta.HasValue Then qs &= "&hasta=" & hasta.Value.ToString("yyyy-MM-dd")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/historial-ventas/cliente/{clienteId}" & qs))
    End Function

    ''' <summary>
    ''' documentoId is a Long and goes straight into the path.
    ''' </summary>
    Public Function ObtenerPartidasDeDocumento(documentoId As Long) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/historial-ventas/documento/{documentoId}/partidas"))
    End Function

    ''' <summary>
    ''' tope is sent unchanged; this method applies no bounds to it.
    ''' </summary>
    Public Function ObtenerUltimosPreciosPorCliente(articuloId As Integer, tope As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/historial-ventas/articulo/{articuloId}/ultimos-precios?tope={tope}"))
    End Function

#End Region

#Region "WHATSAPP (config y plantillas)"

    ''' <summary>
    ''' Reads the WhatsApp configuration as a typed DTO.
    ''' </summary>
    Public Function ObtenerConfigWhatsApp() As WhatsAppPos.WhatsAppConfigDTO
        Return ObtenerJson(Of WhatsAppPos.WhatsAppConfigDTO)("/api/whatsapp/config")
    End Function

    ''' <summary>
    ''' The new app secret travels beside the config, not inside it, and defaults to "". The
    ''' server's saved config is returned.
    ''' </summary>
    Public Function GuardarConfigWhatsApp(config As WhatsAppPos.WhatsAppConfigDTO, Optional nuevoAppSecret As String = "") As WhatsAppPos.WhatsAppConfigDTO
        Dim req As New GuardarConfigWhatsAppRequestDTO With {.Config = config, .NuevoAppSecret = nuevoAppSecret}
        Return PostearJson(Of GuardarConfigWhatsAppRequestDTO, WhatsAppPos.WhatsAppConfigDTO)("/api/whatsapp/config", req)
    End Function

    ''' <summary>
    ''' Reuses the save request shape with a fresh config whose only set field is NuevoToken, and
    ''' posts it to the probar route instead of saving.
    ''' </summary>
    Public Function ProbarWhatsApp(nuevoToken As String) As WhatsAppPos.WhatsAppResultadoDTO
        Dim req As New GuardarConfigWhatsAppRequestDTO With {.Config = New WhatsAppPos.WhatsAppConfigDTO With {.NuevoToken = nuevoToken}}
        Return PostearJson(Of GuardarConfigWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/probar", req)
    End Function

    ''' <summary>
    ''' Phone number and template id go in EnvioPruebaWhatsAppRequestDTO, and the server's result
    ''' DTO is returned.
    ''' </summary>
    Public Function EnviarPruebaWhatsApp(telefono As String, plantillaId As Integer) As WhatsAppPos.WhatsAppResultadoDTO
        Dim req As New EnvioPruebaWhatsAppRequestDTO With {.Telefono = telefono, .PlantillaId = plantillaId}
        Return PostearJson(Of EnvioPruebaWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/enviar-prueba", req)
    End Function

    ''' <summary>
    ''' Returns the templates as typed PlantillaDTO objects.
    ''' </summary>
    Public Function ObtenerPlantillasWhatsApp() As List(Of WhatsAppPlantillasPos.PlantillaDTO)
        Return ObtenerJson(Of List(Of WhatsAppPlantillasPos.PlantillaDTO))("/api/whatsapp/plantillas")
    End Function

    ''' <summary>
    ''' Returns only the Id from WhatsAppIdResponseDTO after saving the template.
    ''' </summary>
    Public Function GuardarPlantillaWhatsApp(plantilla As WhatsAppPlantillasPos.PlantillaDTO) As Integer
        Return PostearJson(Of WhatsAppPlantillasPos.PlantillaDTO, WhatsAppIdResponseDTO)("/api/whatsapp/plantillas", plantilla).Id
    End Function

    ''' <summary>
    ''' Posts with no body to the template's adoptar-fabrica route and returns the result DTO.
    ''' </summary>
    Public Function AdoptarPlantillaDeFabricaWhatsApp(id As Integer) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of Object, WhatsAppPos.WhatsAppResultadoDTO)($"/api/whatsapp/plantillas/{id}/adoptar-fabrica", Nothing)
    End Function

#End Region

#Region "WHATSAPP"

    Public Function ObtenerColaWhatsApp(desde As Date, hasta As Date, estado As String) As List(Of WhatsAppPos.WhatsAppMensajeDTO)
        Return ObtenerJson(Of List(Of WhatsAppPos.WhatsAppMensajeDTO))(
            $"/api/whatsapp/cola?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&estado={Uri.EscapeDataString(If(estado, "TODOS"))}")
    End Function

    ''' <summary>
    ''' Returns the statistics DTO for the date range, sending dates only.
    ''' </summary>
    Public Function ObtenerEstadisticasWhatsApp(desde As Date, hasta As Date) As WhatsAppPos.WhatsAppEstadisticasDTO
        Return ObtenerJson(Of WhatsAppPos.WhatsAppEstadisticasDTO)(
            $"/api/whatsapp/estadisticas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    ''' <summary>
    ''' The queue message ids travel as a list of Long in IdsWhatsAppRequestDTO, the same shape
    ''' CancelarWhatsApp sends.
    ''' </summary>
    Public Function ReintentarWhatsApp(ids As List(Of Long)) As WhatsAppPos.WhatsAppResultadoDTO
        Dim req As New IdsWhatsAppRequestDTO With {.Ids = ids}
        Return PostearJson(Of IdsWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/cola/reintentar", req)
    End Function

    Public Function CancelarWhatsApp(ids As List(Of Long)) As WhatsAppPos.WhatsAppResultadoDTO
        Dim req As New IdsWhatsAppRequestDTO With {.Ids = ids}
        Return PostearJson(Of IdsWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/cola/cancelar", req)
    End Function

    ''' <summary>
    ''' Posts with no body to the queue's enviar-ahora route.
    ''' </summary>
    Public Function EnviarAhoraWhatsApp() As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of Object, WhatsAppPos.WhatsAppResultadoDTO)("/api/whatsapp/cola/enviar-ahora", Nothing)
    End Function

#End Region

#Region "WHATSAPP - canales y conversaciones atendidas desde el POS"

    ''' <summary>
    ''' Returns the channels the server lists under canales/mios.
    ''' </summary>
    Public Function CanalesWhatsAppMios() As List(Of WhatsAppCanalesPos.CanalDTO)
        Return ObtenerJson(Of List(Of WhatsAppCanalesPos.CanalDTO))("/api/whatsapp/canales/mios")
    End Function

    ''' <summary>
    ''' soloPendientes is written out as lowercase true or false, unlike the other Boolean
    ''' parameters here, which render as True or False.
    ''' </summary>
    Public Function ConversacionesWhatsApp(soloPendientes As Boolean, dias As Integer, Optional canalId As Integer = 0) As List(Of WhatsAppPanelPos.ConversacionDTO)
        Return ObtenerJson(Of List(Of WhatsAppPanelPos.ConversacionDTO))(
            $"/api/whatsapp/conversaciones?soloPendientes={If(soloPendientes, "true", "false")}&dias={dias}&canalId={canalId}")
    End Function

    ''' <summary> True si el servidor TELTAREL tiene WhatsApp configurado (sin traer la config). </summary>
    Public Function WhatsAppConfigurado() As Boolean
        ' Any exception, including a failed CargarUrlServidor or a network error, is turned into
        ' False.
        Try
            CargarUrlServidor()
            ' Blocks the calling thread until the GET completes, instead of awaiting it.
            Dim resp = _http.GetAsync(_urlServidor & "/api/whatsapp/estado").GetAwaiter().GetResult()
            If Not resp.IsSuccessStatusCode Then Return False
            ' Removing spaces lets "configurado": true match as well; tabs and line breaks are not
            ' removed.
            Dim json = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult().Replace(" ", "")
            ' A plain text search, so a "configurado":true anywhere in the body is enough to
            ' return True.
            Return json.Contains("""configurado"":true")
        Catch
            Return False
        End Try
    End Function

    ''' <summary> Numero de conversaciones WhatsApp pendientes de contestar (para el aviso). 0 si hay error. </summary>
    Public Function PendientesWhatsApp() As Integer
        ' Any exception gives 0, so callers cannot tell an error from having no pending
        ' conversations.
        Try
            CargarUrlServidor()
            Dim resp = _http.GetAsync(_urlServidor & "/api/whatsapp/conversaciones/pendientes").GetAwaiter().GetResult()
            If Not resp.IsSuccessStatusCode Then Return 0
            Dim n As Integer
            ' Whitespace and then quotes are trimmed, so a body of 3 or "3" both yield 3, while
            ' anything that is not an integer yields 0.
            Return If(Integer.TryParse(resp.Content.ReadAsStringAsync().GetAwaiter().GetResult().Trim().Trim(""""c), n), n, 0)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The phone number is escaped into the path, so a leading + goes out as %2B; Nothing becomes
    ''' an empty segment.
    ''' </summary>
    Public Function ConversacionWhatsApp(telefono As String) As WhatsAppPanelPos.DetalleConversacionDTO
        Return ObtenerJson(Of WhatsAppPanelPos.DetalleConversacionDTO)(
            $"/api/whatsapp/conversaciones/{Uri.EscapeDataString(If(telefono, ""))}")
    End Function

    ''' <summary> Descarga la imagen de un comprobante recibido por WhatsApp (bytes, null si no existe). </summary>
    Public Function ImagenComprobanteWhatsApp(comprobanteId As Long) As Byte()
        ' Unlike WhatsAppConfigurado, this method has no Try, so exceptions from loading the URL
        ' or sending reach the caller.
        CargarUrlServidor()
        Dim resp = _http.GetAsync($"{_urlServidor}/api/whatsapp/comprobantes/{comprobanteId}/imagen").GetAwaiter().GetResult()
        ' A 404 returns Nothing for a missing image; every other status is passed to AsegurarExito
        ' before the bytes are read.
        If resp.StatusCode = HttpStatusCode.NotFound Then Return Nothing
        AsegurarExito(resp)
        Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Sends the phone number and reply text in ResponderConversacionRequestDTO.
    ''' </summary>
    Public Function ResponderConversacionWhatsApp(telefono As String, texto As String) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of ResponderConversacionRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)(
            "/api/whatsapp/conversaciones/responder", New ResponderConversacionRequestDTO With {.Telefono = telefono, .Texto = texto})
    End Function

    ''' <summary>
    ''' Reuses ResponderConversacionRequestDTO with only Telefono set, since atender takes no text.
    ''' </summary>
    Public Function AtenderConversacionWhatsApp(telefono As String) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of ResponderConversacionRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)(
            "/api/whatsapp/conversaciones/atender", New ResponderConversacionRequestDTO With {.Telefono = telefono})
    End Function

    ''' <summary>Asigna (o libera con clienteId=0) el cliente de la ficha de una conversacion.</summary>
    Public Function AsignarClienteConversacionWhatsApp(telefono As String, clienteId As Integer) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of AsignarClienteConversacionRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)(
            "/api/whatsapp/conversaciones/asignar", New AsignarClienteConversacionRequestDTO With {.Telefono = telefono, .ClienteId = clienteId})
    End Function

#End Region

#Region "WHATSAPP - consentimiento (listas de difusion cliente/empleado)"

    Public Function ObtenerConsentimientosWhatsApp(estado As String) As List(Of WhatsAppPos.WhatsAppConsentimientoDTO)
        Return ObtenerJson(Of List(Of WhatsAppPos.WhatsAppConsentimientoDTO))($"/api/whatsapp/consentimiento?estado={Uri.EscapeDataString(If(estado, "TODOS"))}")
    End Function

    ''' <summary>
    ''' A tipo of Nothing is sent as CLIENTE.
    ''' </summary>
    Public Function ObtenerCandidatosConsentimientoWhatsApp(tipo As String) As List(Of WhatsAppPos.WhatsAppConsentimientoDTO)
        Return ObtenerJson(Of List(Of WhatsAppPos.WhatsAppConsentimientoDTO))($"/api/whatsapp/consentimiento/candidatos?tipo={Uri.EscapeDataString(If(tipo, "CLIENTE"))}")
    End Function

    ''' <summary>
    ''' Posts the consent record as is; the response is ignored.
    ''' </summary>
    Public Sub GuardarConsentimientoWhatsApp(dto As WhatsAppPos.WhatsAppConsentimientoDTO)
        PostearJson(Of WhatsAppPos.WhatsAppConsentimientoDTO, Object)("/api/whatsapp/consentimiento", dto)
    End Sub

#End Region

#Region "Eventos de WhatsApp (mensajes automaticos por modulo)"

    ''' <summary>
    ''' Returns the per-module automatic message events as typed EventoDTO objects.
    ''' </summary>
    Public Function ObtenerEventosWhatsApp() As List(Of WhatsAppEventosPos.EventoDTO)
        Return ObtenerJson(Of List(Of WhatsAppEventosPos.EventoDTO))("/api/whatsapp/eventos")
    End Function

    ''' <summary>
    ''' Posts one event definition as is; the response is ignored.
    ''' </summary>
    Public Sub GuardarEventoWhatsApp(evento As WhatsAppEventosPos.EventoDTO)
        PostearJson(Of WhatsAppEventosPos.EventoDTO, Object)("/api/whatsapp/eventos", evento)
    End Sub

    ' Activa o desactiva de un jalon todos los eventos de un modulo (VENTAS/COMPRAS/...).
    Public Function ActivarModuloWhatsApp(modulo As String, activo As Boolean) As WhatsAppPos.WhatsAppResultadoDTO
        Return PostearJson(Of ActivarModuloWhatsAppRequestDTO, WhatsAppPos.WhatsAppResultadoDTO)(
            "/api/whatsapp/eventos/modulo", New ActivarModuloWhatsAppRequestDTO With {.Modulo = modulo, .Activo = activo})
    End Function

#End Region

#Region "CARTA PORTE"

    ''' <summary>
    ''' Builds from a TELTAREL shipment plus one leg and posts to desde-embarque-teltarel;
    ''' CartaPorteDesdeEmbarqueKepler instead sends a folio string to desde-embarque.
    ''' </summary>
    Public Function CartaPorteDesdeEmbarque(embarqueId As Integer, tramoId As Integer) As CartaPorteDTO
        ' embarqueId travels in the Id field of the request, next to tramoId.
        Return PostearJson(Of CartaPorteIdRequestDTO, CartaPorteDTO)(
            "/api/logistica/carta-porte/desde-embarque-teltarel", New CartaPorteIdRequestDTO With {.Id = embarqueId, .TramoId = tramoId})
    End Function

    ''' <summary>
    ''' texto and origen each become an empty value when Nothing, and both are escaped.
    ''' </summary>
    Public Function CartaPorteListado(desde As Date, hasta As Date, texto As String, origen As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/logistica/carta-porte?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&texto={Uri.EscapeDataString(If(texto, ""))}&origen={Uri.EscapeDataString(If(origen, ""))}"))
    End Function

    ''' <summary>
    ''' Loads one carta porte by its Long id.
    ''' </summary>
    Public Function CartaPorteDetalle(id As Long) As CartaPorteDTO
        Return ObtenerJson(Of CartaPorteDTO)($"/api/logistica/carta-porte/{id}")
    End Function

    ''' <summary>
    ''' nombre must not be Nothing: unlike the other escaped values here it has no If fallback, and
    ''' Uri.EscapeDataString throws on null.
    ''' </summary>
    Public Function CartaPorteCatalogo(nombre As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/logistica/carta-porte/catalogo/{Uri.EscapeDataString(nombre)}"))
    End Function

    Public Function CartaPorteOrigen() As (Nombre As String, Externo As Boolean)
        ' Any failure loading the origin falls back to ("TELTAREL", False), and so does a null
        ' answer. A null Nombre on its own falls back to "TELTAREL" but keeps the server's Externo
        ' flag.
        Try
            Dim o = ObtenerJson(Of CartaPorteOrigenDTO)("/api/logistica/carta-porte/origen")
            Return (If(o?.Nombre, "TELTAREL"), o IsNot Nothing AndAlso o.Externo)
        Catch
            Return ("TELTAREL", False)
        End Try
    End Function

    ''' <summary>
    ''' Lists the shipments available for the date range as a table.
    ''' </summary>
    Public Function CartaPorteEmbarquesKepler(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/logistica/carta-porte/embarques?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    ''' <summary>
    ''' Posts the caller's request as is and returns the carta porte the server builds from it.
    ''' </summary>
    Public Function CartaPorteNueva(req As CartaPorteNuevaRequestDTO) As CartaPorteDTO
        Return PostearJson(Of CartaPorteNuevaRequestDTO, CartaPorteDTO)("/api/logistica/carta-porte/nueva", req)
    End Function

    ''' <summary>
    ''' Remission folios go as a list of strings, together with the vehicle and driver ids.
    ''' </summary>
    Public Function CartaPorteDesdeRemisiones(remisiones As List(Of String), vehiculoId As Integer, choferId As Integer) As CartaPorteDTO
        Return PostearJson(Of CartaPorteDesdeRemisionesRequestDTO, CartaPorteDTO)(
            "/api/logistica/carta-porte/desde-remisiones", New CartaPorteDesdeRemisionesRequestDTO With {.Remisiones = remisiones, .VehiculoId = vehiculoId, .ChoferId = choferId})
    End Function

    ''' <summary>
    ''' The folio is sent in the Embarque field of CartaPorteEmbarqueRequestDTO.
    ''' </summary>
    Public Function CartaPorteDesdeEmbarqueKepler(folio As String) As CartaPorteDTO
        Return PostearJson(Of CartaPorteEmbarqueRequestDTO, CartaPorteDTO)(
            "/api/logistica/carta-porte/desde-embarque", New CartaPorteEmbarqueRequestDTO With {.Embarque = folio})
    End Function

    ''' <summary>
    ''' Adds remissions to an existing carta porte by id and returns the updated DTO.
    ''' </summary>
    Public Function CartaPorteLigarRemisiones(id As Long, remisiones As List(Of String)) As CartaPorteDTO
        Return PostearJson(Of CartaPorteLigarRemisionesRequestDTO, CartaPorteDTO)(
            "/api/logistica/carta-porte/ligar-remisiones", New CartaPorteLigarRemisionesRequestDTO With {.Id = id, .Remisiones = remisiones})
    End Function

    ''' <summary>
    ''' Returns the generated shipment's Id as an Integer, although the carta porte id sent is a
    ''' Long.
    ''' </summary>
    Public Function CartaPorteGenerarEmbarque(id As Long) As Integer
        ' Only Id is set: SucursalId 0 makes the server use the session's main branch.
        Return PostearJson(Of CartaPorteGenerarEmbarqueRequestDTO, IdResponseDTO)(
            "/api/logistica/carta-porte/generar-embarque", New CartaPorteGenerarEmbarqueRequestDTO With {.Id = id}).Id
    End Function

    ''' <summary>
    ''' Posts the whole DTO and returns the server's copy, so callers should use the returned object
    ''' and not the one they passed.
    ''' </summary>
    Public Function CartaPorteGuardar(cp As CartaPorteDTO) As CartaPorteDTO
        Return PostearJson(Of CartaPorteDTO, CartaPorteDTO)("/api/logistica/carta-porte/guardar", cp)
    End Function

#End Region

End Module

''' <summary>Lo que contesta GET /api/logistica/carta-porte/origen: de donde salen las cartas porte.</summary>
Friend Class CartaPorteOrigenDTO
    ''' <summary>
    ''' May arrive as null; CartaPorteOrigen then uses "TELTAREL".
    ''' </summary>
    Public Property Nombre As String
    ''' <summary>Las remisiones vienen de un sistema externo (no de TELTAREL).</summary>
    Public Property Externo As Boolean
End Class

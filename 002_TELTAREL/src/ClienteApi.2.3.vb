' Synchronous client for the payroll (Nómina) and HR (RH) HTTP endpoints, where each public member
' maps to one endpoint. Route ids and query parameters are built into the path. Arguments are
' wrapped in a request DTO and sent with PostearJson, and reads go through ObtenerJson or
' ObtenerJsonOPcional. Tabular replies arrive as DataTableJsonDTO and are turned into a DataTable
' by DataTableJson.DeJson, while other reads return their typed DTO or list as received. Saves
' mostly return the Id from IdResponseDTO. Only the employee photo download uses _http and
' _urlServidor directly, and it must call CargarUrlServidor before reading the URL.
Imports System.Net.Http
Imports System.Text.Json
Imports System.Web
Imports TELTAREL.Desktop.Core

Partial Public Module ClienteApi

    ' ── Nómina: puestos ───────────────────────────────────────────────────────

    Public Function NominaGuardarPuesto(id As Integer, descripcion As String, activo As Boolean) As Integer
        ' Sends Id, Descripcion and Activo in a CatalogoDescripcionRequestDTO and returns the Id
        ' from the response.
        Return PostearJson(Of CatalogoDescripcionRequestDTO, IdResponseDTO)(
            "/api/nomina/puestos",
            New CatalogoDescripcionRequestDTO With {.Id = id, .Descripcion = descripcion, .Activo = activo}).Id
    End Function

    ' ── Nómina: catálogos de RH ───────────────────────────────────────────────

    Public Function NominaTiposContrato(Optional incluirInactivos As Boolean = False) As DataTable
        ' The Boolean is interpolated as is, so the query carries "True" or "False" from
        ' Boolean.ToString. Most RH methods below lower-case it to "true"/"false".
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/tipos-contrato?incluirInactivos={incluirInactivos}"))
    End Function

    Public Function NominaGuardarTipoContrato(id As Integer, descripcion As String, activo As Boolean) As Integer
        ' Uses the same body and return shape as NominaGuardarPuesto, and only the endpoint
        ' differs. A change to CatalogoDescripcionRequestDTO therefore affects both catalogs.
        Return PostearJson(Of CatalogoDescripcionRequestDTO, IdResponseDTO)(
            "/api/nomina/tipos-contrato",
            New CatalogoDescripcionRequestDTO With {.Id = id, .Descripcion = descripcion, .Activo = activo}).Id
    End Function

    Public Function NominaDiasFestivos(anio As Integer) As DataTable
        ' The year is the only query value sent, as a plain integer.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/dias-festivos?anio={anio}"))
    End Function

    Public Function NominaGuardarDiaFestivo(id As Integer, fecha As Date, descripcion As String) As Integer
        ' Fecha travels as a Date inside the JSON body, so its text form comes from PostearJson's
        ' serialization. It is not formatted as yyyy-MM-dd the way some query strings below are.
        Return PostearJson(Of DiaFestivoRequestDTO, IdResponseDTO)(
            "/api/nomina/dias-festivos",
            New DiaFestivoRequestDTO With {.Id = id, .Fecha = fecha, .Descripcion = descripcion}).Id
    End Function

    Public Sub NominaEliminarDiaFestivo(id As Integer)
        ' Deletion is a POST to an ".../eliminar" route with Nothing as body and the reply
        ' discarded, so the id travels only in the path. Jefes, conceptos, reglas,
        ' empleado-conceptos and créditos follow the same pattern.
        PostearJson(Of Object, Object)($"/api/nomina/dias-festivos/{id}/eliminar", Nothing)
    End Sub

    ' ── Nómina: config por sucursal ───────────────────────────────────────────

    Public Function NominaConfigSucursal(sucursalId As Integer) As ConfigNominaSucursalDTO
        ' Returns the DTO directly with no DataTable conversion. NominaGuardarConfigSucursal posts
        ' a whole ConfigNominaSucursalDTO, not single fields, so a read-modify-post round trip
        ' keeps the other values.
        Return ObtenerJson(Of ConfigNominaSucursalDTO)($"/api/nomina/config-sucursal/{sucursalId}")
    End Function

    Public Sub NominaGuardarConfigSucursal(dto As ConfigNominaSucursalDTO)
        PostearJson(Of ConfigNominaSucursalDTO, Object)("/api/nomina/config-sucursal", dto)
    End Sub

    ' ── Nómina: empleados ─────────────────────────────────────────────────────

    Public Function NominaEmpleados(Optional sucursalId As Integer = 0, Optional filtroTexto As String = "",
                                    Optional incluirInactivos As Boolean = False) As DataTable
        ' A Nothing filtroTexto becomes "" first, because Uri.EscapeDataString throws
        ' ArgumentNullException on Nothing. Escaping keeps characters such as & or spaces from
        ' breaking the query, so "a&b c" is sent as "a%26b%20c". A sucursalId of 0 is still sent
        ' as sucursalId=0.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/empleados?sucursalId={sucursalId}&filtroTexto={Uri.EscapeDataString(If(filtroTexto, ""))}" &
            $"&incluirInactivos={incluirInactivos}"))
    End Function

    Public Function NominaEmpleado(id As Integer) As EmpleadoNominaDTO
        ' Single-record reads for empleado, regla and stored archivos use ObtenerJsonOPcional,
        ' while lists and config use ObtenerJson, so callers of this one should check the result
        ' before using it.
        Return ObtenerJsonOPcional(Of EmpleadoNominaDTO)($"/api/nomina/empleados/{id}")
    End Function

    Public Function NominaGuardarEmpleado(dto As EmpleadoNominaDTO) As Integer
        ' The whole EmpleadoNominaDTO is the body, and the Id returned is the one in the server's
        ' IdResponseDTO.
        Return PostearJson(Of EmpleadoNominaDTO, IdResponseDTO)("/api/nomina/empleados", dto).Id
    End Function

    Public Function NominaEliminarEmpleado(id As Integer) As String
        ' Returns the text in TextoResponseDTO.Valor instead of an id, with no body sent.
        Return PostearJson(Of Object, TextoResponseDTO)($"/api/nomina/empleados/{id}/eliminar", Nothing).Valor
    End Function

    Public Function NominaChecadasTotalDeEmpleado(id As Integer) As Integer
        ' The count comes back in the Id field of IdResponseDTO, not in a ConteoResponseDTO like
        ' the RH totals below.
        Return ObtenerJson(Of IdResponseDTO)($"/api/nomina/empleados/{id}/checadas-total").Id
    End Function

    Public Function NominaEliminarEmpleadoReasignando(id As Integer, destinoId As Integer) As String
        ' The employee being removed goes in the route and the target employee goes in the body as
        ' IdRequestDTO.Id. Swapping the two arguments acts on the wrong records.
        Return PostearJson(Of IdRequestDTO, TextoResponseDTO)(
            $"/api/nomina/empleados/{id}/eliminar-reasignando", New IdRequestDTO With {.Id = destinoId}).Valor
    End Function

    Public Function NominaFotoEmpleado(id As Integer) As Byte()
        ' Must run before _urlServidor is read, because this method builds its absolute URL itself
        ' instead of going through ObtenerJson.
        CargarUrlServidor()
        ' Blocks on the async request with GetAwaiter().GetResult(), which rethrows the original
        ' exception rather than an AggregateException. Using disposes the response once the bytes
        ' are read.
        Using resp = _http.GetAsync($"{_urlServidor}/api/nomina/empleados/{id}/foto").GetAwaiter().GetResult()
            ' A non-success status returns Nothing instead of raising, so to the caller a missing
            ' photo and a server error look the same.
            If Not resp.IsSuccessStatusCode Then Return Nothing
            ' The body bytes are returned raw, with no Base64 decoding, unlike the archivo reads
            ' that come wrapped in JSON.
            Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
        End Using
    End Function

    Public Sub NominaGuardarFotoEmpleado(id As Integer, foto As Byte())
        ' A Nothing or zero-length array is sent as an empty string. Anything else is
        ' Base64-encoded, so three bytes become four characters.
        PostearJson(Of FotoRequestDTO, Object)(
            $"/api/nomina/empleados/{id}/foto",
            New FotoRequestDTO With {.ContenidoBase64 = If(foto Is Nothing OrElse foto.Length = 0, "", Convert.ToBase64String(foto))})
    End Sub

    ' ── Nómina: conceptos del empleado ───────────────────────────────────────

    Public Function NominaConceptosDeEmpleado(empleadoId As Integer) As DataTable
        ' The employee id is in the route, and the reply is converted to a DataTable like the
        ' other list reads.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/empleados/{empleadoId}/conceptos"))
    End Function

    Public Function NominaAsignarConcepto(empleadoId As Integer, conceptoId As Integer, valorOverride As Decimal?,
                                          fechaInicio As Date?, fechaFin As Date?, activo As Boolean) As Integer
        ' ValorOverride, FechaInicio and FechaFin are nullable and passed through unchanged, so
        ' Nothing reaches PostearJson as Nothing rather than as zero or a default date.
        Return PostearJson(Of AsignarConceptoRequestDTO, IdResponseDTO)(
            "/api/nomina/empleado-conceptos",
            New AsignarConceptoRequestDTO With {
                .EmpleadoId = empleadoId, .ConceptoId = conceptoId, .ValorOverride = valorOverride,
                .FechaInicio = fechaInicio, .FechaFin = fechaFin, .Activo = activo}).Id
    End Function

    Public Sub NominaQuitarConceptoDeEmpleado(id As Integer)
        ' The id here identifies an empleado-conceptos row, the one returned by
        ' NominaAsignarConcepto, not the ConceptoId.
        PostearJson(Of Object, Object)($"/api/nomina/empleado-conceptos/{id}/eliminar", Nothing)
    End Sub

    ' ── Nómina: jefes ─────────────────────────────────────────────────────────

    Public Function NominaJefes(Optional sucursalId As Integer = 0) As DataTable
        ' The default sucursalId of 0 is still sent explicitly as sucursalId=0.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/jefes?sucursalId={sucursalId}"))
    End Function

    Public Function NominaGuardarJefe(id As Integer, empleadoId As Integer, sucursalId As Integer, activo As Boolean) As Integer
        ' EmpleadoId and SucursalId are both sent with the jefe row Id, and the returned Id comes
        ' from IdResponseDTO.
        Return PostearJson(Of JefeRequestDTO, IdResponseDTO)(
            "/api/nomina/jefes",
            New JefeRequestDTO With {.Id = id, .EmpleadoId = empleadoId, .SucursalId = sucursalId, .Activo = activo}).Id
    End Function

    Public Sub NominaEliminarJefe(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/jefes/{id}/eliminar", Nothing)
    End Sub

    ' ── Nómina: conceptos de pago ─────────────────────────────────────────────

    Public Function NominaConceptos(Optional incluirInactivos As Boolean = False) As DataTable
        ' Sent as "True"/"False", like the other Nómina catalog flags.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/conceptos?incluirInactivos={incluirInactivos}"))
    End Function

    Public Function NominaGuardarConcepto(dto As ConceptoNominaDTO) As Integer
        ' Posts the full ConceptoNominaDTO as received and returns the Id from the reply.
        Return PostearJson(Of ConceptoNominaDTO, IdResponseDTO)("/api/nomina/conceptos", dto).Id
    End Function

    Public Sub NominaEliminarConcepto(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/conceptos/{id}/eliminar", Nothing)
    End Sub

    ' ── Nómina: variables ─────────────────────────────────────────────────────

    Public Function NominaVariables() As DataTable
        ' No query parameters are sent, and every row the endpoint returns is loaded.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/variables"))
    End Function

    Public Function NominaGuardarVariable(id As Integer, nombre As String, descripcion As String,
                                          tipoDato As String, origen As String, activo As Boolean) As Integer
        ' TipoDato and Origen are passed as free strings, and this method does not check them.
        Return PostearJson(Of VariableNominaRequestDTO, IdResponseDTO)(
            "/api/nomina/variables",
            New VariableNominaRequestDTO With {
                .Id = id, .Nombre = nombre, .Descripcion = descripcion,
                .TipoDato = tipoDato, .Origen = origen, .Activo = activo}).Id
    End Function

    ' ── Nómina: reglas por sucursal ───────────────────────────────────────────

    Public Function NominaReglas(Optional incluirInactivas As Boolean = False) As DataTable
        ' The query key is incluirInactivas, which matches the parameter name. The value is "True"
        ' or "False".
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/reglas?incluirInactivas={incluirInactivas}"))
    End Function

    Public Function NominaRegla(id As Integer) As ReglaNominaDTO
        Return ObtenerJsonOPcional(Of ReglaNominaDTO)($"/api/nomina/reglas/{id}")
    End Function

    Public Function NominaGuardarRegla(dto As ReglaNominaDTO) As Integer
        ' Posts the caller's ReglaNominaDTO unchanged, so any field it leaves unset goes out that
        ' way.
        Return PostearJson(Of ReglaNominaDTO, IdResponseDTO)(
            "/api/nomina/reglas", dto).Id
    End Function

    Public Sub NominaEliminarRegla(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/reglas/{id}/eliminar", Nothing)
    End Sub

    ' ── Prenómina ──

    Public Function NominaCalcularPrenomina(periodoId As Integer, sucursalId As Integer,
                                            inicio As Date, fin As Date) As PrenominaCalculoDTO
        ' Leaves Cerrar and Fuentes at their PrenominaRequestDTO defaults, whereas
        ' NominaGuardarPrenomina fills both. Both post the same DTO type and return a
        ' PrenominaCalculoDTO.
        Return PostearJson(Of PrenominaRequestDTO, PrenominaCalculoDTO)(
            "/api/nomina/prenomina/calcular",
            New PrenominaRequestDTO With {.PeriodoId = periodoId, .SucursalId = sucursalId,
                                          .FechaInicio = inicio, .FechaFin = fin})
    End Function

    Public Function NominaGuardarPrenomina(periodoId As Integer, sucursalId As Integer,
                                           inicio As Date, fin As Date, cerrar As Boolean,
                                           Optional fuentes As List(Of FuentePagoNominaDTO) = Nothing) As PrenominaCalculoDTO
        ' fuentes defaults to Nothing and is assigned as given, so a call without it sends Fuentes
        ' as Nothing. Cerrar carries the caller's flag.
        Return PostearJson(Of PrenominaRequestDTO, PrenominaCalculoDTO)(
            "/api/nomina/prenomina/guardar",
            New PrenominaRequestDTO With {.PeriodoId = periodoId, .SucursalId = sucursalId,
                                          .FechaInicio = inicio, .FechaFin = fin, .Cerrar = cerrar,
                                          .Fuentes = fuentes})
    End Function

    Public Function NominaFuentesPago(sucursalId As Integer, neto As Decimal) As FuentesNominaDTO
        ' neto is formatted with InvariantCulture, so the decimal separator is always a dot:
        ' 1234.5 is sent as "1234.5" even where the current culture would write "1234,5".
        Return ObtenerJson(Of FuentesNominaDTO)(
            $"/api/nomina/prenomina/fuentes?sucursalId={sucursalId}&neto={neto.ToString(System.Globalization.CultureInfo.InvariantCulture)}")
    End Function

    Public Function NominaEstadoPago(prenominaId As Integer) As PagoNominaDTO
        ' Read only. The prenómina id is in the route and the PagoNominaDTO is returned as
        ' received.
        Return ObtenerJson(Of PagoNominaDTO)($"/api/nomina/prenomina/{prenominaId}/pago")
    End Function

    Public Function NominaPagar(prenominaId As Integer, fuentes As List(Of FuentePagoNominaDTO)) As PagoNominaDTO
        ' The body holds only Fuentes, and the prenómina being paid is identified by the route id.
        Return PostearJson(Of PagarNominaRequestDTO, PagoNominaDTO)(
            $"/api/nomina/prenomina/{prenominaId}/pagar",
            New PagarNominaRequestDTO With {.Fuentes = fuentes})
    End Function

    Public Function NominaReabrirPrenomina(id As Integer, motivo As String) As String
        ' The motive goes in a MotivoRequestDTO body, and the reply is read as text rather than an
        ' id.
        Dim r = PostearJson(Of MotivoRequestDTO, TextoResponseDTO)(
            $"/api/nomina/prenomina/{id}/reabrir",
            New MotivoRequestDTO With {.Motivo = motivo})
        ' r?.Valor yields Nothing when either r or its Valor is Nothing, and If(..., "") turns
        ' that into an empty string, so this method never returns Nothing.
        Return If(r?.Valor, "")
    End Function

    Public Sub NominaRestablecerEmpleado(empleadoId As Integer, inicio As Date, fin As Date)
        ' Reuses DiferirRequestDTO for the restablecer-empleado endpoint, filling only the
        ' employee and date range.
        PostearJson(Of DiferirRequestDTO, Object)(
            "/api/nomina/prenomina/restablecer-empleado",
            New DiferirRequestDTO With {.EmpleadoId = empleadoId,
                                        .FechaInicio = inicio, .FechaFin = fin})
    End Sub

    Public Function NominaPrenominas(sucursalId As Integer, desde As Date,
                                     hasta As Date) As DataTable
        ' The yyyy-MM-dd format inside the interpolation is applied with the current culture.
        ' RhMinutas instead formats with InvariantCulture explicitly.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/prenominas?sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    Public Function NominaPeriodoSugerido(sucursalId As Integer,
                                           Optional referencia As Date? = Nothing,
                                           Optional periodoId As Integer = 0) As RangoPeriodoDTO
        ' sucursalId is always present. The optional parts below are appended only when supplied.
        Dim url = $"/api/nomina/periodo-sugerido?sucursalId={sucursalId}"
        ' Without a referencia the parameter is left out of the query entirely, not sent empty.
        If referencia.HasValue Then url &= $"&referencia={referencia.Value:yyyy-MM-dd}"
        ' A periodoId of 0 or less is not sent, so sucursalId 3 with no referencia and periodoId 0
        ' requests "/api/nomina/periodo-sugerido?sucursalId=3".
        If periodoId > 0 Then url &= $"&periodoId={periodoId}"
        Return ObtenerJson(Of RangoPeriodoDTO)(url)
    End Function

    Public Sub NominaGuardarCaptura(dto As PrenominaCapturaDTO)
        ' Posts the capture DTO and discards the reply.
        PostearJson(Of PrenominaCapturaDTO, Object)("/api/nomina/prenomina/captura", dto)
    End Sub

    Public Sub NominaAutorizarConcepto(empleadoId As Integer, conceptoId As Integer,
                                        inicio As Date, fin As Date, nota As String)
        ' Sends the same AutorizarConceptoRequestDTO as NominaDarDeBajaConcepto. Only the route,
        ' autorizar-concepto or baja-concepto, decides which action is requested.
        PostearJson(Of AutorizarConceptoRequestDTO, Object)(
            "/api/nomina/prenomina/autorizar-concepto",
            New AutorizarConceptoRequestDTO With {.EmpleadoId = empleadoId,
                                                  .ConceptoId = conceptoId,
                                                  .FechaInicio = inicio, .FechaFin = fin,
                                                  .Nota = nota})
    End Sub

    Public Sub NominaDarDeBajaConcepto(empleadoId As Integer, conceptoId As Integer,
                                        inicio As Date, fin As Date, nota As String)
        ' The body is identical to NominaAutorizarConcepto, so the route is the only thing that
        ' makes this a removal.
        PostearJson(Of AutorizarConceptoRequestDTO, Object)(
            "/api/nomina/prenomina/baja-concepto",
            New AutorizarConceptoRequestDTO With {.EmpleadoId = empleadoId,
                                                  .ConceptoId = conceptoId,
                                                  .FechaInicio = inicio, .FechaFin = fin,
                                                  .Nota = nota})
    End Sub

    ' ── RH: tipos de incidencia ───────────────────────────────────────────────

    Public Function RhIncidenciaTipos(Optional filtro As String = "", Optional soloActivos As Boolean = False) As List(Of RhIncidenciaTipoDTO)
        ' RH reads lower-case the Boolean to "true"/"false". filtro is made non-Nothing and
        ' escaped as in NominaEmpleados.
        Return ObtenerJson(Of List(Of RhIncidenciaTipoDTO))(
            $"/api/rh/incidencia-tipos?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivos={soloActivos.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarIncidenciaTipo(dto As RhIncidenciaTipoDTO) As Integer
        Return PostearJson(Of RhIncidenciaTipoDTO, IdResponseDTO)("/api/rh/incidencia-tipos", dto).Id
    End Function

    Public Sub RhCambiarActivoIncidenciaTipo(id As Integer, activo As Boolean)
        ' The new Activo state travels in the query string while the body is Nothing. The same
        ' shape is used for documento-tipos.
        PostearJson(Of Object, Object)(
            $"/api/rh/incidencia-tipos/{id}/activo?activo={activo.ToString().ToLowerInvariant()}", Nothing)
    End Sub

    ' ── RH: skills ────────────────────────────────────────────────────────────

    Public Function RhSkills(Optional filtro As String = "", Optional soloActivos As Boolean = False) As List(Of RhSkillDTO)
        ' Same query shape as RhIncidenciaTipos: an escaped filtro plus a lower-cased soloActivos.
        Return ObtenerJson(Of List(Of RhSkillDTO))(
            $"/api/rh/skills?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivos={soloActivos.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarSkill(dto As RhSkillDTO) As Integer
        Return PostearJson(Of RhSkillDTO, IdResponseDTO)("/api/rh/skills", dto).Id
    End Function

    ' ── RH: preguntas de entrevista ───────────────────────────────────────────

    Public Function RhPreguntas(Optional filtro As String = "", Optional soloActivas As Boolean = False) As List(Of RhPreguntaDTO)
        ' The flag key here is soloActivas, matching the parameter, not soloActivos.
        Return ObtenerJson(Of List(Of RhPreguntaDTO))(
            $"/api/rh/preguntas?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivas={soloActivas.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarPregunta(dto As RhPreguntaDTO) As Integer
        Return PostearJson(Of RhPreguntaDTO, IdResponseDTO)("/api/rh/preguntas", dto).Id
    End Function

    ' ── RH: entrevistadores ───────────────────────────────────────────────────

    Public Function RhEntrevistadores(Optional soloActivos As Boolean = False) As List(Of RhEntrevistadorDTO)
        ' Only the lower-cased soloActivos flag is sent, with no text filter.
        Return ObtenerJson(Of List(Of RhEntrevistadorDTO))(
            $"/api/rh/entrevistadores?soloActivos={soloActivos.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarEntrevistador(dto As RhEntrevistadorDTO) As Integer
        Return PostearJson(Of RhEntrevistadorDTO, IdResponseDTO)("/api/rh/entrevistadores", dto).Id
    End Function

    ' ── RH: perfil del puesto, skills y cuestionario ──────────────────────────

    Public Function RhPuestoPerfil(puestoId As Integer) As RhPuestoPerfilDTO
        ' puestoId goes as a query parameter, not in the route, for the perfil, puesto-skills and
        ' puesto-preguntas reads.
        Return ObtenerJson(Of RhPuestoPerfilDTO)($"/api/rh/puesto-perfil?puestoId={puestoId}")
    End Function

    Public Function RhGuardarPuestoPerfil(dto As RhPuestoPerfilDTO) As Integer
        Return PostearJson(Of RhPuestoPerfilDTO, IdResponseDTO)("/api/rh/puesto-perfil", dto).Id
    End Function

    Public Function RhSkillsDePuesto(puestoId As Integer) As List(Of RhPuestoSkillDTO)
        Return ObtenerJson(Of List(Of RhPuestoSkillDTO))($"/api/rh/puesto-skills?puestoId={puestoId}")
    End Function

    Public Sub RhAsignarSkill(dto As RhPuestoSkillDTO)
        PostearJson(Of RhPuestoSkillDTO, Object)("/api/rh/puesto-skills", dto)
    End Sub

    Public Sub RhQuitarSkill(puestoId As Integer, skillId As Integer)
        ' The link is identified by the puestoId and skillId pair in the query, with no body, so
        ' no link id is needed.
        PostearJson(Of Object, Object)($"/api/rh/puesto-skills/quitar?puestoId={puestoId}&skillId={skillId}", Nothing)
    End Sub

    Public Function RhPreguntasDePuesto(puestoId As Integer) As List(Of RhPuestoPreguntaDTO)
        Return ObtenerJson(Of List(Of RhPuestoPreguntaDTO))($"/api/rh/puesto-preguntas?puestoId={puestoId}")
    End Function

    Public Sub RhAsignarPregunta(dto As RhPuestoPreguntaDTO)
        PostearJson(Of RhPuestoPreguntaDTO, Object)("/api/rh/puesto-preguntas", dto)
    End Sub

    Public Sub RhQuitarPregunta(puestoId As Integer, preguntaId As Integer)
        ' Mirrors RhQuitarSkill, with preguntaId in place of skillId.
        PostearJson(Of Object, Object)($"/api/rh/puesto-preguntas/quitar?puestoId={puestoId}&preguntaId={preguntaId}", Nothing)
    End Sub

    ' ── RH: vacantes e historial de entrevistas ───────────────────────────────

    Public Function RhVacantes(Optional soloAbiertas As Boolean = True,
                               Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As List(Of RhVacanteDTO)
        ' soloAbiertas defaults to True, so a call with no arguments still sends
        ' soloAbiertas=true.
        Dim url = $"/api/rh/vacantes?soloAbiertas={soloAbiertas.ToString().ToLowerInvariant()}"
        ' Each bound is appended only when it has a value, so passing only desde yields a query
        ' with no hasta key at all.
        If desde.HasValue Then url &= $"&desde={desde.Value:yyyy-MM-dd}"
        If hasta.HasValue Then url &= $"&hasta={hasta.Value:yyyy-MM-dd}"
        Return ObtenerJson(Of List(Of RhVacanteDTO))(url)
    End Function

    Public Function RhGuardarVacante(dto As RhVacanteDTO) As Integer
        Return PostearJson(Of RhVacanteDTO, IdResponseDTO)("/api/rh/vacantes", dto).Id
    End Function

    Public Function RhEntrevistas(Optional vacanteId As Integer = 0, Optional filtro As String = "",
                                  Optional soloActivas As Boolean = True) As List(Of RhEntrevistaDTO)
        ' vacanteId 0 is still sent. Here soloActivas defaults to True, while the RH catalog reads
        ' above default to False.
        Return ObtenerJson(Of List(Of RhEntrevistaDTO))(
            $"/api/rh/entrevistas?vacanteId={vacanteId}&filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivas={soloActivas.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarEntrevista(dto As RhEntrevistaDTO) As Integer
        Return PostearJson(Of RhEntrevistaDTO, IdResponseDTO)("/api/rh/entrevistas", dto).Id
    End Function

    Public Sub RhGuardarArchivoEntrevista(entrevistaId As Integer, nombre As String, contenido As Byte())
        ' contenido must not be Nothing, because Convert.ToBase64String throws
        ' ArgumentNullException on it. NominaGuardarFotoEmpleado instead maps Nothing to "".
        PostearJson(Of ArchivoEntrevistaDTO, Object)(
            $"/api/rh/entrevistas/{entrevistaId}/archivo",
            New ArchivoEntrevistaDTO With {.Nombre = nombre, .ContenidoBase64 = Convert.ToBase64String(contenido)})
    End Sub

    Public Function RhArchivoEntrevista(entrevistaId As Integer) As Byte()
        ' The file comes back as Base64 text inside a DTO via ObtenerJson, and this method decodes
        ' it itself.
        Dim dto = ObtenerJson(Of ArchivoEntrevistaDTO)($"/api/rh/entrevistas/{entrevistaId}/archivo")
        ' A Nothing reply and empty content both return Nothing, so an entrevista without a file
        ' is not treated as an error.
        If dto Is Nothing OrElse String.IsNullOrEmpty(dto.ContenidoBase64) Then Return Nothing
        ' Convert.FromBase64String throws FormatException if the received text is not valid
        ' Base64.
        Return Convert.FromBase64String(dto.ContenidoBase64)
    End Function

    ' ── RH: documentos y archivo del expediente ───────────────────────────────

    Public Function RhDocumentoTipos(Optional soloActivos As Boolean = True) As DataTable
        ' Unlike most RH catalog reads, soloActivos defaults to True here.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/documento-tipos?soloActivos={soloActivos.ToString().ToLowerInvariant()}"))
    End Function

    Public Function RhGuardarDocumentoTipo(dto As RhDocumentoTipoDTO) As Integer
        Return PostearJson(Of RhDocumentoTipoDTO, IdResponseDTO)("/api/rh/documento-tipos", dto).Id
    End Function

    Public Sub RhCambiarActivoDocumentoTipo(id As Integer, activo As Boolean)
        PostearJson(Of Object, Object)(
            $"/api/rh/documento-tipos/{id}/activo?activo={activo.ToString().ToLowerInvariant()}", Nothing)
    End Sub

    Public Function RhRequisitosDePuesto(puestoId As Integer) As DataTable
        ' The puesto id is in the route here, unlike the puesto-perfil reads, which use a query
        ' parameter.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/puestos/{puestoId}/requisitos"))
    End Function

    Public Sub RhFijarRequisitoPuesto(puestoId As Integer, documentoTipoId As Integer, requerido As Boolean)
        ' Each call sets the Requerido flag of one puesto and documento-tipo pair, so several
        ' requirements need one call each.
        PostearJson(Of FijarRequisitoPuestoRequestDTO, Object)(
            "/api/rh/puestos/requisito",
            New FijarRequisitoPuestoRequestDTO With {
                .PuestoId = puestoId, .DocumentoTipoId = documentoTipoId, .Requerido = requerido})
    End Sub

    Public Function RhExpediente(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/expediente/{empleadoId}"))
    End Function

    Public Function RhEmpleadosExpediente(sucursalId As Integer) As DataTable
        ' sucursalId is sent as given, including 0.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/expediente/empleados?sucursalId={sucursalId}"))
    End Function

    Public Function RhGuardarDocumentoExpediente(documento As RhEmpleadoDocumentoDTO, archivo As RhArchivoDTO) As Integer
        ' Document metadata and its file are wrapped in one request body, so both are sent in a
        ' single POST.
        Return PostearJson(Of GuardarDocumentoExpedienteRequestDTO, IdResponseDTO)(
            "/api/rh/expediente/documento",
            New GuardarDocumentoExpedienteRequestDTO With {.Documento = documento, .Archivo = archivo}).Id
    End Function

    Public Function RhArchivoDocumento(documentoId As Integer) As RhArchivoDTO
        ' Returns the RhArchivoDTO itself rather than decoded bytes, unlike RhArchivoEntrevista.
        Return ObtenerJsonOPcional(Of RhArchivoDTO)($"/api/rh/expediente/documento/{documentoId}/archivo")
    End Function

    Public Sub RhDarDeBajaDocumento(documentoId As Integer, motivo As String)
        ' Baja posts a BajaConMotivoRequestDTO carrying the motive instead of an empty
        ' ".../eliminar" call. Minutas use the same shape.
        PostearJson(Of BajaConMotivoRequestDTO, Object)(
            $"/api/rh/expediente/documento/{documentoId}/baja",
            New BajaConMotivoRequestDTO With {.Motivo = motivo})
    End Sub

    Public Function RhPasarExpedienteABase() As RhPasarABaseResultadoDTO
        ' Sends a new empty Object as body rather than Nothing. It takes no parameters and returns
        ' the server's result DTO.
        Return PostearJson(Of Object, RhPasarABaseResultadoDTO)("/api/rh/expediente/pasar-a-base", New Object())
    End Function

    Public Function RhDocumentosPorVencer(sucursalId As Integer, dias As Integer, incluirFaltantes As Boolean) As DataTable
        ' The parameter incluirFaltantes is sent under the query key "faltantes", lower-cased.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/documentos-por-vencer?sucursalId={sucursalId}&dias={dias}&faltantes={incluirFaltantes.ToString().ToLowerInvariant()}"))
    End Function

    ' ── RH: minutas de reunión ────────────────────────────────────────────────

    Public Function RhMinutas(empleadoId As Integer, sucursalId As Integer, desde As Date?, hasta As Date?) As DataTable
        ' A missing bound becomes an empty string, so the query still carries "desde=" with no
        ' value. InvariantCulture keeps the Gregorian yyyy-MM-dd form whatever the user's culture.
        Dim d = If(desde.HasValue, desde.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), "")
        ' Same handling as desde: a missing hasta is sent as "hasta=".
        Dim h = If(hasta.HasValue, hasta.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture), "")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/minutas?empleadoId={empleadoId}&sucursalId={sucursalId}&desde={d}&hasta={h}"))
    End Function

    Public Function RhMinuta(id As Integer) As RhMinutaDTO
        ' Uses ObtenerJson, not ObtenerJsonOPcional, even though RhEscaneoMinuta, the single-file
        ' read for the same minuta, uses the optional variant.
        Return ObtenerJson(Of RhMinutaDTO)($"/api/rh/minutas/{id}")
    End Function

    Public Function RhGuardarMinuta(m As RhMinutaDTO) As Integer
        Return PostearJson(Of RhMinutaDTO, IdResponseDTO)("/api/rh/minutas", m).Id
    End Function

    Public Sub RhAdjuntarEscaneoMinuta(minutaId As Integer, archivo As RhArchivoDTO)
        ' The RhArchivoDTO is posted as the whole body, with the minuta id in the route.
        PostearJson(Of RhArchivoDTO, Object)($"/api/rh/minutas/{minutaId}/escaneo", archivo)
    End Sub

    Public Function RhEscaneoMinuta(minutaId As Integer) As RhArchivoDTO
        Return ObtenerJsonOPcional(Of RhArchivoDTO)($"/api/rh/minutas/{minutaId}/escaneo")
    End Function

    Public Sub RhDarDeBajaMinuta(minutaId As Integer, motivo As String)
        PostearJson(Of BajaConMotivoRequestDTO, Object)(
            $"/api/rh/minutas/{minutaId}/baja",
            New BajaConMotivoRequestDTO With {.Motivo = motivo})
    End Sub

    ' ── RH: vacaciones (periodos + movimientos) ──────────────────────────────

    Public Function RhVacacionesPeriodos(empleadoId As Integer, sucursalId As Integer,
                                         soloConSaldo As Boolean,
                                         Optional incluirBajas As Boolean = False) As DataTable
        ' These flags are interpolated without lower-casing, so they are sent as "True"/"False",
        ' unlike most other RH queries.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/vacaciones/periodos?empleadoId={empleadoId}&sucursalId={sucursalId}" &
            $"&soloConSaldo={soloConSaldo}&incluirBajas={incluirBajas}"))
    End Function

    Public Function RhVacacionesMovimientos(periodoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/vacaciones/periodos/{periodoId}/movimientos"))
    End Function

    ' ── RH: tabla de vacaciones ──────────────────────────────────────────────

    Public Function RhVacacionesTabla() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/rh/vacaciones/tabla"))
    End Function

    Public Sub RhVacacionesGuardarDiasTabla(tablaId As Integer, dias As Integer)
        ' tablaId is in the route and only Dias goes in the body.
        PostearJson(Of DiasTablaRequestDTO, Object)($"/api/rh/vacaciones/tabla/{tablaId}",
                                                    New DiasTablaRequestDTO With {.Dias = dias})
    End Sub

    Public Function RhVacacionesGenerar(sucursalId As Integer, corte As Date) As Integer
        ' Returns ConteoResponseDTO.Total, the count the server reports for this request.
        Return PostearJson(Of GenerarPeriodosRequestDTO, ConteoResponseDTO)(
            "/api/rh/vacaciones/generar",
            New GenerarPeriodosRequestDTO With {.SucursalId = sucursalId, .Corte = corte}).Total
    End Function

    Public Function RhVacacionesPrescribir(corte As Date) As Integer
        ' Reuses the generation DTO with SucursalId fixed at 0, so only corte varies between
        ' calls.
        Return PostearJson(Of GenerarPeriodosRequestDTO, ConteoResponseDTO)(
            "/api/rh/vacaciones/prescripciones",
            New GenerarPeriodosRequestDTO With {.SucursalId = 0, .Corte = corte}).Total
    End Function

    Public Function RhVacacionesConsumir(empleadoId As Integer, dias As Decimal, fecha As Date,
                                         tipo As String, observaciones As String) As Decimal
        ' Returns the DiasSinAplicar field of DiasRestantesResponseDTO as a Decimal, so fractional
        ' day counts pass through.
        Return PostearJson(Of ConsumirVacacionesRequestDTO, DiasRestantesResponseDTO)(
            "/api/rh/vacaciones/consumir",
            New ConsumirVacacionesRequestDTO With {
                .EmpleadoId = empleadoId, .Dias = dias, .Fecha = fecha,
                .Tipo = tipo, .Observaciones = observaciones
            }).DiasSinAplicar
    End Function

    ' ── RH: créditos ─────────────────────────────────────────────────────────

    Public Function RhCreditos(sucursalId As Integer, filtro As String, soloActivos As Boolean) As DataTable
        ' filtro is made non-Nothing and escaped, and soloActivos is sent as "True"/"False".
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/creditos?sucursalId={sucursalId}&filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivos={soloActivos}"))
    End Function

    Public Function RhCreditosTotal(sucursalId As Integer) As Integer
        ' The count is read from ConteoResponseDTO.Total.
        Return ObtenerJson(Of ConteoResponseDTO)($"/api/rh/creditos/total?sucursalId={sucursalId}").Total
    End Function

    Public Function RhCreditoGuardar(dto As RhCreditoDTO) As Integer
        Return PostearJson(Of RhCreditoDTO, IdResponseDTO)("/api/rh/creditos", dto).Id
    End Function

    Public Function RhCreditoMovimientos(creditoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/creditos/{creditoId}/movimientos"))
    End Function

    Public Function RhCreditoRetener(creditoId As Integer, fecha As Date, importe As Decimal, observaciones As String) As Decimal
        ' The crédito id is in the route, and fecha, importe and observaciones go in the body. The
        ' Saldo from the reply is returned.
        Return PostearJson(Of RetencionCreditoRequestDTO, SaldoResponseDTO)(
            $"/api/rh/creditos/{creditoId}/retencion",
            New RetencionCreditoRequestDTO With {.Fecha = fecha, .Importe = importe, .Observaciones = observaciones}).Saldo
    End Function

    Public Sub RhCreditoEliminar(creditoId As Integer)
        PostearJson(Of Object, Object)($"/api/rh/creditos/{creditoId}/eliminar", Nothing)
    End Sub

    ' ── RH: historial del empleado (salarios, adscripciones, IMSS) ────────────

    Public Function RhHistorialSalarios(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/historial/salarios?empleadoId={empleadoId}"))
    End Function

    Public Function RhHistorialGuardarSalario(dto As RhSalarioDTO) As Integer
        ' Posts the caller's RhSalarioDTO and returns the saved Id. Adscripciones below follow the
        ' same shape.
        Return PostearJson(Of RhSalarioDTO, IdResponseDTO)("/api/rh/historial/salarios", dto).Id
    End Function

    Public Function RhHistorialAdscripciones(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/historial/adscripciones?empleadoId={empleadoId}"))
    End Function

    Public Function RhHistorialGuardarAdscripcion(dto As RhAdscripcionDTO) As Integer
        Return PostearJson(Of RhAdscripcionDTO, IdResponseDTO)("/api/rh/historial/adscripciones", dto).Id
    End Function

    Public Function RhHistorialImss(empleadoId As Integer) As DataTable
        ' employeeId is sent as a query parameter for IMSS history, like salarios and
        ' adscripciones.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/historial/imss?empleadoId={empleadoId}"))
    End Function

    Public Function RhHistorialGenerarMovimientoImss(empleadoId As Integer) As Integer
        ' A POST with no body and the empleadoId in the route. The Id from the reply is returned.
        Return PostearJson(Of Object, IdResponseDTO)($"/api/rh/historial/imss/{empleadoId}", Nothing).Id
    End Function

    ' ── Autorizaciones ───────────────────────────────────────────────────────

    Public Function RhAutorizaciones(estado As String, sucursalId As Integer) As DataTable
        ' estado is made non-Nothing and escaped like the text filters above, so an empty estado
        ' is sent as "estado=".
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/autorizaciones?estado={Uri.EscapeDataString(If(estado, ""))}&sucursalId={sucursalId}"))
    End Function

    ' Cuántas solicitudes siguen pendientes en la sucursal.
    Public Function RhAutorizacionesPendientes(sucursalId As Integer) As Integer
        Return ObtenerJson(Of ConteoResponseDTO)($"/api/rh/autorizaciones/pendientes?sucursalId={sucursalId}").Total
    End Function

    Public Function RhAutorizacionesSolicitar() As Integer
        ' Takes no parameters and sends no body, and returns Total from ConteoResponseDTO.
        Return PostearJson(Of Object, ConteoResponseDTO)("/api/rh/autorizaciones/solicitar", Nothing).Total
    End Function

End Module

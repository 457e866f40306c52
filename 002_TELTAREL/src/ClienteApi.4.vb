' Wraps the payroll (Nómina) and HR (RH) HTTP endpoints as plain module functions, each turning
' its arguments into a relative path, query string or request DTO. Reads go through ObtenerJson or
' ObtenerJsonOPcional and writes through PostearJson, typed by their request and response DTOs.
' Tabular results arrive as DataTableJsonDTO and become a DataTable through DataTableJson.DeJson,
' while several RH catalogs deserialize straight into a List. Save calls return the Id, Total,
' Saldo or text field of a small response DTO. Every write, including deletes and activation
' toggles, is a POST. Only NominaFotoEmpleado uses the module's _http and _urlServidor directly,
' after calling CargarUrlServidor.
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Data
Imports System.Net.Http
Imports System.Net.Http.Json

Partial Public Module ClienteApi

#Region "Nómina — Sucursales"

    ''' <summary>
    ''' Reads the whole configuration object for one branch, so a caller can edit it and hand the
    ''' same instance to NominaGuardarConfigSucursal.
    ''' </summary>
    Public Function NominaConfigSucursal(sucursalId As Integer) As ConfigNominaSucursalDTO
        Return ObtenerJson(Of ConfigNominaSucursalDTO)($"/api/nomina/config-sucursal/{sucursalId}")
    End Function

    ''' <summary>
    ''' The response is read as Object and discarded, so the caller gets no value back from a
    ''' successful save.
    ''' </summary>
    Public Sub NominaGuardarConfigSucursal(dto As ConfigNominaSucursalDTO)
        PostearJson(Of ConfigNominaSucursalDTO, Object)("/api/nomina/config-sucursal", dto)
    End Sub

#End Region

#Region "Nómina — Empleados"

    ''' <summary>
    ''' Example: NominaEmpleados(3, "Ana") requests
    ''' "sucursalId=3&amp;filtroTexto=Ana&amp;incluirInactivos=False". Calling it with no arguments
    ''' still sends all three keys, with 0, an empty filter and False.
    ''' </summary>
    Public Function NominaEmpleados(Optional sucursalId As Integer = 0,
                                    Optional filtroTexto As String = "",
                                    Optional incluirInactivos As Boolean = False) As DataTable
        ' Nothing is replaced by "" because Uri.EscapeDataString throws on Nothing. Escaping turns
        ' "Ana & Luis" into "Ana%20%26%20Luis". The Boolean is written as "True"/"False", not the
        ' lowercase form sent to the RH endpoints.
        Dim q = $"sucursalId={sucursalId}&filtroTexto={Uri.EscapeDataString(If(filtroTexto, ""))}&incluirInactivos={incluirInactivos}"
        ' The columns of the returned table are not declared here. They come from whatever
        ' DataTableJson.DeJson builds out of the response.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/empleados?{q}"))
    End Function

    Public Function NominaEmpleado(id As Integer) As EmpleadoNominaDTO
        ' Reads through ObtenerJsonOPcional, the same helper used by NominaRegla,
        ' RhArchivoDocumento and RhEscaneoMinuta, rather than ObtenerJson.
        Return ObtenerJsonOPcional(Of EmpleadoNominaDTO)($"/api/nomina/empleados/{id}")
    End Function

    Public Function NominaGuardarEmpleado(dto As EmpleadoNominaDTO) As Integer
        ' Only the Id of the response is kept. The .Id, .Total, .Saldo, .DiasSinAplicar and .Valor
        ' reads in this module all access the member directly, except in NominaReabrirPrenomina,
        ' so a Nothing response makes the member access throw NullReferenceException.
        Return PostearJson(Of EmpleadoNominaDTO, IdResponseDTO)("/api/nomina/empleados", dto).Id
    End Function

    Public Function NominaEliminarEmpleado(id As Integer) As String
        ' The body is Nothing and the id travels only in the path. The text the server returns in
        ' Valor is passed back to the caller unchanged.
        Return PostearJson(Of Object, TextoResponseDTO)($"/api/nomina/empleados/{id}/eliminar", Nothing).Valor
    End Function

    Public Function NominaChecadasTotalDeEmpleado(id As Integer) As Integer
        ' The total arrives in the Id field of IdResponseDTO, so the value is a count, not an
        ' identifier.
        Return ObtenerJson(Of IdResponseDTO)($"/api/nomina/empleados/{id}/checadas-total").Id
    End Function

    Public Function NominaEliminarEmpleadoReasignando(id As Integer, destinoId As Integer) As String
        ' The employee being removed is in the path, while the target employee goes in the body as
        ' Id.
        Return PostearJson(Of IdRequestDTO, TextoResponseDTO)($"/api/nomina/empleados/{id}/eliminar-reasignando",
                                                               New IdRequestDTO With {.Id = destinoId}).Valor
    End Function

    ''' <summary>
    ''' Returns Nothing or the raw photo bytes. NominaGuardarFotoEmpleado sends photos as Base64
    ''' inside JSON, but this read receives them unencoded.
    ''' </summary>
    Public Function NominaFotoEmpleado(id As Integer) As Byte()
        ' This must run before _urlServidor is read below, because this method builds the absolute
        ' URL itself.
        CargarUrlServidor()
        ' The photo comes back as raw bytes, not JSON, so this call goes straight to _http instead
        ' of through ObtenerJson. GetAwaiter().GetResult() blocks the calling thread until the
        ' response arrives, and it rethrows the original exception instead of wrapping it in an
        ' AggregateException.
        Using resp = _http.GetAsync(_urlServidor & $"/api/nomina/empleados/{id}/foto").GetAwaiter().GetResult()
            ' Any non-success status, not only 404, returns Nothing, so a caller cannot tell "no
            ' photo" from a server error. Network failures still throw.
            If Not resp.IsSuccessStatusCode Then Return Nothing
            ' The bytes are read inside the Using block, so the response is disposed only after
            ' its content has been fully read.
            Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
        End Using
    End Function

    Public Sub NominaGuardarFotoEmpleado(id As Integer, foto As Byte())
        ' Nothing and a zero-length array both send an empty string, since Convert.ToBase64String
        ' would throw on Nothing. Non-empty content grows by 4/3 as text: 3 bytes become 4
        ' characters, and a 300 KB photo becomes about 400 KB.
        Dim dto = New FotoRequestDTO With {.ContenidoBase64 = If(foto Is Nothing OrElse foto.Length = 0, "", Convert.ToBase64String(foto))}
        ' A Nothing or empty photo still results in a POST, with ContenidoBase64 set to "". The
        ' call is not skipped.
        PostearJson(Of FotoRequestDTO, Object)($"/api/nomina/empleados/{id}/foto", dto)
    End Sub

#End Region

#Region "Nómina — Empleado x Concepto"

    Public Function NominaConceptosDeEmpleado(empleadoId As Integer) As DataTable
        ' Lists the rows of the empleado-conceptos relation for one employee. Their ids are the
        ' ones NominaQuitarConceptoDeEmpleado expects.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/empleados/{empleadoId}/conceptos"))
    End Function

    Public Function NominaAsignarConcepto(empleadoId As Integer, conceptoId As Integer,
                                           valorOverride As Decimal?, fechaInicio As Date?,
                                           fechaFin As Date?, activo As Boolean) As Integer
        ' The nullable arguments are copied without substitution, so a Nothing valorOverride or
        ' date is not turned into 0 or a default date here.
        Dim dto = New AsignarConceptoRequestDTO With {
            .EmpleadoId = empleadoId, .ConceptoId = conceptoId,
            .ValorOverride = valorOverride, .FechaInicio = fechaInicio,
            .FechaFin = fechaFin, .Activo = activo}
        ' The returned Id belongs to the new empleado-conceptos row, not to the concept. That is
        ' the id NominaQuitarConceptoDeEmpleado later takes.
        Return PostearJson(Of AsignarConceptoRequestDTO, IdResponseDTO)("/api/nomina/empleado-conceptos", dto).Id
    End Function

    ''' <summary>
    ''' id identifies an empleado-conceptos row, as the path shows, not a conceptoId. Passing a
    ''' concept id would target a different record.
    ''' </summary>
    Public Sub NominaQuitarConceptoDeEmpleado(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/empleado-conceptos/{id}/eliminar", Nothing)
    End Sub

#End Region

#Region "Nómina — Arquitectura de Jefes"

    Public Function NominaJefes(Optional sucursalId As Integer = 0) As DataTable
        ' sucursalId is always sent, including the default 0.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/jefes?sucursalId={sucursalId}"))
    End Function

    Public Function NominaGuardarJefe(id As Integer, empleadoId As Integer,
                                       sucursalId As Integer, activo As Boolean) As Integer
        ' Deactivating a boss can go through this call with activo False. NominaEliminarJefe
        ' instead posts to a separate eliminar path.
        Dim dto = New JefeRequestDTO With {.Id = id, .EmpleadoId = empleadoId, .SucursalId = sucursalId, .Activo = activo}
        Return PostearJson(Of JefeRequestDTO, IdResponseDTO)("/api/nomina/jefes", dto).Id
    End Function

    Public Sub NominaEliminarJefe(id As Integer)
        ' Like the other eliminar calls with an Object response, nothing is returned, and the body
        ' is Nothing.
        PostearJson(Of Object, Object)($"/api/nomina/jefes/{id}/eliminar", Nothing)
    End Sub

#End Region

#Region "Nómina — Catálogo de Conceptos"

    Public Function NominaConceptos(Optional incluirInactivos As Boolean = False) As DataTable
        ' The Boolean is interpolated directly, so the query reads "incluirInactivos=False" with a
        ' capital letter, not the lowercase form used by the RH endpoints.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/conceptos?incluirInactivos={incluirInactivos}"))
    End Function

    Public Function NominaGuardarConcepto(dto As ConceptoNominaDTO) As Integer
        Return PostearJson(Of ConceptoNominaDTO, IdResponseDTO)("/api/nomina/conceptos", dto).Id
    End Function

    Public Sub NominaEliminarConcepto(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/conceptos/{id}/eliminar", Nothing)
    End Sub

#End Region

#Region "Nómina — Catálogo de Variables"

    Public Function NominaVariables() As DataTable
        ' Takes no filters, so the whole variables catalog is returned in one table.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/variables"))
    End Function

    Public Function NominaGuardarVariable(id As Integer, nombre As String, descripcion As String,
                                           tipoDato As String, origen As String, activo As Boolean) As Integer
        ' tipoDato and origen are free strings passed through unchecked. Any allowed values are
        ' enforced, if at all, by the server.
        Dim dto = New VariableNominaRequestDTO With {
            .Id = id, .Nombre = nombre, .Descripcion = descripcion,
            .TipoDato = tipoDato, .Origen = origen, .Activo = activo}
        Return PostearJson(Of VariableNominaRequestDTO, IdResponseDTO)("/api/nomina/variables", dto).Id
    End Function

#End Region

#Region "Nómina — Reglas de Cálculo"

    Public Function NominaReglas(Optional incluirInactivas As Boolean = False) As DataTable
        ' The query key is incluirInactivas, which ends differently from the incluirInactivos key
        ' in NominaConceptos. Each key must match its own endpoint exactly.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reglas?incluirInactivas={incluirInactivas}"))
    End Function

    Public Function NominaRegla(id As Integer) As ReglaNominaDTO
        Return ObtenerJsonOPcional(Of ReglaNominaDTO)($"/api/nomina/reglas/{id}")
    End Function

    Public Function NominaGuardarRegla(dto As ReglaNominaDTO) As Integer
        ' The same ReglaNominaDTO type that NominaRegla reads is posted back here, and only the Id
        ' of the response is kept.
        Return PostearJson(Of ReglaNominaDTO, IdResponseDTO)("/api/nomina/reglas", dto).Id
    End Function

    Public Sub NominaEliminarRegla(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/reglas/{id}/eliminar", Nothing)
    End Sub

#End Region

#Region "Nómina — Prenómina"

    Public Function NominaCalcularPrenomina(periodoId As Integer, sucursalId As Integer,
                                            inicio As Date, fin As Date) As PrenominaCalculoDTO
        ' The dates are copied into the DTO with their time of day. How they are written is left
        ' to the serializer used by PostearJson.
        Dim dto = New PrenominaRequestDTO With {.PeriodoId = periodoId, .SucursalId = sucursalId,
                                                .FechaInicio = inicio, .FechaFin = fin}
        ' This uses the same request DTO as the save call, but Cerrar and Fuentes are left at
        ' their defaults (False and Nothing).
        Return PostearJson(Of PrenominaRequestDTO, PrenominaCalculoDTO)("/api/nomina/prenomina/calcular", dto)
    End Function

    Public Function NominaGuardarPrenomina(periodoId As Integer, sucursalId As Integer,
                                           inicio As Date, fin As Date, cerrar As Boolean,
                                           Optional fuentes As List(Of FuentePagoNominaDTO) = Nothing) As PrenominaCalculoDTO
        ' With cerrar False and fuentes Nothing, this body equals the one built by
        ' NominaCalcularPrenomina, and only the path differs.
        Dim dto = New PrenominaRequestDTO With {.PeriodoId = periodoId, .SucursalId = sucursalId,
                                                .FechaInicio = inicio, .FechaFin = fin,
                                                .Cerrar = cerrar, .Fuentes = fuentes}
        ' fuentes is optional and is passed on as given, including Nothing.
        Return PostearJson(Of PrenominaRequestDTO, PrenominaCalculoDTO)("/api/nomina/prenomina/guardar", dto)
    End Function

#End Region

#Region "Nómina — Pagos (fuentes y estado)"

    Public Function NominaFuentesPago(sucursalId As Integer, neto As Decimal) As FuentesNominaDTO
        ' neto is formatted with InvariantCulture, so 1234.5 is sent as "1234.5" rather than
        ' "1234,5" under a comma-decimal culture. Its characters need no URI escaping.
        Return ObtenerJson(Of FuentesNominaDTO)(
            $"/api/nomina/prenomina/fuentes?sucursalId={sucursalId}&neto={neto.ToString(Globalization.CultureInfo.InvariantCulture)}")
    End Function

    Public Function NominaEstadoPago(prenominaId As Integer) As PagoNominaDTO
        ' Reads the payment status for one prenómina by its id, with no body and no query string.
        Return ObtenerJson(Of PagoNominaDTO)($"/api/nomina/prenomina/{prenominaId}/pago")
    End Function

    Public Function NominaPagar(prenominaId As Integer, fuentes As List(Of FuentePagoNominaDTO)) As PagoNominaDTO
        ' Fuentes is the only field set on the request. A Nothing list is passed through as is.
        Dim dto = New PagarNominaRequestDTO With {.Fuentes = fuentes}
        Return PostearJson(Of PagarNominaRequestDTO, PagoNominaDTO)($"/api/nomina/prenomina/{prenominaId}/pagar", dto)
    End Function

#End Region

    Public Function NominaReabrirPrenomina(id As Integer, motivo As String) As String
        Dim r = PostearJson(Of MotivoRequestDTO, TextoResponseDTO)($"/api/nomina/prenomina/{id}/reabrir",
                                                                   New MotivoRequestDTO With {.Motivo = motivo})
        ' Both a Nothing response and a Nothing Valor give "", so this never returns Nothing. By
        ' contrast, NominaEliminarEmpleado reads .Valor directly and would throw
        ' NullReferenceException on a Nothing response.
        Return If(r?.Valor, "")
    End Function

    Public Sub NominaRestablecerEmpleado(empleadoId As Integer, inicio As Date, fin As Date)
        ' The request is built as a DiferirRequestDTO, even though the endpoint is
        ' restablecer-empleado.
        PostearJson(Of DiferirRequestDTO, Object)("/api/nomina/prenomina/restablecer-empleado",
                    New DiferirRequestDTO With {.EmpleadoId = empleadoId, .FechaInicio = inicio, .FechaFin = fin})
    End Sub

#Region "Nómina — Prenómina / Periodos"

    Public Function NominaPrenominas(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        ' These date placeholders format with the current culture, unlike the InvariantCulture
        ' calls in RhMinutas. yyyy-MM-dd keeps only the day, so any time of day on desde or hasta
        ' is dropped.
        Return DataTableJson.DeJson(
            ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/prenominas?sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    Public Function NominaPeriodoSugerido(sucursalId As Integer, Optional referencia As Date? = Nothing,
                                          Optional periodoId As Integer = 0) As RangoPeriodoDTO
        Dim url = $"/api/nomina/periodo-sugerido?sucursalId={sucursalId}"
        ' Optional filters are added only when given. A periodoId of 0 or below is left out
        ' entirely.
        If referencia.HasValue Then url &= $"&referencia={referencia.Value:yyyy-MM-dd}"
        If periodoId > 0 Then url &= $"&periodoId={periodoId}"
        ' Example: NominaPeriodoSugerido(2) requests "?sucursalId=2", and NominaPeriodoSugerido(2,
        ' periodoId:=7) requests "?sucursalId=2&periodoId=7".
        Return ObtenerJson(Of RangoPeriodoDTO)(url)
    End Function

    Public Sub NominaGuardarCaptura(dto As PrenominaCapturaDTO)
        ' Posts the captured DTO as given. The response is discarded.
        PostearJson(Of PrenominaCapturaDTO, Object)("/api/nomina/prenomina/captura", dto)
    End Sub

    Public Sub NominaAutorizarConcepto(empleadoId As Integer, conceptoId As Integer,
                                       inicio As Date, fin As Date, nota As String)
        ' The body is identical to the one in NominaDarDeBajaConcepto and only the path differs,
        ' so a change to one request shape must be made in both.
        PostearJson(Of AutorizarConceptoRequestDTO, Object)("/api/nomina/prenomina/autorizar-concepto",
            New AutorizarConceptoRequestDTO With {.EmpleadoId = empleadoId, .ConceptoId = conceptoId,
                                                  .FechaInicio = inicio, .FechaFin = fin, .Nota = nota})
    End Sub

    Public Sub NominaDarDeBajaConcepto(empleadoId As Integer, conceptoId As Integer,
                                       inicio As Date, fin As Date, nota As String)
        ' Reuses AutorizarConceptoRequestDTO for the baja path, with the same five fields as
        ' NominaAutorizarConcepto.
        PostearJson(Of AutorizarConceptoRequestDTO, Object)("/api/nomina/prenomina/baja-concepto",
            New AutorizarConceptoRequestDTO With {.EmpleadoId = empleadoId, .ConceptoId = conceptoId,
                                                  .FechaInicio = inicio, .FechaFin = fin, .Nota = nota})
    End Sub

#End Region

#Region "RH — Catálogos"

    Public Function RhIncidenciaTipos(Optional filtro As String = "", Optional soloActivos As Boolean = False) As List(Of RhIncidenciaTipoDTO)
        ' Example: RhIncidenciaTipos("café", True) sends "filtro=caf%C3%A9&soloActivos=true".
        ' EscapeDataString encodes the UTF-8 bytes, and the flag is lowercased.
        Return ObtenerJson(Of List(Of RhIncidenciaTipoDTO))(
            $"/api/rh/incidencia-tipos?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivos={soloActivos.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarIncidenciaTipo(dto As RhIncidenciaTipoDTO) As Integer
        Return PostearJson(Of RhIncidenciaTipoDTO, IdResponseDTO)("/api/rh/incidencia-tipos", dto).Id
    End Function

    Public Sub RhCambiarActivoIncidenciaTipo(id As Integer, activo As Boolean)
        ' The flag travels in the query string and the body is Nothing.
        PostearJson(Of Object, Object)($"/api/rh/incidencia-tipos/{id}/activo?activo={activo.ToString().ToLowerInvariant()}", Nothing)
    End Sub

    Public Function RhSkills(Optional filtro As String = "", Optional soloActivos As Boolean = False) As List(Of RhSkillDTO)
        ' Uses the same query shape as RhIncidenciaTipos: an escaped filter, with Nothing
        ' coalesced to "", plus a lowercase soloActivos.
        Return ObtenerJson(Of List(Of RhSkillDTO))(
            $"/api/rh/skills?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivos={soloActivos.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarSkill(dto As RhSkillDTO) As Integer
        Return PostearJson(Of RhSkillDTO, IdResponseDTO)("/api/rh/skills", dto).Id
    End Function

    Public Function RhPreguntas(Optional filtro As String = "", Optional soloActivas As Boolean = False) As List(Of RhPreguntaDTO)
        ' The flag key here is soloActivas, not soloActivos, and it must match the endpoint
        ' exactly.
        Return ObtenerJson(Of List(Of RhPreguntaDTO))(
            $"/api/rh/preguntas?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivas={soloActivas.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarPregunta(dto As RhPreguntaDTO) As Integer
        Return PostearJson(Of RhPreguntaDTO, IdResponseDTO)("/api/rh/preguntas", dto).Id
    End Function

    Public Function RhEntrevistadores(Optional soloActivos As Boolean = False) As List(Of RhEntrevistadorDTO)
        ' Takes no text filter. Only the lowercase soloActivos flag is sent.
        Return ObtenerJson(Of List(Of RhEntrevistadorDTO))($"/api/rh/entrevistadores?soloActivos={soloActivos.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarEntrevistador(dto As RhEntrevistadorDTO) As Integer
        Return PostearJson(Of RhEntrevistadorDTO, IdResponseDTO)("/api/rh/entrevistadores", dto).Id
    End Function

#End Region

#Region "RH — Perfil de Puesto"

    Public Function RhPuestoPerfil(puestoId As Integer) As RhPuestoPerfilDTO
        ' The profile is looked up by puestoId in the query string, not by its own id in the path.
        Return ObtenerJson(Of RhPuestoPerfilDTO)($"/api/rh/puesto-perfil?puestoId={puestoId}")
    End Function

    Public Function RhGuardarPuestoPerfil(dto As RhPuestoPerfilDTO) As Integer
        ' The saved profile's Id is taken from the response.
        Return PostearJson(Of RhPuestoPerfilDTO, IdResponseDTO)("/api/rh/puesto-perfil", dto).Id
    End Function

    Public Function RhSkillsDePuesto(puestoId As Integer) As List(Of RhPuestoSkillDTO)
        Return ObtenerJson(Of List(Of RhPuestoSkillDTO))($"/api/rh/puesto-skills?puestoId={puestoId}")
    End Function

    Public Sub RhAsignarSkill(dto As RhPuestoSkillDTO)
        ' Posts the whole assignment DTO. Removal goes through RhQuitarSkill using the pair of
        ' keys instead of an assignment id.
        PostearJson(Of RhPuestoSkillDTO, Object)("/api/rh/puesto-skills", dto)
    End Sub

    Public Sub RhQuitarSkill(puestoId As Integer, skillId As Integer)
        ' Both keys go in the query string and the body is Nothing.
        PostearJson(Of Object, Object)($"/api/rh/puesto-skills/quitar?puestoId={puestoId}&skillId={skillId}", Nothing)
    End Sub

    Public Function RhPreguntasDePuesto(puestoId As Integer) As List(Of RhPuestoPreguntaDTO)
        ' Follows the same pattern as RhSkillsDePuesto, with the puesto given in the query string.
        Return ObtenerJson(Of List(Of RhPuestoPreguntaDTO))($"/api/rh/puesto-preguntas?puestoId={puestoId}")
    End Function

    Public Sub RhAsignarPregunta(dto As RhPuestoPreguntaDTO)
        PostearJson(Of RhPuestoPreguntaDTO, Object)("/api/rh/puesto-preguntas", dto)
    End Sub

    Public Sub RhQuitarPregunta(puestoId As Integer, preguntaId As Integer)
        ' A question assignment is identified by the (puestoId, preguntaId) pair, both sent in the
        ' query string with a Nothing body.
        PostearJson(Of Object, Object)($"/api/rh/puesto-preguntas/quitar?puestoId={puestoId}&preguntaId={preguntaId}", Nothing)
    End Sub

#End Region

#Region "RH — Vacantes y Entrevistas"

    Public Function RhVacantes(Optional soloAbiertas As Boolean = True, Optional desde As Date? = Nothing,
                               Optional hasta As Date? = Nothing) As List(Of RhVacanteDTO)
        ' soloAbiertas defaults to True, so RhVacantes() requests "?soloAbiertas=true" with no
        ' date bounds.
        Dim url = $"/api/rh/vacantes?soloAbiertas={soloAbiertas.ToString().ToLowerInvariant()}"
        ' Each bound is added only when it has a value, so either one can be omitted
        ' independently.
        If desde.HasValue Then url &= $"&desde={desde.Value:yyyy-MM-dd}"
        If hasta.HasValue Then url &= $"&hasta={hasta.Value:yyyy-MM-dd}"
        Return ObtenerJson(Of List(Of RhVacanteDTO))(url)
    End Function

    Public Function RhGuardarVacante(dto As RhVacanteDTO) As Integer
        Return PostearJson(Of RhVacanteDTO, IdResponseDTO)("/api/rh/vacantes", dto).Id
    End Function

    Public Function RhEntrevistas(Optional vacanteId As Integer = 0, Optional filtro As String = "",
                                  Optional soloActivas As Boolean = True) As List(Of RhEntrevistaDTO)
        ' vacanteId is always sent, including the default 0. The filter is coalesced and escaped
        ' like the other text filters.
        Return ObtenerJson(Of List(Of RhEntrevistaDTO))(
            $"/api/rh/entrevistas?vacanteId={vacanteId}&filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivas={soloActivas.ToString().ToLowerInvariant()}")
    End Function

    Public Function RhGuardarEntrevista(dto As RhEntrevistaDTO) As Integer
        ' Only the Id of the response is kept.
        Return PostearJson(Of RhEntrevistaDTO, IdResponseDTO)("/api/rh/entrevistas", dto).Id
    End Function

    Public Sub RhGuardarArchivoEntrevista(entrevistaId As Integer, nombre As String, contenido As Byte())
        ' contenido must not be Nothing, because Convert.ToBase64String throws
        ' ArgumentNullException on it. NominaGuardarFotoEmpleado coalesces that case and this
        ' method does not.
        PostearJson(Of ArchivoEntrevistaDTO, Object)($"/api/rh/entrevistas/{entrevistaId}/archivo",
            New ArchivoEntrevistaDTO With {.Nombre = nombre, .ContenidoBase64 = Convert.ToBase64String(contenido)})
    End Sub

    Public Function RhArchivoEntrevista(entrevistaId As Integer) As Byte()
        Dim dto = ObtenerJson(Of ArchivoEntrevistaDTO)($"/api/rh/entrevistas/{entrevistaId}/archivo")
        ' Nothing is returned both for a missing response and for empty stored content, so an
        ' empty file reads back the same as no file. Malformed Base64 makes FromBase64String throw
        ' FormatException.
        If dto Is Nothing OrElse String.IsNullOrEmpty(dto.ContenidoBase64) Then Return Nothing
        ' Decodes the same Base64 form that RhGuardarArchivoEntrevista encodes, so a stored
        ' non-empty array reads back byte for byte.
        Return Convert.FromBase64String(dto.ContenidoBase64)
    End Function

#End Region

#Region "RH — Expediente"

    Public Function RhDocumentoTipos(Optional soloActivos As Boolean = True) As DataTable
        ' soloActivos defaults to True here and is sent lowercase, as in the other RH catalogs.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/documento-tipos?soloActivos={soloActivos.ToString().ToLowerInvariant()}"))
    End Function

    Public Function RhGuardarDocumentoTipo(dto As RhDocumentoTipoDTO) As Integer
        Return PostearJson(Of RhDocumentoTipoDTO, IdResponseDTO)("/api/rh/documento-tipos", dto).Id
    End Function

    Public Sub RhCambiarActivoDocumentoTipo(id As Integer, activo As Boolean)
        ' Follows the same toggle pattern as RhCambiarActivoIncidenciaTipo: the flag goes in the
        ' query string and the body is Nothing.
        PostearJson(Of Object, Object)($"/api/rh/documento-tipos/{id}/activo?activo={activo.ToString().ToLowerInvariant()}", Nothing)
    End Sub

    Public Function RhRequisitosDePuesto(puestoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/puestos/{puestoId}/requisitos"))
    End Function

    Public Sub RhFijarRequisitoPuesto(puestoId As Integer, documentoTipoId As Integer, requerido As Boolean)
        ' One POST both sets and clears a requirement through requerido. There is no separate
        ' remove call for puesto requirements.
        PostearJson(Of FijarRequisitoPuestoRequestDTO, Object)("/api/rh/puestos/requisito",
            New FijarRequisitoPuestoRequestDTO With {.PuestoId = puestoId, .DocumentoTipoId = documentoTipoId, .Requerido = requerido})
    End Sub

    Public Function RhExpediente(empleadoId As Integer) As DataTable
        ' Returns the file of one employee as a table, keyed by empleadoId in the path.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/expediente/{empleadoId}"))
    End Function

    Public Function RhEmpleadosExpediente(sucursalId As Integer) As DataTable
        ' Lists the employees of one branch in the file view.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/expediente/empleados?sucursalId={sucursalId}"))
    End Function

    Public Function RhGuardarDocumentoExpediente(documento As RhEmpleadoDocumentoDTO, archivo As RhArchivoDTO) As Integer
        ' The document metadata and its file travel together in one JSON body, so the file content
        ' rides inside that request.
        Return PostearJson(Of GuardarDocumentoExpedienteRequestDTO, IdResponseDTO)("/api/rh/expediente/documento",
            New GuardarDocumentoExpedienteRequestDTO With {.Documento = documento, .Archivo = archivo}).Id
    End Function

    Public Function RhArchivoDocumento(documentoId As Integer) As RhArchivoDTO
        ' Reads the file attached to one document through ObtenerJsonOPcional and returns the DTO
        ' without decoding it.
        Return ObtenerJsonOPcional(Of RhArchivoDTO)($"/api/rh/expediente/documento/{documentoId}/archivo")
    End Function

    Public Sub RhDarDeBajaDocumento(documentoId As Integer, motivo As String)
        ' The reason goes in the body as Motivo, and the document is identified by the path.
        PostearJson(Of BajaConMotivoRequestDTO, Object)($"/api/rh/expediente/documento/{documentoId}/baja",
            New BajaConMotivoRequestDTO With {.Motivo = motivo})
    End Sub

    Public Function RhPasarExpedienteABase() As RhPasarABaseResultadoDTO
        ' This sends New Object(), which System.Text.Json writes as {}, instead of the Nothing
        ' used by the other bodiless posts. The body is therefore an empty JSON object, not null.
        Return PostearJson(Of Object, RhPasarABaseResultadoDTO)("/api/rh/expediente/pasar-a-base", New Object())
    End Function

    Public Function RhDocumentosPorVencer(sucursalId As Integer, dias As Integer, incluirFaltantes As Boolean) As DataTable
        ' The query key is faltantes, not the parameter name incluirFaltantes. dias is sent as a
        ' plain integer.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/documentos-por-vencer?sucursalId={sucursalId}&dias={dias}&faltantes={incluirFaltantes.ToString().ToLowerInvariant()}"))
    End Function

#End Region

#Region "RH — Minutas"

    Public Function RhMinutas(empleadoId As Integer, sucursalId As Integer, desde As Date?, hasta As Date?) As DataTable
        ' Unlike RhVacantes, a missing date is still sent as an empty value ("desde=&hasta=")
        ' instead of being left out. InvariantCulture fixes the Gregorian calendar for the year.
        Dim d = If(desde.HasValue, desde.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
        Dim h = If(hasta.HasValue, hasta.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")
        ' Example: with desde set and hasta Nothing, the query ends in "&hasta=" with an empty
        ' value.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/minutas?empleadoId={empleadoId}&sucursalId={sucursalId}&desde={d}&hasta={h}"))
    End Function

    Public Function RhMinuta(id As Integer) As RhMinutaDTO
        ' Uses ObtenerJson, not ObtenerJsonOPcional as RhEscaneoMinuta does.
        Return ObtenerJson(Of RhMinutaDTO)($"/api/rh/minutas/{id}")
    End Function

    Public Function RhGuardarMinuta(m As RhMinutaDTO) As Integer
        ' Only the Id of the response is kept.
        Return PostearJson(Of RhMinutaDTO, IdResponseDTO)("/api/rh/minutas", m).Id
    End Function

    Public Sub RhAdjuntarEscaneoMinuta(minutaId As Integer, archivo As RhArchivoDTO)
        ' The archive DTO is posted as the whole body, and the minute is identified by the path.
        PostearJson(Of RhArchivoDTO, Object)($"/api/rh/minutas/{minutaId}/escaneo", archivo)
    End Sub

    Public Function RhEscaneoMinuta(minutaId As Integer) As RhArchivoDTO
        ' Returns the scan as an RhArchivoDTO without decoding it.
        Return ObtenerJsonOPcional(Of RhArchivoDTO)($"/api/rh/minutas/{minutaId}/escaneo")
    End Function

    Public Sub RhDarDeBajaMinuta(minutaId As Integer, motivo As String)
        ' Same shape as RhDarDeBajaDocumento: the reason goes in the body and the id in the path.
        PostearJson(Of BajaConMotivoRequestDTO, Object)($"/api/rh/minutas/{minutaId}/baja",
            New BajaConMotivoRequestDTO With {.Motivo = motivo})
    End Sub

#End Region

#Region "RH — Vacaciones"

    Public Function RhVacacionesPeriodos(empleadoId As Integer, sucursalId As Integer, soloConSaldo As Boolean,
                                         Optional incluirBajas As Boolean = False) As DataTable
        ' Both Booleans are interpolated directly, so the query reads
        ' "soloConSaldo=True&incluirBajas=False" in capitalized form, unlike the lowercase flags
        ' of the other RH endpoints.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/vacaciones/periodos?empleadoId={empleadoId}&sucursalId={sucursalId}&soloConSaldo={soloConSaldo}&incluirBajas={incluirBajas}"))
    End Function

    Public Function RhVacacionesMovimientos(periodoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/vacaciones/periodos/{periodoId}/movimientos"))
    End Function

    Public Function RhVacacionesTabla() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/rh/vacaciones/tabla"))
    End Function

    Public Sub RhVacacionesGuardarDiasTabla(tablaId As Integer, dias As Integer)
        ' The row is chosen by tablaId in the path. The body carries only the new Dias value.
        PostearJson(Of DiasTablaRequestDTO, Object)($"/api/rh/vacaciones/tabla/{tablaId}", New DiasTablaRequestDTO With {.Dias = dias})
    End Sub

    Public Function RhVacacionesGenerar(sucursalId As Integer, corte As Date) As Integer
        ' Returns the Total field of the response, a count rather than an id.
        Return PostearJson(Of GenerarPeriodosRequestDTO, ConteoResponseDTO)("/api/rh/vacaciones/generar",
            New GenerarPeriodosRequestDTO With {.SucursalId = sucursalId, .Corte = corte}).Total
    End Function

    Public Function RhVacacionesPrescribir(corte As Date) As Integer
        ' Reuses GenerarPeriodosRequestDTO with SucursalId fixed at 0. Only corte comes from the
        ' caller.
        Return PostearJson(Of GenerarPeriodosRequestDTO, ConteoResponseDTO)("/api/rh/vacaciones/prescripciones",
            New GenerarPeriodosRequestDTO With {.SucursalId = 0, .Corte = corte}).Total
    End Function

    Public Function RhVacacionesConsumir(empleadoId As Integer, dias As Decimal, fecha As Date,
                                         tipo As String, observaciones As String) As Decimal
        ' The value returned is the DiasSinAplicar field of the response.
        Return PostearJson(Of ConsumirVacacionesRequestDTO, DiasRestantesResponseDTO)("/api/rh/vacaciones/consumir",
            New ConsumirVacacionesRequestDTO With {.EmpleadoId = empleadoId, .Dias = dias, .Fecha = fecha,
                                                   .Tipo = tipo, .Observaciones = observaciones}).DiasSinAplicar
    End Function

#End Region

#Region "RH — Créditos"

    Public Function RhCreditos(sucursalId As Integer, filtro As String, soloActivos As Boolean) As DataTable
        ' Here soloActivos is interpolated directly as "True"/"False". The filter is coalesced and
        ' escaped like the other text filters.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/creditos?sucursalId={sucursalId}&filtro={Uri.EscapeDataString(If(filtro, ""))}&soloActivos={soloActivos}"))
    End Function

    Public Function RhCreditosTotal(sucursalId As Integer) As Integer
        ' Returns the Total field of a GET. The count is not a DataTable row count.
        Return ObtenerJson(Of ConteoResponseDTO)($"/api/rh/creditos/total?sucursalId={sucursalId}").Total
    End Function

    Public Function RhCreditoGuardar(dto As RhCreditoDTO) As Integer
        ' Only the Id of the response is kept.
        Return PostearJson(Of RhCreditoDTO, IdResponseDTO)("/api/rh/creditos", dto).Id
    End Function

    Public Function RhCreditoMovimientos(creditoId As Integer) As DataTable
        ' The movements are requested per credit through the path.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/creditos/{creditoId}/movimientos"))
    End Function

    Public Function RhCreditoRetener(creditoId As Integer, fecha As Date, importe As Decimal, observaciones As String) As Decimal
        ' The value returned is the Saldo field of the response to the retention post.
        Return PostearJson(Of RetencionCreditoRequestDTO, SaldoResponseDTO)($"/api/rh/creditos/{creditoId}/retencion",
            New RetencionCreditoRequestDTO With {.Fecha = fecha, .Importe = importe, .Observaciones = observaciones}).Saldo
    End Function

    Public Sub RhCreditoEliminar(creditoId As Integer)
        ' Follows the same eliminar pattern as the payroll deletes: a POST with a Nothing body and
        ' a discarded response.
        PostearJson(Of Object, Object)($"/api/rh/creditos/{creditoId}/eliminar", Nothing)
    End Sub

#End Region

#Region "RH — Historial"

    Public Function RhHistorialSalarios(empleadoId As Integer) As DataTable
        ' Each history list is keyed by empleadoId in the query string and returned as a table.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/historial/salarios?empleadoId={empleadoId}"))
    End Function

    Public Function RhHistorialGuardarSalario(dto As RhSalarioDTO) As Integer
        ' Returns the Id of the saved salary row.
        Return PostearJson(Of RhSalarioDTO, IdResponseDTO)("/api/rh/historial/salarios", dto).Id
    End Function

    Public Function RhHistorialAdscripciones(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/historial/adscripciones?empleadoId={empleadoId}"))
    End Function

    Public Function RhHistorialGuardarAdscripcion(dto As RhAdscripcionDTO) As Integer
        ' Returns the Id of the saved adscription row.
        Return PostearJson(Of RhAdscripcionDTO, IdResponseDTO)("/api/rh/historial/adscripciones", dto).Id
    End Function

    Public Function RhHistorialImss(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/historial/imss?empleadoId={empleadoId}"))
    End Function

    Public Function RhHistorialGenerarMovimientoImss(empleadoId As Integer) As Integer
        ' No body is sent; the employee is identified only by the path.
        Return PostearJson(Of Object, IdResponseDTO)($"/api/rh/historial/imss/{empleadoId}", Nothing).Id
    End Function

#End Region

#Region "RH — Autorizaciones"

    Public Function RhAutorizaciones(estado As String, sucursalId As Integer) As DataTable
        ' A Nothing estado is coalesced to "" before escaping, so the key is still sent with an
        ' empty value.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/autorizaciones?estado={Uri.EscapeDataString(If(estado, ""))}&sucursalId={sucursalId}"))
    End Function

    Public Function RhAutorizacionesPendientes(sucursalId As Integer) As Integer
        ' Returns a count from ConteoResponseDTO, not a table.
        Return ObtenerJson(Of ConteoResponseDTO)($"/api/rh/autorizaciones/pendientes?sucursalId={sucursalId}").Total
    End Function

    Public Function RhAutorizacionesSolicitar() As Integer
        ' No body is sent; the result is the Total field of the response.
        Return PostearJson(Of Object, ConteoResponseDTO)("/api/rh/autorizaciones/solicitar", Nothing).Total
    End Function

    Public Sub RhAutorizacionResolver(id As Integer, estado As String, comentario As String)
        ' Both the new estado and the comment travel in the body. The authorization is identified
        ' by the path.
        PostearJson(Of ResolverAutorizacionRequestDTO, Object)($"/api/rh/autorizaciones/{id}/resolver",
            New ResolverAutorizacionRequestDTO With {.Estado = estado, .Comentario = comentario})
    End Sub

#End Region

#Region "RH — Turnos"

    Public Function RhTurnos(Optional soloActivos As Boolean = True) As DataTable
        ' soloActivos defaults to True and is sent lowercase.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/turnos?soloActivos={soloActivos.ToString().ToLowerInvariant()}"))
    End Function

    Public Function RhGuardarTurno(t As RhTurnoDTO) As Integer
        Return PostearJson(Of RhTurnoDTO, IdResponseDTO)("/api/rh/turnos", t).Id
    End Function

    Public Sub RhCambiarActivoTurno(id As Integer, activo As Boolean)
        ' Follows the same activo toggle pattern as the incidence and document catalogs.
        PostearJson(Of Object, Object)($"/api/rh/turnos/{id}/activo?activo={activo.ToString().ToLowerInvariant()}", Nothing)
    End Sub

    Public Function RhDiasDeTurno(turnoId As Integer) As DataTable
        ' Lists the day rows of one turno, chosen by its id in the path.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/turnos/{turnoId}/dias"))
    End Function

    Public Sub RhGuardarDiaTurno(d As RhTurnoDiaDTO)
        ' The path carries no turno id, unlike RhDiasDeTurno, so the posted RhTurnoDiaDTO is the
        ' whole request.
        PostearJson(Of RhTurnoDiaDTO, Object)("/api/rh/turnos/dia", d)
    End Sub

    Public Function RhEmpleadosConTurno(sucursalId As Integer) As DataTable
        ' Lists employees with their turno for one branch, chosen by the sucursalId query value.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/turnos/empleados?sucursalId={sucursalId}"))
    End Function

#End Region

End Module

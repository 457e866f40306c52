' Registers the payroll HTTP API on an ASP.NET Core WebApplication, covering catalogs, branch
' settings, employees, concept rules, pre-payroll calculation through payment and reopening, cash
' shortages, loans, advances, vacations, leave, reports, receipts and fiscal stamping. Each
' handler first asks PermisosApi.Denegado for a rejection and returns it unchanged when it is not
' Nothing, so no core call runs without permission. Work is then delegated to the Pos modules in
' TELTAREL.Core, and DataTable results are passed through DataTableJson.AJson. Handlers wrapped in
' Try turn a caught exception into a 400 carrying its message, and the rest let exceptions
' propagate. Sesion supplies permission flags and the current user id.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL.Core
Imports TELTAREL.Core.DTO

Namespace TELTAREL
Partial Public Module NominaEndpoints

	''' <summary>
	''' Each MapGet or MapPost binds route values, query strings and JSON bodies to the lambda
	''' parameters by name and type. Deletions and state changes use POST routes ending in a verb
	''' such as eliminar, cancelar, pagar or reabrir rather than DELETE or PUT, so clients must post
	''' to those paths. Nullable parameters such as Integer? or Boolean? are optional query values
	''' and are turned into 0 or False with GetValueOrDefault before they reach the core.
	''' </summary>
	Public Sub Mapear(app As WebApplication)

		'━━ Catálogos (Período · Puesto · Tipo de contrato · Festivos) ━━
		app.MapGet("/api/nomina/periodos", Function(incluirInactivos As Boolean?) As IResult
			' The read route hands Denegado a list of four permission names in one call, a wider
			' list than the nomCatalogos-only check on the save route below.
			Dim rechazo = PermisosApi.Denegado("nomCatalogos", "nomEmpleados", "nomConceptos", "nomConfigSucursal")
			If rechazo IsNot Nothing Then Return rechazo
			' A missing incluirInactivos becomes False through GetValueOrDefault, so callers get
			' the default listing unless they pass incluirInactivos=true.
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerPeriodos(incluirInactivos.GetValueOrDefault())))
		End Function)
		app.MapPost("/api/nomina/periodos", Function(dto As PeriodoNominaRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The id returned by GuardarPeriodo is wrapped in IdResponseDTO. Any exception it
				' raises is reported as a 400 with the exception text in Mensaje, so messages from
				' the core reach the client verbatim.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarPeriodo(dto.Id, dto.Descripcion, dto.Dias, dto.Activo)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		app.MapGet("/api/nomina/puestos", Function(incluirInactivos As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos", "nomEmpleados", "rhVacantes", "rhEntrevista", "rhRequisitosPuesto")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerPuestos(incluirInactivos.GetValueOrDefault())))
		End Function)
		' Positions and contract types share CatalogoDescripcionRequestDTO, which carries Id,
		' Descripcion and Activo, so a change to that DTO affects both save routes.
		app.MapPost("/api/nomina/puestos", Function(dto As CatalogoDescripcionRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarPuesto(dto.Id, dto.Descripcion, dto.Activo)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		app.MapGet("/api/nomina/tipos-contrato", Function(incluirInactivos As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos", "nomEmpleados")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerTiposContrato(incluirInactivos.GetValueOrDefault())))
		End Function)
		app.MapPost("/api/nomina/tipos-contrato", Function(dto As CatalogoDescripcionRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarTipoContrato(dto.Id, dto.Descripcion, dto.Activo)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		' anio is a required Integer query value, so when it is absent or not a number, minimal
		' API binding rejects the request with 400 before this lambda runs.
		app.MapGet("/api/nomina/dias-festivos", Function(anio As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerDiasFestivos(anio)))
		End Function)
		app.MapPost("/api/nomina/dias-festivos", Function(dto As DiaFestivoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Holidays carry a Fecha plus Descripcion and no Activo flag, unlike the other
				' catalogs, and are removed through the separate eliminar route below.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarDiaFestivo(dto.Id, dto.Fecha, dto.Descripcion)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		' EliminarDiaFestivo is not wrapped in Try, so an exception from it is not converted into
		' an ErrorResponseDTO, and a successful call returns 200 with no body. The same applies to
		' every handler below without a Try block.
		app.MapPost("/api/nomina/dias-festivos/{id}/eliminar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			NominaPos.EliminarDiaFestivo(id)
			Return Results.Ok()
		End Function)

		'━━ Configuración de nómina por sucursal ━━
		app.MapGet("/api/nomina/config-sucursal/{sucursalId}", Function(sucursalId As Integer) As IResult
			' The configuration object from ObtenerConfigSucursal is returned directly, without
			' DataTableJson. The read list includes nomPrenomina, but the save route lists only
			' nomConfigSucursal.
			Dim rechazo = PermisosApi.Denegado("nomConfigSucursal", "nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(NominaPos.ObtenerConfigSucursal(sucursalId))
		End Function)
		app.MapGet("/api/nomina/sueldo/explicacion", Function(tipoPago As String, sueldo As Decimal?, sucursalId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			'El modo de cálculo se toma de la configuración de la sucursal;
			'sin sucursal conocida, la explicación asume días trabajados.
			Dim modo = "DIAS_TRABAJADOS"
			' GetValueOrDefault turns a missing sucursalId into 0, so the branch lookup is skipped
			' for null, 0 or negative ids. For example, sucursalId=5 reads branch 5's
			' ModoDiasNomina, while sucursalId=0 keeps DIAS_TRABAJADOS.
			If sucursalId.GetValueOrDefault() > 0 Then
				Try
					' The empty Catch discards any error from the lookup, so a branch that cannot
					' be loaded still yields an explanation in DIAS_TRABAJADOS mode instead of an
					' error response.
					modo = NominaPos.ObtenerConfigSucursal(sucursalId.Value).ModoDiasNomina
				Catch
				End Try
			End If
			' A missing sueldo reaches ExplicarSueldo as 0, and tipoPago is forwarded exactly as
			' received, which may be Nothing when the query omits it.
			Return Results.Ok(New TextoResponseDTO With {
				.Valor = SueldoExplicacionPos.ExplicarSueldo(tipoPago, sueldo.GetValueOrDefault, modo)})
		End Function)
		app.MapPost("/api/nomina/config-sucursal", Function(dto As ConfigNominaSucursalDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomConfigSucursal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' GuardarConfigSucursal gets the whole DTO and returns nothing, so success is a
				' 200 with an empty body rather than an IdResponseDTO.
				NominaPos.GuardarConfigSucursal(dto)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Empleados ━━
		' El desglose de sueldo solo se entrega si el usuario tiene "nomVerSueldos".
		app.MapGet("/api/nomina/empleados", Function(sucursalId As Integer?, filtroTexto As String, incluirInactivos As Boolean?) As IResult
			' The employee list has the longest permission list in this module, eight names, and
			' includes nomConfigSucursal, which the single-employee route below does not list.
			Dim rechazo = PermisosApi.Denegado("nomEmpleados", "nomPrenomina", "nomPrestamos", "nomAdelantos", "nomVacacionesPermisos",
											   "nomCatalogos", "nomReportes", "nomConfigSucursal")
			If rechazo IsNot Nothing Then Return rechazo
			' Salary visibility is not a rejection here: Sesion.TienePermiso("nomVerSueldos") is
			' passed as a flag, so the list is still returned. The flag travels to
			' ObtenerEmpleados together with sucursalId (0 when absent), the raw filtroTexto and
			' incluirInactivos (False when absent).
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerEmpleados(sucursalId.GetValueOrDefault(), filtroTexto, incluirInactivos.GetValueOrDefault(), Sesion.TienePermiso("nomVerSueldos"))))
		End Function)
		app.MapGet("/api/nomina/empleados/{id}", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomEmpleados", "nomPrenomina", "nomPrestamos", "nomAdelantos", "nomVacacionesPermisos",
											   "nomCatalogos", "nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			' The same salary flag is passed for a single employee. When ObtenerEmpleado returns
			' Nothing, the client gets 404 for that id.
			Dim emp = NominaPos.ObtenerEmpleado(id, Sesion.TienePermiso("nomVerSueldos"))
			If emp Is Nothing Then Return Results.NotFound()
			Return Results.Ok(emp)
		End Function)
		app.MapPost("/api/nomina/empleados", Function(dto As EmpleadoNominaDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomEmpleados")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Saving also receives the salary flag, so the same DTO posted by callers with and
				' without nomVerSueldos reaches GuardarEmpleado with a different second argument.
				' The returned id comes back in IdResponseDTO.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarEmpleado(dto, Sesion.TienePermiso("nomVerSueldos"))})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/empleados/{id}/eliminar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomEmpleados")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' EliminarOdarDeBajaEmpleado returns text, which is passed back unchanged in
				' TextoResponseDTO.Valor. Errors become 400 with their message.
				Return Results.Ok(New TextoResponseDTO With {.Valor = NominaPos.EliminarOdarDeBajaEmpleado(id)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapGet("/api/nomina/empleados/{id}/checadas-total", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomEmpleados")
			If rechazo IsNot Nothing Then Return rechazo
			' Math.Min caps the count at Integer.MaxValue before CInt, so the narrowing cannot
			' overflow. For example, a count of 3,000,000,000 is sent as 2,147,483,647, while a
			' count of 120 passes through unchanged.
			Return Results.Ok(New IdResponseDTO With {.Id = CInt(Math.Min(Integer.MaxValue, NominaPos.ContarChecadasDeEmpleado(id)))})
		End Function)
		app.MapPost("/api/nomina/empleados/{id}/eliminar-reasignando", Function(id As Integer, dto As IdRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomEmpleados")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The employee being removed comes from the route, while the employee who receives
				' the punches comes from the body's Id converted with CInt. A conversion failure
				' throws inside the Try and is returned as 400.
				Return Results.Ok(New TextoResponseDTO With {.Valor = NominaPos.EliminarReasignandoChecadas(id, CInt(dto.Id))})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'━━ Fotografía del empleado ━━
		'El GET sirve la imagen con su tipo MIME; el POST recibe el contenido en
		'base64 (ContenidoBase64 vacío = sin foto).
		app.MapGet("/api/nomina/empleados/{id}/foto", Function(id As Integer) As IResult
			' Photos are also readable with chkConsulta, a permission name that appears in no
			' other route of this module.
			Dim rechazo = PermisosApi.Denegado("nomEmpleados", "chkConsulta")
			If rechazo IsNot Nothing Then Return rechazo
			Dim foto = NominaPos.ObtenerFotoEmpleado(id)
			' Both a null result and a zero-length array mean there is no photo, and both are
			' answered with 404 rather than an empty image.
			If foto Is Nothing OrElse foto.Length = 0 Then Return Results.NotFound()
			' Non-empty bytes are sent as a file result with content type image/jpeg and no
			' download name.
			Return Results.File(foto, "image/jpeg")
		End Function)
		app.MapPost("/api/nomina/empleados/{id}/foto", Function(id As Integer, dto As FotoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomEmpleados")
			If rechazo IsNot Nothing Then Return rechazo
			' bytes stays Nothing when ContenidoBase64 is null or empty, and GuardarFotoEmpleado
			' receives that Nothing. Convert.FromBase64String throws FormatException for text that
			' is not valid base64, and this handler has no Try around it.
			Dim bytes As Byte() = Nothing
			If Not String.IsNullOrEmpty(dto.ContenidoBase64) Then
				bytes = Convert.FromBase64String(dto.ContenidoBase64)
			End If
			NominaPos.GuardarFotoEmpleado(id, bytes)
			Return Results.Ok()
		End Function)
		'Conceptos asignados al empleado.
		app.MapGet("/api/nomina/empleados/{id}/conceptos", Function(id As Integer) As IResult
			' Listing, assigning and removing employee concepts all check nomVerSueldos alone,
			' with no nomEmpleados check, so an employee editor without nomVerSueldos gets the
			' rejection on all three routes.
			Dim rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerConceptosDeEmpleado(id)))
		End Function)
		app.MapPost("/api/nomina/empleado-conceptos", Function(dto As AsignarConceptoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' EmpleadoId, ConceptoId, ValorOverride, FechaInicio, FechaFin and Activo are
				' forwarded as received, and the id returned by AsignarConceptoAEmpleado is
				' wrapped in IdResponseDTO.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.AsignarConceptoAEmpleado(dto.EmpleadoId, dto.ConceptoId,
										   dto.ValorOverride, dto.FechaInicio, dto.FechaFin, dto.Activo)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/empleado-conceptos/{id}/eliminar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			' The single route id is passed straight to QuitarConceptoDeEmpleado. No employee id
			' or concept id is sent separately, and there is no Try.
			NominaPos.QuitarConceptoDeEmpleado(id)
			Return Results.Ok()
		End Function)

		'━━ Jefes de sucursal ━━
		app.MapGet("/api/nomina/jefes", Function(sucursalId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			' A missing sucursalId becomes 0 before ObtenerJefes is called.
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerJefes(sucursalId.GetValueOrDefault())))
		End Function)
		app.MapPost("/api/nomina/jefes", Function(dto As JefeRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' GuardarJefe receives the body's own Id and Activo together with EmpleadoId and
				' SucursalId, and the id it returns is sent back.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarJefe(dto.Id, dto.EmpleadoId, dto.SucursalId, dto.Activo)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/jefes/{id}/eliminar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			NominaPos.EliminarJefe(id)
			Return Results.Ok()
		End Function)

		'━━ Conceptos de nómina ━━
		app.MapGet("/api/nomina/conceptos", Function(incluirInactivos As Boolean?) As IResult
			' Concept reads list nomPrenomina and nomReportes alongside nomConceptos, while
			' creating, editing and deleting concepts check nomConceptos only.
			Dim rechazo = PermisosApi.Denegado("nomConceptos", "nomPrenomina", "nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerConceptos(incluirInactivos.GetValueOrDefault())))
		End Function)
		app.MapPost("/api/nomina/conceptos", Function(dto As ConceptoNominaDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' GuardarConcepto receives the whole ConceptoNominaDTO, so every field the client
				' posts reaches the core.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarConcepto(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/conceptos/{id}/eliminar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			NominaPos.EliminarConcepto(id)
			Return Results.Ok()
		End Function)

		'━━ Variables de cálculo ━━
		'La consulta acepta cualquiera de los dos permisos; guardar exige nomCatalogos.
		app.MapGet("/api/nomina/variables", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos", "nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerVariables()))
		End Function)
		app.MapPost("/api/nomina/variables", Function(dto As VariableNominaRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCatalogos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Variables are saved from six separate DTO fields, including TipoDato and Origen,
				' and the resulting id is returned.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarVariable(dto.Id, dto.Nombre, dto.Descripcion, dto.TipoDato, dto.Origen, dto.Activo)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Reglas de concepto ━━
		'Las reglas se administran bajo el permiso nomConceptos.
		app.MapGet("/api/nomina/reglas", Function(incluirInactivas As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			' The query parameter here is spelled incluirInactivas, unlike incluirInactivos
			' elsewhere, so clients must use that exact name for the flag to bind. Otherwise it
			' stays False.
			Return Results.Ok(DataTableJson.AJson(NominaPos.ObtenerReglas(incluirInactivas.GetValueOrDefault())))
		End Function)
		app.MapGet("/api/nomina/reglas/{id}", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			' A rule is returned as ObtenerRegla produces it, not through DataTableJson, and
			' Nothing maps to 404.
			Dim regla = NominaPos.ObtenerRegla(id)
			If regla Is Nothing Then Return Results.NotFound()
			Return Results.Ok(regla)
		End Function)
		app.MapPost("/api/nomina/reglas", Function(dto As ReglaNominaDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(New IdResponseDTO With {.Id = NominaPos.GuardarRegla(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/reglas/{id}/eliminar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			NominaPos.EliminarRegla(id)
			Return Results.Ok()
		End Function)

		'━━ Cálculo de prenómina ━━
		'Calcular exige el permiso base nomPrenomina; guardar cerrando exige
		'el permiso de acción nomCerrarNomina.
		app.MapPost("/api/nomina/prenomina/calcular", Function(dto As PrenominaRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Calcular receives the period id, branch and explicit date range from the body,
				' and its result goes back unchanged. Errors thrown by the core come back as 400
				' with their message.
				Return Results.Ok(NominaPrenominaPos.Calcular(dto.PeriodoId, dto.SucursalId, dto.FechaInicio, dto.FechaFin))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapGet("/api/nomina/prenomina/resumen/pdf", Function(periodoId As Integer, sucursalId As Integer, desde As Date, hasta As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' NominaReciboPos builds the summary PDF from the same four values used in
				' calculation. A null or empty byte array becomes 404.
				Dim pdf = NominaReciboPos.PdfResumen(periodoId, sucursalId, desde, hasta)
				If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
				' The file name embeds both dates as eight-digit yyyyMMdd values, in the form
				' resumen-prenomina-yyyyMMdd-yyyyMMdd.pdf, so summaries of different ranges
				' download under distinct names.
				Return Results.File(pdf, "application/pdf",
									$"resumen-prenomina-{desde:yyyyMMdd}-{hasta:yyyyMMdd}.pdf")
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/prenomina/guardar", Function(dto As PrenominaRequestDTO) As IResult
			'Cerrar la nómina requiere el permiso de acción nomCerrarNomina; el
			'simple guardado solo exige nomPrenomina.
			Dim rechazo = PermisosApi.Denegado(If(dto.Cerrar, "nomCerrarNomina", "nomPrenomina"))
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Fuentes from the body are forwarded to Guardar along with Cerrar, and the result
				' is returned unchanged.
				Return Results.Ok(NominaPrenominaPos.Guardar(dto.PeriodoId, dto.SucursalId, dto.FechaInicio, dto.FechaFin, dto.Cerrar, dto.Fuentes))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Fuentes de pago sugeridas para el neto de un empleado en su sucursal.
		app.MapGet("/api/nomina/prenomina/fuentes", Function(sucursalId As Integer, neto As Decimal) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCerrarNomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The current user id and TesoreriaPos.VeTodoElDinero are passed along with
				' sucursalId and neto, so the caller's identity is part of the input to
				' ObtenerFuentesPago.
				Return Results.Ok(NominaPrenominaPos.ObtenerFuentesPago(sucursalId, neto, Sesion.UsuarioActualID, TesoreriaPos.VeTodoElDinero))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Estado del pago de la nómina.
		app.MapGet("/api/nomina/prenomina/{id}/pago", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCerrarNomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Reading payment status requires nomCerrarNomina, the same permission as paying,
				' not nomPrenomina.
				Return Results.Ok(NominaPrenominaPos.EstadoPago(id))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Paga la prenómina con las fuentes de pago indicadas.
		app.MapPost("/api/nomina/prenomina/{id}/pagar", Function(id As Integer, dto As PagarNominaRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomCerrarNomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' PagarNomina receives the chosen Fuentes and the current user id, and any
				' exception it throws becomes 400 with its message.
				Return Results.Ok(NominaPrenominaPos.PagarNomina(id, dto.Fuentes, Sesion.UsuarioActualID))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Reabre una prenómina; exige un motivo.
		app.MapPost("/api/nomina/prenomina/{id}/reabrir", Function(id As Integer, dto As MotivoRequestDTO) As IResult
			' Reopening uses its own permission, nomReabrirNomina, which no other route in this
			' module checks.
			Dim rechazo = PermisosApi.Denegado("nomReabrirNomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Reabrir returns text, which is passed back in TextoResponseDTO.Valor. dto.Motivo
				' is forwarded as received.
				Return Results.Ok(New TextoResponseDTO With {.Valor = NominaPrenominaPos.Reabrir(id, dto.Motivo)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Restablece al empleado para el rango de la prenómina y devuelve un resumen.
		app.MapPost("/api/nomina/prenomina/restablecer-empleado", Function(dto As DiferirRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The summary from RestablecerEmpleado is wrapped in an anonymous object with a
				' single Resumen property instead of TextoResponseDTO, so its JSON field name
				' differs from the Valor used elsewhere.
				Return Results.Ok(New With {.Resumen = NominaPrenominaPos.RestablecerEmpleado(dto.EmpleadoId, dto.FechaInicio, dto.FechaFin)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Prenóminas — consultar ━━
		' Exige el permiso de cualquier flujo que consulte recibos (nomPrenomina,
		' nomRecibos o nomFiscal).
		app.MapGet("/api/nomina/prenominas", Function(sucursalId As Integer?, desde As Date, hasta As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina", "nomRecibos", "nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' desde and hasta are required Date query values, and a missing sucursalId is passed
			' as 0.
			Return Results.Ok(DataTableJson.AJson(NominaPrenominaPos.ObtenerPrenominas(sucursalId.GetValueOrDefault(), desde, hasta)))
		End Function)

		'━━ Periodo sugerido ━━
		' Resuelve el rango de fechas y el tipo de periodo a partir de una fecha de
		' referencia usando la configuración de la sucursal (día de inicio de semana y
		' periodo por defecto).
		app.MapGet("/api/nomina/periodo-sugerido", Function(sucursalId As Integer, referencia As Date?, periodoId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			' ObtenerConfiguracionPeriodo returns a pair used below: Item1 is the fallback period
			' type and Item2 the week start day. The pair is read even when sucursalId is 0.
			Dim cfg = NominaPrenominaPos.ObtenerConfiguracionPeriodo(sucursalId)
			' A periodoId greater than 0 overrides the branch default through TipoDePeriodo. If
			' periodoId is absent or 0, cfg.Item1 is used.
			Dim tipoPeriodo = If(periodoId.GetValueOrDefault > 0, NominaPrenominaPos.TipoDePeriodo(periodoId.Value), cfg.Item1)
			' Without a reference date, today is used, and .Date drops any time part so only the
			' calendar day reaches the period calculation.
			Dim fechaRef = referencia.GetValueOrDefault(Date.Today).Date
			Dim conRango = NominaPrenominaPos.TipoConRango(tipoPeriodo)
			' Period types without a range collapse to a single day. For example, with
			' TipoConRango False and referencia omitted, FechaInicio and FechaFin are both today.
			' With TipoConRango True, PeriodoQueContiene computes the period that contains
			' fechaRef, using the week start day from cfg.Item2.
			Dim rango = If(conRango, NominaPrenominaPos.PeriodoQueContiene(fechaRef, tipoPeriodo, cfg.Item2), (fechaRef, fechaRef))
			' Ajusta reports whether a range was computed. PeriodoDefaultId is 0 when sucursalId
			' is 0 or below, so no branch default is looked up in that case.
			Return Results.Ok(New RangoPeriodoDTO With {
				.TipoPeriodo = tipoPeriodo,
				.DiaInicioSemana = cfg.Item2,
				.FechaInicio = rango.Item1,
				.FechaFin = rango.Item2,
				.Ajusta = conRango,
				.PeriodoDefaultId = If(sucursalId > 0, NominaPrenominaPos.PeriodoDefaultSucursal(sucursalId), 0)})
		End Function)

		'Guarda en bloque la captura de un empleado en la prenómina en curso.
		app.MapPost("/api/nomina/prenomina/captura", Function(dto As PrenominaCapturaDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' GuardarCaptura takes the whole capture DTO in one call and returns nothing, so
				' success is an empty 200.
				NominaPrenominaPos.GuardarCaptura(dto)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Autoriza un concepto para un empleado en un rango de fechas, con nota.
		app.MapPost("/api/nomina/prenomina/autorizar-concepto", Function(dto As AutorizarConceptoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Authorization takes employee, concept, date range and note. The baja-concepto
				' route below posts the same AutorizarConceptoRequestDTO shape to
				' DarDeBajaConcepto.
				NominaPrenominaPos.AutorizarConcepto(dto.EmpleadoId, dto.ConceptoId, dto.FechaInicio, dto.FechaFin, dto.Nota)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Da de baja un concepto para un empleado en un rango de fechas, con nota.
		app.MapPost("/api/nomina/prenomina/baja-concepto", Function(dto As AutorizarConceptoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				NominaPrenominaPos.DarDeBajaConcepto(dto.EmpleadoId, dto.ConceptoId, dto.FechaInicio, dto.FechaFin, dto.Nota)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Conceptos únicos ━━
		'Consulta y alta bajo el permiso base nomPrenomina.
		app.MapGet("/api/nomina/prenomina/conceptos-unicos", Function(empleadoId As Integer, periodoId As Integer, inicio As Date, fin As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Whatever ConceptosParaUnicaVez produces for the employee, period and range is
				' returned without DataTableJson.
				Return Results.Ok(NominaPrenominaPos.ConceptosParaUnicaVez(empleadoId, periodoId, inicio, fin))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/prenomina/concepto-unico", Function(dto As ConceptoUnicoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' AgregarConceptoUnico receives the whole ConceptoUnicoRequestDTO, and success is
				' an empty 200.
				NominaPrenominaPos.AgregarConceptoUnico(dto)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Justificación de asistencia para un empleado-día durante la prenómina.
		app.MapPost("/api/nomina/prenomina/justificacion", Function(dto As JustificacionRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' A justification is addressed by EmpleadoId and Fecha, and Tipo and Observaciones
				' are forwarded as received. QuitarJustificacion below uses the same two keys.
				NominaPrenominaPos.GuardarJustificacion(dto.EmpleadoId, dto.Fecha, dto.Tipo, dto.Observaciones)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Quita la justificación del día; los parámetros van como query.
		app.MapPost("/api/nomina/prenomina/justificacion/eliminar", Function(empleadoId As Integer?, fecha As Date?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			' Because both keys are nullable, a missing one reaches this check and gets the
			' explicit message instead of a binding failure. The check runs before any core call.
			If Not empleadoId.HasValue OrElse Not fecha.HasValue Then
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan empleadoId y fecha."})
			End If
			NominaPrenominaPos.QuitarJustificacion(empleadoId.Value, fecha.Value)
			Return Results.Ok()
		End Function)
		'Difiere el cobro del préstamo del empleado en el periodo.
		app.MapPost("/api/nomina/prenomina/diferir-prestamo", Function(dto As DiferirRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Deferring a loan passes PeriodoId, while deferring advances below passes
				' SucursalId from the same DiferirRequestDTO. Each call reads a different field of
				' that shared body.
				NominaPrenominaPos.DiferirPrestamo(dto.EmpleadoId, dto.PeriodoId, dto.FechaInicio, dto.FechaFin, dto.Motivo)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'Difiere el cobro de los adelantos del empleado en el rango.
		app.MapPost("/api/nomina/prenomina/diferir-adelantos", Function(dto As DiferirRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrenomina")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				NominaPrenominaPos.DiferirAdelantos(dto.EmpleadoId, dto.SucursalId, dto.FechaInicio, dto.FechaFin, dto.Motivo)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Faltantes de caja ━━
		'Sin fechas, el rango va de 60 días atrás a hoy.
		app.MapGet("/api/nomina/faltantes-caja", Function(desde As Date?, hasta As Date?, soloSinAsignar As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFaltantesCaja")
			If rechazo IsNot Nothing Then Return rechazo
			' Each bound is defaulted on its own. With only hasta given, desde is still 60 days
			' before today, and an absent soloSinAsignar becomes False.
			Return Results.Ok(PuenteOperativoPos.FaltantesDeCaja(
				If(desde, DateTime.Today.AddDays(-60)), If(hasta, DateTime.Today),
				soloSinAsignar.GetValueOrDefault))
		End Function)
		'Empleados para el selector de asignación, filtrados por texto.
		app.MapGet("/api/nomina/faltantes-caja/empleados", Function(filtro As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFaltantesCaja")
			If rechazo IsNot Nothing Then Return rechazo
			' A missing filtro is replaced by an empty string before EmpleadosParaCaja, so that
			' call never receives Nothing from this route.
			Return Results.Ok(PuenteOperativoPos.EmpleadosParaCaja(If(filtro, "")))
		End Function)
		'Conceptos de descuento para el selector; sin nómina, lista vacía.
		app.MapGet("/api/nomina/conceptos-descuento", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFaltantesCaja", "sisPoliticaCaja", "gtoConceptos", "nomConceptos")
			If rechazo IsNot Nothing Then Return rechazo
			' When HayNomina is False, the route answers 200 with an empty list of
			' ConceptoDescuentoDTO rather than an error. The permission list spans four names from
			' different areas.
			If Not PuenteOperativoPos.HayNomina() Then Return Results.Ok(New List(Of ConceptoDescuentoDTO))
			Return Results.Ok(PuenteOperativoPos.ConceptosDeDescuento())
		End Function)
		'Asigna un faltante a un empleado.
		app.MapPost("/api/nomina/faltantes-caja/asignar", Function(req As AsignarFaltanteRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFaltantesCaja")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' AsignarFaltante gets the whole request and the current user id, and its result
				' is converted with CInt into IdResponseDTO.Id.
				Return Results.Ok(New IdResponseDTO With {.Id = CInt(PuenteOperativoPos.AsignarFaltante(req, Sesion.UsuarioActualID))})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Sin descuento: quita el faltante con su motivo.
		app.MapPost("/api/nomina/faltantes-caja/quitar", Function(req As AsignarFaltanteRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFaltantesCaja")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Only CajaSesionId and Motivo are read from the AsignarFaltanteRequestDTO here,
				' together with the current user id. Success returns ResultadoSimpleDTO with Exito
				' True and a fixed message.
				PuenteOperativoPos.QuitarFaltante(req.CajaSesionId, req.Motivo, Sesion.UsuarioActualID)
				Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Sin descuento."})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Préstamos a empleado ━━
		app.MapGet("/api/nomina/prestamos", Function(empleadoId As Integer?, sucursalId As Integer?, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			' If(estado, "ACTIVO") replaces only a missing estado, so an empty estado= is passed
			' as an empty string. Missing employee and branch ids become 0.
			Return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerPrestamos(empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(), If(estado, "ACTIVO"))))
		End Function)
		'Bandeja de préstamos por ajustar.
		app.MapGet("/api/nomina/prestamos/por-ajustar", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			' The pending-adjustment tray comes from PuenteOperativoPos rather than
			' NominaMovimientosPos and takes no filters.
			Return Results.Ok(DataTableJson.AJson(PuenteOperativoPos.PrestamosPorAjustar()))
		End Function)
		'Marca el préstamo como ya ajustado (lo saca de la bandeja).
		app.MapPost("/api/nomina/prestamos/{id}/ajustado", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Marking passes the current user id with the loan id, and the response has no
				' body.
				PuenteOperativoPos.MarcarPrestamoAjustado(id, Sesion.UsuarioActualID)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Convierte un préstamo en adelanto de sueldo; devuelve el Id del adelanto nuevo.
		app.MapPost("/api/nomina/prestamos/{id}/a-adelanto", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The new advance id is returned in an anonymous object with a single Id property
				' rather than IdResponseDTO. RegresarAdelantoAPorAsignar below returns its id the
				' same way.
				Return Results.Ok(New With {.Id = PuenteOperativoPos.ConvertirPrestamoEnAdelanto(id, Sesion.UsuarioActualID)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Regresa un adelanto a pendiente por asignar.
		app.MapPost("/api/nomina/adelantos/{id}/regresar-por-asignar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(New With {.Id = PuenteOperativoPos.RegresarAdelantoAPorAsignar(id, Sesion.UsuarioActualID)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapGet("/api/nomina/prestamos/{id}/movimientos", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerMovimientosPrestamo(id)))
		End Function)
		app.MapPost("/api/nomina/prestamos", Function(dto As PrestamoEmpleadoDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' CrearPrestamo receives the whole PrestamoEmpleadoDTO, and its new id is
				' returned.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaMovimientosPos.CrearPrestamo(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/prestamos/{id}/abonar", Function(id As Integer, dto As AbonoPrestamoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' A payment is tied to the loan in the route and takes Fecha, Importe, Referencia
				' and Observaciones from the body.
				NominaMovimientosPos.AbonarPrestamo(id, dto.Fecha, dto.Importe, dto.Referencia, dto.Observaciones)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/prestamos/{id}/descuento", Function(id As Integer, dto As PrestamoEmpleadoDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' This route reuses PrestamoEmpleadoDTO but reads only MontoDescuento, PeriodoId
				' and Periodicidad. Other fields in the posted body are not used here.
				NominaMovimientosPos.CambiarDescuentoPrestamo(id, dto.MontoDescuento, dto.PeriodoId, dto.Periodicidad)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/prestamos/{id}/cancelar", Function(id As Integer, dto As MotivoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Cancellation reads dto.Motivo directly. Unlike the advance reopen route, there
				' is no fallback here for a dto that is Nothing.
				NominaMovimientosPos.CancelarPrestamo(id, dto.Motivo)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Préstamos diferidos ━━
		app.MapGet("/api/nomina/prestamos-diferidos", Function(desde As Date, hasta As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			' desde and hasta are both required Date query values for the deferred-loan listing.
			Return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerPrestamosDiferidos(desde, hasta)))
		End Function)
		app.MapPost("/api/nomina/prestamos-diferidos/{id}/eliminar", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The route id is passed to QuitarPrestamoDiferido, and errors come back as 400.
				NominaMovimientosPos.QuitarPrestamoDiferido(id)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Reestructura un préstamo vigente: nuevo descuento, abono extra, sobrepréstamo.
		app.MapPost("/api/nomina/prestamos/{id}/reestructurar", Function(id As Integer, dto As ReestructurarPrestamoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' ReestructurarPrestamo receives seven values in one call: the route id plus
				' PeriodoId, Periodicidad, NuevoDescuento, AbonoExtra, Sobreprestamo and Motivo.
				NominaMovimientosPos.ReestructurarPrestamo(id, dto.PeriodoId, dto.Periodicidad, dto.NuevoDescuento,
														   dto.AbonoExtra, dto.Sobreprestamo, dto.Motivo)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Elegibilidad para préstamos y adelantos de sueldo ━━
		app.MapGet("/api/nomina/elegibilidad", Function(empleadoId As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos", "nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			' The result of Evaluar for the employee is returned as is, with no Try around it.
			Return Results.Ok(NominaElegibilidadPos.Evaluar(empleadoId))
		End Function)
		'Los días se consultan con cualquiera de los tres permisos; cambiarlos
		'exige configuracionEmpresa.
		app.MapGet("/api/nomina/elegibilidad/dias", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos", "nomAdelantos", "configuracionEmpresa")
			If rechazo IsNot Nothing Then Return rechazo
			' The configured number of days is carried in IdResponseDTO.Id, which reuses that DTO
			' as a numeric wrapper.
			Return Results.Ok(New IdResponseDTO With {.Id = NominaElegibilidadPos.DiasConfigurados()})
		End Function)
		app.MapPost("/api/nomina/elegibilidad/dias", Function(dto As IdResponseDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("configuracionEmpresa")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The POST body is also read as IdResponseDTO, so clients send the day count as
				' Id. An exception from GuardarDias becomes 400.
				NominaElegibilidadPos.GuardarDias(dto.Id)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Otorgar sin cumplir la elegibilidad: deja rastro en la bitácora con el motivo.
		app.MapPost("/api/nomina/elegibilidad/excepcion", Function(dto As ExcepcionElegibilidadRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomPrestamos", "nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			' A Motivo that is blank or whitespace only is rejected before anything is written to
			' the log.
			If String.IsNullOrWhiteSpace(dto.Motivo) Then
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El motivo de la excepcion es requerido."})
			End If
			' Entidad defaults to nom_prestamos when Nothing. The wording says un adelanto only
			' when Entidad is exactly nom_adelantos, so a null or other value reads un prestamo.
			' The event code is EXCEPCION_ELEGIBILIDAD_PRESTAMO for both, EmpleadoId is the record
			' key, and Motivo is trimmed.
			Bitacora.RegistrarBitacora("EXCEPCION_ELEGIBILIDAD_PRESTAMO", If(dto.Entidad, "nom_prestamos"), dto.EmpleadoId,
							   "Se otorgo " & If(dto.Entidad = "nom_adelantos", "un adelanto", "un prestamo") &
							   " a pesar de no cumplir la elegibilidad. Motivo: " & dto.Motivo.Trim())
			Return Results.Ok()
		End Function)

		'━━ Adelantos de sueldo ━━
		app.MapGet("/api/nomina/adelantos", Function(empleadoId As Integer?, sucursalId As Integer?, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			' Advances use the same defaults as loans: an estado of Nothing becomes ACTIVO, and
			' missing ids become 0.
			Return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerAdelantos(empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(), If(estado, "ACTIVO"))))
		End Function)
		app.MapGet("/api/nomina/adelantos/{id}/movimientos", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerMovimientosAdelanto(id)))
		End Function)
		app.MapPost("/api/nomina/adelantos", Function(dto As AdelantoEmpleadoDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' CrearAdelanto receives the whole AdelantoEmpleadoDTO, and the id it returns is
				' wrapped in IdResponseDTO.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaMovimientosPos.CrearAdelanto(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/adelantos/{id}/cancelar", Function(id As Integer, dto As MotivoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				NominaMovimientosPos.CancelarAdelanto(id, dto.Motivo)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Revierte la prórroga de un adelanto.
		app.MapPost("/api/nomina/adelantos/{id}/revertir-prorroga", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' RevertirProrrogaAdelanto takes only the route id, and no body is read.
				NominaMovimientosPos.RevertirProrrogaAdelanto(id)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Reabre un adelanto; el motivo es opcional.
		app.MapPost("/api/nomina/adelantos/{id}/reabrir", Function(id As Integer, dto As MotivoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomAdelantos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' When no body object is bound, an empty string is passed as the reason. When a
				' body exists but has no Motivo, its Nothing is passed as is.
				NominaMovimientosPos.ReabrirAdelanto(id, If(dto Is Nothing, "", dto.Motivo))
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Vacaciones del empleado ━━
		app.MapGet("/api/nomina/vacaciones", Function(empleadoId As Integer?, sucursalId As Integer?, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			' Vacations use the same defaults: estado of Nothing becomes ACTIVO, and missing ids
			' become 0.
			Return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerVacaciones(empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(), If(estado, "ACTIVO"))))
		End Function)
		app.MapPost("/api/nomina/vacaciones", Function(dto As VacacionEmpleadoDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' CrearVacacion receives the whole VacacionEmpleadoDTO, and the returned id is
				' wrapped in IdResponseDTO.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaMovimientosPos.CrearVacacion(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/vacaciones/{id}/marcar", Function(id As Integer, comoTomada As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			' comoTomada comes from the query string and must be given. Its absence returns 400
			' before the Try, and its True or False value goes to MarcarVacacion.
			If comoTomada Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Falta comoTomada."})
			Try
				NominaMovimientosPos.MarcarVacacion(id, comoTomada.Value)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/vacaciones/{id}/cancelar", Function(id As Integer, dto As MotivoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				NominaMovimientosPos.CancelarVacacion(id, dto.Motivo)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Formato impreso de vacaciones en PDF.
		app.MapGet("/api/nomina/vacaciones/{id}/formato/pdf", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Only InvalidOperationException is turned into a 400 here, and other exception
				' types raised while building the PDF are not caught by this handler. A null or
				' empty result maps to 404, and the file name follows the id, for example
				' vacaciones-42.pdf.
				Dim pdf = FormatoImpresoPos.PdfVacaciones(id)
				If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
				Return Results.File(pdf, "application/pdf", $"vacaciones-{id}.pdf")
			Catch ex As InvalidOperationException
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Permisos del empleado ━━
		app.MapGet("/api/nomina/permisos", Function(empleadoId As Integer?, sucursalId As Integer?, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			' Leave listings default a missing estado to ACTIVO and missing ids to 0, matching
			' vacations.
			Return Results.Ok(DataTableJson.AJson(NominaMovimientosPos.ObtenerPermisos(empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(), If(estado, "ACTIVO"))))
		End Function)
		'Catálogo de tipos de permiso, de NominaMovimientosPos.TiposDePermiso.
		app.MapGet("/api/nomina/permisos/tipos", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			' Each tuple from TiposDePermiso maps by position: Item1 to Codigo, Item2 to
			' Descripcion and Item3 to ConGoce. ToList materializes the sequence before
			' serialization.
			Return Results.Ok(NominaMovimientosPos.TiposDePermiso().
								Select(Function(t) New TipoPermisoDTO With {.Codigo = t.Item1, .Descripcion = t.Item2, .ConGoce = t.Item3}).ToList)
		End Function)
		app.MapPost("/api/nomina/permisos", Function(dto As PermisoEmpleadoDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' CrearPermiso receives the whole PermisoEmpleadoDTO, and the returned id is
				' wrapped in IdResponseDTO.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaMovimientosPos.CrearPermiso(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		app.MapPost("/api/nomina/permisos/{id}/cancelar", Function(id As Integer, dto As MotivoRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomVacacionesPermisos")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				NominaMovimientosPos.CancelarPermiso(id, dto.Motivo)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)

		'━━ Reportes ━━
		'Reporte de asistencia: un renglón por empleado-día del rango.
		app.MapGet("/api/nomina/reportes/asistencia", Function(desde As Date, hasta As Date, empleadoId As Integer?, sucursalId As Integer?, soloIncidencias As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The result of ReporteAsistencia is sent as returned, not through DataTableJson.
				' Missing empleadoId and sucursalId become 0, and soloIncidencias becomes False.
				Return Results.Ok(NominaReportesPos.ReporteAsistencia(desde, hasta, empleadoId.GetValueOrDefault(), sucursalId.GetValueOrDefault(), soloIncidencias.GetValueOrDefault()))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Vista de asistencia por sucursal para una fecha.
		app.MapGet("/api/nomina/reportes/asistencia-sucursal", Function(fecha As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			' fecha is a required Date, and the branch overview takes no branch filter.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteAsistenciaSucursal(fecha)))
		End Function)
		'Asistencia de un empleado en el rango.
		app.MapGet("/api/nomina/reportes/asistencia-empleado", Function(empleadoId As Integer, desde As Date, hasta As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteAsistenciaEmpleado(empleadoId, desde, hasta)))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Empleados de una sucursal en una fecha, filtrados por estado.
		app.MapGet("/api/nomina/reportes/asistencia-sucursal-empleados", Function(sucursalId As Integer, fecha As Date, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteAsistenciaSucursalEmpleados(sucursalId, fecha, estado)))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Aperturas en el rango, por sucursal y estado.
		app.MapGet("/api/nomina/reportes/aperturas", Function(desde As Date, hasta As Date, sucursalId As Integer?, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteAperturas(desde, hasta, sucursalId.GetValueOrDefault(), If(estado, "TODOS"))))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Checadas registradas por cada checador en el rango; filtro opcional por checador.
		app.MapGet("/api/nomina/reportes/checadas-por-checador", Function(desde As Date, hasta As Date, relojId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' A missing relojId is passed as 0.
				Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteChecadasPorChecador(desde, hasta, relojId.GetValueOrDefault())))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Empleados que checan en la sucursal indicada.
		app.MapGet("/api/nomina/reportes/empleados-que-checan", Function(sucursalId As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.EmpleadosQueChecan(sucursalId)))
		End Function)
		'Conceptos ganados por empleado. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/conceptos-ganados", Function(desde As Date, hasta As Date, sucursalId As Integer?, conceptoId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			' Two separate Denegado calls mean the caller must pass the nomReportes check and then
			' the nomVerSueldos check, and the first rejection found is returned. The same pair
			' guards each salary report below.
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteConceptosGanados(desde, hasta, sucursalId.GetValueOrDefault(), conceptoId.GetValueOrDefault())))
		End Function)
		'Bonos y deducciones por tipo y resultado. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/bonos-deducciones", Function(desde As Date, hasta As Date, sucursalId As Integer?, tipo As String, resultado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteBonosDeducciones(desde, hasta, sucursalId.GetValueOrDefault(), If(tipo, "TODOS"), If(resultado, "TODOS"))))
		End Function)
		'Adelantos en el periodo, por sucursal y/o empleado. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/adelantos", Function(desde As Date, hasta As Date, sucursalId As Integer?, empleadoId As Integer?, ver As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteAdelantos(desde, hasta, sucursalId.GetValueOrDefault(), empleadoId.GetValueOrDefault(), If(ver, "TODOS"))))
		End Function)
		'Préstamos en el periodo. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/prestamos", Function(desde As Date, hasta As Date, sucursalId As Integer?, empleadoId As Integer?, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReportePrestamos(desde, hasta, sucursalId.GetValueOrDefault(), empleadoId.GetValueOrDefault(), If(estado, "TODOS"))))
		End Function)
		'Préstamos detallado. Exige ver sueldos, como préstamos.
		app.MapGet("/api/nomina/reportes/prestamos-detallado", Function(desde As Date, hasta As Date, sucursalId As Integer?, empleadoId As Integer?, estado As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReportePrestamosDetallado(desde, hasta, sucursalId.GetValueOrDefault(), empleadoId.GetValueOrDefault(), If(estado, "TODOS"))))
		End Function)
		'Préstamos por empleado según el alcance (VIGENTES por defecto), acotado
		'por las fechas Desde y Hasta. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/prestamos-por-empleado", Function(alcance As String, desde As Date?, hasta As Date?, sucursalId As Integer?, empleadoId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			' alcance defaults to VIGENTES, while desde and hasta are passed as nullable dates. An
			' omitted bound therefore reaches PrestamosPorEmpleado as Nothing rather than a
			' default date.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.PrestamosPorEmpleado(If(alcance, "VIGENTES"), desde, hasta, sucursalId.GetValueOrDefault(), empleadoId.GetValueOrDefault())))
		End Function)
		'Estado de cuenta de un préstamo.
		app.MapGet("/api/nomina/reportes/prestamos/{id}/estado-cuenta", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			' The account statement needs both permission checks and takes only the loan id from
			' the route.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteEstadoCuentaPrestamo(id)))
		End Function)
		'Empleados en general.
		app.MapGet("/api/nomina/reportes/empleados-general", Function(texto As String, sucursalId As Integer?, incluirBajas As Boolean?, porConcepto As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			' Unlike the reports guarded by a second Denegado call, the general employee report is
			' served without nomVerSueldos. That permission is passed as a flag to
			' ReporteEmpleadosGeneral along with texto, sucursalId, incluirBajas and porConcepto.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteEmpleadosGeneral(texto, sucursalId.GetValueOrDefault(), incluirBajas.GetValueOrDefault(), Sesion.TienePermiso("nomVerSueldos"), porConcepto.GetValueOrDefault())))
		End Function)
		'Conteo del reporte con los mismos filtros.
		app.MapGet("/api/nomina/reportes/empleados-general/total", Function(sucursalId As Integer?, incluirBajas As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			' ContarEmpleadosGeneral receives only sucursalId and incluirBajas, and texto and
			' porConcepto are not passed. The count is returned in ConteoResponseDTO.Total.
			Return Results.Ok(New ConteoResponseDTO With {.Total = NominaReportesPos.ContarEmpleadosGeneral(sucursalId.GetValueOrDefault(), incluirBajas.GetValueOrDefault())})
		End Function)
		'Empleados en general — vista de conceptos. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/empleados-general/conceptos", Function(texto As String, sucursalId As Integer?, incluirBajas As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			' The concept view is guarded by both checks, while the plain general report above is
			' not.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteEmpleadosConceptos(texto, sucursalId.GetValueOrDefault(), incluirBajas.GetValueOrDefault())))
		End Function)
		'Nómina por sucursal en el rango. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/nomina-sucursal", Function(desde As Date, hasta As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			' Only the date range is passed, and no branch filter is taken.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteNominaPorSucursal(desde, hasta)))
		End Function)
		'Saldos de empleados. Exige ver sueldos.
		app.MapGet("/api/nomina/reportes/saldos-empleados", Function(sucursalId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			rechazo = PermisosApi.Denegado("nomVerSueldos")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReporteSaldosEmpleados(sucursalId.GetValueOrDefault())))
		End Function)
		'Reporte de plantilla; el sueldo depende de nomVerSueldos.
		app.MapGet("/api/nomina/reportes/plantilla", Function(sucursalId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomReportes")
			If rechazo IsNot Nothing Then Return rechazo
			' The plantilla report is checked against nomReportes alone, and salary visibility
			' reaches ReportePlantilla as a flag alongside sucursalId.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ReportePlantilla(sucursalId.GetValueOrDefault(), Sesion.TienePermiso("nomVerSueldos"))))
		End Function)

		'Empleados de una prenómina (para el selector de recibos).
		app.MapGet("/api/nomina/prenomina/{id}/empleados", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomRecibos")
			If rechazo IsNot Nothing Then Return rechazo
			' Listing a prenomina's employees requires nomRecibos, not nomReportes, even though it
			' calls NominaReportesPos.
			Return Results.Ok(DataTableJson.AJson(NominaReportesPos.ObtenerEmpleadosDePrenomina(id)))
		End Function)

		'Recibo individual en PDF.
		app.MapGet("/api/nomina/prenomina/{id}/recibo/{empleadoId}/pdf", Function(id As Integer, empleadoId As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomRecibos")
			If rechazo IsNot Nothing Then Return rechazo
			Dim pdf = NominaReportesPos.ObtenerReciboPdf(id, empleadoId)
			' A null or empty byte array means 404. The file name joins both ids, so prenomina 15
			' and employee 7 give recibo-15-7.pdf.
			If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
			Return Results.File(pdf, "application/pdf", $"recibo-{id}-{empleadoId}.pdf")
		End Function)

		'El recibo en JSON.
		app.MapGet("/api/nomina/prenomina/{id}/recibo/{empleadoId}", Function(id As Integer, empleadoId As Integer, checadas As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomRecibos")
			If rechazo IsNot Nothing Then Return rechazo
			'El recibo no se expone si la prenómina no es visible.
			If Not OrigenDatosRecibosPos.PrenominaVisible(id) Then Return Results.NotFound()
			Dim recibo = NominaReportesPos.ObtenerRecibo(id, empleadoId)
			If recibo Is Nothing Then Return Results.NotFound()
			'Se enriquece el recibo; las checadas solo si se piden.
			Using cn = Conexion.ObtenerConexion()
				cn.Open()
				NominaReciboPos.Enriquecer(cn, recibo, checadas.GetValueOrDefault)
			End Using
			Return Results.Ok(recibo)
		End Function)

		'Recibos de la prenómina como un solo PDF. ?empleados=1,2,3 acota a un
		'subconjunto; el encabezado va por defecto.
		app.MapGet("/api/nomina/prenomina/{id}/recibos/pdf", Function(id As Integer, empleados As String, checadas As Boolean?, quien As Boolean?, encabezado As Boolean?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomRecibos")
			If rechazo IsNot Nothing Then Return rechazo
			Dim ids As New List(Of Integer)
			If Not String.IsNullOrWhiteSpace(empleados) Then
				' Parsing is forgiving: empty tokens are dropped, each token is trimmed, and any
				' token that is not an integer is skipped. For example, "1, 2,,x,3" yields 1, 2
				' and 3, and a missing or blank parameter leaves the list empty.
				For Each tok In empleados.Split(","c, StringSplitOptions.RemoveEmptyEntries)
					Dim n As Integer
					If Integer.TryParse(tok.Trim, n) Then ids.Add(n)
				Next
			End If
			' checadas and quien default to False and encabezado to True. PdfLote receives the
			' parsed id list, which is empty when no employees were given.
			Dim pdf = NominaReciboPos.PdfLote(id, ids, checadas.GetValueOrDefault, quien.GetValueOrDefault, encabezado.GetValueOrDefault(True))
			If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
			Return Results.File(pdf, "application/pdf", $"recibos-{id}.pdf")
		End Function)

		'━━ Cumplimientos fiscales ━━
		'Todo bajo el permiso nomFiscal.
		'Emisores / razones sociales.
		app.MapGet("/api/nomina/fiscal/emisores", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerEmisores()))
		End Function)
		app.MapPost("/api/nomina/fiscal/emisores", Function(dto As EmisorNominaDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' GuardarEmisor receives the whole EmisorNominaDTO and returns the id sent back in
				' IdResponseDTO.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaFiscalPos.GuardarEmisor(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Emisor fiscal asignado a cada sucursal.
		app.MapGet("/api/nomina/fiscal/emisor-sucursal", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerEmisorPorSucursal()))
		End Function)
		app.MapPost("/api/nomina/fiscal/emisor-sucursal", Function(dto As EmisorSucursalRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The assignment pairs SucursalId with ConfigId from the body, and the response
				' has no body.
				NominaFiscalPos.AsignarEmisorASucursal(dto.SucursalId, dto.ConfigId)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Expedientes fiscales de los empleados.
		app.MapGet("/api/nomina/fiscal/empleados", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerEmpleadosFiscal()))
		End Function)
		'Expediente fiscal de un empleado.
		app.MapGet("/api/nomina/fiscal/empleados/{id}", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' When ObtenerFiscalEmpleado returns Nothing, the route answers 404.
			Dim fiscal = NominaFiscalPos.ObtenerFiscalEmpleado(id)
			If fiscal Is Nothing Then Return Results.NotFound()
			Return Results.Ok(fiscal)
		End Function)
		app.MapPost("/api/nomina/fiscal/empleados", Function(dto As FiscalEmpleadoDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				NominaFiscalPos.GuardarFiscalEmpleado(dto)
				Return Results.Ok()
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Historial del SBC del empleado.
		app.MapGet("/api/nomina/fiscal/sbc/{empleadoId}", Function(empleadoId As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerHistorialSbc(empleadoId)))
		End Function)
		'Registra un cambio fechado de SBC.
		app.MapPost("/api/nomina/fiscal/sbc", Function(dto As SbcRequestDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' Each SBC change is stored with the date from VigenteDesde, and the id returned
				' by GuardarSbc is sent back.
				Return Results.Ok(New IdResponseDTO With {.Id = NominaFiscalPos.GuardarSbc(dto.EmpleadoId, dto.Sbc, dto.VigenteDesde)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Mapeo de conceptos de nómina a claves SAT.
		app.MapGet("/api/nomina/fiscal/mapeo", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerMapeoConceptos()))
		End Function)
		'Conceptos todavía sin mapeo.
		app.MapGet("/api/nomina/fiscal/mapeo/pendientes", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerConceptosSinMapeo()))
		End Function)
		app.MapPost("/api/nomina/fiscal/mapeo", Function(dto As MapeoConceptoFiscalDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				Return Results.Ok(New IdResponseDTO With {.Id = NominaFiscalPos.GuardarMapeoConcepto(dto)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Catálogos SAT para los selectores.
		app.MapGet("/api/nomina/fiscal/catalogo", Function(catalogo As String) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' catalogo is passed to ObtenerCatalogoSat as received, including Nothing when absent.
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerCatalogoSat(catalogo)))
		End Function)
		'Vigencia de las tablas fiscales.
		app.MapGet("/api/nomina/fiscal/vigencia-tablas", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' The vigencia check result is returned directly, not through DataTableJson.
			Return Results.Ok(NominaFiscalPos.VerificarVigenciaTablasFiscales())
		End Function)
		'Tablas fiscales: listado de vigencias, actualización desde el portal y
		'agregado manual de una vigencia.
		app.MapGet("/api/nomina/fiscal/tablas", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(TablasFiscalesPos.ListarVigencias())
		End Function)
		app.MapPost("/api/nomina/fiscal/tablas/actualizar", Function() As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' ActualizarDesdePortal runs without a Try, so its exceptions are not converted here,
			' and its result is returned as is.
			Return Results.Ok(TablasFiscalesPos.ActualizarDesdePortal())
		End Function)
		app.MapPost("/api/nomina/fiscal/tablas", Function(dto As VigenciaManualDTO) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' The text from AgregarVigenciaManual is returned with status 200 inside
				' ErrorResponseDTO.Mensaje, so callers tell success from failure by status code
				' rather than by response type.
				Return Results.Ok(New ErrorResponseDTO With {.Mensaje = TablasFiscalesPos.AgregarVigenciaManual(dto.Tabla, dto.VigenteDesde, dto.ContenidoJson)})
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Tablas que faltan para la fecha de pago dada.
		app.MapGet("/api/nomina/fiscal/tablas/faltantes", Function(fechaPago As Date) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' fechaPago is a required Date, and FaltantesParaFecha's result is returned as is.
			Return Results.Ok(TablasFiscalesPos.FaltantesParaFecha(fechaPago))
		End Function)

		'Calcula el cálculo fiscal del empleado a partir del recibo de la prenómina.
		app.MapGet("/api/nomina/fiscal/calcular", Function(prenominaId As Integer, empleadoId As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' CalcularParaTimbrar runs without a Try, and prenominaId and empleadoId are required
			' Integer query values.
			Return Results.Ok(NominaFiscalPos.CalcularParaTimbrar(prenominaId, empleadoId))
		End Function)
		'Timbra la nómina de un empleado.
		app.MapPost("/api/nomina/fiscal/timbrar", Function(prenominaId As Integer?, empleadoId As Integer?) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			' Both ids come from the query string as nullable values and are checked together. If
			' either is missing, the route returns the fixed 400 message.
			If Not prenominaId.HasValue OrElse Not empleadoId.HasValue Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Faltan prenominaId y empleadoId."})
			Try
				Return Results.Ok(NominaFiscalPos.TimbrarEmpleado(prenominaId.Value, empleadoId.Value))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Timbra la prenómina completa; devuelve un resultado por empleado.
		app.MapPost("/api/nomina/fiscal/timbrar-prenomina/{id}", Function(id As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Try
				' TimbrarPrenomina returns its per-employee results, and only an exception
				' escaping it turns the whole call into a 400.
				Return Results.Ok(NominaFiscalPos.TimbrarPrenomina(id))
			Catch ex As Exception
				Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
			End Try
		End Function)
		'Comprobantes timbrados de una prenómina.
		app.MapGet("/api/nomina/fiscal/timbres/{prenominaId}", Function(prenominaId As Integer) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(DataTableJson.AJson(NominaFiscalPos.ObtenerTimbres(prenominaId)))
		End Function)
		'XML de un timbre.
		app.MapGet("/api/nomina/fiscal/timbres/{id}/xml", Function(id As Long) As IResult
			Dim rechazo = PermisosApi.Denegado("nomFiscal")
			If rechazo IsNot Nothing Then Return rechazo
			Return Results.Ok(New TextoResponseDTO With {.Valor = NominaFiscalPos.ObtenerXmlTimbre(id)})
		End Function)

	End Sub

End Module
End Namespace

' Wraps the server's HR shift and workday endpoints and its payroll endpoints as blocking calls.
' Each method builds a relative path, with query values or a request DTO, and passes it to
' ObtenerJson, ObtenerJsonOPcional or PostearJson. It then returns a typed result, the Id field of
' an IdResponseDTO, or a DataTable rebuilt from a DataTableJsonDTO by DataTableJson.DeJson. The
' three PDF methods skip those helpers: they call CargarUrlServidor, prefix _urlServidor to the
' path, wait on the shared _http client's GetAsync, and return the raw bytes, or Nothing on a
' non-success status. Dates are sent as yyyy-MM-dd, either through explicit invariant-culture
' ToString calls or through interpolation format strings.
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Json

Partial Public Module ClienteApi

    ''' <summary>
    ''' The employee id is placed in the path, so this call has no query string and nothing to
    ''' escape.
    ''' </summary>
    Public Function RhAsignacionesDeTurno(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/turnos/empleado/{empleadoId}/asignaciones"))
    End Function

    ''' <summary>
    ''' Posts the employee, shift and start date as an AsignarTurnoRequestDTO and returns the
    ''' integer the server puts in the response's Id field.
    ''' </summary>
    Public Function RhAsignarTurno(empleadoId As Integer, turnoId As Integer, desde As Date) As Integer
        Return PostearJson(Of AsignarTurnoRequestDTO, IdResponseDTO)("/api/rh/turnos/asignar", New AsignarTurnoRequestDTO With {.EmpleadoId = empleadoId, .TurnoId = turnoId, .Desde = desde}).Id
    End Function

    ''' <summary>
    ''' Posts a Nothing body, so the id in the path is the only thing that identifies the assignment
    ''' to remove; any response is discarded.
    ''' </summary>
    Public Sub RhQuitarAsignacionTurno(asignacionId As Integer)
        PostearJson(Of Object, Object)($"/api/rh/turnos/asignacion/{asignacionId}/quitar", Nothing)
    End Sub

    ''' <summary>
    ''' The branch and date range go in the request body rather than the query, and the method
    ''' returns whatever integer comes back in IdResponseDTO.Id.
    ''' </summary>
    Public Function RhCalcularJornadas(sucursalId As Integer, desde As Date, hasta As Date) As Integer
        Return PostearJson(Of CalcularJornadasRequestDTO, IdResponseDTO)("/api/rh/jornadas/calcular", New CalcularJornadasRequestDTO With {.SucursalId = sucursalId, .Desde = desde, .Hasta = hasta}).Id
    End Function

    ''' <summary>
    ''' Both dates are formatted with the invariant culture before interpolation, so the query
    ''' always carries four-digit year, two-digit month and two-digit day whatever the machine's
    ''' regional settings. A Nothing estado is sent as an empty value, and other text is
    ''' percent-escaped, so a space becomes %20.
    ''' </summary>
    Public Function RhJornadas(sucursalId As Integer, empleadoId As Integer, desde As Date, hasta As Date, estado As String) As DataTable
        Dim d = desde.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim h = hasta.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/jornadas?sucursalId={sucursalId}&empleadoId={empleadoId}&desde={d}&hasta={h}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' Uses the same invariant date formatting as RhJornadas, but the query has no employee or
    ''' state filter.
    ''' </summary>
    Public Function RhResumenJornadas(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        Dim d = desde.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim h = hasta.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/rh/jornadas/resumen?sucursalId={sucursalId}&desde={d}&hasta={h}"))
    End Function

    ''' <summary>
    ''' Entrada and Salida are nullable and copied into the DTO unchanged, so a correction can send
    ''' either time as Nothing. The workday is addressed through the path, and the response is
    ''' ignored.
    ''' </summary>
    Public Sub RhCorregirJornada(jornadaId As Integer, entrada As DateTime?, salida As DateTime?, estado As String, motivo As String)
        PostearJson(Of CorregirJornadaRequestDTO, Object)($"/api/rh/jornadas/{jornadaId}/corregir", New CorregirJornadaRequestDTO With {.Entrada = entrada, .Salida = salida, .Estado = estado, .Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Deserializes straight into a List(Of ConceptoUnicoDisponibleDTO) rather than going through
    ''' DataTableJson.
    ''' </summary>
    Public Function NominaConceptosUnicos(empleadoId As Integer, periodoId As Integer, inicio As Date, fin As Date) As List(Of ConceptoUnicoDisponibleDTO)
        ' Dates are formatted with the invariant culture, like the explicit invariant formatting
        ' in RhJornadas.
        Return ObtenerJson(Of List(Of ConceptoUnicoDisponibleDTO))($"/api/nomina/prenomina/conceptos-unicos?empleadoId={empleadoId}&periodoId={periodoId}&inicio={inicio.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)}&fin={fin.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)}")
    End Function

    ''' <summary>
    ''' Posts the caller-built DTO as it is; no field is checked or changed before it is sent.
    ''' </summary>
    Public Sub NominaAgregarConceptoUnico(dto As ConceptoUnicoRequestDTO)
        PostearJson(Of ConceptoUnicoRequestDTO, Object)("/api/nomina/prenomina/concepto-unico", dto)
    End Sub

    ''' <summary>
    ''' The date goes inside the JustificacionRequestDTO body as a Date value rather than being
    ''' formatted into the URL.
    ''' </summary>
    Public Sub NominaGuardarJustificacion(empleadoId As Integer, fecha As Date, tipo As String, observaciones As String)
        PostearJson(Of JustificacionRequestDTO, Object)("/api/nomina/prenomina/justificacion", New JustificacionRequestDTO With {.EmpleadoId = empleadoId, .Fecha = fecha, .Tipo = tipo, .Observaciones = observaciones})
    End Sub

    ''' <summary>
    ''' Unlike NominaGuardarJustificacion, the key travels in the query string and the body is
    ''' Nothing. The date uses the yyyy-MM-dd interpolation format, which formats with the current
    ''' culture rather than the invariant culture that RhJornadas passes explicitly.
    ''' </summary>
    Public Sub NominaQuitarJustificacion(empleadoId As Integer, fecha As Date)
        PostearJson(Of Object, Object)($"/api/nomina/prenomina/justificacion/eliminar?empleadoId={empleadoId}&fecha={fecha:yyyy-MM-dd}", Nothing)
    End Sub

    ''' <summary>
    ''' Shares DiferirRequestDTO with NominaDiferirAdelantos: this method fills PeriodoId and leaves
    ''' SucursalId at its default, while the adelantos call does the reverse.
    ''' </summary>
    Public Sub NominaDiferirPrestamo(empleadoId As Integer, periodoId As Integer, inicio As Date, fin As Date, motivo As String)
        PostearJson(Of DiferirRequestDTO, Object)("/api/nomina/prenomina/diferir-prestamo", New DiferirRequestDTO With {.EmpleadoId = empleadoId, .PeriodoId = periodoId, .FechaInicio = inicio, .FechaFin = fin, .Motivo = motivo})
    End Sub

    Public Sub NominaDiferirAdelantos(empleadoId As Integer, sucursalId As Integer, inicio As Date, fin As Date, motivo As String)
        PostearJson(Of DiferirRequestDTO, Object)("/api/nomina/prenomina/diferir-adelantos", New DiferirRequestDTO With {.EmpleadoId = empleadoId, .SucursalId = sucursalId, .FechaInicio = inicio, .FechaFin = fin, .Motivo = motivo})
    End Sub

    ''' <summary>
    ''' The optional filters default to 0 and ACTIVO and are always written into the query, so a
    ''' call with no arguments sends empleadoId=0&amp;sucursalId=0&amp;estado=ACTIVO. A Nothing
    ''' estado becomes an empty value instead of failing in Uri.EscapeDataString.
    ''' </summary>
    Public Function NominaPrestamos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/prestamos?empleadoId={empleadoId}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    Public Function NominaMovimientosPrestamo(prestamoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/prestamos/{prestamoId}/movimientos"))
    End Function

    ''' <summary>
    ''' Returns the Id the server reports for the newly created loan.
    ''' </summary>
    Public Function NominaCrearPrestamo(dto As PrestamoEmpleadoDTO) As Integer
        Return PostearJson(Of PrestamoEmpleadoDTO, IdResponseDTO)("/api/nomina/prestamos", dto).Id
    End Function

    ''' <summary>
    ''' The loan id travels in the path, while the date, amount, reference and notes go in an
    ''' AbonoPrestamoRequestDTO.
    ''' </summary>
    Public Sub NominaAbonarPrestamo(id As Integer, fecha As Date, importe As Decimal, referencia As String, observaciones As String)
        PostearJson(Of AbonoPrestamoRequestDTO, Object)($"/api/nomina/prestamos/{id}/abonar", New AbonoPrestamoRequestDTO With {.Fecha = fecha, .Importe = importe, .Referencia = referencia, .Observaciones = observaciones})
    End Sub

    ''' <summary>
    ''' Reuses PrestamoEmpleadoDTO as the body but fills only MontoDescuento, PeriodoId and
    ''' Periodicidad; every other property keeps its default value. A Nothing periodoId is passed
    ''' through as a null PeriodoId.
    ''' </summary>
    Public Sub NominaCambiarDescuentoPrestamo(id As Integer, montoDescuento As Decimal, periodoId As Integer?, periodicidad As String)
        PostearJson(Of PrestamoEmpleadoDTO, Object)($"/api/nomina/prestamos/{id}/descuento", New PrestamoEmpleadoDTO With {.MontoDescuento = montoDescuento, .PeriodoId = periodoId, .Periodicidad = periodicidad})
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the adelanto, vacación and permiso cancellations: the id goes in
    ''' the path and the reason in a MotivoRequestDTO body.
    ''' </summary>
    Public Sub NominaCancelarPrestamo(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/prestamos/{id}/cancelar", New MotivoRequestDTO With {.Motivo = motivo})
    End Sub

    ''' <summary>
    ''' The range dates use interpolation formatting, so they follow the current culture.
    ''' </summary>
    Public Function NominaPrestamosDiferidos(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/prestamos-diferidos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    Public Sub NominaQuitarPrestamoDiferido(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/prestamos-diferidos/{id}/eliminar", Nothing)
    End Sub

    ''' <summary>
    ''' All adjustments travel in one ReestructurarPrestamoRequestDTO. The three decimals are sent
    ''' as given, so passing 0 for abonoExtra or sobreprestamo sends an explicit zero rather than
    ''' leaving the field out.
    ''' </summary>
    Public Sub NominaReestructurarPrestamo(id As Integer, periodoId As Integer?, periodicidad As String, nuevoDescuento As Decimal, abonoExtra As Decimal, sobreprestamo As Decimal, motivo As String)
        PostearJson(Of ReestructurarPrestamoRequestDTO, Object)(
            $"/api/nomina/prestamos/{id}/reestructurar",
            New ReestructurarPrestamoRequestDTO With {
                .PeriodoId = periodoId,
                .Periodicidad = periodicidad,
                .NuevoDescuento = nuevoDescuento,
                .AbonoExtra = abonoExtra,
                .Sobreprestamo = sobreprestamo,
                .Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Takes no filters; the path alone selects which loans are listed.
    ''' </summary>
    Public Function NominaPrestamosPorAjustar() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/prestamos/por-ajustar"))
    End Function

    ''' <summary>
    ''' Posts with no body, so the id in the path is the only input; NominaPrestamoAAdelanto and
    ''' NominaAdelantoRegresarPorAsignar below work the same way and also discard the response.
    ''' </summary>
    Public Sub NominaPrestamoAjustado(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/prestamos/{id}/ajustado", Nothing)
    End Sub

    Public Sub NominaPrestamoAAdelanto(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/prestamos/{id}/a-adelanto", Nothing)
    End Sub

    Public Sub NominaAdelantoRegresarPorAsignar(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/adelantos/{id}/regresar-por-asignar", Nothing)
    End Sub

    ''' <summary>
    ''' Deserializes directly into ElegibilidadPrestamoDTO, with the employee id as the only query
    ''' value.
    ''' </summary>
    Public Function NominaElegibilidad(empleadoId As Integer) As ElegibilidadPrestamoDTO
        Return ObtenerJson(Of ElegibilidadPrestamoDTO)($"/api/nomina/elegibilidad?empleadoId={empleadoId}")
    End Function

    ''' <summary>
    ''' The integer is read from IdResponseDTO.Id even though no record id is involved;
    ''' NominaGuardarDiasElegibilidad writes the value back through the same field.
    ''' </summary>
    Public Function NominaDiasElegibilidad() As Integer
        Return ObtenerJson(Of IdResponseDTO)("/api/nomina/elegibilidad/dias").Id
    End Function

    ''' <summary>
    ''' Wraps dias in IdResponseDTO.Id, the same field that NominaDiasElegibilidad reads.
    ''' </summary>
    Public Sub NominaGuardarDiasElegibilidad(dias As Integer)
        PostearJson(Of IdResponseDTO, Object)("/api/nomina/elegibilidad/dias", New IdResponseDTO With {.Id = dias})
    End Sub

    ''' <summary>
    ''' Entity name, employee and reason are all sent in the body; nothing goes in the path or
    ''' query.
    ''' </summary>
    Public Sub NominaRegistrarExcepcionElegibilidad(empleadoId As Integer, entidad As String, motivo As String)
        PostearJson(Of ExcepcionElegibilidadRequestDTO, Object)("/api/nomina/elegibilidad/excepcion", New ExcepcionElegibilidadRequestDTO With {.EmpleadoId = empleadoId, .Entidad = entidad, .Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Uses the same defaults (0, 0, ACTIVO) and the same null-safe escaping of estado as
    ''' NominaPrestamos.
    ''' </summary>
    Public Function NominaAdelantos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/adelantos?empleadoId={empleadoId}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    Public Function NominaMovimientosAdelanto(adelantoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/adelantos/{adelantoId}/movimientos"))
    End Function

    ''' <summary>
    ''' Returns the Id from the response for the created advance.
    ''' </summary>
    Public Function NominaCrearAdelanto(dto As AdelantoEmpleadoDTO) As Integer
        Return PostearJson(Of AdelantoEmpleadoDTO, IdResponseDTO)("/api/nomina/adelantos", dto).Id
    End Function

    Public Sub NominaCancelarAdelanto(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/adelantos/{id}/cancelar", New MotivoRequestDTO With {.Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Posts with no body; unlike cancelling or reopening, no motivo is sent.
    ''' </summary>
    Public Sub NominaRevertirProrrogaAdelanto(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/adelantos/{id}/revertir-prorroga", Nothing)
    End Sub

    Public Sub NominaReabrirAdelanto(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/adelantos/{id}/reabrir", New MotivoRequestDTO With {.Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Uses the same defaults and the same null-safe escaping of estado as NominaPrestamos.
    ''' </summary>
    Public Function NominaVacaciones(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/vacaciones?empleadoId={empleadoId}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    Public Function NominaCrearVacacion(dto As VacacionEmpleadoDTO) As Integer
        Return PostearJson(Of VacacionEmpleadoDTO, IdResponseDTO)("/api/nomina/vacaciones", dto).Id
    End Function

    ''' <summary>
    ''' The Boolean is interpolated with its default ToString, so the query reads comoTomada=True or
    ''' comoTomada=False with capitals, unlike the lower-case true/false that NominaRecibo and the
    ''' empleados-general reports send.
    ''' </summary>
    Public Sub NominaMarcarVacacion(id As Integer, comoTomada As Boolean)
        PostearJson(Of Object, Object)($"/api/nomina/vacaciones/{id}/marcar?comoTomada={comoTomada}", Nothing)
    End Sub

    Public Sub NominaCancelarVacacion(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/vacaciones/{id}/cancelar", New MotivoRequestDTO With {.Motivo = motivo})
    End Sub

    Public Function NominaPermisos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/permisos?empleadoId={empleadoId}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' Returns typed DTOs rather than a DataTable.
    ''' </summary>
    Public Function NominaTiposPermiso() As List(Of TipoPermisoDTO)
        Return ObtenerJson(Of List(Of TipoPermisoDTO))("/api/nomina/permisos/tipos")
    End Function

    Public Function NominaCrearPermiso(dto As PermisoEmpleadoDTO) As Integer
        Return PostearJson(Of PermisoEmpleadoDTO, IdResponseDTO)("/api/nomina/permisos", dto).Id
    End Function

    Public Sub NominaCancelarPermiso(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/permisos/{id}/cancelar", New MotivoRequestDTO With {.Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Returns typed day rows. soloIncidencias is interpolated as in NominaMarcarVacacion, so it is
    ''' sent as True or False, and both dates use current-culture interpolation formatting.
    ''' </summary>
    Public Function NominaReporteAsistencia(desde As Date, hasta As Date, Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0, Optional soloIncidencias As Boolean = False) As List(Of DiaAsistenciaDTO)
        Return ObtenerJson(Of List(Of DiaAsistenciaDTO))($"/api/nomina/reportes/asistencia?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&empleadoId={empleadoId}&sucursalId={sucursalId}&soloIncidencias={soloIncidencias}")
    End Function

    Public Function NominaReporteAsistenciaSucursal(fecha As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/asistencia-sucursal?fecha={fecha:yyyy-MM-dd}"))
    End Function

    Public Function NominaReporteAsistenciaEmpleado(empleadoId As Integer, desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/asistencia-empleado?empleadoId={empleadoId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    ''' <summary>
    ''' estado is escaped without the If(estado, "") guard that NominaPrestamos uses, so passing
    ''' Nothing makes Uri.EscapeDataString throw ArgumentNullException before any request is sent.
    ''' The same holds for estado, tipo, resultado, ver, alcance and catalogo in the methods below.
    ''' </summary>
    Public Function NominaReporteAsistenciaSucursalEmpleados(sucursalId As Integer, fecha As Date, Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/asistencia-sucursal-empleados?sucursalId={sucursalId}&fecha={fecha:yyyy-MM-dd}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    Public Function NominaReporteAperturas(desde As Date, hasta As Date, Optional sucursalId As Integer = 0, Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/aperturas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    ''' <summary>
    ''' relojId defaults to 0 and is always sent in the query.
    ''' </summary>
    Public Function NominaReporteChecadasPorChecador(desde As Date, hasta As Date, Optional relojId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/checadas-por-checador?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&relojId={relojId}"))
    End Function

    Public Function NominaEmpleadosQueChecan(sucursalId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/empleados-que-checan?sucursalId={sucursalId}"))
    End Function

    Public Function NominaReporteConceptosGanados(desde As Date, hasta As Date, Optional sucursalId As Integer = 0, Optional conceptoId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/conceptos-ganados?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&conceptoId={conceptoId}"))
    End Function

    Public Function NominaReporteBonosDeducciones(desde As Date, hasta As Date, Optional sucursalId As Integer = 0, Optional tipo As String = "TODOS", Optional resultado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/bonos-deducciones?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&tipo={Uri.EscapeDataString(tipo)}&resultado={Uri.EscapeDataString(resultado)}"))
    End Function

    Public Function NominaReporteAdelantos(desde As Date, hasta As Date, Optional sucursalId As Integer = 0, Optional empleadoId As Integer = 0, Optional ver As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/adelantos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&empleadoId={empleadoId}&ver={Uri.EscapeDataString(ver)}"))
    End Function

    Public Function NominaReportePrestamos(desde As Date, hasta As Date, Optional sucursalId As Integer = 0, Optional empleadoId As Integer = 0, Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/prestamos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&empleadoId={empleadoId}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    Public Function NominaReportePrestamosDetallado(desde As Date, hasta As Date, Optional sucursalId As Integer = 0, Optional empleadoId As Integer = 0, Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/prestamos-detallado?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&empleadoId={empleadoId}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    ''' <summary>
    ''' desde and hasta are appended only when they have values. With desde set and hasta Nothing,
    ''' the URL ends with &amp;empleadoId=0&amp;desde=… and has no hasta key at all.
    ''' </summary>
    Public Function NominaPrestamosPorEmpleado(alcance As String, desde As Date?, hasta As Date?, Optional sucursalId As Integer = 0, Optional empleadoId As Integer = 0) As DataTable
        Dim url = $"/api/nomina/reportes/prestamos-por-empleado?alcance={Uri.EscapeDataString(alcance)}&sucursalId={sucursalId}&empleadoId={empleadoId}"
        If desde.HasValue Then url &= $"&desde={desde.Value:yyyy-MM-dd}"
        If hasta.HasValue Then url &= $"&hasta={hasta.Value:yyyy-MM-dd}"
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(url))
    End Function

    Public Function NominaReporteEstadoCuentaPrestamo(prestamoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/prestamos/{prestamoId}/estado-cuenta"))
    End Function

    ''' <summary>
    ''' The Booleans are lower-cased with ToLowerInvariant, so a True incluirBajas is sent as
    ''' incluirBajas=true. texto defaults to an empty string, and a Nothing texto is also sent as an
    ''' empty value.
    ''' </summary>
    Public Function NominaReporteEmpleadosGeneral(Optional texto As String = "", Optional sucursalId As Integer = 0, Optional incluirBajas As Boolean = False, Optional porConcepto As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/reportes/empleados-general?texto={Uri.EscapeDataString(If(texto, ""))}&sucursalId={sucursalId}&incluirBajas={incluirBajas.ToString.ToLowerInvariant}&porConcepto={porConcepto.ToString.ToLowerInvariant}"))
    End Function

    ''' <summary>
    ''' Reads Total from a ConteoResponseDTO and falls back to 0 when the helper returns Nothing.
    ''' </summary>
    Public Function NominaReporteEmpleadosGeneralTotal(Optional sucursalId As Integer = 0, Optional incluirBajas As Boolean = False) As Integer
        Dim r = ObtenerJson(Of ConteoResponseDTO)(
            $"/api/nomina/reportes/empleados-general/total?sucursalId={sucursalId}&incluirBajas={incluirBajas.ToString.ToLowerInvariant}")
        Return If(r IsNot Nothing, r.Total, 0)
    End Function

    ''' <summary>
    ''' Uses the same texto handling and lower-case incluirBajas as NominaReporteEmpleadosGeneral,
    ''' but has no porConcepto flag.
    ''' </summary>
    Public Function NominaReporteEmpleadosConceptos(Optional texto As String = "", Optional sucursalId As Integer = 0, Optional incluirBajas As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/reportes/empleados-general/conceptos?texto={Uri.EscapeDataString(If(texto, ""))}&sucursalId={sucursalId}&incluirBajas={incluirBajas.ToString.ToLowerInvariant}"))
    End Function

    Public Function NominaReporteNominaPorSucursal(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/nomina-sucursal?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    Public Function NominaReporteSaldosEmpleados(Optional sucursalId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/saldos-empleados?sucursalId={sucursalId}"))
    End Function

    Public Function NominaReportePlantilla(Optional sucursalId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/reportes/plantilla?sucursalId={sucursalId}"))
    End Function

    ''' <summary>
    ''' The prenómina id goes in the path; the result is rebuilt as a DataTable.
    ''' </summary>
    Public Function NominaEmpleadosDePrenomina(prenominaId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/prenomina/{prenominaId}/empleados"))
    End Function

    ''' <summary>
    ''' Bypasses the JSON helpers because the response is binary. CargarUrlServidor runs first so
    ''' that _urlServidor holds the base address before the absolute URL is built. The call then
    ''' blocks on GetAsync, and any non-success status returns Nothing instead of throwing, so
    ''' callers must check for Nothing before using the bytes.
    ''' </summary>
    Public Function NominaReciboPdf(prenominaId As Integer, empleadoId As Integer) As Byte()
        CargarUrlServidor()
        Dim url As String = _urlServidor & $"/api/nomina/prenomina/{prenominaId}/recibo/{empleadoId}/pdf"
        Dim r = _http.GetAsync(url).GetAwaiter().GetResult()
        If Not r.IsSuccessStatusCode Then Return Nothing
        Return r.Content.ReadAsByteArrayAsync.GetAwaiter.GetResult
    End Function

    ''' <summary>
    ''' The checadas flag is written as a literal lower-case true or false, and the call goes
    ''' through ObtenerJsonOPcional rather than ObtenerJson.
    ''' </summary>
    Public Function NominaRecibo(prenominaId As Integer, empleadoId As Integer, Optional incluirChecadas As Boolean = False) As ReciboNominaDTO
        Return ObtenerJsonOPcional(Of ReciboNominaDTO)($"/api/nomina/prenomina/{prenominaId}/recibo/{empleadoId}?checadas={If(incluirChecadas, "true", "false")}")
    End Function

    ''' <summary>
    ''' Employee ids are joined with commas, so the ids 4, 9 and 15 become empleados=4,9,15, and a
    ''' Nothing sequence sends an empty empleados value rather than failing. All three flags are
    ''' written in lower case, conEncabezado defaults to true, and failures return Nothing as in
    ''' NominaReciboPdf.
    ''' </summary>
    Public Function NominaRecibosPdf(prenominaId As Integer, empleadoIds As IEnumerable(Of Integer), incluirChecadas As Boolean, mostrarQuienAutorizo As Boolean, Optional conEncabezado As Boolean = True) As Byte()
        CargarUrlServidor()
        Dim ids = If(empleadoIds Is Nothing, "", String.Join(Of Integer)(",", empleadoIds))
        Dim url As String = _urlServidor & $"/api/nomina/prenomina/{prenominaId}/recibos/pdf?empleados={ids}&checadas={If(incluirChecadas, "true", "false")}&quien={If(mostrarQuienAutorizo, "true", "false")}&encabezado={If(conEncabezado, "true", "false")}"
        Dim r = _http.GetAsync(url).GetAwaiter().GetResult()
        If Not r.IsSuccessStatusCode Then Return Nothing
        Return r.Content.ReadAsByteArrayAsync.GetAwaiter.GetResult
    End Function

    ''' <summary>
    ''' Uses the same direct-download pattern as NominaReciboPdf, with the period, branch and date
    ''' range in the query.
    ''' </summary>
    Public Function NominaResumenPrenominaPdf(periodoId As Integer, sucursalId As Integer, desde As Date, hasta As Date) As Byte()
        CargarUrlServidor()
        Dim url As String = _urlServidor & $"/api/nomina/prenomina/resumen/pdf?periodoId={periodoId}&sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        Dim r = _http.GetAsync(url).GetAwaiter().GetResult()
        If Not r.IsSuccessStatusCode Then Return Nothing
        Return r.Content.ReadAsByteArrayAsync.GetAwaiter.GetResult
    End Function

    Public Function NominaFiscalEmisores() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/emisores"))
    End Function

    ''' <summary>
    ''' Posts the caller's EmisorNominaDTO unchanged and returns the Id from the response.
    ''' </summary>
    Public Function NominaFiscalGuardarEmisor(dto As EmisorNominaDTO) As Integer
        Return PostearJson(Of EmisorNominaDTO, IdResponseDTO)("/api/nomina/fiscal/emisores", dto).Id
    End Function

    Public Function NominaFiscalEmisorPorSucursal() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/emisor-sucursal"))
    End Function

    ''' <summary>
    ''' configId is nullable and passed through as ConfigId, so passing Nothing sends a null
    ''' ConfigId for that branch.
    ''' </summary>
    Public Sub NominaFiscalAsignarEmisor(sucursalId As Integer, configId As Integer?)
        PostearJson(Of EmisorSucursalRequestDTO, Object)("/api/nomina/fiscal/emisor-sucursal", New EmisorSucursalRequestDTO With {.SucursalId = sucursalId, .ConfigId = configId})
    End Sub

    Public Function NominaFiscalEmpleados() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/empleados"))
    End Function

    ''' <summary>
    ''' Goes through ObtenerJsonOPcional, as NominaRecibo does, rather than ObtenerJson.
    ''' </summary>
    Public Function NominaFiscalEmpleado(id As Integer) As FiscalEmpleadoDTO
        Return ObtenerJsonOPcional(Of FiscalEmpleadoDTO)($"/api/nomina/fiscal/empleados/{id}")
    End Function

    Public Sub NominaFiscalGuardarEmpleado(dto As FiscalEmpleadoDTO)
        PostearJson(Of FiscalEmpleadoDTO, Object)("/api/nomina/fiscal/empleados", dto)
    End Sub

    Public Function NominaFiscalHistorialSbc(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/fiscal/sbc/{empleadoId}"))
    End Function

    ''' <summary>
    ''' Posts the SBC amount with its start date and returns the Id from the response.
    ''' </summary>
    Public Function NominaFiscalGuardarSbc(empleadoId As Integer, sbc As Decimal, vigenteDesde As Date) As Integer
        Return PostearJson(Of SbcRequestDTO, IdResponseDTO)("/api/nomina/fiscal/sbc", New SbcRequestDTO With {.EmpleadoId = empleadoId, .Sbc = sbc, .VigenteDesde = vigenteDesde}).Id
    End Function

    Public Function NominaFiscalMapeo() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/mapeo"))
    End Function

    Public Function NominaFiscalMapeoPendientes() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/mapeo/pendientes"))
    End Function

    Public Function NominaFiscalGuardarMapeo(dto As MapeoConceptoFiscalDTO) As Integer
        Return PostearJson(Of MapeoConceptoFiscalDTO, IdResponseDTO)("/api/nomina/fiscal/mapeo", dto).Id
    End Function

    ''' <summary>
    ''' catalogo is escaped with no null guard, so a Nothing argument throws before the request is
    ''' sent.
    ''' </summary>
    Public Function NominaFiscalCatalogo(catalogo As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/fiscal/catalogo?catalogo={Uri.EscapeDataString(catalogo)}"))
    End Function

    ''' <summary>
    ''' Returns a list of VigenciaFiscalDTO, the type nested inside TablasFiscalesPos.
    ''' </summary>
    Public Function NominaFiscalTablas() As List(Of TablasFiscalesPos.VigenciaFiscalDTO)
        Return ObtenerJson(Of List(Of TablasFiscalesPos.VigenciaFiscalDTO))("/api/nomina/fiscal/tablas")
    End Function

    ''' <summary>
    ''' Posts a new empty Object as the body, where the bodyless posts elsewhere pass Nothing, and
    ''' returns the ResultadoActualizacionTablas from the response.
    ''' </summary>
    Public Function NominaFiscalActualizarTablas() As TablasFiscalesPos.ResultadoActualizacionTablas
        Return PostearJson(Of Object, TablasFiscalesPos.ResultadoActualizacionTablas)("/api/nomina/fiscal/tablas/actualizar", New Object)
    End Function

    ''' <summary>
    ''' Reads the response as ErrorResponseDTO and returns only its Mensaje, so the caller gets a
    ''' message string rather than an id. contenidoJson is stored in the DTO as plain text and is
    ''' not parsed here.
    ''' </summary>
    Public Function NominaFiscalAgregarVigencia(tabla As String, vigenteDesde As Date, contenidoJson As String) As String
        Return PostearJson(Of VigenciaManualDTO, ErrorResponseDTO)("/api/nomina/fiscal/tablas",
                                                                   New VigenciaManualDTO With {.Tabla = tabla, .VigenteDesde = vigenteDesde, .ContenidoJson = contenidoJson}).Mensaje
    End Function

    ''' <summary>
    ''' fechaPago uses current-culture interpolation formatting; the result is a plain list of
    ''' strings.
    ''' </summary>
    Public Function NominaFiscalTablasFaltantes(fechaPago As Date) As List(Of String)
        Return ObtenerJson(Of List(Of String))($"/api/nomina/fiscal/tablas/faltantes?fechaPago={fechaPago:yyyy-MM-dd}")
    End Function

    Public Function NominaFiscalVigenciaTablas() As List(Of String)
        Return ObtenerJson(Of List(Of String))("/api/nomina/fiscal/vigencia-tablas")
    End Function

    ''' <summary>
    ''' Goes through ObtenerJson rather than PostearJson, unlike NominaFiscalTimbrar, with both ids
    ''' in the query.
    ''' </summary>
    Public Function NominaFiscalCalcular(prenominaId As Integer, empleadoId As Integer) As CalculoFiscalNominaDTO
        Return ObtenerJson(Of CalculoFiscalNominaDTO)($"/api/nomina/fiscal/calcular?prenominaId={prenominaId}&empleadoId={empleadoId}")
    End Function

    ''' <summary>
    ''' Posts a Nothing body with both ids in the query string and returns the
    ''' ResultadoTimbreNominaDTO from the response.
    ''' </summary>
    Public Function NominaFiscalTimbrar(prenominaId As Integer, empleadoId As Integer) As ResultadoTimbreNominaDTO
        Return PostearJson(Of Object, ResultadoTimbreNominaDTO)($"/api/nomina/fiscal/timbrar?prenominaId={prenominaId}&empleadoId={empleadoId}", Nothing)
    End Function

End Module

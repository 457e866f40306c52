' Wraps the server's HR and payroll HTTP endpoints as blocking calls, one method per operation,
' covering shifts, worked days, pre-payroll adjustments, loans, advances, vacations, leaves,
' reports, payslips and fiscal payroll data. Reads go through ObtenerJson, and where the reply is
' tabular, DataTableJson.DeJson turns the DataTableJsonDTO into a DataTable for the caller. Writes
' go through PostearJson with either a request DTO or Nothing as the body, and creation calls
' return the key found in IdResponseDTO.Id. The PDF methods skip those helpers: they call
' CargarUrlServidor, then send a request through _http to _urlServidor directly and return raw
' bytes. Every query string is built by interpolation, so each method formats its dates, flags and
' free text inline.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json

Partial Public Module ClienteApi

    ''' <summary>
    ''' Sends the decision and comment in the JSON body, with the authorization id in the path. The
    ''' reply is typed as Object and discarded, so the caller gets nothing back.
    ''' </summary>
    Public Sub RhAutorizacionResolver(id As Integer, estado As String, comentario As String)
        PostearJson(Of ResolverAutorizacionRequestDTO, Object)($"/api/rh/autorizaciones/{id}/resolver",
            New ResolverAutorizacionRequestDTO With {.Estado = estado, .Comentario = comentario})
    End Sub


    ''' <summary>
    ''' The Boolean is lower-cased after ToString, so the query carries true or false rather than
    ''' True or False. The default sends soloActivos=true.
    ''' </summary>
    Public Function RhTurnos(Optional soloActivos As Boolean = True) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/turnos?soloActivos={soloActivos.ToString.ToLowerInvariant}"))
    End Function

    ''' <summary>
    ''' Sends the whole shift DTO and returns the Id the server puts in IdResponseDTO. That number
    ''' is the turnoId that RhDiasDeTurno and RhAsignarTurno take.
    ''' </summary>
    Public Function RhGuardarTurno(t As RhTurnoDTO) As Integer
        Return PostearJson(Of RhTurnoDTO, IdResponseDTO)("/api/rh/turnos", t).Id
    End Function

    ''' <summary>
    ''' The flag travels in the query string and the body is Nothing, the pattern this module uses
    ''' for action-only endpoints. The flag is lower-cased the same way as in RhTurnos.
    ''' </summary>
    Public Sub RhCambiarActivoTurno(id As Integer, activo As Boolean)
        PostearJson(Of Object, Object)($"/api/rh/turnos/{id}/activo?activo={activo.ToString.ToLowerInvariant}", Nothing)
    End Sub

    ''' <summary>
    ''' The shift id goes in the path. The rows come back as a DataTable.
    ''' </summary>
    Public Function RhDiasDeTurno(turnoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/turnos/{turnoId}/dias"))
    End Function

    ''' <summary>
    ''' Unlike RhGuardarTurno, no id comes back here, because the reply is read as Object and
    ''' dropped.
    ''' </summary>
    Public Sub RhGuardarDiaTurno(d As RhTurnoDiaDTO)
        PostearJson(Of RhTurnoDiaDTO, Object)("/api/rh/turnos/dia", d)
    End Sub

    ''' <summary>
    ''' sucursalId is sent as a plain integer in the query string.
    ''' </summary>
    Public Function RhEmpleadosConTurno(sucursalId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/turnos/empleados?sucursalId={sucursalId}"))
    End Function

    ''' <summary>
    ''' Lists the shift assignments of one employee. The asignacionId that RhQuitarAsignacionTurno
    ''' takes comes from these rows.
    ''' </summary>
    Public Function RhAsignacionesDeTurno(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/turnos/empleado/{empleadoId}/asignaciones"))
    End Function

    ''' <summary>
    ''' desde is serialized inside the request DTO by PostearJson rather than formatted here. Its
    ''' wire format therefore follows that serializer, not the yyyy-MM-dd pattern used in the query
    ''' strings of this module.
    ''' </summary>
    Public Function RhAsignarTurno(empleadoId As Integer, turnoId As Integer, desde As Date) As Integer
        Return PostearJson(Of AsignarTurnoRequestDTO, IdResponseDTO)("/api/rh/turnos/asignar",
            New AsignarTurnoRequestDTO With {.EmpleadoId = empleadoId, .TurnoId = turnoId, .Desde = desde}).Id
    End Function

    ''' <summary>
    ''' Removal is a POST with no body, so the assignment id in the path is the only input.
    ''' </summary>
    Public Sub RhQuitarAsignacionTurno(asignacionId As Integer)
        PostearJson(Of Object, Object)($"/api/rh/turnos/asignacion/{asignacionId}/quitar", Nothing)
    End Sub


    ''' <summary>
    ''' Returns whatever integer the endpoint places in IdResponseDTO.Id. This method does not
    ''' interpret it.
    ''' </summary>
    Public Function RhCalcularJornadas(sucursalId As Integer, desde As Date, hasta As Date) As Integer
        Return PostearJson(Of CalcularJornadasRequestDTO, IdResponseDTO)("/api/rh/jornadas/calcular",
            New CalcularJornadasRequestDTO With {.SucursalId = sucursalId, .Desde = desde, .Hasta = hasta}).Id
    End Function

    ''' <summary>
    ''' estado goes through If(estado, "") before escaping, because Uri.EscapeDataString throws
    ''' ArgumentNullException on Nothing. A Nothing estado therefore becomes an empty estado=
    ''' parameter, and a value with a space, such as "EN CURSO", becomes EN%20CURSO.
    ''' </summary>
    Public Function RhJornadas(sucursalId As Integer, empleadoId As Integer,
                               desde As Date, hasta As Date, estado As String) As DataTable
        ' Both dates are formatted with the invariant culture, so the digits and calendar do not
        ' depend on the machine's culture. The time of day is dropped, so only the calendar day
        ' reaches the server.
        Dim d1 = desde.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim h1 = hasta.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/jornadas?sucursalId={sucursalId}&empleadoId={empleadoId}" &
            $"&desde={d1}&hasta={h1}&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' Uses the same invariant yyyy-MM-dd formatting as RhJornadas, but filters by branch and range
    ''' only, with no employee or estado filter.
    ''' </summary>
    Public Function RhResumenJornadas(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        Dim d1 = desde.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Dim h1 = hasta.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/rh/jornadas/resumen?sucursalId={sucursalId}&desde={d1}&hasta={h1}"))
    End Function

    ''' <summary>
    ''' entrada and salida are nullable, so a correction can carry just one of the two times. Both
    ''' times travel in the JSON body together with estado and motivo.
    ''' </summary>
    Public Sub RhCorregirJornada(jornadaId As Integer, entrada As Date?, salida As Date?,
                                 estado As String, motivo As String)
        PostearJson(Of CorregirJornadaRequestDTO, Object)($"/api/rh/jornadas/{jornadaId}/corregir",
            New CorregirJornadaRequestDTO With {.Entrada = entrada, .Salida = salida,
                                                .Estado = estado, .Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Returns the deserialized list directly, with no DataTable conversion. The
    ''' {inicio:yyyy-MM-dd} specifier in an interpolated string formats through the current culture,
    ''' unlike the explicit InvariantCulture calls in RhJornadas.
    ''' </summary>
    Public Function NominaConceptosUnicos(empleadoId As Integer, periodoId As Integer,
                                      inicio As Date, fin As Date) As List(Of ConceptoUnicoDisponibleDTO)
        Return ObtenerJson(Of List(Of ConceptoUnicoDisponibleDTO))(
            $"/api/nomina/prenomina/conceptos-unicos?empleadoId={empleadoId}&periodoId={periodoId}" &
          $"&inicio={inicio:yyyy-MM-dd}&fin={fin:yyyy-MM-dd}")
    End Function

    ''' <summary>
    ''' The caller builds the whole request DTO. The reply is discarded.
    ''' </summary>
    Public Sub NominaAgregarConceptoUnico(dto As ConceptoUnicoRequestDTO)
        PostearJson(Of ConceptoUnicoRequestDTO, Object)("/api/nomina/prenomina/concepto-unico", dto)
    End Sub

    ''' <summary>
    ''' The date travels inside the JSON body here, whereas NominaQuitarJustificacion sends it in
    ''' the query string.
    ''' </summary>
    Public Sub NominaGuardarJustificacion(empleadoId As Integer, fecha As Date,
                                      tipo As String, observaciones As String)
        PostearJson(Of JustificacionRequestDTO, Object)("/api/nomina/prenomina/justificacion",
            New JustificacionRequestDTO With {.EmpleadoId = empleadoId, .Fecha = fecha,
                                          .Tipo = tipo, .Observaciones = observaciones})
    End Sub

    ''' <summary>
    ''' Removal is a POST with no body. The key is the pair of empleadoId and the date, and only the
    ''' calendar day of fecha is sent.
    ''' </summary>
    Public Sub NominaQuitarJustificacion(empleadoId As Integer, fecha As Date)
        PostearJson(Of Object, Object)(
            $"/api/nomina/prenomina/justificacion/eliminar?empleadoId={empleadoId}&fecha={fecha:yyyy-MM-dd}",
            Nothing)
    End Sub

    ''' <summary>
    ''' Shares DiferirRequestDTO with NominaDiferirAdelantos. This call fills PeriodoId and leaves
    ''' SucursalId at its default, while the advances call does the opposite.
    ''' </summary>
    Public Sub NominaDiferirPrestamo(empleadoId As Integer, periodoId As Integer,
                                 inicio As Date, fin As Date, motivo As String)
        PostearJson(Of DiferirRequestDTO, Object)("/api/nomina/prenomina/diferir-prestamo",
            New DiferirRequestDTO With {.EmpleadoId = empleadoId, .PeriodoId = periodoId,
                                    .FechaInicio = inicio, .FechaFin = fin, .Motivo = motivo})
    End Sub

    ''' <summary>
    ''' Fills SucursalId instead of PeriodoId on the shared DiferirRequestDTO, and the target path
    ''' is diferir-adelantos.
    ''' </summary>
    Public Sub NominaDiferirAdelantos(empleadoId As Integer, sucursalId As Integer,
                                  inicio As Date, fin As Date, motivo As String)
        PostearJson(Of DiferirRequestDTO, Object)("/api/nomina/prenomina/diferir-adelantos",
            New DiferirRequestDTO With {.EmpleadoId = empleadoId, .SucursalId = sucursalId,
                                    .FechaInicio = inicio, .FechaFin = fin, .Motivo = motivo})
    End Sub


    ''' <summary>
    ''' With the defaults, the query sends empleadoId=0, sucursalId=0 and estado=ACTIVO literally. A
    ''' Nothing estado is turned into an empty parameter instead of throwing.
    ''' </summary>
    Public Function NominaPrestamos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0,
                                Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/prestamos?empleadoId={empleadoId}&sucursalId={sucursalId}" &
            $"&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' The loan id goes in the path. The movement rows come back as a DataTable.
    ''' </summary>
    Public Function NominaMovimientosPrestamo(prestamoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/prestamos/{prestamoId}/movimientos"))
    End Function

    ''' <summary>
    ''' Returns the new loan's key from IdResponseDTO.Id. That key is the id that the abonar,
    ''' descuento, cancelar and reestructurar calls below take.
    ''' </summary>
    Public Function NominaCrearPrestamo(dto As PrestamoEmpleadoDTO) As Integer
        Return PostearJson(Of PrestamoEmpleadoDTO, IdResponseDTO)("/api/nomina/prestamos", dto).Id
    End Function

    ''' <summary>
    ''' The amount stays a Decimal inside the JSON body, so it is neither rounded nor formatted
    ''' here.
    ''' </summary>
    Public Sub NominaAbonarPrestamo(id As Integer, fecha As Date, importe As Decimal,
                                referencia As String, observaciones As String)
        PostearJson(Of AbonoPrestamoRequestDTO, Object)($"/api/nomina/prestamos/{id}/abonar",
            New AbonoPrestamoRequestDTO With {.Fecha = fecha, .Importe = importe,
                                              .Referencia = referencia, .Observaciones = observaciones})
    End Sub

    ''' <summary>
    ''' Reuses PrestamoEmpleadoDTO as the body but sets only MontoDescuento, PeriodoId and
    ''' Periodicidad, so every other property is serialized with its default value. periodoId is
    ''' nullable, so the caller can send no period.
    ''' </summary>
    Public Sub NominaCambiarDescuentoPrestamo(id As Integer, montoDescuento As Decimal,
                                          periodoId As Integer?, periodicidad As String)
        PostearJson(Of PrestamoEmpleadoDTO, Object)($"/api/nomina/prestamos/{id}/descuento",
            New PrestamoEmpleadoDTO With {.MontoDescuento = montoDescuento, .PeriodoId = periodoId,
                                          .Periodicidad = periodicidad})
    End Sub

    ''' <summary>
    ''' The reason goes in a MotivoRequestDTO body. The cancelar, reabrir and other cancel calls in
    ''' this module share that same DTO.
    ''' </summary>
    Public Sub NominaCancelarPrestamo(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/prestamos/{id}/cancelar",
            New MotivoRequestDTO With {.Motivo = motivo})
    End Sub


    ''' <summary>
    ''' Only the date range is sent, with no employee or branch filter.
    ''' </summary>
    Public Function NominaPrestamosDiferidos(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/prestamos-diferidos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    ''' <summary>
    ''' A POST with no body, using the deferral id in the path.
    ''' </summary>
    Public Sub NominaQuitarPrestamoDiferido(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/prestamos-diferidos/{id}/eliminar", Nothing)
    End Sub


    ''' <summary>
    ''' All three amounts are Decimal and travel in the body. A zero value is sent as zero, not left
    ''' out, and periodoId may be Nothing as in NominaCambiarDescuentoPrestamo.
    ''' </summary>
    Public Sub NominaReestructurarPrestamo(id As Integer, periodoId As Integer?, periodicidad As String,
                                       nuevoDescuento As Decimal, abonoExtra As Decimal,
                                       sobreprestamo As Decimal, motivo As String)
        PostearJson(Of ReestructurarPrestamoRequestDTO, Object)($"/api/nomina/prestamos/{id}/reestructurar",
            New ReestructurarPrestamoRequestDTO With {
            .PeriodoId = periodoId, .Periodicidad = periodicidad, .NuevoDescuento = nuevoDescuento,
            .AbonoExtra = abonoExtra, .Sobreprestamo = sobreprestamo, .Motivo = motivo})
    End Sub


    ''' <summary>
    ''' Takes no filters, and the whole list comes back as one DataTable.
    ''' </summary>
    Public Function NominaPrestamosPorAjustar() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/prestamos/por-ajustar"))
    End Function

    ''' <summary>
    ''' An action-only POST with no body, where the loan id in the path is the only input.
    ''' </summary>
    Public Sub NominaPrestamoAjustado(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/prestamos/{id}/ajustado", Nothing)
    End Sub

    ''' <summary>
    ''' Another action-only POST with no body, following the same pattern as NominaPrestamoAjustado
    ''' but with a different path.
    ''' </summary>
    Public Sub NominaPrestamoAAdelanto(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/prestamos/{id}/a-adelanto", Nothing)
    End Sub

    ''' <summary>
    ''' The DTO is returned exactly as deserialized, with no conversion or null check in this
    ''' method.
    ''' </summary>
    Public Function NominaElegibilidad(empleadoId As Integer) As ElegibilidadPrestamoDTO
        Return ObtenerJson(Of ElegibilidadPrestamoDTO)(
            $"/api/nomina/elegibilidad?empleadoId={empleadoId}")
    End Function

    ''' <summary>
    ''' The day count comes back in the Id field of IdResponseDTO, so this GET reads that DTO and
    ''' returns Id as the number of days.
    ''' </summary>
    Public Function NominaDiasElegibilidad() As Integer
        Return ObtenerJson(Of IdResponseDTO)("/api/nomina/elegibilidad/dias").Id
    End Function

    ''' <summary>
    ''' Reuses IdResponseDTO as the request body, with Id holding the day count, which mirrors how
    ''' NominaDiasElegibilidad reads the value.
    ''' </summary>
    Public Sub NominaGuardarDiasElegibilidad(dias As Integer)
        PostearJson(Of IdResponseDTO, Object)("/api/nomina/elegibilidad/dias",
            New IdResponseDTO With {.Id = dias})
    End Sub

    ''' <summary>
    ''' entidad and motivo travel in the JSON body, so they need no escaping here.
    ''' </summary>
    Public Sub NominaRegistrarExcepcionElegibilidad(empleadoId As Integer, entidad As String, motivo As String)
        PostearJson(Of ExcepcionElegibilidadRequestDTO, Object)("/api/nomina/elegibilidad/excepcion",
            New ExcepcionElegibilidadRequestDTO With {.EmpleadoId = empleadoId, .Entidad = entidad, .Motivo = motivo})
    End Sub


    ''' <summary>
    ''' Follows the same query rules as NominaPrestamos: zero ids and ACTIVO are sent literally, and
    ''' a Nothing estado is turned into an empty parameter.
    ''' </summary>
    Public Function NominaAdelantos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0,
                                Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/adelantos?empleadoId={empleadoId}&sucursalId={sucursalId}" &
            $"&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' The advance id goes in the path.
    ''' </summary>
    Public Function NominaMovimientosAdelanto(adelantoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/adelantos/{adelantoId}/movimientos"))
    End Function

    ''' <summary>
    ''' Returns the new advance's key from IdResponseDTO.Id.
    ''' </summary>
    Public Function NominaCrearAdelanto(dto As AdelantoEmpleadoDTO) As Integer
        Return PostearJson(Of AdelantoEmpleadoDTO, IdResponseDTO)("/api/nomina/adelantos", dto).Id
    End Function

    ''' <summary>
    ''' The reason travels in a MotivoRequestDTO body.
    ''' </summary>
    Public Sub NominaCancelarAdelanto(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/adelantos/{id}/cancelar",
            New MotivoRequestDTO With {.Motivo = motivo})
    End Sub


    ''' <summary>
    ''' An action-only POST with no body.
    ''' </summary>
    Public Sub NominaRevertirProrrogaAdelanto(id As Integer)
        PostearJson(Of Object, Object)($"/api/nomina/adelantos/{id}/revertir-prorroga", Nothing)
    End Sub

    ''' <summary>
    ''' Like NominaCancelarAdelanto, the reason travels in a MotivoRequestDTO body.
    ''' </summary>
    Public Sub NominaReabrirAdelanto(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/adelantos/{id}/reabrir",
            New MotivoRequestDTO With {.Motivo = motivo})
    End Sub


    ''' <summary>
    ''' Follows the same query construction and null handling as NominaPrestamos and
    ''' NominaAdelantos.
    ''' </summary>
    Public Function NominaVacaciones(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0,
                                 Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/vacaciones?empleadoId={empleadoId}&sucursalId={sucursalId}" &
            $"&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' Returns the new vacation's key from IdResponseDTO.Id.
    ''' </summary>
    Public Function NominaCrearVacacion(dto As VacacionEmpleadoDTO) As Integer
        Return PostearJson(Of VacacionEmpleadoDTO, IdResponseDTO)("/api/nomina/vacaciones", dto).Id
    End Function

    ''' <summary>
    ''' comoTomada is interpolated directly, so the query carries True or False with a capital
    ''' letter, unlike the lower-cased flags in RhTurnos.
    ''' </summary>
    Public Sub NominaMarcarVacacion(id As Integer, comoTomada As Boolean)
        PostearJson(Of Object, Object)($"/api/nomina/vacaciones/{id}/marcar?comoTomada={comoTomada}", Nothing)
    End Sub

    ''' <summary>
    ''' The reason travels in a MotivoRequestDTO body.
    ''' </summary>
    Public Sub NominaCancelarVacacion(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/vacaciones/{id}/cancelar",
            New MotivoRequestDTO With {.Motivo = motivo})
    End Sub


    ''' <summary>
    ''' Follows the same query construction and null handling for estado as the other list methods.
    ''' </summary>
    Public Function NominaPermisos(Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0,
                               Optional estado As String = "ACTIVO") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/permisos?empleadoId={empleadoId}&sucursalId={sucursalId}" &
            $"&estado={Uri.EscapeDataString(If(estado, ""))}"))
    End Function

    ''' <summary>
    ''' Returns a typed list rather than a DataTable.
    ''' </summary>
    Public Function NominaTiposPermiso() As List(Of TipoPermisoDTO)
        Return ObtenerJson(Of List(Of TipoPermisoDTO))("/api/nomina/permisos/tipos")
    End Function

    ''' <summary>
    ''' Returns the new leave's key from IdResponseDTO.Id.
    ''' </summary>
    Public Function NominaCrearPermiso(dto As PermisoEmpleadoDTO) As Integer
        Return PostearJson(Of PermisoEmpleadoDTO, IdResponseDTO)("/api/nomina/permisos", dto).Id
    End Function

    ''' <summary>
    ''' The reason travels in a MotivoRequestDTO body.
    ''' </summary>
    Public Sub NominaCancelarPermiso(id As Integer, motivo As String)
        PostearJson(Of MotivoRequestDTO, Object)($"/api/nomina/permisos/{id}/cancelar",
            New MotivoRequestDTO With {.Motivo = motivo})
    End Sub
    ''' <summary>
    ''' Returns a typed list rather than a DataTable. soloIncidencias is interpolated without
    ''' lower-casing, so it reaches the query as True or False.
    ''' </summary>
    Public Function NominaReporteAsistencia(desde As Date, hasta As Date,
                                        Optional empleadoId As Integer = 0, Optional sucursalId As Integer = 0,
                                        Optional soloIncidencias As Boolean = False) As List(Of DiaAsistenciaDTO)
        Return ObtenerJson(Of List(Of DiaAsistenciaDTO))(
        $"/api/nomina/reportes/asistencia?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
        $"&empleadoId={empleadoId}&sucursalId={sucursalId}&soloIncidencias={soloIncidencias}")
    End Function

    ''' <summary>
    ''' Only the calendar day of fecha is sent.
    ''' </summary>
    Public Function NominaReporteAsistenciaSucursal(fecha As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/asistencia-sucursal?fecha={fecha:yyyy-MM-dd}"))
    End Function

    ''' <summary>
    ''' The employee and date range all travel in the query string.
    ''' </summary>
    Public Function NominaReporteAsistenciaEmpleado(empleadoId As Integer,
                                               desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/asistencia-empleado?empleadoId={empleadoId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    Public Function NominaReporteAsistenciaSucursalEmpleados(sucursalId As Integer,
                                                         fecha As Date, Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/asistencia-sucursal-empleados?sucursalId={sucursalId}&fecha={fecha:yyyy-MM-dd}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    ''' <summary>
    ''' The same estado rule applies here: it must not be Nothing, or escaping throws before the
    ''' request.
    ''' </summary>
    Public Function NominaReporteAperturas(desde As Date, hasta As Date, Optional sucursalId As Integer = 0,
                                        Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/aperturas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    ''' <summary>
    ''' relojId defaults to 0 and is always included in the query.
    ''' </summary>
    Public Function NominaReporteChecadasPorChecador(desde As Date, hasta As Date,
                                                  Optional relojId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/checadas-por-checador?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&relojId={relojId}"))
    End Function

    ''' <summary>
    ''' sucursalId is sent as a plain integer.
    ''' </summary>
    Public Function NominaEmpleadosQueChecan(sucursalId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/empleados-que-checan?sucursalId={sucursalId}"))
    End Function

    ''' <summary>
    ''' Both optional ids default to 0 and are always sent.
    ''' </summary>
    Public Function NominaReporteConceptosGanados(desde As Date, hasta As Date,
                                               Optional sucursalId As Integer = 0,
                                               Optional conceptoId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/conceptos-ganados?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}&conceptoId={conceptoId}"))
    End Function
    Public Function NominaReporteBonosDeducciones(desde As Date, hasta As Date,
                                               Optional sucursalId As Integer = 0,
                                               Optional tipo As String = "TODOS",
                                               Optional resultado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/bonos-deducciones?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
        $"&sucursalId={sucursalId}&tipo={Uri.EscapeDataString(tipo)}&resultado={Uri.EscapeDataString(resultado)}"))
    End Function

    ''' <summary>
    ''' ver is escaped without a null guard and must not be Nothing.
    ''' </summary>
    Public Function NominaReporteAdelantos(desde As Date, hasta As Date,
                                       Optional sucursalId As Integer = 0,
                                       Optional empleadoId As Integer = 0,
                                       Optional ver As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/adelantos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
        $"&sucursalId={sucursalId}&empleadoId={empleadoId}&ver={Uri.EscapeDataString(ver)}"))
    End Function

    ''' <summary>
    ''' estado must not be Nothing, because it is passed straight to Uri.EscapeDataString.
    ''' </summary>
    Public Function NominaReportePrestamos(desde As Date, hasta As Date,
                                       Optional sucursalId As Integer = 0,
                                       Optional empleadoId As Integer = 0,
                                       Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/prestamos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
        $"&sucursalId={sucursalId}&empleadoId={empleadoId}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    ''' <summary>
    ''' Builds the same query as NominaReportePrestamos, but against the prestamos-detallado path.
    ''' </summary>
    Public Function NominaReportePrestamosDetallado(desde As Date, hasta As Date,
                                                Optional sucursalId As Integer = 0,
                                                Optional empleadoId As Integer = 0,
                                                Optional estado As String = "TODOS") As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/prestamos-detallado?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
        $"&sucursalId={sucursalId}&empleadoId={empleadoId}&estado={Uri.EscapeDataString(estado)}"))
    End Function

    ''' <summary>
    ''' The base query always carries alcance, sucursalId and empleadoId, and alcance must not be
    ''' Nothing because it is escaped unguarded. For example, with only hasta set, the URL ends with
    ''' &amp;empleadoId=0&amp;hasta= followed by the formatted date.
    ''' </summary>
    Public Function NominaPrestamosPorEmpleado(alcance As String,
                                          desde As Date?, hasta As Date?,
                                          Optional sucursalId As Integer = 0,
                                          Optional empleadoId As Integer = 0) As DataTable
        Dim url = $"/api/nomina/reportes/prestamos-por-empleado?alcance={Uri.EscapeDataString(alcance)}" &
              $"&sucursalId={sucursalId}&empleadoId={empleadoId}"
        ' Each date bound is optional on its own. An open side is expressed by leaving the
        ' parameter out rather than sending an empty value.
        If desde.HasValue Then
            url &= $"&desde={desde.Value:yyyy-MM-dd}"
        End If
        If hasta.HasValue Then
            url &= $"&hasta={hasta.Value:yyyy-MM-dd}"
        End If
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(url))
    End Function

    ''' <summary>
    ''' The loan id goes in the path.
    ''' </summary>
    Public Function NominaReporteEstadoCuentaPrestamo(prestamoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/prestamos/{prestamoId}/estado-cuenta"))
    End Function

    ''' <summary>
    ''' A Nothing texto is sent as empty, the same as the default, and a space in texto becomes %20.
    ''' Both Booleans are lower-cased.
    ''' </summary>
    Public Function NominaReporteEmpleadosGeneral(Optional texto As String = "",
                                               Optional sucursalId As Integer = 0,
                                               Optional incluirBajas As Boolean = False,
                                               Optional porConcepto As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
        $"/api/nomina/reportes/empleados-general?texto={Uri.EscapeDataString(If(texto, ""))}" &
        $"&sucursalId={sucursalId}&incluirBajas={incluirBajas.ToString.ToLowerInvariant}" &
        $"&porConcepto={porConcepto.ToString.ToLowerInvariant}"))
    End Function

    ''' <summary>
    ''' Sends the same sucursalId and incluirBajas filters as NominaReporteEmpleadosGeneral, but not
    ''' texto.
    ''' </summary>
    Public Function NominaReporteEmpleadosGeneralTotal(Optional sucursalId As Integer = 0,
                                                   Optional incluirBajas As Boolean = False) As Integer
        Dim r = ObtenerJson(Of ConteoResponseDTO)(
        $"/api/nomina/reportes/empleados-general/total?sucursalId={sucursalId}&incluirBajas={incluirBajas.ToString.ToLowerInvariant}")
        ' A reply that deserializes to Nothing yields 0, so callers get a count instead of a null
        ' reference.
        Return If(r Is Nothing, 0, r.Total)
    End Function

    ''' <summary>
    ''' Uses the same texto, sucursalId and incluirBajas handling as NominaReporteEmpleadosGeneral.
    ''' </summary>
    Public Function NominaReporteEmpleadosConceptos(Optional texto As String = "",
                                             Optional sucursalId As Integer = 0,
                                             Optional incluirBajas As Boolean = False) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/reportes/empleados-general/conceptos?texto={Uri.EscapeDataString(If(texto, ""))}" &
            $"&sucursalId={sucursalId}&incluirBajas={incluirBajas.ToString.ToLowerInvariant}"))
    End Function

    ''' <summary>
    ''' Only the calendar days of the range are sent.
    ''' </summary>
    Public Function NominaReporteNominaPorSucursal(desde As Date, hasta As Date) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/reportes/nomina-sucursal?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"))
    End Function

    ''' <summary>
    ''' With the default of 0, the query sends sucursalId=0 literally.
    ''' </summary>
    Public Function NominaReporteSaldosEmpleados(Optional sucursalId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/reportes/saldos-empleados?sucursalId={sucursalId}"))
    End Function

    ''' <summary>
    ''' sucursalId is always sent, even when it is 0.
    ''' </summary>
    Public Function NominaReportePlantilla(Optional sucursalId As Integer = 0) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/reportes/plantilla?sucursalId={sucursalId}"))
    End Function

    ''' <summary>
    ''' The prenomina id goes in the path. The rows give the empleadoId values that NominaRecibo and
    ''' the PDF calls below take.
    ''' </summary>
    Public Function NominaEmpleadosDePrenomina(prenominaId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/prenomina/{prenominaId}/empleados"))
    End Function

    ''' <summary>
    ''' Bypasses ObtenerJson because the reply is binary. CargarUrlServidor runs first so that
    ''' _urlServidor is set before it is concatenated, and the request blocks the calling thread
    ''' through GetAwaiter().GetResult().
    ''' </summary>
    Public Function NominaReciboPdf(prenominaId As Integer, empleadoId As Integer) As Byte()
        CargarUrlServidor()
        Dim resp = _http.GetAsync(_urlServidor &
            $"/api/nomina/prenomina/{prenominaId}/recibo/{empleadoId}/pdf").GetAwaiter().GetResult()
        ' Any non-success status returns Nothing instead of raising an error, so callers must test
        ' for Nothing before saving or showing the PDF.
        If Not resp.IsSuccessStatusCode Then Return Nothing
        Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Uses ObtenerJsonOPcional rather than ObtenerJson. The checadas flag is written out as
    ''' literal true or false.
    ''' </summary>
    Public Function NominaRecibo(prenominaId As Integer, empleadoId As Integer,
                              Optional incluirChecadas As Boolean = False) As ReciboNominaDTO
        Return ObtenerJsonOPcional(Of ReciboNominaDTO)(
            $"/api/nomina/prenomina/{prenominaId}/recibo/{empleadoId}?checadas={If(incluirChecadas, "true", "false")}")
    End Function

    ''' <summary>
    ''' Asks for several payslips of one prenomina in a single request. The method follows the same
    ''' load-URL, blocking-GET, Nothing-on-failure sequence as NominaReciboPdf.
    ''' </summary>
    Public Function NominaRecibosPdf(prenominaId As Integer,
                                 empleadoIds As IEnumerable(Of Integer),
                                 incluirChecadas As Boolean,
                                 mostrarQuienAutorizo As Boolean) As Byte()
        CargarUrlServidor()
        ' The ids are joined with commas, so 3, 7 and 12 give empleados=3,7,12. Nothing or an
        ' empty sequence gives empleados= with no value.
        Dim lista = If(empleadoIds Is Nothing, "", String.Join(",", empleadoIds))
        ' The base URL is prefixed here because _http is called directly. Both flags are spelled
        ' out as lowercase true or false.
        Dim url = _urlServidor &
              $"/api/nomina/prenomina/{prenominaId}/recibos/pdf?empleados={lista}" &
              $"&checadas={If(incluirChecadas, "true", "false")}" &
              $"&quien={If(mostrarQuienAutorizo, "true", "false")}"
        Dim resp = _http.GetAsync(url).GetAwaiter().GetResult()
        ' A non-success status yields Nothing, not an error.
        If Not resp.IsSuccessStatusCode Then Return Nothing
        Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
    End Function

    Public Function NominaResumenPrenominaPdf(periodoId As Integer, sucursalId As Integer,
                                          desde As Date, hasta As Date) As Byte()
        ' CargarUrlServidor must run before _urlServidor is read below. Here the dates use the
        ' current-culture interpolation format.
        CargarUrlServidor()
        Dim url = _urlServidor &
              $"/api/nomina/prenomina/resumen/pdf?periodoId={periodoId}&sucursalId={sucursalId}" &
              $"&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        Dim resp = _http.GetAsync(url).GetAwaiter().GetResult()
        ' A non-success status yields Nothing, as in the other PDF methods.
        If Not resp.IsSuccessStatusCode Then Return Nothing
        Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
    End Function

    ''' <summary>
    ''' Takes no parameters, and the emitter list comes back as a DataTable.
    ''' </summary>
    Public Function NominaFiscalEmisores() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/emisores"))
    End Function

    ''' <summary>
    ''' Returns the key from IdResponseDTO.Id.
    ''' </summary>
    Public Function NominaFiscalGuardarEmisor(dto As EmisorNominaDTO) As Integer
        Return PostearJson(Of EmisorNominaDTO, IdResponseDTO)("/api/nomina/fiscal/emisores", dto).Id
    End Function

    Public Function NominaFiscalEmisorPorSucursal() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/emisor-sucursal"))
    End Function

    ''' <summary>
    ''' configId is nullable, so the body can carry no configuration for the branch.
    ''' </summary>
    Public Sub NominaFiscalAsignarEmisor(sucursalId As Integer, configId As Integer?)
        PostearJson(Of EmisorSucursalRequestDTO, Object)("/api/nomina/fiscal/emisor-sucursal",
            New EmisorSucursalRequestDTO With {.SucursalId = sucursalId, .ConfigId = configId})
    End Sub

    ''' <summary>
    ''' Takes no filters.
    ''' </summary>
    Public Function NominaFiscalEmpleados() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/empleados"))
    End Function

    ''' <summary>
    ''' Uses ObtenerJsonOPcional, like NominaRecibo.
    ''' </summary>
    Public Function NominaFiscalEmpleado(id As Integer) As FiscalEmpleadoDTO
        Return ObtenerJsonOPcional(Of FiscalEmpleadoDTO)($"/api/nomina/fiscal/empleados/{id}")
    End Function

    ''' <summary>
    ''' The reply is discarded, so no key comes back.
    ''' </summary>
    Public Sub NominaFiscalGuardarEmpleado(dto As FiscalEmpleadoDTO)
        PostearJson(Of FiscalEmpleadoDTO, Object)("/api/nomina/fiscal/empleados", dto)
    End Sub

    ''' <summary>
    ''' The employee id goes in the path.
    ''' </summary>
    Public Function NominaFiscalHistorialSbc(empleadoId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/nomina/fiscal/sbc/{empleadoId}"))
    End Function

    ''' <summary>
    ''' sbc and vigenteDesde travel in the JSON body, and the Id from the reply is returned.
    ''' </summary>
    Public Function NominaFiscalGuardarSbc(empleadoId As Integer, sbc As Decimal, vigenteDesde As Date) As Integer
        Return PostearJson(Of SbcRequestDTO, IdResponseDTO)("/api/nomina/fiscal/sbc",
            New SbcRequestDTO With {.EmpleadoId = empleadoId, .Sbc = sbc, .VigenteDesde = vigenteDesde}).Id
    End Function

    ''' <summary>
    ''' Takes no filters.
    ''' </summary>
    Public Function NominaFiscalMapeo() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/mapeo"))
    End Function

    ''' <summary>
    ''' A separate path from NominaFiscalMapeo, with no parameters.
    ''' </summary>
    Public Function NominaFiscalMapeoPendientes() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/nomina/fiscal/mapeo/pendientes"))
    End Function

    ''' <summary>
    ''' Returns the key from IdResponseDTO.Id.
    ''' </summary>
    Public Function NominaFiscalGuardarMapeo(dto As MapeoConceptoFiscalDTO) As Integer
        Return PostearJson(Of MapeoConceptoFiscalDTO, IdResponseDTO)("/api/nomina/fiscal/mapeo", dto).Id
    End Function

    ''' <summary>
    ''' catalogo is escaped without a null guard, so it must not be Nothing.
    ''' </summary>
    Public Function NominaFiscalCatalogo(catalogo As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/nomina/fiscal/catalogo?catalogo={Uri.EscapeDataString(catalogo)}"))
    End Function

    ''' <summary>
    ''' The list of strings is returned as deserialized.
    ''' </summary>
    Public Function NominaFiscalVigenciaTablas() As List(Of String)
        Return ObtenerJson(Of List(Of String))("/api/nomina/fiscal/vigencia-tablas")
    End Function

    ''' <summary>
    ''' Reads the calculation with a GET into a typed DTO, whereas NominaFiscalTimbrar uses a POST
    ''' for the same key pair.
    ''' </summary>
    Public Function NominaFiscalCalcular(prenominaId As Integer, empleadoId As Integer) As CalculoFiscalNominaDTO
        Return ObtenerJson(Of CalculoFiscalNominaDTO)($"/api/nomina/fiscal/calcular?prenominaId={prenominaId}&empleadoId={empleadoId}")
    End Function

    ''' <summary>
    ''' A POST with both keys in the query string and no body. The reply is deserialized into
    ''' ResultadoTimbreNominaDTO and returned as is.
    ''' </summary>
    Public Function NominaFiscalTimbrar(prenominaId As Integer, empleadoId As Integer) As ResultadoTimbreNominaDTO
        Return PostearJson(Of Object,
            ResultadoTimbreNominaDTO)($"/api/nomina/fiscal/timbrar?prenominaId={prenominaId}&empleadoId={empleadoId}", Nothing)
    End Function

End Module

' Exposes read-only statistics routes over the farm data. Each one is a GET that checks the
' agrEstadisticas permission, calls the matching function from EstadisticasAgricolaPos and returns
' its result as 200. Filters come from the query string as optional values. Date ranges that are
' not supplied default to the twelve months ending today, and the activos flag defaults to True,
' so a bare URL still yields a bounded report. Failures raised by the report functions go through
' Falla and reach the client as 400 with the exception message. The permission check sits outside
' each Try, ahead of any data access.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL.EstadisticasAgricolaPos

Namespace TELTAREL

''' <summary>Endpoints /api/agricola/estadisticas/... para los reportes de producción, costo y gasto.
''' Requiere PERMISO agrEstadisticas.</summary>
Public Module EstadisticasAgricolaEndpoints

    ''' <summary>
    ''' Same mapping as in the cultivation endpoints: an exception caught in a handler becomes 400
    ''' with ErrorResponseDTO.Mensaje set to ex.Message, rather than a 500.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    ''' <summary>
    ''' Registers eight report routes, all of them GET. Each repeats the permission check inline, so
    ''' a new report route must add it too.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        '~ Catálogo del select de rancho
        app.MapGet("/api/agricola/estadisticas/ranchos", Function() As IResult
                                                             Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 ' Ranchos() feeds the rancho selector that the other
                                                                 ' reports filter by. Its result is returned without
                                                                 ' datatablejson conversion.
                                                                 Return Results.Ok(Ranchos())
                                                             Catch ex As Exception
                                                                 Return Falla(ex)
                                                             End Try
                                                         End Function)

        '~ Superficie
        app.MapGet("/api/agricola/estadisticas/superficie", Function(rancho As Integer?) As IResult
                                                                Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    Return Results.Ok(Superficie(rancho))
                                                                Catch ex As Exception
                                                                    Return Falla(ex)
                                                                End Try
                                                            End Function)

        '~ Cosecha por mes
        app.MapGet("/api/agricola/estadisticas/cosecha", Function(rancho As Integer?, desde As Date?, hasta As Date?) As IResult
                                                             Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 ' Defaults are computed per request. With neither
                                                                 ' date given, desde is today minus twelve months and
                                                                 ' hasta is today. AddMonths clamps the day, so on a
                                                                 ' leap day desde falls on the 28th of the same month
                                                                 ' a year earlier. A desde later than hasta is passed
                                                                 ' through unchecked.
                                                                 Return Results.Ok(CosechaPorMes(rancho, If(desde, Date.Today.AddMonths(-12)), If(hasta, Date.Today)))
                                                             Catch ex As Exception
                                                                 Return Falla(ex)
                                                             End Try
                                                         End Function)

        '~ Remitido contra liquidado
        app.MapGet("/api/agricola/estadisticas/remisiones", Function(desde As Date?, hasta As Date?) As IResult
                                                                Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                                If denegado IsNot Nothing Then Return denegado
                                                                Try
                                                                    Return Results.Ok(RemitidoContraLiquidado(If(desde, Date.Today.AddMonths(-12)), If(hasta, Date.Today)))
                                                                Catch ex As Exception
                                                                    Return Falla(ex)
                                                                End Try
                                                            End Function)

        '~ Merma por mes
        app.MapGet("/api/agricola/estadisticas/merma", Function(desde As Date?, hasta As Date?) As IResult
                                                           Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Try
                                                               ' The two bounds default independently. Giving only
                                                               ' desde keeps hasta at today. Giving only hasta
                                                               ' keeps desde at twelve months before today, not
                                                               ' twelve months before hasta.
                                                               Return Results.Ok(MermaPorMes(If(desde, Date.Today.AddMonths(-12)), If(hasta, Date.Today)))
                                                           Catch ex As Exception
                                                               Return Falla(ex)
                                                           End Try
                                                       End Function)

        '~ Por código
        app.MapGet("/api/agricola/estadisticas/codigos", Function(rancho As Integer?, desde As Date?, hasta As Date?) As IResult
                                                             Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                             If denegado IsNot Nothing Then Return denegado
                                                             Try
                                                                 ' Takes the same three filters as cosecha. rancho
                                                                 ' may arrive as Nothing, while both dates are always
                                                                 ' filled in by this point.
                                                                 Return Results.Ok(PorCodigo(rancho, If(desde, Date.Today.AddMonths(-12)), If(hasta, Date.Today)))
                                                             Catch ex As Exception
                                                                 Return Falla(ex)
                                                             End Try
                                                         End Function)

        '~ Costo por rancho
        app.MapGet("/api/agricola/estadisticas/costo", Function(desde As Date?, hasta As Date?) As IResult
                                                           Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Try
                                                               ' No rancho parameter is accepted here; only the
                                                               ' period filters this report.
                                                               Return Results.Ok(CostoPorRancho(If(desde, Date.Today.AddMonths(-12)), If(hasta, Date.Today)))
                                                           Catch ex As Exception
                                                               Return Falla(ex)
                                                           End Try
                                                       End Function)

        '~ Gasto por codigo
        app.MapGet("/api/agricola/estadisticas/gasto", Function(rancho As Integer?, activos As Boolean?) As IResult
                                                           Dim denegado = permisosapi.Denegado("agrEstadisticas")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           Try
                                                               ' An absent activos is treated as True. A bare
                                                               ' /api/agricola/estadisticas/gasto therefore passes
                                                               ' rancho as Nothing and activos as True, and only an
                                                               ' explicit activos=false passes False.
                                                               Return Results.Ok(GastoPorCodigo(rancho, If(activos, True)))
                                                           Catch ex As Exception
                                                               Return Falla(ex)
                                                           End Try
                                                       End Function)

    End Sub

End Module

End Namespace

' Provides read-only GET routes that report data from TimbresPos: a summary, batches, consumption
' and monthly consumption. Each route is guarded by the "fisTimbres" permission. Each handler
' converts the DataTable it gets back into a 200 response through DataTableJson.AJson. Any
' exception, whether from the query or from the conversion, becomes a 400 with its message. The
' two consumption routes fill in missing date bounds, counting back from the end date rather than
' from the start date.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Builder
Namespace TELTAREL
Public Module TimbresEndpoints

    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/timbres/resumen", Function() As IResult
                                               Dim denegado = PermisosApi.Denegado("fisTimbres")
                                               If denegado IsNot Nothing Then Return denegado
                                               Try
                                                   ' The query and the JSON conversion both sit inside
                                                   ' the Try, so a failure in either produces the same
                                                   ' 400 shape.
                                                   Return Results.Ok(DataTableJson.AJson(TimbresPos.Resumen()))
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        app.MapGet("/api/timbres/lotes", Function() As IResult
                                             Dim denegado = PermisosApi.Denegado("fisTimbres")
                                             If denegado IsNot Nothing Then Return denegado
                                             Try
                                                 Return Results.Ok(DataTableJson.AJson(TimbresPos.Lotes()))
                                             Catch ex As Exception
                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                             End Try
                                         End Function)

        app.MapGet("/api/timbres/consumo",
            Function(desde As Date?, hasta As Date?, empresaId As Integer?, operacion As String, resultado As String) As IResult
                Dim denegado = PermisosApi.Denegado("fisTimbres")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' If hasta is missing, today is used as the upper bound, and the default start
                    ' counts back from that bound. With only hasta given, desde becomes 30 days
                    ' before it; with neither given, the range is the last 30 days up to today.
                    Dim hoy = If(hasta, Date.Today)
                    Dim d = If(desde, hoy.AddDays(-30))
                    ' A missing empresaId reaches TimbresPos as 0 through GetValueOrDefault. The
                    ' operacion and resultado values pass through unchanged and may be null.
                    Return Results.Ok(DataTableJson.AJson(TimbresPos.Consumo(d, hoy, empresaId.GetValueOrDefault(), operacion, resultado)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/timbres/consumo-mensual",
            Function(desde As Date?, hasta As Date?) As IResult
                Dim denegado = PermisosApi.Denegado("fisTimbres")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim hoy = If(hasta, Date.Today)
                    ' The monthly report looks back one year instead of 30 days. With no dates
                    ' given, it covers today minus one year up to today.
                    Dim d = If(desde, hoy.AddYears(-1))
                    Return Results.Ok(DataTableJson.AJson(TimbresPos.ConsumoMensual(d, hoy)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace

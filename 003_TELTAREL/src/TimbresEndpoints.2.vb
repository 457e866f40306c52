' Registers the routes for stamp lots and stamping consumption, each gated by the "fisTimbres"
' permission through PermisosApi.Denegado. Every handler runs a TimbresPos query, converts the
' result with DataTableJson.AJson and returns 200 OK. Any exception from the query or the
' conversion becomes a 400 ErrorResponseDTO carrying the message. The two consumption routes fill
' in missing date bounds before querying.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module TimbresEndpoints

    Public Sub Mapear(app As WebApplication)
        ' Catalogo de lotes de folios/timbres.
        app.MapGet("/api/timbres/resumen",
                   Function() As IResult
                       Dim denegado As IResult = PermisosApi.Denegado("fisTimbres")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Results.Ok(DataTableJson.AJson(TimbresPos.Resumen()))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/timbres/lotes",
                   Function() As IResult
                       Dim denegado As IResult = PermisosApi.Denegado("fisTimbres")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Results.Ok(DataTableJson.AJson(TimbresPos.Lotes()))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        ' Consumo/bitacora de eventos de timbrado.
        app.MapGet("/api/timbres/consumo",
                   Function(desde As Date?, hasta As Date?, empresaId As Integer?,
                            operacion As String, resultado As String) As IResult
                       Dim denegado As IResult = PermisosApi.Denegado("fisTimbres")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           ' The end defaults to today and the start counts back from that end.
                           ' With both omitted, the window runs from 30 days before today to
                           ' today, and a supplied hasta alone puts the start 30 days before it.
                           Dim fin As Date = If(hasta, Date.Today)
                           Dim inicio As Date = If(desde, fin.AddDays(-30))
                           ' A missing empresaId is passed as 0, while operacion and resultado
                           ' pass through unchanged and may be Nothing.
                           Return Results.Ok(DataTableJson.AJson(TimbresPos.Consumo(inicio, fin, If(empresaId, 0), operacion, resultado)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/timbres/consumo-mensual",
                   Function(desde As Date?, hasta As Date?) As IResult
                       Dim denegado As IResult = PermisosApi.Denegado("fisTimbres")
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Dim fin As Date = If(hasta, Date.Today)
                           ' Same defaulting as consumo but with a one-year look-back from fin.
                           Dim inicio As Date = If(desde, fin.AddYears(-1))
                           Return Results.Ok(DataTableJson.AJson(TimbresPos.ConsumoMensual(inicio, fin)))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)
    End Sub

End Module
End Namespace

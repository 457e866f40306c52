' Exposes sales history over three GET routes, each of which passes route and query values to
' HistorialVentasPos, turns the returned table into JSON with DataTableJson.AJson and answers 200.
' Any exception becomes a 400 that carries only its message in an ErrorResponseDTO.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module HistorialVentasEndpoints

    Public Sub Mapear(app As WebApplication)

        ' ===============================================
        ' HISTORIAL — VENTAS
        ' - Documentos de venta por cliente (encabezados)
        ' - Partidas de un documento
        ' - Últimos precios por cliente para un artículo
        ' ===============================================

        app.MapGet("/api/historial-ventas/cliente/{clienteId:int}",
            Function(clienteId As Integer, desde As Date?, hasta As Date?, tope As Integer?) As IResult
                Try
                    ' An omitted tope becomes 200, while desde and hasta stay Nothing; for
                    ' example, /cliente/7 calls the query with (7, Nothing, Nothing, 200).
                    Return Results.Ok(DataTableJson.AJson(
                        HistorialVentasPos.ObtenerDocumentosDeCliente(
                            clienteId, desde, hasta, tope.GetValueOrDefault(200))))
                Catch ex As Exception
                    ' This catches failures from both the query and the JSON conversion.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Because of the :long constraint, a non-numeric id does not match this route, so it gets
        ' a 404 instead of this handler's 400.
        app.MapGet("/api/historial-ventas/documento/{documentoId:long}/partidas",
            Function(documentoId As Long) As IResult
                Try
                    Return Results.Ok(DataTableJson.AJson(HistorialVentasPos.ObtenerPartidasDeDocumento(documentoId)))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/historial-ventas/articulo/{articuloId:int}/ultimos-precios",
            Function(articuloId As Integer, tope As Integer?) As IResult
                Try
                    ' As with the client route, tope defaults to 200 when it is not given.
                    Return Results.Ok(DataTableJson.AJson(
                        HistorialVentasPos.ObtenerUltimosPreciosPorCliente(
                            articuloId, tope.GetValueOrDefault(200))))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

End Module
End Namespace

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>Codigo sugerido/auto-asignado por catalogo. GET /api/codigos/siguiente?catalogo=...</summary>
Public Class CodigoSugeridoDTO
    Public Property Codigo As String
End Class

''' <summary>Endpoints del codigo sugerido auto-asignado al guardar un alta.</summary>
Public Module CodigosEndpoints
    Public Sub Mapear(app As WebApplication)

        ' Devuelve el siguiente codigo sugerido para el catalogo nuevo.
        ' Catalogo desconocido -> 400 (ex por CodigosPos.TablaDeCatalogo); evita sugerir en tablas sin codigo.
        app.MapGet("/api/codigos/siguiente",
            Function(catalogo As String) As IResult
                Try
                    ' Called only to validate the catalog name and its result is discarded. An
                    ' unknown or null name throws ArgumentException, which becomes the 400 below.
                    CodigosPos.TablaDeCatalogo(catalogo)
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = "Catalogo sin codigo sugerido: " & If(catalogo, "(vacio)") & ". Validos: clientes, proveedores, articulos, conceptos-gasto, familias-gasto."})
                End Try

                ' The suggestion is scoped to the session's active company, not to anything sent
                ' in the query.
                Return Results.Ok(New CodigoSugeridoDTO() With {.Codigo = CodigosPos.Siguiente(catalogo, Sesion.EmpresaActivaId)})
            End Function)
    End Sub
End Module
End Namespace

' Exposes one GET route that returns the next suggested code in a named catalog for the session's
' active company. The catalog name is checked first, then the code is computed.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module CodigosEndpoints

  Public Sub Mapear(app As WebApplication)
    app.MapGet("/api/codigos/siguiente",
               Function(catalogo As String) As IResult
                 ' Validacion de catalogo: si el cliente manda algo que no
                 ' tenemos, no queremos devolver un codigo vacio
                 ' silenciosamente con 200 — mejor error 400.
                 Try
                   ' The return value is discarded, because the call only serves to validate the
                   ' catalog. Only an ArgumentException is caught and turned into a 400; any other
                   ' exception is not handled here.
                   CodigosPos.TablaDeCatalogo(catalogo)
                 Catch ex As ArgumentException
                   Return Results.BadRequest(New ErrorResponseDTO With {
                                             .Mensaje = "Catalogo sin codigo sugerido: " &
                                                        If(catalogo, "(vacio)") &
                                                        ". Validos: clientes, proveedores, articulos, conceptos-gasto, familias-gasto."})
                 End Try

                 ' The active company comes from the session, so the same catalog can yield
                 ' different codes for different companies.
                 Return Results.Ok(New CodigoSugeridoDTO With {
                   .Codigo = CodigosPos.Siguiente(catalogo, Sesion.EmpresaActivaId)
                 })
               End Function)
  End Sub

End Module
End Namespace

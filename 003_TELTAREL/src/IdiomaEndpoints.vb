' Registers a GET endpoint that returns the language dictionary from IdiomaPos. Requests without a
' signed-in user are refused, and any failure becomes a 400 response carrying the exception
' message.
Option Explicit On
Option Strict On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module IdiomaEndpoints
    Public Sub Mapear(app As WebApplication)
        ' GET /api/sistema/idioma - diccionario del idioma
        app.MapGet("/api/sistema/idioma", Function() As IResult
                                             ' A current user ID of zero is treated as no session,
                                             ' so the caller gets 401 before the dictionary is
                                             ' built.
                                             If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                             Try
                                                 Return Results.Ok(IdiomaPos.Diccionario())
                                             Catch ex As Exception
                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                             End Try
                                         End Function)
    End Sub
End Module
End Namespace

Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' Respuesta para errores RECUPERABLES (el usuario puede corregir el dato
''' y reintentar: credenciales incorrectas, renovacion vencida, codigo
''' invalido, etc.). Empata con Spanner: IsOk=False + Reintentable=True
''' -> el BarraError del cliente queda VISIBLE en modo ERROR.
''' Devuelve 400 con el cuerpo recibido y el header X-TELTAREL-Reintentable: 1.
''' Los errores verdaderos de servidor (500 / BD) siguen usando
''' Results.Problem y NO llevan el header (siempre reportan).
Public NotInheritable Class RespuestaReintentable
  Implements IResult

  Private ReadOnly _cuerpo As Object

  Public Sub New(cuerpo As Object)
    _cuerpo = cuerpo
  End Sub

  Public Function ExecuteAsync(httpContext As HttpContext) As Task Implements IResult.ExecuteAsync
    ' The header has to be set before the response starts, so it is added before BadRequest writes
    ' the status and body.
    httpContext.Response.Headers("X-TELTAREL-Reintentable") = "1"
    ' Status 400 and body serialization both come from Results.BadRequest. This class only adds
    ' the header.
    Return Results.BadRequest(_cuerpo).ExecuteAsync(httpContext)
  End Function
End Class
End Namespace

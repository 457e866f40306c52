Namespace TELTAREL
''' <summary>
''' Response body of GET /api/codigos/siguiente for one catalog.
''' </summary>
Public Class CodigoSugeridoDTO
  ''' <summary>Codigo sugerido (siguiente en serie).</summary>
  Public Property Codigo As String
End Class
End Namespace

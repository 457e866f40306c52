Namespace TELTAREL
''' <summary>
''' Bodies de los endpoints de cobro por terminal POS.
''' </summary>

Public Class CobrarTerminalRequestDTO
  Public Property TerminalId As Integer
  Public Property Importe As Decimal
  ''' <summary>
  ''' Propina and Referencia default to zero and empty when the body omits them.
  ''' </summary>
  Public Property Propina As Decimal = 0D
  Public Property Referencia As String = ""
  Public Property CajaSesionId As Long?
  ''' <summary>Opcional: si el cliente lo manda se valida contra el de la
  ''' sesión. El backend siempre cobra con Sesion.UsuarioActualID.</summary>
  Public Property UsuarioId As Integer
End Class

''' <summary>
''' Body for linking a charge that has no document to a sales document.
''' </summary>
Public Class AmarrarCobroRequestDTO
  Public Property CobroId As Long
  Public Property DocumentoId As Long
End Class
End Namespace

' Declares the data shapes that the ticket-template routes exchange as JSON, and these classes
' have no behaviour of their own. GuardarPlantillaTicketRequestDTO carries an editable template.
' SimularPlantillaTicketRequestDTO pairs that shape with a document Id. PlantillaTicketDTOWeb is
' the shape returned to the web client, with version, module and update fields on top of the
' editable ones.
Option Strict On
Option Explicit On

Namespace TELTAREL

Public Class GuardarPlantillaTicketRequestDTO
  Public Property Id As Integer
  Public Property Codigo As String
  Public Property Nombre As String
  Public Property Descripcion As String
  Public Property Ancho As Integer
  Public Property Negrita As Boolean
  Public Property EscalaLetra As Decimal
  Public Property Cuerpo As String
  ''' <summary>
  ''' EmpresaId is nullable, so a JSON null or a missing field stays Nothing instead of becoming 0.
  ''' </summary>
  Public Property EmpresaId As Integer?
  Public Property Activo As Boolean
  Public Property Fuente As String
  Public Property TamanoLetra As Decimal
  Public Property Cursiva As Boolean
End Class

Public Class RestaurarPlantillaTicketRequestDTO
  ''' <summary>
  ''' A restore only needs the history entry's Id.
  ''' </summary>
  Public Property HistorialId As Integer
End Class

Public Class DocumentoSimuladorDTO
  Public Property Id As Long
  Public Property Tipo As String
  Public Property Serie As String
  Public Property Folio As Long
  Public Property Fecha As Date
  Public Property Cliente As String
  Public Property Total As Decimal
End Class

Public Class SimularPlantillaTicketRequestDTO
  Public Property DocumentoId As Long
  ''' <summary>
  ''' This field reuses the full save request shape, so a simulation carries every editable template
  ''' field alongside the document Id.
  ''' </summary>
  Public Property Plantilla As GuardarPlantillaTicketRequestDTO
End Class

Public Class PlantillaTicketDTOWeb
  Public Property Id As Integer
  Public Property Codigo As String
  Public Property Nombre As String
  Public Property Descripcion As String
  Public Property Ancho As Integer
  Public Property Negrita As Boolean
  Public Property EscalaLetra As Decimal
  Public Property Cuerpo As String
  ''' <summary>
  ''' EmpresaId is nullable here too, for the same reason as in the save request.
  ''' </summary>
  Public Property EmpresaId As Integer?
  Public Property Version As Integer
  Public Property Activo As Boolean
  Public Property Fuente As String
  Public Property TamanoLetra As Decimal
  Public Property Cursiva As Boolean
  Public Property ModificadaAqui As Boolean
  Public Property ActualizacionDisponible As Integer
  Public Property Modulo As String
  Public Property OrdenModulo As Integer
End Class

End Namespace

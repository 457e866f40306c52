' Request and response shapes for ticket templates. They cover saving a template, restoring one
' from a history entry, and simulating a template against an existing document.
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
    Public Property EmpresaId As Integer?
    Public Property Activo As Boolean
    Public Property Fuente As String
    Public Property TamanoLetra As Decimal
    Public Property Cursiva As Boolean
End Class
Public Class RestaurarPlantillaTicketRequestDTO
    Public Property HistorialId As Integer
End Class

' ======================================================================
' Simulador de plantillas
' ======================================================================
Public Class DocumentoSimuladorDTO
    ''' <summary>
    ''' Id is a Long so it lines up with SimularPlantillaTicketRequestDTO.DocumentoId, which picks
    ''' the document to simulate against.
    ''' </summary>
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
    ''' This reuses the save request's shape, so the same template fields the editor submits for
    ''' saving can be sent for simulation together with the document id.
    ''' </summary>
    Public Property Plantilla As GuardarPlantillaTicketRequestDTO
End Class

End Namespace

' ============================================================
'  NOTA PARA VENDEDOR & IA:
'  Este archivo solo DEFINE CONTRATOS, no implementa código.
'  No tiene imports pesados, no tiene métodos con lógica.
' ============================================================

' ===== INTERFACES — contratos que se esperan de los forms =====


Public Enum ModoTeclado
    ''' <summary>
    ''' Letras is 0, so an unset ModoTeclado defaults to letters.
    ''' </summary>
    Letras = 0
    Numeros = 1
End Enum


Public Interface IFormAltaRapida
    ReadOnly Property IdGuardado As Integer
End Interface

Public Interface IFormBusquedaClave
    ReadOnly Property SelectedClave As String
    ReadOnly Property SelectedDescripcion As String
End Interface

Public Interface IFormBusquedaDocumento
    ReadOnly Property SelectedDocumentoId As Long
End Interface

Public Interface IFormBusqueda
    ReadOnly Property SelectedId As Integer
End Interface
''' <summary>
''' Forms that switch into new-record mode must also expose IdGuardado.
''' </summary>
Public Interface IFormModoAlta
    Inherits IFormAltaRapida
    Sub ActivarModoAlta()
End Interface

''' <summary>
''' A ticket reloads either from the server DTO or from the snapshot FotoLocal returns.
''' </summary>
Public Interface IVentaConTickets
    Function TicketParaGuardar() As GuardarTicketAbiertoRequestDTO
    Function FotoLocal() As TicketEnMemoria
    Sub LimpiarVentaSinCobrar()
    Sub CargarDelServidor(ticket As TicketRetomadoDTO)
    Sub CargarFotoLocal(ticket As TicketEnMemoria)
    ReadOnly Property CajaSesionIdTickets As Long
    ReadOnly Property AlmacenIdTickets As Integer
End Interface

Imports TELTAREL.Core.DTOs.TicketsAbiertos

''' <summary>
''' Contrato que el formulario de venta debe cumplir para integrarse con el sistema de tickets abiertos.
''' </summary>
Public Interface IVentaConTickets
    ''' <summary>
    ''' Devuelve el DTO listo para POST al servidor, sin modificar el estado local.
    ''' </summary>
    Function TicketParaGuardar() As GuardarTicketAbiertoRequestDTO

    ''' <summary>
    ''' Serializa el estado actual del formulario en un TicketEnMemoria.
    ''' Llamado por TicketsManager ANTES de hacer swap (para guardar el ticket saliente).
    ''' </summary>
    Function FotoLocal() As TicketEnMemoria

    ''' <summary>
    ''' Resetea el formulario a estado inicial (sin partidas, sin cobro, sin ID de ticket).
    ''' Llamado por TicketsManager después de hacer swap out (cuando llega ticket del servidor)
    ''' y después de cargar ticket entrante.
    ''' </summary>
    Sub LimpiarVentaSinCobrar()

    ''' <summary>
    ''' Carga un ticket descargado del servidor en la PantallaVenta.
    ''' Establece CurrentVenta.TicketAbiertoId = ticket.Id y CajaSesionIdTickets.
    ''' Llamado por TicketsManager cuando la máquina decide que hay ticket entrante.
    ''' </summary>
    Sub CargarDelServidor(ticket As TicketRetomadoDTO)

    ''' <summary>
    ''' Carga un TicketEnMemoria (instantánea local) en el formulario.
    ''' Usado para volver a un ticket que estaba en el estante local.
    ''' </summary>
    Sub CargarFotoLocal(ticket As TicketEnMemoria)

    ''' <summary>Caja sesión actual — necesaria para operar con tickets del servidor.</summary>
    ReadOnly Property CajaSesionIdTickets As Long

    ''' <summary>Almacén actual del formulario. Si cambia, TicketsManager borra el estante local.</summary>
    ReadOnly Property AlmacenIdTickets As Integer
End Interface

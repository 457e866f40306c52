' Request and response bodies for the TELTAREL endpoints, held as plain property bags with no
' logic, defaults only where a property is initialized, and no validation of their own.
Namespace TELTAREL
Public Class FijarRequisitoPuestoRequestDTO
    Public Property PuestoId As Integer
    Public Property DocumentoTipoId As Integer
    Public Property Requerido As Boolean
End Class

''' <summary>
''' Pairs a document record with its file payload so both arrive in one request; nothing here
''' requires either one to be set.
''' </summary>
Public Class GuardarDocumentoExpedienteRequestDTO
    Public Property Documento As RhEmpleadoDocumentoDTO
    Public Property Archivo As RhArchivoDTO
End Class

Public Class BajaConMotivoRequestDTO
    Public Property Motivo As String
End Class

Public Class AsignarTurnoRequestDTO
    Public Property EmpleadoId As Integer
    Public Property TurnoId As Integer
    Public Property Desde As Date
End Class

Public Class CalcularJornadasRequestDTO
    Public Property SucursalId As Integer
    Public Property Desde As Date
    Public Property Hasta As Date
End Class

Public Class CorregirJornadaRequestDTO
    ''' <summary>
    ''' Nullable so a correction can leave entry or exit unset, which stays distinct from the Date
    ''' default value.
    ''' </summary>
    Public Property Entrada As Date?
    Public Property Salida As Date?
    Public Property Estado As String
    Public Property Motivo As String
End Class

Public Class DiasTablaRequestDTO
    Public Property Dias As Integer
End Class

Public Class GenerarPeriodosRequestDTO
    Public Property SucursalId As Integer
    Public Property Corte As Date
End Class

Public Class ConsumirVacacionesRequestDTO
    Public Property EmpleadoId As Integer
    ''' <summary>
    ''' Decimal, so fractional amounts such as 0.5 days can be requested.
    ''' </summary>
    Public Property Dias As Decimal
    Public Property Fecha As Date
    ''' <summary>
    ''' Initialized to "GOCE", so a caller that omits Tipo still sends that value.
    ''' </summary>
    Public Property Tipo As String = "GOCE"
    Public Property Observaciones As String
    ''' <summary>
    ''' Left at 0 when the caller omits it, since Integer cannot be Nothing.
    ''' </summary>
    Public Property VacacionEmpleadoId As Integer
End Class

Public Class DiasRestantesResponseDTO
    Public Property DiasSinAplicar As Decimal
End Class

Public Class RetencionCreditoRequestDTO
    Public Property Fecha As Date
    Public Property Importe As Decimal
    Public Property Observaciones As String
    Public Property PrenominaId As Integer
End Class

Public Class SaldoResponseDTO
    Public Property Saldo As Decimal
End Class

Public Class ResolverAutorizacionRequestDTO
    Public Property Estado As String
    Public Property Comentario As String
End Class


End Namespace

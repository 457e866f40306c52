' ===========================================================================
'  FichaCancelacionModels.vb — TELTAREL
'  DTOs para el flujo de cancelación con control de pendientes (Ficha + SAT)
' ===========================================================================

''' <summary>Estado vivo del documento, incluyendo el control de pendientes.</summary>
Public Class FichaCancelacionDTO
    ''' <summary>
    ''' String properties here start as "" rather than Nothing, so a fresh instance can be read
    ''' without null checks unless a caller assigns Nothing.
    ''' </summary>
    Public Property Tipo As String = ""              ' "CFDI" | "COMP"
    Public Property Id As Long
    Public Property Clase As String = ""             ' Ingreso | Egreso | Traslado | Pago...
    Public Property Folio As String = ""
    Public Property Receptor As String = ""
    Public Property ReceptorRfc As String = ""
    Public Property Total As Decimal
    Public Property Uuid As String = ""
    ''' <summary>
    ''' Nothing means no stamping date was set, not a default date.
    ''' </summary>
    Public Property FechaTimbrado As DateTime?
    Public Property Estatus As String = ""
    Public Property Cancelable As Boolean
    Public Property NoCancelable As String = ""      ' por qué no se puede cancelar
    Public Property Pendiente As Boolean
    Public Property MotivoPendiente As String = ""
    Public Property UuidSustitucionPendiente As String = ""
    ''' <summary>
    ''' Each instance gets its own empty list, so callers can Add straight away. Two fichas
    ''' never share the same list.
    ''' </summary>
    Public Property Ligados As New List(Of LigadoCancelacionDTO)
    Public Property AlCancelar As String = ""        ' qué pasa al cancelar este doc fiscal
    Public Property CancelaDocumento As Boolean       ' si este motivo termina la vida del documento
    Public Property Historial As New List(Of MovimientoCancelacionDTO)   ' log de pendientes/cancelación
End Class

''' <summary>Veredicto técnico sobre una relación clase Sustitución→CFDI.</summary>
Public Class SustitutoCancelacionDTO
    Public Property Encontrado As Boolean
    Public Property Clase As String = ""
    Public Property Folio As String = ""
    Public Property Uuid As String = ""
    Public Property Receptor As String = ""
    Public Property ReceptorRfc As String = ""
    Public Property Total As Decimal
    Public Property Fecha As DateTime?
    Public Property Estatus As String = ""
    Public Property Bien As New List(Of String)      ' verificaciones que pasaron
    Public Property Problemas As New List(Of String) ' fallos (bloqueantes)
    Public Property Avisos As New List(Of String)    ' no bloqueantes

    ''' <summary>
    ''' Only blocking problems decide validity: with Encontrado True and Problemas empty, the
    ''' result is valid even if Avisos has entries. If Encontrado is False, it is invalid even
    ''' with no problems listed.
    ''' </summary>
    Public ReadOnly Property Valido As Boolean
        Get
            Return Encontrado AndAlso Problemas.Count = 0
        End Get
    End Property
End Class

''' <summary>Candidato de Sustitución-CFDI.</summary>
Public Class CandidatoSustitutoDTO
    Public Property Uuid As String = ""
    Public Property Clase As String = ""
    Public Property Folio As String = ""
    Public Property Receptor As String = ""
    Public Property Total As Decimal
    Public Property Fecha As DateTime?
    Public Property Relacionado As Boolean            ' ya ligado al emitir
End Class

''' <summary>Petición de cancelación registrada (queda pendiente hasta cancelar con el SAT).</summary>
Public Class CancelarFiscalRequestDTO
    ''' <summary>
    ''' Unlike the other DTOs, these strings have no initial value, so any field left unset is
    ''' Nothing rather than "".
    ''' </summary>
    Public Property Tipo As String
    Public Property Id As Long
    Public Property Motivo As String
    Public Property UuidSustitucion As String
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class

''' <summary>Petición de verificación técnica de un sustituto.</summary>
Public Class VerificarSustitutoRequestDTO
    Public Property Tipo As String
    Public Property Id As Long
    Public Property Uuid As String
End Class

''' <summary>Resultado operativo de cancelar (o registrar el pendiente).</summary>
Public Class ResultadoCancelacionFiscalDTO
    Public Property Exitoso As Boolean
    Public Property Estatus As String = ""
    Public Property Mensaje As String = ""
    Public Property DocumentoCancelado As Boolean
    ''' <summary>
    ''' Starts empty for every result, so no entries means nothing was added, not a missing
    ''' list.
    ''' </summary>
    Public Property Liberados As New List(Of String)
End Class

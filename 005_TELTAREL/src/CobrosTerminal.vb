Public Class CobroTerminalSolicitudDTO
    Public Property TerminalId As Integer
    Public Property Importe As Decimal
    Public Property Propina As Decimal = 0D
    Public Property Referencia As String = ""
    ''' <summary>
    ''' CajaSesionId is nullable, so a request can be built without a cash session; it stays Nothing
    ''' unless the caller sets it.
    ''' </summary>
    Public Property CajaSesionId As Long?
    Public Property UsuarioId As Integer
End Class

''' <summary>
''' Carries only a TieneToken flag, not a token value, so a consumer learns whether a token exists
''' without receiving it.
''' </summary>
Public Class CredencialTerminalDTO
    Public Property Proveedor As String = ""
    Public Property WebhookUrl As String = ""
    Public Property Activo As Boolean
    Public Property TieneToken As Boolean
End Class

Public Class CobroTerminalDTO
    Public Property Id As Long
    Public Property TerminalId As Integer
    Public Property Proveedor As String = ""
    Public Property Referencia As String = ""
    Public Property SolicitudId As String = ""
    Public Property Importe As Decimal
    Public Property Propina As Decimal
    Public Property Estado As String = ""
    Public Property Autorizacion As String = ""
    Public Property Mensaje As String = ""
    Public Property DocumentoId As Long?
    Public Property Fecha As Date
    Public Property ActualizadoEn As Date

    ''' <summary>
    ''' True for exactly four Estado values; any other string, including the empty default, counts
    ''' as still in progress.
    ''' </summary>
    Public ReadOnly Property Terminado As Boolean
        Get
            Return Estado = "COMPLETADO" OrElse Estado = "CANCELADO" OrElse Estado = "EXPIRADO" OrElse Estado = "ERROR"
        End Get
    End Property

    ''' <summary>
    ''' Narrower than Terminado: a CANCELADO, EXPIRADO or ERROR charge is finished but not approved,
    ''' and only COMPLETADO yields True for both.
    ''' </summary>
    Public ReadOnly Property Aprobado As Boolean
        Get
            Return Estado = "COMPLETADO"
        End Get
    End Property
End Class

Public Class TerminalParaCobroDTO
    Public Property TerminalId As Integer
    ''' <summary>
    ''' Defaults to "MANUAL" until the creator assigns a provider.
    ''' </summary>
    Public Property Proveedor As String = "MANUAL"
    Public Property SerialPos As String = ""
    Public Property Integrada As Boolean
    Public Property Motivo As String = ""
    Public Property RepositorioNombre As String = ""
    Public Property BancoNombre As String = ""
End Class

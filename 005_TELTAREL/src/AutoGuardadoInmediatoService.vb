' Stores the injected services and shared state for a hosted background service. The constructor
' does no work beyond wiring: it keeps each dependency, hands the same five to a new
' ConfiguracionGruposGuardadoInmediato, and starts an empty request list.
Imports System.Text.Json

Partial Public Class AutoGuardadoInmediatoService
    Inherits BackgroundService

    Private ReadOnly _logger As ILogger(Of AutoGuardadoInmediatoService)
    Private ReadOnly _db As IDbService
    Private ReadOnly _dbAdmin As IDbServiceAdmin
    Private ReadOnly _msjRequest As IMessagesService
    Private _Activo As Boolean = True
    Private _LogMessages As List(Of LoggEntryDTO)
    Private ReadOnly _ParamService As IParametrosConfiguracionService

    ''' <summary>
    ''' Not ReadOnly and not set here, so it stays Nothing until assigned later.
    ''' </summary>
    Private _Conf As ConfiguracionGruposGuardadoInmediatoDTO
    Private ReadOnly _CInmediato As ConfiguracionGruposGuardadoInmediato

    ''' <summary>
    ''' The reference is ReadOnly but the list contents can still change; it starts empty.
    ''' </summary>
    Private ReadOnly _Solicitudes As List(Of PagosEnLineaProcesoInmediato)

    Public Sub New(
    logger As ILogger(Of AutoGuardadoInmediatoService),
    db As IDbService,
    dbAdmin As IDbServiceAdmin,
    msjRequest As IMessagesService,
    paramService As IParametrosConfiguracionService
)
        _logger = logger
        _db = db
        _dbAdmin = dbAdmin
        _msjRequest = msjRequest
        _ParamService = paramService

        _CInmediato = New ConfiguracionGruposGuardadoInmediato(logger, db, dbAdmin, msjRequest, paramService)

        _Solicitudes = New List(Of PagosEnLineaProcesoInmediato)

    End Sub

End Class

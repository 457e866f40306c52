' Plain data-transfer classes for POS cash-register work: withdrawal reminders, open shifts,
' register sessions, cash counts by denomination and per-register permissions. None of them
' touches the database. The only logic is the computed Subtotal of a denomination count.
Imports Npgsql
Imports NpgsqlTypes

Public Class RecordatorioRetiroDTO
    Public Property Excede As Boolean
    Public Property Restrictivo As Boolean
    Public Property Mensaje As String
End Class

Public Class TurnoAbiertoDTO
    Public Property Id As Long
    Public Property SucursalId As Integer
    ''' <summary>
    ''' String properties with an initializer start as empty strings, so readers see Nothing only if
    ''' a caller assigns it.
    ''' </summary>
    Public Property SucursalNombre As String = ""
    ''' <summary>
    ''' This property is nullable, so a shift can exist without a register id.
    ''' </summary>
    Public Property CajaId As Integer?
    Public Property CajaDescripcion As String = ""
    Public Property UsuarioAperturaId As Integer
    Public Property CajeroNombre As String = ""
    Public Property FechaApertura As DateTime
    Public Property FondoInicial As Decimal
    Public Property Maquina As String = ""
    Public Property TerminalId As String = ""
    Public Property ModoEquipo As String = ""
    Public Property EsEsteEquipo As Boolean
    Public Property Movimientos As Integer
    Public Property EfectivoEsperado As Decimal
    Public Property Horas As Decimal
    Public Property SitioRemoto As String = ""
End Class

Public Class CajaSesionDTO
    Public Property Id As Long
    Public Property SucursalId As Integer
    Public Property CajaId As Integer?
    Public Property UsuarioAperturaId As Integer
    Public Property FechaApertura As DateTime
    Public Property FondoInicial As Decimal
    Public Property Maquina As String
    Public Property SucursalNombre As String
    Public Property CajaDescripcion As String
    Public Property Reabierta As Boolean
End Class

Public Class DenominacionConteoDTO
    Public Property Tipo As String
    Public Property Denominacion As Decimal
    Public Property Cantidad As Integer
    Public ReadOnly Property Subtotal As Decimal
        Get
            ' Subtotal is recomputed on each read from the two stored values, for example a
            ' denomination of 200 times a count of 15 gives 3000.
            Return Denominacion * Cantidad
        End Get
    End Property
End Class

Public Class CajaResumenDTO
    Public Property PideSurtidor As Boolean
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property AceptaCobranzaCxC As Boolean
    Public Property AceptaDevoluciones As Boolean
    Public Property AceptaGastos As Boolean
    Public Property AceptaPagoProveedores As Boolean
    Public Property AceptaMermas As Boolean
    Public Property AceptaPrecioMargen As Boolean
    Public Property AceptaPrecios As Boolean
    Public Property AceptaCompras As Boolean
    ''' <summary>
    ''' CompraTipo and MuestraExistencia carry defaults that apply whenever the code filling the
    ''' object does not set them.
    ''' </summary>
    Public Property CompraTipo As String = "CE0104"
    Public Property MuestraExistencia As Boolean = True
End Class

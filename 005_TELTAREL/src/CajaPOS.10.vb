' Data-transfer classes with no behaviour that carry cash-register session facts to and from
' callers: a fund notice, a shift-validity result, test-register choices, and the request and
' result of preparing a test register. Each string property starts as an empty string rather than
' Nothing.
Option Explicit On
Imports Npgsql

#Region "MODELOS para BBDD"

Public Class AvisoFondoDTO
    Public Property CajaSesionId As Long
    Public Property Sugerir As Boolean
    Public Property Fondo As Decimal
    Public Property FondoRetirado As Boolean
    Public Property Pendiente As Boolean
    Public Property HoraCierre As String = "" ' HH:mm
    Public Property Desde As String = ""      ' ISO o legible
    Public Property Caja As String = ""
    Public Property Mensaje As String = ""
End Class

Public Class VigenciaTurnoDTO
    Public Property CajaSesionId As Long
    Public Property Vencido As Boolean
    ''' <summary>
    ''' This is nullable, so a missing opening time stays Nothing instead of DateTime.MinValue.
    ''' Check HasValue before using it.
    ''' </summary>
    Public Property FechaApertura As DateTime?
    Public Property CruzaDia As Boolean
    Public Property HorasMaximas As Integer
    Public Property Caja As String = ""
    Public Property Mensaje As String = ""
End Class

Public Class CajaPruebaOpcionDTO
    Public Property CajaId As Integer
    Public Property SucursalId As Integer
    Public Property Sucursal As String = ""
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property Grupo As String = ""
    Public Property Concede As String = ""
    Public Property AbiertaPor As String = ""
End Class

Public Class PrepararCajaPruebaRequestDTO
    Public Property CajaId As Integer
    Public Property UsuarioId As Integer
End Class

Public Class CajaPruebaListaDTO
    ''' <summary>
    ''' Session ids are Long here, while the register and branch ids are Integer, the same as in the
    ''' other classes above.
    ''' </summary>
    Public Property CajaSesionId As Long
    Public Property CajaId As Integer
    Public Property SucursalId As Integer
    Public Property Mensaje As String = ""
End Class

#End Region

' Declares plain request and response shapes for supervisor assignment, photo upload, single text
' values, period ranges, payroll runs, concept authorization, attendance justifications,
' deferrals, loan payments and restructuring, and eligibility exceptions. None of these classes
' contain behaviour; all state lives in auto-properties with language defaults except where an
' initializer is given. The SYSLIB0014 warning is suppressed here and restored at the end, so the
' suppression covers only this file's declarations.
#Disable Warning SYSLIB0014 ' El tipo o miembro quedó anticuado.
Imports System.Console
Imports System.Data.Common
Imports System.Net.Http.Json
Imports System.Reflection
Imports System.Text.Json
Imports System.Web
Imports TELTAREL.Core.Modelos
Imports Microsoft.Data.Sqlite

Partial Public Module ClienteApi

End Module

' DTOs locales para requests/responses
Friend Class JefeRequestDTO
    Public Property Id As Integer
    Public Property EmpleadoId As Integer
    Public Property SucursalId As Integer
    ''' <summary>
    ''' New requests start active because of this initializer; a caller must set it to False
    ''' explicitly to send an inactive record.
    ''' </summary>
    Public Property Activo As Boolean = True
End Class

Friend Class FotoRequestDTO
    ''' <summary>
    ''' Binary content travels as Base64 text, so the sender must encode it before assignment.
    ''' </summary>
    Public Property ContenidoBase64 As String
End Class

Friend Class TextoResponseDTO
    Public Property Valor As String
End Class

''' <summary>
''' Public, unlike the Friend request classes around it, so code outside this assembly can also
''' build or read it.
''' </summary>
Public Class RangoPeriodoDTO
    Public Property TipoPeriodo As String
    Public Property DiaInicioSemana As Integer
    Public Property FechaInicio As DateTime
    Public Property FechaFin As DateTime
    ''' <summary>
    ''' Defaults to True, so a freshly created range asks for adjustment unless the caller turns it
    ''' off.
    ''' </summary>
    Public Property Ajusta As Boolean = True
    Public Property PeriodoDefaultId As Integer
End Class

' DTOs auxiliares para requests de nómina
Friend Class MotivoRequestDTO
    Public Property Motivo As String
End Class

Friend Class PrenominaRequestDTO
    Public Property PeriodoId As Integer
    Public Property SucursalId As Integer
    Public Property FechaInicio As DateTime
    Public Property FechaFin As DateTime
    Public Property Cerrar As Boolean
    ''' <summary>
    ''' Not initialized, so it stays Nothing until assigned; any reader must handle Nothing as well
    ''' as an empty list.
    ''' </summary>
    Public Property Fuentes As List(Of FuentePagoNominaDTO)
End Class

Friend Class AutorizarConceptoRequestDTO
    Public Property EmpleadoId As Integer
    Public Property ConceptoId As Integer
    Public Property FechaInicio As DateTime
    Public Property FechaFin As DateTime
    Public Property Nota As String
End Class

' DTOs auxiliares para requests de asistencia/justificaciones
Friend Class JustificacionRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Fecha As DateTime
    Public Property Tipo As String
    Public Property Observaciones As String
End Class

Friend Class DiferirRequestDTO
    Public Property EmpleadoId As Integer
    Public Property PeriodoId As Integer
    Public Property SucursalId As Integer
    Public Property FechaInicio As DateTime
    Public Property FechaFin As DateTime
    Public Property Motivo As String
End Class

' DTOs auxiliares para requests de préstamos
Friend Class AbonoPrestamoRequestDTO
    Public Property Fecha As DateTime
    Public Property Importe As Decimal
    Public Property Referencia As String
    Public Property Observaciones As String
End Class

Friend Class ReestructurarPrestamoRequestDTO
    ''' <summary>
    ''' Nullable, so a request can omit the period entirely; Nothing stays distinct from a period id
    ''' of 0.
    ''' </summary>
    Public Property PeriodoId As Integer?
    Public Property Periodicidad As String
    Public Property NuevoDescuento As Decimal
    Public Property AbonoExtra As Decimal
    Public Property Sobreprestamo As Decimal
    Public Property Motivo As String
End Class

Friend Class ExcepcionElegibilidadRequestDTO
    Public Property EmpleadoId As Integer
    Public Property Entidad As String
    Public Property Motivo As String
End Class
'Modulo principal, donde se dectarán las clases necesarias y se conecta con la API del servidor.
#Enable Warning SYSLIB0014 ' El tipo o miembro quedó anticuado.

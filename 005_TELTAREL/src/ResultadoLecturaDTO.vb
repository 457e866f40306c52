''' <summary>
''' Carries one reading's number, timestamp, mark type, clock and outcome text; the employee names
''' start as "SIN NOMBRE" and "NO HOMOLOGADO" until assigned.
''' </summary>
Public Class ResultadoLecturaDTO
    Public Property NumeroChecada As String
    Public Property FechaHora As DateTime
    Public Property TipoMarca As Integer
    Public Property Reloj As String
    Public Property EmpleadoChecador As String = "SIN NOMBRE"
    Public Property EmpleadoHomologado As String = "NO HOMOLOGADO"
    Public Property Resultado As String
    Public Property Mensaje As String = ""
End Class

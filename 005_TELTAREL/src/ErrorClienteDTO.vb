' Carries four text properties, each starting as an empty string rather than Nothing.
Option Strict On
Option Explicit On

Public Class ErrorClienteDTO
    Public Property Version As String = ""
    Public Property Equipo As String = ""
    Public Property Pantalla As String = ""
    Public Property Detalle As String = ""
End Class

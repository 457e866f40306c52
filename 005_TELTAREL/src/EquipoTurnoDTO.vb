''' <summary>
''' Plain data holder; new instances start with empty Equipo and Desde and Modo "LIBRE".
''' </summary>
Public Class EquipoTurnoDTO
    Public Property EsEsteEquipo As Boolean
    Public Property SinEquipo As Boolean
    Public Property Equipo As String = ""
    Public Property Desde As String = ""
    Public Property Modo As String = "LIBRE"
End Class

''' <summary>
''' Pairs an integer Id with a Nombre text; no logic.
''' </summary>
Public Class CajeroResumenDTO
    Public Property Id As Integer
    Public Property Nombre As String
End Class

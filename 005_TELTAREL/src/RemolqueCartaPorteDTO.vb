''' <summary>
''' One trailer entry, holding Subtipo and Placa, both empty by default.
''' </summary>
Public Class RemolqueCartaPorteDTO
    Public Property Subtipo As String = ""
    Public Property Placa As String = ""
End Class

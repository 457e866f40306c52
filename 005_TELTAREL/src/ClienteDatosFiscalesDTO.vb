''' <summary>
''' Carries a client's fiscal data as settable properties with no logic, tied to a client by the
''' integer ClienteId.
''' </summary>
Public Class ClienteDatosFiscalesDTO
    Public Property ClienteId As Integer
    Public Property Rfc As String
    Public Property Curp As String
    Public Property RazonSocial As String
    Public Property RegimenFiscal As String
    Public Property CpFiscal As String
    Public Property UsoCfdiDefault As String
    Public Property Email As String
End Class

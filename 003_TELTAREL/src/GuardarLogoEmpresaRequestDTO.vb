Namespace TELTAREL
    ''' <summary>Request para guardar el logo de una empresa.</summary>
    Public Class GuardarLogoEmpresaRequestDTO
        Public Property EmpresaId As Integer
        ''' <summary>
        ''' JSON binding reads this from a base64 string into bytes.
        ''' </summary>
        Public Property Contenido As Byte()
    End Class
End Namespace

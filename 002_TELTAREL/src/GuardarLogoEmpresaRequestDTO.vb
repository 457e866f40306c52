''' <summary>
''' Friend request carrying raw byte content; Contenido defaults to Nothing.
''' </summary>
Friend Class GuardarLogoEmpresaRequestDTO
    Public Property EmpresaId As Integer
    Public Property Contenido As Byte()
End Class

''' <summary>
''' Request and response carriers with only properties and no behaviour; every class is Friend, so
''' only code in the same assembly can build or read them, and unset members keep their Visual Basic
''' defaults.
''' </summary>
Friend Class NombreCortoRequestDTO
    Public Property NombreCorto As String
End Class

Friend Class AsignarIvaPorLineaRequestDTO
    ''' <summary>
    ''' The list starts as Nothing unless a caller assigns one; no empty list is created here.
    ''' </summary>
    Public Property LineaIds As List(Of Integer)
    Public Property ImpuestoId As Integer
    Public Property SoloSinIva As Boolean
End Class

Friend Class FilasAfectadasResponseDTO
    Public Property Filas As Integer
End Class

Friend Class AplicarImpuestosFamiliaRequestDTO
    Public Property SoloSinImpuesto As Boolean
End Class

Friend Class ImpuestosFamiliaResponseDTO
    Public Property Iva As Integer
    Public Property Ieps As Integer
    Public Property Desactivados As Integer
    Public Property Reactivados As Integer
End Class

Friend Class GenerarNombresCortosRequestDTO
    Public Property SoloVacios As Boolean
End Class

Friend Class NombresCortosResponseDTO
    Public Property Escritos As Integer
    Public Property SinCambio As Integer
    Public Property Duplicados As Integer
End Class

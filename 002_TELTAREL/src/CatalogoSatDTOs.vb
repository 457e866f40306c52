''' <summary>
''' Two carriers: a Friend request holding one string, and a Public result that code outside the
''' assembly can read.
''' </summary>
Friend Class ActualizarCatalogoSatRequestDTO
    Public Property UrlDirecta As String
End Class

Public Class ActualizarCatalogoSatResultado
    Public Property Exitoso As Boolean
    Public Property Mensaje As String
    Public Property ClavesCargadas As Integer
    Public Property ArchivoUrl As String
End Class

''' <summary>
''' Define un campo personalizado de un catalogo: su nombre, la etiqueta que se
''' muestra y si es requerido.
''' </summary>
Public Class CatalogoCampo
    Public Property Nombre As String
    Public Property Etiqueta As String
    Public Property Requerido As Boolean

    Public Sub New(nombre As String, etiqueta As String, Optional requerido As Boolean = False)
        Me.Nombre = nombre
        Me.Etiqueta = etiqueta
        Me.Requerido = requerido
    End Sub
End Class

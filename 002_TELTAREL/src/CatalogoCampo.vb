''' <summary>
''' Un campo de los formularios simples: que columna guarda, como se etiqueta
''' y si es obligatorio.
''' </summary>
Public Class CatalogoCampo
    Public Property Nombre As String
    Public Property Etiqueta As String
    Public Property Requerido As Boolean

    ''' <summary>
    ''' requerido defaults to False, so a field is optional unless stated.
    ''' </summary>
    Public Sub New(nombre As String, etiqueta As String, Optional requerido As Boolean = False)
        Me.Nombre = nombre
        Me.Etiqueta = etiqueta
        Me.Requerido = requerido
    End Sub
End Class

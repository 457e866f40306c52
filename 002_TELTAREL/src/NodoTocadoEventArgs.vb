''' <summary>
''' Immutable event data that carries three strings, a Boolean flag and a Point; the constructor
''' writes each value into its auto-property's backing field once, and handlers can only read them
''' afterward.
''' </summary>
Public Class NodoTocadoEventArgs
    Inherits EventArgs

    Public ReadOnly Property Llave As String
    Public ReadOnly Property Clase As String
    Public ReadOnly Property Titulo As String
    Public ReadOnly Property TieneAcreedor As Boolean
    Public ReadOnly Property Punto As Point

    Public Sub New(ByVal llave As String, ByVal clase As String, ByVal titulo As String, ByVal tieneAcreedor As Boolean, ByVal punto As Point)
        _Llave = llave
        _Clase = clase
        _Titulo = titulo
        _TieneAcreedor = tieneAcreedor
        _Punto = punto
    End Sub

End Class

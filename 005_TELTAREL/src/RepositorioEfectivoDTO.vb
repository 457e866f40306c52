''' <summary>
''' Describes a repository record: id, plus code, name, type, Responsable and Acreedor strings that
''' all default to empty, and an EsDestinoDelCorte flag.
''' </summary>
Public Class RepositorioEfectivoDTO

    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property Tipo As String = ""
    Public Property Responsable As String = ""
    Public Property Acreedor As String = ""
    Public Property EsDestinoDelCorte As Boolean

End Class

''' <summary>
''' Holds an id, key, name, eight Boolean flags and an optional concept id. New instances start with
''' AfectaAsistencia, RequiereAutorizacion and Activo set to True, the other flags False, and
''' ConceptoId set to Nothing.
''' </summary>
Public Class RhIncidenciaTipoDTO
    Public Property Id As Integer
    Public Property Clave As String
    Public Property Nombre As String
    Public Property AfectaAsistencia As Boolean = True
    Public Property ConGoceSueldo As Boolean
    Public Property CuentaComoDiaLaborado As Boolean
    Public Property DescuentaSeptimoDia As Boolean
    Public Property RequiereAutorizacion As Boolean = True
    Public Property RequiereDocumento As Boolean
    Public Property AfectaImss As Boolean
    Public Property ConceptoId As Integer?
    Public Property Activo As Boolean = True
End Class

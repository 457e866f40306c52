''' <summary>
''' Carries one link definition that pairs a source company and document type with a destination
''' company, document type and counterpart. The display-name fields default to empty strings, and
''' nothing in this class fills them.
''' </summary>
Public Class EnlaceEmpresaDTO
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property EmpresaOrigenId As Integer
    Public Property TipoDocumentoOrigenId As Integer
    ''' <summary>
    ''' Nullable, unlike ContraparteDestinoId, so the source counterpart can be left unset, while
    ''' the destination counterpart always holds an integer (zero by default).
    ''' </summary>
    Public Property ContraparteOrigenId As Integer?
    Public Property EmpresaDestinoId As Integer
    Public Property TipoDocumentoDestinoId As Integer
    Public Property ContraparteDestinoId As Integer
    Public Property Modo As String = "BORRADOR"
    Public Property AlmacenDestinoId As Integer?
    Public Property Observaciones As String = ""
    Public Property Activo As Boolean = True
    Public Property EsquemaDestino As String = ""
    Public Property DestinoPorConfirmar As Boolean

    ' Enriquecidos
    Public Property EmpresaOrigenNombre As String = ""
    Public Property TipoOrigenNombre As String = ""
    Public Property ContraparteOrigenNombre As String = ""
    Public Property EmpresaDestinoNombre As String = ""
    Public Property TipoDestinoNombre As String = ""
    Public Property ContraparteDestinoNombre As String = ""
End Class

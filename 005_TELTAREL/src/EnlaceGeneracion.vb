''' <summary>
''' Data carriers for generating linked documents. A pending entry tracks one source document
''' against a link, along with its state and message. An option pairs an id with text, Genero and a
''' schema. A result reports success, a message and any destination id.
''' </summary>
Public Class EnlacePendienteDTO
    Public Property Id As Long
    Public Property EnlaceId As Integer
    Public Property EnlaceNombre As String = ""
    Public Property DocumentoOrigenId As Long
    Public Property DocumentoOrigenFolio As String = ""
    Public Property DocumentoOrigenTipo As String = ""
    Public Property EmpresaOrigenNombre As String = ""
    Public Property EmpresaDestinoNombre As String = ""
    Public Property TipoDestinoNombre As String = ""
    ''' <summary>
    ''' Nullable, so a pending entry can exist before any destination document does; ProcesadoEn is
    ''' nullable for the same reason.
    ''' </summary>
    Public Property DocumentoDestinoId As Long?
    Public Property DocumentoDestinoFolio As String = ""
    Public Property Estado As String = ""
    Public Property Mensaje As String = ""
    Public Property RenglonesSinResolver As Integer
    Public Property Fecha As DateTime
    Public Property ProcesadoEn As DateTime?
    ' El esquema bajo el cual se creo el pendiente (para identificar donde se genero el documento)
    Public Property EsquemaDestino As String = ""
End Class

Public Class OpcionEnlaceDTO
    Public Property Id As Integer
    Public Property Texto As String = ""
    Public Property Genero As String = ""
    Public Property Esquema As String = ""
End Class

Public Class GenerarEnlaceResultadoDTO
    Public Property Exito As Boolean
    Public Property Mensaje As String = ""
    ''' <summary>
    ''' Nullable, so a result can report Exito and Mensaje without carrying a destination document
    ''' id.
    ''' </summary>
    Public Property DocumentoDestinoId As Long?
End Class

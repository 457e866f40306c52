''' <summary>
''' Plain data holders for document orders, with properties only and no behavior: a request with
''' document, user, reason, lines and form, a remote order that adds a uid, type and central user,
''' uid-only payloads, and a listing row with state, result document and timestamps.
''' </summary>
Public Class OrdenDocumentoRemotaDTO
    Public Property Uid As String = ""
    Public Property Tipo As String = ""
    Public Property DocumentoId As Long
    Public Property Motivo As String = ""
    ''' <summary>
    ''' Forma has no default, so it stays Nothing while the strings around it start empty.
    ''' </summary>
    Public Property Forma As String
    Public Property Lineas As New List(Of LineaDevolucionDTO)

    Public Property CentralUsuarioId As Integer
    Public Property CentralUsuarioNombre As String = ""
End Class

Public Class OrdenDocumentoRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    ''' <summary>
    ''' Unlike the remote DTO, Lineas here is Nothing until assigned.
    ''' </summary>
    Public Property Lineas As List(Of LineaDevolucionDTO)
    Public Property Forma As String
End Class

Public Class OrdenDocumentoReenviarDTO
    Public Property Uid As String = ""
End Class

Public Class OrdenDocumentoCreadaDTO
    Public Property Uid As String = ""
End Class

Public Class OrdenDocumentoFilaDTO
    Public Property Uid As String = ""
    Public Property Tipo As String = ""
    Public Property Sitio As String = ""
    Public Property DocumentoId As Long
    Public Property Folio As String = ""
    Public Property Resumen As String = ""
    Public Property Motivo As String = ""
    Public Property Estado As String = ""
    Public Property Detalle As String
    Public Property MensajeDinero As String
    ''' <summary>
    ''' DocumentoResultadoId and AplicadoEn are nullable and may stay unset.
    ''' </summary>
    Public Property DocumentoResultadoId As Long?
    Public Property CreadoPor As String = ""
    Public Property CreadoEn As DateTime
    Public Property AplicadoEn As DateTime?
End Class

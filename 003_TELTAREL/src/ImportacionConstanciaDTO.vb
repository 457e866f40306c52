' Holds a request that carries a PDF as a base64 string and a response that carries fields read
' from it. Every response string starts as "" and both lists start empty, so a new instance has no
' null members.
Namespace TELTAREL
Public Class LeerConstanciaRequestDTO
    Public Property PdfBase64 As String
End Class

Public Class LeerConstanciaResponseDTO
    Public Property Rfc As String = ""
    Public Property Curp As String = ""
    ''' <summary>
    ''' Left False unless set, so an unset value reads as not a natural person.
    ''' </summary>
    Public Property EsPersonaFisica As Boolean
    Public Property NombreCompleto As String = ""
    ''' <summary>
    ''' Starts as an empty list, so callers can Add without a null check.
    ''' </summary>
    Public Property RegimenesActivos As List(Of String) = New List(Of String)
    Public Property RegimenClave As String = ""
    Public Property CodigoPostal As String = ""
    Public Property TipoVialidad As String = ""
    Public Property NombreVialidad As String = ""
    Public Property NumeroExterior As String = ""
    Public Property NumeroInterior As String = ""
    Public Property Direccion As String = ""
    Public Property Colonia As String = ""
    Public Property Localidad As String = ""
    Public Property Municipio As String = ""
    Public Property EntidadFederativa As String = ""
    Public Property Correo As String = ""
    Public Property Telefono As String = ""
    ''' <summary>
    ''' Warnings list is created empty, so it serializes as [] when nothing is added.
    ''' </summary>
    Public Property Advertencias As List(Of String) = New List(Of String)
End Class
End Namespace

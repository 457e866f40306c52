' Declares plain data-transfer classes with no behavior: retention capture payloads and a
' success-or-error result nested in the module, plus a notice about unstamped documents with one
' entry per document at namespace level.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.Versioning
Imports Npgsql
Imports UglyToad.PdfPig

Partial Public Module FacturacionElectronicaPos

    ''' <summary>
    ''' Retención capturada: total, detalle y motivo.
    ''' </summary>
    Public Class RetencionCapturaDTO
        Public Property Total As Decimal
        ''' <summary>
        ''' Starts as an empty list, so detail lines can be added without a null check.
        ''' </summary>
        Public Property Detalle As New List(Of String)
        Public Property Motivo As String = ""
    End Class

    ''' <summary>
    ''' Petición del frontend al capturar retenciones por renglón: el cliente y los renglones capturados.
    ''' </summary>
    Partial Public Class RetencionCapturaRequestDTO
        Public Property ClienteId As Integer?
        ''' <summary>
        ''' Has no initializer, so it stays Nothing unless the request supplies it.
        ''' </summary>
        Public Property Renglones As List(Of RetencionCapturaRenglonDTO)
    End Class

    Public Class ResultadoCsdDTO
        Public Property Exitoso As Boolean
        Public Property MensajeError As String
    End Class

End Module

Public Class AvisoSinTimbrarDTO
    Public Property Cantidad As Integer
    Public Property Mensaje As String = ""
    ''' <summary>
    ''' Starts empty, and Cantidad is not derived from it, so the two must be kept consistent by
    ''' whoever fills them.
    ''' </summary>
    Public Property Documentos As New List(Of AvisoSinTimbrarDocDTO)
End Class

Public Class AvisoSinTimbrarDocDTO
    Public Property DocumentoId As Long
    Public Property Folio As String = ""
    Public Property Cliente As String = ""
    Public Property Motivo As String = ""
End Class

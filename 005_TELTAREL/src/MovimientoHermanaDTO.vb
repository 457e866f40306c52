''' <summary>
''' Holds one movement row: its Direccion, its own Id and Esquema, the origin document's identifiers
''' and status, the generated document's folio, type and status, a line count, and resolution
''' fields. Every String property starts as an empty string rather than Nothing. Only ResueltoEn is
''' Nullable and stays Nothing until set, while Id, OrigenDocumentoId, Total, Renglones and CreadoEn
''' start at their type defaults.
''' </summary>
Public Class MovimientoHermanaDTO
    Public Property Direccion As String = ""
    Public Property Id As Int64
    Public Property Esquema As String = ""
    Public Property Clase As String = ""
    Public Property ClaseTexto As String = ""
    Public Property OtraEmpresa As String = ""
    Public Property OrigenEsquema As String = ""
    Public Property OrigenDocumentoId As Int64
    Public Property OrigenFolio As String = ""
    Public Property OrigenTipo As String = ""
    Public Property OrigenEstatus As String = ""
    Public Property Total As Decimal
    Public Property Estado As String = ""
    Public Property CreadoEn As Date
    Public Property ResueltoPor As String = ""
    Public Property ResueltoEn As Nullable(Of Date)
    Public Property Motivo As String = ""
    Public Property GeneradoFolio As String = ""
    Public Property GeneradoTipo As String = ""
    Public Property GeneradoEstatus As String = ""
    Public Property ReferenciaFolio As String = ""
    Public Property Renglones As Integer
    Public Property PermisoResolver As String = ""
End Class

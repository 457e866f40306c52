''' <summary>
''' Holds one entry as settable properties with no behavior: origin identifiers, optional supplier
''' and warehouse ids beside their text names, a total, a line count, a state and resolution fields.
''' Every String property starts as an empty string rather than Nothing. The Nullable ids,
''' DocumentoGeneradoId and ResueltoEn stay Nothing until assigned.
''' </summary>
Public Class BandejaHermanaDTO
    Public Property Id As Int64
    Public Property Clase As String = ""
    Public Property OrigenEsquema As String = ""
    Public Property OrigenEmpresa As String = ""
    Public Property OrigenDocumentoId As Int64
    Public Property OrigenFolio As String = ""
    Public Property OrigenTipo As String = ""
    Public Property ProveedorId As Nullable(Of Integer)
    Public Property Proveedor As String = ""
    Public Property AlmacenId As Nullable(Of Integer)
    Public Property Almacen As String = ""
    Public Property Total As Decimal
    Public Property Renglones As Integer
    Public Property Estado As String = ""
    Public Property DocumentoGeneradoId As Nullable(Of Int64)
    Public Property DocumentoGeneradoFolio As String = ""
    Public Property ResueltoPor As String = ""
    Public Property ResueltoEn As Nullable(Of Date)
    Public Property Motivo As String = ""
    Public Property CreadoEn As Date
End Class

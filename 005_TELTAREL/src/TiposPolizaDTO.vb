''' <summary>
''' Two plain classes carry values as public auto-properties with no logic or validation; a line
''' object refers to a document type only through its integer TipoDocumentoId.
''' </summary>
Public Class TipoDocumentoGuardarDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Genero As String
    Public Property Naturaleza As String
    Public Property AfectaInventario As Boolean
    Public Property AfectaCaja As Boolean
    Public Property AfectaContabilidad As Boolean
    Public Property AfectaCxcCxp As Boolean
    Public Property AfectaApartados As Boolean
    Public Property RequiereDocumentoReferencia As Boolean
    Public Property RequiereAutorizacion As Boolean
    Public Property ProcesoNegocio As String
    ''' <summary>
    ''' Nullable, so this can stay Nothing when unset, unlike the plain Integer fields, which
    ''' default to 0.
    ''' </summary>
    Public Property OrdenProceso As Integer?
    Public Property Activo As Boolean
    Public Property ModuloCodigo As String
End Class
Public Class LineaPolizaGuardarDTO
    ''' <summary>
    ''' Only an integer key; nothing here checks it against an Id of TipoDocumentoGuardarDTO.
    ''' </summary>
    Public Property TipoDocumentoId As Integer
    Public Property CuentaContableId As Integer
    Public Property Naturaleza As String
    Public Property OrigenMonto As String
    Public Property Concepto As String
    Public Property Orden As Integer 
End Class

Option Strict On
Option Explicit On

''' <summary>
''' Holds a document type's flags and process data. It has no behavior of its own beyond
''' SeTimbraAlGuardar.
''' </summary>
Public Class TipoDocumentoInfo
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Genero As String
    Public Property Naturaleza As String
    Public Property AfectaInventario As Boolean
    Public Property AfectaCaja As Boolean
    Public Property AfectaContabilidad As Boolean
    Public Property AfectaCxCCxP As Boolean
    Public Property AfectaApartados As Boolean
    Public Property RequiereDocumentoReferencia As Boolean
    Public Property ProcesoNegocio As String
    Public Property OrdenProceso As Integer?
    ''' <summary>Hay que autorizarlo.</summary>
    Public Property RequiereAutorizacion As Boolean
    ''' <summary>
    ''' Hay que confirmarlo para poder referenciarlo desde otro documento.
    ''' </summary>
    Public Property RequiereConfirmacionParaReferenciar As Boolean

    ''' <summary>
    ''' Indica, segun su codigo, si el comprobante se timbra al guardar.
    ''' </summary>
    Public ReadOnly Property SeTimbraAlGuardar As Boolean
        Get
            ' Computed on every read from Codigo and never stored, so changing Codigo changes the
            ' result.
            Return TiposDocumento.SeTimbraAlGuardar(Codigo)
        End Get
    End Property
End Class

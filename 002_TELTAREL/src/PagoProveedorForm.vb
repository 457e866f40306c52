''' <summary>
''' Pago a proveedor: la captura de CobroTerceroForm del lado del proveedor (los documentos que se le
''' deben, de donde sale el dinero, POST /api/cxp/pago). Puede abrirse con el proveedor elegido y
''' algunos de sus documentos ya marcados.
''' </summary>
Public Class PagoProveedorForm
    Inherits CobroTerceroForm

    Public Sub New()
        MyBase.New(True, 0, Nothing)
    End Sub

    Public Sub New(proveedorId As Integer, Optional marcar As IEnumerable(Of Long) = Nothing)
        MyBase.New(True, proveedorId, marcar)
    End Sub

End Class

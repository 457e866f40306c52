''' <summary>
''' La compra de la caja y de los escritorios tactiles: la captura de DocumentoCompraForm con letra
''' y botones grandes, ligada al turno de caja cuando la caja acepta compras, con el almacen de
''' llegada ya elegido y, sin permiso de articulos, sin ver costos.
''' </summary>
Public Class CompraTactilForm
    Inherits DocumentoCompraForm

    Public Sub New(cajaSesionId As Long?, tipoCodigo As String, Optional almacenId As Integer? = Nothing, Optional verCostos As Boolean = True)
        MyBase.New(tipoCodigo, cajaSesionId, almacenId, verCostos)
        Font = New Font("Segoe UI", 11.0!)
        btnGuardar.Font = New Font("Segoe UI", 12.0!, FontStyle.Bold)
        WindowState = FormWindowState.Maximized
    End Sub

End Class

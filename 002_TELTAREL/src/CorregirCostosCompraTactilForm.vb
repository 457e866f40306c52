''' <summary>
''' La correccion de costos de compra de los escritorios tactiles: la misma de
''' CorregirCostosCompraForm, con letra grande, empezando por el folio de la compra.
''' </summary>
Public Class CorregirCostosCompraTactilForm
    Inherits CorregirCostosCompraForm

    Public Sub New()
        MyBase.New(0L)
        Font = New Font("Segoe UI", 11.0!)
        WindowState = FormWindowState.Maximized
    End Sub

End Class

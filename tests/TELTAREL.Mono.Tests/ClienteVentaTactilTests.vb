' The touch point of sale is driven through its Qa hooks and charge-panel handlers, in the order a
' cashier would use them: pick warehouse 1, add articles, open the charge, choose cash, type the
' amount received, compute change and confirm. No modal window is involved, so no timer is needed.
Imports System.Reflection
Imports System.Windows.Forms

' 002: the touch point of sale (VentaTactilForm) on the built server: two articles to the cart,
' charged in cash; the sale lands in ven_documentos with its two lines.
Public Class ClienteVentaTactilTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, True)
    End Sub

    <Fact>
    Public Sub Tactil_DosArticulosCobradosEnEfectivo()
        TurnoAbiertoEnCaja1()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim ids As New List(Of Integer)
        For Each c In {"A", "B"}
            Dim id = ArticuloConPrecio(c & sufijo, 40D)
            ids.Add(id)
        Next
        ' The cash payment form with the lowest empresa_id is taken when several companies define
        ' EFE.
        Dim efe = CInt(servidor.Consultar("SELECT id FROM cat_formas_pago WHERE codigo = 'EFE' ORDER BY empresa_id LIMIT 1"))
        Dim antes = CLng(servidor.Consultar("SELECT COUNT(*) FROM ven_documentos"))
        Using f As New TELTAREL.VentaTactilForm()
            f.Show()
            Application.DoEvents()
            Llamar(f, "QaUsarAlmacen", 1)
            ' Two of A and one of B at 40 make 120, below the 500 typed as received.
            Llamar(f, "QaAgregar", ids(0), 2D)
            Llamar(f, "QaAgregar", ids(1), 1D)
            Llamar(f, "AbrirCobro")
            ' A new Button stands in as the sender that a click would pass.
            Llamar(f, "ElegirFormaPago", New Button(), efe, "EFE", "Efectivo")
            Campo(Of TextBox)(f, "txtCbRecibido").Text = "500"
            Llamar(f, "CalcularCambio")
            Llamar(f, "ConfirmarCobro")
        End Using
        Assert.Equal(antes + 1, CLng(servidor.Consultar("SELECT COUNT(*) FROM ven_documentos")))
        Dim doc = CLng(servidor.Consultar("SELECT MAX(id) FROM ven_documentos"))
        ' Two detail rows means one row per article added.
        Assert.Equal(2L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM ven_documentos_detalle WHERE documento_id = {doc}")))
    End Sub
End Class

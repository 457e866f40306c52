''' <summary>
''' Compra directa (CE0104): la captura de DocumentoCompraForm con ese tipo. Desde una orden de
''' produccion llega con los faltantes ya armados y el tipo que se pide (pedido o compra).
''' </summary>
Public Class CompraForm
    Inherits DocumentoCompraForm

    Public Sub New()
        MyBase.New("CE0104")
    End Sub

    Public Sub New(lineas As List(Of LineaCompraDTO), tipoDocumentoCodigo As String)
        MyBase.New(tipoDocumentoCodigo)
        AddHandler Shown, Sub() AgregarLineas(lineas)
    End Sub

End Class

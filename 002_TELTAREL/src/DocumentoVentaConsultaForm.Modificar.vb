''' <summary>Modificar un documento abierto desde las consultas: una cotizacion o pedido de venta en
''' DocumentoVentaForm, un pedido de compra en DocumentoCompraForm; cada uno guarda sobre el mismo folio.</summary>
Partial Public Class DocumentoVentaConsultaForm

    ''' <summary>Abre la captura del documento para modificarlo; True si se guardo.</summary>
    Public Shared Function AbrirModificar(duena As IWin32Window, documentoId As Long, alGuardar As Action) As Boolean
        Dim doc = ClienteApi.ObtenerDocumentoParaConsulta(documentoId)
        If doc Is Nothing Then Return False
        Dim captura As Form
        Dim cargado As Boolean
        If doc.ProveedorId.HasValue Then
            Dim compra As New DocumentoCompraForm(doc.TipoCodigo)
            captura = compra
            cargado = compra.CargarParaModificar(documentoId)
        Else
            Dim venta As New DocumentoVentaForm(doc.TipoCodigo)
            captura = venta
            cargado = venta.CargarParaModificar(documentoId)
        End If
        Using captura
            If Not cargado Then Return False
            If captura.ShowDialog(duena) <> DialogResult.OK Then Return False
        End Using
        alGuardar?.Invoke()
        Return True
    End Function

End Class

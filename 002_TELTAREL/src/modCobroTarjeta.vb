''' <summary>
''' Cobro con tarjeta desde el punto de venta: pide en TarjetaPagoForm el banco emisor, la
''' autorizacion de la terminal y, si la caja tiene varias, la terminal; devuelve el pago listo
''' para la venta o Nothing si se cancelo.
''' </summary>
Public NotInheritable Class modCobroTarjeta

    Public Shared Function Cobrar(duena As IWin32Window, formaPagoNombre As String, formaPagoId As Integer, importe As Decimal,
                           cajaId As Integer?, cajaSesionId As Long?, referencia As String) As PagoDTO
        Using f As New TarjetaPagoForm(formaPagoNombre, importe, cajaId, formaPagoId)
            If f.ShowDialog(duena) <> DialogResult.OK Then Return Nothing
            Return New PagoDTO With {.FormaPagoId = formaPagoId, .Importe = importe, .Recibido = importe,
                                     .Referencia = If(String.IsNullOrWhiteSpace(f.Referencia), referencia, f.Referencia),
                                     .Banco = f.Banco, .BancoId = f.BancoId, .Terminal = f.Terminal, .TerminalId = f.TerminalId}
        End Using
    End Function

End Class

''' <summary>Los manejadores de la captura de documentos de venta que su armado engancha.</summary>
Partial Public Class DocumentoVentaForm

    ''' <summary>Codigo del tipo de documento elegido (el borrador se guarda con el).</summary>
    Private Function CodigoTipoSeleccionado() As String
        Return tipoActual?.Codigo
    End Function

    ''' <summary>La forma de pago cambia el cobro del documento y su metodo/forma SAT.</summary>
    Private Sub FormaPagoCambio()
        PintarCobro()
    End Sub

    Private Sub UsoCfdiBotonClic()
        ElegirUsoCfdi()
    End Sub

    ''' <summary>Precio por utilidad del renglon actual.</summary>
    Private Sub PrecioMargenClic()
        If grid.CurrentRow Is Nothing Then
            MessageBox.Show("Selecciona el renglon al que le pones precio por utilidad.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        AbrirPrecioPorMargen(grid.CurrentRow.Index)
    End Sub

    Private Sub CeldaActualCambio()
        PintarObsPartida()
    End Sub

    ''' <summary>El cajero eligio a mano el metodo o la forma SAT: ya no se cambian solos.</summary>
    Private Sub MarcarSatAMano()
        satElegidoAMano = True
        PintarSat()
    End Sub

End Class

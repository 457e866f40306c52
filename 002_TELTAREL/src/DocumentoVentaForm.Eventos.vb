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
        ' The grid row is mapped to its table row, so a sorted grid still prices the row shown.
        Dim drv = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        AbrirPrecioPorMargen(If(drv Is Nothing, -1, drv.Row.Table.Rows.IndexOf(drv.Row)))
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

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

    Protected Overrides Sub AgregarPorCodigo()
        AgregarArticulo1()
    End Sub

    Protected Overrides Sub Guardar(sender As Object, e As EventArgs)
        GuardarInterno()
    End Sub

    ''' <summary>
    ''' El articulo del codigo tecleado o, con la caja vacia, el que se elija en la busqueda; su cantidad,
    ''' unidad y costo se capturan en RenglonCompraTactilForm, que conoce su ultimo costo y su precio de venta.
    ''' </summary>
    Private Sub AgregarArticulo1()
        Dim texto = txtCodigo.Text.Trim()
        Try
            Dim articuloId = 0
            If texto = "" Then
                Using buscador As New BuscarArticuloForm(paraCompra:=True)
                    If buscador.ShowDialog(Me) = DialogResult.OK Then articuloId = buscador.SelectedArticuloId
                End Using
            Else
                articuloId = If(ClienteApi.BuscarArticuloExacto(texto, True), 0)
                If articuloId = 0 Then Avisar("No se encontro el articulo '" & texto & "'.", True)
            End If
            If articuloId <= 0 Then Return
            Dim sugerido = ClienteApi.ObtenerCostoSugeridoCompra(articuloId)
            Dim existencia = If(cboAlmacen.SelectedValue Is Nothing, CType(Nothing, Decimal?),
                                ClienteApi.ObtenerExistenciaDisponible(articuloId, Convert.ToInt32(cboAlmacen.SelectedValue)))
            Using renglon As New RenglonCompraTactilForm(ClienteApi.ObtenerInfoParaRenglonVenta(articuloId),
                                                         If(chkSinImpuestos.Checked, sugerido.Base, sugerido.Neto), existencia,
                                                         precioVentaBase:=ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, 1, 1D))
                If renglon.ShowDialog(Me) <> DialogResult.OK Then Return
                AgregarLineas({New LineaCompraDTO With {.ArticuloId = articuloId, .UnidadId = renglon.UnidadId,
                                                        .Cantidad = renglon.Cantidad, .CostoUnitario = renglon.Costo}})
            End Using
            txtCodigo.Clear()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>Guarda la compra como Guardar y, ya guardada, cierra la compra tactil para volver a la caja.</summary>
    Private Sub GuardarInterno()
        Dim renglones = tabla.Rows.Count
        MyBase.Guardar(btnGuardar, EventArgs.Empty)
        If renglones > 0 AndAlso tabla.Rows.Count = 0 Then Close()
    End Sub

End Class

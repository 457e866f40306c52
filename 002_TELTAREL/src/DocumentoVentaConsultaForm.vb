''' <summary>
''' Consulta de un documento (venta, compra, cotizacion...): su cabecera, renglones y pagos, solo
''' lectura, tal como los entrega GET /api/documentos/{id}/consulta.
''' </summary>
Public Class DocumentoVentaConsultaForm
    Inherits Form

    ''' <summary>
    ''' The layout is built before the fetch, so a failed read still shows the window with the error
    ''' in the header.
    ''' </summary>
    Public Sub New(documentoId As Long)
        Text = "Documento #" & documentoId
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(1000, 650)
        Dim cabecera As New Label With {.Dock = DockStyle.Top, .Height = 150, .Padding = New Padding(10), .Font = New Font("Segoe UI", 9.5F)}
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        Dim gridRenglones = NuevoGrid(UiHelpers.NuevaPestana(tabs, "Renglones"))
        Dim gridPagos = NuevoGrid(UiHelpers.NuevaPestana(tabs, "Pagos"))
        ' The tabs are added before the header, so the header docks to the top first and the tabs
        ' fill the remaining space.
        Controls.Add(tabs)
        Controls.Add(cabecera)
        TemaVisual.AplicarTema(Me)

        Dim d As DocumentoConsultaDTO
        Try
            d = ClienteApi.ObtenerJson(Of DocumentoConsultaDTO)($"/api/documentos/{documentoId}/consulta")
        Catch ex As Exception
            cabecera.Text = "No se pudo leer el documento: " & ex.Message
            Return
        End Try
        ' A null response leaves the empty layout and the numeric title.
        If d Is Nothing Then Return
        Text = d.TipoNombre & " " & d.FolioTexto
        ' The counterpart label defaults to "Cliente", and the UUID appears only when the document
        ' has one.
        cabecera.Text = String.Join(Environment.NewLine, {
            $"{d.TipoNombre} {d.FolioTexto}     {d.Fecha.ToString(FormatoPos.FormatoFechaHora)}     Estatus: {d.Estatus}",
            $"{If(d.EtiquetaContraparte, "Cliente")}: {d.ClienteNombre} {d.ClienteRfc}",
            $"Sucursal: {d.SucursalNombre}     Almacen: {d.AlmacenNombre}     Caja: {d.CajaTexto}     Usuario: {d.UsuarioNombre}",
            $"Forma de pago: {d.FormaPagoNombre}     Moneda: {d.MonedaCodigo}     {If(String.IsNullOrEmpty(d.CfdiUuid), "", "UUID: " & d.CfdiUuid)}",
            $"Subtotal: {FormatoPos.MonedaConSigno(d.Subtotal)}   Descuento: {FormatoPos.MonedaConSigno(d.DescuentoTotal)}   Impuestos: {FormatoPos.MonedaConSigno(d.ImpuestoTotal)}   Total: {FormatoPos.MonedaConSigno(d.Total)}   Saldo: {FormatoPos.MonedaConSigno(d.Saldo)}",
            If(d.Observaciones, "")})
        gridRenglones.DataSource = d.Renglones
        gridPagos.DataSource = d.Pagos
    End Sub

    Private Shared Function NuevoGrid(pestana As TabPage) As DataGridView
        ' Read-only and sized to content, with no row adding or deleting.
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        TemaVisual.EstilarGrid(grid)
        pestana.Controls.Add(grid)
        Return grid
    End Function

End Class

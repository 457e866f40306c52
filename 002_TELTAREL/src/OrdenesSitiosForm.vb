''' <summary>
''' Las ordenes que viajan entre sitios (traspasos, pedidos y demas movimientos capturados en otra
''' caja): de un sitio (su codigo) o de todos (""), con su estado, el error si no se pudo aplicar y el
''' documento que genero. Lee /api/sync/ordenes-remotas; una orden atorada se vuelve a mandar con
''' /api/sync/ordenes-remotas/{uid}/reenviar en el siguiente ciclo.
''' </summary>
Public Class OrdenesSitiosForm
    Inherits Form

    ''' <summary>
    ''' Trimmed site code. An empty value means all sites, and the comparison with each order's
    ''' Sitio ignores letter case.
    ''' </summary>
    Private ReadOnly sitio As String
    Private ReadOnly chkAbiertas As New CheckBox With {.Text = "Solo las que no se han aplicado", .Checked = True, .AutoSize = True}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Kept in the same order as the grid rows, so a row index points to its order in this list.
    ''' </summary>
    Private ordenes As New List(Of OrdenRemotaDTO)

    Public Sub New(codigoSitio As String)
        sitio = If(codigoSitio, "").Trim()
        Text = If(sitio = "", "Ordenes entre sitios", "Ordenes del sitio " & sitio)
        Width = 1200
        Height = 620
        StartPosition = FormStartPosition.CenterParent

        chkAbiertas.SetBounds(20, 16, 280, 24)
        Dim btnActualizar As New Button With {.Text = "Actualizar", .Left = 320, .Top = 12, .Width = 110, .Height = 30}
        Dim btnReenviar As New Button With {.Text = "Volver a mandar", .Left = 440, .Top = 12, .Width = 150, .Height = 30}
        For Each c In {("Sitio", "Sitio", 90), ("Tipo", "Tipo", 110), ("Almacen", "Almacen", 120), ("Resumen", "Que es", 260), ("Estado", "Estado", 90),
                       ("Capturo", "Capturo", 110), ("Creado", "Capturada", 120), ("Aplicado", "Aplicada", 120), ("Error", "Error", 220)}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        grid.SetBounds(20, 52, 1150, 470)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblEstado.SetBounds(20, 530, 1150, 40)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({chkAbiertas, btnActualizar, btnReenviar, grid, lblEstado})
        AddHandler btnActualizar.Click, Sub() Cargar()
        AddHandler chkAbiertas.CheckedChanged, Sub() Cargar()
        AddHandler btnReenviar.Click, AddressOf Reenviar

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            ' The checkbox value goes to the server, while the site filter is applied on the
            ' client to the returned list.
            ordenes = ClienteApi.ObtenerOrdenesRemotas(chkAbiertas.Checked).
                Where(Function(o) sitio = "" OrElse String.Equals(o.Sitio, sitio, StringComparison.OrdinalIgnoreCase)).ToList()
            ' The grid is rebuilt from scratch on every load, and the rows are added in the order
            ' of the ordenes list.
            grid.Rows.Clear()
            For Each o In ordenes
                Dim n = grid.Rows.Add(o.Sitio, o.Tipo, o.Almacen, o.Resumen, o.Estado, o.Capturo, o.CreadoEn.ToString("g"),
                                      If(o.AplicadoEn.HasValue, o.AplicadoEn.Value.ToString("g"), ""), o.Error)
                ' Rows with an error text are shown in red so that stuck orders stand out.
                If Not String.IsNullOrEmpty(o.Error) Then grid.Rows(n).DefaultCellStyle.ForeColor = Color.Firebrick
            Next
            Avisar($"{ordenes.Count} orden(es).", True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Reenviar(sender As Object, e As EventArgs)
        If grid.SelectedRows.Count = 0 Then
            Avisar("Elige la orden que quieres volver a mandar.", False)
            Return
        End If
        ' Because the rows were added in list order, the selected row's index selects the matching
        ' order.
        Dim o = ordenes(grid.SelectedRows(0).Index)
        ' An order that has already been applied is refused here without calling the server.
        If o.AplicadoEn.HasValue Then
            Avisar("Esa orden ya se aplico; no hay que volver a mandarla.", False)
            Return
        End If
        Try
            Dim r = ClienteApi.ReenviarOrdenRemota(o.Uid)
            ' The list is reloaded first, so the server's message replaces the count that Cargar
            ' writes to the label rather than being overwritten by it.
            Cargar()
            Avisar(If(r?.Mensaje, ""), True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green for success and red for errors; Cargar and Reenviar pass True only on success.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class

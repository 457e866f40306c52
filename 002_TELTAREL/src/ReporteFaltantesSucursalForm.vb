''' <summary>
''' Reporte de faltantes por punto de reorden: por sucursal (o todas), los articulos cuya
''' existencia llego a su punto de reorden, minimo o maximo, con la cantidad sugerida, la venta
''' diaria y los dias que alcanza (/api/reportes-inventario/faltantes-sucursal). Los agotados van
''' resaltados; la rejilla se imprime o se exporta.
''' </summary>
Public Class ReporteFaltantesSucursalForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.Name = "cboSucursal"}
    Private ReadOnly chkSoloAgotados As New CheckBox With {.Text = "Solo sin existencia", .AutoSize = True}
    Private ReadOnly grid As New DataGridView With {.Name = "gridFaltantes"}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}
    ''' <summary>
    ''' The last server result is kept here. Filtrar builds new views over it, so toggling the
    ''' checkbox never calls the server again.
    ''' </summary>
    Private datos As DataTable

    Public Sub New()
        Text = "Faltantes por punto de reorden"
        Width = 1250
        Height = 680
        StartPosition = FormStartPosition.CenterScreen

        ' The branch field is added straight onto the form, at the same height as the checkbox and
        ' buttons.
        UiHelpers.AgregarCampo(Me, "Sucursal", 12, 16, cboSucursal, 240)
        chkSoloAgotados.Location = New Point(370, 16)
        Dim btnConsultar As New Button With {.Text = "Consultar", .Name = "bConsultar", .Left = 530, .Top = 10, .Width = 110, .Height = 32}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Name = "bImprimir", .Left = 648, .Top = 10, .Width = 100, .Height = 32}
        Dim btnExcel As New Button With {.Text = "Excel", .Name = "bExcel", .Left = 756, .Top = 10, .Width = 90, .Height = 32}
        lblEstado.SetBounds(860, 16, 370, 24)
        modNominaUi.PrepararGrid(grid)
        grid.SetBounds(12, 50, 1210, 580)
        Controls.AddRange({chkSoloAgotados, btnConsultar, btnImprimir, btnExcel, lblEstado, grid})
        AddHandler btnConsultar.Click, Sub() Consultar()
        ' Toggling the checkbox only refilters data already loaded.
        AddHandler chkSoloAgotados.CheckedChanged, Sub() Filtrar()
        ' Both the printout and the Excel export use the branch combo's text as their subtitle.
        AddHandler btnImprimir.Click, Sub() modImpresionGrid.ImprimirGrid(grid, Text, cboSucursal.Text, Nothing, Nothing)
        AddHandler btnExcel.Click, Sub() modImpresionGrid.ExportarGridExcel(grid, Text, cboSucursal.Text, Nothing)
        ' The grid raises DataBindingComplete after each rebinding, so every Filtrar repaints the
        ' out-of-stock rows. Comparing Convert.ToString with "True" matches how a Boolean True
        ' converts to text.
        AddHandler grid.DataBindingComplete, Sub()
                                                 For Each f As DataGridViewRow In grid.Rows
                                                     If Convert.ToString(f.Cells("sin_existencia").Value) = "True" Then f.DefaultCellStyle.BackColor = Color.MistyRose
                                                 Next
                                             End Sub

        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 110),
            SelectorColumnasGrid.ColumnaVisible("almacen", "Almacen", 110),
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 90),
            SelectorColumnasGrid.ColumnaVisible("descripcion", "Articulo", 220),
            SelectorColumnasGrid.ColumnaVisible("existencia", "Existencia", 75),
            SelectorColumnasGrid.ColumnaVisible("punto_reorden", "Reorden", 70),
            SelectorColumnasGrid.ColumnaVisible("cantidad_sugerida", "Sugerido", 70),
            SelectorColumnasGrid.ColumnaVisible("venta_diaria", "Venta diaria", 80),
            SelectorColumnasGrid.ColumnaVisible("dias_alcanza", "Dias alcanza", 80),
            SelectorColumnasGrid.ColumnaOpcional("proveedor", "Proveedor", 150),
            SelectorColumnasGrid.ColumnaOpcional("minimo", "Minimo", 60),
            SelectorColumnasGrid.ColumnaOpcional("maximo", "Maximo", 60),
            SelectorColumnasGrid.ColumnaOpcional("limite_que_disparo", "Limite", 110),
            SelectorColumnasGrid.ColumnaOpcional("dias_sin_existencia", "Dias agotado", 80),
            SelectorColumnasGrid.ColumnaOpcional("observacion", "Observacion", 160))
        ' Failing to load branches only shows the message. The form still opens.
        Try
            modNominaUi.PoblarComboSucursales(cboSucursal, True)
            modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
        Catch ex As Exception
            lblEstado.Text = ex.Message
        End Try
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Consultar()
        Try
            Cursor = Cursors.WaitCursor
            Dim sucursal = modNominaUi.IdSeleccionado(cboSucursal)
            ' A branch id of 0 or less is sent as Nothing, which queries every branch.
            datos = ClienteApi.ObtenerFaltantesPorSucursal(If(sucursal > 0, sucursal, CType(Nothing, Integer?)))
            Filtrar()
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = ex.Message
        Finally
            ' The cursor is restored in Finally, even when the query fails.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Filtrar()
        ' Before the first Consultar there is no data, so the checkbox does nothing.
        If datos Is Nothing Then Return
        Dim vista As New DataView(datos)
        ' The filter applies only when the column exists. Otherwise every row stays visible even
        ' with the box checked.
        If chkSoloAgotados.Checked AndAlso datos.Columns.Contains("sin_existencia") Then vista.RowFilter = "sin_existencia = true"
        grid.DataSource = vista
        ' sin_existencia is hidden from the column selector but stays in the view, because the row
        ' coloring reads it.
        SelectorColumnasGrid.NuncaOfrecer(grid, {"sin_existencia"})
        lblEstado.ForeColor = Color.Black
        ' The count comes from the filtered view, so it matches the rows shown.
        lblEstado.Text = $"{vista.Count} articulo(s) por surtir."
    End Sub
End Class

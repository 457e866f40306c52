' Previews and applies the creation of article-supplier pairs taken from purchases made since a
' chosen date, optionally limited to one branch. When the form is shown, it loads the two saved
' option checkboxes and then runs a preview. Each result, whether preview or applied, fills a
' detail grid, a per-supplier grid and a summary label. Aplicar is enabled only after a preview
' that finds new pairs, and changing the date or branch disables it again until a new preview
' runs. Checkbox changes are saved to the server, and the cargandoCasillas flag keeps values being
' loaded or reverted from being written back.
Partial Public Class ProveedoresPorCompraForm
    Inherits Form

    Public Sub New()
        Text = "Regenerar proveedores por artículo desde las compras"
        ' The size is capped by the screen's working area minus 10, so on a 1366-pixel-wide screen
        ' the width becomes 1356 instead of 1500.
        Width = Math.Min(1500, Screen.PrimaryScreen.WorkingArea.Width - 10)
        Height = Math.Min(880, Screen.PrimaryScreen.WorkingArea.Height - 10)
        ' Each minimum is also capped by the actual size, so the minimum never exceeds the size
        ' just set.
        MinimumSize = New Size(Math.Min(760, Width), Math.Min(560, Height))
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        ' Loading the checkboxes and the first preview call the server, and they run once the
        ' window has appeared rather than inside the constructor.
        AddHandler Shown, Sub()
                              LeerCasillas()
                              Previa()
                          End Sub
    End Sub

    Private Sub Construir()
        Padding = New Padding(10)
        ' The default range covers the last year of purchases.
        dtpDesde.Value = Date.Today.AddYears(-1)
        Dim panelGrid As New GroupBox() With {
            .Text = "Pares artículo-proveedor encontrados en las compras",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8)
        }
        gridProv.Dock = DockStyle.Bottom
        gridProv.Height = 130
        For Each g In {grid, gridProv}
            g.ReadOnly = True
            g.AllowUserToAddRows = False
            g.RowHeadersVisible = False
            g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Next
        grid.Dock = DockStyle.Fill
        panelGrid.Controls.Add(grid)
        panelGrid.Controls.Add(gridProv)
        panelGrid.Controls.Add(lblResumen)
        Dim panelOpciones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top, .Height = 54, .FlowDirection = FlowDirection.TopDown, .WrapContents = False
        }
        panelOpciones.Controls.Add(chkAsignarAlComprar)
        panelOpciones.Controls.Add(chkQuitarManuales)
        Dim panelControles As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 42, .WrapContents = True}
        panelControles.Controls.Add(New Label() With {.Text = "Compras desde", .AutoSize = True, .Margin = New Padding(3, 8, 3, 0)})
        panelControles.Controls.Add(dtpDesde)
        panelControles.Controls.Add(New Label() With {.Text = "Sucursal", .AutoSize = True, .Margin = New Padding(12, 8, 3, 0)})
        panelControles.Controls.Add(cboSucursal)
        panelControles.Controls.Add(btnVista)
        panelControles.Controls.Add(btnAplicar)
        ' Top-docked controls added later are laid out first, so panelControles ends up at the
        ' very top, panelOptions sits under it and panelGrid fills what remains.
        Controls.Add(panelGrid)
        Controls.Add(panelOpciones)
        Controls.Add(panelControles)
        Try
            ' If loading branches fails, the combo stays empty and SucursalElegida falls back to
            ' 0.
            Dim sucursales = ClienteApi.ObtenerSucursalesConAcceso()
            ' Clone copies only the structure, so the synthetic row with id 0 is added first and
            ' stays at the top of the list, ahead of the imported real branches.
            Dim dt = sucursales.Clone()
            Dim fila = dt.NewRow()
            fila("id") = 0
            fila("nombre") = "(mis sucursales)"
            dt.Rows.Add(fila)
            For Each r As DataRow In sucursales.Rows
                dt.ImportRow(r)
            Next
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = dt
        Catch
        End Try
        AddHandler btnVista.Click, Sub() Previa()
        AddHandler btnAplicar.Click, AddressOf Aplicar
        ' Any change to the filters disables Aplicar, so a preview made with other filters cannot
        ' be applied.
        AddHandler dtpDesde.ValueChanged, Sub() btnAplicar.Enabled = False
        AddHandler cboSucursal.SelectionChangeCommitted, Sub() btnAplicar.Enabled = False
        AddHandler chkAsignarAlComprar.CheckedChanged, Sub() GuardarCasilla("ProveedoresPorCompraForm.chkAsignarAlComprar", chkAsignarAlComprar)
        AddHandler chkQuitarManuales.CheckedChanged, Sub() GuardarCasilla("ProveedoresPorCompraForm.chkQuitarManuales", chkQuitarManuales)
    End Sub

    ''' <summary>
    ''' While this is True, checkbox changes are not saved, which avoids writing back values as they
    ''' are loaded or reverted.
    ''' </summary>
    Private cargandoCasillas As Boolean

    Private Sub LeerCasillas()
        cargandoCasillas = True
        Try
            Dim casillas = ClienteApi.ObtenerCasillasIniciales()
            Dim casAsignar = casillas.FirstOrDefault(Function(x) x.Clave = "ProveedoresPorCompraForm.chkAsignarAlComprar")
            Dim casQuitar = casillas.FirstOrDefault(Function(x) x.Clave = "ProveedoresPorCompraForm.chkQuitarManuales")
            ' Only keys found on the server change a checkbox; missing keys leave the designer
            ' default.
            If casAsignar IsNot Nothing Then chkAsignarAlComprar.Checked = casAsignar.Valor
            If casQuitar IsNot Nothing Then chkQuitarManuales.Checked = casQuitar.Valor
        Catch
            ' If the saved values cannot be read, both checkboxes are locked instead of showing
            ' values that may be wrong.
            chkAsignarAlComprar.Enabled = False
            chkQuitarManuales.Enabled = False
        End Try
        cargandoCasillas = False
    End Sub

    Private Sub GuardarCasilla(clave As String, chk As CheckBox)
        If cargandoCasillas Then Return
        Try
            ClienteApi.GuardarCasillaInicial(clave, chk.Checked)
            CasillasIniciales.Invalidar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message & vbCrLf & vbCrLf &
                            "Esta casilla se cambia con el permiso de Casillas iniciales.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' The failed change is undone with the flag raised, so the revert does not trigger
            ' another save attempt.
            cargandoCasillas = True
            chk.Checked = Not chk.Checked
            cargandoCasillas = False
        End Try
    End Sub

    Private Function SucursalElegida() As Integer
        Dim v = cboSucursal.SelectedValue
        ' When nothing usable is selected, 0 is returned, which is the same value as the "(mis
        ' sucursales)" row.
        If v Is Nothing OrElse TypeOf v Is System.Data.DataRowView Then Return 0
        Return Convert.ToInt32(v)
    End Function

    Private Sub Previa()
        Dim r As RegeneracionProveedoresDTO
        Try
            r = ClienteApi.VistaPreviaProveedoresPorCompra(dtpDesde.Value.Date, SucursalElegida())
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo consultar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Mostrar(r)
        ' With zero new pairs there is nothing to write, so Aplicar stays disabled.
        btnAplicar.Enabled = r.ParesNuevos > 0
        btnAplicar.Text = If(r.ParesNuevos > 0,
                             $"Aplicar ({r.ParesNuevos:N0} pares)", "Aplicar")
    End Sub

    Private Sub Mostrar(r As RegeneracionProveedoresDTO)
        Dim tD As New DataTable()
        tD.Columns.Add("Estado", GetType(String))
        tD.Columns.Add("Artículo", GetType(String))
        tD.Columns.Add("Proveedor", GetType(String))
        tD.Columns.Add("Compras", GetType(Integer))
        tD.Columns.Add("Primera compra", GetType(String))
        tD.Columns.Add("Última compra", GetType(String))
        tD.Columns.Add("Último costo neto", GetType(Decimal))
        For Each p In r.Detalle
            tD.Rows.Add(
                If(p.Nuevo, If(r.Aplicado, "Agregado", "Se agrega"), "Ya asignado"),
                (p.ArticuloCodigo & " " & p.Articulo).Trim(),
                (p.ProveedorCodigo & " " & p.Proveedor).Trim(),
                p.Compras,
                If(p.PrimeraCompra Is Nothing, "", FormatoPos.Fecha(p.PrimeraCompra.Value)),
                If(p.UltimaCompra Is Nothing, "", FormatoPos.Fecha(p.UltimaCompra.Value)),
                If(p.UltimoCosto Is Nothing, CObj(DBNull.Value), p.UltimoCosto.Value))
        Next
        grid.DataSource = tD
        ' The column exists only after binding, so its N2 format is set after DataSource.
        If grid.Columns.Contains("Último costo neto") Then _
            grid.Columns("Último costo neto").DefaultCellStyle.Format = "N2"
        Dim tP As New DataTable()
        tP.Columns.Add("Proveedor", GetType(String))
        tP.Columns.Add("Pares nuevos", GetType(Integer))
        tP.Columns.Add("Ya asignados", GetType(Integer))
        For Each pv As ProveedorRegeneracionDTO In r.PorProveedor
            tP.Rows.Add((pv.Codigo & " " & pv.Nombre).Trim(), pv.ParesNuevos, pv.ParesYaAsignados)
        Next
        gridProv.DataSource = tP
        ' The label states whether anything was written, and it adds the updated-history count
        ' only when applied and the truncation note only when the detail is capped.
        lblResumen.Text =
            (If(r.Aplicado, "APLICADO. ", "VISTA PREVIA (no se escribió nada). ")) &
            $"Compras desde {FormatoPos.Fecha(r.Desde)}: {r.ParesComprados:N0} pares artículo-proveedor comprados; " &
            $"{r.ParesNuevos:N0} {If(r.Aplicado, "agregados", "se agregarían")}, {r.ParesYaAsignados:N0} ya estaban asignados. " &
            $"Artículos que pasan de 0 a 1 o más proveedores: {r.ArticulosDeCeroAUno:N0}. " &
            $"Artículos activos sin proveedor: {r.ArticulosSinProveedorAntes:N0} → {r.ArticulosSinProveedorDespues:N0}." &
            If(r.Aplicado, $" Pares con su historial actualizado: {r.ParesConEstadisticasActualizadas:N0}.", "") &
            If(r.DetalleTopado, $" El detalle muestra los primeros {r.Tope:N0}; los números son de todos.", "")
        ' The grid count uses ParesComprados, the total of all pairs, because the detail may hold
        ' only the first Tope rows.
        ConteoGrid.FijarTotal(grid, r.ParesComprados)
    End Sub

    Private Sub Aplicar(sender As Object, e As EventArgs)
        ' The count is taken back from the button caption set by Previa; for example, "Aplicar
        ' (1,234 pares)" yields "1,234".
        Dim numero = btnAplicar.Text.Replace("Aplicar (", "").Replace(" pares)", "")
        If MessageBox.Show(Me,
                $"¿Asignar los {numero} pares artículo-proveedor encontrados en las compras?" & vbCrLf & vbCrLf &
                "Es una sola operación y se puede repetir sin duplicar. No cambia proveedores principales ni costos.",
                Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Try
            ' The same date and branch used by the preview are sent, and the returned result is
            ' shown with its applied wording.
            Mostrar(ClienteApi.AplicarProveedoresPorCompra(dtpDesde.Value.Date, SucursalElegida()))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' After applying, a new preview is needed before Aplicar can be used again.
        btnAplicar.Enabled = False
        btnAplicar.Text = "Aplicar"
    End Sub
End Class

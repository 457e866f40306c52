Partial Class ProveedoresPorCompraForm

    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .Width = 120}
    Private ReadOnly cboSucursal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 190}
    Private ReadOnly btnVista As New Button() With {.Text = "Vista previa", .Width = 130, .Height = 30}
    Private ReadOnly btnAplicar As New Button() With {.Text = "Aplicar", .Width = 130, .Height = 30, .Enabled = False}
    Private ReadOnly chkAsignarAlComprar As New CheckBox() With {.Text = "Asignar proveedor automáticamente al comprar", .AutoSize = True, .Checked = True}
    Private ReadOnly chkQuitarManuales As New CheckBox() With {.Text = "Al cancelar la única compra, quitar también los proveedores capturados a mano", .AutoSize = True}
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Dock = DockStyle.Top, .Height = 64, .Font = New Font("Segoe UI", 10.0F)}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridProv As New DataGridView()

End Class

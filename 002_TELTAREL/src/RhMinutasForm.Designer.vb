Partial Class RhMinutasForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblConteo As New Label With {.AutoSize = False, .Width = 700, .Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)}
    Private ReadOnly txtEmpleado As New TextBox With {.ReadOnly = True}
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtLugar As New TextBox With {.MaxLength = 150}
    Private ReadOnly txtAsunto As New TextBox With {.MaxLength = 200}
    Private ReadOnly txtAsistentes As New TextBox With {.Multiline = True, .Height = 44, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly txtAntecedentes As New TextBox With {.Multiline = True, .Height = 54, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly txtDesarrollo As New TextBox With {.Multiline = True, .Height = 54, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly txtAcuerdos As New TextBox With {.Multiline = True, .Height = 54, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly dtpCompromiso As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    Private ReadOnly chkFirmada As New CheckBox With {.Text = "Ya está firmada"}
    Private ReadOnly dtpHora As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = "HH:mm", .ShowUpDown = True, .ShowCheckBox = True, .Checked = True}
    Private ReadOnly txtEscaneo As New TextBox With {.ReadOnly = True}
    Private ReadOnly chkSoloSinFirmar As New CheckBox With {.Text = "Solo las que faltan de firmar", .AutoSize = True}
    Private ReadOnly btnNueva As New Button With {.Text = "Nueva minuta", .Width = 140}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Width = 110}
    Private ReadOnly btnImprimir As New Button With {.Text = "Imprimir para firma...", .Width = 160}
    Private ReadOnly btnAdjuntar As New Button With {.Text = "Adjuntar...", .Width = 110}
    Private ReadOnly btnAbrir As New Button With {.Text = "Ver", .Width = 70}
    Private ReadOnly btnBaja As New Button With {.Text = "Dar de baja...", .Width = 130}
    Private ReadOnly btnCancelar As New Button With {.Text = "Cancelar", .Width = 110}
    Private ReadOnly grpCaptura As New GroupBox With {.Text = "Minuta nueva"}

End Class

Partial Class ReportesChecadoresForm
    Inherits Form

    Private ReadOnly pestanas As New TabControl

    Private ReadOnly gridPorReloj As New DataGridView
    Private ReadOnly dtpRelDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpRelHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}

    Private ReadOnly gridOtraSucursal As New DataGridView
    Private ReadOnly dtpOtraDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpOtraHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}

    Private ReadOnly gridHomologacion As New DataGridView

    Private ReadOnly gridDescargas As New DataGridView
    Private ReadOnly dtpDescDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpDescHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}

    Private ReadOnly gridAdms As New DataGridView
    Private ReadOnly cboRelojAdms As New ComboBox
    Private ReadOnly dtpAdmsDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpAdmsHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
End Class

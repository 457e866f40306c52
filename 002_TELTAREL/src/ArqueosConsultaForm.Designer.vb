Partial Class ArqueosConsultaForm
    Inherits Form

    Private ReadOnly tabs As New TabControl

    ' --- Arqueos de caja ---
    Private ReadOnly cboSucursalCaja As New ComboBox
    Private ReadOnly cboCaja As New ComboBox
    Private ReadOnly cboCajero As New ComboBox
    Private ReadOnly dtpDesdeCaja As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHastaCaja As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridCaja As New DataGridView
    Private ReadOnly gridCajaDenom As New DataGridView
    Private ReadOnly lblMostrandoCaja As New Label

    ' --- Arqueos de cuentas / tesoreria ---
    Private ReadOnly cboRepositorio As New ComboBox
    Private ReadOnly dtpDesdeTes As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHastaTes As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridTes As New DataGridView
    Private ReadOnly gridTesDenom As New DataGridView
    Private ReadOnly lblMostrandoTes As New Label

    ' --- Expediente por cajero ---
    Private ReadOnly cboSucursalCajero As New ComboBox
    Private ReadOnly dtpDesdeCajero As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHastaCajero As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridCajeros As New DataGridView
    Private ReadOnly lblMostrandoCajeros As New Label

End Class

Partial Class VehiculosForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtId As New TextBox
    Private ReadOnly txtPlaca As New TextBox
    Private ReadOnly txtNumeroEconomico As New TextBox
    Private ReadOnly txtMarca As New TextBox
    Private ReadOnly txtModelo As New TextBox
    Private ReadOnly txtAnio As New TextBox
    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly txtAseguradora As New TextBox
    Private ReadOnly txtNumeroPoliza As New TextBox
    Private ReadOnly dtpPolizaDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpPolizaHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpVerificacionHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtKilometraje As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo"}
    Private ReadOnly cboConfigVehicular As New ComboBox
    Private ReadOnly cboPermisoSctTipo As New ComboBox
    Private ReadOnly txtPermisoSctNumero As New TextBox
    Private ReadOnly txtPesoBrutoVehicular As New TextBox
    Private ReadOnly chkAplicaCartaPorte As New CheckBox With {.Text = "Ampara sus viajes con Carta Porte", .AutoSize = True}
    Private ReadOnly txtNumeroSerie As New TextBox
    Private ReadOnly txtUso As New TextBox
    Private ReadOnly txtPropietario As New TextBox
    Private ReadOnly chkSinPlaca As New CheckBox With {.Text = "Sin placa (la placa es provisional, se puede corregir despues)", .AutoSize = True}
    Private ReadOnly gridPolizas As New DataGridView

End Class

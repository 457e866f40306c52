Partial Class CheckInVehiculoForm
    Inherits Form

    Private ReadOnly cboVehiculo As New ComboBox
    Private ReadOnly cboChofer As New ComboBox
    Private ReadOnly txtKilometraje As New TextBox
    Private ReadOnly gridCheckins As New DataGridView
    Private ReadOnly gridDetalle As New DataGridView
    Private ReadOnly btnGuardarCapturas As New Button With {.Text = "Guardar capturas", .Width = 180, .Height = 32}
    Private ReadOnly btnCerrarCheckin As New Button With {.Text = "Cerrar check-in", .Width = 160, .Height = 32}
End Class

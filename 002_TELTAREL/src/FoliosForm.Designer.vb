Partial Class FoliosForm
    Inherits Form

    Private ReadOnly txtId As New TextBox
    Private ReadOnly cboTipo As New ComboBox
    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly cboCaja As New ComboBox
    Private ReadOnly txtSerie As New TextBox
    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activa"}
    Private ReadOnly lblResumen As New Label With {.AutoSize = False}

End Class

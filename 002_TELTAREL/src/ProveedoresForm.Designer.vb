Partial Class ProveedoresForm
    Inherits Form

    Private ReadOnly txtId, txtEmpresaId As New TextBox
    Private ReadOnly lblEmpresa As New Label With {.TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Drawing.Color.DimGray}
    Private ReadOnly txtCodigo, txtNombre, txtRfc, txtEmail As New TextBox
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo"}
    Private ReadOnly chkEsMaquilador As New CheckBox With {.Text = "Es maquilador"}
    Private ReadOnly chkEsTransportista As New CheckBox With {.Text = "Es transportista / fletero"}
    Private ReadOnly txtDireccion, txtColonia, txtCp, txtPoblacion, txtEstado As New TextBox
    Private ReadOnly txtTelefono, txtTelefono2, txtTelefono3, txtAgente As New TextBox
    Private ReadOnly cboGrupo, cboZona, cboMoneda As New ComboBox
    Private ReadOnly txtLimite, txtPlazo, txtDesc1, txtDesc2, txtDesc3 As New TextBox
    Private ReadOnly chkBloquear As New CheckBox With {.Text = "Bloquear compra"}
    Private ReadOnly chkCapturarSinImpuestos As New CheckBox With {.Text = "Capturar sin impuestos"}
    Private ReadOnly txtCurp As New TextBox
    Private ReadOnly cboNacionalidad As New ComboBox
    Private ReadOnly txtNumRegIdTrib, txtRazonSocial, txtCpFiscal As New TextBox

End Class

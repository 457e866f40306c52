Partial Class ReglasRetencionForm

    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtId As New TextBox With {.Visible = False}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly cboOperacion As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboContraparte As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtRegimenes As New TextBox
    Private ReadOnly txtExcluidos As New TextBox
    Private ReadOnly txtClaves As New TextBox
    Private ReadOnly cboImpuesto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtTasa As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly cboBase As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtFundamento As New TextBox
    Private ReadOnly txtExcepcion As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Prendida (se aplica)", .AutoSize = True}

    Private ReadOnly txtPruebaRetenedor As New TextBox
    Private ReadOnly txtPruebaContraparte As New TextBox
    Private ReadOnly txtPruebaRegimen As New TextBox
    Private ReadOnly txtPruebaClave As New TextBox
    Private ReadOnly txtPruebaImporte As New TextBox With {.TextAlign = HorizontalAlignment.Right, .Text = "1000"}
    Private ReadOnly txtPruebaIva As New TextBox With {.TextAlign = HorizontalAlignment.Right, .Text = "160"}
    Private ReadOnly lblPrueba As New Label With {.AutoSize = False}

End Class

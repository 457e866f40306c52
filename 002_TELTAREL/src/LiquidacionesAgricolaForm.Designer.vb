Partial Class LiquidacionesAgricolaForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtRemision, txtCliente, txtFactura, txtEstatus As New TextBox With {.ReadOnly = True, .TabStop = False}
    Private ReadOnly numFreight As New NumericUpDown With {.Maximum = 100000000D, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly numAjuste As New NumericUpDown With {.Maximum = 100000000D, .Minimum = -100000000D, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly txtFleteFactura As New TextBox
    Private ReadOnly numFlete As New NumericUpDown With {.Maximum = 100000000D, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly cboFleteMoneda As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtAduanaFactura As New TextBox
    Private ReadOnly numAduana As New NumericUpDown With {.Maximum = 100000000D, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly cboAduanaMoneda As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtComentarios As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly numParidad As New NumericUpDown With {.Maximum = 100000, .DecimalPlaces = 4}

    Private ReadOnly gridRen As New DataGridView
    Private ReadOnly lblCalculo As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly lblInfo As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly btnGastos As New Button With {.Text = "Guardar gastos", .Width = 140}
    Private ReadOnly btnPartir As New Button With {.Text = "Partir renglón", .Width = 130}
    Private ReadOnly btnMerma As New Button With {.Text = "Separar merma", .Width = 130}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar liquidación", .Width = 150}
    Private ReadOnly btnLiquidar As New Button With {.Text = "Liquidar", .Width = 120}
    Private ReadOnly btnReabrir As New Button With {.Text = "Reabrir", .Width = 120}

End Class

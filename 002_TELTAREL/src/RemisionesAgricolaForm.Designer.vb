Imports System.Windows.Forms

Partial Class RemisionesAgricolaForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly txtEstatus As New TextBox With {.ReadOnly = True, .TabStop = False}
    Private ReadOnly txtCliente As New TextBox With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboMoneda As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly numTipoCambio As New NumericUpDown With {.Maximum = 100000, .DecimalPlaces = 4, .Minimum = 0}
    Private ReadOnly txtFactura As New TextBox
    Private ReadOnly txtAdicional As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly txtComentarios As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly gridRen As New DataGridView
    Private ReadOnly lblTotal As New Label With {.AutoSize = True, .Font = New Drawing.Font("Segoe UI", 10, Drawing.FontStyle.Bold)}
    Private ReadOnly lblInfo As New Label With {.AutoSize = True, .ForeColor = Drawing.Color.DimGray}
    Private ReadOnly btnAgregar As New Button With {.Text = "+ Agregar cosecha", .Width = 150}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Width = 120}
    Private ReadOnly btnFinalizar As New Button With {.Text = "Finalizar", .Width = 120}
    Private ReadOnly btnReactivar As New Button With {.Text = "Reactivar", .Width = 120}
    Private ReadOnly btnCancelar As New Button With {.Text = "Cancelar remisión", .Width = 140}
    Private lupaCliente As Button
End Class

Partial Class ConfigVideoForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly chkFoto As New CheckBox With {.Text = "Tomar la foto del ticket al cobrar (en las cajas con cámaras)", .AutoSize = False}
    Private ReadOnly nudRetencion As New NumericUpDown With {.Minimum = 1, .Maximum = 3650, .Value = 90}
    Private ReadOnly nudAntes As New NumericUpDown With {.Minimum = 0, .Maximum = 3600, .Value = 30}
    Private ReadOnly nudDespues As New NumericUpDown With {.Minimum = 0, .Maximum = 3600, .Value = 120}
    Private ReadOnly nudSinGrabar As New NumericUpDown With {.Minimum = 1, .Maximum = 1440, .Value = 10}
    Private ReadOnly txtZona As New TextBox
    Private ReadOnly txtNtp As New TextBox

End Class

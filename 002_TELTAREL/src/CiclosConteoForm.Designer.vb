Partial Class CiclosConteoForm
    Inherits System.Windows.Forms.Form

#Region " DEFINIR CAMPOS "
    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtId As New TextBox With {.Visible = False}
    Private ReadOnly cboAlmacen As New ComboBox
    Private ReadOnly cboFamilia As New ComboBox
    Private ReadOnly cboClasificacion As New ComboBox
    Private ReadOnly numFrecuencia As New NumericUpDown With {.Minimum = 1, .Maximum = 12, .Value = 1}
    Private ReadOnly numDia As New NumericUpDown With {.Minimum = 1, .Maximum = 28, .Value = 1}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}
#End Region

End Class

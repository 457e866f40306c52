Partial Class ConvertirPresentacionForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtConsumidor As New TextBox()
    Private ReadOnly lblConsumidor As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblAviso As New Label() With {.AutoSize = True, .ForeColor = Color.Firebrick}
    Private ReadOnly txtBultos As New TextBox()
    Private ReadOnly lblKilosEstimados As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly btnConvertir As New Button() With {.Text = "Convertir", .Width = 140, .Height = 34}

End Class

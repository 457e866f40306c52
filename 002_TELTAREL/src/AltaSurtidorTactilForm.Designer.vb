Partial Class AltaSurtidorTactilForm

    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly lblAviso As New Label
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar surtidor"}

End Class

Partial Class BuscarProveedorForm
    Private ReadOnly lblSinRol As New Label() With {.Visible = False, .ForeColor = Drawing.Color.Firebrick}
End Class

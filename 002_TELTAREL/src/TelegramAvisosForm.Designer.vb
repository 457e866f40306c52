Partial Class TelegramAvisosForm
    Inherits Form

    Private ReadOnly txtToken As TextBox = TextoGuia.Con(New TextBox() With {
        .UseSystemPasswordChar = True
    }, "Pegalo aqui; dejalo vacio para no cambiarlo")
    Private ReadOnly chkHabilitado As New CheckBox() With {.Text = "Mandar avisos por este bot", .AutoSize = True}
    Private ReadOnly lblBot As New Label() With {.AutoSize = False}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar"}
    Private ReadOnly lblAviso As New Label() With {.AutoSize = False}

    Private ReadOnly txtNombre As TextBox = TextoGuia.Con(New TextBox(), "Ej: Rogelio, o Grupo Cortes Norte")
    Private ReadOnly btnAgregar As New Button() With {.Text = "Agregar"}
    Private ReadOnly grid As New DataGridView() With {.Name = "gridTelegramDestinos"}
    Private ReadOnly avisoTip As New ToolTip()

End Class

Partial Class TarjetaPagoForm
    Inherits Form

    Private ReadOnly btnOtroBanco As New Button With {.Text = "Otro banco...", .TabStop = False, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly txtUltimosDigitos As New TextBox
    Private ReadOnly txtAutorizacion As New TextBox
    Private ReadOnly cboTerminal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("Segoe UI", 11)}
    Private ReadOnly lblTerminal As New Label
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Numeros)

End Class

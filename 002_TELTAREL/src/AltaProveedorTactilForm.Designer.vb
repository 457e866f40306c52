Partial Public Class AltaProveedorTactilForm
    Inherits Form

    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly txtRfc As New TextBox()
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly txtLimite As New TextBox()
    Private ReadOnly txtPlazo As New TextBox()
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar proveedor"}

End Class

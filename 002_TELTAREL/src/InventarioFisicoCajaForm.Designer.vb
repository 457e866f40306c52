Partial Class InventarioFisicoCajaForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnAgregar As New Button() With {.Text = "+ Agregar articulo"}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtContado As New TextBox()
    Private ReadOnly lblSel As New Label() With {.AutoSize = False}
    Private ReadOnly txtConcepto As New TextBox() With {.Text = "Inventario fisico"}
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar"}
    Private ReadOnly btnAplicar As New Button() With {.Text = "Aplicar inventario"}
    Private ReadOnly lblConteo As New Label() With {.AutoSize = False}
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Numeros)

End Class

Partial Class PedidoHermanaNormalForm
    Inherits Form

    Private ReadOnly cboHermana As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly lblArticulo As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)}
    Private ReadOnly txtCantidad As New TextBox() With {.TextAlign = HorizontalAlignment.Center}
    Private ReadOnly cboUnidad As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnAgregar As New Button() With {.Text = "Agregar al pedido"}
    Private ReadOnly gridExistencias As New DataGridView() With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly grid As New DataGridView() With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar renglon"}
    Private ReadOnly btnMisPedidos As New Button() With {.Text = "Mis pedidos"}
    Private ReadOnly btnEnviar As New Button() With {.Text = "Enviar pedido"}

End Class

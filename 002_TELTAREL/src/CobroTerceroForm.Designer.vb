Partial Class CobroTerceroForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblTotal As New Label With {.AutoSize = False, .Font = New System.Drawing.Font("Segoe UI", 10.5!, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly lblDeuda As New Label With {.AutoSize = False, .Font = New System.Drawing.Font("Segoe UI", 10.5!, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly txtImporte As New TextBox With {.Font = New System.Drawing.Font("Segoe UI", 14.0!, FontStyle.Bold), .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly cboFormaPago As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboRepositorio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private lblRepositorio As Label
    Private btnNuevoRepositorio As Button
    Private ReadOnly txtReferencia As New TextBox
    Private ReadOnly btnTodo As New Button With {.Height = 34}
    Private ReadOnly btnRegistrar As New Button With {.Height = 56, .Font = New System.Drawing.Font("Segoe UI", 12!, FontStyle.Bold)}
    Private ReadOnly btnDescartar As New Button With {.Height = 56, .Font = New System.Drawing.Font("Segoe UI", 10.0!, FontStyle.Bold)}

End Class

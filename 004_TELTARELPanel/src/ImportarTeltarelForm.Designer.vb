Partial Class ImportarTeltarelForm

    ' --- Controles ---
    Private ReadOnly lblIdentidad As New Label() With {
        .TextAlign = ContentAlignment.MiddleLeft,
        .ForeColor = Color.White,
        .Font = New Font("Segoe UI", 10, FontStyle.Bold),
        .Padding = New Padding(12, 0, 0, 0)}

    ' De donde
    Private ReadOnly cboDeploy As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnArchivo As New Button() With {.Text = "...o un archivo .rpcopia"}
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly txtServidor As New TextBox()
    Private ReadOnly txtPuerto As New TextBox() With {.Text = "5432", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtUsuario As New TextBox() With {.Text = "teltarel_copias"}
    Private ReadOnly txtPassword As New TextBox() With {.UseSystemPasswordChar = True}
    Private ReadOnly cboBase As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown}
    Private ReadOnly btnConectar As New Button() With {.Text = "Conectar", .BackColor = Color.FromArgb(44, 123, 229), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly cboEmpresa As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblOrigen As New Label() With {.ForeColor = Color.DimGray}

    ' Que performance: instalación completa vs. solo una empresa
    Private ReadOnly lblInstalacion As New Label()
    Private ReadOnly lblEmpresa As New Label()
    Private ReadOnly btnCompleta As New Button() With {.ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly btnEmpresa As New Button() With {.ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}

    ' Estado y bitácora
    Private ReadOnly lblEstado As New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly barra As New ProgressBar() With {.Style = ProgressBarStyle.Marquee, .Visible = False}
    Private ReadOnly txtLog As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.WhiteSmoke, .Font = New Font("Consolas", 9)}

End Class

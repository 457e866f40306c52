Partial Class ImportarKeplerForm

    Private ReadOnly txtServidor As New TextBox()
    Private ReadOnly txtPuerto As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtPassword As New TextBox() With {.UseSystemPasswordChar = True}
    Private ReadOnly txtBase As New TextBox()
    Private ReadOnly btnConectar As New Button() With {.Text = "Conectar"}
    Private ReadOnly cboEmpresa As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtFotos As New TextBox()
    Private ReadOnly lblConexion As New Label()
    Private ReadOnly gridRutinas As New DataGridView()
    Private ReadOnly btnImportar As New Button()
    Private ReadOnly barra As New ProgressBar()
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly txtReporte As New TextBox()

End Class

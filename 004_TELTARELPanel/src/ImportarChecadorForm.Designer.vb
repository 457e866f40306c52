Partial Public Class ImportarChecadorForm

    Private ReadOnly cboEmpresa As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}

    Private ReadOnly txtServidor As New TextBox()
    Private ReadOnly txtPuerto As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtPassword As New TextBox() With {.UseSystemPasswordChar = True}
    Private ReadOnly txtBase As New TextBox()
    Private ReadOnly btnConectar As New Button() With {.Text = "Conectar"}
    Private ReadOnly lblConexion As New Label()

    Private ReadOnly btnAnalizar As New Button() With {.Text = "1. Analizar"}
    Private ReadOnly btnSimular As New Button() With {.Text = "2. Simular importacion"}
    Private ReadOnly btnImportar As New Button() With {.Text = "3. Importar de verdad..."}
    Private ReadOnly lblResumen As New Label()

    Private ReadOnly cboFiltro As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblConteo As New Label()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtDetalle As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly barra As New ProgressBar() With {.Style = ProgressBarStyle.Marquee, .Visible = False}

End Class

Partial Public Class CrearInstalacionForm
    Inherits Form

    Private ReadOnly txtCliente As New TextBox
    Private ReadOnly txtBase As New TextBox
    Private ReadOnly txtRazonSocial As New TextBox
    Private ReadOnly txtEsquema As New TextBox
    Private ReadOnly txtCodigo As New TextBox With {.Text = "01"}
    Private ReadOnly btnCrear As New Button
    Private ReadOnly lblEstado As New Label
    Private ReadOnly barra As New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Visible = False}

End Class

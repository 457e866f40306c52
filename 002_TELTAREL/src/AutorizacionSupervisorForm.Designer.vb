Option Strict On

Partial Class AutorizacionSupervisorForm
    Inherits Form

    ' Controles del formulario.
    Private ReadOnly lblContexto As New Label()
    Private ReadOnly txtClave As New TextBox()
    Private ReadOnly lblSeparador As New Label() With {.Text = "----------- o -----------", .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtPassword As New TextBox()
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly btnAutorizar As New Button()
    Private ReadOnly btnCancelar As New Button()
    Private ReadOnly tecladoClave As New TecladoTactil(ModoTeclado.Numeros) With {.PermitirPunto = False}
    Private ReadOnly lblSeparador2 As New Label() With {.Text = "----------- o -----------", .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly lblMotivoTitulo As New Label() With {.Text = "Solicitar autorizacion remota -- motivo editable"}
    Private ReadOnly txtMotivo As New TextBox() With {.Multiline = True}
    Private ReadOnly btnSolicitar As New Button() With {.Text = "Enviar solicitud"}
    Private ReadOnly lblEsperando As New Label() With {.Visible = False}
    Private ReadOnly tmrPolling As New Timer() With {.Interval = 3000}
End Class

Partial Public Class PanelForm
    Inherits Form

    ' ===== Elementos del panel =====
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly lblTipoInicio As New Label()
    Private ReadOnly lblRutaExe As New Label()
    Private ReadOnly btnIniciar As New Button()
    Private ReadOnly btnDetener As New Button()
    Private ReadOnly btnReiniciar As New Button()
    Private ReadOnly btnInstalar As New Button()
    Private ReadOnly btnDesinstalar As New Button()
    Private ReadOnly btnBuscarExe As New Button()

    Private ReadOnly lblApi As New Label()
    Private ReadOnly lblVersion As New Label()
    Private ReadOnly lblBd As New Label()
    Private ReadOnly lblUrlLocal As New Label()
    Private ReadOnly lblNotaSalud As New Label()
    Private ReadOnly lblAvisoProceso As New Label()
    Private ReadOnly lblAvisoFirewall As New Label()
    Private ReadOnly btnRepararFirewall As New Button()
    Private ReadOnly btnAbrirNavegador As New Button()
    Private ReadOnly btnActualizarServidor As New Button()
    Private ReadOnly btnActivarServidor As New Button()

    ' ===== Configuracion guardada =====
    Private ReadOnly txtHost As New TextBox()
    Private ReadOnly txtPuertoBd As New TextBox()
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtPassword As New TextBox()
    Private ReadOnly txtBaseDatos As New TextBox()
    Private ReadOnly txtEsquema As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtUrlServidor As New TextBox()
    Private ReadOnly lblNotaUrl As New Label()
    ' Las direcciones IPv4 de este servidor (las LAN primero): se ofrecen armadas con el puerto
    ' para que el capturista pegue la de la red local en la caja de arriba, en vez de escribirla.
    Private ReadOnly lstDirecciones As New ListBox()
    Private ReadOnly txtPuertoHttp As New TextBox()
    Private ReadOnly btnGuardarConfig As New Button()

    ' ===== Conexiones guardadas (una por cliente) =====
    Private ReadOnly cboConexion As New ComboBox()
    Private ReadOnly btnGuardarComoConexion As New Button()
    Private ReadOnly btnQuitarConexion As New Button()
    Private ReadOnly lblAyudaConexion As New Label()

    ' ===== Bitacora =====
    Private ReadOnly txtLog As New TextBox()
    Private ReadOnly btnActualizarLog As New Button()
    Private ReadOnly btnAbrirCarpetaLogs As New Button()

    Private ReadOnly tipVacio As New ToolTip()

    ' ===== Latido del panel =====
    Private ReadOnly temporizador As New Timer()

    ' ===== Area de notificacion y cierre al tray =====
    Private ReadOnly iconoBandeja As New NotifyIcon()
    Private ReadOnly menuBandeja As New ContextMenuStrip()
    Private ReadOnly menuAbrir As New ToolStripMenuItem("Abrir el panel")
    Private ReadOnly menuIniciar As New ToolStripMenuItem("Iniciar el servicio")
    Private ReadOnly menuDetener As New ToolStripMenuItem("Detener el servicio")
    Private ReadOnly menuReiniciar As New ToolStripMenuItem("Reiniciar el servicio")
    Private ReadOnly menuSalir As New ToolStripMenuItem("Salir")

    ' ===== Identidad =====
    ' Letrero arriba de todo: desarrollo o produccion (y para que instalacion).
    Private ReadOnly lblIdentidad As New Label()

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            iconoBandeja.Dispose()
            menuBandeja.Dispose()
            If iconoDibujado IsNot Nothing Then iconoDibujado.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

' Shows the server's installed and published versions with release notes, lets the user start an
' install, and toggles whether cash registers update along with the server. Every request goes
' through a PanelApi on the port from ServicioRp.PuertoHttp(). When the form is shown, Consultar
' fetches the update info into the shared field info, and Pintar renders it. Instalar acts only on
' the info that Consultar last stored. LeerCajasSiguen and GuardarCajasSiguen read and write the
' checkbox setting, guarded by the cargandoCajasSiguen flag.
Imports System.ServiceProcess

''' <summary>
''' Panel para ver y aplicar actualizaciones del servidor.
''' </summary>
Public Class ActualizacionesForm
    Inherits Form

    Private ReadOnly lblInstalada As New Label()
    Private ReadOnly lblPublicada As New Label()
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly txtNotas As New TextBox()
    Private ReadOnly btnInstalar As New Button()
    Private ReadOnly btnConsultar As New Button()
    Private ReadOnly chkCajasSiguen As New CheckBox() With {.Text = "Las cajas se actualizan junto con el servidor (obligatorio: al entrar o al terminar la venta en curso)", .AutoSize = True}
    ''' <summary>
    ''' Set to True while LeerCajasSiguen assigns Checked from the server, so the CheckedChanged
    ''' handler does not post back the value it just read.
    ''' </summary>
    Private cargandoCajasSiguen As Boolean
    ''' <summary>
    ''' Holds the last successful result of Consultar. A failed query leaves the previous value in
    ''' place, because the exception comes before the assignment.
    ''' </summary>
    Private info As ActualizacionServidor

    Public Sub New()
        Text = "TELTAREL Agrícola · Actualizaciones del servidor"
        Width = 980 : Height = 680
        MinimumSize = New Drawing.Size(760, 520)
        StartPosition = FormStartPosition.CenterParent

        Dim grupo As New GroupBox() With {.Text = "Version", .Left = 16, .Top = 12, .Width = 930, .Height = 122, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupo)
        lblInstalada.SetBounds(16, 26, 420, 24)
        lblInstalada.Font = New Drawing.Font(Font.FontFamily, 11, Drawing.FontStyle.Bold)
        grupo.Controls.Add(lblInstalada)
        lblPublicada.SetBounds(450, 26, 460, 24)
        lblPublicada.Font = New Drawing.Font(Font.FontFamily, 11, Drawing.FontStyle.Bold)
        lblPublicada.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblPublicada)
        lblEstado.SetBounds(16, 58, 900, 22)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblEstado)
        chkCajasSiguen.Location = New Drawing.Point(16, 88)
        ' CheckedChanged also fires for changes made in code, which is why GuardarCajasSiguen
        ' checks cargandoCajasSiguen first.
        AddHandler chkCajasSiguen.CheckedChanged, Sub() GuardarCajasSiguen()
        grupo.Controls.Add(chkCajasSiguen)

        Dim grupoNotas As New GroupBox() With {.Text = "Que trae la version publicada", .Left = 16, .Top = 142, .Width = 930, .Height = 422, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoNotas)
        txtNotas.Multiline = True : txtNotas.ReadOnly = True : txtNotas.ScrollBars = ScrollBars.Vertical : txtNotas.WordWrap = True
        txtNotas.BackColor = Drawing.SystemColors.Window
        txtNotas.Font = New Drawing.Font("Segoe UI", 10)
        txtNotas.SetBounds(12, 24, 906, 386)
        txtNotas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grupoNotas.Controls.Add(txtNotas)

        btnInstalar.SetBounds(16, ClientSize.Height - 52, 300, 36)
        btnInstalar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ' The button stays hidden until Pintar finds a newer published version.
        btnInstalar.Visible = False
        AddHandler btnInstalar.Click, AddressOf Instalar
        Controls.Add(btnInstalar)
        btnConsultar.Text = "Consultar el portal otra vez"
        btnConsultar.SetBounds(326, ClientSize.Height - 52, 220, 36)
        btnConsultar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnConsultar.Click, Sub() Consultar()
        Controls.Add(btnConsultar)
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = ClientSize.Width - 136, .Top = ClientSize.Height - 52, .Width = 120, .Height = 36, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnCerrar.Click, Sub() Close()
        Controls.Add(btnCerrar)
        CancelButton = btnCerrar

        ' Consultar is Async Sub and returns at its first Await. LeerCajasSiguen therefore runs
        ' synchronously on the UI thread while the portal query is still in flight.
        AddHandler Shown, Sub()
                              Consultar()
                              LeerCajasSiguen()
                          End Sub
    End Sub

    Private Sub Pintar()
        ' Reached when the GET returned Nothing. The version labels keep their earlier text.
        If info Is Nothing Then
            lblEstado.Text = "Sin respuesta del servidor."
            lblEstado.ForeColor = Drawing.Color.Firebrick : Return
        End If
        lblInstalada.Text = "Instalada: " & If(info.VersionInstalada, "?")
        ' For example, VersionPublicada "2.4" with an empty PublicadaEn and Tamano "12 MB" gives
        ' "Publicada: 2.4  ·  12 MB".
        lblPublicada.Text = "Publicada: " & If(String.IsNullOrEmpty(info.VersionPublicada), "(ninguna)", info.VersionPublicada) _
            & If(String.IsNullOrEmpty(info.PublicadaEn), "", "  ·  " & info.PublicadaEn) _
            & If(String.IsNullOrEmpty(info.Tamano), "", "  ·  " & info.Tamano)

        ' The Else branch does not hide btnInstalar, because Consultar hides it before calling
        ' Pintar.
        If info.Hay Then
            lblEstado.Text = "Hay una version nueva. Al instalar, el servicio se reinicia: las cajas conectadas pierden el servidor un minuto."
            lblEstado.ForeColor = Drawing.Color.DarkOrange
            btnInstalar.Text = "Instalar la " & info.VersionPublicada
            btnInstalar.Enabled = True
            btnInstalar.Visible = True
        Else
            lblEstado.Text = If(String.IsNullOrEmpty(info.Mensaje), "Este servidor esta al dia.", info.Mensaje)
            lblEstado.ForeColor = Drawing.Color.FromArgb(0, 110, 0)
        End If

        ' Las notas son markdown del portal: pintamos prosa limpia, sin sintaxis ni |.
        Dim notas = If(info.Notas, "").Replace("**", "").Replace("`", "")
        Dim titulo = If(info.Titulo, "").Replace("**", "").Replace("`", "")
        ' " || " separators become blank lines. CRLF is folded to LF first, so both CRLF and bare
        ' LF end up as a single Environment.NewLine without doubling.
        Dim cuerpo = notas.Replace(" || ", Environment.NewLine & Environment.NewLine) _
                          .Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine)
        ' The title is prepended only when it is non-empty and the body does not already contain
        ' it.
        txtNotas.Text = If(titulo = "" OrElse cuerpo.Contains(titulo), "", titulo & Environment.NewLine & Environment.NewLine) & cuerpo
        ' Notes that are empty or only whitespace get a placeholder message.
        If txtNotas.Text.Trim() = "" Then txtNotas.Text = "(El portal no trae notas para esta version.)"
        txtNotas.SelectionStart = 0
    End Sub

    ''' <summary>
    ''' Shape of the response to both the GET and the POST on the cajas-siguen endpoint.
    ''' </summary>
    Private Class CajasSiguenDTO
        Public Property Valor As Boolean
        Public Property ObligatoriaDesde As String
    End Class

    Private Sub LeerCajasSiguen()
        Try
            Dim api As New PanelApi(ServicioRp.PuertoHttp(), "", 0)
            Dim dto = api.Obtener(Of CajasSiguenDTO)("/api/sistema/actualizacion/cajas-siguen")
            cargandoCajasSiguen = True
            ' A Nothing response leaves the box unchecked.
            chkCajasSiguen.Checked = dto IsNot Nothing AndAlso dto.Valor
        Catch ex As Exception
            ' On a read failure the box is disabled and the error is appended to its text. Each
            ' later failed read appends again.
            chkCajasSiguen.Enabled = False
            chkCajasSiguen.Text &= " -- no se pudo leer: " & ex.Message
        Finally
            ' Cleared on both the success and the failure path, so later user clicks are saved.
            cargandoCajasSiguen = False
        End Try
    End Sub

    Private Sub GuardarCajasSiguen()
        If cargandoCajasSiguen Then Return
        Try
            Dim api As New PanelApi(ServicioRp.PuertoHttp(), "", 0)
            ' The new value travels in the query string with no body. The response reports the
            ' stored setting and, when it is on, the ObligatoriaDesde version.
            Dim dto = api.Postear(Of CajasSiguenDTO)("/api/sistema/actualizacion/cajas-siguen?valor=" & If(chkCajasSiguen.Checked, "true", "false"), Nothing)
            lblEstado.Text = If(dto IsNot Nothing AndAlso dto.Valor,
                "Guardado: las cajas mas viejas que " & dto.ObligatoriaDesde & " se actualizan solas.",
                "Guardado: las cajas solo se actualizan solas con las versiones marcadas como obligatorias.")
        Catch ex As Exception
            MessageBox.Show(Me, "No se guardo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Re-reads the setting so the checkbox returns to the server's value. The flag stops
            ' this reset from triggering another save.
            LeerCajasSiguen()
        End Try
    End Sub

    Private Async Sub Consultar()
        Dim estado = ServicioRp.Estado()
        ' A Nothing status does not block the query. Only a known state other than Running stops
        ' it, before any button is disabled.
        If estado IsNot Nothing AndAlso estado <> ServiceControllerStatus.Running Then
            lblEstado.Text = "El servicio esta detenido. Arrancalo primero: quien consulta el portal e instala es el propio servidor."
            lblEstado.ForeColor = Drawing.Color.Firebrick
            Return
        End If
        btnConsultar.Enabled = False : btnInstalar.Visible = False
        lblEstado.Text = "Consultando el portal..." : lblEstado.ForeColor = Drawing.SystemColors.GrayText
        Try
            Dim api = New PanelApi(ServicioRp.PuertoHttp(), "", 0)
            ' The blocking HTTP call runs on a pool thread. Execution resumes on the UI thread
            ' after Await, so Pintar can update the controls.
            info = Await Task.Run(Function() api.Obtener(Of ActualizacionServidor)("/api/sistema/actualizacion"))
            Pintar()
        Catch ex As Exception
            ' The exception text is passed through PanelForm.MensajeDelServidor before it is
            ' shown.
            lblEstado.Text = "No se pudo consultar: " & PanelForm.MensajeDelServidor(ex.Message)
            lblEstado.ForeColor = Drawing.Color.Firebrick
        Finally
            btnConsultar.Enabled = True
        End Try
    End Sub

    Private Async Sub Instalar(sender As Object, e As EventArgs)
        ' Guards against stale or missing info, so an install is only posted when the last query
        ' reported a newer version.
        If info Is Nothing OrElse Not info.Hay Then Return
        btnInstalar.Enabled = False : btnConsultar.Enabled = False
        btnInstalar.Text = "Descargando e instalando..."
        Try
            Dim api = New PanelApi(ServicioRp.PuertoHttp(), "", 0)
            ' The service itself downloads and installs the update. The panel only posts the
            ' request, with no body.
            Dim r = Await Task.Run(Function() api.Postear(Of ResultadoActualizacion)("/api/sistema/actualizacion/instalar", Nothing))
            ' A Nothing result falls back to "Instalando.".
            lblEstado.Text = If(r?.Mensaje, "Instalando.")
            lblEstado.ForeColor = Drawing.Color.FromArgb(0, 110, 0)
            btnInstalar.Visible = False
        Catch ex As Exception
            lblEstado.Text = "No se pudo actualizar: " & PanelForm.MensajeDelServidor(ex.Message)
            lblEstado.ForeColor = Drawing.Color.Firebrick
            ' After a failure the button gets its label back and is re-enabled, so the user can
            ' retry the same published version.
            btnInstalar.Text = "Instalar la " & info.VersionPublicada
            btnInstalar.Enabled = True
        Finally
            ' Querying is allowed again on both paths. After a success, btnInstalar stays hidden
            ' until a new query finds another version.
            btnConsultar.Enabled = True
        End Try
    End Sub

End Class

''' <summary>
''' La version nueva del cliente que publica el portal (ActualizacionPos): sus notas, y el boton que
''' baja el instalador (verificando su huella), lo anota para confirmar el arranque siguiente
''' (ActualizacionVerificadaPos) y lo corre, cerrando el sistema. La ventana principal y los
''' escritorios la piden a peticion, al mostrarse si el servidor ya es mas nuevo, y cada tanto.
''' </summary>
Public Class ActualizacionDisponibleForm
    Inherits Form

    Private ReadOnly _info As ActualizacionPos.InfoActualizacion
    Private ReadOnly txtNotas As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Private ReadOnly barra As New ProgressBar With {.Dock = DockStyle.Bottom, .Height = 18, .Visible = False}
    Private ReadOnly btnActualizar As New Button With {.Text = "Actualizar ahora", .Width = 150, .Height = 34}
    Private ReadOnly btnDespues As New Button With {.Text = "Despues", .Width = 110, .Height = 34, .DialogResult = DialogResult.Cancel}
    ' Una sola a la vez: el aviso automatico no se encima al que ya esta abierto.
    Private Shared _abierta As Boolean

    Public Sub New(info As ActualizacionPos.InfoActualizacion)
        _info = info
        Text = "Actualizacion disponible"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 360)
        Dim titulo As New Label With {.Dock = DockStyle.Top, .Height = 56, .Padding = New Padding(12, 10, 12, 0),
            .Font = New Font(Font.FontFamily, 11, FontStyle.Bold),
            .Text = "Hay una version nueva de TELTAREL: " & info.Version & " (esta terminal tiene la " & VersionPos.VersionApp & ")."}
        txtNotas.Text = If(String.IsNullOrWhiteSpace(info.Notas), "Sin notas de esta version.", info.Notas.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        Dim botones As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 50, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8)}
        botones.Controls.AddRange({btnDespues, btnActualizar})
        Dim centro As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 4, 12, 4)}
        centro.Controls.Add(txtNotas)
        Controls.Add(centro)
        Controls.Add(barra)
        Controls.Add(botones)
        Controls.Add(titulo)
        AcceptButton = btnActualizar
        CancelButton = btnDespues
        AddHandler btnActualizar.Click, AddressOf Actualizar
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Async Sub Actualizar(sender As Object, e As EventArgs)
        btnActualizar.Enabled = False
        btnDespues.Enabled = False
        barra.Visible = True
        Try
            Dim ruta = Await Task.Run(Function() ActualizacionPos.DescargarInstalador(_info,
                Sub(p) BeginInvoke(Sub() barra.Value = Math.Max(0, Math.Min(100, p)))))
            ActualizacionVerificadaPos.Anotar(VersionPos.VersionApp, _info.Version)
            Process.Start(New ProcessStartInfo(ruta, ActualizacionPos.ArgumentosInstalador) With {.UseShellExecute = True})
            Application.Exit()
        Catch ex As Exception
            barra.Visible = False
            btnActualizar.Enabled = True
            btnDespues.Enabled = True
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Shared Sub Mostrar(duena As Form, info As ActualizacionPos.InfoActualizacion)
        If _abierta OrElse duena Is Nothing OrElse duena.IsDisposed Then Return
        _abierta = True
        Try
            Using f As New ActualizacionDisponibleForm(info)
                f.ShowDialog(duena)
            End Using
        Finally
            _abierta = False
        End Try
    End Sub

    ''' <summary>"Buscar actualizaciones": consulta el portal y dice si no hay nada nuevo.</summary>
    Public Shared Sub RevisarAPeticion(duena As Form)
        Dim info As ActualizacionPos.InfoActualizacion
        Try
            duena.Cursor = Cursors.WaitCursor
            info = ActualizacionPos.Consultar()
        Catch ex As Exception
            MessageBox.Show(duena, "No se pudo consultar si hay una version nueva: " & ex.Message, "Actualizar sistema",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            duena.Cursor = Cursors.Default
        End Try
        If Not ActualizacionPos.HayVersionNueva(info) Then
            MessageBox.Show(duena, "Esta terminal ya tiene la version mas reciente (" & VersionPos.VersionApp & ").", "Actualizar sistema",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Mostrar(duena, info)
    End Sub

    ''' <summary>
    ''' Sin molestar: si el servidor ya trae una version mas nueva que esta terminal y el portal la
    ''' publica, ofrece actualizar. Un fallo (sin servidor, sin portal) no dice nada.
    ''' </summary>
    Public Shared Async Sub AvisarSiElServidorEsMasNuevo(duena As Form)
        Try
            Dim delServidor = Await Task.Run(Function() ClienteApi.VersionDelServidor())
            If Not ActualizacionPos.EsMasNueva(delServidor, VersionPos.VersionApp) Then Return
            Dim info = Await Task.Run(Function() ActualizacionPos.Consultar())
            If ActualizacionPos.HayVersionNueva(info) Then Mostrar(duena, info)
        Catch
        End Try
    End Sub

    ''' <summary>Repite el aviso cada intervalo mientras la ventana siga abierta.</summary>
    Public Shared Sub VigilarVersion(duena As Form, intervaloMs As Integer)
        Dim reloj As New Timer With {.Interval = intervaloMs}
        AddHandler reloj.Tick, Sub() AvisarSiElServidorEsMasNuevo(duena)
        AddHandler duena.FormClosed, Sub() reloj.Dispose()
        reloj.Start()
    End Sub

End Class

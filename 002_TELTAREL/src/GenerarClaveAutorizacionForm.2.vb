''' <summary>
''' Genera la clave de autorizacion con la que cualquier usuario autoriza
''' candados en cualquier modulo (cambio de precio, gastos, movimientos de
''' inventario...) sin que el supervisor tenga que estar presente.
''' Es una clave universal: vale para todos los aspectos. Al generar una nueva,
''' la anterior queda invalidada.
''' </summary>
Public Class GenerarClaveAutorizacionForm
    Inherits Form

    Private ReadOnly lblUsuario As New Label()
    Private ReadOnly lblClave As New Label() With {.Font = New Font("Segoe UI", 32, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly lblVigencia As New Label() With {.ForeColor = Color.Gray}
    Private ReadOnly btnGenerar As New Button()

    Public Sub New()
        Me.Text = "Generar clave de autorizacion"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Width = 470
        Me.Height = 320
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        lblUsuario.SetBounds(20, 20, 370, 24)
        lblUsuario.Text = "Supervisor: " & Sesion.NombreUsuarioActual
        Me.Controls.Add(lblUsuario)

        Dim lblAyuda As New Label() With {
            .Text = "Genera una clave de 4 digitos que cualquiera puede usar para autorizar candados en cualquier modulo (cambio de precio, gastos, movimientos de inventario, etc.) sin que tengas que estar presente. Generar una nueva invalida la anterior. Valida por 12 horas.",
            .Left = 20, .Top = 50, .Width = 370, .Height = 70, .ForeColor = Color.Gray, .Font = New Font(Me.Font.FontFamily, 8)
        }
        Me.Controls.Add(lblAyuda)

        lblClave.SetBounds(20, 130, 370, 60)
        lblClave.ForeColor = Color.FromArgb(23, 42, 74)
        Me.Controls.Add(lblClave)

        lblVigencia.SetBounds(20, 190, 420, 24)
        lblVigencia.TextAlign = ContentAlignment.MiddleCenter
        Me.Controls.Add(lblVigencia)

        btnGenerar.Text = "Generar nueva clave"
        btnGenerar.SetBounds(130, 230, 160, 36)
        btnGenerar.BackColor = Color.FromArgb(39, 174, 96)
        btnGenerar.ForeColor = Color.White
        Me.Controls.Add(btnGenerar)
        AddHandler btnGenerar.Click, AddressOf Generar

        TemaVisual.AplicarTema(Me)
        ' Runs after the theme is applied, so opening this screen when no code is valid issues a
        ' new one right away and invalidates nothing that is still usable.
        MostrarClaveVigenteOGenerar()
    End Sub

    ''' <summary>Muestra la clave vigente si hay una; si no, genera una nueva.</summary>
    Private Sub MostrarClaveVigenteOGenerar()
        ' Nothing means there is no valid code; otherwise Item1 is the code and Item2 is when it
        ' was generated.
        Dim vigente = ClienteApi.ObtenerClaveVigente(Sesion.UsuarioActualID)
        If vigente IsNot Nothing Then
            lblClave.Text = vigente.Value.Item1
            lblVigencia.Text = "Generada " & vigente.Value.Item2.ToString(FormatoPos.FormatoFechaHora) & " -- valida 12 horas o hasta que generes otra"
        Else
            ' Reuses the click handler; it ignores the sender and arguments, so passing Nothing is
            ' harmless.
            Generar(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub Generar(sender As Object, e As EventArgs)
        Try
            Dim clave = ClienteApi.GenerarClaveAutorizacion(Sesion.UsuarioActualID)
            lblClave.Text = clave
            ' Shows the local clock at generation time, not a time returned by the server, so it
            ' can differ slightly from what ObtenerClaveVigente reports later.
            lblVigencia.Text = "Generada " & DateTime.Now.ToString(FormatoPos.FormatoFechaHora) & " -- valida 12 horas o hasta que generes otra"
        Catch ex As Exception
            ' The labels are only set after a successful call, so on failure the previous code
            ' stays on screen.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

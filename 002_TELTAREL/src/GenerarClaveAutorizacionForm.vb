''' <summary>
''' Modulo de generacion de clave de autorizacion para supervisores. Muestra la clave
''' vigente y deja generar una nueva (invalida la anterior). La clave sirve luego para
''' autorizar candados en CUALQUIER modulo, sin que el supervisor este presente.
''' </summary>
Public Class GenerarClaveAutorizacionForm
    Inherits Form

    Private ReadOnly lblUsuario As New Label()
    ''' <summary>
    ''' lblClave shows the key in large type, and lblVigencia shows when that key was generated.
    ''' </summary>
    Private ReadOnly lblClave As New Label() With {.Font = New Font("Segoe UI", 32.0!, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly lblVigencia As New Label() With {.ForeColor = Color.Gray}
    Private ReadOnly btnGenerar As New Button()

    Public Sub New()
        Text = "Generar clave de autorizacion"
        StartPosition = FormStartPosition.CenterParent
        Width = 470 : Height = 320
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        lblUsuario.SetBounds(20, 20, 370, 24)
        lblUsuario.Text = "Supervisor: " & Sesion.NombreUsuarioActual
        Controls.Add(lblUsuario)

        Dim lblInfo As New Label() With {
            .Text = "Genera una clave de 4 digitos que cualquiera puede usar para autorizar candados en cualquier modulo (cambio de precio, gastos, movimientos de inventario, etc.) sin que tengas que estar presente. Generar una nueva invalida la anterior. Valida por 12 horas.",
            .Left = 20, .Top = 50, .Width = 370, .Height = 70, .ForeColor = Color.Gray, .Font = New Font(Font.FontFamily, 8)}
        Controls.Add(lblInfo)

        lblClave.SetBounds(20, 130, 370, 60)
        lblClave.ForeColor = Color.FromArgb(23, 42, 74)
        Controls.Add(lblClave)

        lblVigencia.SetBounds(20, 190, 420, 24)
        lblVigencia.TextAlign = ContentAlignment.MiddleCenter
        Controls.Add(lblVigencia)

        btnGenerar.Text = "Generar nueva clave"
        btnGenerar.SetBounds(130, 230, 160, 36)
        btnGenerar.BackColor = Color.FromArgb(39, 174, 96)
        btnGenerar.ForeColor = Color.White
        Controls.Add(btnGenerar)
        AddHandler btnGenerar.Click, AddressOf Generar

        TemaVisual.AplicarTema(Me)
        ' Runs last, after the theme is applied, so the labels are filled on a finished form. When
        ' no key is current the dialog generates one at once instead of opening empty.
        MostrarClaveVigenteOGenerar()
    End Sub

    Private Sub MostrarClaveVigenteOGenerar()
        ' vigente is a nullable pair: Item1 is the key text and Item2 the moment it was generated,
        ' formatted with FormatoPos.FormatoFechaHora.
        Dim vigente = ClienteApi.ObtenerClaveVigente(Sesion.UsuarioActualID)
        If vigente.HasValue Then
            lblClave.Text = vigente.Value.Item1
            lblVigencia.Text = "Generada " & vigente.Value.Item2.ToString(FormatoPos.FormatoFechaHora) & " -- valida 12 horas o hasta que generes otra"
        Else
            ' Reuses the button handler by calling it directly with Nothing and an empty
            ' EventArgs.
            Generar(Nothing, EventArgs.Empty)
        End If
    End Sub

    Private Sub Generar(sender As Object, e As EventArgs)
        Try
            Dim nuevaClave = ClienteApi.GenerarClaveAutorizacion(Sesion.UsuarioActualID)
            lblClave.Text = nuevaClave
            ' The time shown is this machine's clock when the call returns, not a value received
            ' with the key. On failure the labels keep their previous text and only the error
            ' message appears.
            lblVigencia.Text = "Generada " & DateTime.Now.ToString(FormatoPos.FormatoFechaHora) & " -- valida 12 horas o hasta que generes otra"
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

''' <summary>
''' Conecta este sitio con su central: el codigo y nombre con que el central lo conoce, la URL del
''' central y el token que el central emitio al darlo de alta. Guarda en /api/sync/configurar-central
''' y saluda al central (/api/sync/probar) para confirmar que contesta y acepta el token.
''' </summary>
Public Class ConectarCentralForm
    Inherits Form

    ''' <summary>
    ''' Typed letters are forced to upper case, so the code is always sent in capitals; the box
    ''' starts with CENTRAL.
    ''' </summary>
    Private ReadOnly txtCodigo As New TextBox With {.Text = "CENTRAL", .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtNombre As New TextBox With {.Text = "Central"}
    Private ReadOnly txtUrl As New TextBox
    ''' <summary>
    ''' Masked entry; the box is emptied after a successful save, so "Solo probar" can be used later
    ''' without typing the token again.
    ''' </summary>
    Private ReadOnly txtToken As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New()
        Text = "Conectar con el central"
        Width = 600
        Height = 340
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False

        UiHelpers.AgregarCampo(Me, "Codigo del central", 20, 20, txtCodigo, 160)
        UiHelpers.AgregarCampo(Me, "Nombre", 20, 54, txtNombre, 300)
        UiHelpers.AgregarCampo(Me, "URL del central", 20, 88, txtUrl, 400)
        UiHelpers.AgregarCampo(Me, "Token del sitio", 20, 122, txtToken, 400)
        Dim btnConectar As New Button With {.Text = "Guardar y probar", .Left = 20, .Top = 164, .Width = 170, .Height = 34}
        Dim btnProbar As New Button With {.Text = "Solo probar", .Left = 200, .Top = 164, .Width = 130, .Height = 34}
        ' As both this button and the form's CancelButton, it closes the dialog with
        ' DialogResult.OK, whether clicked or triggered by Escape.
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 430, .Top = 164, .Width = 130, .Height = 34, .DialogResult = DialogResult.OK}
        lblEstado.SetBounds(20, 210, 540, 80)
        Controls.AddRange({btnConectar, btnProbar, btnCerrar, lblEstado})
        CancelButton = btnCerrar
        AddHandler btnConectar.Click, AddressOf Conectar
        AddHandler btnProbar.Click, Sub() Probar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Conectar(sender As Object, e As EventArgs)
        Dim url = txtUrl.Text.Trim()
        Dim uri As Uri = Nothing
        ' Only absolute http or https URLs pass; "central:5000" without a scheme, or an ftp
        ' address, stops here before anything is saved.
        If Not Uri.TryCreate(url, UriKind.Absolute, uri) OrElse (uri.Scheme <> Uri.UriSchemeHttp AndAlso uri.Scheme <> Uri.UriSchemeHttps) Then
            Avisar("La URL del central empieza con http:// o https://, por ejemplo http://central:5000", False)
            Return
        End If
        If txtCodigo.Text.Trim() = "" OrElse txtToken.Text.Trim() = "" Then
            Avisar("Captura el codigo del central y el token que te dio.", False)
            Return
        End If
        Try
            ClienteApi.ConfigurarCentralSincronizacion(txtCodigo.Text.Trim(), txtNombre.Text.Trim(), url.TrimEnd("/"c), txtToken.Text.Trim())
            txtToken.Clear()
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
            Return
        End Try
        ' Reached only after a successful save, so the greeting tests the configuration that was
        ' just stored.
        Probar()
    End Sub

    Private Sub Probar()
        Try
            ' Takes no arguments, so it checks what the client already holds, not the text
            ' currently in these boxes.
            Dim r = ClienteApi.ProbarConexionCentral()
            If r IsNot Nothing AndAlso r.Ok Then
                Avisar($"El central contesto: este sitio es '{r.SitioNombre}' de {r.EmpresaNombre}, central version {r.VersionCentral}.", True)
            Else
                ' A Nothing reply leaves only the prefix, since r?.Mensaje yields Nothing.
                Avisar("El central no acepto el saludo: " & r?.Mensaje, False)
            End If
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green for success, red for any failure.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class

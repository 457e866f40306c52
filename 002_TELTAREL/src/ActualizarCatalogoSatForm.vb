''' <summary>
''' Actualiza el catalogo de productos y servicios del SAT (c_ClaveProdServ): el servidor busca el
''' archivo vigente en la pagina del Anexo 20 (o baja el de la direccion que se de aqui) y carga sus
''' claves (POST /api/catalogos-sat/actualizar-prod-serv). Puede tardar: el boton queda apagado
''' mientras tanto.
''' </summary>
Public Class ActualizarCatalogoSatForm
    Inherits Form

    Private ReadOnly txtUrl As New TextBox
    Private ReadOnly btnActualizar As New Button With {.Text = "Actualizar catalogo", .Width = 200, .Height = 36}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New()
        Text = "Catalogo de productos y servicios del SAT"
        Width = 760
        Height = 300
        StartPosition = FormStartPosition.CenterScreen
        Dim lblAyuda As New Label With {.AutoSize = False, .Left = 16, .Top = 14, .Width = 710, .Height = 40,
            .Text = "Se baja el catalogo vigente del Anexo 20 del SAT. Si el SAT cambio la pagina, pega aqui la direccion directa del archivo (opcional)."}
        Controls.Add(lblAyuda)
        UiHelpers.AgregarCampo(Me, "Direccion", 16, 62, txtUrl, 600, 24, 80)
        btnActualizar.Location = New Point(16, 104)
        lblEstado.SetBounds(16, 150, 710, 90)
        Controls.AddRange({btnActualizar, lblEstado})
        AddHandler btnActualizar.Click, AddressOf Actualizar
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Actualizar(sender As Object, e As EventArgs)
        Dim url = txtUrl.Text.Trim()
        If url <> "" AndAlso Not (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
            Avisar("La direccion debe empezar con http:// o https://.", True)
            Return
        End If
        ' The request runs on the UI thread. DoEvents lets the disabled button and the status text
        ' paint before the long blocking call.
        btnActualizar.Enabled = False
        Cursor = Cursors.WaitCursor
        Avisar("Bajando y cargando el catalogo...", False)
        Application.DoEvents()
        Try
            ' An empty address is sent as Nothing, so the server looks up the current file by
            ' itself.
            Dim r = ClienteApi.ActualizarCatalogoSatProdServ(If(url = "", Nothing, url))
            ' On success the message shows the key count and the file address when the server
            ' returns one. On failure it shows the server's message in red.
            Avisar(If(r.Exitoso, $"Listo: {r.ClavesCargadas} claves cargadas." & If(String.IsNullOrEmpty(r.ArchivoUrl), "", " Archivo: " & r.ArchivoUrl),
                                 "No se pudo actualizar: " & r.Mensaje), Not r.Exitoso)
        Catch ex As Exception
            Avisar("No se pudo actualizar: " & ex.Message, True)
        Finally
            ' The cursor and the button are restored in Finally, so this also happens after an
            ' exception.
            Cursor = Cursors.Default
            btnActualizar.Enabled = True
        End Try
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, SystemColors.ControlText)
        lblEstado.Text = texto
    End Sub

End Class

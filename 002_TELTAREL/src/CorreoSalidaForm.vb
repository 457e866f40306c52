''' <summary>
''' Sistema > Correo de salida: la cuenta con que la empresa manda sus correos (servidor, puerto,
''' seguridad, usuario, remitente, adjuntos, envio al timbrar), guardada en el servidor, y un correo de
''' prueba a la direccion que se escriba. La contrasena guardada no vuelve: se escribe una nueva para cambiarla.
''' </summary>
Public Class CorreoSalidaForm
    Inherits Form

    Private ReadOnly propiedades As New PropertyGrid With {.Dock = DockStyle.Fill, .ToolbarVisible = False, .PropertySort = PropertySort.NoSort}
    Private ReadOnly txtPara As New TextBox With {.Width = 260}

    Public Sub New()
        Text = "Correo de salida"
        Width = 640
        Height = 560
        StartPosition = FormStartPosition.CenterParent
        Dim pie As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 44, .Padding = New Padding(8, 6, 8, 0)}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Width = 110}
        Dim btnProbar As New Button With {.Text = "Enviar prueba", .Width = 130}
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnProbar.Click, Sub() Probar()
        pie.Controls.AddRange(New Control() {btnGuardar, New Label With {.Text = "Prueba a:", .AutoSize = True, .Padding = New Padding(12, 6, 0, 0)}, txtPara, btnProbar})
        Controls.Add(propiedades)
        Controls.Add(pie)
        TemaVisual.AplicarTema(Me)
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Try
            propiedades.SelectedObject = ClienteApi.ObtenerCorreoSalida()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Guardar()
        Dim cfg = TryCast(propiedades.SelectedObject, CorreoSalidaPos.CorreoSalidaConfigDTO)
        If cfg Is Nothing Then Return
        Try
            propiedades.SelectedObject = ClienteApi.GuardarCorreoSalida(cfg)
            MessageBox.Show(Me, "Correo de salida guardado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Probar()
        Try
            Dim r = ClienteApi.ProbarCorreoSalida(txtPara.Text.Trim())
            MessageBox.Show(Me, r.Mensaje, Text, MessageBoxButtons.OK, If(r.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

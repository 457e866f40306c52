Public Class CancelarCfdiForm

    Public Property Motivo As String
    Public Property UuidSustitucion As String

    Public Sub New()
        Text = "Cancelar CFDI"
        Width = 620
        Height = 260
        StartPosition = FormStartPosition.CenterParent
        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Motivo", 20, 20, cboMotivo, 380, 24, 80)
        cboMotivo.DropDownStyle = ComboBoxStyle.DropDownList
        cboMotivo.Items.AddRange(New Object() {
            "01 - Comprobante emitido con errores CON relacion",
            "02 - Comprobante emitido con errores SIN relacion",
            "03 - No se llevo a cabo la operacion",
            "04 - Operacion nominativa relacionada en factura global"})
        cboMotivo.SelectedIndex = 1
        AddHandler cboMotivo.SelectedIndexChanged, AddressOf MotivoCambiado

        UiHelpers.AgregarCampo(Me, "UUID sustituto", 20, 57, txtUuidSustitucion, 380, 24, 100)
        txtUuidSustitucion.Enabled = False

        Dim btnAceptar As New Button With {.Text = "Cancelar CFDI", .Left = 20, .Top = 130, .Width = 150}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.Add(btnAceptar)

        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 180, .Top = 130, .Width = 120}
        AddHandler btnCerrar.Click, Sub() DialogResult = DialogResult.Cancel
        Controls.Add(btnCerrar)
    End Sub

    Private Sub MotivoCambiado(sender As Object, e As EventArgs)
        txtUuidSustitucion.Enabled = cboMotivo.SelectedIndex = 0
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        If cboMotivo.SelectedIndex = 0 AndAlso String.IsNullOrWhiteSpace(txtUuidSustitucion.Text) Then
            MessageBox.Show("El motivo 01 exige el UUID del CFDI que sustituye a este.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Motivo = (cboMotivo.SelectedIndex + 1).ToString("00")
        UuidSustitucion = If(cboMotivo.SelectedIndex = 0, txtUuidSustitucion.Text.Trim(), Nothing)
        DialogResult = DialogResult.OK
    End Sub
End Class

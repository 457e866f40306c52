''' <summary>
''' Credito del cliente desde la busqueda: limite, dias, abono minimo y bloqueo, con su saldo a la
''' vista. POST /api/clientes/{id}/credito.
''' </summary>
Public Class CreditoRapidoClienteForm
    Inherits Form

    ''' <summary>
    ''' Only used to build the POST path. The other constructor values go into the controls.
    ''' </summary>
    Private ReadOnly clienteId As Integer
    ''' <summary>
    ''' Ranges from 0 to 100,000,000 with two decimals. The minimum is the control default of zero.
    ''' </summary>
    Private ReadOnly numLimite As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly numDias As New NumericUpDown With {.Maximum = 3650, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly numAbono As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly chkBloqueado As New CheckBox With {.Text = "Bloqueado (no se le vende a credito)", .AutoSize = True}

    ''' <summary>
    ''' The caller passes the client's current values. Saldo is only shown in the top label and is
    ''' never sent back.
    ''' </summary>
    Public Sub New(clienteId As Integer, nombre As String, saldo As Decimal, limiteCredito As Decimal, diasCredito As Integer, abonoMinimo As Decimal, bloqueado As Boolean)
        Me.clienteId = clienteId
        Text = "Credito de " & nombre
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(460, 290)
        Controls.Add(New Label With {.Text = nombre & Environment.NewLine & "Saldo: " & FormatoPos.MonedaConSigno(saldo), .Left = 16, .Top = 12, .Width = 428, .Height = 44})
        UiHelpers.AgregarCampo(Me, "Limite de credito", 16, 66, numLimite, 160, 24, 150, Nothing)
        UiHelpers.AgregarCampo(Me, "Dias de credito", 16, 104, numDias, 100, 24, 150, Nothing)
        UiHelpers.AgregarCampo(Me, "Abono minimo", 16, 142, numAbono, 160, 24, 150, Nothing)
        chkBloqueado.Location = New Point(16, 182)
        ' Clamping keeps the assignment inside Minimum..Maximum, because NumericUpDown throws
        ' outside that range. A limit of -50 becomes 0, and 200,000,000 becomes 100,000,000.
        numLimite.Value = Math.Min(numLimite.Maximum, Math.Max(0D, limiteCredito))
        ' Days are clamped to 0..3650 the same way, so 5000 days loads as 3650.
        numDias.Value = Math.Min(3650, Math.Max(0, diasCredito))
        numAbono.Value = Math.Min(numAbono.Maximum, Math.Max(0D, abonoMinimo))
        chkBloqueado.Checked = bloqueado
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 216, .Top = 236, .Width = 110, .Height = 34}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 334, .Top = 236, .Width = 110, .Height = 34, .DialogResult = DialogResult.Cancel}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.AddRange({chkBloqueado, btnGuardar, btnCancelar})
        ' Enter runs Guardar. Escape or Cancelar closes with DialogResult.Cancel and nothing is
        ' posted.
        AcceptButton = btnGuardar
        CancelButton = btnCancelar
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            ' The same DTO type is used for the body and the response, and the response is not
            ' read. numDias has no decimals, so CInt is exact.
            ClienteApi.PostearJson(Of ClientesPos.CreditoRapidoDTO, ClientesPos.CreditoRapidoDTO)($"/api/clientes/{clienteId}/credito", New ClientesPos.CreditoRapidoDTO With {
                .LimiteCredito = numLimite.Value, .DiasCredito = CInt(numDias.Value), .AbonoMinimo = numAbono.Value, .Bloqueado = chkBloqueado.Checked})
            ' OK is set only after the POST succeeds, so the caller can tell a save from a cancel.
            ' On an error the form stays open with the values as typed.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class

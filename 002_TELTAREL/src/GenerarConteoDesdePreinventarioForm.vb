''' <summary>
''' Dialogo del preinventario que genera el conteo formal del recorrido. Aqui se decide
''' que lleva el conteo: solo las diferencias, que es lo normal, o todo. Tambien se decide
''' como cierra: recontando lo que no cuadre o con doble conteo a ciegas. Por ultimo se
''' decide si se aparta la mercancia mientras se cuenta.
''' </summary>
Public Class GenerarConteoDesdePreinventarioForm
    Inherits Form

    ''' <summary>
    ''' Identifier of the preinventory that the count is generated from; it is fixed at construction
    ''' and sent unchanged to the API call in Aceptar.
    ''' </summary>
    Private ReadOnly preinventarioId As Long
    ''' <summary>
    ''' Checked by default, so counting only the lines that differed in the walk-through is the
    ''' normal choice; its Checked value is passed straight to the API.
    ''' </summary>
    Private ReadOnly chkSoloDiferencias As New CheckBox() With {.Text = "Contar solo lo que difirio en el recorrido", .Checked = True, .AutoSize = True}
    Private ReadOnly cboPolitica As New ComboBox()
    Private ReadOnly chkApartar As New CheckBox() With {.Text = "Apartar la mercancia mientras se cuenta", .AutoSize = True}

    Public Sub New(preinventarioId As Long)
        Me.preinventarioId = preinventarioId
        Text = "Generar el conteo formal"
        Width = 700
        Height = 360
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MinimizeBox = False
        MaximizeBox = False

        Controls.Add(New Label() With {.Text = "Del preinventario #" & preinventarioId,
                                       .Left = 18, .Top = 16, .Width = 640,
                                       .Font = New Font("Segoe UI", 11, FontStyle.Bold)})

        chkSoloDiferencias.SetBounds(20, 56, 480, 22)
        Controls.Add(chkSoloDiferencias)
        Controls.Add(New Label() With {.Text = "Lo normal. El recorrido ya dijo que renglones cuadran; mandarlos a contar" & vbCrLf &
                                              "desperdicia la jornada que el preinventario acababa de ahorrar.",
                                       .Left = 40, .Top = 80, .Width = 600, .Height = 34, .ForeColor = SystemColors.GrayText})

        UiHelpers.AgregarCampo(Me, "Como cierra", 20, 130, cboPolitica, 300, 24, 100)
        cboPolitica.DropDownStyle = ComboBoxStyle.DropDownList
        cboPolitica.Items.AddRange(New Object() {"Recontar solo lo que no cuadre (rutina)",
                                                 "Doble conteo a ciegas (auditoria)"})
        ' Starting at index 0 makes routine recount the default, and because the list style is
        ' DropDownList, the user can never leave it without a selection.
        cboPolitica.SelectedIndex = 0

        chkApartar.SetBounds(20, 172, 400, 22)
        Controls.Add(chkApartar)
        Controls.Add(New Label() With {.Text = "Los marbetes nacen con la UBICACION que se anoto en el recorrido, para no" & vbCrLf &
                                              "volver a buscar la mercancia. Las cantidades NO se copian: el conteo es a" & vbCrLf &
                                              "ciegas, y con el numero ya escrito dejaria de ser un conteo.",
                                       .Left = 20, .Top = 204, .Width = 640, .Height = 52,
                                       .ForeColor = Color.DarkSlateGray})

        Dim btnAceptar As New Button() With {.Text = "Generar", .Left = 418, .Top = 272, .Width = 120, .Height = 34}
        AddHandler btnAceptar.Click, AddressOf Aceptar
        Controls.Add(btnAceptar)
        ' Its DialogResult closes the dialog as Cancel without calling the API, and assigning it
        ' to CancelButton also lets Escape trigger it.
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 546, .Top = 272, .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar

        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Sends the three choices to the API in one call; the dialog closes only if that call returns.
    ''' </summary>
    Private Sub Aceptar(sender As Object, e As EventArgs)
        Try
            ' Index 1, the blind double count, maps to "CONTEOS_COINCIDEN"; any other index, which
            ' is 0 in practice, maps to "SOLO_DIFERENCIAS".
            Dim politica = If(cboPolitica.SelectedIndex = 1, "CONTEOS_COINCIDEN", "SOLO_DIFERENCIAS")
            Dim inventarioFisicoId = ClienteApi.GenerarConteoDesdePreinventario(preinventarioId, chkSoloDiferencias.Checked, politica, chkApartar.Checked)
            MessageBox.Show(Me, "Inventario fisico #" & inventarioFisicoId & " generado." & vbCrLf & vbCrLf &
                            "Ya puedes imprimir sus etiquetas y mandar a contar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Returning OK tells the caller of ShowDialog that a physical inventory was created.
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            ' On any exception, the error text is shown and the dialog stays open, so the user can
            ' change the options and press Generar again.
            MessageBox.Show(Me, ex.Message, "No se pudo generar el conteo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

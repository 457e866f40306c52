''' <summary>
''' Las impresoras de ESTA maquina: la de tickets (si no hay, el ticket se manda a imprimir al
''' servidor) y la de hojas carta (si no hay, la predeterminada que no sea la de tickets). Se
''' guardan en la configuracion local de la terminal; el boton de prueba imprime un ticket corto.
''' </summary>
Public Class ImpresoraConfigForm
    Inherits Form

    ''' <summary>
    ''' This placeholder is the first entry in both lists. Elegida turns it into an empty string,
    ''' which is what gets saved to mean "no printer".
    ''' </summary>
    Private Const Ninguna As String = "(ninguna)"

    Private ReadOnly cboTickets As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboHojas As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblEstado As New Label()
    Private ReadOnly btnProbar As New Button() With {.Text = "Imprimir prueba"}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar"}
    Private ReadOnly btnCancelar As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Impresoras de esta maquina"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(600, 230)

        UiHelpers.AgregarCampo(Me, "Tickets", 20, 24, cboTickets, 400, 28, 150, Nothing)
        UiHelpers.AgregarCampo(Me, "Hojas carta", 20, 68, cboHojas, 400, 28, 150, Nothing)
        lblEstado.SetBounds(20, 110, 560, 50)
        btnProbar.SetBounds(20, 176, 170, 36)
        btnGuardar.SetBounds(340, 176, 120, 36)
        btnCancelar.SetBounds(466, 176, 120, 36)
        Controls.AddRange({lblEstado, btnProbar, btnGuardar, btnCancelar})
        AcceptButton = btnGuardar
        CancelButton = btnCancelar
        AddHandler btnProbar.Click, AddressOf Probar
        AddHandler btnGuardar.Click, AddressOf Guardar

        ' One listing feeds both combos, so both offer the same installed printers.
        Dim disponibles = ImpresoraPos.ListarImpresorasDisponibles()
        Llenar(cboTickets, disponibles, ImpresoraPos.CargarImpresoraGuardada())
        Llenar(cboHojas, disponibles, ImpresionHojas.CargarImpresoraHojas())
        ' When the listing produced an error message, that message is shown instead of the generic
        ' note about having no printers.
        If disponibles.Length = 0 Then
            lblEstado.Text = If(ImpresoraPos.ErrorDeListado <> "", ImpresoraPos.ErrorDeListado,
                                "Esta maquina no tiene impresoras instaladas: los tickets se imprimen en el servidor.")
        End If
        TemaVisual.AplicarTema(Me)
    End Sub

    ' Una impresora guardada que ya no esta instalada se queda en la lista, para que se vea cual era.
    Private Shared Sub Llenar(cbo As ComboBox, disponibles As String(), guardada As String)
        cbo.Items.Add(Ninguna)
        cbo.Items.AddRange(disponibles)
        If Not String.IsNullOrWhiteSpace(guardada) AndAlso Not cbo.Items.Contains(guardada) Then cbo.Items.Add(guardada)
        ' A blank saved value selects "(ninguna)" at index 0. Any other saved value is already in
        ' the list by this point, either installed or appended, so it is the one selected.
        Dim i = If(String.IsNullOrWhiteSpace(guardada), 0, cbo.Items.IndexOf(guardada))
        cbo.SelectedIndex = Math.Max(i, 0)
    End Sub

    Private Shared Function Elegida(cbo As ComboBox) As String
        ' Having no selection (Nothing) counts as "no printer", just like the placeholder.
        Dim s = TryCast(cbo.SelectedItem, String)
        Return If(s Is Nothing OrElse s = Ninguna, "", s)
    End Function

    Private Sub Probar(sender As Object, e As EventArgs)
        Dim impresora = Elegida(cboTickets)
        ' The installed list is fetched again because the selected ticket printer may be a saved
        ' one that is no longer installed and was only kept in the combo for display.
        If impresora = "" OrElse Not ImpresoraPos.ListarImpresorasDisponibles().Contains(impresora) Then
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "Elige una impresora de tickets instalada en esta maquina para imprimir la prueba."
            Return
        End If
        Try
            ' The test ticket carries the machine name and the current date and time, with lines
            ' separated by line feeds.
            ImpresionTicketPos.Imprimir("PRUEBA DE IMPRESION" & vbLf & Environment.MachineName & vbLf &
                                        DateTime.Now.ToString(FormatoPos.FormatoFechaHora) & vbLf, impresora)
            lblEstado.ForeColor = Color.SeaGreen
            lblEstado.Text = "Se mando la prueba a " & impresora & "."
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se pudo imprimir la prueba: " & ex.Message
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Both choices are saved even when they point to printers that are no longer installed.
        ' "(ninguna)" is saved as "".
        ImpresoraPos.GuardarImpresora(Elegida(cboTickets))
        ImpresionHojas.GuardarImpresoraHojas(Elegida(cboHojas))
        ' Setting OK lets the caller know the settings were saved, as opposed to the Cancel
        ' button.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class

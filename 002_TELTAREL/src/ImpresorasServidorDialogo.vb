''' <summary>
''' Las impresoras del servidor: la de tickets (una impresora instalada o un destino crudo como
''' ip:9100) y la de hojas para los reportes, elegidas entre las que el servidor ve
''' (/api/tickets/impresora-servidor). Guardar las deja en la configuracion del servidor; cada una
''' tiene su impresion de prueba.
''' </summary>
Public Class ImpresorasServidorDialogo
    Inherits Form

    ''' <summary>
    ''' This uses DropDown instead of DropDownList so a raw destination such as ip:9100 can be typed
    ''' in. Guardar reads Text, not SelectedItem.
    ''' </summary>
    Private ReadOnly cboTickets As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown}
    Private ReadOnly cboHojas As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblRuta As New Label With {.AutoSize = False, .ForeColor = Color.DimGray}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New()
        Text = "Impresoras del servidor"
        Width = 620
        Height = 330
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False

        UiHelpers.AgregarCampo(Me, "Tickets", 20, 24, cboTickets, 330)
        UiHelpers.AgregarCampo(Me, "Hojas (reportes)", 20, 64, cboHojas, 330)
        Dim btnProbarTicket As New Button With {.Text = "Probar", .Left = 470, .Top = 18, .Width = 110, .Height = 30}
        Dim btnProbarHojas As New Button With {.Text = "Probar", .Left = 470, .Top = 58, .Width = 110, .Height = 30}
        lblRuta.SetBounds(20, 100, 560, 36)
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 20, .Top = 140, .Width = 130, .Height = 34}
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 450, .Top = 140, .Width = 130, .Height = 34, .DialogResult = DialogResult.Cancel}
        lblEstado.SetBounds(20, 184, 560, 80)
        Controls.AddRange({btnProbarTicket, btnProbarHojas, lblRuta, btnGuardar, btnCerrar, lblEstado})
        CancelButton = btnCerrar
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnProbarTicket.Click, Sub() Probar(False)
        AddHandler btnProbarHojas.Click, Sub() Probar(True)

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            Dim r = ClienteApi.ObtenerImpresoraServidor()
            Dim disponibles = If(r.Disponibles, New List(Of String)())
            cboTickets.Items.Clear() : cboHojas.Items.Clear()
            ' The empty first entry stands for "no sheet printer" and is what gets selected when
            ' none is saved.
            cboHojas.Items.Add("")
            For Each nombre In disponibles
                cboTickets.Items.Add(nombre)
                cboHojas.Items.Add(nombre)
            Next
            ' Text is set directly, so a saved destination that is not among the listed printers,
            ' such as a raw ip:port, still shows.
            cboTickets.Text = If(r.Elegida, "")
            ' A saved sheet printer that the server no longer lists is appended so it stays
            ' visible and selected.
            If Not String.IsNullOrEmpty(r.ElegidaHojas) AndAlso Not cboHojas.Items.Contains(r.ElegidaHojas) Then cboHojas.Items.Add(r.ElegidaHojas)
            cboHojas.SelectedItem = If(r.ElegidaHojas, "")
            lblRuta.Text = "Se guarda en " & r.RutaConfiguracion
            ' The empty-list note is shown in red, as a warning.
            If disponibles.Count = 0 Then Avisar("El servidor no ve impresoras instaladas; para tickets se puede escribir un destino como 192.168.1.50:9100.", False)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If cboTickets.Text.Trim() = "" Then
            Avisar("Elige o escribe la impresora de tickets del servidor.", False)
            Return
        End If
        Try
            ' The ticket value is trimmed. Choosing the blank sheet entry sends "".
            Dim r = ClienteApi.GuardarImpresoraServidor(cboTickets.Text.Trim(), CStr(cboHojas.SelectedItem))
            ' Shows the server's message when it returns one, otherwise "Guardado.".
            Avisar(If(r?.Mensaje, "Guardado."), True)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Probar(hojas As Boolean)
        Try
            ' Only the kind of printer goes to the server, not the combo values. The test
            ' therefore does not include unsaved choices.
            Dim r = ClienteApi.ProbarImpresoraServidor(hojas)
            ' Green only when the answer reports success. A missing answer shows empty text in
            ' red.
            Avisar(If(r?.Mensaje, ""), r IsNot Nothing AndAlso r.Exito)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class

''' <summary>
''' Se elige la caja que se va a operar como cajero de prueba. La lista
''' trae las cajas con lo que cada una concede. La usada la vez pasada
''' sale primero, marcada, y se recuerda en la configuracion local.
''' </summary>
Public Class CajaPruebaElegirForm
    Inherits Form

    ''' <summary>
    ''' Configuration key under which Tomar stores the chosen CajaId as text, and from which Cargar
    ''' reads it back to put that box first and highlight it.
    ''' </summary>
    Private Const ClaveUltima As String = "CajaPruebaUltima"

    ''' <summary>
    ''' Lays the buttons out top-down without wrapping, so each box is one full-width row and the
    ''' list scrolls when there are many boxes.
    ''' </summary>
    Private ReadOnly panel As New FlowLayoutPanel() With {
        .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .Dock = DockStyle.Fill, .Padding = New Padding(16)
    }
    Private ReadOnly lblTitulo As New Label() With {
        .Dock = DockStyle.Top, .Height = 56, .Font = New Font("Segoe UI", 13, FontStyle.Bold), .Padding = New Padding(16, 12, 16, 0),
        .Text = "Cajero de prueba: ¿qué caja quieres operar? Entras con SU configuración real."
    }

    ''' <summary>La caja a tomar; Nothing si se cierra sin elegir.</summary>
    Public Property Resultado As CajaPruebaListaDTO

    Public Sub New()
        Text = "Cajero de prueba"
        ' The window is at most 900x680, and it shrinks on smaller primary screens to leave 40 px
        ' horizontal and 60 px vertical margin.
        ClientSize = New Size(Math.Min(900, Screen.PrimaryScreen.WorkingArea.Width - 40),
                              Math.Min(680, Screen.PrimaryScreen.WorkingArea.Height - 60))
        StartPosition = FormStartPosition.CenterScreen
        ' The Fill panel is added before the Top label, so docking places the label first and the
        ' panel takes the space left below it.
        Controls.Add(panel)
        Controls.Add(lblTitulo)
        TemaVisual.AplicarTema(Me)
        ' Loading on Shown lets the window appear before the API call, and lets Cargar close an
        ' already visible form on error or when there are no boxes.
        AddHandler Shown, Sub() Cargar()
        AddHandler Resize, Sub()
                               ' Applies the same width rule used when each button is created,
                               ' keeping every button 40 px narrower than the panel.
                               For Each b As Control In panel.Controls
                                   b.Width = panel.ClientSize.Width - 40
                               Next
                           End Sub
    End Sub

    Private Sub Cargar()
        Dim opciones As List(Of CajaPruebaOpcionDTO)
        Try
            opciones = ClienteApi.ObtenerCajasParaCajeroDePrueba()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
            Return
        End Try

        If opciones.Count = 0 Then
            MessageBox.Show("Esta copia no tiene cajas de punto de venta activas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Close()
            Return
        End If

        Dim ultima As String = ConfigCliente.Leer(ClaveUltima)
        ' Sorting descending on a boolean puts the box whose CajaId text equals the stored value
        ' first. LINQ ordering is stable, so the rest keep their API order. If nothing matches,
        ' the order is unchanged.
        For Each c In From x In opciones Order By x.CajaId.ToString() = ultima Descending
            Dim b As New Button()
            b.Width = panel.ClientSize.Width - 40
            b.Height = 84
            b.TextAlign = ContentAlignment.MiddleLeft
            b.Font = New Font("Segoe UI", 11)
            ' For the last-used box with Codigo "C1", an empty Grupo and an empty Concede, line
            ' one is "▶ C1 · desc   (Sucursal)   · la de la vez pasada" and line two is "Concede:
            ' solo vender". The third line appears only when AbiertaPor is not empty.
            b.Text = If(c.CajaId.ToString() = ultima, "▶ ", "") & c.Codigo & " · " & c.Descripcion & "   (" & c.Sucursal & If(c.Grupo <> "", ", " & c.Grupo, "") & ")" & If(c.CajaId.ToString() = ultima, "   · la de la vez pasada", "") & Environment.NewLine &
                "Concede: " & If(c.Concede = "", "solo vender", c.Concede) &
                If(c.AbiertaPor <> "", Environment.NewLine & "Abierta por " & c.AbiertaPor & ": su turno se cierra en la copia", "")
            If c.CajaId.ToString() = ultima Then
                b.Font = New Font("Segoe UI", 11, FontStyle.Bold)
                b.BackColor = Color.FromArgb(214, 234, 248)
            End If
            ' In VB each For Each iteration has its own c, so each button's handler passes its own
            ' box.
            AddHandler b.Click, Sub() Tomar(c)
            panel.Controls.Add(b)
        Next
    End Sub

    Private Sub Tomar(c As CajaPruebaOpcionDTO)
        Cursor = Cursors.WaitCursor
        Try
            ' Resultado is set only when preparation succeeds. On failure the dialog stays open so
            ' another box can be chosen.
            Resultado = ClienteApi.PrepararCajeroDePrueba(c.CajaId)
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        Cursor = Cursors.Default
        ' A failure to save the preference is ignored, so it cannot undo or block taking a box
        ' that is already prepared.
        Try
            ConfigCliente.Guardar(ClaveUltima, c.CajaId.ToString())
        Catch
        End Try
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class

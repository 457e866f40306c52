''' <summary>
''' El texto de guia de una caja vacia (el PlaceholderText de .NET 5+, que net48 no tiene): se ve
''' en gris dentro de la caja mientras esta vacia y sin el foco.
''' </summary>
Public Module TextoGuia

    Private ReadOnly _guias As New Runtime.CompilerServices.ConditionalWeakTable(Of TextBox, Label)

    ''' <summary>Pone la guia y devuelve la misma caja (para usarse al crearla).</summary>
    Public Function Con(caja As TextBox, texto As String) As TextBox
        Poner(caja, texto)
        Return caja
    End Function

    Public Sub Poner(caja As TextBox, texto As String)
        Dim guia As Label = Nothing
        If Not _guias.TryGetValue(caja, guia) Then
            guia = New Label() With {.ForeColor = Color.Gray, .AutoSize = False, .Dock = DockStyle.Fill,
                                     .TextAlign = ContentAlignment.MiddleLeft, .Cursor = Cursors.IBeam}
            _guias.Add(caja, guia)
            caja.Controls.Add(guia)
            Dim actualizar As Action = Sub()
                                 guia.BackColor = caja.BackColor
                                 guia.Font = caja.Font
                                 guia.Visible = caja.Text = "" AndAlso Not caja.Focused AndAlso guia.Text <> ""
                             End Sub
            AddHandler caja.TextChanged, Sub() actualizar()
            AddHandler caja.GotFocus, Sub() actualizar()
            AddHandler caja.LostFocus, Sub() actualizar()
            AddHandler caja.BackColorChanged, Sub() actualizar()
            AddHandler guia.Click, Sub() caja.Focus()
            guia.Tag = actualizar
        End If
        guia.Text = If(texto, "")
        DirectCast(guia.Tag, Action)()
    End Sub

    Public Function De(caja As TextBox) As String
        Dim guia As Label = Nothing
        Return If(caja IsNot Nothing AndAlso _guias.TryGetValue(caja, guia), guia.Text, "")
    End Function

End Module

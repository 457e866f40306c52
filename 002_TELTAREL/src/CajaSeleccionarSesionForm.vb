''' <summary>
''' Pide que se elija una caja de la sucursal, mostrando la sesion (caja
''' y fecha de apertura) para desambiguar.
''' </summary>
Public Class CajaSeleccionarSesionForm
    Inherits Form

    Private ReadOnly lista As New ListBox
    Public ReadOnly Property SesionSeleccionada As CajaSesionDTO


    Public Sub New(sesiones As List(Of CajaSesionDTO),
                   Optional titulo As String = "Selecciona la caja a cerrar",
                   Optional textoAceptar As String = "Cerrar esta caja")
        Me.Text = titulo
        Me.Width = 380 : Me.Height = 300
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False : Me.MinimizeBox = False

        lista.SetBounds(20, 20, 320, 180)
        For Each s In sesiones
            ' For a session with a CajaId, the branch's boxes are fetched and the label is taken
            ' from the matching Codigo and Descripcion. It falls back to "Caja {id}" when none
            ' matches. A session without a CajaId shows "Sesion #{Id}".
            Dim nombre = If(s.CajaId.HasValue,
                ClienteApi.ObtenerCajasSucursal(s.SucursalId).Where(Function(c) c.Id = s.CajaId.Value).Select(Function(c) $"{c.Codigo} - {c.Descripcion}").DefaultIfEmpty($"Caja {s.CajaId.Value}").First(),
                $"Sesion #{s.Id}")
            ' Example label: "C1 - Mostrador (abierta 05/03 14:30)".
            lista.Items.Add(New CajaSeleccionable(s, $"{nombre} (abierta {s.FechaApertura:dd/MM HH:mm})"))
        Next
        lista.DisplayMember = "Etiqueta"
        ' Preselecting the first item lets accept work at once. With an empty list nothing is
        ' selected, and accept then does nothing.
        If lista.Items.Count > 0 Then lista.SelectedIndex = 0
        Me.Controls.Add(lista)

        Dim aceptar As New Button() With {.Text = textoAceptar, .Left = 20, .Top = 215, .Width = 160}
        Dim cancelar As New Button() With {.Text = "Cancelar", .Left = 190, .Top = 215, .Width = 150}
        Me.Controls.AddRange(New Control() {aceptar, cancelar})
        AddHandler aceptar.Click, Sub()
                                      If lista.SelectedItem Is Nothing Then Exit Sub
                                      ' Assigns the backing field because the property is
                                      ' ReadOnly. It is set only on accept, so it stays Nothing
                                      ' after cancel or closing the window.
                                      Me._SesionSeleccionada = CType(lista.SelectedItem, CajaSeleccionable).Sesion
                                      Me.DialogResult = DialogResult.OK
                                      Me.Close()
                                  End Sub
        AddHandler cancelar.Click, Sub()
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End Sub
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Pairs each session with its display text. Both DisplayMember "Etiqueta" and ToString show
    ''' the label.
    ''' </summary>
    Private Class CajaSeleccionable
        Public Property Sesion As CajaSesionDTO
        Public Property Etiqueta As String
        Public Sub New(sesion As CajaSesionDTO, etiqueta As String)
            Me.Sesion = sesion : Me.Etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class

End Class

''' <summary>Teclado en pantalla que aparece al tocar un campo de texto, solo mientras esta abierta alguna pantalla de caja o almacen.</summary>
Public Module TecladoFlotante

    ''' <summary>Indica si esta abierta una pantalla de venta, de cajero o de almacen; solo ahi se ofrece el teclado flotante.</summary>
    Public Function EnCaja() As Boolean
        ' Every open form is checked, so a dialog opened over a sale or warehouse screen also gets
        ' the keyboard.
        For Each f As Form In Application.OpenForms
            If TypeOf f Is VentaForm OrElse TypeOf f Is VentaTactilForm OrElse TypeOf f Is CajeroShellForm OrElse TypeOf f Is AlmacenShellForm Then Return True
        Next
        Return False
    End Function

    ''' <summary>Al hacer clic en la caja de texto, si estamos en caja y el campo es editable, abre el teclado flotante y copia lo capturado. Fuera de caja no hace nada. Se llama una sola vez por caja de texto.</summary>
    Public Sub Vincular(caja As TextBox, titulo As String)
        ' Each call adds another handler. A second call on the same box would open the keyboard
        ' twice per click.
        AddHandler caja.Click, Sub()
                                   If Not EnCaja() OrElse caja.ReadOnly OrElse Not caja.Enabled Then Return
                                   ' Any PasswordChar or the system mask counts as a password, so
                                   ' the captured text is masked too.
                                   Dim nuevo As String = Capturar(caja.FindForm(), titulo, caja.Text, caja.PasswordChar <> Nothing OrElse caja.UseSystemPasswordChar)
                                   ' Nothing means cancelled and the box keeps its text. An
                                   ' accepted empty string clears it.
                                   If nuevo IsNot Nothing Then caja.Text = nuevo
                               End Sub
    End Sub

    ''' <summary>Abre una ventana chica con una caja de texto y el teclado tactil. Devuelve el texto aceptado, o Nothing si se cancelo.</summary>
    Public Function Capturar(duena As IWin32Window, titulo As String, valorInicial As String, Optional esContrasena As Boolean = False) As String
        Using f As New Form With {
            .Text = titulo,
            .FormBorderStyle = FormBorderStyle.FixedDialog,
            .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False,
            .StartPosition = FormStartPosition.CenterParent, .TopMost = True}

            Dim t As New TecladoTactil(ModoTeclado.Letras) With {.Left = 16, .Top = 70}
            ' A Nothing initial value starts as an empty box.
            Dim caja = New TextBox With {.Left = 16, .Top = 16, .Width = t.Width, .Text = If(valorInicial, ""), .Font = New Font("Segoe UI", 18, FontStyle.Bold)}
            If esContrasena Then caja.PasswordChar = "●"c

            t.TextoAsociado = caja
            ' Enter on the on-screen keyboard accepts, just like the physical Enter key.
            AddHandler t.EnterPresionado, Sub()
                                              f.DialogResult = DialogResult.OK : f.Close()
                                          End Sub
            AddHandler caja.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                         If e.KeyCode = Keys.Enter Then
                                             ' The key press is suppressed so the box does not
                                             ' also handle the Enter.
                                             e.SuppressKeyPress = True
                                             f.DialogResult = DialogResult.OK : f.Close()
                                         End If
                                     End Sub
            f.Controls.Add(caja) : f.Controls.Add(t)
            f.ClientSize = New Size(t.Right + 16, t.Bottom + 16)
            AddHandler f.Shown, Sub()
                                    ' The caret goes to the end so typing adds to the current
                                    ' value instead of replacing it.
                                    caja.Focus() : caja.SelectionStart = caja.Text.Length
                                End Sub
            ' The text is read before Using disposes the form. Closing the window any other way
            ' returns Nothing.
            Return If(f.ShowDialog(duena) = DialogResult.OK, caja.Text, Nothing)
        End Using
    End Function

End Module

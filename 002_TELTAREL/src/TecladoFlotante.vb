''' <summary>
''' Teclado táctil flotante que se engancha a los campos de captura de las
''' ventanas operativas del sistema. Al hacer clic/tocar la caja de texto
''' asociada se abre una ventana pequeña con el teclado.
''' </summary>
Public Module TecladoFlotante

  ''' <summary>
  ''' True si hay abierta alguna ventana operativa (venta, venta táctil, cajero o almacén).
  ''' </summary>
  Public Function EnCaja() As Boolean
    For Each f As Form In Application.OpenForms
      If TypeOf f Is VentaForm OrElse TypeOf f Is VentaTactilForm OrElse
         TypeOf f Is CajeroShellForm OrElse TypeOf f Is AlmacenShellForm Then Return True
    Next
    Return False
  End Function

  ''' <summary>Engancha el teclado numérico a la columna de cantidad de un grid.</summary>
  Public Sub EnlazarCantidadTactil(grid As DataGridView, Optional columna As String = "Cantidad", Optional columnaTitulo As String = "Descripcion")
    AddHandler grid.CellClick, Sub(s, e)
                                 ' Header clicks have row index -1 and are ignored, and the pad
                                 ' only opens while a sales, cashier or warehouse window is open.
                                 If e.RowIndex < 0 OrElse Not EnCaja() Then Return
                                 If grid.Columns(e.ColumnIndex).Name <> columna Then Return
                                 If grid.Columns(e.ColumnIndex).ReadOnly Then Return
                                 ' Commits any open cell edit before the pad opens, so the value
                                 ' written afterwards goes into a committed cell.
                                 grid.EndEdit()
                                 Dim titulo = "Cantidad"
                                 ' The label column is optional. Without it the title is just
                                 ' "Cantidad".
                                 If grid.Columns.Contains(columnaTitulo) Then titulo = titulo & ": " & Convert.ToString(grid.Rows(e.RowIndex).Cells(columnaTitulo).Value)
                                 Dim r = CapturarNumero(grid.FindForm(), titulo, "")
                                 Dim n As Decimal
                                 ' Cancel, text that does not parse as a number in the current
                                 ' culture, or a negative number all leave the cell unchanged.
                                 ' Zero is accepted.
                                 If r IsNot Nothing AndAlso Decimal.TryParse(r, n) AndAlso n >= 0 Then grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = n
                               End Sub
  End Sub

  ''' <summary>Teclado numérico grande solo-números que devuelve el texto confirmado.</summary>
  Public Function CapturarNumero(duena As IWin32Window, titulo As String, valorInicial As String, Optional permitirPunto As Boolean = True) As String
    Using f As New Form With {.Text = titulo, .FormBorderStyle = FormBorderStyle.FixedToolWindow,
                              .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False,
                              .StartPosition = FormStartPosition.CenterScreen, .TopMost = True}

      Dim caja As New TextBox With {.Left = 16, .Top = 16, .Text = If(valorInicial, ""), .TextAlign = HorizontalAlignment.Right,
                                    .Font = New Font("Segoe UI", 20, FontStyle.Bold)}
      Dim t As New TecladoTactil(ModoTeclado.Numeros) With {.Left = 16, .Top = 76, .PermitirPunto = permitirPunto}
      ' The keyboard's width sets the width of the box and of the button, so all three line up.
      caja.Width = t.Width : t.TextoAsociado = caja
      Dim ac As New Button With {.Text = "Aceptar", .Left = 16, .Width = t.Width, .Height = 56, .Top = t.Bottom + 8,
                                 .Font = New Font("Segoe UI", 14, FontStyle.Bold)}

      AddHandler ac.Click, Sub()
                             f.DialogResult = DialogResult.OK
                             f.Close()
                           End Sub
      AddHandler caja.KeyDown, Sub(s, e)
                                 ' The key press is suppressed so the Enter keystroke does not
                                 ' reach the box.
                                 If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : f.DialogResult = DialogResult.OK : f.Close()
                               End Sub
      f.Controls.AddRange(New Control() {caja, t, ac})
      ' The 16-pixel right and bottom margins match the 16-pixel left and top offsets.
      f.ClientSize = New Size(t.Right + 16, ac.Bottom + 16)
      AddHandler f.Shown, Sub()
                            caja.Focus()
                            ' The text is selected so the first digit typed replaces the initial
                            ' value.
                            caja.SelectAll()
                          End Sub

      ' Closing the window from its title bar does not set OK, so Nothing is returned. The text is
      ' read before Using disposes the form.
      Return If(f.ShowDialog(duena) = DialogResult.OK, caja.Text, Nothing)
    End Using
  End Function

  ''' <summary>
  ''' Abre el teclado flotante y, al aceptar, devuelve el texto introducido.
  ''' Devuelve Nothing si el usuario cancela.
  ''' </summary>
  Public Function Capturar(duena As IWin32Window, titulo As String, valorInicial As String, Optional esContrasena As Boolean = False) As String
    Using f As New Form With {.Text = titulo, .FormBorderStyle = FormBorderStyle.FixedToolWindow,
                              .MaximizeBox = False, .MinimizeBox = False, .ShowInTaskbar = False,
                              .StartPosition = FormStartPosition.CenterScreen, .TopMost = True}

      Dim caja As New TextBox With {.Left = 16, .Top = 16, .Text = If(valorInicial, ""),
                                    .Font = New Font("Segoe UI", 18, FontStyle.Bold)}
      If esContrasena Then caja.PasswordChar = "●"c

      Dim t As New TecladoTactil(ModoTeclado.Letras) With {.Left = 16, .Top = 70}
      caja.Width = t.Width
      t.TextoAsociado = caja

      AddHandler t.EnterPresionado, Sub()
                                      f.DialogResult = DialogResult.OK
                                      f.Close()
                                    End Sub
      AddHandler caja.KeyDown, Sub(s, e)
                                 If e.KeyCode = Keys.Enter Then
                                   e.SuppressKeyPress = True
                                   f.DialogResult = DialogResult.OK
                                   f.Close()
                                 End If
                               End Sub

      f.Controls.AddRange(New Control() {caja, t})
      f.ClientSize = New Size(t.Right + 16, t.Bottom + 16)
      AddHandler f.Shown, Sub()
                            caja.Focus()
                            ' The caret goes to the end so typing adds to the existing text.
                            caja.SelectionStart = caja.Text.Length
                          End Sub

      Return If(f.ShowDialog(duena) = DialogResult.OK, caja.Text, Nothing)
    End Using
  End Function

  ''' <summary>
  ''' Engancha el teclado flotante a una caja de captura. Cada clic/toque sobre
  ''' la caja, mientras haya una ventana operativa abierta, abre el teclado.
  ''' </summary>
  Public Sub Vincular(caja As TextBox, titulo As String)
    AddHandler caja.Click, Sub()
                             If Not EnCaja() Then Return
                             If caja.ReadOnly OrElse Not caja.Enabled Then Return
                             Dim r = Capturar(caja.FindForm(), titulo, caja.Text,
                                              caja.PasswordChar <> Nothing OrElse caja.UseSystemPasswordChar)
                             ' Cancelling leaves the box unchanged. An empty accepted text clears
                             ' it.
                             If r IsNot Nothing Then caja.Text = r
                           End Sub
  End Sub

End Module

''' <summary>
''' Selector tactil de banco para la caja: un buscador con teclado en la pantalla y la lista de
''' resultados debajo. Si el banco del cliente no existe en la tabla de bancos, el cajero lo
''' escribe aqui y no se pierde la busqueda.
''' </summary>
Public Class BuscarBancoTactilForm
    Inherits Form

    ''' <summary>Renglon de banco con su id y nombre; ToString muestra el nombre en la lista.</summary>
    Private Class BancoItem
        Public ReadOnly Id As Integer
        Public ReadOnly Nombre As String
        Public Sub New(idBanco As Integer, nombreBanco As String)
            Me.Id = idBanco
            Me.Nombre = nombreBanco
        End Sub
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

    Private ReadOnly txtBusqueda As New TextBox With {.Font = New Font("Segoe UI", 16)}
    ''' <summary>
    ''' Without IntegralHeight the list keeps the exact 250 height, so the keyboard position below
    ''' it is fixed.
    ''' </summary>
    Private ReadOnly lstBancos As New ListBox With {.Font = New Font("Segoe UI", 16), .IntegralHeight = False}
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly bancos As DataTable

    Public Property BancoId As Integer?
    Public Property BancoNombre As String = ""

    Public Sub New(bancos As DataTable)
        Me.bancos = bancos
        Me.Text = "Otro banco"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' Buscador arriba con su etiqueta; la lista de resultados y el teclado en columna debajo.
        Controls.Add(New Label() With {.Text = "Banco", .Left = 20, .Top = 22, .Width = 70, .Font = New Font("Segoe UI", 12, FontStyle.Bold)})
        txtBusqueda.SetBounds(95, 15, 500, 36)
        Controls.Add(txtBusqueda)
        lstBancos.SetBounds(20, 60, 700, 250)
        Controls.Add(lstBancos)
        teclado.TextoAsociado = txtBusqueda
        teclado.Location = New Point(20, lstBancos.Bottom + 12)
        Controls.Add(teclado)
        ' Computed after the keyboard is placed: the right and bottom edges of list and keyboard
        ' plus a 20 margin.
        Me.ClientSize = New Size(Math.Max(lstBancos.Right, teclado.Right) + 20, teclado.Bottom + 20)

        AddHandler txtBusqueda.TextChanged, Sub(s, e) Filtrar()
        ' Enter elige el primer resultado; sin coincidencias, el texto escrito es el banco a mano.
        AddHandler txtBusqueda.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.Enter Then
                                                e.SuppressKeyPress = True
                                                TomarPrimero()
                                            End If
                                            ' Down moves to the list and selects its first entry,
                                            ' so Enter there picks it.
                                            If e.KeyCode = Keys.Down AndAlso lstBancos.Items.Count > 0 Then
                                                lstBancos.Focus()
                                                lstBancos.SelectedIndex = 0
                                            End If
                                        End Sub
        AddHandler teclado.EnterPresionado, Sub() TomarPrimero()
        ' A click on empty space leaves SelectedItem as Nothing; Elegir then does nothing.
        AddHandler lstBancos.Click, Sub(s, e) Elegir(lstBancos.SelectedItem)
        AddHandler lstBancos.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Elegir(lstBancos.SelectedItem)
                                          End If
                                      End Sub
        ' Empty text lists every bank, so the form opens with the full table.
        Filtrar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Focus is set here because before the form is shown the call has no effect.
        txtBusqueda.Focus()
    End Sub

    Private Sub Filtrar()
        Dim texto = txtBusqueda.Text.Trim()
        lstBancos.BeginUpdate()
        lstBancos.Items.Clear()
        ' A null table gives an empty list, so Enter always takes the typed text as the bank name.
        If bancos IsNot Nothing Then
            For Each fila As DataRow In bancos.Rows
                Dim nombre = fila("nombre").ToString()
                ' Case-insensitive substring match; empty text matches every row.
                If texto = "" OrElse nombre.IndexOf(texto, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    lstBancos.Items.Add(New BancoItem(Convert.ToInt32(fila("id")), nombre))
                End If
            Next
        End If
        lstBancos.EndUpdate()
    End Sub

    ' Elige primero la lista y, si no hay resultados, el texto tecleado como nombre libre.
    Private Sub TomarPrimero()
        If lstBancos.Items.Count > 0 Then
            Elegir(lstBancos.Items(0))
        ElseIf txtBusqueda.Text.Trim() <> "" Then
            ' BancoId as Nothing marks a name typed by hand, not in the table. Whitespace-only
            ' text does nothing and the dialog stays open.
            BancoId = Nothing
            ' Stored trimmed and upper case, whatever the cashier typed.
            BancoNombre = txtBusqueda.Text.Trim().ToUpperInvariant()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Elegir(item As Object)
        Dim banco = TryCast(item, BancoItem)
        ' Anything other than a BancoItem, including Nothing, is ignored.
        If banco Is Nothing Then Return
        BancoId = banco.Id
        BancoNombre = banco.Nombre
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

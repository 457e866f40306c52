' Lets the user pick a bank at the till from a DataTable supplied by the caller (columns id and
' nombre), filtering it in memory on every text change. A letters-only touch keyboard types into
' the search box. Enter, from the keyboard or the hardware key, takes the first match or, when
' nothing matches, accepts the typed text as an uncatalogued bank. Clicking or pressing Enter on
' the list picks that item. The choice is left in BancoId and BancoNombre with DialogResult.OK.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Busqueda tactil de un banco en la caja de la tienda. El teclado es
''' solo letras.
''' </summary>
Public Class BuscarBancoTactilForm
    Inherits Form

    ''' <summary>
    ''' Holds one bank for the list; ToString returns the name, which is what the ListBox displays.
    ''' </summary>
    Private Class BancoItem
        Public ReadOnly Id As Integer
        Public ReadOnly Nombre As String

        Public Sub New(id As Integer, nombre As String)
            Me.Id = id
            Me.Nombre = nombre
        End Sub

        Public Overrides Function ToString() As String
            Return Nombre
        End Function

    End Class

    Private ReadOnly txtBusqueda As New TextBox With {.Font = New Drawing.Font("Segoe UI", 16)}
    ''' <summary>
    ''' IntegralHeight off keeps the list at exactly the height it is given instead of snapping to
    ''' whole rows.
    ''' </summary>
    Private ReadOnly lstBancos As New ListBox With {.Font = New Drawing.Font("Segoe UI", 16), .IntegralHeight = False}
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly bancos As DataTable

    ' Resultado: el banco elegido (BancoId = Nothing si se capturo uno no
    ' catalogado).
    Public Property BancoId As Integer?
    Public Property BancoNombre As String = ""

    Public Sub New(bancos As DataTable)
        Me.bancos = bancos
        Me.Text = "Otro banco"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Me.Controls.Add(New Label With {.Text = "Banco", .Left = 20, .Top = 22, .Width = 70, .Font = New Drawing.Font("Segoe UI", 12, FontStyle.Bold)})
        txtBusqueda.SetBounds(95, 15, 500, 36)
        Me.Controls.Add(txtBusqueda)

        lstBancos.SetBounds(20, 60, 700, 250)
        Me.Controls.Add(lstBancos)

        ' The keyboard is given the search box as its target and is placed 12 pixels under the
        ' list.
        teclado.TextoAsociado = txtBusqueda
        teclado.Location = New Drawing.Point(20, lstBancos.Bottom + 12)
        Me.Controls.Add(teclado)
        ' The client area is sized from whichever of list or keyboard reaches further right and
        ' from the keyboard's bottom, plus a 20-pixel margin.
        Me.ClientSize = New Drawing.Size(Math.Max(lstBancos.Right, teclado.Right) + 20, teclado.Bottom + 20)

        AddHandler txtBusqueda.TextChanged, Sub() Filtrar()
        AddHandler txtBusqueda.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.Enter Then
                                                e.SuppressKeyPress = True
                                                TomarPrimero()
                                            End If
                                            ' Down arrow moves focus into the list and selects its
                                            ' first item, but only when there is one.
                                            If e.KeyCode = Keys.Down AndAlso lstBancos.Items.Count > 0 Then
                                                lstBancos.Focus()
                                                lstBancos.SelectedIndex = 0
                                            End If
                                        End Sub
        AddHandler teclado.EnterPresionado, Sub() TomarPrimero()
        ' A click on empty space leaves SelectedItem as Nothing, which Elegir ignores.
        AddHandler lstBancos.Click, Sub() Elegir(lstBancos.SelectedItem)
        AddHandler lstBancos.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Elegir(lstBancos.SelectedItem)
                                          End If
                                      End Sub

        ' With the box still empty, this first pass lists every bank.
        Filtrar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Focus is set once the window is shown, so typing goes straight to the search box.
        txtBusqueda.Focus()
    End Sub

    Private Sub Filtrar()
        Dim filtro = txtBusqueda.Text.Trim()
        lstBancos.BeginUpdate()
        lstBancos.Items.Clear()
        ' A null table just leaves the list empty, so Enter falls back to accepting the typed
        ' text.
        If bancos IsNot Nothing Then
            For Each fila As DataRow In bancos.Rows
                Dim nombre = fila("nombre").ToString()
                ' Case-insensitive substring match: "sur" matches "Banco del Sur".
                If filtro = "" OrElse nombre.IndexOf(filtro, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    lstBancos.Items.Add(New BancoItem(Convert.ToInt32(fila("id")), nombre))
                End If
            Next
        End If
        lstBancos.EndUpdate()
    End Sub

    ''' <summary>
    ''' Example: no bank matches "caja popular", so BancoId becomes Nothing and BancoNombre "CAJA
    ''' POPULAR"; with empty text and no matches nothing happens.
    ''' </summary>
    Private Sub TomarPrimero()
        If lstBancos.Items.Count > 0 Then
            Elegir(lstBancos.Items(0))
        ElseIf txtBusqueda.Text.Trim() <> "" Then
            BancoId = Nothing
            BancoNombre = txtBusqueda.Text.Trim().ToUpperInvariant()
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub Elegir(item As Object)
        Dim fila = TryCast(item, BancoItem)
        If fila IsNot Nothing Then
            BancoId = fila.Id
            BancoNombre = fila.Nombre
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

End Class

''' <summary>
''' A modal dialog that captures a card payment for a given amount: the issuing bank, the optional
''' last four digits, the authorization number and, when there are several, a terminal or account.
''' Bank buttons must exist and be in botonesBanco before CargarBancos fills them, which is why
''' Construir calls it only after the button loop. The current bank choice lives in bancoElegidoId
''' and bancoElegidoNombre, which ElegirBanco writes and which PintarBancoElegido and Aceptar read.
''' The public properties are set only in Aceptar, just before the dialog closes with OK.
''' </summary>
Public Class TarjetaPagoForm

    Private bancosCatalogo As DataTable
    Private ReadOnly botonesBanco As New List(Of Button)
    ''' <summary>
    ''' Nothing until a bank is chosen. Aceptar checks only the name, so a choice with a name but no
    ''' id is still accepted.
    ''' </summary>
    Private bancoElegidoId As Integer?
    Private bancoElegidoNombre As String = ""

    Public Property Banco As String
    ''' <summary>Id del banco en el catalogo (emisor de la tarjeta); Nothing si no viene del catalogo.</summary>
    Public Property BancoId As Integer?
    Public Property Referencia As String
    ''' <summary>Etiqueta de la terminal/cuenta elegida ("Santander Crédito").</summary>
    Public Property Terminal As String
    ''' <summary>Id de la terminal elegida; Nothing si no hay terminal elegida.</summary>
    Public Property TerminalId As Integer?

    ''' <summary>Bancos principales de fábrica, en orden de preferencia para los botones.</summary>
    Private Shared ReadOnly BancosPrincipalesDeFabrica As String() = {
        "BBVA MEXICO", "BANAMEX", "SANTANDER", "BANORTE", "BANCOPPEL",
        "BANCO AZTECA", "HSBC", "NU MEXICO", "SCOTIABANK", "INBURSA"}

    ''' <param name="cajaId">Caja abierta del cajero (para listar sus terminales).</param>
    ''' <param name="formaPagoId">Id de la forma de pago tarjeta elegida.</param>
    Public Sub New(formaPagoNombre As String, importe As Decimal, Optional cajaId As Integer? = Nothing, Optional formaPagoId As Integer = 0)
        Text = "Pago con " & formaPagoNombre
        Width = 700
        Height = 340
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Construir(formaPagoNombre, importe)
        CargarTerminales(cajaId, formaPagoId)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir(formaPagoNombre As String, importe As Decimal)
        Controls.Add(New Label With {.Text = "Importe a cobrar", .Left = 20, .Top = 18, .Width = 140})
        Controls.Add(New Label With {.Text = importe.ToString("N2"), .Left = 170, .Top = 18, .Width = 180, .Font = New Font(Font, FontStyle.Bold)})

        Controls.Add(New Label With {.Text = "Banco emisor", .Left = 20, .Top = 62, .Width = 140})
        ' Seven slots on a four-column grid. Indexes 0–5 become catalog buttons and index 6 reuses
        ' btnOtroBanco. For example, i=5 gives column 1, row 1 (left 284, top 114), and i=6 gives
        ' left 398, top 114.
        For i As Integer = 0 To 6
            Dim btn As Button
            If i < 6 Then
                btn = New Button() With {.TabStop = False, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9.5, FontStyle.Bold)}
            Else
                btn = btnOtroBanco
            End If
            btn.SetBounds(170 + (i Mod 4) * 114, 52 + (i \ 4) * 62, 108, 56)
            Controls.Add(btn)
            ' Only catalog buttons go into botonesBanco, so colouring and filling treat the
            ' other-bank button separately.
            If i < 6 Then botonesBanco.Add(btn)
        Next
        AddHandler btnOtroBanco.Click, AddressOf BuscarOtroBanco
        ' This must run after the loop, because the number of buttons filled comes from
        ' botonesBanco.Count.
        CargarBancos()

        Dim y = 188
        Controls.Add(New Label With {.Text = "Ultimos 4 (opcional)", .Left = 20, .Top = y + 3, .Width = 145})
        txtUltimosDigitos.SetBounds(170, y, 100, 26)
        txtUltimosDigitos.MaxLength = 4
        Controls.Add(txtUltimosDigitos)

        Controls.Add(New Label With {.Text = "No. de autorizacion", .Left = 20, .Top = y + 40, .Width = 145})
        txtAutorizacion.SetBounds(170, y + 37, 210, 26)
        Controls.Add(txtAutorizacion)

        lblTerminal.SetBounds(20, y + 80, 145, 22)
        lblTerminal.Text = "Cuenta / terminal"
        Controls.Add(lblTerminal)
        cboTerminal.SetBounds(170, y + 74, 330, 32)
        Controls.Add(cboTerminal)

        ' The keypad starts bound to the authorization box, which OnShown focuses. The GotFocus
        ' handlers below rebind it to whichever of the two boxes gets focus.
        teclado.TextoAsociado = txtAutorizacion
        teclado.SetBounds(640, 52, teclado.Width, teclado.Height)
        Controls.Add(teclado)
        For Each t As TextBox In {txtUltimosDigitos, txtAutorizacion}
            AddHandler t.GotFocus, Sub() teclado.TextoAsociado = t
        Next

        Dim btnOk As New Button With {.Text = "Aceptar", .Left = 170, .Top = y + 118, .Width = 220, .Height = 56, .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(0, 150, 60), .ForeColor = Color.White, .Font = New Font("Segoe UI", 14, FontStyle.Bold)}
        Dim btnNo As New Button With {.Text = "Cancelar", .Left = 400, .Top = y + 118, .Width = 140, .Height = 56, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        Controls.AddRange({btnOk, btnNo})
        AddHandler btnOk.Click, AddressOf Aceptar
        AddHandler btnNo.Click, AddressOf Cancelar

        AcceptButton = btnOk
        CancelButton = btnNo
        ' This replaces the Width and Height set in the constructor. The client area is sized to
        ' reach the keypad's right edge and the lower of the keypad and the OK button, plus a
        ' 20-pixel margin.
        ClientSize = New Size(teclado.Right + 20, Math.Max(teclado.Bottom, btnOk.Bottom) + 20)
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        txtAutorizacion.Focus()
    End Sub

    ' Carga el catalogo de bancos y deja los primeros en los botones, en este orden:
    ' 1) mas usados (si el catalogo trae la columna uso), 2) los 10 principales de fabrica,
    ' 3) resto alfabetico. "Otro banco..." (buscador) siempre disponible: los que no alcanzan
    ' en botones se eligen por ahi.
    Private Sub CargarBancos()
        ' If the catalog call fails, bancosCatalogo stays Nothing. Every bank button is then
        ' hidden, and the search dialog receives Nothing.
        Try
            bancosCatalogo = ClienteApi.ObtenerBancos(True)
        Catch
            bancosCatalogo = Nothing
        End Try
        Dim todos = If(bancosCatalogo Is Nothing, New List(Of DataRow)(), bancosCatalogo.Rows.Cast(Of DataRow)().ToList())
        Dim tieneUso = bancosCatalogo IsNot Nothing AndAlso bancosCatalogo.Columns.Contains("uso")

        ' Principales de fabrica: por nombre, sin distinguir mayusculas.
        Dim idxPrincipal As Func(Of String, Integer) =
            Function(nombre)
                Dim i = Array.FindIndex(BancosPrincipalesDeFabrica,
                    Function(p) String.Equals(p, nombre, StringComparison.OrdinalIgnoreCase))
                ' Names outside the factory list get 999, so they sort after all ten factory
                ' banks.
                Return If(i >= 0, i, 999)
            End Function

        ' Names starting with "OTRO" never get a button. The sort is by usage descending (0
        ' without the column or with DBNull), then factory position, then name. For example,
        ' AFIRME with uso 9 and BANORTE and BBVA MEXICO with uso 5 give AFIRME, BBVA MEXICO,
        ' BANORTE.
        Dim ordenados = todos.Where(Function(r) Not r("nombre").ToString().StartsWith("OTRO", StringComparison.OrdinalIgnoreCase)) _
            .OrderByDescending(Function(r) If(tieneUso AndAlso Not IsDBNull(r("uso")), Convert.ToInt32(r("uso")), 0)) _
            .ThenBy(Function(r) idxPrincipal(r("nombre").ToString())) _
            .ThenBy(Function(r) r("nombre").ToString()) _
            .ToList()
        ' At most one row per button, so six here; the rest are reachable only through the search.
        Dim elegidos = ordenados.Take(botonesBanco.Count).ToList()

        For i As Integer = 0 To botonesBanco.Count - 1
            Dim btn = botonesBanco(i)
            ' Unfilled buttons are hidden, and PintarBancoElegido never marks a hidden button as
            ' active.
            If i >= elegidos.Count Then
                btn.Visible = False
                Continue For
            End If
            ' These are locals inside the loop, so each click lambda keeps its own id and name.
            Dim bancoId = Convert.ToInt32(elegidos(i)("id"))
            Dim bancoNombre = elegidos(i)("nombre").ToString()
            btn.Text = bancoNombre
            btn.Tag = bancoId
            AddHandler btn.Click, Sub() ElegirBanco(bancoId, bancoNombre)
        Next
        PintarBancoElegido()
    End Sub

    ' Terminales (cuentas) ligadas a la forma de pago tarjeta para esta caja. Con menos de dos
    ' opciones, o sin caja o forma de pago, se ocultan y no se elige terminal.
    Private Sub CargarTerminales(cajaId As Integer?, formaPagoId As Integer)
        Dim terminales As List(Of TerminalOpcionCobroDTO)
        Try
            terminales = If(cajaId.HasValue AndAlso formaPagoId > 0,
                            ClienteApi.ObtenerOpcionesTerminalCobro(cajaId.Value, formaPagoId),
                            New List(Of TerminalOpcionCobroDTO)())
        Catch
            terminales = New List(Of TerminalOpcionCobroDTO)()
        End Try
        ' With fewer than two options nothing is offered. Aceptar reads the combo only while it is
        ' visible, so TerminalId ends as Nothing.
        If terminales Is Nothing OrElse terminales.Count < 2 Then
            lblTerminal.Visible = False
            cboTerminal.Visible = False
            Return
        End If
        cboTerminal.DisplayMember = "Etiqueta"
        cboTerminal.ValueMember = "Id"
        cboTerminal.DataSource = terminales
        ' FindIndex gives -1 when no option is marked default, and Math.Max then selects the first
        ' option.
        Dim i = terminales.FindIndex(Function(o) o.EsDefault)
        cboTerminal.SelectedIndex = Math.Max(0, i)
    End Sub

    Private Sub ElegirBanco(id As Integer?, nombre As String)
        bancoElegidoId = id
        bancoElegidoNombre = nombre
        PintarBancoElegido()
        txtAutorizacion.Focus()
    End Sub

    Private Sub PintarBancoElegido()
        Dim sel = Color.FromArgb(0, 150, 60)
        Dim base = Color.FromArgb(210, 230, 250)
        Dim enBoton = False
        For Each b In botonesBanco
            ' A button is active only if it is visible, its Tag holds an Integer and that value
            ' equals the chosen id.
            Dim activo = b.Visible AndAlso bancoElegidoId.HasValue AndAlso TypeOf b.Tag Is Integer AndAlso CInt(b.Tag) = bancoElegidoId.Value
            b.BackColor = If(activo, sel, base)
            b.ForeColor = If(activo, Color.White, Color.Black)
            enBoton = enBoton OrElse activo
        Next
        ' A named choice that matches no visible button, such as a bank picked in the search, is
        ' shown as the other-bank button's text, highlighted in green.
        Dim elegidoFueraDeBotones = Not enBoton AndAlso bancoElegidoNombre <> ""
        btnOtroBanco.Text = If(elegidoFueraDeBotones, bancoElegidoNombre, "Otro banco...")
        btnOtroBanco.BackColor = If(elegidoFueraDeBotones, sel, base)
        btnOtroBanco.ForeColor = If(elegidoFueraDeBotones, Color.White, Color.Black)
    End Sub

    Private Sub BuscarOtroBanco(sender As Object, e As EventArgs)
        Using f As New BuscarBancoTactilForm(bancosCatalogo)
            ' Cancelling the search keeps the previous choice.
            If f.ShowDialog(Me) = DialogResult.OK Then ElegirBanco(f.BancoId, f.BancoNombre)
        End Using
    End Sub

    Private Sub Aceptar(sender As Object, e As EventArgs)
        ' The authorization is validated before the bank, so with both missing only the
        ' authorization message appears.
        If String.IsNullOrWhiteSpace(txtAutorizacion.Text) Then
            MessageBox.Show("Captura el numero de autorizacion de la terminal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtAutorizacion.Focus()
            Return
        End If
        If String.IsNullOrWhiteSpace(bancoElegidoNombre) Then
            MessageBox.Show("Toca el banco emisor de la tarjeta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Me.Banco = bancoElegidoNombre.Trim()
        Me.BancoId = bancoElegidoId
        ' When the combo is hidden or holds no terminal object, TerminalId becomes Nothing and
        ' Terminal becomes an empty string.
        Dim terminal = If(cboTerminal.Visible, TryCast(cboTerminal.SelectedItem, TerminalOpcionCobroDTO), Nothing)
        Me.TerminalId = If(terminal Is Nothing, CType(Nothing, Integer?), terminal.Id)
        Me.Terminal = If(terminal Is Nothing, "", terminal.Etiqueta)
        Dim digitos = txtUltimosDigitos.Text.Trim()
        ' For example, "123456" and "4321" give "Auth 123456 / **** 4321". With no digits the
        ' result is just "Auth 123456".
        Me.Referencia = "Auth " & txtAutorizacion.Text.Trim() & If(String.IsNullOrEmpty(digitos), "", " / **** " & digitos)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancelar(sender As Object, e As EventArgs)
        ' Cancel leaves all the public properties unset.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class

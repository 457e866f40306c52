''' <summary>
''' Movimientos de tesoreria: traspaso de dinero de un repositorio a otro (POST /api/tesoreria/traspaso),
''' deposito o retiro de uno solo (DepositoRetiroForm) y cancelacion de un movimiento manual
''' (POST /api/tesoreria/movimientos/cancelar). Abajo, el libro del dia del origen con su saldo corrido.
''' </summary>
Public Class TesoreriaMovimientosForm
    Inherits Form

    ''' <summary>
    ''' Both combos are drop-down lists, so only repositories loaded by CargarRepositorios can be
    ''' chosen. The same ElementoCombo instances fill both.
    ''' </summary>
    Private ReadOnly cboOrigen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboDestino As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtImporte As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly lblSaldos As New Label
    Private ReadOnly lblEstado As New Label
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}

    Public Sub New()
        Text = "Movimientos de tesoreria"
        Width = 1000
        Height = 650
        StartPosition = FormStartPosition.CenterScreen

        Dim traspaso As New GroupBox With {.Text = "Traspaso entre repositorios", .Left = 20, .Top = 12, .Width = 600, .Height = 190}
        UiHelpers.AgregarCampo(traspaso, "Sale de", 15, 28, cboOrigen, 300, 24, 90)
        UiHelpers.AgregarCampo(traspaso, "Entra a", 15, 62, cboDestino, 300, 24, 90)
        UiHelpers.AgregarCampo(traspaso, "Importe", 15, 96, txtImporte, 140, 24, 90)
        UiHelpers.AgregarCampo(traspaso, "Concepto", 15, 130, txtConcepto, 380, 24, 90)
        Dim btnTraspasar As New Button With {.Text = "Traspasar", .Left = 480, .Top = 92, .Width = 105, .Height = 32}
        traspaso.Controls.Add(btnTraspasar)
        lblSaldos.SetBounds(640, 20, 330, 60)
        Dim btnDepositoRetiro As New Button With {.Text = "Deposito o retiro…", .Left = 640, .Top = 90, .Width = 160, .Height = 32}
        Dim btnCancelar As New Button With {.Text = "Cancelar movimiento…", .Left = 810, .Top = 90, .Width = 160, .Height = 32}
        lblEstado.SetBounds(640, 130, 330, 70)
        UiHelpers.AgregarCampo(Me, "Del", 20, 214, dtpDesde, 120, 24, 40)
        UiHelpers.AgregarCampo(Me, "al", 190, 214, dtpHasta, 120, 24, 30)
        Dim btnVer As New Button With {.Text = "Ver libro", .Left = 350, .Top = 212, .Width = 100, .Height = 28}
        grid.SetBounds(20, 248, 950, 350)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({traspaso, lblSaldos, btnDepositoRetiro, btnCancelar, lblEstado, btnVer, grid})
        AddHandler btnTraspasar.Click, Sub() Traspasar()
        AddHandler btnDepositoRetiro.Click, Sub() DepositoRetiro()
        AddHandler btnCancelar.Click, Sub() CancelarMovimiento()
        AddHandler btnVer.Click, Sub() CargarLibro()
        ' Changing the origin refreshes balances and the book, because the book shown is the
        ' origin's. Changing the destination only refreshes balances.
        AddHandler cboOrigen.SelectedIndexChanged, Sub() Refrescar()
        AddHandler cboDestino.SelectedIndexChanged, Sub() MostrarSaldos()

        ' The handlers are attached before this call, so selecting the first origin inside
        ' CargarRepositorios already fires Refrescar and loads balances and book while the form is
        ' being built.
        CargarRepositorios()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarRepositorios()
        Try
            ' Both lists are emptied first so a reload does not duplicate entries.
            cboOrigen.Items.Clear() : cboDestino.Items.Clear()
            For Each r As DataRow In ClienteApi.ObtenerLibrosQueVeo().Rows
                Dim e = New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre")))
                cboOrigen.Items.Add(e) : cboDestino.Items.Add(e)
            Next
            ' Only the origin gets a default. The destination stays empty until the user picks
            ' one, so Traspasar refuses to run until then.
            If cboOrigen.Items.Count > 0 Then cboOrigen.SelectedIndex = 0
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Refrescar()
        MostrarSaldos()
        CargarLibro()
    End Sub

    Private Sub MostrarSaldos()
        Dim texto As New List(Of String)
        Try
            ' Each combo with a selection costs one balance request. An empty combo is skipped, so
            ' with only an origin chosen the label reads "Saldos" followed by that one line.
            For Each cbo In {cboOrigen, cboDestino}
                Dim repo = TryCast(cbo.SelectedItem, ElementoCombo)
                If repo IsNot Nothing Then texto.Add(repo.Etiqueta & ": " & FormatoPos.MonedaConSigno(ClienteApi.ObtenerSaldoRepositorio(repo.Id)))
            Next
            ' If any balance request throws, this line is not reached and lblSaldos keeps its
            ' previous text while the error goes to lblEstado.
            lblSaldos.Text = "Saldos" & Environment.NewLine & String.Join(Environment.NewLine, texto)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub CargarLibro()
        Dim repo = TryCast(cboOrigen.SelectedItem, ElementoCombo)
        ' With no origin selected the grid keeps its previous contents.
        If repo Is Nothing Then Return
        Try
            ' Only the date parts of both pickers are sent, so the time of day they hold does not
            ' matter.
            grid.DataSource = ClienteApi.ObtenerLibroRepositorio(repo.Id, dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' Columns are regenerated on each bind, so the two-decimal "N2" format is reapplied to
            ' every Decimal column each time.
            For Each c As DataGridViewColumn In grid.Columns : If c.ValueType Is GetType(Decimal) Then c.DefaultCellStyle.Format = "N2"
            Next
            ' documento_id is hidden only when the server's table includes it.
            If grid.Columns.Contains("documento_id") Then grid.Columns("documento_id").Visible = False
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Traspasar()
        Dim origen = TryCast(cboOrigen.SelectedItem, ElementoCombo)
        Dim destino = TryCast(cboDestino.SelectedItem, ElementoCombo)
        Dim importe As Decimal
        ' The checks run in this order, and the first one that fails shows its message and returns
        ' without calling the server.
        If origen Is Nothing OrElse destino Is Nothing Then Avisar("Elige de donde sale y a donde entra el dinero.", False) : Return
        If origen.Id = destino.Id Then Avisar("El origen y el destino son el mismo repositorio.", False) : Return
        ' The amount must parse and be greater than zero, so "0", "-5" or "abc" all stop here.
        If Not Decimal.TryParse(txtImporte.Text.Trim(), importe) OrElse importe <= 0 Then Avisar("Escribe un importe mayor a cero.", False) : Return
        Dim concepto = txtConcepto.Text.Trim()
        ' A blank concept is replaced by one built from both labels, e.g. origin "Caja" and
        ' destination "Banco" give "Traspaso de Caja a Banco".
        If concepto = "" Then concepto = "Traspaso de " & origen.Etiqueta & " a " & destino.Etiqueta
        Try
            Dim id = ClienteApi.RegistrarTraspasoTesoreria(origen.Id, destino.Id, importe, concepto)
            Avisar($"Traspaso #{id} registrado: {FormatoPos.MonedaConSigno(importe)} de {origen.Etiqueta} a {destino.Etiqueta}.", True)
            ' The inputs are cleared only after the server accepted the transfer. On failure they
            ' stay for another try.
            txtImporte.Clear() : txtConcepto.Clear()
            Refrescar()
        Catch ex As Exception
            Avisar("No se hizo el traspaso: " & ex.Message, False)
        End Try
    End Sub

    Private Sub DepositoRetiro()
        Dim origen = TryCast(cboOrigen.SelectedItem, ElementoCombo)
        ' When no origin is selected the dialog receives 0 as the repository id. Using disposes
        ' the dialog after it closes.
        Using f As New DepositoRetiroForm(If(origen Is Nothing, 0, origen.Id))
            If f.ShowDialog(Me) = DialogResult.OK Then
                Avisar($"Movimiento #{f.MovimientoId} registrado.", True)
                Refrescar()
            End If
        End Using
    End Sub

    Private Sub CancelarMovimiento()
        ' A cancellation needs a current row, an "id" column in the bound table and a non-null id
        ' there. Book rows whose id is DBNull cannot be chosen.
        If grid.CurrentRow Is Nothing OrElse Not grid.Columns.Contains("id") OrElse IsDBNull(grid.CurrentRow.Cells("id").Value) Then
            Avisar("Elige en el libro el movimiento a cancelar.", False) : Return
        End If
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim motivo = InputBox("Motivo de la cancelacion del movimiento #" & id, Text)
        ' InputBox returns an empty string when dismissed, so both cancelling the prompt and
        ' giving a blank reason end here with no request.
        If motivo.Trim() = "" Then Return
        Try
            ' The text returned by the server is what is shown as the success message.
            Avisar(ClienteApi.CancelarMovimientoTesoreria(id, motivo.Trim()), True)
            Refrescar()
        Catch ex As Exception
            Avisar("No se cancelo: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' lblEstado holds a single message, and each call replaces the last: SeaGreen for success,
    ''' Firebrick for errors.
    ''' </summary>
    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' The ComboBox shows each item through ToString, which returns Etiqueta, while Id is what the
    ''' requests use.
    ''' </summary>
    Private NotInheritable Class ElementoCombo
        Public ReadOnly Id As Integer
        Public ReadOnly Etiqueta As String
        Public Sub New(id As Integer, etiqueta As String)
            Me.Id = id
            Me.Etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class
End Class

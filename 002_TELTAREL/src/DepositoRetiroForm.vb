''' <summary>
''' Deposito (entra dinero) o retiro (sale dinero) de un solo repositorio de tesoreria, con su concepto.
''' Va a POST /api/tesoreria/deposito-retiro; al
''' registrarlo se cierra con OK y deja el id del movimiento en MovimientoId.
''' </summary>
Public Class DepositoRetiroForm
    Inherits Form

    Private ReadOnly cboRepositorio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtImporte As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly lblSaldo As New Label
    Private ReadOnly lblEstado As New Label

    ''' <summary>
    ''' Stays 0 until Registrar succeeds. It is set through its backing field _MovimientoId.
    ''' </summary>
    Public ReadOnly Property MovimientoId As Long

    Public Sub New()
        ' Passes 0, so nothing is preselected unless the server returns a repository with id 0.
        Me.New(0)
    End Sub

    ''' <summary>repositorioId mayor que cero deja elegido ese repositorio.</summary>
    Public Sub New(repositorioId As Integer)
        Text = "Deposito o retiro"
        Width = 520
        Height = 300
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False

        UiHelpers.AgregarCampo(Me, "Repositorio", 20, 20, cboRepositorio, 300, 24, 110)
        lblSaldo.SetBounds(130, 46, 300, 20)
        UiHelpers.AgregarCampo(Me, "Movimiento", 20, 70, cboTipo, 200, 24, 110)
        UiHelpers.AgregarCampo(Me, "Importe", 20, 104, txtImporte, 140, 24, 110)
        UiHelpers.AgregarCampo(Me, "Concepto", 20, 138, txtConcepto, 340, 24, 110)
        Dim btnAceptar As New Button With {.Text = "Registrar", .Left = 250, .Top = 180, .Width = 110, .Height = 32}
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 370, .Top = 180, .Width = 110, .Height = 32, .DialogResult = DialogResult.Cancel}
        lblEstado.SetBounds(20, 218, 470, 36)
        Controls.AddRange({lblSaldo, btnAceptar, btnCancelar, lblEstado})
        AcceptButton = btnAceptar : CancelButton = btnCancelar
        cboTipo.Items.AddRange({"Deposito (entra)", "Retiro (sale)"})
        ' Index 0 is the deposit. Registrar maps index 0 to "DEPOSITO" and anything else to
        ' "RETIRO".
        cboTipo.SelectedIndex = 0
        AddHandler btnAceptar.Click, Sub() Registrar()
        ' The handler is attached before the list is filled. Preselecting repositorioId below
        ' therefore already shows its balance.
        AddHandler cboRepositorio.SelectedIndexChanged, Sub() MostrarSaldo()

        Try
            For Each r As DataRow In ClienteApi.ObtenerLibrosQueVeo().Rows
                ' Items.Add returns the new item's index, which is used to preselect the matching
                ' id. ElementoCombo keeps the id and shows only the name.
                Dim i = cboRepositorio.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
                If CInt(r("id")) = repositorioId Then cboRepositorio.SelectedIndex = i
            Next
        Catch ex As Exception
            ' If loading fails, the combo may be empty or partial. Registrar then asks the user to
            ' choose a repository.
            Avisar(ex.Message)
        End Try
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub MostrarSaldo()
        Dim repo = TryCast(cboRepositorio.SelectedItem, ElementoCombo)
        If repo Is Nothing Then Return
        Try
            ' The balance is fetched from the server on every selection. If that fails, the label
            ' is emptied rather than showing an error.
            lblSaldo.Text = "Saldo: " & FormatoPos.MonedaConSigno(ClienteApi.ObtenerSaldoRepositorio(repo.Id))
        Catch ex As Exception
            lblSaldo.Text = ""
        End Try
    End Sub

    Private Sub Registrar()
        Dim repo = TryCast(cboRepositorio.SelectedItem, ElementoCombo)
        Dim importe As Decimal
        If repo Is Nothing Then Avisar("Elige el repositorio.") : Return
        ' Decimal.TryParse uses the current culture. Text such as "0", "-5" or "abc" is rejected.
        If Not Decimal.TryParse(txtImporte.Text.Trim(), importe) OrElse importe <= 0 Then Avisar("Escribe un importe mayor a cero.") : Return
        If txtConcepto.Text.Trim() = "" Then Avisar("Escribe el concepto del movimiento.") : Return
        Try
            ' The fourth argument goes as Nothing. The amount is always positive, and the
            ' direction travels only in the type string.
            _MovimientoId = ClienteApi.RegistrarDepositoRetiro(repo.Id, If(cboTipo.SelectedIndex = 0, "DEPOSITO", "RETIRO"), importe,
                Nothing, txtConcepto.Text.Trim())
            DialogResult = DialogResult.OK
            ' With ShowDialog, setting DialogResult already closes the form. An explicit Close is
            ' only needed when it was opened with Show.
            If Not Modal Then Close()
        Catch ex As Exception
            Avisar("No se registro: " & ex.Message)
        End Try
    End Sub

    Private Sub Avisar(texto As String)
        lblEstado.ForeColor = Color.Firebrick
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' A combo item that carries the repository id and shows its name through ToString.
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

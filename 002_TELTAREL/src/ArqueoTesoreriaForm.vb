''' <summary>
''' Arqueo de un repositorio de tesoreria (caja general, efectivo de un responsable, banco): se cuenta el
''' dinero, se compara contra el saldo del sistema y queda la diferencia (POST /api/arqueos/tesoreria).
''' Abajo, los arqueos del repositorio en el periodo (GET /api/arqueos/tesoreria).
''' </summary>
Public Class ArqueoTesoreriaForm
    Inherits Form

    Private ReadOnly cboRepositorio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblSaldo As New Label With {.Font = New Font("Segoe UI", 11, FontStyle.Bold)}
    ''' <summary>
    ''' Free text; Registrar parses it as a decimal and rejects negatives.
    ''' </summary>
    Private ReadOnly txtContado As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly lblResultado As New Label With {.Font = New Font("Segoe UI", 11, FontStyle.Bold)}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Read-only history of counts for the selected repository, from dtpDesde to today.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}

    Public Sub New()
        Text = "Arqueo de tesoreria"
        Width = 900
        Height = 600
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Repositorio", 20, 16, cboRepositorio, 320, 24, 110)
        lblSaldo.SetBounds(130, 46, 700, 24)
        UiHelpers.AgregarCampo(Me, "Dinero contado", 20, 78, txtContado, 160, 24, 110)
        UiHelpers.AgregarCampo(Me, "Observaciones", 20, 112, txtObservaciones, 500, 24, 110)
        Dim btnRegistrar As New Button With {.Text = "Registrar arqueo", .Left = 650, .Top = 108, .Width = 150, .Height = 32}
        lblResultado.SetBounds(20, 150, 850, 48)
        UiHelpers.AgregarCampo(Me, "Arqueos desde", 20, 206, dtpDesde, 120, 24, 110)
        grid.SetBounds(20, 240, 850, 300)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({lblSaldo, btnRegistrar, lblResultado, grid})
        ' Set before the ValueChanged handler is attached, so it does not trigger a refresh before
        ' any repository exists.
        dtpDesde.Value = Date.Today.AddDays(-30)
        AddHandler btnRegistrar.Click, Sub() Registrar()
        AddHandler cboRepositorio.SelectedIndexChanged, Sub() Refrescar()
        AddHandler dtpDesde.ValueChanged, Sub() Refrescar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Repositories load on Load, not in the constructor. Selecting index 0 raises
    ''' SelectedIndexChanged, which runs the first Refrescar.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            For Each r In ClienteApi.ObtenerRepositoriosArqueables()
                cboRepositorio.Items.Add(New ElementoCombo(r.Id, r.Nombre & If(r.SucursalNombre <> "", " (" & r.SucursalNombre & ")", "")))
            Next
            If cboRepositorio.Items.Count > 0 Then cboRepositorio.SelectedIndex = 0 Else Resultado("No hay repositorios que arquear.", False)
        Catch ex As Exception
            Resultado(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' The balance and the history load independently: a failed balance only blanks its label,
    ''' while a failed history reports in lblResultado.
    ''' </summary>
    Private Sub Refrescar()
        Dim repo = TryCast(cboRepositorio.SelectedItem, ElementoCombo)
        If repo Is Nothing Then Return
        Try
            lblSaldo.Text = "Saldo del sistema: " & FormatoPos.MonedaConSigno(ClienteApi.ObtenerSaldoRepositorio(repo.Id))
        Catch ex As Exception
            lblSaldo.Text = ""
        End Try
        Try
            ' The range runs from the date part of the picker through today.
            grid.DataSource = ClienteApi.ObtenerArqueosTesoreria(repo.Id, dtpDesde.Value.Date, Date.Today)
        Catch ex As Exception
            Resultado(ex.Message, False)
        End Try
    End Sub

    Private Sub Registrar()
        Dim repo = TryCast(cboRepositorio.SelectedItem, ElementoCombo)
        Dim contado As Decimal
        If repo Is Nothing Then Resultado("Elige el repositorio que se arquea.", False) : Return
        ' TryParse uses the current culture. "abc" and "-5" are both refused, while "0" is
        ' accepted as an empty drawer.
        If Not Decimal.TryParse(txtContado.Text.Trim(), contado) OrElse contado < 0 Then Resultado("Escribe el dinero contado (cero o mas).", False) : Return
        Try
            Dim r = ClienteApi.RegistrarArqueoTesoreria(repo.Id, contado, txtObservaciones.Text.Trim())
            ' The text is green only when the difference is exactly zero. A positive difference
            ' reads "sobran" and a negative one "faltan", with the amount unsigned.
            Resultado($"Arqueo #{r.Id}: sistema {FormatoPos.MonedaConSigno(r.SaldoSistema)}, contado {FormatoPos.MonedaConSigno(r.SaldoContado)}, " &
                      If(r.Diferencia = 0, "cuadra.", If(r.Diferencia > 0, "sobran ", "faltan ") & FormatoPos.MonedaConSigno(Math.Abs(r.Diferencia)) & "."), r.Diferencia = 0)
            txtContado.Clear() : txtObservaciones.Clear()
            ' Refreshing after a successful count reloads the system balance and adds the new
            ' count to the grid.
            Refrescar()
        Catch ex As Exception
            Resultado("No se registro: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Resultado(texto As String, bien As Boolean)
        lblResultado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblResultado.Text = texto
    End Sub

    ''' <summary>
    ''' Combo item that keeps the repository id and shows Etiqueta through ToString.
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

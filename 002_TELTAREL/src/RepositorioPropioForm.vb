''' <summary>
''' El repositorio de efectivo a cargo del usuario (GET /api/tesoreria/mi-repositorio): saldo, lo que
''' entro y salio hoy, a quien entrega y sus movimientos recientes. En modo movimientos registra un
''' retiro (al siguiente escalon o a otro repositorio), un gasto o un deposito en
''' POST /api/tesoreria/mi-repositorio/movimiento.
''' </summary>
Public Class RepositorioPropioForm
    Inherits Form

    ''' <summary>
    ''' This flag decides whether the movement group, the status label and the Registrar flow exist
    ''' at all.
    ''' </summary>
    Private ReadOnly modoMovimientos As Boolean
    Private ReadOnly lblResumen As New Label With {.Font = New Font("Segoe UI", 11, FontStyle.Bold)}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtImporte As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly cboConceptoGasto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboDestino As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtBeneficiario As New TextBox
    Private ReadOnly lblEstado As New Label

    ''' <summary>
    ''' Cargar fills this field; OnLoad and Registrar check it. Nothing, or Existe = False, means
    ''' the user has no cash repository.
    ''' </summary>
    Private repo As RepositorioPropioDTO

    Public Sub New(modoMovimientos As Boolean)
        Me.modoMovimientos = modoMovimientos
        Text = If(modoMovimientos, "Depositos y retiros de mi efectivo", "Mi saldo")
        Width = 900
        Height = If(modoMovimientos, 640, 480)
        StartPosition = FormStartPosition.CenterParent

        lblResumen.SetBounds(20, 12, 850, 70)
        ' arriba is the grid's top edge: 90 below the summary, or 270 when the movement group and
        ' status label are added.
        Dim arriba = 90
        If modoMovimientos Then
            Dim mov As New GroupBox With {.Text = "Movimiento", .Left = 20, .Top = 88, .Width = 850, .Height = 150}
            UiHelpers.AgregarCampo(mov, "Tipo", 15, 26, cboTipo, 160, 24, 90)
            UiHelpers.AgregarCampo(mov, "Importe", 15, 60, txtImporte, 160, 24, 90)
            UiHelpers.AgregarCampo(mov, "Concepto", 15, 94, txtConcepto, 300, 24, 90)
            UiHelpers.AgregarCampo(mov, "Concepto de gasto", 430, 26, cboConceptoGasto, 260, 24, 120)
            UiHelpers.AgregarCampo(mov, "Destino", 430, 60, cboDestino, 260, 24, 120)
            UiHelpers.AgregarCampo(mov, "Beneficiario", 430, 94, txtBeneficiario, 260, 24, 120)
            Dim btnRegistrar As New Button With {.Text = "Registrar", .Left = 720, .Top = 20, .Width = 110, .Height = 32}
            mov.Controls.Add(btnRegistrar)
            AddHandler btnRegistrar.Click, Sub() Registrar()
            AddHandler cboTipo.SelectedIndexChanged, Sub() AjustarCampos()
            ' The item order fixes the indexes: 0 Retiro, 1 Gasto, 2 Deposito. AjustarCampos and
            ' the type array in Registrar rely on these indexes.
            cboTipo.Items.AddRange({"Retiro", "Gasto", "Deposito"})
            Controls.Add(mov)
            lblEstado.SetBounds(20, 242, 850, 24)
            Controls.Add(lblEstado)
            arriba = 270
        End If
        ' The grid's height comes from the form's outer Height, not from ClientSize.
        grid.SetBounds(20, arriba, 850, Height - arriba - 60)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({lblResumen, grid})
        TemaVisual.AplicarTema(Me)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Cargar runs first so repo is known. The expense concepts and destinations are loaded
        ' only in movement mode and only when the repository exists.
        Cargar()
        If Not modoMovimientos OrElse repo Is Nothing OrElse Not repo.Existe Then Return
        Try
            cboConceptoGasto.Items.Clear()
            For Each r As DataRow In ClienteApi.ObtenerConceptosGastoActivosParaCombo(True).Rows
                cboConceptoGasto.Items.Add(New ElementoCombo(Convert.ToInt32(r(0)), Convert.ToString(r(1))))
            Next
            cboDestino.Items.Clear()
            ' Destination id 0 stands for the default delivery (the next level up). Its label
            ' names EntregaA when there is one.
            cboDestino.Items.Add(New ElementoCombo(0, If(repo.EntregaA <> "", "Entregar a " & repo.EntregaA, "Retiro")))
            For Each r As DataRow In ClienteApi.ObtenerLibrosQueVeo().Rows
                ' The user's own repository is left out of the destinations.
                If CInt(r("id")) <> repo.Id Then cboDestino.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
            cboDestino.SelectedIndex = 0
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
        ' Setting index 0 fires SelectedIndexChanged, so AjustarCampos enables only Destino for
        ' Retiro. This also runs if loading the combos failed.
        cboTipo.SelectedIndex = 0
    End Sub

    Private Sub Cargar()
        Try
            repo = ClienteApi.ObtenerMiRepositorio()
            If repo Is Nothing OrElse Not repo.Existe Then
                lblResumen.Text = "No tienes un repositorio de efectivo a tu cargo."
                Return
            End If
            lblResumen.Text = $"{repo.Nombre}: saldo {FormatoPos.MonedaConSigno(repo.Saldo)}" & Environment.NewLine &
                $"Hoy entro {FormatoPos.MonedaConSigno(repo.EntroHoy)} y salio {FormatoPos.MonedaConSigno(repo.SalioHoy)}" & If(repo.EntregaA <> "", "   —   entrega a " & repo.EntregaA, "")
            ' Recent movements cover the last seven days up to today.
            grid.DataSource = ClienteApi.ObtenerMovimientosMiRepositorio(Date.Today.AddDays(-7), Date.Today)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Catch ex As Exception
            lblResumen.Text = "No se pudo leer tu repositorio: " & ex.Message
        End Try
    End Sub

    Private Sub AjustarCampos()
        ' The expense concept and beneficiary apply only to Gasto (index 1), and the destination
        ' only to Retiro (index 0).
        cboConceptoGasto.Enabled = cboTipo.SelectedIndex = 1
        txtBeneficiario.Enabled = cboTipo.SelectedIndex = 1
        cboDestino.Enabled = cboTipo.SelectedIndex = 0
    End Sub

    Private Sub Registrar()
        If repo Is Nothing OrElse Not repo.Existe Then Avisar("No tienes un repositorio de efectivo a tu cargo.", False) : Return
        Dim importe As Decimal
        ' TryParse uses the current culture. Text that does not parse, zero and negative amounts
        ' are all rejected.
        If Not Decimal.TryParse(txtImporte.Text.Trim(), importe) OrElse importe <= 0 Then Avisar("Escribe un importe mayor a cero.", False) : Return
        ' SelectedIndex 0, 1 or 2 is mapped to the type code the server expects.
        Dim mov As New MovimientoRepositorioPropioDTO With {.Tipo = {"RETIRO", "GASTO", "DEPOSITO"}(cboTipo.SelectedIndex),
            .Importe = importe, .Concepto = txtConcepto.Text.Trim(), .Beneficiario = txtBeneficiario.Text.Trim()}
        If mov.Tipo = "GASTO" Then
            Dim c = TryCast(cboConceptoGasto.SelectedItem, ElementoCombo)
            If c Is Nothing Then Avisar("Elige el concepto del gasto.", False) : Return
            mov.ConceptoGastoId = c.Id
        ElseIf mov.Tipo = "RETIRO" Then
            Dim d = TryCast(cboDestino.SelectedItem, ElementoCombo)
            ' Destination 0, or no selection, leaves DestinoId unset, so the withdrawal goes to
            ' the default next level.
            If d IsNot Nothing AndAlso d.Id > 0 Then mov.DestinoId = d.Id
        End If
        Try
            Dim id = ClienteApi.RegistrarMovimientoMiRepositorio(mov)
            Avisar($"Movimiento #{id} registrado.", True)
            txtImporte.Clear() : txtConcepto.Clear() : txtBeneficiario.Clear()
            ' After saving, Cargar refreshes the balance, today's totals and the movement grid.
            Cargar()
        Catch ex As Exception
            Avisar("No se registro: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' This item carries an id and a label. The ComboBox displays ToString, so only the label is
    ''' shown.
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

''' <summary>
''' Cheque devuelto: se elige el cobro (de un cliente) o el pago (a un proveedor) hecho con un cheque
''' que el banco rechazo, su motivo y la comision que cobro el banco; POST /api/cobranza/cheque-devuelto
''' reversa su aplicacion, con lo que los documentos vuelven a deberse, y carga la comision.
''' </summary>
Public Class ChequeDevueltoForm
    Inherits Form

    ''' <summary>
    ''' Decides between client and supplier: it sets the labels and the entity list, and it is
    ''' passed on to ObtenerAbonos and RegistrarChequeDevuelto.
    ''' </summary>
    Private ReadOnly familia As FamiliaCobranza
    Private ReadOnly esProveedor As Boolean
    Private ReadOnly cboEntidad As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtMotivo As New TextBox
    ''' <summary>
    ''' Starts at "0" and is parsed with the invariant culture in Registrar, so "." is the decimal
    ''' point.
    ''' </summary>
    Private ReadOnly txtComision As New TextBox With {.Text = "0", .TextAlign = HorizontalAlignment.Right}
    ''' <summary>
    ''' The money repository the bank commission is taken from; it is sent only when the commission
    ''' is above zero.
    ''' </summary>
    Private ReadOnly cboRepositorio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New(familia As FamiliaCobranza)
        Me.familia = familia
        esProveedor = (familia = FamiliaCobranza.Proveedor)
        Text = If(esProveedor, "Cheque devuelto a proveedor", "Cheque devuelto de cliente")
        Width = 1000
        Height = 660
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, If(esProveedor, "Proveedor", "Cliente"), 16, 16, cboEntidad, 320, 24, 80)
        ' Searches start sixty days back by default.
        dtpDesde.Value = Date.Today.AddDays(-60)
        UiHelpers.AgregarCampo(Me, "Desde", 440, 16, dtpDesde, 120, 24, 50)
        UiHelpers.AgregarCampo(Me, "Hasta", 620, 16, dtpHasta, 120, 24, 50)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 800, .Top = 14, .Width = 100, .Height = 28}
        ' The grid takes the client area minus 52 pixels at the top for the filters and 150 at the
        ' bottom for the footer, and stretches with the window.
        grid.SetBounds(16, 52, ClientSize.Width - 32, ClientSize.Height - 52 - 150)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim pie As New GroupBox With {.Text = "Devolucion", .Left = 16, .Top = ClientSize.Height - 144, .Width = ClientSize.Width - 32, .Height = 132}
        pie.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(pie, "Motivo", 14, 26, txtMotivo, 420, 24, 80)
        UiHelpers.AgregarCampo(pie, "Comision", 14, 60, txtComision, 120, 24, 80)
        UiHelpers.AgregarCampo(pie, "Sale de", 240, 60, cboRepositorio, 260, 24, 60)
        Dim btnRegistrar As New Button With {.Text = "Registrar cheque devuelto", .Width = 240, .Height = 44}
        ' The button is placed from the group's width, so it sits 14 pixels from the footer's
        ' right edge.
        btnRegistrar.Location = New Point(pie.Width - btnRegistrar.Width - 14, 24)
        btnRegistrar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblEstado.SetBounds(14, 94, pie.Width - 280, 30)
        pie.Controls.AddRange({btnRegistrar, lblEstado})
        Controls.AddRange({btnBuscar, grid, pie})

        Try
            cboEntidad.DisplayMember = "nombre"
            cboEntidad.ValueMember = "id"
            cboEntidad.DataSource = If(esProveedor, ClienteApi.ObtenerProveedoresParaCombo(), ClienteApi.ObtenerClientesParaCombo())
            ' Clearing the selection after binding means no entity is preselected, so Buscar does
            ' nothing yet; its handler is only attached afterwards.
            cboEntidad.SelectedIndex = -1
            cboRepositorio.DisplayMember = "etiqueta"
            cboRepositorio.ValueMember = "id"
            cboRepositorio.DataSource = ClienteApi.ObtenerRepositoriosParaCombo()
        Catch ex As Exception
            ' Here the second argument means "is an error", the opposite sense of Avisar in the
            ' other forms.
            Avisar(ex.Message, True)
        End Try
        AddHandler btnBuscar.Click, Sub() Buscar()
        ' Choosing an entity searches at once; a changed date range needs the Buscar button.
        AddHandler cboEntidad.SelectedIndexChanged, Sub() Buscar()
        AddHandler btnRegistrar.Click, AddressOf Registrar
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Buscar()
        If cboEntidad.SelectedIndex < 0 Then Return
        Try
            ' Lists the entity's payments in the range; the hidden id column is what Registrar
            ' reads for the payment to reverse.
            grid.DataSource = ClienteApi.ObtenerAbonos(familia, Convert.ToInt32(cboEntidad.SelectedValue), dtpDesde.Value.Date, dtpHasta.Value.Date)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            grid.ClearSelection()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        Dim comision As Decimal
        If grid.SelectedRows.Count = 0 Then
            Avisar("Elige el " & If(esProveedor, "pago", "cobro") & " que se pago con el cheque devuelto.", True)
            Return
        End If
        If txtMotivo.Text.Trim() = "" Then
            Avisar("Indica el motivo de la devolucion del cheque.", True)
            txtMotivo.Focus()
            Return
        End If
        ' A blank commission counts as 0, "150.50" gives 150.50, and "-5" is rejected by the
        ' comision < 0 check.
        If Not Decimal.TryParse(If(txtComision.Text.Trim() = "", "0", txtComision.Text.Trim()), NumberStyles.Number, CultureInfo.InvariantCulture, comision) OrElse comision < 0 Then
            Avisar("La comision debe ser un importe de cero o mas.", True)
            Return
        End If
        Dim fila = grid.SelectedRows(0)
        ' A payment that is already cancelled is refused here, before calling the server.
        If Convert.ToString(fila.Cells("estatus").Value) = "CANCELADO" Then
            Avisar("Ese " & If(esProveedor, "pago", "cobro") & " ya esta cancelado.", True)
            Return
        End If
        Try
            ' With a zero commission, or nothing picked in cboRepositorio, the repository goes as
            ' Nothing.
            Dim repositorio As Integer? = If(comision > 0 AndAlso cboRepositorio.SelectedValue IsNot Nothing, CType(Convert.ToInt32(cboRepositorio.SelectedValue), Integer?), Nothing)
            ' The payment id is read as Int64 from the selected row, and the returned id is shown
            ' in the confirmation.
            Dim id = ClienteApi.RegistrarChequeDevuelto(familia, Convert.ToInt64(fila.Cells("id").Value), Sesion.UsuarioActualID,
                                                        txtMotivo.Text.Trim(), comision, Nothing, repositorio)
            ' False is "not an error" here, so the message shows in green.
            Avisar("Cheque devuelto registrado (documento " & id & "); los documentos que pago vuelven a deberse.", False)
            txtMotivo.Clear()
            ' Searching again refreshes the list so the reversed payment shows its new state.
            Buscar()
        Catch ex As Exception
            Avisar("No se pudo registrar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

End Class

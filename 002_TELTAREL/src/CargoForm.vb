''' <summary>
''' Cargo manual a un cliente (cuenta por cobrar) o a un proveedor (cuenta por pagar): importe,
''' concepto, fecha y vencimiento, por POST /api/cxc/cargo o /api/cxp/cargo. Abajo se ve la deuda
''' abierta de quien se eligio; un renglon elegido se imprime en carta.
''' </summary>
Public Class CargoForm
    Inherits Form

    ''' <summary>
    ''' Passed unchanged to RegistrarCargo; esProveedor is derived from it once and then picks the
    ''' label, the entity list and the debt query.
    ''' </summary>
    Private ReadOnly familia As FamiliaCobranza
    Private ReadOnly esProveedor As Boolean
    Private ReadOnly cboEntidad As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtImporte As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' The checkbox starts unchecked, and an unchecked picker means no due date is sent.
    ''' </summary>
    Private ReadOnly dtpVence As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly btnRegistrar As New Button With {.Text = "Registrar cargo", .Width = 180, .Height = 40}
    ''' <summary>
    ''' Enabled only while a debt row is selected; CargarDeuda disables it again after every reload.
    ''' </summary>
    Private ReadOnly btnCarta As New Button With {.Text = "Imprimir carta", .Width = 150, .Height = 32, .Enabled = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' A positive entidadId preselects that client or supplier; 0 leaves the combo empty.
    ''' </summary>
    Public Sub New(familia As FamiliaCobranza, Optional entidadId As Integer = 0)
        Me.familia = familia
        esProveedor = (familia = FamiliaCobranza.Proveedor)
        Text = If(esProveedor, "Cargo a proveedor", "Cargo a cliente")
        Width = 980
        Height = 640
        StartPosition = FormStartPosition.CenterScreen

        Dim datos As New GroupBox With {.Text = "Cargo", .Left = 16, .Top = 8, .Width = 930, .Height = 150}
        UiHelpers.AgregarCampo(datos, If(esProveedor, "Proveedor", "Cliente"), 14, 26, cboEntidad, 360, 24, 90)
        UiHelpers.AgregarCampo(datos, "Importe", 14, 60, txtImporte, 140, 24, 90)
        UiHelpers.AgregarCampo(datos, "Fecha", 280, 60, dtpFecha, 130, 24, 60)
        UiHelpers.AgregarCampo(datos, "Vence", 490, 60, dtpVence, 150, 24, 60)
        UiHelpers.AgregarCampo(datos, "Concepto", 14, 94, txtConcepto, 620, 24, 90)
        btnRegistrar.Location = New Point(datos.Width - btnRegistrar.Width - 14, 24)
        btnRegistrar.BackColor = Color.FromArgb(39, 174, 96)
        btnRegistrar.ForeColor = Color.White
        datos.Controls.Add(btnRegistrar)

        Dim lblDeuda As New Label With {.Text = "Deuda abierta", .Left = 16, .Top = 166, .AutoSize = True}
        ' Sized from the initial ClientSize, with 188 pixels above it and 56 below for the bottom
        ' row; the anchors keep it stretching when the form is resized.
        grid.SetBounds(16, 188, ClientSize.Width - 32, ClientSize.Height - 188 - 56)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim btnRegresar = Navegacion.BotonDentro(Me)
        btnRegresar.Location = New Point(16, ClientSize.Height - 44)
        btnRegresar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        lblEstado.SetBounds(150, ClientSize.Height - 44, ClientSize.Width - 330, 36)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        btnCarta.Location = New Point(ClientSize.Width - 16 - btnCarta.Width, ClientSize.Height - 44)
        btnCarta.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({datos, lblDeuda, grid, btnRegresar, lblEstado, btnCarta})

        ' Filled before the SelectedIndexChanged handler is attached, so binding and preselecting
        ' do not trigger a debt load during construction; the Shown handler does the first load.
        CargarEntidades(entidadId)
        AddHandler cboEntidad.SelectedIndexChanged, Sub() CargarDeuda()
        AddHandler grid.SelectionChanged, Sub() btnCarta.Enabled = grid.SelectedRows.Count > 0
        AddHandler btnRegistrar.Click, AddressOf Registrar
        AddHandler btnCarta.Click, AddressOf ImprimirCarta
        TemaVisual.AplicarTema(Me)
        AddHandler Shown, Sub()
                              CargarDeuda()
                              txtImporte.Focus()
                          End Sub
    End Sub

    Private Sub CargarEntidades(entidadId As Integer)
        Try
            cboEntidad.DisplayMember = "nombre"
            cboEntidad.ValueMember = "id"
            cboEntidad.DataSource = If(esProveedor, ClienteApi.ObtenerProveedoresParaCombo(), ClienteApi.ObtenerClientesParaCombo())
            ' Binding a DataSource selects the first item by default; -1 clears it so that nothing
            ' counts as chosen until the user or entidadId picks one.
            cboEntidad.SelectedIndex = -1
            If entidadId > 0 Then cboEntidad.SelectedValue = entidadId
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Function EntidadElegida() As Integer
        ' 0 means "none chosen"; Registrar and CargarDeuda both rely on this.
        If cboEntidad.SelectedIndex < 0 OrElse cboEntidad.SelectedValue Is Nothing Then Return 0
        Return Convert.ToInt32(cboEntidad.SelectedValue)
    End Function

    Private Sub CargarDeuda()
        Dim id = EntidadElegida()
        ' With no entity chosen the grid keeps whatever it showed before.
        If id = 0 Then Return
        Try
            grid.DataSource = If(esProveedor, ClienteApi.ObtenerDocumentosAbiertosProveedor(id), ClienteApi.ObtenerDocumentosAbiertosCliente(id))
            ' Hidden columns stay in the data: ImprimirCarta still reads DocumentoId from the
            ' selected row.
            For Each oculta In {"DocumentoId", "FolioNumero", "Cancelacion"}
                If grid.Columns.Contains(oculta) Then grid.Columns(oculta).Visible = False
            Next
            ' Binding leaves a row selected; clearing it makes the user pick a document before
            ' printing.
            grid.ClearSelection()
            btnCarta.Enabled = False
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order (entity, amount, concept, due date) and stop at the first failure,
    ''' focusing the field that needs fixing.
    ''' </summary>
    Private Sub Registrar(sender As Object, e As EventArgs)
        Dim id = EntidadElegida()
        Dim importe As Decimal
        If id = 0 Then
            Avisar("Elige " & If(esProveedor, "el proveedor.", "el cliente."), True)
            Return
        End If
        ' "$" and thousands commas are removed before parsing with the invariant culture, so
        ' "$1,250.50" becomes 1250.50; zero, negatives and text are rejected.
        If Not Decimal.TryParse(txtImporte.Text.Replace("$", "").Replace(",", "").Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, importe) OrElse importe <= 0 Then
            Avisar("Captura un importe mayor que cero.", True)
            txtImporte.Focus()
            Return
        End If
        If txtConcepto.Text.Trim() = "" Then
            Avisar("Captura el concepto del cargo.", True)
            txtConcepto.Focus()
            Return
        End If
        ' Only checked when a due date is set; the same day as the charge date is accepted.
        If dtpVence.Checked AndAlso dtpVence.Value.Date < dtpFecha.Value.Date Then
            Avisar("El vencimiento no puede ser antes de la fecha del cargo.", True)
            Return
        End If
        Try
            ' Returns the new document's id, which is shown in the success message.
            Dim documentoId = ClienteApi.RegistrarCargo(familia, id, Sesion.SucursalPrincipalID, Sesion.UsuarioActualID, importe,
                                                        txtConcepto.Text.Trim(), dtpFecha.Value.Date,
                                                        If(dtpVence.Checked, CType(dtpVence.Value.Date, Date?), Nothing))
            Avisar("Cargo registrado por " & FormatoPos.MonedaConSigno(importe) & " (documento " & documentoId & ").", False)
            ' Entity and dates are kept for another charge; reloading the debt shows the document
            ' just created.
            txtImporte.Clear()
            txtConcepto.Clear()
            CargarDeuda()
        Catch ex As Exception
            Avisar("No se pudo registrar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub ImprimirCarta(sender As Object, e As EventArgs)
        If grid.SelectedRows.Count = 0 Then Return
        ' Reads the hidden DocumentoId column of the single selected row.
        Dim documentoId = Convert.ToInt64(grid.SelectedRows(0).Cells("DocumentoId").Value)
        Try
            ' POST with an empty body; the server's Mensaje is shown if it sends one, otherwise a
            ' default text.
            Dim r = ClienteApi.PostearJson(Of Object, ResultadoSimpleDTO)($"/api/documentos/{documentoId}/imprimir-carta", Nothing)
            Avisar(If(r?.Mensaje, "Enviado a la impresora."), False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Single status line at the bottom: red for errors, green for success.
    ''' </summary>
    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

End Class

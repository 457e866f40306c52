''' <summary>
''' Gestor de documentos: los documentos de venta y compra del rango por sucursal, tipo y texto (folio,
''' cliente o usuario), con su total, saldo, estatus y timbrado; confirma los que su tipo pide
''' autorizar antes de referenciarlos. GET /api/documentos, POST /api/documentos/{id}/confirmar.
''' </summary>
Public Class GestorDocumentosForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly lblResumen As New Label With {.AutoSize = True}
    ''' <summary>
    ''' The grid is anchored on all four sides, so it grows with the form under the fixed filter
    ''' rows.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New()
        Text = "Gestor de documentos"
        ClientSize = New Size(1100, 620)
        StartPosition = FormStartPosition.CenterParent
        UiHelpers.AgregarCampo(Me, "Sucursal", 12, 16, cboSucursal, 200, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(Me, "Tipo", 320, 16, cboTipo, 220, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(Me, "Buscar", 640, 16, txtFiltro, 200, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(Me, "Desde", 12, 52, dtpDesde, 120, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(Me, "Hasta", 320, 52, dtpHasta, 120, 24, UiHelpers.AnchoLabelCompacto)
        ' The default range is the last 7 days through today.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpHasta.Value = Date.Today
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 640, .Top = 48, .Width = 110, .Height = 30}
        Dim btnConfirmar As New Button With {.Text = "Confirmar documento", .Left = 760, .Top = 48, .Width = 170, .Height = 30}
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler btnConfirmar.Click, Sub() Confirmar()
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
                                      End Sub
        lblResumen.Location = New Point(12, 88)
        grid.SetBounds(12, 110, ClientSize.Width - 24, ClientSize.Height - 122)
        Controls.AddRange({btnBuscar, btnConfirmar, lblResumen, grid})
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130), SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 150),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 90), SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 120),
            SelectorColumnasGrid.ColumnaVisible("cliente", "Cliente / proveedor", 200), SelectorColumnasGrid.ColumnaVisible("usuario", "Usuario", 120),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 100), SelectorColumnasGrid.ColumnaVisible("saldo", "Saldo", 100),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90), SelectorColumnasGrid.ColumnaVisible("autorizado", "Confirmado", 80),
            SelectorColumnasGrid.ColumnaOpcional("cfdi", "CFDI", 90), SelectorColumnasGrid.ColumnaOpcional("cfdi_uuid", "UUID", 200))
        ' If a catalog fails to load, a warning is shown but the form still opens. The empty combo
        ' then makes Elegido return Nothing, meaning no filter.
        Try
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = ConTodos(ClienteApi.ObtenerSucursalesConAcceso(), "(Todas)")
            cboTipo.DisplayMember = "nombre"
            cboTipo.ValueMember = "id"
            cboTipo.DataSource = ConTodos(ClienteApi.ObtenerCatalogoGenerico("ven_tipos_documento", True), "(Todos)")
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los catalogos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>La tabla (id, nombre) con un primer renglon id 0 que no filtra.</summary>
    Private Shared Function ConTodos(tabla As DataTable, texto As String) As DataTable
        Dim t As New DataTable
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("nombre", GetType(String))
        t.Rows.Add(0, texto)
        For Each r As DataRow In tabla.Rows
            t.Rows.Add(Convert.ToInt32(r("id")), Convert.ToString(r("nombre")))
        Next
        Return t
    End Function

    Private Shared Function Elegido(cbo As ComboBox) As Integer?
        ' A SelectedValue that is not an Integer, such as no selection or a value read during
        ' binding, becomes 0. Any id of 0 or below is returned as Nothing.
        Dim v = If(TypeOf cbo.SelectedValue Is Integer, CInt(cbo.SelectedValue), 0)
        Return If(v > 0, CType(v, Integer?), Nothing)
    End Function

    Private Sub Buscar()
        ' Only the date parts are compared, so the time of day in the pickers does not matter.
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            MessageBox.Show("La fecha final no puede ser anterior a la inicial.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            Dim tabla = ClienteApi.ObtenerDocumentosGestor(Elegido(cboSucursal), Elegido(cboTipo), dtpDesde.Value.Date, dtpHasta.Value.Date, txtFiltro.Text.Trim())
            grid.DataSource = tabla
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            For Each c In {"total", "saldo"}
                If grid.Columns.Contains(c) Then grid.Columns(c).DefaultCellStyle.Format = "N2" : grid.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Next
            ' The total skips CANCELADO rows. For example, totals of 100, 50 (cancelled) and 25
            ' give 125, while the count still says 3 documents.
            Dim total = tabla.Rows.Cast(Of DataRow)().Where(Function(r) Convert.ToString(r("estatus")) <> "CANCELADO").Sum(Function(r) Convert.ToDecimal(r("total")))
            lblResumen.Text = tabla.Rows.Count & " documentos, total sin cancelados " & FormatoPos.MonedaConSigno(total)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Confirmar()
        If grid.CurrentRow Is Nothing Then
            MessageBox.Show("Elige el documento que quieres confirmar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim fila = grid.CurrentRow
        ' "N/A" in the autorizado column marks a type that needs no confirmation, so no call is
        ' made for it.
        If Convert.ToString(fila.Cells("autorizado").Value) = "N/A" Then
            MessageBox.Show("El tipo de este documento no requiere confirmacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ClienteApi.ConfirmarDocumento(Convert.ToInt64(fila.Cells("id").Value))
            ' The search runs again with the same filters so the Confirmado column shows the new
            ' state.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class

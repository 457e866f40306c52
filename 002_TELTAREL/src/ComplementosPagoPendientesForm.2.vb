''' <summary>
''' Cola de complementos de pago por timbrar. Lista, por sucursal y periodo,
''' los cobros que aún no tienen su complemento de pago; el administrador
''' selecciona uno y lo timbra.
''' </summary>
Public Class ComplementosPagoPendientesForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly btnTimbrar As New Button() With {.Text = "Timbrar complemento de pago"}

    ''' <summary>
    ''' CargarSucursales runs before Buscar, so the first search uses the first combo row, "Todas".
    ''' </summary>
    Public Sub New()
        Text = "Complementos de pago pendientes"
        Width = 900
        Height = 600
        Construir()
        CargarSucursales()
        Buscar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 20, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(85, 17, 220, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboSucursal)

        Controls.Add(New Label() With {.Text = "Desde", .Left = 330, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(385, 17, 120, 24)
        ' The default range runs from thirty days before today through today.
        dtpDesde.Value = Date.Today.AddDays(-30)
        Controls.Add(dtpDesde)

        Controls.Add(New Label() With {.Text = "Hasta", .Left = 520, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(575, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 720, .Top = 16, .Width = 100}
        AddHandler btnBuscar.Click, AddressOf Buscar
        Controls.Add(btnBuscar)

        grid.SetBounds(20, 56, 840, 420)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        btnTimbrar.SetBounds(20, 490, 260, 34)
        AddHandler btnTimbrar.Click, AddressOf Timbrar
        Controls.Add(btnTimbrar)
    End Sub

    Private Sub CargarSucursales()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        ' The id 0 row is the "all branches" choice. Buscar sends it to the server as 0, not as
        ' Nothing.
        dt.Rows.Add(0, "Todas (con acceso)")
        Dim sucursales = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        For Each r As DataRow In sucursales.Rows
            ' Only branches that the session may see are offered as filters.
            If Sesion.PuedeVerSucursal(r("id")) Then
                dt.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString())
            End If
        Next
        ' Until ValueMember is set, SelectedValue returns the DataRowView itself. Buscar treats
        ' that case, and a null value, as no branch filter.
        cboSucursal.DataSource = dt
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Buscar(sender As Object, e As EventArgs)
        Dim sucursalId As Integer?
        If cboSucursal.SelectedValue IsNot Nothing AndAlso Not TypeOf cboSucursal.SelectedValue Is DataRowView Then
            sucursalId = CInt(cboSucursal.SelectedValue)
        Else
            sucursalId = Nothing
        End If
        Dim dt = ClienteApi.ObtenerCobrosPorComplementarPago(sucursalId, dtpDesde.Value, dtpHasta.Value)
        grid.DataSource = dt
        ' The id column is hidden but stays in the grid, because Timbrar reads the document id
        ' from it.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("fecha", "Fecha/hora", 150)
        ConfigurarColumna("folio", "Folio", 120)
        ConfigurarColumna("sucursal", "Sucursal", 130)
        ConfigurarColumna("cliente", "Cliente", 220)
        ConfigurarColumna("total", "Importe cobrado", 140)
    End Sub

    ''' <summary>
    ''' In Fill mode FillWeight sets widths relative to one another. For example, cliente at 220
    ''' gets about 1.8 times the width of folio at 120. Missing columns are skipped.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).FillWeight = ancho
        End If
    End Sub

    Private Sub Timbrar(sender As Object, e As EventArgs)
        ' CurrentRow is Nothing when the list is empty, so clicking with no results only shows the
        ' warning.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un cobro de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim documentoId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        ' The user must confirm because each successful call spends a real stamp on the configured
        ' account.
        If MessageBox.Show(
            "¿Timbrar el complemento de pago de este cobro ante el SAT?" & Environment.NewLine &
            "Esto consume un timbre real segun la cuenta de Facturama configurada.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' Failures reported by the server come back in resultado. An exception from this call or
        ' from RegistrarBitacora is not caught here.
        Dim resultado = ClienteApi.TimbrarComplementoPago(documentoId, Sesion.UsuarioActualID)
        If resultado.Exitoso Then
            ' The log entry records the document id and the returned UUID, and only on success.
            ClienteApi.RegistrarBitacora("TIMBRAR_COMPLEMENTO_PAGO", "ven_documentos", documentoId.ToString(),
                "UUID " & resultado.Uuid)
            MessageBox.Show("Complemento de pago timbrado. UUID: " & resultado.Uuid, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Searching again with the current filters and dates refreshes the pending list after
            ' stamping.
            Buscar(sender, e)
        Else
            ' On failure the list is not reloaded, so the same row stays selected and can be
            ' retried.
            MessageBox.Show("No se pudo timbrar: " & resultado.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class

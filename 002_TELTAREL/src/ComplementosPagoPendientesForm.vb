''' <summary>
''' Cobros pendientes de complemento de pago, filtrados por sucursal y fechas. El operador
''' selecciona un cobro y timbra su complemento aqui, de forma manual.
''' </summary>
Public Class ComplementosPagoPendientesForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly btnTimbrar As New Button With {.Text = "Timbrar complemento de pago"}

    Sub New()

        Text = "Complementos de pago pendientes"
        Width = 900
        Height = 600

        ' The branch list must be filled before Buscar reads its selection, and running Buscar
        ' here means the grid already has data when the window opens.
        Construir()
        CargarSucursales()
        Buscar(Nothing, EventArgs.Empty)

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()

        Controls.Add(New Label With {.Text = "Sucursal", .Left = 20, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(85, 17, 220, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboSucursal)

        Controls.Add(New Label With {.Text = "Desde", .Left = 330, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(385, 17, 120, 24)
        ' The default range covers the last 30 days through today.
        dtpDesde.Value = Date.Today.AddDays(-30)
        Controls.Add(dtpDesde)

        Controls.Add(New Label With {.Text = "Hasta", .Left = 520, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(575, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 720, .Top = 16, .Width = 100}
        AddHandler btnBuscar.Click, AddressOf Buscar
        Controls.Add(btnBuscar)

        grid.SetBounds(20, 56, 840, 420)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Full-row selection makes CurrentRow the cobro that Timbrar acts on.
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        btnTimbrar.SetBounds(20, 490, 260, 34)
        AddHandler btnTimbrar.Click, AddressOf Timbrar
        Controls.Add(btnTimbrar)

    End Sub

    Private Sub CargarSucursales()
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("nombre", GetType(String))
        ' The placeholder row carries id 0; Buscar passes that 0 on to the query unchanged.
        tabla.Rows.Add(0, "Todas (con acceso)")

        For Each fila As DataRow In ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True).Rows
            ' Only the branches the session is allowed to see are offered.
            If Sesion.PuedeVerSucursal(fila("id")) Then
                tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString)
            End If
        Next

        cboSucursal.DataSource = tabla
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Buscar(sender As Object, e As EventArgs)
        ' A missing selection, or a DataRowView (what SelectedValue yields when ValueMember is not
        ' in effect), maps to Nothing; otherwise the id is used, e.g. the "Todas" row gives 0 and
        ' a branch with id 5 gives 5.
        Dim sucursalId As Integer? =
            If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView,
               DirectCast(Nothing, Integer?), CInt(cboSucursal.SelectedValue))

        Dim cobros As DataTable = ClienteApi.ObtenerCobrosPorComplementarPago(sucursalId, dtpDesde.Value, dtpHasta.Value)
        grid.DataSource = cobros

        ' The id column is hidden but kept, because Timbrar reads the cobro id from it.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("fecha", "Fecha/hora", 150)
        ConfigurarColumna("folio", "Folio", 120)
        ConfigurarColumna("sucursal", "Sucursal", 130)
        ConfigurarColumna("cliente", "Cliente", 220)
        ConfigurarColumna("total", "Importe cobrado", 140)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            ' In Fill mode, FillWeight is relative rather than in pixels: cliente at 220 against
            ' folio at 120 ends up about 1.8 times as wide.
            grid.Columns(nombre).FillWeight = ancho
        End If
    End Sub

    Private Sub Timbrar(sender As Object, e As EventArgs)
        ' Guards against having no row selected before the hidden id is read.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un cobro de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim cobroId As Long = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        ' Each call spends a real stamp, so any answer other than Yes stops before the service is
        ' called.
        If MessageBox.Show("¿Timbrar el complemento de pago de este cobro ante el SAT?" & Environment.NewLine &
                           "Esto consume un timbre real segun la cuenta de Facturama configurada.", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Dim resultado As FacturacionElectronicaPos.ResultadoTimbradoDTO =
            ClienteApi.TimbrarComplementoPago(cobroId, Sesion.UsuarioActualID)

        ' On success the UUID is logged against the cobro and the list is reloaded with the same
        ' filters.
        If resultado.Exitoso Then
            ClienteApi.RegistrarBitacora("TIMBRAR_COMPLEMENTO_PAGO", "ven_documentos", cobroId.ToString, "UUID " & resultado.Uuid)
            MessageBox.Show("Complemento de pago timbrado. UUID: " & resultado.Uuid, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Buscar(sender, e)
        Else
            ' On failure the returned error text is shown and the list is left as it was.
            MessageBox.Show("No se pudo timbrar: " & resultado.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Class

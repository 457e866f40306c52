''' <summary>
''' Recibir traspaso: de los envios en transito hacia la sucursal elegida se escoge uno, se captura lo que llego
''' de cada renglon y entra al almacen que recibe (POST /api/traspasos/recepcion).
''' multisucursal: rama MS; si no, EA. Con surtidoId se abre ya sobre ese envio.
''' </summary>
Public Class RecepcionTraspasoForm
    Inherits Form

    ''' <summary>
    ''' Fixed at construction. It picks the "MS" or "EA" branch code, which both filters the
    ''' in-transit rows and is sent with the reception.
    ''' </summary>
    Private ReadOnly multisucursal As Boolean
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEnvio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar envios"}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly btnRecibir As New Button With {.Text = "Recibir"}
    Private ReadOnly lblResultado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' The shipment now loaded in the grid. CargarEnvio sets it; it is cleared when a search finds
    ''' nothing and after a successful reception. Recibir refuses to post while it has no value.
    ''' </summary>
    Private surtidoId As Long?

    ''' <summary>
    ''' referencia only changes the window title. When surtidoId is given, that shipment is loaded
    ''' in the Shown event, after the constructor and the theme have finished.
    ''' </summary>
    Public Sub New(multisucursal As Boolean, surtidoId As Long?, referencia As String)
        Me.multisucursal = multisucursal
        Text = If(multisucursal, "Recibir traspaso de otra sucursal", "Recibir traspaso entre almacenes") &
               If(String.IsNullOrWhiteSpace(referencia), "", " - " & referencia)
        Width = 900
        Height = 600
        StartPosition = FormStartPosition.CenterParent
        UiHelpers.AgregarCampo(Me, "Sucursal que recibe", 16, 20, cboSucursal, 240)
        ' Placed from cboSucursal.Right, so the branch field must be laid out before this one.
        UiHelpers.AgregarCampo(Me, "Almacen que recibe", cboSucursal.Right + 16, 20, cboAlmacen, 240)
        UiHelpers.AgregarCampo(Me, "Envio", 16, 56, cboEnvio, 480)
        btnBuscar.SetBounds(cboEnvio.Right + 10, 50, 140, 30)
        grid.SetBounds(16, 92, 850, 340)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.AddRange({btnBuscar, grid})
        UiHelpers.AgregarCampo(Me, "Observaciones", 16, 450, txtObservaciones, 560)
        btnRecibir.SetBounds(16, 486, 160, 36)
        lblResultado.SetBounds(190, 486, 670, 40)
        For Each c As Control In {txtObservaciones, btnRecibir, lblResultado}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(c)
        Next
        ' Changing the receiving branch refills the warehouse combo, so the warehouse list always
        ' follows the chosen branch.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() SolicitudTraspasoForm.LlenarAlmacenes(cboSucursal, cboAlmacen)
        AddHandler btnBuscar.Click, Sub() BuscarPanel()
        ' SelectionChangeCommitted fires on user picks, not when BuscarPanel rebinds the
        ' DataSource. That is why BuscarPanel loads the first shipment itself.
        AddHandler cboEnvio.SelectionChangeCommitted, Sub() CargarEnvio(modMaquilaUi.ValorCombo(cboEnvio))
        AddHandler btnRecibir.Click, Sub() Recibir()
        ' Branches are filled after the SelectedIndexChanged handler is attached, so any selection
        ' made here also fills the warehouses.
        SolicitudTraspasoForm.LlenarSucursales(cboSucursal)
        TemaVisual.AplicarTema(Me)
        If surtidoId.HasValue Then AddHandler Shown, Sub() CargarEnvio(CInt(surtidoId.Value))
    End Sub

    ''' <summary>Los envios en transito de la rama hacia la sucursal elegida, uno por documento.</summary>
    Private Sub BuscarPanel()
        Try
            ' When no branch is selected, the destination filter below is skipped and shipments of
            ' the branch code to every destination are listed.
            Dim sucursalId = modMaquilaUi.ValorCombo(cboSucursal)
            Dim rama = If(multisucursal, "MS", "EA")
            Dim envios As New DataTable()
            envios.Columns.Add("id", GetType(Integer))
            envios.Columns.Add("descripcion", GetType(String))
            ' The in-transit query brings one row per line, and rows belonging to the other branch
            ' code are skipped.
            For Each r As DataRow In ClienteApi.ObtenerMercanciaEnTransito().Rows
                If Convert.ToString(r("rama_codigo")) <> rama Then Continue For
                If sucursalId.HasValue AndAlso Convert.ToInt32(r("sucursal_destino_id")) <> sucursalId.Value Then Continue For
                Dim id = Convert.ToInt32(r("surtido_id"))
                ' Several rows share a surtido_id, so Select keeps only the first one. For
                ' example, three lines of shipment 12 give one combo entry, built from the first
                ' row's folio and warehouses.
                If envios.Select("id=" & id).Length = 0 Then
                    envios.Rows.Add(id, r("folio").ToString() & " de " & r("almacen_origen").ToString() & " (" & r("sucursal_origen").ToString() & ") a " &
                                        r("almacen_destino").ToString())
                End If
            Next
            ' DisplayMember and ValueMember are set before DataSource so the combo binds to the
            ' right columns straight away.
            cboEnvio.DisplayMember = "descripcion"
            cboEnvio.ValueMember = "id"
            cboEnvio.DataSource = envios
            ' An empty result also clears the grid and surtidoId, so an earlier shipment cannot be
            ' received afterwards.
            If envios.Rows.Count = 0 Then
                lblResultado.Text = "No hay envios en transito hacia esta sucursal."
                grid.DataSource = Nothing
                surtidoId = Nothing
            Else
                ' Loads the first shipment, which matches the combo's default selection after
                ' binding.
                CargarEnvio(CInt(envios.Rows(0)("id")))
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Los renglones del envio con lo que falta por recibir; lo recibido empieza igual a lo pendiente.</summary>
    Private Sub CargarEnvio(id As Integer?)
        ' The field is updated before the early return, so a null id clears the current shipment.
        surtidoId = If(id.HasValue, CLng(id.Value), CType(Nothing, Long?))
        If Not id.HasValue Then Return
        Try
            Dim t As New DataTable()
            ' Name/type pairs define the columns in order. Recibido is filled with the pending
            ' quantity, so receiving everything needs no typing.
            For Each c In {("DetalleReferenciaId", GetType(Long)), ("ArticuloId", GetType(Integer)), ("UnidadId", GetType(Integer)),
                           ("Codigo", GetType(String)), ("Descripcion", GetType(String)), ("Unidad", GetType(String)),
                           ("Pendiente", GetType(Decimal)), ("Recibido", GetType(Decimal))}
                t.Columns.Add(c.Item1, c.Item2)
            Next
            For Each r As DataRow In ClienteApi.ObtenerLineasPendientesSurtido(id.Value).Rows
                ' A null unidad_id is kept as DBNull, and Recibir turns that into a null UnidadId.
                t.Rows.Add(Convert.ToInt64(r("id")), Convert.ToInt32(r("articulo_id")), If(IsDBNull(r("unidad_id")), DBNull.Value, r("unidad_id")),
                           r("codigo_articulo"), r("descripcion_articulo"), r("unidad_codigo"), r("pendiente"), r("pendiente"))
            Next
            grid.DataSource = t
            ' The id columns are hidden but stay in the table, because Recibir reads them to build
            ' each line.
            For Each c In {"DetalleReferenciaId", "ArticuloId", "UnidadId"}
                grid.Columns(c).Visible = False
            Next
            ' Only Recibido can be edited; every other column is read-only.
            For Each c As DataGridViewColumn In grid.Columns
                c.ReadOnly = c.Name <> "Recibido"
            Next
            lblResultado.Text = t.Rows.Count & " renglon(es) por recibir."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Recibir()
        ' Commits a cell still being edited, so a quantity typed without leaving the cell still
        ' counts.
        grid.EndEdit()
        Dim almacenId = modMaquilaUi.ValorCombo(cboAlmacen), sucursalId = modMaquilaUi.ValorCombo(cboSucursal)
        If Not almacenId.HasValue OrElse Not sucursalId.HasValue Then
            MessageBox.Show("Elige la sucursal y el almacen que reciben.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim t = TryCast(grid.DataSource, DataTable)
        ' Requires a loaded shipment with lines. The grid holds a DataTable only after CargarEnvio
        ' has bound one.
        If Not surtidoId.HasValue OrElse t Is Nothing OrElse t.Rows.Count = 0 Then
            MessageBox.Show("Busca y elige el envio que vas a recibir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim lineas As New List(Of LineaRecepcionTraspasoDTO)
        For Each r As DataRow In t.Rows
            ' A blank quantity counts as zero. Over-receiving on any line stops the whole
            ' reception and sends nothing; for example, Pendiente 5 with Recibido 6 stops here.
            Dim recibido = If(IsDBNull(r("Recibido")), 0D, CDec(r("Recibido")))
            If recibido > CDec(r("Pendiente")) Then
                MessageBox.Show("'" & r("Descripcion").ToString() & "': no se puede recibir mas de lo enviado (" & CDec(r("Pendiente")) & ").", Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Partial receptions are allowed. Only positive quantities are sent, each tied to its
            ' shipment line by DetalleReferenciaId.
            If recibido <= 0D Then Continue For
            lineas.Add(New LineaRecepcionTraspasoDTO With {.ArticuloId = CInt(r("ArticuloId")), .Cantidad = recibido,
                .UnidadId = If(IsDBNull(r("UnidadId")), CType(Nothing, Integer?), CInt(r("UnidadId"))), .DetalleReferenciaId = CLng(r("DetalleReferenciaId"))})
        Next
        ' If every quantity was zero or blank, nothing is posted.
        If lineas.Count = 0 Then
            MessageBox.Show("Captura al menos una cantidad recibida mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            ' The server returns the new document id, which is shown in the result label.
            Dim id = ClienteApi.RegistrarRecepcionTraspaso(almacenId.Value, sucursalId.Value, surtidoId.Value, lineas, txtObservaciones.Text.Trim(),
                                                           If(multisucursal, "MS", "EA"))
            ' After success the grid and surtidoId are cleared, so Recibir rejects a second post
            ' of the same shipment. The combo still lists it until the next search.
            grid.DataSource = Nothing
            surtidoId = Nothing
            txtObservaciones.Clear()
            lblResultado.Text = "Recepcion registrada (documento " & id & ", " & lineas.Count & " renglon(es))."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

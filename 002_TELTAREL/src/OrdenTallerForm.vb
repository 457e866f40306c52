''' <summary>
''' Orden de taller: el servicio a una unidad con las refacciones que salen del almacen de
''' refacciones (buscadas con BuscarRefaccionForm) y, si lo hizo un taller externo, su costo, que
''' queda como cuenta por pagar a ese taller. Se registra con POST /api/logistica/orden-taller;
''' "Aplicar ya" descuenta las piezas del almacen al guardar.
''' </summary>
Public Class OrdenTallerForm
    Inherits Form

    Private ReadOnly cboVehiculo As New ComboBox With {.Name = "cboVehiculo"}
    Private ReadOnly cboChofer As New ComboBox With {.Name = "cboChofer"}
    Private ReadOnly cboAlmacen As New ComboBox With {.Name = "cboAlmacen", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly nudKilometraje As New NumericUpDown With {.Name = "nudKilometraje", .Maximum = 99999999, .ThousandsSeparator = True}
    Private ReadOnly txtServicio As New TextBox With {.Name = "txtServicio"}
    Private ReadOnly grid As New DataGridView With {.Name = "gridRefacciones"}
    Private ReadOnly cboTaller As New ComboBox With {.Name = "cboTaller"}
    Private ReadOnly nudCostoExterno As New NumericUpDown With {.Name = "nudCostoExterno", .Maximum = 10000000, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly txtObservaciones As New TextBox With {.Name = "txtObservaciones"}
    ''' <summary>
    ''' Checked by default. Its state is sent as AplicarInmediato when the order is registered.
    ''' </summary>
    Private ReadOnly chkAplicar As New CheckBox With {.Text = "Aplicar ya (descontar las piezas del almacen)", .Checked = True, .AutoSize = True}
    Private ReadOnly lblTotal As New Label With {.Name = "lblTotal", .AutoSize = True}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}
    ''' <summary>
    ''' In-memory table bound to the grid, with one row per article. It is the single source for
    ''' both the total shown in lblTotal and the Lineas sent to the server.
    ''' </summary>
    Private ReadOnly lineas As New DataTable

    ''' <summary>Id de la ultima orden registrada (0 antes de guardar).</summary>
    Public Property OrdenId As Integer

    ''' <summary>
    ''' OrdenId keeps the id of the last order even after the fields are cleared for the next one.
    ''' </summary>
    Public Sub New()
        Text = "Orden de taller"
        Width = 1000
        Height = 680
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Unidad", 12, 16, cboVehiculo, 280, 24, 110)
        UiHelpers.AgregarCampo(Me, "Chofer", 12, 48, cboChofer, 280, 24, 110)
        UiHelpers.AgregarCampo(Me, "Kilometraje", 12, 80, nudKilometraje, 120, 24, 110)
        UiHelpers.AgregarCampo(Me, "Almacen", 500, 16, cboAlmacen, 300, 24, 90)
        UiHelpers.AgregarCampo(Me, "Servicio", 12, 112, txtServicio, 700, 24, 110)
        Dim btnAgregar As New Button With {.Text = "Agregar refaccion (F9)", .Name = "bAgregar", .Left = 12, .Top = 146, .Width = 190, .Height = 30}
        Dim btnQuitar As New Button With {.Text = "Quitar renglon", .Name = "bQuitar", .Left = 210, .Top = 146, .Width = 130, .Height = 30}
        grid.SetBounds(12, 182, 960, 250)
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Dim externo As New GroupBox With {.Text = "Servicio externo (genera cuenta por pagar)", .Left = 12, .Top = 440, .Width = 600, .Height = 90}
        UiHelpers.AgregarCampo(externo, "Taller", 12, 26, cboTaller, 300)
        UiHelpers.AgregarCampo(externo, "Costo", 12, 56, nudCostoExterno, 130)
        UiHelpers.AgregarCampo(Me, "Observaciones", 12, 544, txtObservaciones, 600, 24, 110)
        chkAplicar.Location = New Point(630, 450)
        lblTotal.Location = New Point(630, 480)
        lblTotal.Font = New Font(Font, FontStyle.Bold)
        Dim btnGuardar As New Button With {.Text = "Registrar orden", .Name = "bGuardar", .Left = 760, .Top = 538, .Width = 150, .Height = 34}
        lblEstado.SetBounds(12, 580, 960, 40)
        Controls.AddRange({btnAgregar, btnQuitar, grid, externo, chkAplicar, lblTotal, btnGuardar, lblEstado})

        lineas.Columns.Add("ArticuloId", GetType(Integer))
        lineas.Columns.Add("Codigo", GetType(String))
        lineas.Columns.Add("Descripcion", GetType(String))
        lineas.Columns.Add("Cantidad", GetType(Decimal))
        lineas.Columns.Add("CostoUnitario", GetType(Decimal))
        lineas.Columns.Add("Posicion", GetType(String))
        grid.DataSource = lineas
        ' ArticuloId stays hidden but is sent with each line. With code, description and cost
        ' read-only, only Cantidad and Posicion can be edited.
        grid.Columns("ArticuloId").Visible = False
        grid.Columns("Codigo").ReadOnly = True
        grid.Columns("Descripcion").ReadOnly = True
        grid.Columns("CostoUnitario").ReadOnly = True
        grid.Columns("Posicion").HeaderText = "Posicion en la unidad"
        ' Input that cannot be converted, such as letters in Cantidad, is rejected silently
        ' instead of raising the grid's exception dialog.
        AddHandler grid.DataError, Sub(s, e) e.ThrowException = False
        ' CellValueChanged fires once an edit is committed, so the total follows quantity changes
        ' as well as adds and removals.
        AddHandler grid.CellValueChanged, Sub() Totalizar()
        AddHandler nudCostoExterno.ValueChanged, Sub() Totalizar()
        AddHandler btnAgregar.Click, Sub() AgregarRefaccion()
        AddHandler btnQuitar.Click, Sub()
                                        If grid.CurrentRow IsNot Nothing Then lineas.Rows.RemoveAt(grid.CurrentRow.Index) : Totalizar()
                                    End Sub
        AddHandler btnGuardar.Click, Sub() Registrar()
        KeyPreview = True
        ' KeyPreview makes F9 reach the form's KeyDown even while a child control such as the grid
        ' has focus.
        AddHandler KeyDown, Sub(s, e) If e.KeyCode = Keys.F9 Then AgregarRefaccion()

        Try
            ' Only vehicles and drivers with activo = 'Si' are listed, sorted by plate or name.
            ' Registrar treats a selected id of zero or less as no selection.
            modNominaUi.PoblarComboDe(cboVehiculo, New DataView(ClienteApi.ObtenerVehiculos(), "activo = 'Si'", "placa", DataViewRowState.CurrentRows).ToTable(), "id", "placa", "(Elige la unidad)")
            modNominaUi.PoblarComboDe(cboChofer, New DataView(ClienteApi.ObtenerChoferesCatalogo(), "activo = 'Si'", "nombre", DataViewRowState.CurrentRows).ToTable(), "id", "nombre", "(Sin chofer)")
            modNominaUi.PoblarComboDe(cboTaller, ClienteApi.ObtenerTalleresExternos("", True, False), "id", "nombre", "(Ninguno)")
            cboAlmacen.DataSource = ClienteApi.ObtenerAlmacenesRefacciones(Sesion.SucursalPrincipalID)
            cboAlmacen.DisplayMember = "descripcion"
            cboAlmacen.ValueMember = "id"
            Dim porDefecto = ClienteApi.ObtenerAlmacenRefaccionesPorDefecto(Sesion.SucursalPrincipalID)
            ' A default warehouse is preselected only when the server returns a positive id.
            ' Otherwise the user must choose one before adding parts.
            If porDefecto > 0 Then cboAlmacen.SelectedValue = porDefecto
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        Totalizar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Function AlmacenId() As Integer
        ' While the combo is still binding, SelectedValue can be the DataRowView itself rather
        ' than the id. That case and Nothing both give 0, which AgregarRefaccion treats as no
        ' warehouse chosen.
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then Return 0
        Return Convert.ToInt32(cboAlmacen.SelectedValue)
    End Function

    Private Sub Totalizar()
        ' Empty cells count as zero. For example, 2 pieces at 150.00 plus 1 at 80.00 give parts of
        ' 380.00, and an external cost of 500.00 makes the total 880.00.
        Dim refacciones = lineas.AsEnumerable().Sum(Function(r) If(IsDBNull(r("Cantidad")), 0D, CDec(r("Cantidad"))) * If(IsDBNull(r("CostoUnitario")), 0D, CDec(r("CostoUnitario"))))
        lblTotal.Text = $"Refacciones {FormatoPos.Moneda(refacciones)}   Externo {FormatoPos.Moneda(nudCostoExterno.Value)}   Total {FormatoPos.Moneda(refacciones + nudCostoExterno.Value)}"
    End Sub

    Private Sub AgregarRefaccion()
        If AlmacenId() = 0 Then
            Avisar("Elige el almacen de refacciones.", True)
            Return
        End If
        ' The parts search is limited to the selected warehouse, so every line comes from the
        ' warehouse sent as AlmacenRefaccionesId.
        Using buscador As New BuscarRefaccionForm(AlmacenId(), "")
            If buscador.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Picking an article already on the order adds 1 to its quantity instead of adding a
            ' duplicate line. Picking the same article twice gives one line with quantity 2.
            For Each r As DataRow In lineas.Rows
                If CInt(r("ArticuloId")) = buscador.SelectedArticuloId Then
                    r("Cantidad") = CDec(r("Cantidad")) + 1D
                    Totalizar()
                    Return
                End If
            Next
            ' A new line starts at quantity 1, with the unit cost returned by the search and an
            ' empty position.
            lineas.Rows.Add(buscador.SelectedArticuloId, buscador.SelectedCodigo, buscador.SelectedDescripcion, 1D, buscador.SelectedCosto, "")
        End Using
        Totalizar()
    End Sub

    Private Sub Registrar()
        ' Commits any cell still in edit mode so that its value is validated and included in the
        ' request.
        grid.EndEdit()
        Dim vehiculoId = modNominaUi.IdSeleccionado(cboVehiculo)
        If vehiculoId <= 0 Then
            Avisar("Elige la unidad que entra al taller.", True)
            Return
        End If
        If txtServicio.Text.Trim() = "" Then
            Avisar("Describe el servicio que se le hace a la unidad.", True)
            txtServicio.Focus()
            Return
        End If
        ' Each line must have a quantity above zero. This check runs before the order-level checks
        ' below.
        If lineas.AsEnumerable().Any(Function(r) IsDBNull(r("Cantidad")) OrElse CDec(r("Cantidad")) <= 0D) Then
            Avisar("Cada refaccion necesita una cantidad mayor a cero.", True)
            Return
        End If
        Dim taller = modNominaUi.IdSeleccionado(cboTaller)
        ' An order needs either at least one part or an external cost. When the external cost is
        ' above zero, a workshop is required because that cost becomes a payable to it.
        If lineas.Rows.Count = 0 AndAlso nudCostoExterno.Value <= 0D Then
            Avisar("La orden de taller no tiene refacciones ni costo de servicio externo.", True)
            Return
        End If
        If nudCostoExterno.Value > 0D AndAlso taller <= 0 Then
            Avisar("El servicio externo necesita el taller externo al que se le va a deber.", True)
            Return
        End If
        Dim chofer = modNominaUi.IdSeleccionado(cboChofer)
        Try
            ' A driver or workshop id of zero or less is sent as Nothing rather than as 0.
            OrdenId = ClienteApi.RegistrarOrdenTaller(New RegistrarOrdenTallerRequestDTO With {
                .VehiculoId = vehiculoId, .ChoferId = If(chofer > 0, chofer, CType(Nothing, Integer?)), .SucursalId = Sesion.SucursalPrincipalID,
                .AlmacenRefaccionesId = AlmacenId(), .Kilometraje = nudKilometraje.Value, .DescripcionServicio = txtServicio.Text.Trim(),
                .Lineas = lineas.AsEnumerable().Select(Function(r) New LineaOrdenTallerDTO With {.ArticuloId = CInt(r("ArticuloId")),
                    .Cantidad = CDec(r("Cantidad")), .CostoUnitario = CDec(r("CostoUnitario")), .PosicionVehiculo = Convert.ToString(r("Posicion"))}).ToList(),
                .Observaciones = txtObservaciones.Text.Trim(), .UsuarioId = Sesion.UsuarioActualID,
                .TallerExternoId = If(taller > 0, taller, CType(Nothing, Integer?)), .CostoServicioExterno = nudCostoExterno.Value,
                .AplicarInmediato = chkAplicar.Checked})
            ' After success only the lines, service text, observations and external cost are
            ' reset. Vehicle, driver, warehouse, mileage and the apply option keep their values
            ' for another order.
            lineas.Rows.Clear()
            txtServicio.Clear() : txtObservaciones.Clear()
            nudCostoExterno.Value = 0
            Avisar($"Orden de taller #{OrdenId} registrada.", False)
        Catch ex As Exception
            ' On failure nothing is cleared, so the user can correct the data and register again.
            Avisar("No se pudo registrar: " & ex.Message, True)
        End Try
    End Sub
End Class

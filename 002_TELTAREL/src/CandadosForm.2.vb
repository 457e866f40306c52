''' <summary>
''' Shows the sale and money locks of one branch and of each of its registers, and saves every
''' change to the server as soon as a control changes. The constructor builds the controls, fills
''' the branch list and then loads the chosen branch. Cargar reads a CandadosSucursalDTO into datos
''' and fills the checkboxes and the register grid from it. Each branch checkbox handler sends only
''' its own setting to ClienteApi.GuardarCandadoSucursal and keeps the returned DTO as the new
''' datos, while grid edits go through GuardarCaja and then reload. The shared cargando flag stops
''' handlers from saving while the form itself is setting control values.
''' </summary>
Public Class CandadosForm
    Inherits Form

    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly chkBajoCosto As New CheckBox With {.Text = "Vender abajo del costo pide autorizacion", .AutoSize = True}
    Private ReadOnly lblBajoCosto As New Label With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray, .Text = "Es de la SUCURSAL y nace prendido: compara el precio contra el costo con impuesto de los dos lados." & Environment.NewLine & "Apagarlo deja vender abajo del costo sin pedir clave a nadie."}
    Private ReadOnly chkMoroso As New CheckBox With {.Text = "Bloquear al cliente moroso solo", .AutoSize = True}
    Private ReadOnly lblGracia As New Label With {.Text = "dias de gracia", .AutoSize = True}
    ''' <summary>
    ''' The 0–365 range matches the clamp applied before every Value assignment in this class, since
    ''' NumericUpDown throws ArgumentOutOfRangeException for a value outside Minimum and Maximum.
    ''' </summary>
    Private ReadOnly numGracia As New NumericUpDown With {.Minimum = 0, .Maximum = 365, .Width = 60}
    Private ReadOnly lblMoroso As New Label With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray, .Text = "Nace apagado. Al cobrar fuera de plazo, o cuando el cliente viene a comprar con documentos vencidos, queda bloqueado para credito." & Environment.NewLine & "Reactivarlo pide autorizacion de un supervisor."}
    Private ReadOnly chkSoloRepo As New CheckBox With {.Text = "Sin repositorio propio no se maneja dinero", .AutoSize = True}
    Private ReadOnly lblSoloRepo As New Label With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray, .Text = "Nace prendido. Fuera de un turno de caja, cada cobro, pago o retiro entra o sale SOLO del repositorio del usuario; quien no tiene uno no maneja dinero." & Environment.NewLine & "Apagado: el dinero de quien no tiene repositorio cae a la caja general de la sucursal. El repositorio se asigna en Usuarios o en Repositorios."}
    Private ReadOnly chkCruce As New CheckBox With {.Text = "Mandar dinero fuera de su ruta pide autorizacion", .AutoSize = True}
    Private ReadOnly lblCruce As New Label With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray, .Text = "Nace prendido. Llevar dinero a un repositorio que no es su ruta (el escalon del corte o su 'entrega a') pide la clave de un supervisor." & Environment.NewLine & "Sacar de un repositorio ajeno pide ademas el permiso 'Mover dinero de repositorios ajenos' y su autorizacion (el gerente puede firmarla)."}
    Private ReadOnly chkNegativo As New CheckBox With {.Text = "Permitir saldos negativos", .AutoSize = True}
    Private ReadOnly lblNegativo As New Label With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray, .Text = "Nace apagado: sin saldo en el cajon, el repositorio o el banco no se puede hacer un gasto, pagar a un proveedor, retirar ni traspasar." & Environment.NewLine & "Prendido: se deja sacar aunque quede en negativo (solo para sucursales que lo necesitan; cada movimiento queda en la bitacora)."}
    Private ReadOnly chkFacturarValidado As New CheckBox With {.Text = "Facturar solo a cliente validado en el SAT", .AutoSize = True}
    Private ReadOnly lblFacturarValidado As New Label With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray, .Text = "Nace apagado. Prendido: a un cliente cuyo RFC, razon social, CP fiscal y regimen aun no pasaron el validador del SAT no se le puede facturar; la caja lo dice y ofrece validarlo." & Environment.NewLine & "Si cambia alguno de esos datos, la validacion se pierde y hay que pasarla de nuevo. Publico en general y extranjero no se validan."}
    Private ReadOnly chkConsultasTodas As New CheckBox With {.Text = "Las consultas muestran todas las cajas", .AutoSize = True}
    Private ReadOnly lblConsultasTodas As New Label With {.AutoSize = False, .Height = 34, .ForeColor = Color.DimGray, .Text = "Nace prendido: en Consulta de gastos, Cobros y Pagos del periodo se ve lo hecho en TODAS las cajas de la sucursal y lo propio." & Environment.NewLine & "Apagado: cada quien ve lo suyo y lo de su repositorio hacia abajo (las cajeras que le entregan, por la ruta del dinero). Tesoreria ve todo siempre."}
    ''' <summary>
    ''' One row per register, rebound from a new DataTable on every Cargar, so its columns are
    ''' regenerated each time.
    ''' </summary>
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblEstado As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}

    ''' <summary>
    ''' Last DTO read from or returned by the server. Estado and the revert paths read from it, and
    ''' it stays Nothing until the first successful read.
    ''' </summary>
    Private datos As CandadosSucursalDTO
    ''' <summary>
    ''' True while code sets control values; every save handler returns early when it is set, so
    ''' values that the form sets itself are not sent back to the server.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Text = "Candados de venta"
        ' The size is capped to the working area so the form fits on smaller screens; a 1024-wide
        ' working area gives a width of 1024 instead of 1180.
        Dim area = Screen.PrimaryScreen.WorkingArea
        Width = Math.Min(1180, area.Width)
        Height = Math.Min(780, area.Height)
        MinimumSize = New Size(900, 520)
        StartPosition = FormStartPosition.CenterScreen
        ' Construir must run first because CargarSucursales and Cargar set control values and
        ' raise the handlers attached there; F5 reloads through the same Cargar used by the branch
        ' combo.
        Construir()
        CargarSucursales()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
    End Sub

    Private Sub Construir()
        ' Client width minus a 20-pixel margin on each side; the group box and grid use it, and
        ' help labels take 50 less so they stay inside the box border.
        Dim ancho = ClientSize.Width - 40
        UiHelpers.AgregarCampo(Me, "Sucursal", 20, 20, cboSucursal, 280, 24, 95, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' Binding the DataSource and setting SelectedValue in CargarSucursales raise this event
        ' under cargando, so the load runs once, when that method calls Cargar at its end.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() If Not cargando Then Cargar()

        ' Each row takes 60 pixels, with the checkbox at its top and its help label 22 pixels
        ' lower; the last label ends at 440, inside the box height of 454.
        Dim gb As New GroupBox With {.Text = "De la sucursal", .Left = 20, .Top = 58, .Width = ancho, .Height = 454, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)
        chkBajoCosto.Location = New Point(18, 22) : gb.Controls.Add(chkBajoCosto)
        lblBajoCosto.SetBounds(18, 44, ancho - 50, 36) : gb.Controls.Add(lblBajoCosto)
        AddHandler chkBajoCosto.CheckedChanged, AddressOf GuardarSucursal
        chkMoroso.Location = New Point(18, 82) : gb.Controls.Add(chkMoroso)
        numGracia.Location = New Point(300, 80) : gb.Controls.Add(numGracia)
        lblGracia.Location = New Point(368, 84) : gb.Controls.Add(lblGracia)
        lblMoroso.SetBounds(18, 104, ancho - 50, 36) : gb.Controls.Add(lblMoroso)
        ' Both moroso controls share one handler because the save sends the flag and the grace
        ' days together.
        AddHandler chkMoroso.CheckedChanged, AddressOf GuardarMoroso
        AddHandler numGracia.ValueChanged, AddressOf GuardarMoroso
        chkSoloRepo.Location = New Point(18, 142) : gb.Controls.Add(chkSoloRepo)
        lblSoloRepo.SetBounds(18, 164, ancho - 50, 36) : gb.Controls.Add(lblSoloRepo)
        AddHandler chkSoloRepo.CheckedChanged, AddressOf GuardarSoloRepo
        chkCruce.Location = New Point(18, 202) : gb.Controls.Add(chkCruce)
        lblCruce.SetBounds(18, 224, ancho - 50, 36) : gb.Controls.Add(lblCruce)
        ' The cruce, negativo, facturar and consultas handlers repeat the pattern of
        ' GuardarSoloRepo inline. Each one skips while loading or when no branch is chosen, fills
        ' only its own argument position and passes Nothing in the others, takes the returned DTO
        ' and recounts.
        AddHandler chkCruce.CheckedChanged, Sub()
                                                If cargando Then Return
                                                Dim sucursalID = SucursalElegida()
                                                If sucursalID <= 0 Then Return
                                                Try
                                                    ' The cruce flag goes in the fifth setting position,
                                                    ' after the bajo costo, moroso, grace days and solo
                                                    ' repo positions.
                                                    datos = ClienteApi.GuardarCandadoSucursal(sucursalID, Nothing, Nothing, Nothing, Nothing, chkCruce.Checked, Nothing, Nothing, Nothing)
                                                    Estado()
                                                Catch ex As Exception
                                                    cargando = True
                                                    ' Reverts to the server's last value, or flips the
                                                    ' box when none was read, with cargando set so the
                                                    ' revert does not save again.
                                                    chkCruce.Checked = If(datos Is Nothing, Not chkCruce.Checked, datos.CrucePideAutorizacion)
                                                    cargando = False
                                                    MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                End Try
                                            End Sub
        chkNegativo.Location = New Point(18, 262) : gb.Controls.Add(chkNegativo)
        lblNegativo.SetBounds(18, 284, ancho - 50, 36) : gb.Controls.Add(lblNegativo)
        AddHandler chkNegativo.CheckedChanged, Sub()
                                                   If cargando Then Return
                                                   Dim sucursalID = SucursalElegida()
                                                   If sucursalID <= 0 Then Return
                                                   Try
                                                       datos = ClienteApi.GuardarCandadoSucursal(sucursalID, Nothing, Nothing, Nothing, Nothing, Nothing, chkNegativo.Checked, Nothing, Nothing)
                                                       Estado()
                                                   Catch ex As Exception
                                                       cargando = True
                                                       ' The revert reads the value last returned by the
                                                       ' server, under cargando, so putting the box back
                                                       ' does not call this handler again.
                                                       chkNegativo.Checked = datos.SaldoNegativoPermitido
                                                       cargando = False
                                                       MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                   End Try
                                               End Sub
        chkFacturarValidado.Location = New Point(18, 322) : gb.Controls.Add(chkFacturarValidado)
        lblFacturarValidado.SetBounds(18, 344, ancho - 50, 36) : gb.Controls.Add(lblFacturarValidado)
        AddHandler chkFacturarValidado.CheckedChanged, Sub()
                                                           If cargando Then Return
                                                           Dim sucursalID = SucursalElegida()
                                                           If sucursalID <= 0 Then Return
                                                           Try
                                                               ' The facturar flag takes the seventh setting
                                                               ' position, between negativo and consultas.
                                                               datos = ClienteApi.GuardarCandadoSucursal(sucursalID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkFacturarValidado.Checked, Nothing)
                                                               Estado()
                                                           Catch ex As Exception
                                                               cargando = True
                                                               chkFacturarValidado.Checked = datos.FacturarSoloClienteValidadoSat
                                                               cargando = False
                                                               MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                           End Try
                                                       End Sub
        chkConsultasTodas.Location = New Point(18, 382) : gb.Controls.Add(chkConsultasTodas)
        lblConsultasTodas.SetBounds(18, 404, ancho - 50, 36) : gb.Controls.Add(lblConsultasTodas)
        AddHandler chkConsultasTodas.CheckedChanged, Sub()
                                                         If cargando Then Return
                                                         Dim sucursalID = SucursalElegida()
                                                         If sucursalID <= 0 Then Return
                                                         Try
                                                             datos = ClienteApi.GuardarCandadoSucursal(sucursalID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkConsultasTodas.Checked)
                                                             Estado()
                                                         Catch ex As Exception
                                                             cargando = True
                                                             chkConsultasTodas.Checked = datos.ConsultasTodasLasCajas
                                                             cargando = False
                                                             MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                         End Try
                                                     End Sub

        ' The registers' locks are edited per row in the grid below, separately from the branch
        ' switches above.
        Controls.Add(New Label With {.Text = "De cada caja (convencion 32: son candados DISTINTOS y se apagan por separado)", .Left = 22, .Top = 520, .Width = 700, .ForeColor = Color.DimGray})
        ' The grid fills from y 544 down to 36 pixels above the client bottom, leaving room for
        ' the status label, and its anchors make it grow with the form.
        grid.SetBounds(20, 544, ancho, ClientSize.Height - 544 - 36)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.RowTemplate.Height = 30
        Controls.Add(grid)
        ' Checkbox and combo cells raise CellValueChanged only after their edit is committed, so
        ' committing as soon as the cell is dirty makes a click save at once instead of when the
        ' cell loses focus.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        AddHandler grid.CellValueChanged, AddressOf GuardarCaja

        ' The label sits 28 pixels above the client bottom and is anchored there, so it stays
        ' under the grid when the form is resized.
        lblEstado.Location = New Point(22, ClientSize.Height - 28)
        lblEstado.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Controls.Add(lblEstado)
    End Sub

    ''' <summary>
    ''' Fills the branch combo with cargando set, preselects the session's main branch, and clears
    ''' cargando in Finally even on error. It then loads once; if the list failed, SucursalElegida
    ''' gives 0 and Cargar returns at once.
    ''' </summary>
    Private Sub CargarSucursales()
        cargando = True
        Try
            ' DisplayMember and ValueMember are set before DataSource so the binding uses the
            ' catalog's nombre and id columns from the start.
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            If Sesion.SucursalPrincipalID > 0 Then
                ' Any exception from preselecting is ignored, which leaves the combo on whatever
                ' item the binding selected.
                Try : cboSucursal.SelectedValue = Sesion.SucursalPrincipalID : Catch : End Try
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cargando = False
        End Try
        Cargar()
    End Sub

    ''' <summary>
    ''' Gives the selected branch id, or 0 when nothing is selected or the value is not an integer;
    ''' every caller treats a value of 0 or less as no branch. For example, SelectedValue 7 becomes
    ''' "7" and then 7, while Nothing becomes "" and leaves 0.
    ''' </summary>
    Private Function SucursalElegida() As Integer
        Dim id = 0
        Integer.TryParse(Convert.ToString(cboSucursal.SelectedValue), id)
        Return id
    End Function

    ''' <summary>
    ''' On a failed read, cargando is cleared and the method returns, which leaves the controls, the
    ''' grid and datos as they were before.
    ''' </summary>
    Private Sub Cargar()
        Dim sucursalID = SucursalElegida()
        If sucursalID <= 0 Then Return
        cargando = True
        Try
            datos = ClienteApi.ObtenerCandados(sucursalID)
        Catch ex As Exception
            cargando = False
            MessageBox.Show("No se pudieron leer los candados: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        chkBajoCosto.Checked = datos.BloquearVentaBajoCosto
        chkMoroso.Checked = datos.MorosoAutomatico
        ' With the clamp, a stored 400 shows as 365 and -3 shows as 0 instead of throwing.
        numGracia.Value = Math.Max(0, Math.Min(365, datos.MorosoGraciaDias))
        chkSoloRepo.Checked = datos.EfectivoSoloConRepositorio
        chkCruce.Checked = datos.CrucePideAutorizacion
        chkNegativo.Checked = datos.SaldoNegativoPermitido
        chkFacturarValidado.Checked = datos.FacturarSoloClienteValidadoSat
        chkConsultasTodas.Checked = datos.ConsultasTodasLasCajas

        ' Columns: the hidden register id read back by GuardarCaja, a display label, the two
        ' per-register lock booleans and the shift mode string.
        Dim tabla As New DataTable
        tabla.Columns.Add("caja_id", GetType(Integer))
        tabla.Columns.Add("caja", GetType(String))
        tabla.Columns.Add("cambio_precio", GetType(Boolean))
        tabla.Columns.Add("cancelar_movimiento", GetType(Boolean))
        tabla.Columns.Add("equipo", GetType(String))
        For Each c In datos.Cajas
            ' The description is appended only when it is not empty: code C1 with description
            ' Mostrador shows "C1 - Mostrador", and with an empty description it shows "C1".
            tabla.Rows.Add(c.CajaId, c.Codigo & If(c.Descripcion = "", "", " - " & c.Descripcion), c.ExigeAutorizacionCambioPrecio, c.ExigeAutorizacionCancelarMovimiento, c.EquipoTurno)
        Next
        ' Rebinding regenerates the auto columns, so hiding the id, the header texts and the
        ' read-only label are applied again on every load.
        grid.DataSource = tabla
        If grid.Columns.Contains("caja_id") Then grid.Columns("caja_id").Visible = False
        If grid.Columns.Contains("caja") Then
            grid.Columns("caja").HeaderText = "Caja"
            grid.Columns("caja").ReadOnly = True
        End If
        If grid.Columns.Contains("cambio_precio") Then grid.Columns("cambio_precio").HeaderText = "Cambiar precio pide clave"
        If grid.Columns.Contains("cancelar_movimiento") Then grid.Columns("cancelar_movimiento").HeaderText = "Cancelar movimiento pide clave"
        If grid.Columns.Contains("equipo") Then
            grid.Columns.Remove("equipo")
            Dim combo As New DataGridViewComboBoxColumn With {.Name = "equipo", .DataPropertyName = "equipo", .HeaderText = "Turno atado al equipo", .FlatStyle = FlatStyle.Flat}
            combo.Items.AddRange(New Object() {"LIBRE", "AUTORIZACION", "SOLO_EQUIPO"})
            grid.Columns.Add(combo)
        End If
        ' cargando is cleared only after the grid is rebound and its columns replaced, so the
        ' CellValueChanged events raised by binding do not save anything.
        cargando = False
        Estado()
    End Sub

    ''' <summary>
    ''' Works from datos, not from the controls, so the count shows what the server last returned;
    ''' it returns without touching the label before the first load.
    ''' </summary>
    Private Sub Estado()
        If datos Is Nothing Then Return
        ' Counts four branch switches plus each register lock that is on, with any shift mode
        ' other than LIBRE counting as on. For example, below-cost on plus two registers with the
        ' price lock on gives 3.
        Dim prendidos = (If(datos.BloquearVentaBajoCosto, 1, 0)) + (If(datos.MorosoAutomatico, 1, 0)) + (If(datos.EfectivoSoloConRepositorio, 1, 0)) + (If(datos.CrucePideAutorizacion, 1, 0)) + datos.Cajas.Where(Function(c) c.ExigeAutorizacionCambioPrecio).Count + datos.Cajas.Where(Function(c) c.ExigeAutorizacionCancelarMovimiento).Count + datos.Cajas.Where(Function(c) c.EquipoTurno <> "LIBRE").Count
        lblEstado.Text = If(prendidos = 0, "No hay ningun candado prendido en esta sucursal: nada va a pedir clave.", "Candados prendidos en esta sucursal: " & prendidos & ".")
    End Sub

    ''' <summary>
    ''' Saves the below-cost flag, which is the first setting position, and keeps the returned DTO.
    ''' </summary>
    Private Sub GuardarSucursal(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalID = SucursalElegida()
        If sucursalID <= 0 Then Return
        Try
            datos = ClienteApi.GuardarCandadoSucursal(sucursalID, chkBajoCosto.Checked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True
            ' On failure the box is flipped back instead of being read from datos; with cargando
            ' set, the flip does not call this handler again.
            chkBajoCosto.Checked = Not chkBajoCosto.Checked
            cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Changing either the checkbox or the days sends both current values, so a grace change is
    ''' saved even while the moroso flag is off.
    ''' </summary>
    Private Sub GuardarMoroso(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalID = SucursalElegida()
        If sucursalID <= 0 Then Return
        Try
            ' numGracia has no decimal places, so CInt of its Decimal value is the whole number
            ' shown, from 0 to 365.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalID, Nothing, chkMoroso.Checked, CInt(numGracia.Value), Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True
            ' Both moroso controls are restored from datos, with the same clamp used in Cargar, so
            ' a failed save of either leaves both showing the server's values.
            chkMoroso.Checked = datos.MorosoAutomatico
            numGracia.Value = Math.Max(0, Math.Min(365, datos.MorosoGraciaDias))
            cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarSoloRepo(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalID = SucursalElegida()
        If sucursalID <= 0 Then Return
        Try
            ' The solo repo flag goes in the fourth setting position, after the grace days.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalID, Nothing, Nothing, Nothing, chkSoloRepo.Checked, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True
            chkSoloRepo.Checked = datos.EfectivoSoloConRepositorio
            cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one edited register cell. It skips while loading and for a RowIndex below 0, and it
    ''' returns without saving for any column other than the three editable ones.
    ''' </summary>
    Private Sub GuardarCaja(sender As Object, e As DataGridViewCellEventArgs)
        If cargando OrElse e.RowIndex < 0 Then Return
        Dim fila = grid.Rows(e.RowIndex)
        ' The register is identified by the hidden caja_id column, which is still present in the
        ' row after the equipo column is replaced.
        Dim cajaID = Convert.ToInt32(fila.Cells("caja_id").Value)
        Select Case grid.Columns(e.ColumnIndex).Name
            Case "cambio_precio", "cancelar_movimiento", "equipo"
            Case Else
                Return
        End Select
        Try
            Select Case grid.Columns(e.ColumnIndex).Name
                Case "cambio_precio"
                    ' GuardarCandadoCaja takes the price lock, the cancel lock and the shift mode
                    ' in that order; only the edited value is filled and the others are passed as
                    ' Nothing.
                    ClienteApi.GuardarCandadoCaja(cajaID, Convert.ToBoolean(fila.Cells("cambio_precio").Value), Nothing, Nothing)
                Case "cancelar_movimiento"
                    ClienteApi.GuardarCandadoCaja(cajaID, Nothing, Convert.ToBoolean(fila.Cells("cancelar_movimiento").Value), Nothing)
                Case "equipo"
                    ClienteApi.GuardarCandadoCaja(cajaID, Nothing, Nothing, Convert.ToString(fila.Cells("equipo").Value))
            End Select
        Catch ex As Exception
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The reload is posted to run after this event returns, so the grid is not rebound from
        ' inside its own cell-change event. It also refreshes datos and the status count, which a
        ' register save does not update.
        BeginInvoke(New MethodInvoker(AddressOf Cargar))
    End Sub
End Class

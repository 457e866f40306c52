''' <summary>
''' Tablero de los candados: una sucursal, y abajo cada una de sus cajas con su
''' switch por columna, en vez de recorrer la pantalla cien veces. Al prender o
''' apagar cualquier switch la caja lo guarda al momento.
''' ---
'''  CandadosForm - Lock board: one branch chosen, each of its cajas below with
''' one switch per column, instead of walking through the screen a hundred
''' times. Flipping any switch saves it right away.
''' </summary>
Public Class CandadosForm
    Inherits Form

    Private datos As CandadosSucursalDTO
    ''' <summary>
    ''' Stays True while the code itself sets controls. Each save handler, GuardarCaja and the combo
    ''' handler return at once when it is set, so filling the board in Cargar or undoing a switch
    ''' after a failed save does not send another save. Every path that sets it must clear it again,
    ''' which is why Cargar clears it in its Catch as well as at its end.
    ''' </summary>
    Private cargando As Boolean

    ''' <summary>
    ''' The order matters. Construir creates the controls and wires their handlers, then
    ''' CargarSucursales fills the combo and does the first Cargar, and the theme comes after the
    ''' controls exist. The size is capped to the working area, so on a 1024x768 screen the width is
    ''' 1024 rather than 1180.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Text = "Candados de venta"
        Dim area = Screen.PrimaryScreen.WorkingArea
        Width = Math.Min(1180, area.Width)
        Height = Math.Min(780, area.Height)
        MinimumSize = New Size(900, 520)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        CargarSucursales()

        TemaVisual.AplicarTema(Me)

        ' Cargar goes here as the reload routine. It reads the branch from the combo each time, so
        ' it can run whenever it is invoked once the combo exists.
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
    End Sub

    Private Sub Construir()
        ' Leaves a 20 px margin on each side. It is measured once, at build time, so the label
        ' widths stay fixed while the anchored group and grid stretch with the form.
        Dim ancho = ClientSize.Width - 40

        UiHelpers.AgregarCampo(Me, "Sucursal", 20, 20, cboSucursal, 280, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        AddHandler cboSucursal.SelectedIndexChanged, Sub()
                                                         ' Skipped while cargando is set, so the DataSource
                                                         ' assignment and the default selection in
                                                         ' CargarSucursales do not each trigger a load; that
                                                         ' method calls Cargar once itself.
                                                         If Not cargando Then Cargar()
                                                     End Sub

        ' Los candados de la sucursal.
        Dim gb As New GroupBox() With {.Text = "De la sucursal", .Left = 20, .Top = 58, .Width = ancho, .Height = 700,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)

        ' Each lock is a checkbox with an explanatory label 22 px below it, and the rows are about
        ' 60 px apart. A new lock needs its own row, and the group's 700 px height may need to
        ' grow.
        chkBajoCosto.Location = New Point(18, 22)
        gb.Controls.Add(chkBajoCosto)
        lblBajoCosto.SetBounds(18, 44, ancho - 50, 36)
        gb.Controls.Add(lblBajoCosto)
        ' Each checkbox has its own handler, which sends only that one setting to the server.
        AddHandler chkBajoCosto.CheckedChanged, AddressOf GuardarSucursal

        chkMoroso.Location = New Point(18, 82)
        gb.Controls.Add(chkMoroso)
        ' The day counter sits to the right of the debtor switch and shares its handler. Changing
        ' the days therefore resends the switch together with the new day count.
        numGracia.Location = New Point(300, 80)
        gb.Controls.Add(numGracia)
        lblGracia.Location = New Point(368, 84)
        gb.Controls.Add(lblGracia)
        lblMoroso.SetBounds(18, 104, ancho - 50, 36)
        gb.Controls.Add(lblMoroso)
        AddHandler chkMoroso.CheckedChanged, AddressOf GuardarMoroso
        AddHandler numGracia.ValueChanged, AddressOf GuardarMoroso

        chkSoloRepo.Location = New Point(18, 142)
        gb.Controls.Add(chkSoloRepo)
        lblSoloRepo.SetBounds(18, 164, ancho - 50, 36)
        gb.Controls.Add(lblSoloRepo)
        AddHandler chkSoloRepo.CheckedChanged, AddressOf GuardarSoloRepo

        chkCruce.Location = New Point(18, 202)
        gb.Controls.Add(chkCruce)
        lblCruce.SetBounds(18, 224, ancho - 50, 36)
        gb.Controls.Add(lblCruce)
        AddHandler chkCruce.CheckedChanged, AddressOf GuardarCruce

        chkNegativo.Location = New Point(18, 262)
        gb.Controls.Add(chkNegativo)
        lblNegativo.SetBounds(18, 284, ancho - 50, 36)
        gb.Controls.Add(lblNegativo)
        AddHandler chkNegativo.CheckedChanged, AddressOf GuardarNegativo

        chkFacturarValidado.Location = New Point(18, 322)
        gb.Controls.Add(chkFacturarValidado)
        lblFacturarValidado.SetBounds(18, 344, ancho - 50, 36)
        gb.Controls.Add(lblFacturarValidado)
        AddHandler chkFacturarValidado.CheckedChanged, AddressOf GuardarFacturarValidado

        chkConsultasTodas.Location = New Point(18, 382)
        gb.Controls.Add(chkConsultasTodas)
        lblConsultasTodas.SetBounds(18, 404, ancho - 50, 36)
        gb.Controls.Add(lblConsultasTodas)
        AddHandler chkConsultasTodas.CheckedChanged, AddressOf GuardarConsultasTodas

        ' The two credit switches are stacked as a pair but saved by separate handlers, so either
        ' one can change without touching the other.
        chkCredSiempre.Location = New Point(18, 446)
        gb.Controls.Add(chkCredSiempre)
        lblCredSiempre.SetBounds(18, 468, ancho - 50, 36)
        gb.Controls.Add(lblCredSiempre)
        chkCredSinAuto.Location = New Point(18, 508)
        gb.Controls.Add(chkCredSinAuto)
        lblCredSinAuto.SetBounds(18, 530, ancho - 50, 36)
        gb.Controls.Add(lblCredSinAuto)
        AddHandler chkCredSiempre.CheckedChanged, AddressOf GuardarCreditoExigeSiempre
        AddHandler chkCredSinAuto.CheckedChanged, AddressOf GuardarCreditoSinAutoautorizar

        chkDevVenta.Location = New Point(18, 570)
        gb.Controls.Add(chkDevVenta)
        lblDevVenta.SetBounds(18, 592, ancho - 50, 36)
        gb.Controls.Add(lblDevVenta)
        AddHandler chkDevVenta.CheckedChanged, AddressOf GuardarDevolucionDeCajaVenta

        chkKioscoPrecio.Location = New Point(18, 632)
        gb.Controls.Add(chkKioscoPrecio)
        lblKioscoPrecio.SetBounds(18, 654, ancho - 50, 36)
        gb.Controls.Add(lblKioscoPrecio)
        AddHandler chkKioscoPrecio.CheckedChanged, AddressOf GuardarKioscoPrecio

        ' This sits just below the group, which ends at 58 + 700 = 758. The content runs past the
        ' 780 px maximum height, so AutoScroll is needed to reach the grid.
        Controls.Add(New Label() With {.Text = "De cada caja (convencion 32: son candados DISTINTOS y se apagan por separado)",
            .Left = 22, .Top = 766, .Width = 700, .ForeColor = Color.DimGray})
        AutoScroll = True

        grid.SetBounds(20, 790, ancho, 240)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.RowTemplate.Height = 30
        Controls.Add(grid)
        ' Un solo clic en el switch lo prende; el CellValueChanged hace el guardado.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                          ' The same immediate commit applies to the shift
                                                          ' combo, so picking an option saves at once instead
                                                          ' of waiting until the cell loses focus.
                                                          If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                      End Sub
        AddHandler grid.CellValueChanged, AddressOf GuardarCaja

        ' Placed from grid.Bottom, which is 790 + 240 = 1030, so the label lands at 1038.
        lblEstado.Location = New Point(22, grid.Bottom + 8)
        Controls.Add(lblEstado)
    End Sub

    ''' <summary>
    ''' Fills the combo while cargando is set, because setting DataSource and SelectedValue raise
    ''' SelectedIndexChanged. If the session has a main branch, it is preselected.
    ''' </summary>
    Private Sub CargarSucursales()
        cargando = True
        Try
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            If Sesion.SucursalPrincipalID > 0 Then
                ' If assigning the session branch throws, the error is swallowed and the combo
                ' keeps whatever selection binding gave it.
                Try : cboSucursal.SelectedValue = Sesion.SucursalPrincipalID : Catch : End Try
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The flag is cleared in Finally, so a failed catalog read does not leave every
            ' handler muted.
            cargando = False
        End Try
        ' This runs even when the catalog failed. In that case SucursalElegida returns 0 and
        ' Cargar returns without doing anything.
        Cargar()
    End Sub

    ''' <summary>
    ''' Converts through a string, so an unset SelectedValue or any text that is not an integer
    ''' yields 0. Every caller treats 0 or less as "no branch chosen".
    ''' </summary>
    Private Function SucursalElegida() As Integer
        Dim id As Integer = 0
        Integer.TryParse(Convert.ToString(cboSucursal.SelectedValue), id)
        Return id
    End Function

    ''' <summary>
    ''' Reads the branch's locks and, with cargando set, copies them into the checkboxes and
    ''' rebuilds the register grid. On a read failure the previous datos and controls are kept, the
    ''' flag is cleared and a message is shown.
    ''' </summary>
    Private Sub Cargar()
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        cargando = True
        Try
            datos = ClienteApi.ObtenerCandados(sucursalId)
        Catch ex As Exception
            cargando = False
            MessageBox.Show("No se pudieron leer los candados: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        chkBajoCosto.Checked = datos.BloquearVentaBajoCosto
        chkMoroso.Checked = datos.MorosoAutomatico
        ' The day count is clamped before it is assigned, so a stored 400 shows as 365 and a
        ' stored -3 shows as 0.
        numGracia.Value = Math.Max(0, Math.Min(365, datos.MorosoGraciaDias))
        chkSoloRepo.Checked = datos.EfectivoSoloConRepositorio
        chkCruce.Checked = datos.CrucePideAutorizacion
        chkNegativo.Checked = datos.SaldoNegativoPermitido
        chkFacturarValidado.Checked = datos.FacturarSoloClienteValidadoSat
        chkConsultasTodas.Checked = datos.ConsultasTodasLasCajas
        chkCredSiempre.Checked = datos.CreditoSiemprePideClave
        chkCredSinAuto.Checked = datos.CreditoSinAutoautorizar
        chkDevVenta.Checked = datos.DevolucionDeCajaVenta
        chkKioscoPrecio.Checked = datos.KioscoPidePrecioCosto

        ' The column names here are the keys GuardarCaja switches on, so renaming one means
        ' changing it there too. The caja_id column carries the register id that each save needs.
        Dim tabla As New DataTable()
        tabla.Columns.Add("caja_id", GetType(Integer))
        tabla.Columns.Add("caja", GetType(String))
        tabla.Columns.Add("cambio_precio", GetType(Boolean))
        tabla.Columns.Add("cancelar_movimiento", GetType(Boolean))
        tabla.Columns.Add("equipo", GetType(String))
        tabla.Columns.Add("arqueo_otro_equipo", GetType(Boolean))
        For Each c In datos.Cajas
            ' The display text is the code alone when the description is empty. Otherwise it is
            ' code and description, for example "C1 - Mostrador".
            tabla.Rows.Add(c.CajaId, c.Codigo & If(c.Descripcion = "", "", " - " & c.Descripcion),
                           c.ExigeAutorizacionCambioPrecio, c.ExigeAutorizacionCancelarMovimiento,
                           c.EquipoTurno, c.ArqueoOtroEquipo)
        Next
        ' Binding generates the columns from the table, and the Boolean columns become checkbox
        ' cells, which serve as the per-register switches. Each adjustment below is guarded by
        ' Contains.
        grid.DataSource = tabla
        ' Hidden, but still readable through fila.Cells in GuardarCaja.
        If grid.Columns.Contains("caja_id") Then grid.Columns("caja_id").Visible = False
        If grid.Columns.Contains("caja") Then
            grid.Columns("caja").HeaderText = "Caja"
            ' Read-only, so the name cannot be edited. An edit there would fall through to
            ' GuardarCaja's Else branch anyway.
            grid.Columns("caja").ReadOnly = True
        End If
        If grid.Columns.Contains("cambio_precio") Then
            grid.Columns("cambio_precio").HeaderText = "Cambiar precio pide clave"
        End If
        If grid.Columns.Contains("cancelar_movimiento") Then
            grid.Columns("cancelar_movimiento").HeaderText = "Cancelar movimiento pide clave"
        End If
        If grid.Columns.Contains("equipo") Then
            ' La lista de equipos es fija: una combo con las tres conductas del turno.
            grid.Columns.Remove("equipo")
            ' The text column is replaced by a combo bound to the same DataPropertyName, so the
            ' row values still flow in and out of the table. Because the combo is appended, it
            ' lands after arqueo_otro_equipo.
            Dim col As New DataGridViewComboBoxColumn() With {.Name = "equipo",
                .DataPropertyName = "equipo", .HeaderText = "Turno atado al equipo",
                .FlatStyle = FlatStyle.Flat}
            col.Items.AddRange(New Object() {"LIBRE", "AUTORIZACION", "SOLO_EQUIPO"})
            grid.Columns.Add(col)
        End If
        If grid.Columns.Contains("arqueo_otro_equipo") Then
            grid.Columns("arqueo_otro_equipo").HeaderText = "El arqueo se puede hacer desde otro equipo"
            ' Moves arqueo to the last display position, after the appended combo, which restores
            ' the table's column order on screen.
            grid.Columns("arqueo_otro_equipo").DisplayIndex = grid.Columns.Count - 1
        End If
        ' Cleared only after the grid is fully rebuilt, so any CellValueChanged raised while
        ' binding is ignored by GuardarCaja.
        cargando = False
        Estado()
    End Sub

    ' Un aviso de cuantos candados estan prendidos en la sucursal.
    Private Sub Estado()
        ' datos stays Nothing until a first read or save succeeds, and then there is nothing to
        ' count.
        If datos Is Nothing Then Return
        ' Five branch locks (below cost, debtor, repository only, route crossing and credit always
        ' asking for a key) count here, plus each register's price change, cancel movement and any
        ' shift mode other than "LIBRE". For example, with below cost and repository on and four
        ' registers where 2 require a key for price, 1 for cancel and 3 are not LIBRE, the count
        ' is 1+0+1+0+0+2+1+3 = 8.
        Dim n = (If(datos.BloquearVentaBajoCosto, 1, 0)) +
                (If(datos.MorosoAutomatico, 1, 0)) +
                (If(datos.EfectivoSoloConRepositorio, 1, 0)) +
                (If(datos.CrucePideAutorizacion, 1, 0)) +
                (If(datos.CreditoSiemprePideClave, 1, 0)) +
                Enumerable.Count(datos.Cajas, Function(c) c.ExigeAutorizacionCambioPrecio) +
                Enumerable.Count(datos.Cajas, Function(c) c.ExigeAutorizacionCancelarMovimiento) +
                Enumerable.Count(datos.Cajas, Function(c) c.EquipoTurno <> "LIBRE")
        lblEstado.Text = If(n = 0, "No hay ningun candado prendido en esta sucursal: nada va a pedir clave.",
            "Candados prendidos en esta sucursal: " & n & ".")
    End Sub

    Private Sub GuardarSucursal(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' The arguments are positional: below cost comes right after the id, and every other
            ' position gets Nothing. On success the returned object replaces datos, so Estado
            ' counts the server's state.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, chkBajoCosto.Checked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            ' The click changed the box once, so inverting it restores the old value. The flag
            ' stops the inversion from saving again.
            cargando = True : chkBajoCosto.Checked = Not chkBajoCosto.Checked : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarMoroso(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' The debtor switch and the grace days travel together in the second and third
            ' positions after the id. CInt converts the counter's Decimal value.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, chkMoroso.Checked, CInt(numGracia.Value), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True
            ' Both the switch and the days are restored from the last saved state, because datos
            ' is not replaced when the call throws. With no state read yet they stay as they are.
            If datos IsNot Nothing Then
                chkMoroso.Checked = datos.MorosoAutomatico
                numGracia.Value = Math.Max(0, Math.Min(365, datos.MorosoGraciaDias))
            End If
            cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same shape as the other single-switch handlers: the value goes in its own position, and on
    ''' failure the box is restored from datos or, with no datos yet, inverted back.
    ''' </summary>
    Private Sub GuardarSoloRepo(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' Repository-only is the fourth position after the id.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, chkSoloRepo.Checked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkSoloRepo.Checked = If(datos Is Nothing, Not chkSoloRepo.Checked, datos.EfectivoSoloConRepositorio) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarCruce(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' The crossing lock is the fifth position after the id.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, chkCruce.Checked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkCruce.Checked = If(datos Is Nothing, Not chkCruce.Checked, datos.CrucePideAutorizacion) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarNegativo(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' Negative balance is the sixth position after the id. It is not one of the locks
            ' counted by Estado, so saving it leaves the count unchanged.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, Nothing, chkNegativo.Checked, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkNegativo.Checked = If(datos Is Nothing, Not chkNegativo.Checked, datos.SaldoNegativoPermitido) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarFacturarValidado(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' Invoice only to validated clients is the seventh position after the id.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkFacturarValidado.Checked, Nothing, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkFacturarValidado.Checked = If(datos Is Nothing, Not chkFacturarValidado.Checked, datos.FacturarSoloClienteValidadoSat) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarConsultasTodas(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' Queries across all registers is the eighth position after the id.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkConsultasTodas.Checked, Nothing, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkConsultasTodas.Checked = If(datos Is Nothing, Not chkConsultasTodas.Checked, datos.ConsultasTodasLasCajas) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarCreditoExigeSiempre(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' Credit always asking for a key is the ninth position after the id, and it is counted
            ' by Estado.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkCredSiempre.Checked, Nothing, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkCredSiempre.Checked = If(datos Is Nothing, Not chkCredSiempre.Checked, datos.CreditoSiemprePideClave) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarCreditoSinAutoautorizar(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' Credit without self-authorization is the tenth position after the id.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkCredSinAuto.Checked, Nothing, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkCredSinAuto.Checked = If(datos Is Nothing, Not chkCredSinAuto.Checked, datos.CreditoSinAutoautorizar) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarDevolucionDeCajaVenta(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' Return from the selling register is the eleventh position after the id.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkDevVenta.Checked, Nothing)
            Estado()
        Catch ex As Exception
            cargando = True : chkDevVenta.Checked = If(datos Is Nothing, Not chkDevVenta.Checked, datos.DevolucionDeCajaVenta) : cargando = False
            MessageBox.Show("No se pudo cambiar la casilla: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub GuardarKioscoPrecio(sender As Object, e As EventArgs)
        If cargando Then Return
        Dim sucursalId = SucursalElegida()
        If sucursalId <= 0 Then Return
        Try
            ' The kiosk asking for price and cost is the twelfth and last position after the id.
            datos = ClienteApi.GuardarCandadoSucursal(sucursalId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, chkKioscoPrecio.Checked)
            Estado()
        Catch ex As Exception
            cargando = True : chkKioscoPrecio.Checked = If(datos Is Nothing, Not chkKioscoPrecio.Checked, datos.KioscoPidePrecioCosto) : cargando = False
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs for every committed cell change. It is skipped during a load and for the header row.
    ''' The hidden caja_id identifies the register, and only the edited column's value goes to
    ''' GuardarCandadoCaja, in that column's position among four.
    ''' </summary>
    Private Sub GuardarCaja(sender As Object, e As DataGridViewCellEventArgs)
        If cargando OrElse e.RowIndex < 0 Then Return
        Dim fila = grid.Rows(e.RowIndex)
        Dim cajaId = Convert.ToInt32(fila.Cells("caja_id").Value)
        Dim columna = grid.Columns(e.ColumnIndex).Name
        Try
            If columna = "cambio_precio" Then
                ' Checkbox cells convert with Convert.ToBoolean, so the value sent is the state
                ' just committed by the dirty-state handler.
                ClienteApi.GuardarCandadoCaja(cajaId, Convert.ToBoolean(fila.Cells("cambio_precio").Value), Nothing, Nothing, Nothing)
            ElseIf columna = "cancelar_movimiento" Then
                ClienteApi.GuardarCandadoCaja(cajaId, Nothing, Convert.ToBoolean(fila.Cells("cancelar_movimiento").Value), Nothing, Nothing)
            ElseIf columna = "equipo" Then
                ' The shift mode is sent as the combo's text, one of the three items added in
                ' Cargar.
                ClienteApi.GuardarCandadoCaja(cajaId, Nothing, Nothing, Convert.ToString(fila.Cells("equipo").Value), Nothing)
            ElseIf columna = "arqueo_otro_equipo" Then
                ' Remote cash count is the fourth and last position.
                ClienteApi.GuardarCandadoCaja(cajaId, Nothing, Nothing, Nothing, Convert.ToBoolean(fila.Cells("arqueo_otro_equipo").Value))
            Else
                ' Other columns save nothing, and returning here inside Try also skips the reload
                ' below.
                Return
            End If
        Catch ex As Exception
            ' After the message, execution continues to the queued reload, which puts the cell
            ' back to the server's value.
            MessageBox.Show("No se pudo cambiar el candado: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' The grid is reloaded after a success and after a failure. On failure this undoes the
        ' edited cell. On success it refreshes datos and the count, since the result of this save
        ' is not kept. The reload is queued so it runs after the grid finishes this event.
        BeginInvoke(New MethodInvoker(AddressOf Cargar))
    End Sub
End Class

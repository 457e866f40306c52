' Lists expenses over a date range, filtered by concept, project, status, branch and cash box, and
' lets users with permission add or cancel an expense and reprint its ticket. The constructor
' declares the grid columns, lays out the controls in Construir, fills the combos, then runs a
' first Buscar. Every later search reads the current filter values and rebinds the grid to a new
' table from ClienteApi. Rows whose hidden origen_tipo is "CAJA" are handled apart: reprint builds
' the cash-movement text and cancelling is refused here. After adding or cancelling, Buscar runs
' again so the grid shows the change.
Imports System.Data
Imports System.Windows.Forms

Public Class ConsultaGastosForm

    Public Sub New()
        Text = "Consulta de gastos"
        ' Size is capped at 1100x620 but kept 10 pixels inside the primary screen's working area;
        ' a 1024-wide area gives a width of 1014.
        Width = Math.Min(1100, Screen.PrimaryScreen.WorkingArea.Width - 10)
        Height = Math.Min(620, Screen.PrimaryScreen.WorkingArea.Height - 10)

        ' El selector de columnas.
        SelectorColumnasGrid.Declarar(grid, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("origen", "Salió de", 110),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 70),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("concepto", "Concepto", 180),
            SelectorColumnasGrid.ColumnaVisible("proyecto", "Proyecto", 130),
            SelectorColumnasGrid.ColumnaVisible("total", "Importe", 100),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("observaciones", "Observaciones", 240),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo hizo", 120),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 70)})

        ' Order matters: Construir creates and places the combos and the grid, CargarConceptos
        ' binds the combos, and only then can Buscar read their values.
        Construir()
        PanelModulo.MostrarResumen(grid, "estatus", "total")
        CargarConceptos()
        Buscar()
        ' The theme is applied last so it reaches every control added above.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Fila de filtros.
        Controls.Add(New Label() With {.Text = "Concepto", .Left = 20, .Top = 20, .Width = 60})
        cboConcepto.SetBounds(85, 17, 190, 24)
        cboConcepto.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboConcepto)
        Controls.Add(New Label() With {.Text = "Proyecto", .Left = 285, .Top = 20, .Width = 60})
        cboProyecto.SetBounds(350, 17, 180, 24)
        cboProyecto.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboProyecto)
        Controls.Add(New Label() With {.Text = "Estatus", .Left = 540, .Top = 20, .Width = 55})
        cboEstatus.SetBounds(595, 17, 120, 24)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange(New Object() {"(todos)", "LIQUIDADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        Controls.Add(cboEstatus)
        ' Default left edge and width of the cash box filter when there is no branch filter.
        Dim xCaja = 725, anchoCaja = 150
        ' When Llenar returns True, the earlier filters are narrowed and shifted left to make room
        ' for the branch combo.
        If FiltroSucursal.Llenar(cboSucursal) Then
            ' Con sucursales: filtro + caja filtrada, y el proyecto/caja se corren.
            cboConcepto.Width = 150
            ' The labels are found by their text, so changing the label text above makes First
            ' throw here.
            Controls.OfType(Of Label)().First(Function(l) l.Text = "Proyecto").Left = 245
            cboProyecto.SetBounds(310, 17, 140, 24)
            Controls.OfType(Of Label)().First(Function(l) l.Text = "Estatus").Left = 455
            cboEstatus.SetBounds(510, 17, 105, 24)
            Controls.Add(New Label() With {.Text = "Sucursal", .Left = 620, .Top = 20, .Width = 60})
            cboSucursal.SetBounds(682, 17, 130, 24)
            Controls.Add(cboSucursal)
            ' Changing branch reloads the cash boxes before searching, so Buscar reads a cash box
            ' list built for the new branch.
            AddHandler cboSucursal.SelectionChangeCommitted, Sub()
                                                                 CargarCajas()
                                                                 Buscar()
                                                             End Sub
            xCaja = 820 : anchoCaja = 130
        End If
        Controls.Add(New Label() With {.Text = "Caja", .Left = xCaja, .Top = 20, .Width = 40})
        ' Without branches the box sits at 765 and is 130 wide (150-40+20); with branches it sits
        ' at 860 and is 110 wide.
        cboCaja.SetBounds(xCaja + 40, 17, anchoCaja - 40 + 20, 24)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboCaja)

        ' Fila de consulta.
        Dim fConsulta As New GroupBox() With {.Text = "Consulta", .Left = 20, .Top = 46, .Width = 650, .Height = 58}
        fConsulta.Controls.Add(New Label() With {.Text = "Desde", .Left = 10, .Top = 25, .Width = 45})
        dtpDesde.SetBounds(55, 22, 150, 24)
        ' The range starts on the first day of the previous month: on 15 March, Desde is 1
        ' February.
        Dim mesAnterior = DateTime.Today.AddMonths(-1)
        dtpDesde.Value = New DateTime(mesAnterior.Year, mesAnterior.Month, 1)
        fConsulta.Controls.Add(dtpDesde)
        fConsulta.Controls.Add(New Label() With {.Text = "Hasta", .Left = 215, .Top = 25, .Width = 45})
        dtpHasta.SetBounds(260, 22, 150, 24)
        dtpHasta.Value = DateTime.Today
        fConsulta.Controls.Add(dtpHasta)
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 420, .Top = 20, .Width = 80, .Height = 30}
        AddHandler btnBuscar.Click, Sub() Buscar()
        fConsulta.Controls.Add(btnBuscar)
        Dim btnReimprimir As New Button() With {.Text = "Reimprimir ticket", .Left = 510, .Top = 20, .Width = 125, .Height = 30}
        AddHandler btnReimprimir.Click, AddressOf ReimprimirClick
        fConsulta.Controls.Add(btnReimprimir)
        Controls.Add(fConsulta)

        ' Fila de operación (el botón +, el motivo y cancelar) en su grupo propio:
        ' solo está quien tiene permiso. Si hay permiso y no entra a lo ancho, baja.
        Dim puedeCapturar = Sesion.TienePermiso("gtoAlta")
        Dim puedeCancelar = Sesion.TienePermiso("gtoCancelar")
        Dim yGrid As Integer
        If puedeCapturar OrElse puedeCancelar Then
            ' The width of 20 is a placeholder; it is recomputed below from o once the buttons are
            ' placed.
            Dim fOp As New GroupBox() With {.Text = "Operación", .Left = 680, .Top = 46, .Width = 20, .Height = 58}
            ' o is the running left edge for the next control in the group.
            Dim o = 10
            If puedeCapturar Then
                Dim btnNuevo As New Button() With {.Text = "+", .Left = o, .Top = 20, .Width = 40,
                    .Height = 30, .Font = New Font(Font.FontFamily, 12, FontStyle.Bold)}
                Call New ToolTip().SetToolTip(btnNuevo, "Capturar un gasto nuevo")
                AddHandler btnNuevo.Click, Sub() NuevoGasto()
                fOp.Controls.Add(btnNuevo)
                o += 50
            End If
            If puedeCancelar Then
                fOp.Controls.Add(New Label() With {.Text = "Motivo", .Left = o, .Top = 25, .Width = 50})
                txtMotivo.SetBounds(o + 52, 22, 130, 24)
                fOp.Controls.Add(txtMotivo)
                Dim btnCancelar As New Button() With {.Text = "Cancelar gasto", .Left = o + 190, .Top = 20, .Width = 120, .Height = 30}
                AddHandler btnCancelar.Click, AddressOf CancelarClick
                fOp.Controls.Add(btnCancelar)
                o += 320
            End If
            ' With both permissions o is 10+50+320 = 380, giving a width of 390; with cancel only
            ' it is 330, giving 340.
            fOp.Width = o + 10
            ' If the group's right edge passes the client width less 10, it drops below the
            ' consultation group at the left margin.
            If fOp.Left + fOp.Width > ClientSize.Width - 10 Then
                fOp.Left = 20
                fOp.Top = fConsulta.Bottom + 6
            End If
            Controls.Add(fOp)
        End If

        ' The grid starts below the lowest group box, so it also clears the operation group when
        ' that group has dropped; fConsulta is always added, so Max never runs on an empty set.
        yGrid = fConsulta.Bottom
        yGrid = Math.Max(yGrid, Controls.OfType(Of GroupBox)().Max(Function(g) g.Bottom)) + 6

        ' Filtros de columna (por origen y por quien lo hizo).
        FiltrosColumna.Agregar(Me, grid, 20, yGrid,
            {("origen", "Salió de"), ("usuario", "Lo hizo")})
        ' Reserves 32 pixels for the column filter row.
        yGrid += 32
        ' Sigue el tamaño de la ventana.
        grid.SetBounds(20, yGrid, ClientSize.Width - 40, ClientSize.Height - yGrid - 40)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub CargarConceptos()
        ' El concepto: uno o todos.
        Dim dtConceptos As New DataTable()
        dtConceptos.Columns.Add("id", GetType(Integer))
        dtConceptos.Columns.Add("nombre", GetType(String))
        Dim todos = dtConceptos.NewRow()
        todos("id") = DBNull.Value
        todos("nombre") = "(todos)"
        dtConceptos.Rows.Add(todos)
        For Each fila As DataRow In ClienteApi.ObtenerCatalogoGenerico("cat_conceptos_gasto", True).Rows
            dtConceptos.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
        Next
        cboConcepto.DisplayMember = "nombre"
        cboConcepto.ValueMember = "id"
        cboConcepto.DataSource = dtConceptos

        Dim dtProyectos As New DataTable()
        dtProyectos.Columns.Add("id", GetType(Integer))
        dtProyectos.Columns.Add("nombre", GetType(String))
        Dim opcionTodos = dtProyectos.NewRow()
        opcionTodos("id") = DBNull.Value
        opcionTodos("nombre") = "(todos)"
        dtProyectos.Rows.Add(opcionTodos)
        Try
            For Each fila As DataRow In ClienteApi.ObtenerProyectosParaFiltro().Rows
                dtProyectos.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
            Next
        Catch
        End Try
        cboProyecto.DisplayMember = "nombre"
        cboProyecto.ValueMember = "id"
        cboProyecto.DataSource = dtProyectos

        ' Cash boxes load after the branch combo was filled in Construir, since the list depends
        ' on the chosen branch.
        CargarCajas()
    End Sub

    ' Las cajas que el filtro de sucursal deja ver.
    Private Sub CargarCajas()
        FiltroSucursal.CargarCajas(cboCaja, cboSucursal)
    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is selected, the value is DBNull or not an Integer, or the id
    ''' is 0 or less, so any such entry means no cash box filter.
    ''' </summary>
    Private Function CajaElegida() As Integer?
        If cboCaja.SelectedValue Is Nothing OrElse IsDBNull(cboCaja.SelectedValue) _
            OrElse Not (TypeOf cboCaja.SelectedValue Is Integer) Then Return Nothing
        Dim caja = CInt(cboCaja.SelectedValue)
        Return If(caja > 0, CType(caja, Integer?), Nothing)
    End Function

    ''' <summary>
    ''' False when there is no row or the result has no origen_tipo column.
    ''' </summary>
    Private Function EsDeCaja(fila As DataGridViewRow) As Boolean
        Return fila IsNot Nothing AndAlso grid.Columns.Contains("origen_tipo") AndAlso
               Convert.ToString(fila.Cells("origen_tipo").Value) = "CAJA"
    End Function

    ''' <summary>
    ''' Opens the capture form modally with 0; the grid is refreshed after it closes, whatever the
    ''' user did.
    ''' </summary>
    Private Sub NuevoGasto()
        Using frm As New GastoForm(0)
            frm.ShowDialog(Me)
        End Using
        Buscar()
    End Sub

    Private Sub Buscar()
        Dim concepto As Integer? = If(cboConcepto.SelectedValue IsNot Nothing AndAlso
            Not IsDBNull(cboConcepto.SelectedValue), CInt(cboConcepto.SelectedValue), CType(Nothing, Integer?))
        Dim estatus = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        Dim proyecto As Integer? = If(cboProyecto.SelectedValue IsNot Nothing AndAlso
            Not IsDBNull(cboProyecto.SelectedValue), CInt(cboProyecto.SelectedValue), CType(Nothing, Integer?))
        ' Only the date parts of the pickers are sent; the time of day is dropped.
        Dim dt = ClienteApi.ObtenerHistorialGastos(concepto, estatus, dtpDesde.Value.Date,
            dtpHasta.Value.Date, proyecto, CajaElegida(), FiltroSucursal.IdDe(cboSucursal))
        grid.DataSource = dt
        ' These columns stay in the table but are hidden, because reprint and cancel read id and
        ' origen_tipo from the current row.
        For Each ocultar In {"id", "origen_tipo", "caja_sesion_id"}
            If grid.Columns.Contains(ocultar) Then grid.Columns(ocultar).Visible = False
        Next
        ' Headers and widths are set again on every search, since the grid takes its columns from
        ' each new table; ConfigurarColumna skips any name the table lacks.
        ConfigurarColumna("origen", "Salió de", 110)
        ConfigurarColumna("folio", "Folio", 70)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("concepto", "Concepto", 180)
        ConfigurarColumna("proyecto", "Proyecto", 130)
        ConfigurarColumna("total", "Importe", 100)
        ConfigurarColumna("estatus", "Estatus", 90)
        ConfigurarColumna("observaciones", "Observaciones", 240)
        ConfigurarColumna("usuario", "Lo hizo", 120)
        ConfigurarColumna("caja", "Caja", 70)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ' Reimprimir: por el gasto o por la caja según el origen del renglón.
    Private Sub ReimprimirClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona el gasto que quieres reimprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The expense id is read from the hidden id column as Int64.
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim deLaCaja = EsDeCaja(grid.CurrentRow)
        ' The ticket text is built inside the lambda handed to IntentarImprimir; an empty return
        ' means it printed, and any other text is shown as a warning.
        Dim resultado = TicketPos.IntentarImprimir(
            Function() If(deLaCaja, ClienteApi.ConstruirTextoMovimientoCaja(id),
                          ClienteApi.ConstruirTextoGasto(id)))
        MessageBox.Show(If(resultado = "", "Enviado a la impresora.", resultado.Trim()), Text,
            MessageBoxButtons.OK, If(resultado = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un gasto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A row with no status passes this check and goes on to the next ones.
        If grid.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese gasto ya esta cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Un gasto capturado en una caja se anula desde esa caja, con su turno
        ' abierto (retira el dinero), por el módulo de cajas: aquí no se aparta.
        If EsDeCaja(grid.CurrentRow) Then
            MessageBox.Show("Este gasto se hizo en la caja " & Convert.ToString(grid.CurrentRow.Cells("caja").Value) &
                ": se cancela desde esa caja, en Depósitos y retiros, con el turno abierto.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A reason made only of spaces is rejected, and focus goes back to the field.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        Try
            Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
            ' The cancel goes to the API first, then the expense ticket is reprinted; the message
            ' joins the API's money text with any print error, and the icon turns to a warning
            ' when printing returned text.
            Dim resultado = ClienteApi.CancelarGasto(id, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            Dim resultadoImpresion = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoGasto(id))
            MessageBox.Show("Gasto cancelado." & Environment.NewLine & Environment.NewLine & resultado.TextoDinero & resultadoImpresion, Text, MessageBoxButtons.OK, If(resultadoImpresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' The reason is cleared and the grid refreshed only on success; any exception is shown
            ' as an error and leaves the grid as it was.
            txtMotivo.Clear()
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

''' <summary>
''' Runs pre-inventory walks for a warehouse from one form, with every read and change going through
''' ClienteApi. The user can open a walk, list all walks, record and remove findings (code, quantity
''' and location), and view either the recorded lines or a diagnostic of found versus system
''' quantities. The master grid's current row is the shared state: PreinventarioSeleccionado reads
''' its id, returns 0 when there is none, and every action and detail load starts from it. Cargar
''' rebinds the master grid, and CargarDetalle then fills only the tab that is showing, so switching
''' tabs, toggling the filter or changing the row reloads the detail. The constructor builds the
''' controls and handlers before loading warehouses and walks, because those loads bind into the
''' controls and fire the handlers.
''' </summary>
Public Class PreinventarioForm
    Inherits System.Windows.Forms.Form

    ' Preinventario (recorrido previo al conteo formal).
    ' No ajusta existencias ni aparta mercancia: puede correr con la bodega operando.

    Private ReadOnly cboAlmacen As New ComboBox
    Private ReadOnly txtObservaciones As New TextBox
    ''' <summary>
    ''' Master list of walks; its current row decides which walk every button and both detail tabs
    ''' work on.
    ''' </summary>
    Private ReadOnly grid As New DataGridView

    ''' <summary>
    ''' Tab 0 holds the recorded lines and tab 1 the diagnostic; the code tests SelectedIndex
    ''' against 0, so the order in which Construir adds the pages matters.
    ''' </summary>
    Private ReadOnly tabs As New TabControl
    Private ReadOnly gridRenglones As New DataGridView
    Private ReadOnly gridDiagnostico As New DataGridView
    ''' <summary>
    ''' Starts checked, so the first diagnostic load passes True to the API; toggling it reloads
    ''' whichever tab is visible.
    ''' </summary>
    Private ReadOnly chkSoloDiferencias As New CheckBox() With {.Text = "Solo lo que difiere", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Cleared at each detail load and refilled only by the diagnostic tab, so it is blank after
    ''' the lines tab loads.
    ''' </summary>
    Private ReadOnly lblResumen As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}

    ''' <summary>
    ''' Capture fields: Enter moves from code to quantity to location, and Enter on location records
    ''' the finding.
    ''' </summary>
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtCantidad As New TextBox
    Private ReadOnly txtUbicacion As New TextBox

    Public Sub New()
        Me.Text = "Preinventario (recorrido previo al conteo)"
        Me.Width = 1500
        Me.Height = 880
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(1150, 700)
        ' The controls and their handlers must exist before the loads below bind data into them;
        ' the theme is applied after every control has been added.
        Construir()
        CargarAlmacenes()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' ----- alta del recorrido -----
        Dim gbNuevo As New GroupBox() With {.Text = "Nuevo recorrido", .Left = 14, .Top = 10, .Width = 1460, .Height = 92, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(gbNuevo)
        UiHelpers.AgregarCampo(gbNuevo, "Almacen", 14, 34, cboAlmacen, 300, 24, 110, Nothing)
        ' DropDownList limits the choice to warehouses in the bound table; the user cannot type a
        ' value.
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbNuevo, "Observaciones", 480, 34, txtObservaciones, 500, 24, 110, Nothing)
        gbNuevo.Controls.Add(New Label() With {.Text = "No ajusta existencias ni aparta mercancia: puede correr con la bodega operando.", .Left = 14, .Top = 64, .AutoSize = True, .ForeColor = SystemColors.GrayText})
        Dim btnIniciar As New Button() With {.Text = "Iniciar recorrido", .Left = 1300, .Top = 28, .Width = 140, .Height = 32, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnIniciar.Click, AddressOf Iniciar
        gbNuevo.Controls.Add(btnIniciar)

        ' ----- la lista de preinventarios (maestro) -----
        Dim gbLista As New GroupBox() With {.Text = "Preinventarios", .Left = 14, .Top = 110, .Width = 1460, .Height = 190, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(gbLista)
        grid.SetBounds(12, 24, 1436, 118)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Every change of current row, including the one a rebind in Cargar causes, reloads the
        ' detail for the new walk.
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        gbLista.Controls.Add(grid)

        ' ----- acciones sobre el recorrido seleccionado -----
        Dim btnCerrar As New Button() With {.Text = "Cerrar recorrido", .Left = 12, .Top = 150, .Width = 140, .Height = 30, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnCerrar.Click, AddressOf CerrarRecorrido
        gbLista.Controls.Add(btnCerrar)
        Dim btnGenerar As New Button() With {.Text = "Generar conteo formal...", .Left = 162, .Top = 150, .Width = 200, .Height = 30, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnGenerar.Click, AddressOf GenerarConteo
        gbLista.Controls.Add(btnGenerar)
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 372, .Top = 150, .Width = 120, .Height = 30, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnCancelar.Click, AddressOf CancelarRecorrido
        gbLista.Controls.Add(btnCancelar)

        ' ----- registrar un hallazgo -----
        Dim gbCaptura As New GroupBox() With {.Text = "Anotar un hallazgo", .Left = 14, .Top = 308, .Width = 1460, .Height = 86, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Me.Controls.Add(gbCaptura)
        UiHelpers.AgregarCampo(gbCaptura, "Codigo", 14, 34, txtCodigo, 220, 28, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbCaptura, "Cantidad", 330, 34, txtCantidad, 85, 28, 80, Nothing)
        UiHelpers.AgregarCampo(gbCaptura, "Ubicacion", 500, 34, txtUbicacion, 145, 28, 80, Nothing)
        ' The first two Enter handlers only move focus; nothing is sent until Enter is pressed on
        ' the location field or Anotar is clicked.
        AddHandler txtCodigo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then txtCantidad.Focus()
        AddHandler txtCantidad.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then txtUbicacion.Focus()
        AddHandler txtUbicacion.KeyDown, Sub(s, e)
                                             If e.KeyCode = Keys.Enter Then
                                                 ' Marks the Enter key as handled so the keystroke is
                                                 ' not passed on to the text box once Anotar runs.
                                                 e.SuppressKeyPress = True
                                                 Anotar(Nothing, EventArgs.Empty)
                                             End If
                                         End Sub
        Dim btnAnotar As New Button() With {.Text = "Anotar", .Left = 730, .Top = 30, .Width = 110, .Height = 30}
        AddHandler btnAnotar.Click, AddressOf Anotar
        gbCaptura.Controls.Add(btnAnotar)
        gbCaptura.Controls.Add(New Label() With {.Text = "Si el mismo articulo aparece en varios lugares," & vbCrLf & "anotalo una vez por lugar: se suman.", .Left = 860, .Top = 28, .Width = 420, .Height = 34, .AutoSize = False, .ForeColor = SystemColors.GrayText})
        Dim btnQuitar As New Button() With {.Text = "Quitar renglon", .Left = 1300, .Top = 30, .Width = 140, .Height = 30, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnQuitar.Click, AddressOf QuitarRenglon
        gbCaptura.Controls.Add(btnQuitar)

        ' ----- lo que se anoto / el diagnostico -----
        tabs.SetBounds(14, 402, 1460, 380)
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ' Only the visible tab is ever loaded, so a tab switch must reload it for the current
        ' walk.
        AddHandler tabs.SelectedIndexChanged, Sub() CargarDetalle(Nothing, EventArgs.Empty)
        Me.Controls.Add(tabs)
        tabs.TabPages.Add(NuevaPestana("Lo que se anoto", gridRenglones))
        tabs.TabPages.Add(NuevaPestana("Diagnostico", gridDiagnostico))
        chkSoloDiferencias.SetBounds(16, 790, 180, 22)
        chkSoloDiferencias.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler chkSoloDiferencias.CheckedChanged, Sub() CargarDetalle(Nothing, EventArgs.Empty)
        Me.Controls.Add(chkSoloDiferencias)
        lblResumen.SetBounds(210, 790, 1000, 24)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.Controls.Add(lblResumen)

        ' ----- imprimir la hoja del recorrido (para recorrer con papel) -----
        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 1354, .Top = 786, .Width = 120, .Height = 30, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnImprimir.Click, Sub()
                                          ' Prints whichever grid is on the visible tab, titled
                                          ' with the current folio and the summary label; an empty
                                          ' grid prints nothing.
                                          Dim g As DataGridView = If(tabs.SelectedIndex = 0, gridRenglones, gridDiagnostico)
                                          If g.Rows.Count <> 0 Then
                                              modImpresionGrid.ImprimirGrid(g, "Preinventario #" & PreinventarioSeleccionado(), lblResumen.Text, Nothing, Nothing)
                                          End If
                                      End Sub
        Me.Controls.Add(btnImprimir)
    End Sub

    ''' <summary>
    ''' Gives each detail grid the same read-only, full-row, no-new-row settings as the master grid
    ''' and docks it to fill its page.
    ''' </summary>
    Private Function NuevaPestana(ByVal titulo As String, ByVal g As DataGridView) As TabPage
        Dim pagina As New TabPage(titulo)
        g.Dock = DockStyle.Fill
        g.ReadOnly = True
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        pagina.Controls.Add(g)
        Return pagina
    End Function

    Private Sub CargarAlmacenes()
        ' Catalog rows are reshaped into an id, a label of name and code, and a nullable branch
        ' id; a warehouse named Norte with code N1 shows as "Norte (N1)".
        Dim crudo As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim t As New DataTable
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("etiqueta", GetType(String))
        t.Columns.Add("sucursal_id", GetType(Integer))
        For Each r As DataRow In crudo.Rows
            ' A null sucursal_id stays DBNull here, and Iniciar later turns it into 0.
            t.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString() & " (" & r("codigo").ToString() & ")",
                       If(IsDBNull(r("sucursal_id")), DBNull.Value, CObj(Convert.ToInt32(r("sucursal_id")))))
        Next
        ' The combo is bound to whatever the session filter returns, applied on the id column of
        ' the reshaped table.
        t = Sesion.FiltrarAlmacenesPermitidos(t, "id")
        ' DisplayMember and ValueMember are set before DataSource, so SelectedValue comes back as
        ' the integer id rather than as the row.
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = t
    End Sub

    Private Sub Cargar()
        ' The whole list is replaced; rebinding moves the current row and fires SelectionChanged,
        ' which loads that row's detail.
        grid.DataSource = ClienteApi.ObtenerPreinventarios(Nothing)
        ' These id columns stay in the data but are hidden from the user.
        If grid.Columns.Contains("almacen_id") Then grid.Columns("almacen_id").Visible = False
        If grid.Columns.Contains("sucursal_id") Then grid.Columns("sucursal_id").Visible = False
        Col(grid, "id", "Folio", 70)
        Col(grid, "almacen", "Almacen", 220)
        Col(grid, "fecha", "Fecha", 140)
        Col(grid, "estatus", "Estatus", 100)
        Col(grid, "renglones", "Anotaciones", 100)
        Col(grid, "articulos", "Articulos", 90)
        Col(grid, "inventario_generado_id", "Genero el conteo", 130)
        Col(grid, "observaciones", "Observaciones", 380)
        ' The detail grids are emptied after every rebind and refilled at once for the row that
        ' ends up current. They also refill on the next selection, tab change or checkbox change.
        gridRenglones.DataSource = Nothing
        gridDiagnostico.DataSource = Nothing
        CargarDetalle(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Renames and sizes a column only when it exists, so a result set that lacks a column is left
    ''' as it is instead of throwing.
    ''' </summary>
    Private Sub Col(ByVal g As DataGridView, ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Function PreinventarioSeleccionado() As Long
        ' 0 is the none-selected value that every caller checks for; the new-row check keeps a
        ' placeholder row from being read as a walk.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return 0
        Return Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
    End Function

    Private Sub Iniciar(ByVal sender As Object, ByVal e As EventArgs)
        ' A DataRowView here means the combo has no usable id value, which is treated the same as
        ' no selection.
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show(Me, "Selecciona un almacen.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim fila = TryCast(cboAlmacen.SelectedItem, DataRowView)
        ' A warehouse with no branch sends 0 as its branch.
        Dim sucursal As Integer = If(fila Is Nothing OrElse IsDBNull(fila("sucursal_id")), 0, Convert.ToInt32(fila("sucursal_id")))
        Try
            ' The API returns the folio of the new walk, shown in the message below; on an
            ' exception the observations text is kept, so the user can retry.
            Dim id As Long = ClienteApi.IniciarPreinventario(CInt(cboAlmacen.SelectedValue), sucursal, txtObservaciones.Text.Trim())
            txtObservaciones.Clear()
            Cargar()
            MessageBox.Show(Me, "Preinventario #" & id & " abierto. Ya puedes anotar hallazgos, aqui o desde el celular.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Anotar(ByVal sender As Object, ByVal e As EventArgs)
        Dim id As Long = PreinventarioSeleccionado()
        If id = 0 Then
            MessageBox.Show(Me, "Selecciona el preinventario donde vas a anotar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim cantidad As Decimal
        ' Zero is accepted and negatives are rejected; parsing follows the current culture, so the
        ' decimal separator depends on the machine's settings.
        If Not Decimal.TryParse(txtCantidad.Text, cantidad) OrElse cantidad < 0 Then
            MessageBox.Show(Me, "Captura una cantidad valida.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            ' The code is sent as typed; the API decides whether it is valid, and its error
            ' message is shown if it refuses.
            ClienteApi.CapturarRenglonPreinventario(id, txtCodigo.Text.Trim(), cantidad, txtUbicacion.Text.Trim(), Nothing)
            ' Location is not cleared, so several items found in the same place can be entered one
            ' after another.
            txtCodigo.Clear() : txtCantidad.Clear()
            CargarDetalle(Nothing, EventArgs.Empty)
            ' The list is reloaded because its Anotaciones and Articulos totals change with each
            ' finding.
            RecargarConservandoSeleccion()
            txtCodigo.Focus()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo anotar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub RecargarConservandoSeleccion()
        ' Recarga la lista conservando la seleccion (los totales cambiaron).
        Dim id As Long = PreinventarioSeleccionado()
        Cargar()
        For Each fila As DataGridViewRow In grid.Rows
            ' With walks 7, 8 and 9 listed and 8 selected, the loop stops on the row whose id is 8
            ' and makes its first cell current.
            If Convert.ToInt64(fila.Cells("id").Value) = id Then
                fila.Selected = True
                grid.CurrentCell = fila.Cells(0)
                Exit For
            End If
        Next
    End Sub

    Private Sub QuitarRenglon(ByVal sender As Object, ByVal e As EventArgs)
        ' The lines grid is not refreshed while the diagnostic tab shows, so its current row may
        ' belong to an earlier walk; removal is allowed only from tab 0, and switching to it
        ' reloads that tab through SelectedIndexChanged.
        If tabs.SelectedIndex <> 0 OrElse gridRenglones.CurrentRow Is Nothing Then
            MessageBox.Show(Me, "Selecciona la anotacion a quitar en la pestaña 'Lo que se anoto'.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            tabs.SelectedIndex = 0
            Return
        End If
        Try
            ' The line is removed by its own id; the detail and the list totals are then reloaded.
            ClienteApi.EliminarRenglonPreinventario(Convert.ToInt32(gridRenglones.CurrentRow.Cells("id").Value))
            CargarDetalle(Nothing, EventArgs.Empty)
            RecargarConservandoSeleccion()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo quitar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarDetalle(ByVal sender As Object, ByVal e As EventArgs)
        Dim id As Long = PreinventarioSeleccionado()
        ' With no walk selected, nothing is cleared, so the summary keeps its last text.
        If id = 0 Then Return
        lblResumen.Text = ""
        If tabs.SelectedIndex = 0 Then
            ' Only the visible tab is fetched; the other grid keeps its earlier data until its tab
            ' is shown.
            gridRenglones.DataSource = ClienteApi.ObtenerRenglonesPreinventario(id)
            Col(gridRenglones, "id", "ID", 60)
            Col(gridRenglones, "codigo", "Codigo", 120)
            Col(gridRenglones, "descripcion", "Descripcion", 400)
            Col(gridRenglones, "cantidad", "Cantidad", 110)
            Col(gridRenglones, "ubicacion", "Ubicacion", 140)
            Col(gridRenglones, "levanto", "Lo anoto", 220)
            Col(gridRenglones, "fecha", "Fecha", 150)
            If gridRenglones.Columns.Contains("cantidad") Then gridRenglones.Columns("cantidad").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Else
            ' Diagnostico: lo que se hallo vs lo que el sistema dice que hay.
            Dim diag = ClienteApi.ObtenerDiagnosticoPreinventario(id, chkSoloDiferencias.Checked)
            gridDiagnostico.DataSource = diag
            If gridDiagnostico.Columns.Contains("articulo_id") Then gridDiagnostico.Columns("articulo_id").Visible = False
            Col(gridDiagnostico, "codigo", "Codigo", 120)
            Col(gridDiagnostico, "descripcion", "Descripcion", 320)
            Col(gridDiagnostico, "familia", "Familia", 150)
            Col(gridDiagnostico, "unidad", "Unidad", 70)
            Col(gridDiagnostico, "levantado", "Se hallo", 100)
            Col(gridDiagnostico, "sistema", "Sistema", 100)
            Col(gridDiagnostico, "diferencia", "Diferencia", 100)
            Col(gridDiagnostico, "diferencia_importe", "Importe", 110)
            Col(gridDiagnostico, "lugares", "Lugares", 80)
            Col(gridDiagnostico, "ubicaciones", "Donde", 200)
            Col(gridDiagnostico, "situacion", "Situacion", 150)
            For Each n As String In {"levantado", "sistema", "diferencia", "diferencia_importe"}
                If gridDiagnostico.Columns.Contains(n) Then
                    gridDiagnostico.Columns(n).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                    gridDiagnostico.Columns(n).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
            Next
            Dim falta As Decimal = 0, sobra As Decimal = 0, fueraDelMapa As Integer = 0
            For Each fila As DataRow In diag.Rows
                ' A null amount counts as 0, and 0 falls on the surplus side, where it adds
                ' nothing.
                Dim imp As Decimal = If(IsDBNull(fila("diferencia_importe")), 0D, Convert.ToDecimal(fila("diferencia_importe")))
                ' Amounts of -120, 45 and 0 give falta -120 and sobra 45; the summary prints the
                ' shortfall as 120 through Math.Abs.
                If imp < 0 Then falta += imp Else sobra += imp
                ' Counts only rows whose situacion text matches this string exactly; any other
                ' wording is not counted.
                If fila("situacion").ToString() = "No esta en el sistema" Then fueraDelMapa += 1
            Next
            ' The article count is the number of rows returned, so with the checkbox set it covers
            ' only those rows; the last part appears only when at least one item is not registered
            ' in the warehouse.
            lblResumen.Text = diag.Rows.Count & " articulo(s)   |   Falta " & FormatoPos.Moneda(Math.Abs(falta)) & "   |   Sobra " & FormatoPos.Moneda(sobra) & If(fueraDelMapa > 0, "   |   " & fueraDelMapa & " no estan registrados en este almacen", "")
        End If
    End Sub

    Private Sub CerrarRecorrido(ByVal sender As Object, ByVal e As EventArgs)
        Dim id As Long = PreinventarioSeleccionado()
        ' Closing asks for no confirmation and shows no message when nothing is selected.
        If id = 0 Then Return
        Try
            ClienteApi.CerrarPreinventario(id)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CancelarRecorrido(ByVal sender As Object, ByVal e As EventArgs)
        Dim id As Long = PreinventarioSeleccionado()
        If id = 0 Then Return
        ' Button2 makes No the default, so pressing Enter does not cancel the walk.
        If MessageBox.Show(Me, "¿Cancelar el preinventario #" & id & "? Sus anotaciones se conservan pero ya no genera nada.", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Try
                ClienteApi.CancelarPreinventario(id)
                Cargar()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
    End Sub

    Private Sub GenerarConteo(ByVal sender As Object, ByVal e As EventArgs)
        Dim id As Long = PreinventarioSeleccionado()
        If id = 0 Then
            MessageBox.Show(Me, "Selecciona el preinventario.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' The dialog receives only the walk id, and Using disposes it before the list reloads.
        Using dlg As New GenerarConteoDesdePreinventarioForm(id)
            ' A dialog closed without OK returns here, so the list is reloaded only after an OK
            ' result.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        Cargar()
    End Sub

End Class

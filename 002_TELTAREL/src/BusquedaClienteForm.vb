' Full-window customer lookup that re-queries ClienteApi.BuscarClientes whenever the search text,
' the field option, the match option or the debt filter changes, and binds the result to a grid.
' Typed text is debounced by a 300 ms timer, while Enter searches at once. Buscar derives an
' available-credit column and hides credit columns for users who may not edit credit; for those
' who may, it adds a button column that opens CreditoRapidoClienteForm and re-runs the search
' after an OK. Picking a row fills the Selected* properties and closes with DialogResult.OK, which
' the caller reads.
Imports System.Windows.Forms

''' <summary>
''' Búsqueda de cliente a pantalla completa: teclado integrado (solo letras)
''' asociado al textbox y resultados que se actualizan mientras se escribe.
''' Se puede buscar por clave, descripción o RFC. Si paraCobro está activo,
''' permite filtrar solo a los clientes con deuda.
''' </summary>
Public Class BusquedaClienteForm
    Inherits Form

    Private ReadOnly txtBusqueda As New TextBox()
    ' codigo = clave; nombre = descripción; rfc.
    Private ReadOnly radClave As New RadioButton() With {.Text = "Clave"}
    Private ReadOnly radDescripcion As New RadioButton() With {.Text = "Descripción", .Checked = True}
    Private ReadOnly radRfc As New RadioButton() With {.Text = "RFC"}
    ' "Busqueda extendida" ON (por defecto) = tipo contiene; OFF = empieza con.
    Private ReadOnly chkBusquedaExtendida As New CheckBox() With {.Text = "Búsqueda extendida", .Checked = True}
    ' Filtra para cobrar SOLO a quien debe; por defecto ON.
    Private ReadOnly chkSoloConDeuda As New CheckBox() With {.Text = "Solo con deuda", .Checked = True}
    ''' <summary>
    ''' Fixed at construction; it both shows the debt checkbox and decides whether that checkbox
    ''' reaches the query.
    ''' </summary>
    Private ReadOnly paraCobro As Boolean
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)

    Public Property SelectedClienteId As Integer
    Public Property SelectedCodigo As String
    Public Property SelectedNombre As String

    ''' <summary>
    ''' Evaluated once per form instance through the field initializer, so permission changes during
    ''' the form's lifetime are not picked up.
    ''' </summary>
    Private ReadOnly puedeEditarCredito As Boolean = CalcularPuedeEditarCredito()

    Public Sub New(Optional paraCobro As Boolean = False)
        Me.paraCobro = paraCobro
        Text = "Búsqueda"
        Width = 1040
        Height = 760
        StartPosition = FormStartPosition.CenterParent
        ' Controls must exist before the theme is applied and before the first Buscar, which reads
        ' the radio buttons and checkboxes and fills the grid using the current, initially empty,
        ' text.
        Construir()
        TemaVisual.AplicarTema(Me)
        Buscar()
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Búsqueda", .Left = 20, .Top = 18, .Width = 75, .Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)})
        txtBusqueda.SetBounds(100, 15, 350, 28)
        txtBusqueda.Font = New Drawing.Font("Segoe UI", 11)
        Controls.Add(txtBusqueda)
        ' Enter is treated as input in the textbox so the form's AcceptButton does not take it.
        AddHandler txtBusqueda.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        ' SuppressKeyPress swallows the Enter keystroke, and the search runs immediately instead
        ' of waiting for the debounce timer.
        AddHandler txtBusqueda.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.Enter Then
                                                e.SuppressKeyPress = True
                                                Me.Buscar()
                                            End If
                                        End Sub

        Controls.Add(New Label() With {.Text = "Buscar por:", .Left = 100, .Top = 50, .Width = 80})
        radClave.SetBounds(180, 48, 80, 22)
        radDescripcion.SetBounds(265, 48, 100, 22)
        radRfc.SetBounds(370, 48, 70, 22)
        Controls.AddRange({radClave, radDescripcion, radRfc})
        For Each r In {radClave, radDescripcion, radRfc}
            ' Switching radio buttons raises CheckedChanged on both the old and the new button, so
            ' one click can run Buscar twice.
            AddHandler r.CheckedChanged, Sub() Buscar()
        Next
        chkBusquedaExtendida.SetBounds(460, 48, 160, 22)
        Controls.Add(chkBusquedaExtendida)
        AddHandler chkBusquedaExtendida.CheckedChanged, Sub() Buscar()
        ' Solo aplica al cobro; en búsqueda normal no se muestra.
        chkSoloConDeuda.SetBounds(640, 48, 160, 22)
        chkSoloConDeuda.Visible = paraCobro
        Controls.Add(chkSoloConDeuda)
        AddHandler chkSoloConDeuda.CheckedChanged, Sub() Buscar()

        Controls.Add(New Label() With {.Text = "Resultados:", .Left = 20, .Top = 82, .Width = 100})
        grid.SetBounds(20, 105, 985, 330)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)
        grid.RowTemplate.Height = 38
        grid.DefaultCellStyle.Font = New Drawing.Font("Segoe UI", 12)
        AddHandler grid.CellClick, Sub(s, e)
            If e.RowIndex >= 0 Then
                ' The credit button column gets its own action; a click on any other cell of a
                ' data row selects that customer and closes the form.
                If Me.grid.Columns(e.ColumnIndex).Name = "credito" Then
                    Dim f As DataGridViewRow = Me.grid.Rows(e.RowIndex)
                    ' The row is captured first and the dialog is posted with BeginInvoke, so the
                    ' modal credit dialog and the grid rebind that follows it run only after the
                    ' CellClick handler has returned.
                    Me.BeginInvoke(New Action(Sub() Me.EditarCredito(f)))
                Else
                    Me.Seleccionar(s, e)
                End If
            End If
        End Sub

        ' Debounce: each TextChanged restarts the 300 ms countdown, so Buscar runs once, 300 ms
        ' after the last keystroke, rather than once per character.
        Dim tmr As New Timer() With {.Interval = 300}
        AddHandler tmr.Tick, Sub()
                                 tmr.Stop()
                                 Me.Buscar()
                             End Sub
        AddHandler txtBusqueda.TextChanged, Sub()
                                                tmr.Stop()
                                                tmr.Start()
                                            End Sub

        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Seleccionar(s, e)

        teclado.TextoAsociado = txtBusqueda
        teclado.SetBounds(20, 450, teclado.Width, teclado.Height)
        AddHandler teclado.EnterPresionado, AddressOf Seleccionar
        Controls.Add(teclado)

        Dim btn As New Button() With {.Text = "Seleccionar", .Left = 850, .Top = 450, .Width = 150, .Height = 40}
        Controls.Add(btn)
        AddHandler btn.Click, AddressOf Seleccionar
        AcceptButton = btn
    End Sub

    Private Sub Buscar()
        ' Maps the checked radio button to the search field: Clave gives "codigo", RFC gives
        ' "rfc", and anything else, including Descripción, gives "nombre".
        Dim tipo = If(radClave.Checked, "codigo", If(radRfc.Checked, "rfc", "nombre"))
        ' The debt filter is sent only when the form was opened for collection, so the hidden
        ' checkbox, checked by default, has no effect in a normal search.
        Dim dt = ClienteApi.BuscarClientes(txtBusqueda.Text.Trim(), Nothing, False, tipo, chkBusquedaExtendida.Checked,
                                           Nothing, paraCobro AndAlso chkSoloConDeuda.Checked)
        ' Available credit is the limit minus net debt (saldo minus a_favor), floored at zero; for
        ' example, limit 5000, saldo 3200 and a_favor 200 give 2000, while saldo 6000 with nothing
        ' in favor gives -1000, shown as 0.
        If dt.Columns.Contains("limite_credito") AndAlso Not dt.Columns.Contains("disponible") Then
            dt.Columns.Add("disponible", GetType(Decimal))
            For Each row As DataRow In dt.Rows
                Dim aFav As Decimal = If(dt.Columns.Contains("a_favor") AndAlso Not IsDBNull(row("a_favor")), Convert.ToDecimal(row("a_favor")), 0D)
                row("disponible") = Math.Max(0D, Convert.ToDecimal(row("limite_credito")) -
                                                 (Convert.ToDecimal(row("saldo")) - aFav))
            Next
        End If

        grid.DataSource = dt
        ' Columns are hidden rather than removed, because Seleccionar and EditarCredito still read
        ' "id" from the row.
        For Each oc In {"id", "a_favor", "telefono"}
            If grid.Columns.Contains(oc) Then grid.Columns(oc).Visible = False
        Next
        If Not puedeEditarCredito Then
            For Each oc In {"limite_credito", "dias_credito", "bloqueado", "abono_minimo", "disponible"}
                If grid.Columns.Contains(oc) Then grid.Columns(oc).Visible = False
            Next
        End If

        ' In Fill mode these numbers are FillWeight proportions, not pixel widths; "nombre" at 420
        ' takes about four times the share of "saldo" at 110.
        ConfigurarColumna("codigo", "Clave", 110)
        ConfigurarColumna("nombre", "Nombre de cliente", 420)
        ConfigurarColumna("rfc", "RFC", 130)
        ConfigurarColumna("saldo", "Saldo", 110)
        ConfigurarColumna("limite_credito", "Autorizado", 110)
        ConfigurarColumna("dias_credito", "Dias", 60)
        ConfigurarColumna("disponible", "Disponible", 110)
        ConfigurarColumna("bloqueado", "Bloqueado", 110)
        ConfigurarColumna("abono_minimo", "Abono min.", 95)
        ConfigurarColumna("ultimo_pago", "Ultimo cobro", 100)

        For Each colNum In {"saldo", "limite_credito", "disponible", "abono_minimo"}
            If grid.Columns.Contains(colNum) Then
                grid.Columns(colNum).DefaultCellStyle.Format = "N2"
                grid.Columns(colNum).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        For Each fila As DataGridViewRow In grid.Rows
            ' Blocked customers are drawn in red across the whole row.
            If grid.Columns.Contains("bloqueado") AndAlso CBool(fila.Cells("bloqueado").Value) Then
                fila.DefaultCellStyle.ForeColor = Drawing.Color.Firebrick
            End If
        Next

        ' Rebinding DataSource regenerates only the bound columns, so the unbound button column
        ' survives between searches, and the Contains check stops it from being added again.
        If puedeEditarCredito AndAlso Not grid.Columns.Contains("credito") Then
            grid.Columns.Add(New DataGridViewButtonColumn() With {.Name = "credito", .HeaderText = "",
                                                                   .Text = "Credito", .UseColumnTextForButtonValue = True,
                                                                   .FillWeight = 105})
        End If

        ' Highlights the first match after every search.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Shared Function CalcularPuedeEditarCredito() As Boolean
        ' A catalog permission grants credit editing outright; otherwise it needs posVenta plus a
        ' CREDITO_CLIENTES entry that is True in the map the shift grants, and any exception while
        ' fetching that map counts as no permission.
        If Sesion.TienePermiso("posClientes") OrElse Sesion.TienePermiso("posCatalogoClientes") Then Return True
        Try
            Dim p = ClienteApi.ObtenerLoQueConcedeElTurno()
            Dim c As Boolean
            Return Sesion.TienePermiso("posVenta") AndAlso p IsNot Nothing AndAlso
                   p.TryGetValue("CREDITO_CLIENTES", c) AndAlso c
        Catch
            Return False
        End Try
    End Function

    Private Sub EditarCredito(fila As DataGridViewRow)
        Dim id = CInt(fila.Cells("id").Value)
        Dim nombre As String = Convert.ToString(fila.Cells("nombre").Value)
        ' Reads a numeric cell as Decimal, giving 0 when the column is absent or the value is
        ' DBNull.
        Dim dec = Function(col As String) As Decimal
                      Return If(Not fila.DataGridView.Columns.Contains(col) OrElse IsDBNull(fila.Cells(col).Value), 0D, Convert.ToDecimal(fila.Cells(col).Value))
                  End Function
        Using f As New CreditoRapidoClienteForm(id, nombre, dec("saldo"), dec("limite_credito"),
                                                Convert.ToInt32(dec("dias_credito")), dec("abono_minimo"),
                                                CBool(fila.Cells("bloqueado").Value))
            ' Only an OK result reloads the grid, so edited limits and balances show up.
            If f.ShowDialog(Me) = DialogResult.OK Then Buscar()
        End Using
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            Dim c = grid.Columns(nombre)
            c.HeaderText = encabezado
            c.FillWeight = ancho
        End If
    End Sub

    ''' <summary>
    ''' With no current row nothing happens and the form stays open; otherwise id, code and name are
    ''' copied out before the form closes with OK.
    ''' </summary>
    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow IsNot Nothing AndAlso Not grid.CurrentRow.IsNewRow Then
            SelectedClienteId = CInt(grid.CurrentRow.Cells("id").Value)
            SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
            SelectedNombre = grid.CurrentRow.Cells("nombre").Value.ToString()
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    ''' <summary>
    ''' Parameterless form that forwards to the event-handler form, passing the form itself as
    ''' sender and empty event arguments.
    ''' </summary>
    Private Sub Seleccionar()
        Seleccionar(Me, EventArgs.Empty)
    End Sub

End Class

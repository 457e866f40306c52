''' <summary>
''' Lists transfer documents in one grid, split into three groups ("PEDIDO", "SOLICITUD", "ENVIO")
''' chosen with tab buttons. Cargar fetches every row for the chosen day window from ClienteApi into
''' _todos. Pintar then filters that cache by group, by the closed-rows checkbox and by the search
''' text into a cloned table bound to the grid, and calls Botones to match the right-hand buttons to
''' the selected row. Send, receive, discard, new-request and direct-transfer actions open modal
''' forms and call Cargar again afterward, while the detail view and reprinting only read.
''' </summary>
Public Class TraspasosPanelForm

    ''' <summary>
    ''' Cache of the last server result for all three groups. Tab changes, the closed toggle and
    ''' search typing only re-filter it, so they never query the server. After a failed load it
    ''' becomes an empty table with no columns.
    ''' </summary>
    Private _todos As New DataTable()
    ''' <summary>
    ''' Group shown in the grid, compared against each row's "grupo" column.
    ''' </summary>
    Private _grupo As String = "PEDIDO"

    Sub New(Optional grupo As String = "PEDIDO")
        ' A blank or whitespace argument falls back to "PEDIDO", so Pintar always has a group to
        ' match.
        _grupo = If(String.IsNullOrWhiteSpace(grupo), "PEDIDO", grupo)
        Text = "Panel de traspasos"
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' The size is capped by the working area. For example, a 1366x728 area gives a 1366x728
        ' form instead of 1500x880.
        Width = Math.Min(1500, area.Width)
        Height = Math.Min(880, area.Height)
        MinimumSize = New Size(Math.Min(780, area.Width), Math.Min(520, area.Height))
        StartPosition = FormStartPosition.CenterScreen
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 170),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 130),
            SelectorColumnasGrid.ColumnaVisible("almacen", "Almacen / sentido", 140),
                SelectorColumnasGrid.ColumnaVisible("renglones", "Productos", 80),
                SelectorColumnasGrid.ColumnaVisible("pendientes", "Pendientes", 85),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 220),
            SelectorColumnasGrid.ColumnaVisible("observaciones", "Observaciones", 260),
            SelectorColumnasGrid.ColumnaOpcional("id", "Id", 80))
        ' Controls and handlers are built before the first load, so Cargar can read numDias and
        ' the first Pintar finds the search box and buttons already placed.
        Construir()
        PanelModulo.MostrarResumen(grid, "estado", "")
        Cargar()
        ' Cargar is passed to CambiosEnVivo.Vincular as the reload callback.
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        ' The theme is applied last so it reaches the controls added by Construir.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Running left edge for the tabs. After the loop it sits to the right of the third tab,
        ' and the days field and checkbox are placed relative to it.
        Dim x As Integer = 16
        For Each par In New Tuple(Of Button, String)() {
                Tuple.Create(btnPiden, "PEDIDO"),
                Tuple.Create(btnSolicitudes, "SOLICITUD"),
                Tuple.Create(btnEnvios, "ENVIO")}
            ' Each Click lambda captures its own pair, so each tab sets its own group code.
            Dim instancia = par
            Dim pestana As Button = instancia.Item1
            pestana.Left = x : pestana.Top = 12
            pestana.FlatStyle = FlatStyle.Flat
            pestana.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            ' A tab click only changes _grupo and repaints from the cached rows, without a server
            ' round trip.
            AddHandler pestana.Click, Sub()
                                          _grupo = instancia.Item2
                                          Pintar()
                                      End Sub
            Controls.Add(pestana)
            x += pestana.Width + 8
        Next

        Controls.Add(New Label With {.Text = "Dias", .Left = x + 12, .Top = 23, .Width = 40})
        numDias.Left = x + 52 : numDias.Top = 20
        ' The day count is a server parameter, so changing it reloads. The checkbox and the search
        ' only repaint.
        AddHandler numDias.ValueChanged, Sub() Cargar()
        Controls.Add(numDias)

        chkCerrados.Left = x + 130 : chkCerrados.Top = 21
        AddHandler chkCerrados.CheckedChanged, Sub() Pintar()
        Controls.Add(chkCerrados)
        txtBuscar = PanelModulo.AgregarBusqueda(Me, 16, 62, grid, AddressOf Pintar, 320, "Buscar")

        ' Leaves 166 px on the right for the button column and 60 px at the bottom.
        grid.SetBounds(16, 100, ClientSize.Width - 32 - 166, ClientSize.Height - 100 - 60)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.MultiSelect = False : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' RowIndex is -1 for a header double-click, which is ignored.
        AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Abrir()
        AddHandler grid.KeyDown, Sub(s, e)
                                     ' Marking Enter as handled keeps the grid's own Enter
                                     ' handling from running; the key opens the selected row
                                     ' instead.
                                     If e.KeyCode = Keys.Enter Then e.Handled = True : Abrir()
                                 End Sub
        AddHandler grid.SelectionChanged, Sub() Me.Botones()
        Controls.Add(grid)

        Dim yBoton As Integer = 100
        Dim botones As New List(Of Button)
        ' Buttons are stacked top-down in the right column starting at y=100. Buttons gated by
        ' permission are simply left out of the stack.
        If TraspasosCajaForm.PuedePedir() Then
            btnNueva.FlatStyle = FlatStyle.Flat
            btnNueva.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            botones.Add(btnNueva)
            AddHandler btnNueva.Click, Sub() NuevaSolicitud()
            ' KeyPreview lets the form see Ctrl+N even while the grid has focus.
            KeyPreview = True
            AddHandler KeyDown, Sub(s, e)
                                    If e.Control AndAlso e.KeyCode = Keys.N Then
                                        e.Handled = True : NuevaSolicitud()
                                    End If
                                End Sub
        End If
        If Sesion.TienePermiso("invTraspasoAlmacen") Then
            btnDirecta.FlatStyle = FlatStyle.Flat
            btnDirecta.Font = New Font("Segoe UI", 10, FontStyle.Bold)
            botones.Add(btnDirecta)
            AddHandler btnDirecta.Click, Sub() TransferenciaDirecta()
        End If
        botones.Add(btnAbrir)
        ' Discard is offered only to users who can request or send. Each row is still checked by
        ' PuedeDescartar.
        If PuedeDescartarPermiso() Then botones.Add(btnDescartar)
        botones.AddRange({btnReimprimir, btnDetalle})
        For Each b In botones
            Dim instancia = b
            instancia.Left = ClientSize.Width - 16 - instancia.Width : instancia.Top = yBoton
            instancia.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            Controls.Add(instancia)
            yBoton += instancia.Height + 8
        Next
        AddHandler btnAbrir.Click, Sub() Abrir()
        AddHandler btnReimprimir.Click, Sub() Reimprimir()
        AddHandler btnDetalle.Click, Sub() VerDetalle()
        AddHandler btnDescartar.Click, Sub() Descartar()
    End Sub

    ''' <summary>
    ''' Reloads only when DescartarPendiente returns True. A refused row or a False result leaves
    ''' the grid as it is.
    ''' </summary>
    Private Sub Descartar()
        Dim r = Elegido()
        If r IsNot Nothing AndAlso PuedeDescartar(r) AndAlso
           SurtirTraspasoForm.DescartarPendiente(Me, Convert.ToInt64(r("id")), CStr(r("folio")), "") Then Cargar()
    End Sub

    Private Shared Function PuedeDescartarPermiso() As Boolean
        Return TraspasosCajaForm.PuedePedir() OrElse TraspasosCajaForm.PuedeEnviar()
    End Function

    ''' <summary>
    ''' Only open PEDIDO or SOLICITUD rows with a positive "pendientes" qualify. For example, "2.5"
    ''' passes, while "0" or non-numeric text fails.
    ''' </summary>
    Private Shared Function PuedeDescartar(r As DataRow) As Boolean
        Dim g = CStr(r("grupo"))
        If g <> "PEDIDO" AndAlso g <> "SOLICITUD" Then Return False
        If EsCerrado(r) Then Return False
        Dim pend As Decimal
        Return Decimal.TryParse(Convert.ToString(r("pendientes")), pend) AndAlso pend > 0
    End Function

    Private Sub NuevaSolicitud()
        Using f As New SolicitudTraspasoForm(True, Nothing, "", "")
            TemaVisual.AplicarTema(f)
            f.ShowDialog(Me)
        End Using
        ' After the dialog closes, whatever its result, the view switches to the requests tab and
        ' reloads so the new request can be seen.
        _grupo = "SOLICITUD"
        Cargar()
    End Sub

    Private Sub TransferenciaDirecta()
        Using f As New TraspasoAlmacenForm(False)
            TemaVisual.AplicarTema(f)
            f.ShowDialog(Me)
        End Using
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            ' The numDias value is sent as a whole number of days.
            _todos = ClienteApi.ObtenerPanelTraspasos(Convert.ToInt32(numDias.Value))
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el panel de traspasos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' With no columns in this table, Cuenta and Pintar take their Columns.Count = 0 paths
            ' instead of reading missing columns.
            _todos = New DataTable()
        End Try
        Pintar()
    End Sub

    ''' <summary>
    ''' A row with a pending "accion" never counts as closed, whatever its estado says. Otherwise,
    ''' estados starting with "Cancelado" or "Cerrado", or equal to "Recibido" or "Enviado
    ''' completo", are closed.
    ''' </summary>
    Private Shared Function EsCerrado(r As DataRow) As Boolean
        If CStr(r("accion")) <> "" Then Return False
        Dim st As String = CStr(r("estado"))
        Return st.StartsWith("Cancelado") OrElse st = "Recibido" OrElse st = "Enviado completo" OrElse st.StartsWith("Cerrado")
    End Function

    ''' <summary>
    ''' Counts rows of one group, applying the same closed-row rule as Pintar. With soloAccion it
    ''' counts only rows that still have an "accion".
    ''' </summary>
    Private Function Cuenta(grupo As String, Optional soloAccion As Boolean = False) As Integer
        If _todos.Columns.Count = 0 Then Return 0
        Return _todos.Rows.Cast(Of DataRow)().Count(Function(r)
                                                        If CStr(r("grupo")) <> grupo Then Return False
                                                        If soloAccion AndAlso CStr(r("accion")) = "" Then Return False
                                                        Return chkCerrados.Checked OrElse Not EsCerrado(r)
                                                    End Function)
    End Function

    Private Sub Pintar()
        Dim porEnviar = Cuenta("PEDIDO", True)
        Dim porRecibir = Cuenta("ENVIO", True)
        ' If 3 "PEDIDO" rows have an action, the label reads "Me piden · 3 por enviar". With none,
        ' it shows the group total, such as "Me piden (5)".
        btnPiden.Text = "Me piden" + If(porEnviar > 0, " · " & porEnviar & " por enviar", " (" & Cuenta("PEDIDO") & ")")
        btnSolicitudes.Text = "Mis solicitudes (" & Cuenta("SOLICITUD") & ")"
        btnEnvios.Text = "Envios" + If(porRecibir > 0, " · " & porRecibir & " por recibir", " (" & Cuenta("ENVIO") & ")")
        For Each par In New Tuple(Of Button, String)() {Tuple.Create(btnPiden, "PEDIDO"),
                                                       Tuple.Create(btnSolicitudes, "SOLICITUD"),
                                                       Tuple.Create(btnEnvios, "ENVIO")}
            ' The active tab takes the primary colour and the others the surface colour.
            Dim activo = (par.Item2 = _grupo)
            par.Item1.BackColor = If(activo, TemaVisual.Primario, TemaVisual.Superficie)
            par.Item1.ForeColor = If(activo, Color.White, TemaVisual.TextoPrincipal)
        Next

        ' The search text is trimmed and lower-cased. It is treated as empty while txtBuscar is
        ' still Nothing.
        Dim filtro = If(txtBuscar?.Text Is Nothing, "", txtBuscar.Text.Trim().ToLowerInvariant())
        ' Clone copies only the schema, so ImportRow can add the selected rows without altering
        ' the cache.
        Dim filtrada = If(_todos.Columns.Count = 0, New DataTable(), _todos.Clone())
        For Each r As DataRow In _todos.Rows
            If CStr(r("grupo")) <> _grupo Then Continue For
            If Not chkCerrados.Checked AndAlso EsCerrado(r) Then Continue For
            If filtro <> "" Then
                ' The search is a substring test over five fields joined by spaces. A term that
                ' contains a space can therefore match across two adjacent fields.
                Dim txt = (CStr(r("folio")) & " " & CStr(r("sucursal")) & " " & CStr(r("almacen")) & " " & CStr(r("estado")) & " " & CStr(r("observaciones"))).ToLowerInvariant()
                If Not txt.Contains(filtro) Then Continue For
            End If
            filtrada.ImportRow(r)
        Next
        grid.DataSource = filtrada
        ' Hides internal columns that the server sends with each row.
        For Each c In New String() {"grupo", "estatus", "con_envio", "en_camino", "accion", "destino_almacen_id", "destino_sucursal_id", "destino_almacen"}
            If grid.Columns.Contains(c) Then grid.Columns(c).Visible = False
        Next
        For Each c In New String() {"id", "renglones", "pendientes"}
            ' An empty format shows these numeric columns as plain values.
            If grid.Columns.Contains(c) Then grid.Columns(c).DefaultCellStyle.Format = ""
        Next
        ' Noun used by the row counter for the current group.
        ConteoGrid.FijarSustantivo(grid, If(_grupo = "ENVIO", "envios", If(_grupo = "PEDIDO", "pedidos", "solicitudes")))
        For Each fila As DataGridViewRow In grid.Rows
            ' Rows that still need an action get the highlight background.
            If CStr(fila.Cells("accion").Value) <> "" Then fila.DefaultCellStyle.BackColor = TemaVisual.FondoFaltante
        Next
        ' Rebinding can change the current row, so the buttons are re-evaluated.
        Botones()
    End Sub

    ''' <summary>
    ''' Returns the DataRow behind the current grid row, or Nothing when there is no current row or
    ''' it is not bound to a DataRowView.
    ''' </summary>
    Private Function Elegido() As DataRow
        If grid.CurrentRow Is Nothing Then Return Nothing
        Dim vista = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        Return If(vista Is Nothing, Nothing, vista.Row)
    End Function

    Private Sub Botones()
        Dim r = Elegido()
        Dim accion As String = If(r Is Nothing, "", CStr(r("accion")))
        ' The button label follows the row's action. With no action it reads "Abrir" and stays
        ' disabled.
        btnAbrir.Text = If(accion = "ENVIAR", "Enviar", If(accion = "RECIBIR", "Recibir", "Abrir"))
        btnAbrir.Enabled = (accion <> "")
        btnReimprimir.Enabled = (r IsNot Nothing)
        btnDescartar.Enabled = (r IsNot Nothing AndAlso PuedeDescartar(r))
        ' The detail view does not handle "ENVIO" rows, matching the guard in VerDetalle.
        btnDetalle.Enabled = (r IsNot Nothing AndAlso CStr(r("grupo")) <> "ENVIO")
    End Sub

    ''' <summary>
    ''' ENVIAR opens the fulfilment form and RECIBIR opens the receipt form, both given the id and a
    ''' reference such as "folio (sucursal)". Any other row goes to the detail view.
    ''' </summary>
    Private Sub Abrir()
        Dim r = Elegido()
        If r Is Nothing Then Exit Sub
        Dim accion As String = CStr(r("accion"))
        Dim referencia As String = CStr(r("folio")) & If(CStr(r("sucursal")) <> "", " (" & CStr(r("sucursal")) & ")", "")
        Dim f As Form
        If accion = "ENVIAR" Then
            f = New SurtirTraspasoForm(True, Convert.ToInt64(r("id")), referencia)
        ElseIf accion = "RECIBIR" Then
            f = New RecepcionTraspasoForm(True, Convert.ToInt64(r("id")), referencia)
        Else
            VerDetalle()
            Exit Sub
        End If
        Using f
            TemaVisual.AplicarTema(f)
            f.ShowDialog(Me)
        End Using
        ' Reloads after the dialog closes, whatever it returned, so changed states and counts show
        ' up.
        Cargar()
    End Sub

    Private Sub Reimprimir()
        Dim r = Elegido()
        If r Is Nothing Then Exit Sub
        Dim idDocumento As Long = Convert.ToInt64(r("id"))
        ' IntentarAccion returns an empty string on success. Otherwise the returned text is
        ' appended to the failure message.
        Dim error_ = TicketPos.IntentarAccion(Sub() TicketTraspasosPos.ImprimirDocumentoTraspaso(idDocumento))
        MessageBox.Show(If(error_ = "", "Se mando a imprimir " & CStr(r("folio")) & ".", "No se imprimio " & CStr(r("folio")) & "." & error_),
                        Text, MessageBoxButtons.OK,
                        If(error_ = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

    Private Sub VerDetalle()
        Dim r = Elegido()
        If r Is Nothing OrElse CStr(r("grupo")) = "ENVIO" Then Exit Sub
        Dim detalle As DataTable
        Try
            ' Fetches the chain of step documents for this request, one row per step.
            detalle = ClienteApi.ObtenerCadenaSolicitud(Convert.ToInt64(r("id")))
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el detalle: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try

        Dim estado As String = CStr(r("estado"))
        ' The banner colour follows the same state groups as EsCerrado: red for cancelled, green
        ' for completed or closed, amber for everything else.
        Dim colorEstado As Color = If(estado.StartsWith("Cancelado"), Color.FromArgb(185, 28, 28),
                               If(estado = "Recibido" OrElse estado = "Enviado completo" OrElse estado.StartsWith("Cerrado"),
                                  Color.FromArgb(21, 128, 61), Color.FromArgb(180, 83, 9)))
        Using f As New Form With {.Text = "Detalle de " & CStr(r("folio"))}
            f.Width = Math.Min(1200, Me.Width)
            f.Height = Math.Min(600, Me.Height)
            f.StartPosition = FormStartPosition.CenterParent

            Dim g As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True,
                .AllowUserToAddRows = False, .RowHeadersVisible = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells,
                .DataSource = detalle}
            Dim banner As New Label With {.Dock = DockStyle.Top, .Height = 64, .Text = estado,
                                            .TextAlign = ContentAlignment.MiddleCenter,
                                            .Font = New Font("Segoe UI", 22, FontStyle.Bold)}
            Dim info As New Label
            info.Dock = DockStyle.Top : info.Height = 34 : info.TextAlign = ContentAlignment.MiddleCenter
            info.Text = CStr(r("folio")) & "   ·   " & FormatoPos.FechaHora(Convert.ToDateTime(r("fecha"))) &
                If(CStr(r("sucursal")) <> "", "   ·   " & CStr(r("sucursal")), "") &
                If(CStr(r("almacen")) <> "", "   ·   " & CStr(r("almacen")), "")
            ' Docked controls added later are laid out first, so the banner sits at the top, info
            ' below it, and the grid fills the rest.
            f.Controls.Add(g) : f.Controls.Add(info) : f.Controls.Add(banner)
            TemaVisual.AplicarTema(f)
            ' These colours are set after the theme so the theme does not overwrite them.
            banner.BackColor = colorEstado : banner.ForeColor = Color.White

            For Each c In New String() {"id", "orden_proceso", "documento_referencia_id", "sucursal_solicitud", "alcance"}
                If g.Columns.Contains(c) Then g.Columns(c).Visible = False
            Next
            For Each fila As DataGridViewRow In g.Rows
                ' Replaces each step code in the "tipo" column with a readable name. Unknown codes
                ' stay as they are.
                fila.Cells("tipo").Value = NombrePasoTraspaso(CStr(fila.Cells("tipo").Value))
            Next
            For Each par In New (String, String)() {("tipo", "Paso"), ("folio", "Folio"), ("fecha", "Fecha"),
                                                    ("estatus", "Estado del documento"), ("almacen", "Almacen"),
                                                    ("sucursal_almacen", "Sucursal"), ("motivo_incidencia", "Incidencia"),
                                                    ("usuario", "Usuario"), ("observaciones", "Observaciones")}
                If g.Columns.Contains(par.Item1) Then g.Columns(par.Item1).HeaderText = par.Item2
            Next
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Maps the step codes listed here to display names. Any other code is returned unchanged.
    ''' </summary>
    Private Shared Function NombrePasoTraspaso(codigo As String) As String
        Select Case codigo
            Case "RN0101" : Return "Pedido"
            Case "RS0102" : Return "Envio"
            Case "RE0102" : Return "Envio cancelado"
            Case "RE0103" : Return "Recepcion"
            Case "RS0103" : Return "Recepcion cancelada"
            Case "RE0104" : Return "Regreso"
            Case "RS0104" : Return "Regreso cancelado"
            Case "RS0105" : Return "Devolucion"
            Case "RE0105" : Return "Devolucion cancelada"
        End Select
        Return codigo
    End Function
End Class

' Lists the cash-register shortages for a date range and lets the user charge each one to an
' employee as a payroll deduction, or record that it will not be deducted. Cargar fetches the rows
' from ClienteApi into a DataTable. The grid is bound to that table through a BindingSource, and
' Filtrar narrows it locally by state and by search text. Each change of row goes through
' AlElegir, which decides which buttons show and writes the detail line. Asignar and Quitar call
' the server and then always reload through Cargar, so the grid reflects server state rather than
' local edits.
Partial Public Class FaltantesCajaForm
    Inherits Form

    Private ReadOnly vista As New BindingSource()
    Private ReadOnly tabla As New DataTable()

    ''' <summary>
    ''' The combo items are added in this same order, so a combo index is also an index into this
    ''' array; Filtrar relies on that to find the state key. The first entry's empty key means no
    ''' state filter, and TextoEstado uses the array to turn server keys into display text.
    ''' </summary>
    Private Shared ReadOnly Estados As (Clave As String, Texto As String)() = {
        ("", "Todos"), ("SIN_ASIGNAR", "Sin asignar"), ("ASIGNADO", "Asignado"),
        ("DESCONTANDO", "Descontando"), ("LIQUIDADO", "Liquidado"), ("SIN_DESCUENTO", "Sin descuento")}

    Public Sub New()
        Text = "Faltantes de caja"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1500, 880)
        MinimumSize = New Size(1100, 640)

        Dim panel As New GroupBox() With {.Text = "Buscar", .Left = 12, .Top = 8, .Width = 1020, .Height = 100,
                                          .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(panel)
        ' The default window runs from sixty days ago to today.
        dtpDesde.Value = Date.Today.AddDays(-60)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(panel, "Desde", 12, 26, dtpDesde, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(panel, "Hasta", 250, 26, dtpHasta, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        For Each estado As (Clave As String, Texto As String) In Estados
            cboEstado.Items.Add(estado.Texto)
        Next
        ' Index 1 is SIN_ASIGNAR only because of the order of Estados, so reordering that array
        ' changes the default.
        cboEstado.SelectedIndex = 1 ' sin asignar primero: es lo que pide una decision
        UiHelpers.AgregarCampo(panel, "Estado", 490, 26, cboEstado, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' A date change asks the server again, while a state change below only refilters the rows
        ' already loaded.
        AddHandler dtpDesde.ValueChanged, Sub() Cargar()
        AddHandler dtpHasta.ValueChanged, Sub() Cargar()
        AddHandler cboEstado.SelectedIndexChanged, Sub() Filtrar()
        ' Filtrar reads txtBuscar through ?., so it still works if it runs before this assignment.
        txtBuscar = PanelModulo.AgregarBusqueda(panel, 12, 62, grid,
            New Action(AddressOf Filtrar), 520, "Buscar")

        Dim panelElegido As New GroupBox() With {.Text = "El faltante elegido", .Left = 1044, .Top = 8,
                                                 .Width = 430, .Height = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        btnAsignar.Location = New Point(14, 28) : btnQuitar.Location = New Point(176, 28)
        panelElegido.Controls.AddRange({btnAsignar, btnQuitar})
        panelElegido.Controls.Add(New Label() With {.Text = "Ya descontado en nomina, no se mueve.", .Left = 14, .Top = 70, .AutoSize = True})
        Controls.Add(panelElegido)
        AddHandler btnAsignar.Click, AddressOf Asignar
        AddHandler btnQuitar.Click, AddressOf Quitar

        ' Rejilla con margen abajo: el aro de foco cuelga fuera del control.
        grid.SetBounds(12, 150, 1462, 600)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
        lblDetalle.SetBounds(12, 780, 1462, 44)
        lblDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblDetalle)

        ' Cargar adds rows by position, so this column order (eight strings, cierre, three
        ' decimals, periodos, corte, prestamo_id) must match the argument order there.
        For Each c In {"caja", "sucursal", "cajero", "estado", "empleado", "concepto", "motivo", "clave_estado"}
            tabla.Columns.Add(c, GetType(String))
        Next
        tabla.Columns.Add("cierre", GetType(DateTime))
        For Each d In {"faltante", "descontado", "saldo"}
            tabla.Columns.Add(d, GetType(Decimal))
        Next
        tabla.Columns.Add("periodos", GetType(Integer))
        tabla.Columns.Add("corte", GetType(Long))
        tabla.Columns.Add("prestamo_id", GetType(Integer))
        vista.DataSource = tabla
        grid.DataSource = vista
        ' The estado column holds display text; clave_estado keeps the raw server key, which
        ' Filtrar and AlElegir compare against.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("cierre", "Cierre", 130),
            SelectorColumnasGrid.ColumnaVisible("corte", "Corte", 70),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 190),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 150),
            SelectorColumnasGrid.ColumnaVisible("cajero", "Cajero", 170),
            SelectorColumnasGrid.ColumnaVisible("faltante", "Faltante", 110),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 110),
            SelectorColumnasGrid.ColumnaVisible("empleado", "Se le descuenta a", 200),
            SelectorColumnasGrid.ColumnaVisible("concepto", "Concepto", 160),
            SelectorColumnasGrid.ColumnaVisible("periodos", "Periodos", 70),
            SelectorColumnasGrid.ColumnaVisible("descontado", "Descontado", 110),
            SelectorColumnasGrid.ColumnaVisible("saldo", "Saldo", 110),
            SelectorColumnasGrid.ColumnaVisible("motivo", "Motivo", 240),
            New SelectorColumnasGrid.ColumnaRejilla("clave_estado", "Clave de estado", 110, True),
            New SelectorColumnasGrid.ColumnaRejilla("prestamo_id", "Prestamo", 70, True))
        PanelModulo.MostrarResumen(grid, "estado", "faltante")
        ConteoGrid.FijarSustantivo(grid, "cortes con faltante")
        ConteoGrid.FijarTope(grid, 500)
        ConteoGrid.Mostrar(grid, False)
        AddHandler grid.SelectionChanged, Sub() AlElegir()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        ' Initial load. Later reloads come from the date pickers and after each action.
        Cargar()
    End Sub

    ''' <summary>
    ''' A linear search over Estados; a key that is not listed is returned unchanged, so an
    ''' unexpected server state such as "OTRO" still shows as "OTRO" instead of blank.
    ''' </summary>
    Private Shared Function TextoEstado(clave As String) As String
        For Each estado As (Clave As String, Texto As String) In Estados
            If estado.Clave = clave Then Return estado.Texto
        Next
        Return clave
    End Function

    Private Sub Cargar()
        Try
            ' Only the date part of each picker is sent.
            Dim lista = ClienteApi.ObtenerFaltantesCaja(dtpDesde.Value.Date, dtpHasta.Value.Date, False)
            ' Rows are cleared only after the fetch succeeds, so on an error the previous rows
            ' stay visible under the warning.
            tabla.Rows.Clear()
            For Each f In lista
                ' Los datos del descuento solo si se hizo de verdad.
                Dim conDescuento = f.PrestamoId.HasValue AndAlso
                                   f.Estado <> "SIN_DESCUENTO"
                tabla.Rows.Add(f.Caja, f.Sucursal, f.Cajero, TextoEstado(f.Estado),
                    If(conDescuento, f.Empleado, ""),
                    If(conDescuento, f.Concepto, ""), f.Motivo, f.Estado,
                    If(f.FechaCierre.HasValue, CObj(f.FechaCierre.Value), DBNull.Value),
                    f.Faltante,
                    If(conDescuento, CObj(f.Descontado), DBNull.Value),
                    If(conDescuento, CObj(f.Saldo), DBNull.Value),
                    If(conDescuento, CObj(f.Periodos), DBNull.Value),
                    f.CajaSesionId,
                    If(f.PrestamoId.HasValue, CObj(f.PrestamoId.Value), DBNull.Value))
            Next
            ' Reapplies the current state and text filter to the fresh rows and resets the
            ' buttons.
            Filtrar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron consultar los faltantes: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Filtrar()
        Dim partes As New List(Of String)
        ' Math.Max maps SelectedIndex -1 (nothing chosen) to index 0, which means all states.
        Dim clave = Estados(Math.Max(0, cboEstado.SelectedIndex)).Clave
        If clave <> "" Then partes.Add($"clave_estado = '{clave}'")
        ' The text is escaped for a DataView filter: quotes are doubled, and [, % and * are
        ' wrapped in brackets so LIKE takes them literally. "[" is replaced first, because doing
        ' it later would escape the brackets just added around % and *. For example, 50% becomes
        ' 50[%].
        Dim texto = If(txtBuscar?.Text, "").Trim().
            Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If texto <> "" Then
            ' A contains-match over five columns. Rows without a real deduction have blank
            ' empleado and concepto, so they match only on caja, cajero or sucursal.
            partes.Add($"(caja LIKE '%{texto}%' OR cajero LIKE '%{texto}%' OR sucursal LIKE '%{texto}%' OR " &
                       $"empleado LIKE '%{texto}%' OR concepto LIKE '%{texto}%')")
        End If
        ' With no parts the join is empty, which clears the filter.
        vista.Filter = String.Join(" AND ", partes)
        PanelModulo.RefrescarResumen(grid)
        ' El filtrado (cambio de estado o de texto) no mueve la seleccion ni
        ' dispara SelectionChanged: simula que se cambio de renglon, para que
        ' la botonera se reacomode a la vista nueva.
        AlElegir()
    End Sub

    Private Function Elegido() As DataRowView
        ' CurrentRow is Nothing when the grid is empty or the filter hides every row, and then
        ' this returns Nothing.
        Return TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
    End Function

    Private Sub AlElegir()
        Dim f = Elegido()
        Dim estado = If(f Is Nothing, "", f!clave_estado.ToString())
        ' Only SIN_ASIGNAR, ASIGNADO and SIN_DESCUENTO count as open; a row already deducting or
        ' settled keeps both buttons hidden.
        Dim abierto = f IsNot Nothing AndAlso estado <> "DESCONTANDO" AndAlso estado <> "LIQUIDADO"
        ' Lo que ya se descuenta o ya se liquido no se vuelve a mover.
        btnAsignar.Visible = abierto
        btnAsignar.Text = If(estado = "ASIGNADO", "Cargar a otro...", "Descontar a...")
        ' Only an assigned shortage can be switched to no deduction.
        btnQuitar.Visible = abierto AndAlso estado = "ASIGNADO"
        ' In a single-line If both statements after Then belong to it, so the label is cleared and
        ' the method returns only when no row is chosen.
        If f Is Nothing Then lblDetalle.Text = "" : Return
        ' faltante is always filled by Cargar, so this conversion does not meet DBNull.
        Dim faltante = FormatoPos.MonedaConSigno(CDec(f!faltante))
        Select Case estado
            Case "SIN_ASIGNAR"
                lblDetalle.Text = $"Corte #{f!corte} de {f!cajero}: faltaron {faltante} y " &
                                  "no se le cargan a nadie todavia."
            Case "SIN_DESCUENTO"
                lblDetalle.Text = $"Corte #{f!corte}: faltaron {faltante}, y se decidio " &
                                  "no descontarlo. " & f!motivo.ToString()
            ' This branch covers ASIGNADO, DESCONTANDO, LIQUIDADO and any unlisted key, and reads
            ' the deduction columns that Cargar fills only when conDescuento holds.
            Case Else
                lblDetalle.Text = $"Corte #{f!corte}: {faltante} a {f!empleado} con «{f!concepto}» " &
                                  $"en {f!periodos} periodo(s); descontado " &
                                  $"{FormatoPos.MonedaConSigno(CDec(f!descontado))}, " &
                                  $"falta {FormatoPos.MonedaConSigno(CDec(f!saldo))}."
        End Select
    End Sub

    Private Sub Asignar(sender As Object, e As EventArgs)
        Dim f = Elegido()
        If f Is Nothing Then Return
        ' The dialog gets the cash session id, the amount and the cashier name, and is disposed
        ' when the Using block ends.
        Using dlg As New AsignarFaltanteDialogo(CLng(f!corte), CDec(f!faltante), f!cajero.ToString())
            ' Any result other than OK, including closing with Escape, leaves without reloading;
            ' the Return inside Using still disposes the dialog.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using
        Cargar()
    End Sub

    Private Sub Quitar(sender As Object, e As EventArgs)
        Dim f = Elegido()
        If f Is Nothing Then Return
        Dim motivo = modNominaUi.PedirTexto(Me, "No descontarlo",
            $"Por que no se le descuenta a nadie el faltante de {FormatoPos.MonedaConSigno(CDec(f!faltante))} " &
            $"del corte #{f!corte}?")
        ' An empty reply aborts before any server call.
        If motivo = "" Then Return
        Try
            ClienteApi.QuitarFaltanteCaja(CLng(f!corte), motivo)
        Catch ex As Exception
            ' A failed call is reported, and the reload below still runs, so the grid shows
            ' whatever the server kept.
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Cargar()
    End Sub

    ''' <summary>
    ''' Pide a que empleado se descuenta el faltante y en cuantos periodos. Al
    ''' abrirse propone lo que configuro la politica, pero la decision es de
    ''' quien vea la pantalla: cambia de empleado o de pagos y se acabo.
    ''' </summary>
    Private Class AsignarFaltanteDialogo
        Inherits Form

        ''' <summary>
        ''' Sent as CajaSesionId when the assignment is accepted.
        ''' </summary>
        Private ReadOnly corte As Long
        Private ReadOnly faltante As Decimal
        Private ReadOnly txtBusca As New TextBox()
        Private ReadOnly lst As New ListBox() With {.IntegralHeight = False}
        Private ReadOnly cboConcepto As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ''' <summary>
        ''' The policy's period count is clamped to this same 1 to 52 range before it is shown.
        ''' </summary>
        Private ReadOnly nudPeriodos As New NumericUpDown() With {.Minimum = 1, .Maximum = 52}
        Private ReadOnly txtMotivo As New TextBox()
        Private ReadOnly btnOk As New Button() With {.Height = 38}
        ''' <summary>
        ''' The employee picked from the list. It stays Nothing until a list click, is reset on
        ''' every search change, and controls whether btnOk is enabled.
        ''' </summary>
        Private empleado As EmpleadoCajaDTO

        Public Sub New(corte As Long, faltante As Decimal, cajero As String)
            Me.corte = corte
            Me.faltante = faltante
            Text = "Descontar el faltante del corte #" & corte
            StartPosition = FormStartPosition.CenterParent
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            ClientSize = New Size(640, 520)

            Controls.Add(New Label() With {
                .Text = $"Faltaron {FormatoPos.MonedaConSigno(faltante)} en el corte de {cajero}.",
                .Left = 12, .Top = 12, .Width = 610, .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
            UiHelpers.AgregarCampo(Me, "Empleado", 12, 44, txtBusca, 400, 24, UiHelpers.AnchoLabelEstandar, Nothing)
            lst.SetBounds(12, 76, 616, 220)
            Controls.Add(lst)
            UiHelpers.AgregarCampo(Me, "Concepto", 12, 310, cboConcepto, 300, 24, UiHelpers.AnchoLabelEstandar, Nothing)
            UiHelpers.AgregarCampo(Me, "Periodos", 12, 344, nudPeriodos, 80, 24, UiHelpers.AnchoLabelEstandar, Nothing)
            UiHelpers.AgregarCampo(Me, "Motivo", 12, 378, txtMotivo, 480, 24, UiHelpers.AnchoLabelEstandar, Nothing)
            btnOk.SetBounds(12, 430, 616, 38)
            Controls.Add(btnOk)
            Controls.Add(New Label() With {.Text = "Esc para salir sin cambiar nada.",
                                           .Left = 12, .Top = 480, .AutoSize = True, .ForeColor = Color.DimGray})
            ' KeyPreview lets Escape reach the form while a child control has focus; closing this
            ' way leaves DialogResult unset, so the caller does not reload.
            KeyPreview = True
            AddHandler KeyDown, Sub(s, e) If e.KeyCode = Keys.Escape Then Close()

            Try
                ' If this fails, the warning is shown and the dialog stays usable with no preset
                ' concept and one period.
                Dim politica = ClienteApi.ObtenerPoliticaCaja()
                Dim conceptos = ClienteApi.ObtenerConceptosDescuento()
                cboConcepto.DataSource = conceptos
                cboConcepto.DisplayMember = "Nombre"
                cboConcepto.ValueMember = "Id"
                ' A default concept is preselected only when the policy names one.
                If politica.FaltanteConceptoId.HasValue Then _
                    cboConcepto.SelectedValue = politica.FaltanteConceptoId.Value
                ' With a threshold of 500, a shortage of 300 proposes 1 period; a shortage of 800
                ' with PrestamoPeriodos 60 proposes 52 after clamping, and a configured 0 becomes
                ' 1.
                nudPeriodos.Value = If(faltante <= politica.FaltanteUmbralPrestamo, 1,
                    Math.Max(1, Math.Min(52, politica.PrestamoPeriodos)))
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo leer la politica de caja: " & ex.Message, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try

            ' Clearing the pick on each keystroke keeps an employee who is no longer in the list
            ' from being submitted.
            AddHandler txtBusca.TextChanged, Sub()
                                                 empleado = Nothing
                                                 Buscar()
                                             End Sub
            ' Error text items are plain strings, so TryCast returns Nothing and a click on them
            ' is ignored.
            AddHandler lst.Click, Sub()
                                      Dim item = TryCast(lst.SelectedItem, EmpleadoItem)
                                      If item Is Nothing Then Return
                                      empleado = item.Empleado
                                      PintarBoton()
                                  End Sub
            AddHandler nudPeriodos.ValueChanged, Sub() PintarBoton()
            AddHandler btnOk.Click, AddressOf Aceptar
            ' The first search sends empty text, and the list is filled before the dialog shows.
            Buscar()
            TemaVisual.AplicarTema(Me)
        End Sub

        Private Sub Buscar()
            lst.BeginUpdate()
            lst.Items.Clear()
            Try
                ' Each change of the search text calls the server again with the trimmed text.
                For Each e In ClienteApi.ObtenerEmpleadosFaltantes(txtBusca.Text.Trim())
                    lst.Items.Add(New EmpleadoItem(e))
                Next
            Catch ex As Exception
                ' The error is shown as a list item instead of a message box, and it cannot be
                ' picked as an employee.
                lst.Items.Add("No se pudo consultar: " & ex.Message)
            End Try
            lst.EndUpdate()
            ' The list is rebuilt, so the button is repainted to match the current pick.
            PintarBoton()
        End Sub

        Private Sub PintarBoton()
            btnOk.Enabled = empleado IsNot Nothing
            ' The caption repeats amount, employee and periods so the click itself confirms the
            ' deduction.
            btnOk.Text = If(empleado Is Nothing, "Elige al empleado de la lista",
                $"Descontar {FormatoPos.MonedaConSigno(faltante)} a {empleado.Nombre} " &
                $"en {nudPeriodos.Value} periodo(s)")
        End Sub

        Private Sub Aceptar(sender As Object, e As EventArgs)
            ' btnOk is already disabled without a pick; this check also covers a call made some
            ' other way.
            If empleado Is Nothing Then Return
            Try
                ClienteApi.AsignarFaltanteCaja(New AsignarFaltanteRequestDTO With {
                    .CajaSesionId = corte,
                    .EmpleadoId = empleado.Id,
                    .ConceptoId = If(cboConcepto.SelectedValue Is Nothing, CType(Nothing, Integer?),
                                     Convert.ToInt32(cboConcepto.SelectedValue)),
                    .Periodos = Convert.ToInt32(nudPeriodos.Value),
                    .Motivo = txtMotivo.Text.Trim()})
                ' OK is set only after the server accepts; on an exception the dialog stays open
                ' for another try.
                DialogResult = DialogResult.OK
                Close()
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

        ''' <summary>
        ''' Wraps the DTO so the ListBox shows ToString while the click handler can get the employee
        ''' back.
        ''' </summary>
        Private Class EmpleadoItem
            Public ReadOnly Empleado As EmpleadoCajaDTO
            Public Sub New(e As EmpleadoCajaDTO)
                Empleado = e
            End Sub

            Public Overrides Function ToString() As String
                ' Gives the number, two spaces, the name, then the branch in parentheses; an empty
                ' number or branch drops its part and spacing.
                Return (If(Empleado.Numero = "", "", Empleado.Numero & "  ")) & Empleado.Nombre &
                       (If(Empleado.Sucursal = "", "", "  (" & Empleado.Sucursal & ")"))
            End Function
        End Class
    End Class

End Class

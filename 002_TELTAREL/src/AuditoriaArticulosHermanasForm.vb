''' <summary>
''' Auditoria de los articulos (productos) de esta empresa contra los de una
''' empresa hermana que se elige en la misma pantalla, mas 'IGUALAR' un
''' articulo de aqui hacia alla (solo datos comerciales; costos y existencias
''' no viajan). Todo se hace en el servidor que tiene a las dos (la matriz);
''' esto solo las nombra y las muestra.
''' </summary>
Public Class AuditoriaArticulosHermanasForm

    ''' <summary>
    ''' Each pair is the server's state code and the label shown for it. Their order sets the order
    ''' of the filter buttons. Pintar looks up every row's Estado here with First, so a code missing
    ''' from this list throws there and Auditar shows it as a warning.
    ''' </summary>
    Private Shared ReadOnly Estados As (String, String)() = {
        ("DIFIERE", "Difieren"),
        ("CLAVE_DISTINTA", "Otra clave"),
        ("PARECIDO", "Parecidos"),
        ("MISMA_CLAVE_OTRO", "Misma clave, otro producto"),
        ("SOLO_AQUI", "Solo aqui"),
        ("SOLO_ALLA", "Solo alla")}

    ''' <summary>
    ''' An empty string means no sister company has been chosen yet, and Auditar does nothing.
    ''' _filtro uses an empty string to mean all states.
    ''' </summary>
    Private _esquema As String = ""
    Private _resultado As AuditoriaProductosResultadoDTO
    Private _filtro As String = ""

    Public Sub New()
        Text = "Articulos entre empresas hermanas"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1000, 600)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        CambiosEnVivo.SoloF5(Me, AddressOf Auditar)
        TemaVisual.AplicarTema(Me)
        ' The sister companies are loaded on Shown rather than in the constructor, so the form is
        ' already visible and can own any error MessageBox.
        AddHandler Shown, Sub()
                              CargarHermanas()
                          End Sub
    End Sub

    Private Sub Construir()
        Dim grpHermana As New GroupBox() With {.Text = "Comparar los articulos de esta empresa con los de",
                                               .Left = 16, .Top = 12, .Width = 1450, .Height = 160,
                                               .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpHermana)
        pnlHermanas.SetBounds(16, 24, 1418, 52)
        pnlHermanas.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpHermana.Controls.Add(pnlHermanas)
        grpHermana.Controls.Add(New Label() With {.AutoSize = False, .Left = 16, .Top = 80, .Width = 1418, .Height = 20,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Text = "Se emparejan por CLAVE, que es como el surtido entre empresas traduce los articulos. Igualar copia de aqui hacia la otra empresa; costos y existencias no viajan."})
        pnlEstados.SetBounds(16, 104, 1000, 48)
        pnlEstados.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpHermana.Controls.Add(pnlEstados)

        btnIgualarSel.SetBounds(1030, 104, 200, 44)
        btnIgualarSel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnIgualarTodo.SetBounds(1238, 104, 196, 44)
        btnIgualarTodo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        grpHermana.Controls.Add(btnIgualarSel)
        grpHermana.Controls.Add(btnIgualarTodo)
        ' True sends only the selected grid rows; False asks for everything the audit marked
        ' Seguro.
        AddHandler btnIgualarSel.Click, Sub() Igualar(True)
        AddHandler btnIgualarTodo.Click, Sub() Igualar(False)

        lblResumen.SetBounds(16, 180, 1450, 24)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)
        grid.SetBounds(16, 210, 1450, 612)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The grid is only for viewing and picking rows. Full-row multi-selection is what Igualar
        ' reads back through SelectedRows.
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)
        ' With no result yet, this leaves both buttons disabled and names the target as "la otra
        ' empresa".
        PintarBotones()
    End Sub

    Private Sub CargarHermanas()
        pnlHermanas.Controls.Clear()
        Try
            Dim hermanas = ClienteApi.ObtenerOpcionesHermanas()
            If hermanas.Count = 0 Then
                lblResumen.ForeColor = Color.Firebrick
                lblResumen.Text = "Este servidor solo tiene esta empresa: la auditoria entre empresas se hace en el servidor que tiene a las dos (la matriz)."
                Return
            End If
            ' esquema is declared inside the loop, so each button's lambda captures its own value
            ' instead of the last one.
            For Each h In hermanas
                Dim esquema = h.Esquema
                Dim b As New Button() With {.Text = h.Nombre, .Width = 320, .Height = 44, .Tag = esquema}
                AddHandler b.Click, Sub()
                                        _esquema = esquema
                                        ' Switching to another sister company resets the state
                                        ' filter to all rows.
                                        _filtro = ""
                                        Auditar()
                                    End Sub
                pnlHermanas.Controls.Add(b)
            Next
            ' With exactly one sister company there is nothing to choose, so it is audited right
            ' away.
            If hermanas.Count = 1 Then
                _esquema = hermanas(0).Esquema
                Auditar()
            End If
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Auditar()
        If _esquema = "" Then Return
        Try
            Cursor = Cursors.WaitCursor
            ' _resultado is replaced only when the call succeeds. If it fails, the previous result
            ' stays on screen.
            _resultado = ClienteApi.AuditarArticulosHermana(_esquema)
            Pintar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Pintar()
        ' The chosen company is shown in bold by matching each button's Tag against _esquema.
        For Each b As Button In pnlHermanas.Controls
            b.Font = New Font(b.Font, If(CStr(b.Tag) = _esquema, FontStyle.Bold, FontStyle.Regular))
        Next

        Dim r = _resultado
        ' The buttons are copied out before Clear, because after Clear the panel no longer lists
        ' them for the deferred disposal below.
        Dim viejos = pnlEstados.Controls.Cast(Of Control)().ToArray()
        pnlEstados.Controls.Clear()
        ' The old buttons and their fonts are released after the current click has finished.
        BeginInvoke(Sub()
                        For Each v In viejos
                            Dim fuente = v.Font
                            v.Dispose()
                            fuente.Dispose()
                        Next
                    End Sub)
        ' The Tag is "", the same value as "no filter". Its count is every row, whatever the
        ' current filter is.
        Dim bTodos As Button = New Button() With {.Text = "Todos (" & r.Filas.Count.ToString("N0") & ")", .Width = 130, .Height = 44, .Tag = ""}
        pnlEstados.Controls.Add(bTodos)
        For Each e In Estados
            ' States with no rows get no button. For example, 3 DIFIERE rows and 0 PARECIDO rows
            ' give only "Difieren (3)". If a re-audit leaves the current filter with no rows, no
            ' state button is bold and the grid stays empty until another button is clicked.
            Dim n = r.Filas.Where(Function(f) f.Estado = e.Item1).Count()
            If n = 0 Then Continue For
            pnlEstados.Controls.Add(New Button() With {
                .Text = e.Item2 & " (" & n.ToString("N0") & ")", .AutoSize = True, .Height = 44, .Tag = e.Item1})
        Next
        For Each b As Button In pnlEstados.Controls
            Dim est = CStr(b.Tag)
            b.Font = New Font(b.Font, If(est = _filtro, FontStyle.Bold, FontStyle.Regular))
            AddHandler b.Click, Sub()
                                    _filtro = est
                                    Pintar()
                                End Sub
        Next

        ' The table is rebuilt on every paint. Columns added without a type default to String,
        ' while the counts, stock and dates get real types so they sort by value.
        Dim dt As New DataTable()
        For Each c In {"Estado", "Clave", "Descripcion", "Unidad", "Impuestos", "Clave alla", "Descripcion alla", "Unidad alla", "Impuestos alla", "Diferencias", "Igualar hace"}
            dt.Columns.Add(c)
        Next
        For Each c In {"Mov. aqui", "Mov. alla"}
            dt.Columns.Add(c, GetType(Integer))
        Next
        For Each c In {"Exist. aqui", "Exist. alla"}
            dt.Columns.Add(c, GetType(Decimal))
        Next
        For Each c In {"Ultimo mov. aqui", "Ultimo mov. alla"}
            dt.Columns.Add(c, GetType(DateTime))
        Next
        ' These two hidden columns carry each row's product id and its SePuedeIgualar flag, which
        ' Igualar reads back from the selected rows.
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("puede", GetType(Boolean))
        For Each f In r.Filas.Where(Function(x) _filtro = "" OrElse x.Estado = _filtro)
            ' Missing last-movement dates become DBNull, because the DateTime column cannot take a
            ' Nothing nullable.
            dt.Rows.Add(Estados.First(Function(e) e.Item1 = f.Estado).Item2, f.Clave, f.Descripcion, f.Unidad, f.Impuestos, f.ClaveAlla, f.DescripcionAlla, f.UnidadAlla, f.ImpuestosAlla, f.Diferencias, f.Accion,
                    f.MovimientosAqui, f.MovimientosAlla, f.ExistenciaAqui, f.ExistenciaAlla, If(f.UltimoMovimientoAqui.HasValue, CType(f.UltimoMovimientoAqui.Value, Object), DBNull.Value), If(f.UltimoMovimientoAlla.HasValue, CType(f.UltimoMovimientoAlla.Value, Object), DBNull.Value), f.ArticuloId, f.SePuedeIgualar)
        Next
        grid.DataSource = dt
        grid.Columns("id").Visible = False
        grid.Columns("puede").Visible = False

        ' This counts Seguro rows over the whole result, not just the filtered ones.
        Dim porIgualar = r.Filas.Where(Function(f) f.Seguro).Count()
        ' Green only when the audit found nothing to review.
        lblResumen.ForeColor = If(r.Filas.Count = 0, Color.SeaGreen, Color.Firebrick)
        lblResumen.Text = r.EmpresaPropia & ": " & r.TotalAqui.ToString("N0") & " articulos activos · " &
            r.EmpresaHermana & ": " & r.TotalAlla.ToString("N0") & " · iguales: " & r.Iguales.ToString("N0") & " · " &
            If(r.Filas.Count = 0,
               "todo coincide.",
               r.Filas.Count.ToString("N0") & " con algo que revisar (" & porIgualar.ToString("N0") & " seguros de igualar; altas y parecidos, seleccionandolos).")
        PintarBotones()
    End Sub

    Private Sub PintarBotones()
        ' Before the first audit there is no sister company name, so generic wording is used.
        Dim hermana = If(_resultado?.EmpresaHermana, "la otra empresa")
        btnIgualarSel.Text = "Igualar seleccionados en " & hermana
        Dim igualables = If(_resultado Is Nothing, 0, _resultado.Filas.Where(Function(f) f.Seguro).Count())
        btnIgualarTodo.Text = "Igualar lo seguro en " & hermana & If(igualables > 0, " (" & igualables.ToString("N0") & ")", "")
        ' Selected mode needs at least one row that can be copied from here. The "safe" mode needs
        ' at least one Seguro row.
        btnIgualarSel.Enabled = _resultado IsNot Nothing AndAlso _resultado.Filas.Any(Function(f) f.SePuedeIgualar)
        btnIgualarTodo.Enabled = igualables > 0
    End Sub

    Private Sub Igualar(ByVal soloSeleccionados As Boolean)
        If _resultado Is Nothing Then Return
        Dim ids As New List(Of Integer)()
        If soloSeleccionados Then
            ' Rows whose hidden "puede" value is False are skipped silently. A selection made only
            ' of such rows ends at the message below.
            For Each row As DataGridViewRow In grid.SelectedRows
                If CBool(row.Cells("puede").Value) Then ids.Add(CInt(row.Cells("id").Value))
            Next
            If ids.Count = 0 Then
                MessageBox.Show(Me, "Selecciona renglones que se puedan igualar desde aqui (no 'Solo alla').", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If
        ' In "all safe" mode, ids stays empty and the Seguro count is used only for the
        ' confirmation text.
        Dim total = If(soloSeleccionados, ids.Count, _resultado.Filas.Where(Function(f) f.Seguro).Count())
        Dim detalle = If(soloSeleccionados,
                         "(los que no existen alla se dan de alta; los parecidos toman la clave de aqui)",
                         "(solo lo seguro: misma clave, o la misma descripcion con otra clave; no se da de alta nada)")
        ' The default button is No, so pressing Enter does not copy anything.
        If MessageBox.Show(Me, "Se van a igualar " & total.ToString("N0") & " articulos en " & _resultado.EmpresaHermana & ", copiando los datos de " & _resultado.EmpresaPropia & " " & detalle & ". Costos y existencias no se tocan. ¿Continuar?", Text,
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Cursor = Cursors.WaitCursor
            Dim res = ClienteApi.IgualarArticulosHermana(New IgualarProductosRequestDTO() With {.Esquema = _esquema, .ArticuloIds = ids})
            ' The audit is repeated before the report is shown, so the grid already reflects the
            ' changes. Auditar catches its own errors, so a failed refresh still lets the report
            ' appear.
            Auditar()
            ' At most 25 messages are listed. For example, 30 messages give 25 lines plus "... y 5
            ' mas.".
            Dim detalles = String.Join(Environment.NewLine, res.Mensajes.Take(25)) & If(res.Mensajes.Count > 25, Environment.NewLine & "... y " & (res.Mensajes.Count - 25) & " mas.", "")
            ' The warning icon is used whenever the server reports any omitted product.
            MessageBox.Show(Me, "Dados de alta: " & res.DadosDeAlta.ToString("N0") & " · igualados: " & res.Igualados.ToString("N0") & " · omitidos: " & res.Omitidos.ToString("N0") & If(detalles = "", "", Environment.NewLine & Environment.NewLine & detalles), Text,
                MessageBoxButtons.OK, If(res.Omitidos > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        Catch ex As Exception
            MessageBox.Show(Me, "No se igualo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
End Class

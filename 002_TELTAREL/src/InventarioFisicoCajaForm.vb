' Builds a touch-friendly physical inventory count screen for one warehouse: the user picks a
' warehouse, adds articles through a search dialog and a unit picker, and types counted quantities
' with an on-screen keypad. Rows live in the `partidas` binding list, which feeds both the grid
' and the footer counter. The `cargando` flag is shared state: it mutes the combo and text-change
' handlers while code fills those controls. `Aplicar` sends only the counted rows to the API,
' prints a ticket for each generated document, and then empties the list.
Imports System.ComponentModel

Public Class InventarioFisicoCajaForm

    ''' <summary>
    ''' Holds the rows in the order they were added; the grid is bound to this list and reads from
    ''' it, so every add, remove or reset here is reflected on screen.
    ''' </summary>
    Private ReadOnly partidas As New BindingList(Of Partida)()
    ''' <summary>
    ''' True while code, not the user, is changing the combo or `txtContado`; handlers return early
    ''' so no partida is cleared or overwritten.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Me.Text = "Inventario fisico"
        Dim area = Screen.PrimaryScreen.WorkingArea
        Me.Width = Math.Min(1040, area.Width)
        Me.Height = Math.Min(720, area.Height)
        Me.MinimumSize = New Size(Math.Min(760, area.Width), Math.Min(560, area.Height))
        Me.StartPosition = FormStartPosition.CenterParent

        ' `Construir` runs before `CargarAlmacenes` so the combo handler already exists when the
        ' data source is set; `cargando` keeps that handler from firing. `Estilo` runs after the
        ' theme, so its fonts are the last ones applied.
        Construir()
        CargarAlmacenes()
        TemaVisual.AplicarTema(Me)
        Estilo()
    End Sub

    Private Sub Construir()
        ' Positions below come from the client size at construction time; the anchors then keep
        ' the right column and footer in place when the form is resized.
        cboAlmacen.SetBounds(16, 16, 330, 44)
        AddHandler cboAlmacen.SelectedIndexChanged, Sub()
                                                        ' Changing warehouse discards all rows, because each
                                                        ' row's system stock and allowed units were fetched
                                                        ' for the previous warehouse.
                                                        If cargando Then Return
                                                        partidas.Clear()
                                                        ActualizarPie()
                                                    End Sub
        btnAgregar.SetBounds(360, 14, 220, 48)
        btnAgregar.BackColor = Color.FromArgb(21, 101, 192)
        btnAgregar.ForeColor = Color.White
        btnAgregar.FlatStyle = FlatStyle.Flat
        AddHandler btnAgregar.Click, AddressOf Agregar

        ' The grid leaves 300 px on the right for the selection label, count box and keypad, and
        ' 240 px at the bottom for the footer.
        grid.SetBounds(16, 72, Me.ClientSize.Width - 300, Me.ClientSize.Height - 240)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.AutoGenerateColumns = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.RowHeadersVisible = False
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = 44
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Clave", .DataPropertyName = "Codigo", .FillWeight = 45})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Articulo", .DataPropertyName = "Descripcion", .FillWeight = 120})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Unidad", .DataPropertyName = "Unidad", .FillWeight = 40})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Contado", .DataPropertyName = "Contado", .FillWeight = 50, .DefaultCellStyle = New DataGridViewCellStyle() With {.Format = "N2", .Alignment = DataGridViewContentAlignment.MiddleRight}})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Dif.", .DataPropertyName = "Diferencia", .FillWeight = 40, .DefaultCellStyle = New DataGridViewCellStyle() With {.Alignment = DataGridViewContentAlignment.MiddleRight}})
        grid.DataSource = partidas
        AddHandler grid.SelectionChanged, Sub() MostrarSeleccion()

        lblSel.SetBounds(Me.ClientSize.Width - 270, 72, 250, 44)
        lblSel.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        txtContado.SetBounds(Me.ClientSize.Width - 270, 120, 250, 44)
        txtContado.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        teclado.SetBounds(Me.ClientSize.Width - 270, 172, 250, 292)
        teclado.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The keypad writes into `txtContado`, and both its `Escrito` event and the box's own
        ' `TextChanged` go to `AlEscribir`, so typed and tapped input follow the same path.
        teclado.TextoAsociado = txtContado
        AddHandler teclado.Escrito, AddressOf AlEscribir
        AddHandler txtContado.TextChanged, Sub() AlEscribir()

        lblConteo.SetBounds(16, Me.ClientSize.Height - 152, Me.ClientSize.Width - 300, 28)
        lblConteo.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Me.Controls.Add(New Label() With {.Text = "Motivo", .Left = 16, .Top = Me.ClientSize.Height - 112, .Width = 70, .Height = 44, .TextAlign = ContentAlignment.MiddleLeft, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        txtConcepto.SetBounds(90, Me.ClientSize.Height - 112, Me.ClientSize.Width - 374, 44)
        txtConcepto.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        TecladoFlotante.Vincular(txtConcepto, "Motivo del inventario")
        btnQuitar.SetBounds(Me.ClientSize.Width - 270, Me.ClientSize.Height - 112, 120, 48)
        btnQuitar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        AddHandler btnQuitar.Click, AddressOf Quitar
        btnAplicar.SetBounds(16, Me.ClientSize.Height - 56, Me.ClientSize.Width - 32, 56)
        btnAplicar.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        btnAplicar.BackColor = Color.FromArgb(46, 125, 50)
        btnAplicar.ForeColor = Color.White
        btnAplicar.FlatStyle = FlatStyle.Flat
        AddHandler btnAplicar.Click, AddressOf Aplicar

        Me.Controls.AddRange(New Control() {cboAlmacen, btnAgregar, grid, lblSel, txtContado,
            teclado, lblConteo, txtConcepto, btnQuitar, btnAplicar})
    End Sub

    Private Sub Estilo()
        Dim grande As New Font("Segoe UI", 12)
        cboAlmacen.Font = grande : grid.Font = grande : lblSel.Font = grande
        txtConcepto.Font = grande : lblConteo.Font = grande
        btnAgregar.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        btnQuitar.Font = btnAgregar.Font
        btnAplicar.Font = New Font("Segoe UI", 14, FontStyle.Bold)
        txtContado.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        txtContado.Height = 44 : txtConcepto.Height = 44
        ' Sets the initial footer text and leaves Apply disabled while no rows exist.
        ActualizarPie()
    End Sub

#Region "Datos"

    Private Sub CargarAlmacenes()
        cargando = True
        Try
            Dim t = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
            Dim tabla As New DataTable()
            tabla.Columns.Add("id", GetType(Integer))
            tabla.Columns.Add("etiqueta", GetType(String))
            For Each r As DataRow In t.Rows
                ' Only warehouses the session may see are listed; the label shows name plus code,
                ' e.g. "Centro (A01)".
                If Sesion.PuedeVerAlmacen(CType(r("id"), Integer)) Then
                    tabla.Rows.Add(CType(r("id"), Integer), r("nombre").ToString() & " (" & r("codigo").ToString() & ")")
                End If
            Next
            cboAlmacen.DataSource = tabla
            cboAlmacen.DisplayMember = "etiqueta"
            cboAlmacen.ValueMember = "id"
            ' With a single visible warehouse the combo is locked, because there is nothing to
            ' switch to.
            cboAlmacen.Enabled = tabla.Rows.Count > 1
        Catch ex As Exception
            MessageBox.Show("No fue posible leer los almacenes: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Cleared in `Finally` so a failed load does not leave the handlers muted for the rest
            ' of the form's life.
            cargando = False
        End Try
    End Sub

    Private Function AlmacenActual() As Integer
        ' `SelectedValue` can be a `DataRowView` when `DataSource` is assigned before
        ' `ValueMember`. That case, and an empty combo, both yield 0, which callers treat as "no
        ' warehouse".
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then Return 0
        Return CInt(cboAlmacen.SelectedValue)
    End Function

#End Region

#Region "Partidas"

    Private Sub Agregar(sender As Object, e As EventArgs)
        Dim almacen = AlmacenActual()
        If almacen = 0 Then Return
        Try
            Using buscador As New BuscarArticuloForm("", almacen, False, False, False, False)
                If buscador.ShowDialog(Me) <> DialogResult.OK Then Return
                ' The search dialog only gives a code and id; the article is fetched again for
                ' this warehouse to get its system stock, and matching by id picks the exact
                ' article among results for that code.
                Dim articulo = ClienteApi.BuscarArticulosParaAjuste(almacen, buscador.SelectedCodigo).
                    FirstOrDefault(Function(a) a.ArticuloId = buscador.SelectedArticuloId)
                If articulo Is Nothing Then
                    MessageBox.Show("Ese articulo no se puede inventariar en este almacen.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                Dim unidades = ClienteApi.ObtenerUnidadesParaAjuste(articulo.ArticuloId)
                ' The picker appears only when there are several units. With exactly one it is
                ' used directly; with none, `FirstOrDefault` gives Nothing and nothing is added.
                Dim unidad = If(unidades.Count > 1, ElegirUnidad(articulo.Descripcion, unidades), unidades.FirstOrDefault())
                If unidad Is Nothing Then Return
                ' One row per article and unit pair. `Nullable.Equals` treats two Nothing unit ids
                ' as equal, so unit-less duplicates are caught too.
                If partidas.Any(Function(p) p.ArticuloId = articulo.ArticuloId AndAlso Nullable.Equals(p.UnidadId, unidad.UnidadId)) Then
                    MessageBox.Show("Ese articulo ya esta en la lista con esa unidad.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                partidas.Add(New Partida() With {
                    .ArticuloId = articulo.ArticuloId, .Codigo = articulo.Codigo, .Descripcion = articulo.Descripcion,
                    .UnidadId = unidad.UnidadId, .Unidad = unidad.Unidad, .Equivalencia = unidad.Equivalencia,
                    .Sistema = articulo.ExistenciaSistema
                    })
                ' The new partida is last in the list, so selecting the last grid row puts it
                ' under the keypad ready to count.
                grid.ClearSelection()
                grid.Rows(grid.Rows.Count - 1).Selected = True
                grid.CurrentCell = grid.Rows(grid.Rows.Count - 1).Cells(0)
                MostrarSeleccion()
                ActualizarPie()
            End Using
        Catch ex As Exception
            MessageBox.Show("No fue posible agregar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function ElegirUnidad(descripcion As String, unidades As List(Of AjusteRenglonDTO)) As AjusteRenglonDTO
        Dim elegida As AjusteRenglonDTO = Nothing
        ' The height grows by 72 px per unit button: with 3 units the client area is 60 + 216 =
        ' 276 px.
        Using selector As New Form() With {.Text = "En que unidad se conto?", .FormBorderStyle = FormBorderStyle.FixedDialog,
            .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False,
            .ClientSize = New Size(440, 60 + unidades.Count * 72)}
            selector.Controls.Add(New Label() With {.Text = descripcion, .Left = 16, .Top = 14, .Width = 408, .Height = 32,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold)})
            Dim y = 56
            For Each u In unidades
                ' A per-iteration copy, so each button's handler captures its own unit.
                Dim unidad = u
                Dim boton As New Button() With {.Text = unidad.Unidad & If(unidad.Equivalencia <> 1, "  (= " & unidad.Equivalencia.ToString("N2") & " base)", ""),
                    .Left = 16, .Top = y, .Width = 408, .Height = 64, .Font = New Font("Segoe UI", 13, FontStyle.Bold)}
                AddHandler boton.Click, Sub()
                                            elegida = unidad
                                            selector.DialogResult = DialogResult.OK
                                        End Sub
                selector.Controls.Add(boton)
                y += 72
            Next
            ' The off-screen cancel button lets Esc close the dialog. `elegida` then stays
            ' Nothing, and `Agregar` stops.
            Dim botonCancelar As New Button() With {.DialogResult = DialogResult.Cancel, .Left = -200, .Top = -200, .TabStop = False}
            selector.Controls.Add(botonCancelar)
            selector.CancelButton = botonCancelar
            TemaVisual.AplicarTema(selector)
            selector.ShowDialog(Me)
        End Using
        Return elegida
    End Function

    Private Function Actual() As Partida
        ' Returns Nothing when no row is current, such as on an empty list or right after `Clear`.
        Return If(grid.CurrentRow Is Nothing, Nothing, TryCast(grid.CurrentRow.DataBoundItem, Partida))
    End Function

    Private Sub MostrarSeleccion()
        Dim p = Actual()
        cargando = True
        Try
            If p Is Nothing Then
                lblSel.Text = "Agrega un articulo para contarlo"
                txtContado.Text = ""
            Else
                lblSel.Text = p.Descripcion & " (" & p.Unidad & ")"
                ' Invariant culture is used here and in `AlEscribir`, so the text written and read
                ' back both use '.' as the decimal point.
                txtContado.Text = If(p.Contado.HasValue, p.Contado.Value.ToString(System.Globalization.CultureInfo.InvariantCulture), "")
            End If
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub AlEscribir()
        If cargando Then Return
        Dim p = Actual()
        If p Is Nothing Then Return
        ' Clearing the box marks the row as uncounted again, which removes it from the footer
        ' count and from what `Aplicar` sends.
        If txtContado.Text.Trim() = "" Then
            p.Contado = Nothing
        Else
            Dim valor As Decimal
            If Not Decimal.TryParse(txtContado.Text.Trim(), System.Globalization.NumberStyles.Number,
                Globalization.CultureInfo.InvariantCulture, valor) OrElse valor < 0 Then Return
            p.Contado = valor
        End If
        ' Partida raises no change notifications, so the edited row is reset to refresh the
        ' Contado and Dif. cells.
        partidas.ResetItem(partidas.IndexOf(p))
        ActualizarPie()
    End Sub

    Private Sub Quitar(sender As Object, e As EventArgs)
        Dim p = Actual()
        If p Is Nothing Then Return
        partidas.Remove(p)
        MostrarSeleccion()
        ActualizarPie()
    End Sub

    Private Sub ActualizarPie()
        Dim contados = partidas.Where(Function(p) p.Contado.HasValue).Count()
        lblConteo.Text = "Mostrando: " & partidas.Count & " articulo(s) · contados " & contados
        ' Apply is offered only when at least one row has a count; uncounted rows are never sent.
        btnAplicar.Enabled = contados > 0
    End Sub

    ''' <summary>
    ''' Grid row model. `Sistema` is in base units, while `Contado` is in the row's chosen unit,
    ''' whose size in base units is `Equivalencia`.
    ''' </summary>
    Private Class Partida
        Public Property ArticuloId As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property UnidadId As Integer?
        Public Property Unidad As String
        Public Property Equivalencia As Decimal = 1D
        ''' <summary>Existencia que dice el sistema, en unidad base.</summary>
        Public Property Sistema As Decimal
        ''' <summary>Existencia contada. Nothing = todavia no se toca.</summary>
        Public Property Contado As Decimal?
        Public ReadOnly Property Diferencia As String
            Get
                If Not Contado.HasValue Then Return ""
                ' Compares in the counted unit: with `Sistema` 24, `Equivalencia` 12 and `Contado`
                ' 3, the result is 3 - 24/12 = 1, shown as "+1.00". An `Equivalencia` of zero or
                ' less is treated as 1.
                Dim dif = Contado.Value - (Sistema / If(Equivalencia <= 0D, 1D, Equivalencia))
                Return If(dif > 0D, "+", "") & dif.ToString("N2", Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
    End Class

#End Region

#Region "Aplicar"

    Private Sub Aplicar(sender As Object, e As EventArgs)
        Dim contadas = partidas.Where(Function(p) p.Contado.HasValue).ToList()
        If contadas.Count = 0 Then Return

        Dim sobrantes = 0, faltantes = 0, iguales = 0
        For Each p In contadas
            ' Compares in base units, the reverse of `Diferencia`. With the same row, 3 × 12 - 24
            ' = 12 > 0 counts as a surplus entry.
            Select Case p.Contado.Value * If(p.Equivalencia <= 0D, 1D, p.Equivalencia) - p.Sistema
                Case Is > 0D
                    sobrantes += 1
                Case Is < 0D
                    faltantes += 1
                Case Else
                    iguales += 1
            End Select
        Next

        ' If every counted row matches the system, the API is never called.
        If sobrantes + faltantes = 0 Then
            MessageBox.Show("Ningun articulo tiene diferencia: no hay nada que ajustar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The summary defaults to No, so an accidental Enter does not move stock.
        If MessageBox.Show("Se van a generar:" & vbCrLf &
            "   " & sobrantes & " entrada(s) por sobrante" & vbCrLf &
            "   " & faltantes & " salida(s) por faltante" & vbCrLf &
            If(iguales > 0, "   " & iguales & " articulo(s) sin diferencia (no mueven nada)" & vbCrLf, "") & vbCrLf &
            "Esto mueve la existencia del almacen. ¿Aplicar?",
            Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Try
            ' Only counted rows are sent; `ExistenciaReal` carries the count in the chosen unit,
            ' alongside the unit and equivalence needed to interpret it.
            Dim renglones = contadas.Select(Function(p) New AjusteRenglonDTO() With {
                .ArticuloId = p.ArticuloId, .Codigo = p.Codigo, .Descripcion = p.Descripcion,
                .UnidadId = p.UnidadId, .Unidad = p.Unidad, .Equivalencia = p.Equivalencia,
                .ExistenciaSistema = p.Sistema, .ExistenciaReal = p.Contado.Value}).ToList()
            Dim res = ClienteApi.AplicarAjusteExistencia(AlmacenActual(), renglones, txtConcepto.Text)
            Dim aviso As String = ""
            ' A ticket is printed only for results that moved stock and returned a document id;
            ' `aviso` keeps the first non-empty message from printing.
            For Each x In res.Where(Function(v) v.Movimiento <> "SIN_CAMBIO" AndAlso v.DocumentoId > 0)
                Dim mensaje = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(x.DocumentoId, Nothing, False))
                If aviso = "" Then aviso = mensaje
            Next
            Dim generados = res.Where(Function(v) v.Movimiento <> "SIN_CAMBIO").Count()
            ' The icon switches to a warning when any print message was kept, while the movement
            ' count still reports what the API generated.
            MessageBox.Show("Listo: " & generados & " movimiento(s) generado(s)." & aviso, Me.Text, MessageBoxButtons.OK, If(aviso = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' The list is cleared only after success. On an exception the rows and counts stay so
            ' the user can retry.
            partidas.Clear()
            MostrarSeleccion()
            ActualizarPie()
        Catch ex As Exception
            MessageBox.Show("No se aplico el inventario: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class

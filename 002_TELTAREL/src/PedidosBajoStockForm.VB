''' <summary>Diálogo para revisar los artículos con bajo stock y sus opciones de proveedor,
'''  ajustar cantidades y generar las órdenes de pedido.</summary>
Public Class PedidosBajoStockForm
    Inherits Form

    ' Controles de filtros
    Private ReadOnly cboAlmacen As New ComboBox
    Private ReadOnly proveedor As New SelectorTercero(True)
    Private ReadOnly chkSinExistencia As New CheckBox With {.Text = "Solo sin existencia"}
    Private ReadOnly chkAgrupar As New CheckBox With {.Text = "Agrupar por proveedor"}
    Private ReadOnly nudDias As New NumericUpDown With {.Minimum = 0, .Maximum = 365, .Value = 3}
    Private ReadOnly lblCalculo As New Label With {.AutoSize = True}
    Private ReadOnly btnActualizar As New Button With {.Text = "Actualizar cálculos", .Width = 150, .Height = 30}
    Private ReadOnly btnCriticos As New Button With {.Text = "Generar pedido de críticos", .Width = 190, .Height = 30}
    Private ReadOnly btnBarato As New Button With {.Text = "Cambiar al más barato", .Width = 160, .Height = 30}
    Private ReadOnly btnGenerar As New Button With {.Text = "Generar pedidos", .Width = 170, .Height = 30}

    ' Grilla y aviso
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblAviso As New Label With {.AutoSize = True}
    Private tabla As DataTable
    Private lineas As New Dictionary(Of Integer, LineaBajoStockDTO)

    Private cargando As Boolean

    Public Sub New()
        Text = "Pedidos con bajo stock"

        Width = Math.Min(1500, Screen.PrimaryScreen.WorkingArea.Width - 10)
        Height = Math.Min(780, Screen.PrimaryScreen.WorkingArea.Height - 10)
        MinimumSize = New Size(Math.Min(780, Width), Math.Min(560, Height))
        StartPosition = FormStartPosition.CenterParent
        Construir()
        TemaVisual.AplicarTema(Me)
        AddHandler Shown, Sub() Cargar(False)
    End Sub

    Private Sub Construir()
        ' Filtros
        Dim grupo As New GroupBox With {.Text = "Consulta", .Left = 10, .Top = 8,
                                        .Width = ClientSize.Width - 20, .Height = 92}
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        grupo.Controls.Add(New Label With {.Text = "Almacén", .Left = 10, .Top = 25, .Width = 60})
        cboAlmacen.SetBounds(72, 22, 200, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        ' Los almacenes de la sucursal, más un "(todos)" al principio.
        Try
            Dim origen = ClienteApi.ObtenerAlmacenesDeSucursalParaCombo(Sesion.SucursalPrincipalID)
            Dim combo = origen.Clone()
            Dim todos = combo.NewRow
            todos("id") = 0
            todos("etiqueta") = "(todos)"
            combo.Rows.Add(todos)
            For Each fila As DataRow In origen.Rows
                combo.ImportRow(fila)
            Next
            cboAlmacen.DisplayMember = "etiqueta"
            cboAlmacen.ValueMember = "id"
            cboAlmacen.DataSource = combo
        Catch
        End Try
        grupo.Controls.Add(cboAlmacen)

        grupo.Controls.Add(New Label With {.Text = "Proveedor", .Left = 290, .Top = 25, .Width = 70})
        Dim finProveedor = proveedor.ColocarEn(Me, grupo, 362, 22, 230)
        proveedor.Caja.Text = "(todos)"
        Dim btnQuitarProv As New Button With {.Text = "×", .Left = finProveedor + 4, .Top = 22,
                                              .Width = 26, .Height = 26}
        AddHandler btnQuitarProv.Click, Sub()
                                            proveedor.Id = 0
                                            proveedor.Nombre = ""
                                            proveedor.Caja.Text = "(todos)"
                                            Cargar(False)
                                        End Sub
        grupo.Controls.Add(btnQuitarProv)
        AddHandler proveedor.Cambio, Sub() Cargar(False)

        chkSinExistencia.SetBounds(10, 58, 150, 24)
        grupo.Controls.Add(chkSinExistencia)
        grupo.Controls.Add(New Label With {.Text = "Crítico si alcanza ≤", .Left = 175, .Top = 61, .Width = 120})
        nudDias.SetBounds(298, 58, 55, 24)
        grupo.Controls.Add(nudDias)
        grupo.Controls.Add(New Label With {.Text = "días", .Left = 357, .Top = 61, .Width = 35})
        chkAgrupar.SetBounds(400, 58, 170, 24)
        grupo.Controls.Add(chkAgrupar)
        lblCalculo.Location = New Point(600, 61)
        grupo.Controls.Add(lblCalculo)
        Controls.Add(grupo)

        AddHandler cboAlmacen.SelectionChangeCommitted, Sub() Cargar(False)
        AddHandler chkSinExistencia.CheckedChanged, Sub() Cargar(False)
        AddHandler nudDias.ValueChanged, Sub() Cargar(False)
        AddHandler chkAgrupar.CheckedChanged, Sub() Ordenar()

        ' Acciones
        Dim y = grupo.Bottom + 6
        btnActualizar.SetBounds(10, y, 150, 30)
        btnCriticos.SetBounds(btnActualizar.Right + 8, y, 190, 30)
        btnBarato.SetBounds(btnCriticos.Right + 8, y, 160, 30)
        btnGenerar.SetBounds(btnBarato.Right + 8, y, 170, 30)
        lblAviso.Location = New Point(btnGenerar.Right + 12, y + 7)
        Controls.AddRange({btnActualizar, btnCriticos, btnBarato, btnGenerar, lblAviso})
        AddHandler btnActualizar.Click, Sub() Cargar(True)
        AddHandler btnCriticos.Click, AddressOf SeleccionarCriticos
        AddHandler btnBarato.Click, AddressOf CambiarAlMasBarato
        AddHandler btnGenerar.Click, AddressOf Generar

        ' Grilla
        Dim yGrid = btnGenerar.Bottom + 6
        grid.SetBounds(10, yGrid, ClientSize.Width - 20, ClientSize.Height - yGrid - 40)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AutoGenerateColumns = False
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

        Dim colSel As New DataGridViewCheckBoxColumn With {.Name = "sel", .DataPropertyName = "sel",
                                                           .HeaderText = "Pedir", .Width = 48}
        grid.Columns.Add(colSel)
        AgregarTexto("estado", "Estado", 95)
        AgregarTexto("codigo", "Código", 90)
        AgregarTexto("descripcion", "Artículo", 240)
        AgregarNumero("existencia", "Existencia", 85, "N2")
        AgregarNumero("venta_diaria", "Venta diaria", 85, "N2")
        AgregarNumero("dias", "Días que alcanza", 95, "N1")
        AgregarNumero("faltante", "Faltante", 85, "N2")
        AgregarNumero("cantidad", "Cantidad a pedir", 105, "N2")
        AgregarTexto("unidad", "Unidad", 55)
        AgregarTexto("proveedor_actual", "Proveedor actual", 150)
        Dim colPedir As New DataGridViewComboBoxColumn With {.Name = "pedir_a", .DataPropertyName = "pedir_a",
                                              .HeaderText = "Pedir a", .Width = 170,
                                              .FlatStyle = FlatStyle.Flat, .DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox}
        grid.Columns.Add(colPedir)
        AgregarNumero("costo", "Costo neto", 90, "N2")
        AgregarNumero("importe", "Importe", 100, "N2")
        AgregarTexto("costos", "Costo por proveedor (★ más barato)", 380)

        For Each c As DataGridViewColumn In grid.Columns
            c.ReadOnly = Not (c.Name = "sel" OrElse c.Name = "cantidad" OrElse c.Name = "pedir_a")
        Next
        grid.ReadOnly = False
        Controls.Add(grid)
        PanelModulo.MostrarResumen(grid, "estado", "importe")

        AddHandler grid.CellFormatting, AddressOf PintarCriticos
        AddHandler grid.CurrentCellDirtyStateChanged,
            Sub()
                If grid.IsCurrentCellDirty AndAlso
                   (grid.CurrentCell.OwningColumn.Name = "sel" OrElse grid.CurrentCell.OwningColumn.Name = "pedir_a") Then
                    grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                End If
            End Sub
        AddHandler grid.CellValueChanged, AddressOf AlCambiarCelda
        AddHandler grid.DataError, Sub(s, e) e.ThrowException = False
        ' Las opciones del combo dependen de cada renglón: se cargan tras el binding.
        AddHandler grid.DataBindingComplete, Sub() PonerOpcionesPorRenglon()
    End Sub

    Private Sub AgregarTexto(nombre As String, titulo As String, ancho As Integer)
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = nombre, .DataPropertyName = nombre,
                                                            .HeaderText = titulo, .Width = ancho})
    End Sub

    Private Sub AgregarNumero(nombre As String, titulo As String, ancho As Integer, formato As String)
        Dim col As New DataGridViewTextBoxColumn With {.Name = nombre, .DataPropertyName = nombre,
                                                       .HeaderText = titulo, .Width = ancho}
        col.DefaultCellStyle.Format = formato
        col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grid.Columns.Add(col)
    End Sub

    Private Sub Cargar(actualizar As Boolean)
        If cargando Then Exit Sub
        cargando = True
        Try
            Cursor = Cursors.WaitCursor
            If actualizar Then ClienteApi.ActualizarCalculosBajoStock()

            Dim componente = ClienteApi.ObtenerPedidosBajoStock(
                If(cboAlmacen.SelectedValue Is Nothing, 0, Convert.ToInt32(cboAlmacen.SelectedValue)),
                proveedor.Id, chkSinExistencia.Checked, CInt(nudDias.Value))

            lblCalculo.Text = "Último cálculo: " &
                              If(componente.CalculadoEn Is Nothing, "nunca", FormatoPos.FechaHora(componente.CalculadoEn.Value))

            lineas.Clear()
            tabla = New DataTable()
            tabla.Columns.Add("sel", GetType(Boolean))
            tabla.Columns.Add("articulo_id", GetType(Integer))
            tabla.Columns.Add("critico", GetType(Boolean))
            tabla.Columns.Add("orden", GetType(Integer))   ' para conservar el orden original
            tabla.Columns.Add("estado", GetType(String))
            tabla.Columns.Add("codigo", GetType(String))
            tabla.Columns.Add("descripcion", GetType(String))
            tabla.Columns.Add("existencia", GetType(Decimal))
            tabla.Columns.Add("venta_diaria", GetType(Decimal))
            tabla.Columns.Add("dias", GetType(Decimal))
            tabla.Columns.Add("faltante", GetType(Decimal))
            tabla.Columns.Add("cantidad", GetType(Decimal))
            tabla.Columns.Add("unidad", GetType(String))
            tabla.Columns.Add("proveedor_actual", GetType(String))
            tabla.Columns.Add("pedir_a", GetType(String))
            tabla.Columns.Add("costo", GetType(Decimal))
            tabla.Columns.Add("importe", GetType(Decimal))
            tabla.Columns.Add("costos", GetType(String))

            Dim orden As Integer = 0
            For Each l In componente.Lineas
                lineas(l.ArticuloId) = l
                Dim actual As String = NombreActual(l)
                Dim fila = tabla.NewRow()
                fila("sel") = False
                fila("articulo_id") = l.ArticuloId
                fila("critico") = l.EsCritico
                fila("orden") = orden
                orden += 1
                fila("estado") = If(l.SinExistencia, "Sin existencia", If(l.EsCritico, "Crítico", "Bajo"))
                fila("codigo") = l.Codigo
                fila("descripcion") = l.Descripcion
                fila("existencia") = l.Existencia
                fila("venta_diaria") = l.VentaDiaria
                If l.DiasQueAlcanza.HasValue Then
                    fila("dias") = l.DiasQueAlcanza.Value
                Else
                    fila("dias") = DBNull.Value
                End If
                fila("faltante") = l.Faltante
                fila("cantidad") = l.CantidadSugerida
                fila("unidad") = l.UnidadBaseCodigo
                fila("proveedor_actual") = actual
                fila("pedir_a") = actual
                fila("costos") = String.Join("  ·  ", l.Opciones.Select(
                    Function(o) o.Nombre & " " & FormatoPos.Moneda(o.Costo) & If(o.EsMasBarato, " ★", "")))
                fila("costo") = CostoDe(l, actual)
                fila("importe") = Math.Round(l.CantidadSugerida * CostoDe(l, actual), 2)
                tabla.Rows.Add(fila)
            Next

            Dim vista As New DataView(tabla)
            grid.DataSource = vista
            Ordenar()

            lblAviso.Text = If(componente.SinProveedor > 0,
                               componente.SinProveedor & " artículo(s) sin proveedor: no se pueden pedir hasta asignarles uno.", "")
            lblAviso.ForeColor = Color.Firebrick
            ActualizarBotones()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
            cargando = False
        End Try
    End Sub

    ''' <summary>Nombre del proveedor ACTUAL de la línea (el que se va a pedir salvo que se cambie).</summary>
    Private Shared Function NombreActual(l As LineaBajoStockDTO) As String
        If l.ProveedorId = 0 Then Return "(sin proveedor)"
        Dim op = l.Opciones.FirstOrDefault(Function(x) x.ProveedorId = l.ProveedorId)
        If op IsNot Nothing Then Return op.Nombre
        Return If(String.IsNullOrWhiteSpace(l.ProveedorNombre), "(proveedor " & l.ProveedorId & ")", l.ProveedorNombre)
    End Function

    Private Shared Function CostoDe(l As LineaBajoStockDTO, nombre As String) As Decimal
        Dim op = l.Opciones.FirstOrDefault(Function(x) x.Nombre = nombre)
        Return If(op Is Nothing, l.Costo, op.Costo)
    End Function

    ''' <summary>Id del proveedor de las opciones correspondiente al nombre dado.</summary>
    Private Shared Function IdDe(l As LineaBajoStockDTO, nombre As String) As Integer
        Dim op = l.Opciones.FirstOrDefault(Function(x) x.Nombre = nombre)
        If op IsNot Nothing Then Return op.ProveedorId
        Return If(nombre = NombreActual(l), l.ProveedorId, 0)
    End Function

    ' Orden de renglones: por proveedor si se agrupa; si no, el orden original.
    Private Sub Ordenar()
        If tabla Is Nothing OrElse grid.DataSource Is Nothing Then Exit Sub
        CType(grid.DataSource, DataView).Sort = If(chkAgrupar.Checked,
            "pedir_a ASC, orden ASC", "orden ASC")
    End Sub

    ''' <summary>Carga las opciones del combo "Pedir a" en cada renglón: solo los proveedores que
    ''' surten ese artículo.</summary>
    Private Sub PonerOpcionesPorRenglon()
        For Each gr As DataGridViewRow In grid.Rows
            Dim fila = TryCast(gr.DataBoundItem, DataRowView)
            If fila Is Nothing Then Continue For
            Dim l As LineaBajoStockDTO = Nothing
            If Not lineas.TryGetValue(Convert.ToInt32(fila("articulo_id")), l) Then Continue For
            Dim celda = TryCast(gr.Cells("pedir_a"), DataGridViewComboBoxCell)
            If celda Is Nothing Then Continue For
            celda.Items.Clear()
            Dim actual As String = NombreActual(l)
            For Each op In l.Opciones
                celda.Items.Add(op.Nombre)
            Next
            If Not celda.Items.Contains(actual) Then celda.Items.Insert(0, actual)
        Next
    End Sub

    Private Sub PintarCriticos(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        Dim fila = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If fila Is Nothing OrElse Not Convert.ToBoolean(fila("critico")) Then Exit Sub
        e.CellStyle.ForeColor = Color.Firebrick
        e.CellStyle.Font = New Font(grid.Font, FontStyle.Bold)
    End Sub

    ''' <summary>Si se cambian la cantidad o el proveedor de un renglón, se recalculan su costo
    ''' e importe.</summary>
    Private Sub AlCambiarCelda(sender As Object, e As DataGridViewCellEventArgs)
        If cargando OrElse e.RowIndex < 0 Then Exit Sub
        Dim nombre = grid.Columns(e.ColumnIndex).Name
        If nombre = "sel" Then
            ActualizarBotones()
            Exit Sub
        End If
        If nombre <> "cantidad" AndAlso nombre <> "pedir_a" Then Exit Sub

        Dim fila = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If fila Is Nothing Then Exit Sub
        Dim l As LineaBajoStockDTO = Nothing
        If Not lineas.TryGetValue(Convert.ToInt32(fila("articulo_id")), l) Then Exit Sub
        cargando = True
        Try
            Dim cant = If(IsDBNull(fila("cantidad")), 0D, Convert.ToDecimal(fila("cantidad")))
            Dim costo = CostoDe(l, Convert.ToString(fila("pedir_a")))
            fila("costo") = costo
            fila("importe") = Math.Round(cant * costo, 2)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub SeleccionarCriticos(sender As Object, e As EventArgs)
        If tabla Is Nothing Then Exit Sub
        cargando = True
        Try
            For Each fila As DataRow In tabla.Rows
                fila("sel") = Convert.ToBoolean(fila("critico")) AndAlso
                              IdDe(lineas(Convert.ToInt32(fila("articulo_id"))), Convert.ToString(fila("pedir_a"))) > 0
            Next
        Finally
            cargando = False
        End Try
        grid.Refresh()
        ActualizarBotones()
    End Sub

    ''' <summary>Pasa cada renglón marcado a su opción más barata (conservando la cantidad).</summary>
    Private Sub CambiarAlMasBarato(sender As Object, e As EventArgs)
        If tabla Is Nothing Then Exit Sub
        Dim cambios As Integer = 0
        cargando = True
        Try
            For Each fila As DataRow In tabla.Rows
                If Not Convert.ToBoolean(fila("sel")) Then Continue For
                Dim l = lineas(Convert.ToInt32(fila("articulo_id")))
                Dim barato = l.Opciones.FirstOrDefault(Function(o) o.EsMasBarato)
                If barato Is Nothing Then Continue For
                If barato.Nombre = Convert.ToString(fila("pedir_a")) Then Continue For
                fila("pedir_a") = barato.Nombre
                fila("costo") = barato.Costo
                Dim cant = If(IsDBNull(fila("cantidad")), 0D, Convert.ToDecimal(fila("cantidad")))
                fila("importe") = Math.Round(cant * barato.Costo, 2)
                cambios += 1
            Next
        Finally
            cargando = False
        End Try
        grid.Refresh()
        lblAviso.ForeColor = Color.DarkGreen
        lblAviso.Text = cambios & " renglón(es) pasaron a su proveedor más barato."
    End Sub

    Private Sub ActualizarBotones()
        Dim marcadas As Integer =
            If(tabla Is Nothing, 0, tabla.AsEnumerable().Count(Function(r) Convert.ToBoolean(r("sel"))))
        btnGenerar.Text = "Generar pedidos (" & marcadas & ")"
        btnGenerar.Enabled = marcadas > 0
        btnBarato.Enabled = marcadas > 0
        btnCriticos.Enabled = tabla IsNot Nothing AndAlso tabla.Rows.Count > 0
    End Sub

    Private Sub Generar(sender As Object, e As EventArgs)
        grid.EndEdit()
        Dim lineasSel As New List(Of SeleccionBajoStockDTO)
        For Each fila As DataRow In tabla.Rows
            If Not Convert.ToBoolean(fila("sel")) Then Continue For
            Dim l = lineas(Convert.ToInt32(fila("articulo_id")))
            Dim cantidad As Decimal = If(IsDBNull(fila("cantidad")), 0D, Convert.ToDecimal(fila("cantidad")))
            If cantidad <= 0D Then Continue For
            lineasSel.Add(New SeleccionBajoStockDTO With {
                .ArticuloId = l.ArticuloId,
                .ProveedorId = IdDe(l, Convert.ToString(fila("pedir_a"))),
                .Cantidad = cantidad,
                .CostoUnitario = Convert.ToDecimal(fila("costo"))})
        Next
        If lineasSel.Count = 0 Then
            MessageBox.Show(Me, "Marca al menos un renglón con cantidad.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim proveedores = lineasSel.Where(Function(x) x.ProveedorId > 0).Select(Function(x) x.ProveedorId).Distinct().Count()
        If MessageBox.Show(Me,
                           "Se generarán " & proveedores & " orden(es) de pedido (una por proveedor) con " &
                           lineasSel.Count & " renglón(es)." & Environment.NewLine & "¿Generar?",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub

        Try
            Cursor = Cursors.WaitCursor
            Dim almacen As Integer = If(cboAlmacen.SelectedValue Is Nothing, 0, Convert.ToInt32(cboAlmacen.SelectedValue))
            Dim resumen = ClienteApi.GenerarPedidosBajoStock(Sesion.SucursalPrincipalID, almacen, lineasSel)
            Cursor = Cursors.Default
            MostrarResumen(resumen)
            Cargar(False)
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarResumen(res As ResumenPedidosBajoStockDTO)
        Using dlg As New Form With {.Text = "Pedidos generados", .StartPosition = FormStartPosition.CenterParent,
                                    .Width = Math.Min(760, Screen.PrimaryScreen.WorkingArea.Width - 10),
                                    .Height = Math.Min(520, Screen.PrimaryScreen.WorkingArea.Height - 10)}
            Dim tablaOrdenes As New DataTable()
            tablaOrdenes.Columns.Add("folio", GetType(String))
            tablaOrdenes.Columns.Add("proveedor", GetType(String))
            tablaOrdenes.Columns.Add("renglones", GetType(Integer))
            tablaOrdenes.Columns.Add("total", GetType(Decimal))
            For Each o In res.Ordenes
                tablaOrdenes.Rows.Add(o.Folio, o.Proveedor, o.Renglones, o.Total)
            Next
            Dim gridOrdenes As New DataGridView With {
                .Left = 10, .Top = 10, .Width = dlg.ClientSize.Width - 20, .Height = 200,
                .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
                .AutoGenerateColumns = False, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            gridOrdenes.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "folio", .HeaderText = "Folio", .Width = 130})
            gridOrdenes.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "proveedor", .HeaderText = "Proveedor", .Width = 300})
            gridOrdenes.Columns.Add(New DataGridViewTextBoxColumn With {.DataPropertyName = "renglones", .HeaderText = "Renglones", .Width = 90})
            Dim colTotal As New DataGridViewTextBoxColumn With {.DataPropertyName = "total", .HeaderText = "Total", .Width = 120}
            colTotal.DefaultCellStyle.Format = "N2"
            colTotal.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            gridOrdenes.Columns.Add(colTotal)
            gridOrdenes.DataSource = tablaOrdenes
            dlg.Controls.Add(gridOrdenes)

            Dim texto As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                                           .Left = 10, .Top = gridOrdenes.Bottom + 8,
                                           .Width = dlg.ClientSize.Width - 20,
                                           .Height = dlg.ClientSize.Height - gridOrdenes.Bottom - 60,
                                           .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

            Dim txt As New System.Text.StringBuilder
            txt.AppendLine("Total de las órdenes: " & FormatoPos.Moneda(res.Ordenes.Sum(Function(o) o.Total)))
            If res.SinProveedor.Count > 0 Then
                txt.AppendLine().AppendLine("Artículos SIN proveedor (no se pidieron):")
                For Each en In res.SinProveedor
                    txt.AppendLine("  " & en.Codigo & "  " & en.Descripcion)
                Next
            End If
            If res.Errores.Count > 0 Then
                txt.AppendLine().AppendLine("No se pudieron generar:")
                For Each er In res.Errores
                    txt.AppendLine("  " & er)
                Next
            End If
            texto.Text = txt.ToString
            dlg.Controls.Add(texto)

            Dim btn As New Button With {.Text = "Cerrar", .Width = 90, .Height = 30,
                                        .DialogResult = DialogResult.OK,
                                        .Left = dlg.ClientSize.Width - 100,
                                        .Top = dlg.ClientSize.Height - 40,
                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
            dlg.Controls.Add(btn)
            dlg.AcceptButton = btn
            TemaVisual.AplicarTema(dlg)
            dlg.ShowDialog(Me)
        End Using
    End Sub

End Class

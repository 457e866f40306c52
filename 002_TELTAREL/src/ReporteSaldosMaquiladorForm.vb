Public Class ReporteSaldosMaquiladorForm

    Public Sub New()
        Me.Text = "Material en poder de maquiladores"
        Me.Width = 1500
        Me.Height = 880
        Me.MinimumSize = New Size(1100, 640)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Order matters: the controls must exist before the combo is bound, and the combo must
        ' hold its initial selection before Buscar reads it. The theme is applied only after all
        ' of these steps.
        Construir()
        CargarMaquiladores()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim filtros As New GroupBox With {.Text = "Filtros", .Left = 16, .Top = 12, .Height = 90, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' The width comes from the client area at construction time, and the Right anchor then
        ' stretches the group as the form is resized.
        filtros.Width = Me.ClientSize.Width - 32
        Me.Controls.Add(filtros)
        cboMaquilador.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(filtros, "Maquilador", 16, 36, cboMaquilador, 400, 24, 90)
        btnBuscar.SetBounds(540, 32, btnBuscar.Width, btnBuscar.Height)
        btnImprimir.SetBounds(690, 32, btnImprimir.Width, btnImprimir.Height)
        filtros.Controls.AddRange(New Control() {btnBuscar, btnImprimir})
        AddHandler btnBuscar.Click, AddressOf Buscar
        ' The printout takes the label's text at click time, so it carries the total from the last
        ' search, not a fresh one.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(grid, "Material en poder de maquiladores", lblTotal.Text, Nothing, Nothing)

        ' The grid leaves 60 px at the bottom. The total label sits at Height - 44 with a height
        ' of 26, inside that gap.
        grid.SetBounds(16, 114, Me.ClientSize.Width - 32, Me.ClientSize.Height - 114 - 60)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ConfigurarGridLectura(grid)
        Me.Controls.Add(grid)

        lblTotal.SetBounds(16, Me.ClientSize.Height - 44, Me.ClientSize.Width - 32, 26)
        lblTotal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(lblTotal)
    End Sub

    Private Sub CargarMaquiladores()
        Dim maquiladores As DataTable = ClienteApi.ObtenerMaquiladoresParaCombo()
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("descripcion", GetType(String))
        dt.Rows.Add(0, "(todos)")
        For Each renglon As DataRow In maquiladores.Rows
            dt.Rows.Add(Convert.ToInt32(renglon("id")), renglon("descripcion").ToString())
        Next
        cboMaquilador.DataSource = dt
        cboMaquilador.DisplayMember = "descripcion"
        cboMaquilador.ValueMember = "id"
        ' Selecting id 0 makes the first search, run from the constructor, cover every maquilador.
        SeleccionarEnCombo(cboMaquilador, 0)
    End Sub

    Private Sub Buscar()
        Try
            Dim maquilador = ValorCombo(cboMaquilador)
            Dim datos As DataTable = ClienteApi.ObtenerSaldosMaquiladores(If(maquilador.HasValue AndAlso maquilador.Value > 0, maquilador, CType(Nothing, Integer?)))
            grid.DataSource = datos
            ' Hiding, headers and number formats are reapplied on every search because each call
            ' binds a new DataTable.
            OcultarColumnas(grid, New String() {"maquilador_id"})
            Encabezado(grid, "codigo_proveedor", "Codigo")
            Encabezado(grid, "maquilador", "Maquilador")
            Encabezado(grid, "codigo_almacen", "Cod. almacen")
            Encabezado(grid, "almacen", "Almacen de maquila")
            Encabezado(grid, "codigo_articulo", "Cod. articulo")
            Encabezado(grid, "articulo", "Articulo")
            Encabezado(grid, "existencia", "En su poder")
            Encabezado(grid, "unidad", "Unidad")
            Encabezado(grid, "costo_promedio", "Costo promedio")
            Encabezado(grid, "importe", "Valor")
            FormatoNumerico(grid, New String() {"existencia", "costo_promedio", "importe"})
            ' With no rows, the label shows 0 renglon(es) and a zero value.
            Dim total As Decimal = 0
            For Each renglon As DataRow In datos.Rows
                ' Every row's importe must convert to Decimal. If one does not, the exception
                ' lands in the Catch below and the grid and total label are left as they were.
                total += Convert.ToDecimal(renglon("importe"))
            Next
            lblTotal.Text = datos.Rows.Count.ToString() & " renglon(es)   |   valor total en poder de terceros: " &
                            FormatoPos.MonedaConSigno(total)
        Catch ex As Exception
            ' Failures from the API call, the binding or the summing are shown in a message box
            ' titled with the form's caption rather than propagating.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

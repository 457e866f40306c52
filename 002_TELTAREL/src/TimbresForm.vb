''' <summary>Control de timbres: saldo por empresa, compras registradas en el portal
''' (sólo lectura; el portal es de donde salen los timbres) y consumo.</summary>
Partial Public Class TimbresForm

    ''' <summary>
    ''' Guards the filter handlers: while it is True, changes to dtpDesde, dtpHasta or cmbOperacion
    ''' do not reload consumption. Cargar raises it only around the balance section and then calls
    ''' CargarConsumo once itself.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Me.Text = "Control de timbres"
        Me.Width = 1500
        Me.Height = 780
        Me.MinimumSize = New Size(1000, 560)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' Column keys must match the names in the tables returned by ClienteApi. PintarNivel and
        ' Cargar look up "nivel", "alerta" and "empresa" by name.
        SelectorColumnasGrid.Declarar(gridSaldo, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("empresa", "Empresa", 230),
            SelectorColumnasGrid.ColumnaVisible("rfc", "RFC", 130),
            SelectorColumnasGrid.ColumnaVisible("nivel", "Estado", 80),
            SelectorColumnasGrid.ColumnaVisible("comprados", "Comprados", 95),
            SelectorColumnasGrid.ColumnaVisible("consumidos", "Gastados", 90),
            SelectorColumnasGrid.ColumnaVisible("disponibles", "Disponibles", 100),
            SelectorColumnasGrid.ColumnaVisible("vence", "Vence", 100),
            SelectorColumnasGrid.ColumnaVisible("vencidos", "Perdidos", 85),
            SelectorColumnasGrid.ColumnaVisible("pendientes", "Por reportar", 105),
            SelectorColumnasGrid.ColumnaVisible("alerta", "Aviso", 520),
            SelectorColumnasGrid.ColumnaOpcional("origen", "Dato de", 150)})
        SelectorColumnasGrid.Declarar(gridCompras, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("empresa", "Empresa", 230),
            SelectorColumnasGrid.ColumnaVisible("rfc", "RFC", 130),
            SelectorColumnasGrid.ColumnaVisible("fecha_compra", "Compra", 100),
            SelectorColumnasGrid.ColumnaVisible("fecha_vence", "Vence", 100),
            SelectorColumnasGrid.ColumnaVisible("cantidad", "Comprados", 95),
            SelectorColumnasGrid.ColumnaVisible("usados", "Gastados", 90),
            SelectorColumnasGrid.ColumnaVisible("restan", "Restan", 90),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 100),
            SelectorColumnasGrid.ColumnaVisible("referencia", "Referencia", 300),
            SelectorColumnasGrid.ColumnaOpcional("id", "Id", 60)})
        SelectorColumnasGrid.Declarar(gridConsumo, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 140),
            SelectorColumnasGrid.ColumnaVisible("empresa", "Empresa", 200),
            SelectorColumnasGrid.ColumnaVisible("operacion", "Operación", 130),
            SelectorColumnasGrid.ColumnaVisible("resultado", "Resultado", 100),
            SelectorColumnasGrid.ColumnaVisible("cantidad", "Folios", 70),
            SelectorColumnasGrid.ColumnaVisible("http_status", "HTTP", 70),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Usuario", 150),
            SelectorColumnasGrid.ColumnaVisible("reportado", "En el portal", 100),
            SelectorColumnasGrid.ColumnaVisible("mensaje", "Mensaje del PAC", 480),
            SelectorColumnasGrid.ColumnaOpcional("documento_id", "Documento", 100)})

        ' Construir must run before Cargar so the grids, tabs and filter controls exist when data
        ' arrives. MostrarResumen is set up before the first Cargar, which calls RefrescarResumen.
        ' Cargar is handed to CambiosEnVivo.Vincular, so each later refresh reruns the whole load.
        Construir()
        PanelModulo.MostrarResumen(gridSaldo, "nivel", "")
        Cargar()

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub Construir()
        lblAlerta.SetBounds(20, 12, 1440, 34)
        lblAlerta.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        lblAlerta.TextAlign = ContentAlignment.MiddleLeft
        Me.Controls.Add(lblAlerta)

        tabs.SetBounds(20, 56, 1440, 640)
        tabs.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        Me.Controls.Add(tabs)

        Dim tSaldo = UiHelpers.NuevaPestana(tabs, "Saldo")
        Dim tCompras = UiHelpers.NuevaPestana(tabs, "Compras (portal)")
        Dim tConsumo = UiHelpers.NuevaPestana(tabs, "Consumo")

        ' The consumption grid starts at 44 instead of 8 to leave room for the filter row, which
        ' sits at y=10 with height 24.
        PrepararGrid(gridSaldo, tSaldo, 8)
        PrepararGrid(gridCompras, tCompras, 8)
        PrepararGrid(gridConsumo, tConsumo, 44)

        ' The three filters are placed 222 pixels apart (x = 8, 230, 452) on the same row.
        UiHelpers.AgregarCampo(tConsumo, "Desde", 8, 10, dtpDesde, 110, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(tConsumo, "Hasta", 230, 10, dtpHasta, 110, 24, UiHelpers.AnchoLabelCompacto)
        ' Index 0, "Todas", means no operation filter; CargarConsumo turns any index of 0 or less
        ' into an empty string.
        cmbOperacion.Items.AddRange(New Object() {"Todas", "FACTURA", "NOMINA", "VALIDACION_RFC"})
        cmbOperacion.SelectedIndex = 0
        UiHelpers.AgregarCampo(tConsumo, "Operación", 452, 10, cmbOperacion, 160, 24, UiHelpers.AnchoLabelCompacto)
        ' The default range is the last 30 days. These values are set before the handlers are
        ' attached, so they do not fire a load of their own.
        dtpDesde.Value = Date.Today.AddDays(-30)
        dtpHasta.Value = Date.Today

        AddHandler dtpDesde.ValueChanged, Sub() If Not cargando Then CargarConsumo()
        AddHandler dtpHasta.ValueChanged, Sub() If Not cargando Then CargarConsumo()
        AddHandler cmbOperacion.SelectedIndexChanged, Sub() If Not cargando Then CargarConsumo()

        AddHandler gridSaldo.CellFormatting, AddressOf PintarNivel
        AddHandler gridConsumo.CellFormatting, AddressOf PintarResultado
    End Sub

    Private Shared Sub PrepararGrid(g As DataGridView, pagina As TabPage, arriba As Integer)
        ' The grid fills the page with an 8-pixel margin. For example, a 1400x600 page with
        ' arriba=44 gives a 1384x548 grid at (8, 44).
        g.SetBounds(8, arriba, pagina.ClientSize.Width - 16, pagina.ClientSize.Height - arriba - 8)
        g.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.MultiSelect = False
        pagina.Controls.Add(g)
    End Sub

    ''' <summary>
    ''' Loads three independent sections: balance, purchases, then consumption. A failure in one
    ''' does not stop the others.
    ''' </summary>
    Private Sub Cargar()
        cargando = True
        Try
            Dim saldo = ClienteApi.ObtenerTimbresResumen()
            gridSaldo.DataSource = saldo
            ' empresa_id comes in the balance table but is kept out of view.
            If gridSaldo.Columns.Contains("empresa_id") Then gridSaldo.Columns("empresa_id").Visible = False
            FormatoEnteros(gridSaldo, "comprados", "consumidos", "disponibles", "vencidos", "pendientes")
            FormatoFecha(gridSaldo, "vence")
            PanelModulo.RefrescarResumen(gridSaldo)

            ' Picks one alert for the top label. The first row with a non-empty alert wins, unless
            ' a later CRITICO row arrives while the chosen one is not CRITICO. Example: rows A
            ' (AVISO), B (CRITICO), C (CRITICO) show B's alert. The first CRITICO row is kept.
            Dim alertaTexto = ""
            Dim alertaNivel = "OK"
            For Each fila As DataRow In saldo.Rows
                Dim nivel = Convert.ToString(fila("nivel"))
                Dim alerta = Convert.ToString(fila("alerta"))
                If alerta = "" Then Continue For
                If alertaTexto = "" OrElse (nivel = "CRITICO" AndAlso alertaNivel <> "CRITICO") Then
                    alertaTexto = Convert.ToString(fila("empresa")) & ": " & alerta
                    alertaNivel = nivel
                End If
            Next
            ' With no alerts, alertaNivel stays "OK" and the label is green. Any level other than
            ' CRITICO or AVISO is also shown in green.
            lblAlerta.Text = If(alertaTexto = "", "Timbres en orden. Las compras se registran en el portal.", alertaTexto)
            lblAlerta.ForeColor = If(alertaNivel = "CRITICO", Color.Firebrick,
                If(alertaNivel = "AVISO", Color.DarkOrange, Color.SeaGreen))
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el control de timbres: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Clears the flag even when the balance call throws, so the filters keep working
            ' afterwards.
            cargando = False
        End Try

        Try
            ' Purchase errors are not reported; the grid is simply emptied.
            gridCompras.DataSource = ClienteApi.ObtenerTimbresLotes()
            FormatoEnteros(gridCompras, "cantidad", "usados", "restan")
            FormatoFecha(gridCompras, "fecha_compra")
            FormatoFecha(gridCompras, "fecha_vence")
        Catch
            gridCompras.DataSource = Nothing
        End Try

        ' Runs after the cargando window has closed and is the only consumption load that Cargar
        ' triggers.
        CargarConsumo()
    End Sub

    Private Sub CargarConsumo()
        Try
            Dim operacion = If(cmbOperacion.SelectedIndex <= 0, "", Convert.ToString(cmbOperacion.SelectedItem))
            ' Only the date parts are sent, so both ends are whole days.
            gridConsumo.DataSource = ClienteApi.ObtenerTimbresConsumo(dtpDesde.Value.Date, dtpHasta.Value.Date, 0, operacion, "")
            FormatoEnteros(gridConsumo, "cantidad")
            ' The date column gets date-and-time format. An "id" column, if the table has one, is
            ' hidden.
            If gridConsumo.Columns.Contains("fecha") Then gridConsumo.Columns("fecha").DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
            If gridConsumo.Columns.Contains("id") Then gridConsumo.Columns("id").Visible = False
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el consumo de timbres: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the "#,##0" pattern with the group separator from FormatoPos.Proveedor and
    ''' right-aligns the cells. For example, 12345 shows as "12,345" when that separator is a comma.
    ''' Column names that are not in the grid are skipped.
    ''' </summary>
    Private Shared Sub FormatoEnteros(g As DataGridView, ParamArray columnas As String())
        For Each columna In columnas
            If g.Columns.Contains(columna) Then
                g.Columns(columna).DefaultCellStyle.Format = "#,##0"
                g.Columns(columna).DefaultCellStyle.FormatProvider = FormatoPos.Proveedor
                g.Columns(columna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    ''' <summary>
    ''' Does nothing if the column is absent, for example before the first successful load.
    ''' </summary>
    Private Shared Sub FormatoFecha(g As DataGridView, columna As String)
        If g.Columns.Contains(columna) Then
            g.Columns(columna).DefaultCellStyle.Format = FormatoPos.FormatoFecha
        End If
    End Sub

    ''' <summary>
    ''' Every cell in the row is coloured according to that row's nivel. Header cells have RowIndex
    ''' -1 and are skipped.
    ''' </summary>
    Private Sub PintarNivel(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim nivel = Convert.ToString(gridSaldo.Rows(e.RowIndex).Cells("nivel").Value)
        PintarCelda(e, nivel = "CRITICO", nivel = "AVISO")
    End Sub

    ''' <summary>
    ''' Colours the whole consumption row: RECHAZADO in red and DUDOSO in amber.
    ''' </summary>
    Private Sub PintarResultado(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim resultado = Convert.ToString(gridConsumo.Rows(e.RowIndex).Cells("resultado").Value)
        PintarCelda(e, resultado = "RECHAZADO", resultado = "DUDOSO")
    End Sub

    ''' <summary>
    ''' Red takes precedence over amber. When neither applies, the cell's ForeColor is left as
    ''' formatting supplied it.
    ''' </summary>
    Private Shared Sub PintarCelda(e As DataGridViewCellFormattingEventArgs, rojo As Boolean, ambar As Boolean)
        If rojo Then
            e.CellStyle.ForeColor = Color.Firebrick
        ElseIf ambar Then
            e.CellStyle.ForeColor = Color.DarkOrange
        End If
    End Sub
End Class

' Lets an operator compare each treasury repository's stored balance with the sum of its ledger,
' list money writes flagged as suspicious for a date range and table, and see the audit trail
' behind a selected row. The constructor builds the screen, fills the table filter and reports
' since when trigger auditing exists. Consultar fills the two upper grids, and a selection change
' in either one feeds CargarEvidencia, which fills the bottom grid. Every DataSource assignment is
' followed by the Col, Ocultar and PintarRojo helpers, which skip absent columns because the
' column set comes from whatever each query returns. IgualarSaldoSeleccionado works on the current
' row of the balances grid, asks for a reason and an authorization, calls the API and then re-runs
' Consultar.
Partial Public Class AuditoriaDineroForm

    Public Sub New()
        Text = "Auditoria del motor de dinero"
        Width = 1500
        Height = 880
        MinimumSize = New Drawing.Size(1180, 720)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run first so the grids and the combo are placed and configured before
        ' they are filled or counted. The theme is applied last, after every control has been
        ' added.
        Construir()
        CargarTablas()
        MostrarInicioAuditoria()
        ConteoGrid.Mostrar(gridEvidencia, False)
        ConteoGrid.FijarTope(gridEvidencia, 500)
        ConteoGrid.FijarSustantivo(gridEvidencia, "movimientos")

        TemaVisual.AplicarTema(Me)
    End Sub

#Region "Construccion de la pantalla"

    Private Sub Construir()
        ' The query and balances panels are anchored to the top, the suspicious panel stretches
        ' both ways and the evidence panel is anchored to the bottom, so resizing the window grows
        ' the middle grid.
        Dim gbConsulta As New GroupBox With {.Text = "Que revisar", .Left = 16, .Top = 12, .Width = 1450, .Height = 96}
        gbConsulta.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbConsulta)

        UiHelpers.AgregarCampo(gbConsulta, "Desde", 20, 32, dtpDesde, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The default range runs from one month before today up to today.
        dtpDesde.Value = Date.Today.AddMonths(-1)

        UiHelpers.AgregarCampo(gbConsulta, "Hasta", 240, 32, dtpHasta, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHasta.Value = Date.Today

        UiHelpers.AgregarCampo(gbConsulta, "Tabla", 460, 32, cboTabla, 225, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboTabla.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 800, .Top = 30, .Width = 130, .Height = 30}
        AddHandler btnConsultar.Click, Sub() Consultar()
        gbConsulta.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Left = 942, .Top = 30, .Width = 130, .Height = 30}
        ' Prints whatever the suspicious grid holds, with the summary label as its subtitle.
        ' Before any query that is an empty grid.
        AddHandler btnImprimir.Click, Sub() modImpresionGrid.ImprimirGrid(gridSospechosas, "Auditoria del motor de dinero", lblResumen.Text, Nothing, Nothing)
        gbConsulta.Controls.Add(btnImprimir)

        btnIgualar.SetBounds(1084, 30, 200, 30)
        AddHandler btnIgualar.Click, Sub() IgualarSaldoSeleccionado()
        gbConsulta.Controls.Add(btnIgualar)

        lblInicio.SetBounds(20, 66, 1400, 20)
        lblInicio.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gbConsulta.Controls.Add(lblInicio)

        ' --- Saldos de tesoreria ---
        Dim gbSaldos As New GroupBox With {.Text = "Saldos de tesoreria: el saldo guardado contra la suma de su ledger", .Left = 16, .Top = 116, .Width = 1450, .Height = 216}
        gbSaldos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbSaldos)

        PrepararGrid(gridSaldos)
        gridSaldos.SetBounds(16, 26, 1418, 176)
        gridSaldos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The key is the hidden repositorio_id column. Before the first query that column does not
        ' exist, so ValorDe returns "" and CargarEvidencia clears the evidence grid.
        AddHandler gridSaldos.SelectionChanged, Sub() CargarEvidencia("tes_repositorios_financieros", ValorDe(gridSaldos, "repositorio_id"))
        gbSaldos.Controls.Add(gridSaldos)

        ' --- Escrituras que no deberian existir ---
        Dim gbSosp As New GroupBox With {.Text = "Escrituras que no deberian existir", .Left = 16, .Top = 340, .Width = 1450, .Height = 286}
        gbSosp.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbSosp)

        PrepararGrid(gridSospechosas)
        gridSospechosas.SetBounds(16, 26, 1418, 220)
        gridSospechosas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler gridSospechosas.SelectionChanged, Sub() CargarEvidenciaDeSospechosa()
        gbSosp.Controls.Add(gridSospechosas)

        lblResumen.SetBounds(16, 252, 1418, 20)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gbSosp.Controls.Add(lblResumen)

        ' --- Evidencia del renglon seleccionado ---
        Dim gbEvi As New GroupBox With {.Text = "Evidencia del renglon seleccionado: quien, desde que maquina y con que programa", .Left = 16, .Top = 634, .Width = 1450, .Height = 200}
        gbEvi.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbEvi)

        PrepararGrid(gridEvidencia)
        gridEvidencia.SetBounds(16, 26, 1418, 160)
        gridEvidencia.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gbEvi.Controls.Add(gridEvidencia)
    End Sub

    ''' <summary>
    ''' Read-only, single, full-row selection makes CurrentRow the one row the user picked, which
    ''' ValorDe and IgualarSaldoSeleccionado depend on. Setting the auto-size mode to None keeps the
    ''' widths that Col sets.
    ''' </summary>
    Private Sub PrepararGrid(grid As DataGridView)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

#End Region

    Private Sub CargarTablas()
        Dim dt As New DataTable()
        dt.Columns.Add("valor", GetType(String))
        dt.Columns.Add("etiqueta", GetType(String))
        ' The blank value labelled "(todas)" is what Consultar sends as the table filter when no
        ' specific table is chosen.
        dt.Rows.Add("", "(todas)")
        For Each tabla In AuditoriaDineroPos.Tablas
            dt.Rows.Add(tabla, tabla)
        Next
        cboTabla.DataSource = dt
        cboTabla.DisplayMember = "etiqueta"
        cboTabla.ValueMember = "valor"
    End Sub

    ' Desde que fecha hay auditoria por trigger. Un descuadre anterior a esa fecha puede
    ' no tener evidencia en la base, y el operador merece saberlo.
    Private Sub MostrarInicioAuditoria()
        Try
            Dim inicio = ClienteApi.ObtenerInicioAuditoriaDinero()
            If inicio.HasValue Then
                lblInicio.Text = "La auditoria por trigger registra desde el " & inicio.Value.ToString(FormatoPos.FormatoFechaHora) &
                    ". Un descuadre anterior a esa fecha puede no tener evidencia: los triggers todavia no existian."
            Else
                lblInicio.Text = "La auditoria por trigger no tiene ningun renglon todavia: se instala al arrancar el servidor y registra de ahi en adelante."
            End If
        Catch ex As Exception
            ' A failure here does not stop the form from opening. The reason is shown in the label
            ' instead.
            lblInicio.Text = "No se pudo consultar desde cuando hay auditoria: " & ex.Message
        End Try
    End Sub

#Region "Consulta"

    Private Sub Consultar()
        Try
            ' If the balances call throws, the suspicious grid and the summary keep their previous
            ' contents. The Finally block restores the cursor in every case.
            Cursor = Cursors.WaitCursor

            ' Primero: el descuadre mas grave y mas facil de ver.
            gridSaldos.DataSource = ClienteApi.ObtenerDescuadresTesoreria()
            FormatearSaldos()

            ' Despues: las escrituras que no deberian existir.
            Dim tabla = If(cboTabla.SelectedValue Is Nothing, "", cboTabla.SelectedValue.ToString())
            Dim dt = ClienteApi.ObtenerEscriturasSospechosasDinero(dtpDesde.Value, dtpHasta.Value, tabla)
            gridSospechosas.DataSource = dt
            FormatearSospechosas()

            ' The summary is built from the same DataTable the grid shows, not from the grid rows.
            Resumir(dt)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub FormatearSaldos()
        Col(gridSaldos, "codigo", "Codigo", 100)
        Col(gridSaldos, "nombre", "Repositorio", 240)
        Col(gridSaldos, "tipo", "Tipo", 110)
        Col(gridSaldos, "saldo_actual", "Saldo guardado", 130, numerica:=True)
        Col(gridSaldos, "saldo_calculado", "Segun el ledger", 130, numerica:=True)
        Col(gridSaldos, "diferencia", "Diferencia", 120, numerica:=True)
        Col(gridSaldos, "movimientos", "Movimientos", 100)
        Col(gridSaldos, "escrituras_manuales", "Escrituras manuales", 130)
        Col(gridSaldos, "ultimo_db_login", "Cuenta MySQL", 160)
        Col(gridSaldos, "ultimo_host", "Maquina", 140)
        Col(gridSaldos, "ultimo_so_usuario", "Usuario Windows", 130)
        Col(gridSaldos, "ultimo_programa", "Programa", 130)
        ' repositorio_id stays in the data, only hidden, because the evidence lookup and the
        ' balance match both read it.
        Ocultar(gridSaldos, "repositorio_id")
        Ocultar(gridSaldos, "ultima_manual")
        ' A row turns red when it has at least one manual write. A value that cannot be converted
        ' leaves the row uncoloured, because PintarRojo swallows the error.
        PintarRojo(gridSaldos, "escrituras_manuales", Function(v) Convert.ToInt64(v) > 0)
    End Sub

    Private Sub FormatearSospechosas()
        Col(gridSospechosas, "fecha", "Fecha", 150)
        Col(gridSospechosas, "motivo", "Por que aparece", 170)
        Col(gridSospechosas, "tabla", "Tabla", 200)
        Col(gridSospechosas, "operacion", "Operacion", 90)
        Col(gridSospechosas, "referencia", "Referencia", 200)
        Col(gridSospechosas, "campo", "Campo", 130)
        Col(gridSospechosas, "valor_anterior", "Antes", 120, numerica:=True)
        Col(gridSospechosas, "valor_nuevo", "Despues", 120, numerica:=True)
        Col(gridSospechosas, "delta", "Cambio", 120, numerica:=True)
        Col(gridSospechosas, "origen", "Origen", 90)
        Col(gridSospechosas, "usuario", "Usuario TELTAREL", 130)
        Col(gridSospechosas, "db_login", "Cuenta MySQL", 160)
        Col(gridSospechosas, "host_cliente", "Maquina", 140)
        Col(gridSospechosas, "so_usuario", "Usuario Windows", 130)
        Col(gridSospechosas, "programa", "Programa", 130)
        Ocultar(gridSospechosas, "registro_id")
        ' append_only is hidden but Resumir still counts it from the DataTable.
        Ocultar(gridSospechosas, "append_only")
        Ocultar(gridSospechosas, "usuario_id")
        Ocultar(gridSospechosas, "usuario_nombre")
        Ocultar(gridSospechosas, "pid_cliente")
        Ocultar(gridSospechosas, "conexion_id")
        PintarRojo(gridSospechosas, "origen", Function(v) v.ToString() = "MANUAL")
    End Sub

    ''' <summary>
    ''' Colours the whole row's text, not just the one cell. A missing column does nothing, null and
    ''' DBNull values are skipped, and an exception from the condition counts as false.
    ''' </summary>
    Private Sub PintarRojo(grid As DataGridView, columna As String, condicion As Func(Of Object, Boolean))
        If Not grid.Columns.Contains(columna) Then Exit Sub
        For Each fila As DataGridViewRow In grid.Rows
            Dim valor = fila.Cells(columna).Value
            If valor Is Nothing OrElse IsDBNull(valor) Then Continue For
            Try
                If condicion(valor) Then
                    fila.DefaultCellStyle.ForeColor = Drawing.Color.Firebrick
                End If
            Catch
            End Try
        Next
    End Sub

    ''' <summary>
    ''' For example, 120 rows with 30 whose origen is MANUAL and 5 with append_only = 1 give "120
    ''' escritura(s): 30 fuera de la aplicacion, 5 sobre un ledger...". An exception while counting
    ''' reaches Consultar's handler and is shown in a message box.
    ''' </summary>
    Private Sub Resumir(dt As DataTable)
        Dim manuales = dt.Rows.Cast(Of DataRow)().
            Count(Function(r) r("origen").ToString() = "MANUAL")
        Dim appendOnly = dt.Rows.Cast(Of DataRow)().
            Count(Function(r) Convert.ToInt32(r("append_only")) = 1)
        Dim texto = dt.Rows.Count & " escritura(s): " & manuales &
            " fuera de la aplicacion, " & appendOnly & " sobre un ledger que no deberia modificarse."
        ' A row count equal to the limit is taken as a sign that the result was cut off, so the
        ' operator is told to narrow the query.
        If dt.Rows.Count >= AuditoriaDineroPos.LimiteRenglones Then
            texto &= "  ATENCION: se alcanzo el tope de " & AuditoriaDineroPos.LimiteRenglones & " renglones, hay mas. Acorta el rango de fechas o filtra por tabla."
        End If
        lblResumen.Text = texto
    End Sub

#End Region

#Region "Igualar el saldo de una cuenta"

    ' Ajusta el saldo guardado de la cuenta seleccionada al valor del ledger, con un motivo
    ' y una autorizacion.
    Private Sub IgualarSaldoSeleccionado()
        ' Guards the case where nothing is selected or no query has run yet, since the
        ' repositorio_id column only exists after Consultar.
        If gridSaldos.CurrentRow Is Nothing OrElse Not gridSaldos.Columns.Contains("repositorio_id") Then
            MessageBox.Show(Me, "Consulta y elige arriba la cuenta descuadrada.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim fila = gridSaldos.CurrentRow
        Dim repositorioId = Convert.ToInt32(fila.Cells("repositorio_id").Value)
        Dim cuenta = Convert.ToString(fila.Cells("codigo").Value) & " " & Convert.ToString(fila.Cells("nombre").Value)
        ' Both balances are taken from the grid as they were at query time, not read again from
        ' the server.
        Dim saldoActual = Convert.ToDecimal(fila.Cells("saldo_actual").Value)
        Dim saldoCalculado = Convert.ToDecimal(fila.Cells("saldo_calculado").Value)

        Dim motivo = InputBox("Igualar el saldo de " & cuenta & vbCrLf &
            "  de " & FormatoPos.Moneda(saldoActual) & " a " & FormatoPos.Moneda(saldoCalculado) & " (la suma de sus movimientos)." & vbCrLf & vbCrLf &
            "Motivo (queda en la auditoria):", "Igualar saldo", "").Trim()
        ' Cancelling the InputBox also returns "", so a cancel and an empty reason both abort
        ' before any authorization is requested.
        If motivo = "" Then Exit Sub

        ' The before and after amounts are sent as invariant-culture strings, for example 1234.5
        ' becomes "1234.5", so the decimal separator does not depend on the machine's regional
        ' settings.
        Dim autorizacion = MotorAutorizacionesPos.SolicitarAutorizacion(
            True, "IGUALAR_SALDO_TESORERIA",
            "Igualar el saldo de " & cuenta & " de " & FormatoPos.Moneda(saldoActual) &
            " a " & FormatoPos.Moneda(saldoCalculado) & vbCrLf & "  motivo: " & motivo,
            Nothing, Nothing,
            "tes_repositorios_financieros", repositorioId.ToString(),
            saldoActual.ToString(Globalization.CultureInfo.InvariantCulture),
            saldoCalculado.ToString(Globalization.CultureInfo.InvariantCulture),
            "IGUALAR_SALDO_TESORERIA", Sesion.SucursalPrincipalID, False)
        ' If authorization is denied, no server call is made. The ficha from a granted
        ' authorization travels with the request.
        If Not autorizacion.Autorizado Then Exit Sub

        Try
            Dim resultado = ClienteApi.IgualarSaldoTesoreria(repositorioId,
                New AuditoriaDineroPos.IgualarSaldoRequestDTO With {
                    .Motivo = motivo, .UsuarioId = Sesion.UsuarioActualID, .Ficha = autorizacion.Ficha})
            ' Re-querying refreshes both grids with the balance after the change. The message then
            ' reports the before and after values returned by the API, not the ones from the grid.
            Consultar()
            MessageBox.Show(Me, resultado.Repositorio & ": saldo " & FormatoPos.Moneda(resultado.SaldoAntes) &
                " -> " & FormatoPos.Moneda(resultado.SaldoDespues) & ". Quedo en la auditoria.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se igualo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

#Region "Evidencia"

    Private Sub CargarEvidenciaDeSospechosa()
        ' A suspicious row carries its own table name and registro_id, so its evidence can come
        ' from any audited table. The balances grid, by contrast, always uses the repository
        ' table.
        CargarEvidencia(ValorDe(gridSospechosas, "tabla"), ValorDe(gridSospechosas, "registro_id"))
    End Sub

    ''' <summary>
    ''' If either key is blank, the grid is cleared instead of querying. On an error the grid is
    ''' cleared and the reason replaces the summary text in lblResumen.
    ''' </summary>
    Private Sub CargarEvidencia(tabla As String, registroId As String)
        If String.IsNullOrWhiteSpace(tabla) OrElse String.IsNullOrWhiteSpace(registroId) Then
            gridEvidencia.DataSource = Nothing
            Exit Sub
        End If
        Try
            gridEvidencia.DataSource = ClienteApi.ObtenerEvidenciaDinero(tabla, registroId)
            Col(gridEvidencia, "fecha", "Fecha", 150)
            Col(gridEvidencia, "operacion", "Operacion", 90)
            Col(gridEvidencia, "campo", "Campo", 130)
            Col(gridEvidencia, "valor_anterior", "Antes", 120, numerica:=True)
            Col(gridEvidencia, "valor_nuevo", "Despues", 120, numerica:=True)
            Col(gridEvidencia, "origen", "Origen", 90)
            Col(gridEvidencia, "usuario", "Usuario TELTAREL", 130)
            Col(gridEvidencia, "usuario_nombre", "Nombre", 150)
            Col(gridEvidencia, "db_login", "Cuenta MySQL", 160)
            Col(gridEvidencia, "host_cliente", "Maquina", 140)
            Col(gridEvidencia, "so_usuario", "Usuario Windows", 130)
            Col(gridEvidencia, "programa", "Programa", 130)
            Col(gridEvidencia, "pid_cliente", "PID", 70)
            Ocultar(gridEvidencia, "usuario_id")
            Ocultar(gridEvidencia, "conexion_id")
            ' As in the suspicious grid, evidence rows written outside the application are shown
            ' in red.
            PintarRojo(gridEvidencia, "origen", Function(v) v.ToString() = "MANUAL")
        Catch ex As Exception
            gridEvidencia.DataSource = Nothing
            lblResumen.Text = "No se pudo cargar la evidencia: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Reads from the bound DataRowView rather than from the grid cell, so it also works for hidden
    ''' columns. It returns "" when there is no current row, the row is not bound to a DataRow, the
    ''' column is absent, or the value is DBNull.
    ''' </summary>
    Private Function ValorDe(grid As DataGridView, columna As String) As String
        If grid.CurrentRow Is Nothing Then Return ""
        Dim fila = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing OrElse Not fila.Row.Table.Columns.Contains(columna) Then Return ""
        Dim v = fila.Row(columna)
        Return If(IsDBNull(v), "", v.ToString())
    End Function

    ''' <summary>
    ''' Ignores a column the query did not return. Numeric columns get the shared grid number format
    ''' and right alignment.
    ''' </summary>
    Private Sub Col(grid As DataGridView, nombre As String, encabezado As String, ancho As Integer, Optional numerica As Boolean = False)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
            If numerica Then
                grid.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        End If
    End Sub

    ''' <summary>
    ''' Like Col, this does nothing when the column is absent.
    ''' </summary>
    Private Sub Ocultar(grid As DataGridView, nombre As String)
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).Visible = False
    End Sub

#End Region

End Class

''' <summary>
''' Lists stock rows whose stored quantity disagrees with the kardex, shows the trigger-recorded
''' history of the selected row, and lets a permitted user post a compensating adjustment. The
''' constructor builds the controls, loads the warehouse choices and shows since when trigger
''' auditing has recorded, but runs no discrepancy query until Consultar is clicked. Consultar binds
''' the discrepancy grid, formats it, writes the summary and loads evidence for the current row.
''' Selection changes reload that evidence, and Recomponer works on the same current row and then
''' calls Consultar again. lblResumen is shared by the summary, evidence-load errors and the print
''' subtitle.
''' </summary>
Public Class AuditoriaExistenciasForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox()
    ''' <summary>
    ''' Its state is sent as the second argument of the discrepancy query; the rows it adds have a
    ''' null existencia_kardex, which Recomponer refuses to adjust.
    ''' </summary>
    Private ReadOnly chkSinKardex As New CheckBox() With {.Text = "Incluir filas sin kardex (semilla de importacion)", .AutoSize = True}
    Private ReadOnly txtMotivo As New TextBox()
    Private ReadOnly gridDescuadres As New DataGridView()
    Private ReadOnly gridEvidencia As New DataGridView()
    ''' <summary>
    ''' Holds the row summary, but an evidence-load failure overwrites it, and its current text is
    ''' copied into the print subtitle.
    ''' </summary>
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Width = 900, .Height = 20}
    Private ReadOnly lblInicio As New Label() With {.AutoSize = False, .Width = 900, .Height = 20, .ForeColor = Drawing.Color.DimGray}
    Private ReadOnly btnRecomponer As New Button() With {.Text = "Recomponer saldo...", .Width = 190, .Height = 34}

    Public Sub New()
        Me.Text = "Auditoria de existencias"
        Me.Width = 1500
        Me.Height = 880
        Me.MinimumSize = New Drawing.Size(1180, 700)
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Construir must run first so the combo and grids are placed and configured before they
        ' are filled or passed to ConteoGrid.
        Construir()
        CargarAlmacenes()
        MostrarInicioAuditoria()
        ConteoGrid.Mostrar(gridEvidencia, False)
        ConteoGrid.FijarTope(gridEvidencia, 500)
        ConteoGrid.FijarSustantivo(gridEvidencia, "movimientos")
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grupoQue As New GroupBox() With {.Text = "Que revisar", .Left = 16, .Top = 12, .Width = 1450, .Height = 96}
        grupoQue.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(grupoQue)
        UiHelpers.AgregarCampo(grupoQue, "Almacen", 20, 32, cboAlmacen, 320, 24, 95, Nothing)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        chkSinKardex.Location = New Drawing.Point(480, 36)
        grupoQue.Controls.Add(chkSinKardex)
        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 900, .Top = 30, .Width = 130, .Height = 30}
        AddHandler btnConsultar.Click, AddressOf Consultar
        grupoQue.Controls.Add(btnConsultar)
        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 1042, .Top = 30, .Width = 130, .Height = 30}
        ' The subtitle is built at click time, so the printout carries the warehouse and summary
        ' shown at that moment.
        AddHandler btnImprimir.Click, Sub() ImprimirGrid(gridDescuadres, "Auditoria de existencias", SubtituloActual(), Nothing, Nothing)
        grupoQue.Controls.Add(btnImprimir)
        'Fecha de inicio de la auditoria: lectura honesta. Un descuadre
        'anterior no tiene evidencia porque los triggers todavia no existian.
        lblInicio.Location = New Drawing.Point(20, 66)
        lblInicio.Width = 1400
        lblInicio.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupoQue.Controls.Add(lblInicio)

        Dim grupoDesc As New GroupBox() With {.Text = "Descuadres: el saldo contra el kardex", .Left = 16, .Top = 116, .Width = 1450, .Height = 396}
        grupoDesc.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(grupoDesc)
        PrepararGrid(gridDescuadres)
        gridDescuadres.SetBounds(16, 26, 1418, 330)
        gridDescuadres.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Fires on every row change, including the rebinding in Consultar, so the evidence grid
        ' follows the highlighted discrepancy.
        AddHandler gridDescuadres.SelectionChanged, AddressOf CargarEvidenciaDeSeleccion
        grupoDesc.Controls.Add(gridDescuadres)
        lblResumen.Location = New Drawing.Point(16, 362)
        lblResumen.Width = 1418
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grupoDesc.Controls.Add(lblResumen)

        Dim grupoEvid As New GroupBox() With {.Text = "Evidencia: lo que los triggers vieron sobre la fila seleccionada", .Left = 16, .Top = 520, .Width = 1450, .Height = 246}
        grupoEvid.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(grupoEvid)
        PrepararGrid(gridEvidencia)
        gridEvidencia.SetBounds(16, 26, 1418, 206)
        gridEvidencia.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grupoEvid.Controls.Add(gridEvidencia)

        Dim grupoRecomp As New GroupBox() With {.Text = "Recomponer el saldo dejando el ajuste que lo justifica", .Left = 16, .Top = 774, .Width = 1450, .Height = 74}
        grupoRecomp.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(grupoRecomp)
        UiHelpers.AgregarCampo(grupoRecomp, "Motivo", 20, 30, txtMotivo, 900, 24, 95, Nothing)
        txtMotivo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        btnRecomponer.Location = New Drawing.Point(1240, 26)
        btnRecomponer.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnRecomponer.Click, AddressOf Recomponer
        grupoRecomp.Controls.Add(btnRecomponer)
        ' Visibility is fixed once, when the form is built, from the session permission; the
        ' motive box is shown or hidden together with the button.
        btnRecomponer.Visible = Sesion.TienePermiso("invAuditoriaRecomponer")
        txtMotivo.Visible = btnRecomponer.Visible
    End Sub

    ''' <summary>
    ''' Read-only, single, full-row selection keeps CurrentRow pointing at exactly one discrepancy;
    ''' turning off auto-size lets the widths set by Col stand.
    ''' </summary>
    Private Sub PrepararGrid(grid As DataGridView)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    Private Sub CargarAlmacenes()
        Dim fuente = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each fila As DataRow In fuente.Rows
            dt.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString() & " (" & fila("codigo").ToString() & ")")
        Next
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        Dim todos = dt.NewRow()
        todos("id") = DBNull.Value
        todos("etiqueta") = "(todos)"
        dt.Rows.InsertAt(todos, 0)
        cboAlmacen.DataSource = dt
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Three outcomes: the first audit timestamp, a note that no audit rows exist yet, or the
    ''' exception text. A failure only changes the label and does not stop the form from opening.
    ''' </summary>
    Private Sub MostrarInicioAuditoria()
        Try
            Dim inicio = ClienteApi.ObtenerInicioAuditoriaExistencias()
            If inicio.HasValue Then
                lblInicio.Text = "La auditoria por trigger registra desde el " & inicio.Value.ToString(FormatoPos.FormatoFechaHora) & ". Un descuadre anterior a esa fecha puede no tener evidencia: los triggers todavia no existian."
            Else
                lblInicio.Text = "La auditoria por trigger no tiene ningun renglon todavia: se instala al arrancar el servidor y registra de ahi en adelante."
            End If
        Catch ex As Exception
            lblInicio.Text = "No se pudo consultar desde cuando hay auditoria: " & ex.Message
        End Try
    End Sub

    Private Function AlmacenSeleccionado() As Integer?
        If cboAlmacen.SelectedValue Is Nothing OrElse IsDBNull(cboAlmacen.SelectedValue) Then Return Nothing
        Return CInt(cboAlmacen.SelectedValue)
    End Function

    ''' <summary>
    ''' The order matters: bind, then name and width the columns, then summarise, then reload
    ''' evidence because the current row may have changed. Errors go to a message box, and the
    ''' cursor is restored in Finally either way.
    ''' </summary>
    Private Sub Consultar()
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim dt = ClienteApi.ObtenerDescuadresExistencia(AlmacenSeleccionado(), chkSinKardex.Checked)
            gridDescuadres.DataSource = dt
            FormatearDescuadres()
            ResumirDescuadres(dt)
            CargarEvidenciaDeSeleccion()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Col and Ocultar skip absent columns, so a result set missing some fields still displays. The
    ''' id columns are hidden but stay bound, because FilaSeleccionada reads them.
    ''' </summary>
    Private Sub FormatearDescuadres()
        Col(gridDescuadres, "codigo", "Codigo", 110)
        Col(gridDescuadres, "descripcion", "Articulo", 260)
        Col(gridDescuadres, "almacen", "Almacen", 160)
        Col(gridDescuadres, "existencia", "Existencia", 100, True)
        Col(gridDescuadres, "existencia_kardex", "Segun kardex", 110, True)
        Col(gridDescuadres, "diferencia", "Diferencia", 100, True)
        Col(gridDescuadres, "ultimo_movimiento", "Ultimo movimiento", 140)
        Col(gridDescuadres, "ultimo_documento", "Documento", 90)
        Col(gridDescuadres, "updated_at", "Fila tocada", 140)
        Col(gridDescuadres, "eventos_manuales", "Escrituras manuales", 130)
        Col(gridDescuadres, "ultima_manipulacion", "Ultima manual", 140)
        Col(gridDescuadres, "ultimo_db_login", "Cuenta MySQL", 170)
        Col(gridDescuadres, "ultimo_host", "Maquina", 150)
        Col(gridDescuadres, "ultimo_so_usuario", "Usuario Windows", 140)
        Col(gridDescuadres, "ultimo_programa", "Programa", 140)
        Ocultar(gridDescuadres, "articulo_id")
        Ocultar(gridDescuadres, "almacen_id")
        ' A null or DBNull count is treated as no manual writes; only a count above zero turns the
        ' row red.
        For Each renglon As DataGridViewRow In gridDescuadres.Rows
            Dim eventos = renglon.Cells("eventos_manuales").Value
            If eventos IsNot Nothing AndAlso Not IsDBNull(eventos) AndAlso Convert.ToInt32(eventos) > 0 Then
                renglon.DefaultCellStyle.ForeColor = Drawing.Color.Firebrick
            End If
        Next
    End Sub

    Private Sub ResumirDescuadres(dt As DataTable)
        ' Uses the same above-zero rule as the red rows, so the count matches the highlighted
        ' rows.
        Dim conManuales As Integer = dt.Rows.Cast(Of DataRow)().Count(Function(r) Not IsDBNull(r("eventos_manuales")) AndAlso Convert.ToInt32(r("eventos_manuales")) > 0)
        Dim texto = dt.Rows.Count & " fila(s); " & conManuales & " con escrituras manuales registradas."
        'Captura-cero: que llegar al tope no se lea como "solo son N".
        If dt.Rows.Count >= 1000 Then
            texto &= "  ATENCION: se alcanzo el tope de " & 1000 & " renglones, hay mas. Filtra por almacen para verlos todos."
        End If
        lblResumen.Text = texto
    End Sub

    ''' <summary>
    ''' With no current row the evidence grid is cleared without calling the API. On an API error
    ''' the grid is cleared and the message replaces the summary in lblResumen.
    ''' </summary>
    Private Sub CargarEvidenciaDeSeleccion()
        Dim seleccion = FilaSeleccionada()
        If seleccion Is Nothing Then
            gridEvidencia.DataSource = Nothing
            Return
        End If
        Try
            Dim dt = ClienteApi.ObtenerEvidenciaExistencia(Convert.ToInt32(seleccion("articulo_id")), Convert.ToInt32(seleccion("almacen_id")))
            gridEvidencia.DataSource = dt
            Col(gridEvidencia, "fecha", "Fecha", 150)
            Col(gridEvidencia, "operacion", "Operacion", 90)
            Col(gridEvidencia, "origen", "Origen", 120)
            Col(gridEvidencia, "existencia_anterior", "Antes", 100, True)
            Col(gridEvidencia, "existencia_nueva", "Despues", 100, True)
            Col(gridEvidencia, "delta", "Cambio", 100, True)
            Col(gridEvidencia, "usuario", "Usuario TELTAREL", 130)
            Col(gridEvidencia, "usuario_nombre", "Nombre", 160)
            Col(gridEvidencia, "db_login", "Cuenta MySQL", 170)
            Col(gridEvidencia, "host_cliente", "Maquina", 150)
            Col(gridEvidencia, "so_usuario", "Usuario Windows", 140)
            Col(gridEvidencia, "programa", "Programa", 140)
            Col(gridEvidencia, "pid_cliente", "PID", 70)
            Col(gridEvidencia, "conexion_id", "Conexion", 80)
            Ocultar(gridEvidencia, "usuario_id")
            Ocultar(gridEvidencia, "apartado_anterior")
            Ocultar(gridEvidencia, "apartado_nuevo")
            'Un MANUAL es el culpable: la sesion de un DBA sobre la tabla de inventario.
            For Each renglon As DataGridViewRow In gridEvidencia.Rows
                Dim origen = renglon.Cells("origen").Value
                ' The comparison is exact and case-sensitive, so only the literal value MANUAL is
                ' highlighted.
                If origen IsNot Nothing AndAlso Not IsDBNull(origen) AndAlso origen.ToString() = "MANUAL" Then
                    renglon.DefaultCellStyle.ForeColor = Drawing.Color.Firebrick
                End If
            Next
        Catch ex As Exception
            gridEvidencia.DataSource = Nothing
            lblResumen.Text = "No se pudo cargar la evidencia: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no current row or the row is not bound to a DataRowView, and
    ''' every caller treats that as no selection.
    ''' </summary>
    Private Function FilaSeleccionada() As DataRow
        If gridDescuadres.CurrentRow Is Nothing Then Return Nothing
        Dim vista = TryCast(gridDescuadres.CurrentRow.DataBoundItem, DataRowView)
        Return If(vista Is Nothing, Nothing, vista.Row)
    End Function

    Private Sub Recomponer()
        Dim seleccion = FilaSeleccionada()
        If seleccion Is Nothing Then
            MessageBox.Show("Selecciona el renglon que quieres recomponer.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim existencia As Decimal = Convert.ToDecimal(seleccion("existencia"))
        ' Rows without kardex come only from the import-seed option and have no target balance, so
        ' they are sent to initial load or physical count instead.
        If IsDBNull(seleccion("existencia_kardex")) Then
            MessageBox.Show("Este renglon no tiene kardex contra que recomponerse (es semilla de importacion)." & vbCrLf &
                            "Para fijarle un saldo usa carga inicial o un inventario fisico.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim enKardex As Decimal = Convert.ToDecimal(seleccion("existencia_kardex"))
        ' The direction comes from the sign of the difference: existencia 8 against kardex 10
        ' gives 2 de ENTRADA, and 12 against 10 gives 2 de SALIDA. An equal pair shows 0 de
        ' SALIDA. The default button is No, so pressing Enter cancels.
        If MessageBox.Show("Se va a generar un ajuste de inventario para el articulo " & seleccion("codigo").ToString() & " (" & seleccion("descripcion").ToString() & ")" & vbCrLf &
                           "en el almacen " & seleccion("almacen").ToString() & "." & vbCrLf & vbCrLf &
                           "Existencia actual: " & FormatoPos.Moneda(existencia) & vbCrLf &
                           "Segun el kardex:   " & FormatoPos.Moneda(enKardex) & vbCrLf &
                           "Movimiento a generar: " & FormatoPos.Moneda(Math.Abs(existencia - enKardex)) & If(existencia < enKardex, " de ENTRADA", " de SALIDA") & vbCrLf & vbCrLf &
                           "Queda un documento con folio y su renglon en el kardex. ¿Continuar?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Me.Cursor = Cursors.WaitCursor
            ' The server gets only article, warehouse, user and the trimmed motive, which may be
            ' empty. The balance shown in the dialog is not sent.
            Dim resultado = ClienteApi.RecomponerExistencia(Convert.ToInt32(seleccion("articulo_id")), Convert.ToInt32(seleccion("almacen_id")), Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            MessageBox.Show(resultado.Mensaje, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Clear()
            ' Requerying refreshes the grid after the adjustment and clears the motive for the
            ' next row.
            Consultar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Function SubtituloActual() As String
        Dim almacen As String = "(todos)"
        Dim vista = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If vista IsNot Nothing AndAlso Not IsDBNull(vista("etiqueta")) Then almacen = vista("etiqueta").ToString()
        Return "Almacen: " & almacen & "   " & lblResumen.Text
    End Function

    ''' <summary>
    ''' Names that are not in the grid are ignored. Numeric columns get the shared grid number
    ''' format and right alignment.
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

    Private Sub Ocultar(grid As DataGridView, nombre As String)
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).Visible = False
    End Sub

End Class

''' <summary>
''' Lists stock rows whose stored quantity disagrees with the quantity rebuilt from the kardex,
''' shows the trigger-recorded write history of the selected row, and lets a user with permission
''' post an adjustment that brings the balance back to the kardex figure. Consultar fetches the rows
''' for the chosen warehouse and the seed-row flag, binds them, formats them, summarizes them and
''' then loads evidence for the current row. After that, every change of the current row reloads the
''' evidence. Recomponer works on that same current row, asks for confirmation, calls the server and
''' then runs Consultar again. lblResumen is shared state: it holds the summary, evidence load
''' errors and part of the print subtitle.
''' </summary>
Public Class AuditoriaExistenciasForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox
    ''' <summary>
    ''' Rows included through this option have DBNull in existencia_kardex, and Recomponer refuses
    ''' to act on them.
    ''' </summary>
    Private ReadOnly chkSinKardex As New CheckBox With {.Text = "Incluir filas sin kardex (semilla de importacion)", .AutoSize = True}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly gridDescuadres As New DataGridView
    Private ReadOnly gridEvidencia As New DataGridView
    ''' <summary>
    ''' Holds the query summary, but CargarEvidenciaDeSeleccion overwrites it with its error
    ''' message, and the print subtitle copies whatever text it holds at print time.
    ''' </summary>
    Private ReadOnly lblResumen As New Label With {.AutoSize = False, .Width = 900, .Height = 20}
    Private ReadOnly lblInicio As New Label With {.AutoSize = False, .Width = 900, .Height = 20, .ForeColor = Color.DimGray}
    Private ReadOnly btnRecomponer As New Button With {.Text = "Recomponer saldo...", .Width = 190, .Height = 34}

    ''' <summary>
    ''' The form opens with both grids empty; nothing is queried until the user presses Consultar.
    ''' </summary>
    Public Sub New()
        Text = "Auditoria de existencias"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1180, 700)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarAlmacenes()
        MostrarInicioAuditoria()
        ConteoGrid.Mostrar(gridEvidencia, False)
        ConteoGrid.FijarTope(gridEvidencia, 500)
        ConteoGrid.FijarSustantivo(gridEvidencia, "movimientos")
        ' The theme is applied last, so it reaches every control that Construir created.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' ----- Filtros -----
        Dim gbFiltros As New GroupBox With {.Text = "Que revisar", .Left = 16, .Top = 12, .Width = 1450, .Height = 96}
        gbFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbFiltros)
        UiHelpers.AgregarCampo(gbFiltros, "Almacen", 20, 32, cboAlmacen, 320, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        chkSinKardex.Location = New Point(480, 36)
        gbFiltros.Controls.Add(chkSinKardex)

        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 900, .Top = 30, .Width = 130, .Height = 30}
        AddHandler btnConsultar.Click, Sub() Consultar()
        gbFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button With {.Text = "Imprimir...", .Left = 1042, .Top = 30, .Width = 130, .Height = 30}
        AddHandler btnImprimir.Click,
            Sub()
                ' Only the discrepancies grid is printed, and the subtitle is built at click time
                ' so it reflects the current warehouse and summary.
                modImpresionGrid.ImprimirGrid(gridDescuadres, "Auditoria de existencias", SubtituloActual(), Nothing, Nothing)
            End Sub
        gbFiltros.Controls.Add(btnImprimir)

        lblInicio.Location = New Point(20, 66)
        lblInicio.Width = 1400
        lblInicio.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gbFiltros.Controls.Add(lblInicio)

        ' ----- Descuadres -----
        Dim gbDesc As New GroupBox With {.Text = "Descuadres: el saldo contra el kardex", .Left = 16, .Top = 116, .Width = 1450, .Height = 396}
        gbDesc.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbDesc)
        PrepararGrid(gridDescuadres)
        gridDescuadres.SetBounds(16, 26, 1418, 330)
        gridDescuadres.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Every change of the current row makes one server call for its evidence.
        AddHandler gridDescuadres.SelectionChanged, Sub() CargarEvidenciaDeSeleccion()
        gbDesc.Controls.Add(gridDescuadres)
        lblResumen.Location = New Point(16, 362)
        lblResumen.Width = 1418
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gbDesc.Controls.Add(lblResumen)

        ' ----- Evidencia -----
        Dim gbEvid As New GroupBox With {.Text = "Evidencia: lo que los triggers vieron sobre la fila seleccionada", .Left = 16, .Top = 520, .Width = 1450, .Height = 246}
        gbEvid.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbEvid)
        PrepararGrid(gridEvidencia)
        gridEvidencia.SetBounds(16, 26, 1418, 206)
        gridEvidencia.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gbEvid.Controls.Add(gridEvidencia)

        ' ----- Recomponer -----
        Dim gbRec As New GroupBox With {.Text = "Recomponer el saldo dejando el ajuste que lo justifica", .Left = 16, .Top = 774, .Width = 1450, .Height = 74}
        gbRec.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(gbRec)
        UiHelpers.AgregarCampo(gbRec, "Motivo", 20, 30, txtMotivo, 900, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        txtMotivo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        btnRecomponer.Location = New Point(1240, 26)
        btnRecomponer.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnRecomponer.Click, Sub() Recomponer()
        gbRec.Controls.Add(btnRecomponer)
        ' Without the permission, both the button and the motive box are hidden, but their group
        ' box stays on the form.
        btnRecomponer.Visible = Sesion.TienePermiso("invAuditoriaRecomponer")
        txtMotivo.Visible = btnRecomponer.Visible
    End Sub

    ''' <summary>
    ''' Read-only, single, full-row selection keeps exactly one CurrentRow, and FilaSeleccionada
    ''' relies on that row.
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
        ' Each catalog row must have id, nombre and codigo; the label becomes "nombre (codigo)".
        Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each r As DataRow In catalogo.Rows
            dt.Rows.Add(CInt(r("id")), r("nombre").ToString() & " (" & r("codigo").ToString() & ")")
        Next
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        Dim fila = dt.NewRow()
        fila("id") = DBNull.Value
        fila("etiqueta") = "(todos)"
        dt.Rows.InsertAt(fila, 0)
        cboAlmacen.DataSource = dt
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    ''' <summary>Pregunta desde cuando hay evidencia para que el auditor sepa el horizonte real.</summary>
    Private Sub MostrarInicioAuditoria()
        ' A failure here only changes the label text; the form still opens.
        Try
            Dim inicio = ClienteApi.ObtenerInicioAuditoriaExistencias()
            If inicio.HasValue Then
                lblInicio.Text = "La auditoria por trigger registra desde el " & inicio.Value.ToString(FormatoPos.FormatoFechaHora) &
                                 ". Un descuadre anterior a esa fecha puede no tener evidencia: los triggers todavia no existian."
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

    Private Sub Consultar()
        Try
            Cursor = Cursors.WaitCursor
            Dim dt = ClienteApi.ObtenerDescuadresExistencia(AlmacenSeleccionado(), chkSinKardex.Checked)
            gridDescuadres.DataSource = dt
            FormatearDescuadres()
            ResumirDescuadres(dt)
            ' Rebinding changes which row is current, so the evidence is reloaded explicitly, or
            ' cleared when the result has no rows.
            CargarEvidenciaDeSeleccion()
        Catch ex As Exception
            ' On error the grid keeps the data from the previous query.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub FormatearDescuadres()
        ' Col and Ocultar skip columns that are absent, so a result without one of these columns
        ' does not throw.
        Col(gridDescuadres, "codigo", "Codigo", 110, False)
        Col(gridDescuadres, "descripcion", "Articulo", 260, False)
        Col(gridDescuadres, "almacen", "Almacen", 160, False)
        Col(gridDescuadres, "existencia", "Existencia", 100, True)
        Col(gridDescuadres, "existencia_kardex", "Segun kardex", 110, True)
        Col(gridDescuadres, "diferencia", "Diferencia", 100, True)
        Col(gridDescuadres, "ultimo_movimiento", "Ultimo movimiento", 140, False)
        Col(gridDescuadres, "ultimo_documento", "Documento", 90, False)
        Col(gridDescuadres, "updated_at", "Fila tocada", 140, False)
        Col(gridDescuadres, "eventos_manuales", "Escrituras manuales", 130, False)
        Col(gridDescuadres, "ultima_manipulacion", "Ultima manual", 140, False)
        Col(gridDescuadres, "ultimo_db_login", "Cuenta MySQL", 170, False)
        Col(gridDescuadres, "ultimo_host", "Maquina", 150, False)
        Col(gridDescuadres, "ultimo_so_usuario", "Usuario Windows", 140, False)
        Col(gridDescuadres, "ultimo_programa", "Programa", 140, False)
        ' The ids stay in the bound DataRow even while hidden; evidence loading and Recomponer
        ' read them from there.
        Ocultar(gridDescuadres, "articulo_id")
        Ocultar(gridDescuadres, "almacen_id")

        ' Una fila con escrituras manuales es la mas sospechosa: se remarca.
        For Each fila As DataGridViewRow In gridDescuadres.Rows
            Dim valor = fila.Cells("eventos_manuales").Value
            ' DBNull, Nothing or zero all leave the row in the default color.
            If valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso CInt(valor) > 0 Then
                fila.DefaultCellStyle.ForeColor = Color.Firebrick
            End If
        Next
    End Sub

    Private Sub ResumirDescuadres(dt As DataTable)
        ' Uses the same rule as the red highlight (a non-null count above zero), so the number
        ' shown here matches the red rows.
        Dim manuales = dt.Rows.Cast(Of DataRow)().Count(
            Function(r) Not IsDBNull(r("eventos_manuales")) AndAlso CInt(r("eventos_manuales")) > 0)
        Dim resumen = dt.Rows.Count & " fila(s); " & manuales & " con escrituras manuales registradas."
        ' A result whose size reaches the limit is treated as truncated; with exactly
        ' LimiteDescuadres rows the warning still appears, because the count alone cannot tell a
        ' full page from a complete result.
        If dt.Rows.Count >= AuditoriaExistenciasPos.LimiteDescuadres Then
            resumen &= "  ATENCION: se alcanzo el tope de " & AuditoriaExistenciasPos.LimiteDescuadres & " renglones, hay mas. Filtra por almacen para verlos todos."
        End If
        lblResumen.Text = resumen
    End Sub

    Private Sub CargarEvidenciaDeSeleccion()
        Dim fila = FilaSeleccionada()
        ' With no current row, stale evidence from the previous selection is cleared.
        If fila Is Nothing Then
            gridEvidencia.DataSource = Nothing
            Return
        End If
        Try
            ' CInt fails on a null id, and that failure lands in the Catch below like a server
            ' error.
            Dim dt = ClienteApi.ObtenerEvidenciaExistencia(CInt(fila("articulo_id")), CInt(fila("almacen_id")))
            gridEvidencia.DataSource = dt
            Col(gridEvidencia, "fecha", "Fecha", 150, False)
            Col(gridEvidencia, "operacion", "Operacion", 90, False)
            Col(gridEvidencia, "origen", "Origen", 120, False)
            Col(gridEvidencia, "existencia_anterior", "Antes", 100, True)
            Col(gridEvidencia, "existencia_nueva", "Despues", 100, True)
            Col(gridEvidencia, "delta", "Cambio", 100, True)
            Col(gridEvidencia, "usuario", "Usuario TELTAREL", 130, False)
            Col(gridEvidencia, "usuario_nombre", "Nombre", 160, False)
            Col(gridEvidencia, "db_login", "Cuenta MySQL", 170, False)
            Col(gridEvidencia, "host_cliente", "Maquina", 150, False)
            Col(gridEvidencia, "so_usuario", "Usuario Windows", 140, False)
            Col(gridEvidencia, "programa", "Programa", 140, False)
            Col(gridEvidencia, "pid_cliente", "PID", 70, False)
            Col(gridEvidencia, "conexion_id", "Conexion", 80, False)
            Ocultar(gridEvidencia, "usuario_id")
            Ocultar(gridEvidencia, "apartado_anterior")
            Ocultar(gridEvidencia, "apartado_nuevo")

            ' Un cambio MANUAL en una fila SERVIDOR es lo mas llamativo.
            For Each f As DataGridViewRow In gridEvidencia.Rows
                Dim origen = f.Cells("origen").Value
                ' The comparison is an exact, case-sensitive match on the text "MANUAL".
                If origen IsNot Nothing AndAlso Not IsDBNull(origen) AndAlso origen.ToString() = "MANUAL" Then
                    f.DefaultCellStyle.ForeColor = Color.Firebrick
                End If
            Next
        Catch ex As Exception
            gridEvidencia.DataSource = Nothing
            ' The error replaces the summary text until the next Consultar.
            lblResumen.Text = "No se pudo cargar la evidencia: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the DataRow behind the current grid row, or Nothing when there is no current row or
    ''' the row is not bound through a DataRowView.
    ''' </summary>
    Private Function FilaSeleccionada() As DataRow
        If gridDescuadres.CurrentRow Is Nothing Then Return Nothing
        Dim vista = TryCast(gridDescuadres.CurrentRow.DataBoundItem, DataRowView)
        Return If(vista Is Nothing, Nothing, vista.Row)
    End Function

    Private Sub Recomponer()
        Dim fila = FilaSeleccionada()
        If fila Is Nothing Then
            MessageBox.Show("Selecciona el renglon que quieres recomponer.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' existencia is read before the kardex check, so a null value there throws here rather
        ' than showing the message below.
        Dim actual = CDec(fila("existencia"))
        ' Such rows appear only when chkSinKardex was checked at query time.
        If IsDBNull(fila("existencia_kardex")) Then
            MessageBox.Show("Este renglon no tiene kardex contra que recomponerse (es semilla de importacion)." & vbCrLf &
                            "Para fijarle un saldo usa carga inicial o un inventario fisico.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim segunKardex = CDec(fila("existencia_kardex"))

        ' The direction comes from comparing the two values: an actual of 8 against a kardex of 10
        ' gives an ENTRADA of 2, and 12 against 10 gives a SALIDA of 2. The default button is No.
        Dim confirmacion = MessageBox.Show(
            "Se va a generar un ajuste de inventario para el articulo " & fila("codigo").ToString() & " (" & fila("descripcion").ToString() & ")" & vbCrLf &
            "en el almacen " & fila("almacen").ToString() & "." & vbCrLf & vbCrLf &
            "Existencia actual: " & FormatoPos.Moneda(actual) & vbCrLf &
            "Segun el kardex:   " & FormatoPos.Moneda(segunKardex) & vbCrLf &
            "Movimiento a generar: " & FormatoPos.Moneda(Math.Abs(actual - segunKardex)) &
                If(actual < segunKardex, " de ENTRADA", " de SALIDA") & vbCrLf & vbCrLf &
            "Queda un documento con folio y su renglon en el kardex. ¿Continuar?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Return

        Try
            Cursor = Cursors.WaitCursor
            ' Only the ids, the user and the trimmed motive are sent, with no quantity; the amount
            ' shown in the dialog is computed on this side only. An empty motive is passed as is.
            Dim accion = ClienteApi.RecomponerExistencia(CInt(fila("articulo_id")), CInt(fila("almacen_id")),
                                                         Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            MessageBox.Show(accion.Mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Clear()
            ' Re-querying refreshes the grid, so the recomposed row shows its new state or drops
            ' out of the list.
            Consultar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Function SubtituloActual() As String
        Dim almacen = "(todos)"
        Dim vista = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If vista IsNot Nothing AndAlso Not IsDBNull(vista("etiqueta")) Then almacen = vista("etiqueta").ToString()
        ' Because lblResumen is included, a print made after an evidence error carries that error
        ' text.
        Return "Almacen: " & almacen & "   " & lblResumen.Text
    End Function

    Private Sub Col(grid As DataGridView, nombre As String, encabezado As String, ancho As Integer,
                    Optional numerica As Boolean = False)
        If Not grid.Columns.Contains(nombre) Then Return
        grid.Columns(nombre).HeaderText = encabezado
        grid.Columns(nombre).Width = ancho
        If numerica Then
            ' Numeric columns get the shared grid format and are right-aligned; other columns keep
            ' their defaults.
            grid.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
    End Sub

    Private Sub Ocultar(grid As DataGridView, nombre As String)
        ' A missing column is ignored, as in Col.
        If Not grid.Columns.Contains(nombre) Then Return
        grid.Columns(nombre).Visible = False
    End Sub

End Class

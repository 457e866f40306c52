''' <summary>
''' Catalogo de pagos programados (nomina, renta, servicios): por sucursal, con su monto aproximado y su
''' frecuencia (diario, semanal con su dia, mensual con su dia, o una sola vez con su fecha). La lista sale
''' de GET /api/pagos-programados y Guardar da de alta (id 0) o cambia en /api/pagos-programados/guardar.
''' Las metas a proveedor salen en la lista pero se editan en Metas de pago.
''' </summary>
Public Class PagosProgramadosForm
    Inherits Form

    ''' <summary>
    ''' The codes sent to and read from the API, in the same order as the display items added to
    ''' cboFrecuencia, so a combo index maps straight to a code (index 1 is "SEMANAL").
    ''' AjustarFrecuencia, MostrarSeleccionado and Guardar all rely on this order.
    ''' </summary>
    Private Shared ReadOnly Frecuencias As String() = {"DIARIO", "SEMANAL", "MENSUAL", "UNA_VEZ"}
    ''' <summary>
    ''' Index 0 is Monday, while a stored DiaSemana is 1-based. Cuando shows day 3 as DiasSemana(2)
    ''' = "Miercoles", and Guardar sends SelectedIndex + 1.
    ''' </summary>
    Private Shared ReadOnly DiasSemana As String() = {"Lunes", "Martes", "Miercoles", "Jueves", "Viernes", "Sabado", "Domingo"}

    ''' <summary>
    ''' The grid is read-only and its columns come from the anonymous projection built in Cargar.
    ''' Editing happens in the side panel.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = True}
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtConcepto As New TextBox
    Private ReadOnly txtMonto As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly cboFrecuencia As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboDiaSemana As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly nudDiaMes As New NumericUpDown With {.Minimum = 1, .Maximum = 31, .Value = 1}
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboConceptoGasto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkJuntaEnCaja As New CheckBox With {.Text = "Se junta en caja", .Checked = True}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly lblEstado As New Label

    ''' <summary>
    ''' The last list loaded from the API. MostrarSeleccionado finds the selected row's record here
    ''' by Id, so this list must be replaced whenever the grid's source is.
    ''' </summary>
    Private pagos As New List(Of PagoProgramadoDTO)
    ''' <summary>
    ''' The record being edited. After Limpiar it is a new DTO whose Id is 0, so Guardar creates a
    ''' new record. After a selection it is the object taken from pagos, so Guardar updates that
    ''' record.
    ''' </summary>
    Private actual As PagoProgramadoDTO

    Public Sub New()
        Text = "Pagos programados"
        Width = 1100
        Height = 620
        StartPosition = FormStartPosition.CenterScreen

        grid.SetBounds(20, 20, 620, 550)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Pago programado", .Left = 660, .Top = 14, .Width = 410, .Height = 370}
        UiHelpers.AgregarCampo(datos, "Sucursal", 15, 28, cboSucursal, 260, 24, 110)
        UiHelpers.AgregarCampo(datos, "Concepto", 15, 62, txtConcepto, 260, 24, 110)
        UiHelpers.AgregarCampo(datos, "Monto aproximado", 15, 96, txtMonto, 120, 24, 110)
        UiHelpers.AgregarCampo(datos, "Frecuencia", 15, 130, cboFrecuencia, 160, 24, 110)
        UiHelpers.AgregarCampo(datos, "Dia de la semana", 15, 164, cboDiaSemana, 160, 24, 110)
        UiHelpers.AgregarCampo(datos, "Dia del mes", 15, 198, nudDiaMes, 70, 24, 110)
        UiHelpers.AgregarCampo(datos, "Fecha", 15, 232, dtpFecha, 120, 24, 110)
        UiHelpers.AgregarCampo(datos, "Concepto de gasto", 15, 266, cboConceptoGasto, 260, 24, 110)
        chkJuntaEnCaja.SetBounds(125, 300, 160, 24)
        chkActivo.SetBounds(125, 330, 100, 24)
        datos.Controls.AddRange({chkJuntaEnCaja, chkActivo})
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 660, .Top = 396, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 790, .Top = 396, .Width = 120, .Height = 34}
        lblEstado.SetBounds(660, 440, 410, 60)
        Controls.AddRange({grid, datos, btnNuevo, btnGuardar, lblEstado})
        cboFrecuencia.Items.AddRange({"Diario", "Semanal", "Mensual", "Una vez"})
        cboDiaSemana.Items.AddRange(DiasSemana)
        ' Each time the frequency changes, only the inputs that this frequency uses stay enabled.
        AddHandler cboFrecuencia.SelectedIndexChanged, Sub() AjustarFrecuencia()
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        ' This handler is attached with AddressOf rather than a lambda, so Cargar can detach and
        ' reattach the same delegate while it rebinds the grid.
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado

        Try
            ' El renglon 0 ("todas") no es una sucursal que pague.
            For Each r As DataRow In ClienteApi.ObtenerSucursalesConAcceso().Rows
                ' Each item pairs the id with the name. The combo shows the name, while Elegir,
                ' Limpiar and Guardar work with the id.
                If CInt(r("id")) > 0 Then cboSucursal.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
            ' "(ninguno)" has id 0 and goes first, so index 0 means no spending concept. Guardar
            ' turns id 0 into Nothing.
            cboConceptoGasto.Items.Add(New ElementoCombo(0, "(ninguno)"))
            ' The columns are read by position: column 0 is the id and column 1 is the label.
            For Each r As DataRow In ClienteApi.ObtenerConceptosGastoActivosParaCombo(False).Rows
                cboConceptoGasto.Items.Add(New ElementoCombo(Convert.ToInt32(r(0)), Convert.ToString(r(1))))
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
        ' Limpiar runs before Cargar so the panel holds its defaults before the grid is filled.
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ' Al mostrarse, la rejilla elige sola su primer renglon: la ficha empieza vacia.
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        grid.ClearSelection()
        ' Selecting the first row may have loaded a record into actual. Limpiar puts back a new
        ' DTO, so a Guardar made before picking a row creates a record instead of overwriting that
        ' one.
        Limpiar()
    End Sub

    Private Sub Cargar()
        Try
            pagos = ClienteApi.ObtenerPagosProgramados(0)
            ' The handler is detached while the source is set and the selection cleared. Otherwise
            ' the first row that binding selects would load its record into the panel and replace
            ' actual.
            RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            ' Monto renames MontoAproximado, and Frecuencia shows the text from Cuando instead of
            ' the code. Id is projected only so MostrarSeleccionado can find the record; it is
            ' hidden below.
            grid.DataSource = pagos.Select(Function(p) New With {p.Id, p.Sucursal, p.Concepto, p.Origen, .Monto = p.MontoAproximado,
                .Frecuencia = Cuando(p), p.JuntaEnCaja, p.Activo}).ToList()
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            If grid.Columns.Contains("Id") Then grid.Columns("Id").Visible = False
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the schedule text shown in the grid. SEMANAL with DiaSemana 5 gives "Cada Viernes",
    ''' and MENSUAL with DiaMes 15 gives "Cada dia 15 del mes". Any code not listed, Nothing
    ''' included, shows "Diario".
    ''' </summary>
    Private Shared Function Cuando(p As PagoProgramadoDTO) As String
        Select Case p.Frecuencia
            ' A missing day, or one outside 1..7, shows "?" instead of indexing outside
            ' DiasSemana.
            Case "SEMANAL" : Return "Cada " & If(p.DiaSemana.HasValue AndAlso p.DiaSemana.Value >= 1 AndAlso p.DiaSemana.Value <= 7, DiasSemana(p.DiaSemana.Value - 1), "?")
            ' A missing DiaMes becomes 0 through GetValueOrDefault and shows as "Cada dia 0 del
            ' mes".
            Case "MENSUAL" : Return "Cada dia " & p.DiaMes.GetValueOrDefault() & " del mes"
            Case "UNA_VEZ" : Return "El " & If(p.FechaUnica.HasValue, p.FechaUnica.Value.ToString("dd/MM/yyyy"), "?")
            Case Else : Return "Diario"
        End Select
    End Function

    ''' <summary>
    ''' The indexes follow Frecuencias: 1 weekly, 2 monthly, 3 once. Diario (0) or no selection (-1)
    ''' disables all three inputs.
    ''' </summary>
    Private Sub AjustarFrecuencia()
        cboDiaSemana.Enabled = cboFrecuencia.SelectedIndex = 1
        nudDiaMes.Enabled = cboFrecuencia.SelectedIndex = 2
        dtpFecha.Enabled = cboFrecuencia.SelectedIndex = 3
    End Sub

    Private Sub Limpiar()
        actual = New PagoProgramadoDTO()
        txtConcepto.Clear() : txtMonto.Clear()
        ' The index is cleared first, so when the main branch is not in the combo nothing stays
        ' selected and Guardar asks for a branch. The loop does not stop early, so with duplicate
        ' ids the last match wins.
        cboSucursal.SelectedIndex = -1
        For i = 0 To cboSucursal.Items.Count - 1
            If CType(cboSucursal.Items(i), ElementoCombo).Id = Sesion.SucursalPrincipalID Then cboSucursal.SelectedIndex = i
        Next
        ' Setting the index raises SelectedIndexChanged, which runs AjustarFrecuencia, only when
        ' the index actually changes. If it was already 1, the enabled states already match
        ' weekly.
        cboFrecuencia.SelectedIndex = 1
        cboDiaSemana.SelectedIndex = 0
        nudDiaMes.Value = 1
        dtpFecha.Value = Date.Today
        ' Guards against an empty combo, which happens when loading the branches failed before
        ' "(ninguno)" was added.
        cboConceptoGasto.SelectedIndex = If(cboConceptoGasto.Items.Count > 0, 0, -1)
        chkJuntaEnCaja.Checked = True : chkActivo.Checked = True
        lblEstado.Text = ""
    End Sub

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' Cargar and OnShown clear the selection, so this handler can run with no selected row. In
        ' that case it does nothing.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        Dim id = CInt(grid.CurrentRow.Cells("Id").Value)
        Dim p = pagos.FirstOrDefault(Function(x) x.Id = id)
        If p Is Nothing Then Return
        ' The record is taken from pagos, not from the grid cells, so fields the grid does not
        ' show (SucursalId, DiaSemana, ConceptoGastoId) reach the panel.
        actual = p
        Elegir(cboSucursal, p.SucursalId)
        txtConcepto.Text = p.Concepto
        txtMonto.Text = p.MontoAproximado.ToString("0.00")
        ' An unknown code gives IndexOf -1, which Max turns into 0 (Diario).
        cboFrecuencia.SelectedIndex = Math.Max(0, Array.IndexOf(Frecuencias, p.Frecuencia))
        ' Only values the controls accept are applied. NumericUpDown rejects values outside 1..31.
        ' A missing or invalid value leaves the control as it was, and Guardar ignores the inputs
        ' of other frequencies.
        If p.DiaSemana.HasValue AndAlso p.DiaSemana.Value >= 1 AndAlso p.DiaSemana.Value <= 7 Then cboDiaSemana.SelectedIndex = p.DiaSemana.Value - 1
        If p.DiaMes.HasValue AndAlso p.DiaMes.Value >= 1 AndAlso p.DiaMes.Value <= 31 Then nudDiaMes.Value = p.DiaMes.Value
        If p.FechaUnica.HasValue Then dtpFecha.Value = p.FechaUnica.Value
        ' A missing concept becomes 0 and matches "(ninguno)". An id not in the combo falls back
        ' to index 0.
        If Not Elegir(cboConceptoGasto, p.ConceptoGastoId.GetValueOrDefault()) Then cboConceptoGasto.SelectedIndex = 0
        chkJuntaEnCaja.Checked = p.JuntaEnCaja : chkActivo.Checked = p.Activo
        lblEstado.Text = If(p.Origen = "PROVEEDOR", "Es una meta de pago a proveedor: se edita en Metas de pago.", "")
    End Sub

    ''' <summary>
    ''' Selects the first item whose Id matches and returns True. When nothing matches it returns
    ''' False and leaves the selection unchanged. Every item must be an ElementoCombo.
    ''' </summary>
    Private Shared Function Elegir(cbo As ComboBox, id As Integer) As Boolean
        For i = 0 To cbo.Items.Count - 1
            If CType(cbo.Items(i), ElementoCombo).Id = id Then cbo.SelectedIndex = i : Return True
        Next
        Return False
    End Function

    Private Sub Guardar()
        Dim sucursal = TryCast(cboSucursal.SelectedItem, ElementoCombo)
        Dim monto As Decimal
        If sucursal Is Nothing Then Avisar("Elige la sucursal del pago.", False) : Return
        If txtConcepto.Text.Trim() = "" Then Avisar("Escribe el concepto del pago (por ejemplo, Nomina).", False) : Return
        ' Empty, non-numeric, zero or negative amounts are rejected. Parsing uses the current
        ' culture.
        If Not Decimal.TryParse(txtMonto.Text.Trim(), monto) OrElse monto <= 0 Then Avisar("Captura el monto aproximado.", False) : Return
        Dim gasto = TryCast(cboConceptoGasto.SelectedItem, ElementoCombo)
        ' No selection (-1) is saved as DIARIO.
        Dim frecuencia = Frecuencias(Math.Max(0, cboFrecuencia.SelectedIndex))
        Try
            ' Only the day field that matches the frequency is sent; the others go as Nothing, so
            ' a switch from weekly to monthly drops the old weekday. A record with no Origen is
            ' sent as "PROGRAMADO". Only the date part of FechaUnica is kept.
            Dim id = ClienteApi.GuardarPagoProgramado(New PagoProgramadoDTO With {
                .Id = actual.Id, .SucursalId = sucursal.Id, .Concepto = txtConcepto.Text.Trim(), .Origen = If(actual.Origen, "PROGRAMADO"),
                .MontoAproximado = monto, .Frecuencia = frecuencia,
                .DiaSemana = If(frecuencia = "SEMANAL", cboDiaSemana.SelectedIndex + 1, CType(Nothing, Integer?)),
                .DiaMes = If(frecuencia = "MENSUAL", CInt(nudDiaMes.Value), CType(Nothing, Integer?)),
                .FechaUnica = If(frecuencia = "UNA_VEZ", dtpFecha.Value.Date, CType(Nothing, Date?)),
                .ConceptoGastoId = If(gasto Is Nothing OrElse gasto.Id = 0, CType(Nothing, Integer?), gasto.Id),
                .JuntaEnCaja = chkJuntaEnCaja.Checked, .Activo = chkActivo.Checked})
            ' The returned id is kept so that a second Guardar without reselecting updates this
            ' record instead of creating a duplicate, even though Cargar then replaces pagos.
            actual.Id = id
            Avisar("Pago programado guardado.", True)
            ' Cargar writes to lblEstado only on failure, so the success message stays visible.
            Cargar()
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green means success and red means error. Each message replaces the previous one.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' The combo shows Etiqueta through ToString, while the code reads Id.
    ''' </summary>
    Private NotInheritable Class ElementoCombo
        Public ReadOnly Id As Integer
        Public ReadOnly Etiqueta As String
        Public Sub New(id As Integer, etiqueta As String)
            Me.Id = id
            Me.Etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class
End Class

' Shows replication packages that failed to apply, with the reason for each, and lets the user
' filter them, retry one or all pending packages, and purge resolved ones. Cargar fetches the list
' from ClienteApi into _todos, and Pintar rebuilds the grid from _todos using the search text, so
' filtering does not call the server again. The checkbox, each retry or discard, and live-change
' notifications all end in Cargar, which keeps the grid and the "retry all" button in step with
' the server. The days setting, purge and retry controls are visible only when
' ReplicaUI.PuedeConfigurar returns true.
Imports SincronizacionPos

Public Class CuarentenaReplicaForm
    Inherits Form

    ' Cuarentena de la replica: los paquetes que no entraron, con el motivo
    ' tal como lo dice. Desde esta pantalla se RE-INTENTA (Aplicar es
    ' idempotente) y solo se DEPURA lo que ya quedo resuelto; lo pendiente
    ' no se toca.
    Private ReadOnly grid As New DataGridView()
    Private txtBuscar As TextBox
    Private ReadOnly chkResueltos As New CheckBox() With {.Text = "Incluir los que ya entraron", .AutoSize = True}
    Private ReadOnly btnReintentar As New Button() With {.Text = "Reintentar el elegido"}
    Private ReadOnly btnReintentarTodos As New Button() With {.Text = "Reintentar todos"}
    Private ReadOnly nudDias As New NumericUpDown() With {.Minimum = 0, .Maximum = 365, .Width = 70}
    Private ReadOnly btnDescartar As New Button() With {.Text = "Descartar lo resuelto ya"}
    ''' <summary>
    ''' True while CargarDias writes nudDias.Value, so the ValueChanged handler does not save back
    ''' the value it just read.
    ''' </summary>
    Private cargandoDias As Boolean
    ''' <summary>
    ''' Last list fetched from the server, unfiltered; Pintar filters it and reports its full count
    ''' as the total.
    ''' </summary>
    Private _todos As New List(Of CuarentenaSyncDTO)

    Public Sub New(Optional ByVal sitio As String = "")
        Text = "Cuarentena de replica" & If(sitio = "", "", " - " & sitio)
        Width = 1500
        Height = 880
        MinimumSize = New Size(1000, 560)
        StartPosition = FormStartPosition.CenterScreen
        SelectorColumnasGrid.Declarar(grid, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 100),
            SelectorColumnasGrid.ColumnaVisible("sitio", "Sitio", 90),
            SelectorColumnasGrid.ColumnaVisible("nombre", "Nombre", 160),
            SelectorColumnasGrid.ColumnaVisible("operacion", "Operacion", 110),
            SelectorColumnasGrid.ColumnaVisible("filas", "Filas", 70),
            SelectorColumnasGrid.ColumnaVisible("motivo", "Por que no entro", 460),
            SelectorColumnasGrid.ColumnaVisible("intentos", "Intentos", 70),
            SelectorColumnasGrid.ColumnaVisible("primero", "Primer intento", 125),
            SelectorColumnasGrid.ColumnaVisible("ultimo", "Ultimo intento", 125),
            SelectorColumnasGrid.ColumnaOpcional("aplicadas", "Filas aplicadas", 90),
            SelectorColumnasGrid.ColumnaOpcional("id", "Id", 70)})
        ' Construir creates txtBuscar and attaches the nudDias handler, so it must run before
        ' CargarDias and before the search text is set.
        Construir()
        CargarDias()
        ' If() guards against an explicit Nothing; a non-empty site pre-fills the search box so
        ' that only matching rows are shown.
        txtBuscar.Text = If(sitio, "")
        PanelModulo.MostrarResumen(grid, "estado", "")
        Cargar()
        ' El monitor se refresca solo cuando hay cambios.
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        txtBuscar = PanelModulo.AgregarBusqueda(Me, 16, 16, grid, AddressOf Pintar, 320, "Buscar")
        Me.chkResueltos.Location = New Point(460, 18)
        Me.Controls.Add(Me.chkResueltos)
        AddHandler Me.chkResueltos.CheckedChanged, Sub() Cargar()

        ' "Descartar lo resuelto ya" borra los paquetes que ya entraron.
        ' Nunca se purga lo sin resolver.
        Dim lblDias As New Label() With {.Text = "Lo resuelto se descarta solo a los", .AutoSize = True,
                                          .Left = 16, .Top = 60}
        Me.Controls.Add(lblDias)
        ' Places the spinner 8 pixels after the label's measured text width, so the spacing
        ' follows the font.
        Me.nudDias.Location = New Point(16 + TextRenderer.MeasureText(lblDias.Text, lblDias.Font).Width + 8, 56)
        Me.Controls.Add(Me.nudDias)
        Dim lblDias2 As New Label() With {.Text = "dias", .AutoSize = True,
                                          .Left = Me.nudDias.Right + 6, .Top = 60}
        Me.Controls.Add(lblDias2)
        Me.btnDescartar.SetBounds(lblDias2.Right + 40, 52, 220, 32)
        Me.Controls.Add(Me.btnDescartar)
        ' Los dias y el purgar solo los ve quien puede configurar la replica.
        Dim puede = ReplicaUI.PuedeConfigurar()
        For Each ctrl As Control In {lblDias, Me.nudDias, lblDias2, Me.btnDescartar}
            ctrl.Visible = puede
        Next
        AddHandler Me.nudDias.ValueChanged, Sub() GuardarDias()
        AddHandler Me.btnDescartar.Click, Sub() DescartarResueltos()

        ' Without the days row the grid moves up from 94 to 56 and grows from 662 to 700, taking
        ' over exactly those 38 pixels.
        grid.SetBounds(16, If(puede, 94, 56), 1450,
                       If(puede, 662, 700))
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)

        btnReintentarTodos.SetBounds(1266, 12, 200, 32)
        btnReintentar.SetBounds(1056, 12, 200, 32)
        For Each b In {btnReintentar, btnReintentarTodos}
            b.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            b.Visible = ReplicaUI.PuedeConfigurar()
            Me.Controls.Add(b)
        Next
        AddHandler btnReintentar.Click, Sub() Reintentar(todos:=False)
        AddHandler btnReintentarTodos.Click, Sub() Reintentar(todos:=True)
    End Sub

    Private Sub Cargar()
        Try
            ' The checkbox decides whether already-resolved packages come back. On failure the
            ' list is emptied, so the grid clears instead of showing stale rows.
            _todos = ClienteApi.ObtenerCuarentenaReplica(chkResueltos.Checked)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            _todos = New List(Of CuarentenaSyncDTO)
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        ' The null-conditional tolerates Pintar running before txtBuscar is assigned. Trimming and
        ' lowercasing make the match case-insensitive.
        Dim filtro = (If(txtBuscar?.Text, "").Trim()).ToLowerInvariant()
        Dim dt As New DataTable()
        ' Typed columns let the grid sort ids, counts and dates by value instead of as text.
        dt.Columns.Add("id", GetType(Long))
        For Each c In {"estado", "sitio", "nombre", "operacion", "motivo"}
            dt.Columns.Add(c, GetType(String))
        Next
        For Each c In {"filas", "intentos", "aplicadas"}
            dt.Columns.Add(c, GetType(Integer))
        Next
        dt.Columns.Add("primero", GetType(DateTime))
        dt.Columns.Add("ultimo", GetType(DateTime))

        For Each q In _todos
            Dim estado = If(q.Resuelto, "Ya entro", "Pendiente")
            ' Matches site code, site name, operation, reason and status text. For example, "pend"
            ' keeps only rows whose status is "Pendiente".
            If filtro = "" OrElse $"{q.SitioCodigo} {q.SitioNombre} {q.Operacion} {q.Motivo} {estado}".
                ToLowerInvariant().Contains(filtro) Then
                ' The values must follow the column creation order above: id, estado, sitio,
                ' nombre, operacion, motivo, filas, intentos, aplicadas, primero, ultimo.
                dt.Rows.Add(q.Id, estado, q.SitioCodigo, q.SitioNombre, q.Operacion, q.Motivo,
                            q.TotalFilas, q.Intentos, q.FilasAplicadas, q.PrimerIntento, q.UltimoIntento)
            End If
        Next

        grid.DataSource = dt
        For Each c In {"id", "filas", "intentos", "aplicadas"}
            ' Clears the format string so ids and counts display as plain integers.
            If grid.Columns.Contains(c) Then grid.Columns(c).DefaultCellStyle.Format = ""
        Next
        ConteoGrid.FijarSustantivo(Me.grid, "paquetes")
        ' The total is the unfiltered count, so it differs from the visible rows while a search is
        ' active.
        ConteoGrid.FijarTotal(Me.grid, Me._todos.Count)
        ' "Reintentar todos" solo procede si hay algo pendiente que reintentar.
        btnReintentarTodos.Enabled = _todos.Any(Function(c) Not c.Resuelto)
    End Sub

    Private Sub CargarDias()
        ' Los dias solo se leen si se pueden configurar (si no, los controles
        ' estan ocultos).
        If Not ReplicaUI.PuedeConfigurar() Then Return
        cargandoDias = True
        Try
            ' The value is clamped because assigning outside the spinner's 0..365 range throws.
            ' For example, 400 becomes 365 and -3 becomes 0. If the read fails, 7 is shown; since
            ' the flag is still set, that fallback is not saved.
            nudDias.Value = Math.Min(365, Math.Max(0, ClienteApi.ObtenerDiasCuarentenaResuelta()))
        Catch
            nudDias.Value = 7
        Finally
            cargandoDias = False
        End Try
    End Sub

    Private Sub GuardarDias()
        If cargandoDias Then Return
        Try
            ' Every change is saved at once. CInt cannot overflow because the spinner caps the
            ' value at 365.
            ClienteApi.GuardarDiasCuarentenaResuelta(CInt(nudDias.Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub DescartarResueltos()
        Dim resp = MessageBox.Show(
            "Se van a descartar TODOS los paquetes que ya entraron." & Environment.NewLine & Environment.NewLine &
            "Lo que sigue pendiente no se toca. Lo que se aplico ya quedo en la bitacora de replica." &
            Environment.NewLine & Environment.NewLine & "¿Continuar?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)
        If resp <> DialogResult.Yes Then Return
        Try
            ' n is the count the server reports as discarded, echoed back to the user.
            Dim n = ClienteApi.DescartarCuarentenaResuelta()
            MessageBox.Show($"Se descartaron {n} paquete(s) ya resueltos.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Reloads after success or error, so the grid reflects whatever the server now holds.
        Cargar()
    End Sub

    Private Sub Reintentar(todos As Boolean)
        Dim id As Long = 0
        Dim desc = "TODOS los paquetes pendientes"
        If Not todos Then
            ' Returns silently when no row is current, for example when the filter leaves the grid
            ' empty.
            Dim dr = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
            If dr Is Nothing Then Return
            ' Relies on the status text written by Pintar. Renaming "Pendiente" there would make
            ' every row look resolved here.
            If dr("estado").ToString() <> "Pendiente" Then
                MessageBox.Show("Ese paquete ya entro.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            id = CLng(dr("id"))
            desc = $"el paquete #{id} de {dr("sitio").ToString()} ({dr("filas").ToString()} filas)"
        End If
        Dim resp = MessageBox.Show(
            $"Se va a volver a aplicar {desc}." & Environment.NewLine & Environment.NewLine &
            "Aplicar es idempotente: lo que ya estaba no se duplica. Si la causa no se ha corregido, vuelve a quedar en cuarentena." &
            Environment.NewLine & Environment.NewLine & "¿Continuar?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
            MessageBoxDefaultButton.Button2)
        If resp <> DialogResult.Yes Then Return
        Me.Cursor = Cursors.WaitCursor
        Try
            Dim r = ClienteApi.ReintentarCuarentenaReplica(id)
            MessageBox.Show(
                $"Entraron {r.Aplicados} paquete(s) ({r.Filas} filas). Siguen en cuarentena: {r.Pendientes}.",
                Text, MessageBoxButtons.OK, If(r.Pendientes = 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' The cursor is restored in Finally, so a failed retry does not leave the wait cursor
            ' showing.
            Me.Cursor = Cursors.Default
        End Try
        ' Reloads so that packages that went through show as resolved or drop out of the list.
        Cargar()
    End Sub

End Class

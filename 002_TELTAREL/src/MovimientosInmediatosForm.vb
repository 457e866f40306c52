' A Windows form that shows and edits two settings: the general replication interval in seconds,
' and which event groups are sent up immediately instead of waiting for that cycle. The
' constructor builds the controls, loads the current settings through ClienteApi and binds F5 to a
' reload. Pintar is the one place that takes a server response, stores it in _datos and refreshes
' every control, and loads and saves both go through it, so the screen always shows what the
' server last returned. Adding a group draws its candidates from _datos, while removing one reads
' the group code from the grid row. Each save sends a request that sets a single field.
Imports System
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Public Class MovimientosInmediatosForm
    Inherits Form

    Private ReadOnly lblAviso As Label
    Private ReadOnly numIntervalo As NumericUpDown
    Private ReadOnly btnIntervalo As Button
    Private ReadOnly lblSitios As Label
    Private ReadOnly lblExplica As Label
    Private ReadOnly btnAgregar As Button
    Private ReadOnly lblVacio As Label
    Private ReadOnly grid As DataGridView

    ''' <summary>
    ''' Last response painted. Agregar reads its candidate list from here, so adding does nothing
    ''' until a load has succeeded.
    ''' </summary>
    Private _datos As InmediatosSyncDTO

    Public Sub New()
        MyBase.New()

        lblAviso = New Label() With {.AutoSize = False, .ForeColor = Color.DarkSlateGray}
        numIntervalo = New NumericUpDown() With {
            .Minimum = 30, .Maximum = 86400, .Increment = 30, .Value = 120}
        btnIntervalo = New Button() With {.Text = "Guardar intervalo"}
        lblSitios = New Label() With {.AutoSize = False}
        lblExplica = New Label() With {
            .AutoSize = False,
            .Text = "Solo los eventos que no pueden esperar el ciclo. Cuando uno sube, " &
                    "se lleva tambien TODO lo que estaba en cola en ese sitio, para que " &
                    "lleguen juntas sus referencias: un cierre de caja sube con las ventas " &
                    "del turno."}
        btnAgregar = New Button() With {.Text = "+ Agregar evento (F9)"}
        lblVacio = New Label() With {.AutoSize = False, .ForeColor = Color.Gray,
            .Text = "Nada sube al momento: todo va en la replicacion general."}
        grid = New DataGridView()
        Text = "Que sube al momento"
        Width = 1500
        Height = 880
        MinimumSize = New System.Drawing.Size(1000, 600)
        StartPosition = FormStartPosition.CenterScreen
        ' Lets the form's KeyDown handler see F9 even while the grid or another child control has
        ' focus.
        KeyPreview = True
        ' Construir must run before Cargar, because Pintar looks up the "quitar" column and fills
        ' grid rows.
        Construir()
        Cargar()
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim arriba As New GroupBox() With {
            .Text = "Replicacion general (todo lo que se hace en un sitio)",
            .Left = 16, .Top = 12, .Width = 1450, .Height = 110,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(arriba)
        UiHelpers.AgregarCampo(arriba, "Segundos", 16, 30, numIntervalo, 120, 24, UiHelpers.AnchoLabelEstandar)
        btnIntervalo.SetBounds(270, 28, 170, 30)
        arriba.Controls.Add(btnIntervalo)
        lblSitios.SetBounds(460, 32, 900, 24)
        lblSitios.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        arriba.Controls.Add(lblSitios)
        lblAviso.SetBounds(16, 66, 1400, 34)
        lblAviso.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        arriba.Controls.Add(lblAviso)
        AddHandler btnIntervalo.Click, Sub() GuardarIntervalo()

        Dim medio As New GroupBox() With {
            .Text = "Suben al momento",
            .Left = 16, .Top = 134, .Width = 1450, .Height = 680,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(medio)
        lblExplica.SetBounds(16, 26, 1418, 40)
        lblExplica.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        medio.Controls.Add(lblExplica)
        btnAgregar.SetBounds(16, 70, 230, 32)
        medio.Controls.Add(btnAgregar)
        AddHandler btnAgregar.Click, Sub() Agregar()
        ' F9 only acts while btnAgregar is visible. That follows the rule in Pintar: the settings
        ' are editable and at least one group is not yet immediate.
        AddHandler KeyDown, Sub(s As Object, e As KeyEventArgs)
                                If e.KeyCode = Keys.F9 AndAlso btnAgregar.Visible Then
                                    e.Handled = True
                                    Agregar()
                                End If
                            End Sub
        ' lblVacio sits where the grid starts, and Pintar shows exactly one of the two.
        lblVacio.SetBounds(16, 112, 1418, 24)
        medio.Controls.Add(lblVacio)
        grid.SetBounds(16, 112, 1418, 552)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.ReadOnly = True
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "nombre", .HeaderText = "Evento", .FillWeight = 30})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "descripcion", .HeaderText = "Que incluye", .FillWeight = 60})
        grid.Columns.Add(New DataGridViewButtonColumn() With {.Name = "quitar", .HeaderText = "",
            .Text = "X", .UseColumnTextForButtonValue = True, .FillWeight = 6,
            .ToolTipText = "Quitar: vuelve a la replicacion general"})
        ' The hidden group code is what AlTocarCelda sends back to the server. Nombre is only for
        ' display.
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "codigo", .HeaderText = "Codigo", .Visible = False})
        medio.Controls.Add(grid)
        AddHandler grid.CellContentClick, AddressOf AlTocarCelda
    End Sub

    Private Sub Cargar()
        Try
            Pintar(ClienteApi.ObtenerInmediatosSync())
        Catch ex As Exception
            ' On failure the previous screen stays as it was, and only the notice label changes.
            lblAviso.Text = "No se pudo leer la configuracion: " & ex.Message
        End Try
    End Sub

    Private Sub Pintar(d As InmediatosSyncDTO)
        ' A null response leaves _datos and every control untouched.
        If d Is Nothing Then Exit Sub
        _datos = d
        lblAviso.Text = d.Motivo
        ' Example: a server value of 10 is shown as 30, and 100000 is shown as 86400.
        numIntervalo.Value = Math.Max(numIntervalo.Minimum, Math.Min(numIntervalo.Maximum, CDec(d.IntervaloSegundos)))
        numIntervalo.Enabled = d.Editable
        btnIntervalo.Enabled = d.Editable
        ' When the settings are not editable, the interval and the group list are read-only and
        ' the remove column is hidden.
        lblSitios.Text = If(d.Editable, "Aplica a " & CStr(d.Sitios) & " sitio(s) registrado(s).", "Lo dicta el principal.")
        grid.Columns("quitar").Visible = d.Editable

        ' The grid is rebuilt from scratch on every paint, listing only the groups marked
        ' Inmediato.
        grid.Rows.Clear()
        For Each g In d.Grupos.Where(Function(x) x.Inmediato)
            grid.Rows.Add(g.Nombre, g.Descripcion, "X", g.Codigo)
        Next
        Dim hay As Boolean = grid.Rows.Count > 0
        grid.Visible = hay
        lblVacio.Visible = Not hay
        btnAgregar.Visible = d.Editable AndAlso d.Grupos.Any(Function(x) Not x.Inmediato)
    End Sub

    Private Sub Agregar()
        If _datos Is Nothing Then Exit Sub
        ' Candidates are the groups not yet immediate. Their Codigo becomes Clave, so the dialog's
        ' SelectedClave is a group code ready for Cambiar.
        Dim candidatos = _datos.Grupos.Where(Function(g) Not g.Inmediato).Select(
            Function(g) New ArchivoCfdiPos.OpcionDTO() With {
                .Clave = g.Codigo, .Descripcion = g.Nombre & " -- " & g.Descripcion}).ToList()
        If candidatos.Count = 0 Then Exit Sub
        Using dlg As New BuscarOpcionForm("Agregar evento que sube al momento", candidatos, False, "")
            If dlg.ShowDialog(Me) <> DialogResult.OK OrElse String.IsNullOrEmpty(dlg.SelectedClave) Then Exit Sub
            Cambiar(dlg.SelectedClave, True)
        End Using
    End Sub

    Private Sub AlTocarCelda(sender As Object, e As DataGridViewCellEventArgs)
        ' Header clicks arrive with RowIndex -1. Clicks outside the remove button column are
        ' ignored.
        If e.RowIndex < 0 OrElse grid.Columns(e.ColumnIndex).Name <> "quitar" Then Exit Sub
        Dim codigo As String = CStr(grid.Rows(e.RowIndex).Cells("codigo").Value)
        ' The save is deferred because Pintar clears the grid's rows, and doing that while the
        ' grid is still raising its own cell event is avoided.
        BeginInvoke(Sub() Cambiar(codigo, False))
    End Sub

    Private Sub Cambiar(codigo As String, inmediato As Boolean)
        Try
            Dim req As New GuardarInmediatosRequestDTO()
            ' The request carries an entry for this one group only, with True to add it and False
            ' to return it to general replication.
            req.Grupos(codigo) = inmediato
            Pintar(ClienteApi.GuardarInmediatosSync(req))
        Catch ex As Exception
            MessageBox.Show(Me, "No se guardo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' After a failed save the settings are re-read, so the grid matches the stored state.
            Cargar()
        End Try
    End Sub

    Private Sub GuardarIntervalo()
        Try
            ' The interval is sent alone, with no group entries. On failure nothing is reloaded,
            ' so the typed value stays in the box for another try.
            Dim req As New GuardarInmediatosRequestDTO() With {.IntervaloSegundos = CInt(numIntervalo.Value)}
            Pintar(ClienteApi.GuardarInmediatosSync(req))
        Catch ex As Exception
            MessageBox.Show(Me, "No se guardo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

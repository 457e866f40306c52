' A window for maintaining the catalogue of stages a workshop order passes through. Construir
' builds the editor panel and the grid, then Cargar fills the grid from ClienteApi and rebuilds
' the precedent combo. Picking a grid row copies it into the editor through GridSeleccion. Guardar
' and Eliminar send the editor's values to ClienteApi and then call Cargar again, which also
' resets the editor through Limpiar.
Imports System.Data

''' <summary>
''' Catalogo de los estados / etapas por los que pasa una orden de taller.
''' </summary>
Public Class EstatusOrdenTallerForm

    Public Sub New()
        Text = "Estados de orden de taller"
        Width = 1200
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 560)
        Construir()
        ' Must run after Construir, because binding the grid raises SelectionChanged, and that
        ' handler is only attached there.
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim pnl As New GroupBox() With {.Text = "Estado", .Left = 14, .Top = 10, .Width = 1160, .Height = 150,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pnl)

        UiHelpers.AgregarCampo(pnl, "Codigo", 14, 28, txtCodigo, 200, 24, 70)
        UiHelpers.AgregarCampo(pnl, "Nombre", 320, 28, txtNombre, 300, 24, 70)
        UiHelpers.AgregarCampo(pnl, "Orden", 720, 28, txtOrden, 60, 24, 60)
        UiHelpers.AgregarCampo(pnl, "Precedente", 14, 66, cboPrecedente, 225, 24, 90)
        cboPrecedente.DropDownStyle = ComboBoxStyle.DropDownList
        chkActivo.SetBounds(340, 70, 100, 22)
        pnl.Controls.Add(chkActivo)
        pnl.Controls.Add(New Label() With {.Text = "Precedente en blanco = se puede entrar desde cualquier estado abierto.",
            .Left = 460, .Top = 70, .AutoSize = True, .ForeColor = SystemColors.GrayText})
        lblSistema.SetBounds(14, 104, 1100, 20)
        pnl.Controls.Add(lblSistema)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 850, .Top = 24, .Width = 130, .Height = 30}
        AddHandler btnNuevo.Click, Sub() Limpiar()
        pnl.Controls.Add(btnNuevo)
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 850, .Top = 60, .Width = 130, .Height = 30}
        AddHandler btnGuardar.Click, AddressOf Guardar
        pnl.Controls.Add(btnGuardar)
        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 990, .Top = 60, .Width = 130, .Height = 30}
        AddHandler btnEliminar.Click, AddressOf Eliminar
        pnl.Controls.Add(btnEliminar)

        grid.SetBounds(14, 172, 1160, 460)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        Controls.Add(grid)
    End Sub

    Private Sub Cargar()
        ' Flag cells such as es_final, es_sistema and activo are read as the text "Si" throughout,
        ' not as booleans.
        Dim dt As DataTable = ClienteApi.ObtenerEstatusOrdenTaller(False)
        grid.DataSource = dt
        ' The id columns are only hidden, not removed, because GridSeleccion still reads their
        ' cells by name.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("estatus_precedente_id") Then
            grid.Columns("estatus_precedente_id").Visible = False
        End If
        Configurar("codigo", "Codigo", 220)
        Configurar("nombre", "Nombre", 260)
        Configurar("orden", "Orden", 70)
        Configurar("precedente", "Viene de", 220)
        Configurar("es_sistema", "De sistema", 90)
        Configurar("es_final", "Final", 70)
        Configurar("activo", "Activo", 70)

        ' Combo de estados precedentes: cualquiera (sin precedente) + los no
        ' finales que se listen.
        Dim dtCombo As New DataTable()
        dtCombo.Columns.Add("id", GetType(Integer))
        dtCombo.Columns.Add("descripcion", GetType(String))
        ' Id 0 marks "no precedent"; Guardar turns any value that is not above 0 into Nothing, so
        ' picking this row sends a null precedent.
        dtCombo.Rows.Add(0, "(cualquiera)")
        For Each r As DataRow In dt.Rows
            ' Only states not marked final are offered as precedents.
            If r("es_final").ToString() <> "Si" Then
                dtCombo.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString())
            End If
        Next
        ' Until ValueMember is applied, SelectedValue can be the bound DataRowView itself, which
        ' is why Guardar checks for that type.
        cboPrecedente.DataSource = dtCombo
        cboPrecedente.DisplayMember = "descripcion"
        cboPrecedente.ValueMember = "id"
        ' Runs last, so it overrides whatever the grid's first row copied into the editor during
        ' binding.
        Limpiar()
    End Sub

    ''' <summary>
    ''' A column absent from the returned table is skipped rather than raising an error.
    ''' </summary>
    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString()
        txtCodigo.Text = grid.CurrentRow.Cells("codigo").Value.ToString()
        txtNombre.Text = grid.CurrentRow.Cells("nombre").Value.ToString()
        txtOrden.Text = grid.CurrentRow.Cells("orden").Value.ToString()
        chkActivo.Checked = (grid.CurrentRow.Cells("activo").Value.ToString() = "Si")
        Try
            ' A row with no precedent holds DBNull, and Convert.ToInt32 throws on it, so the catch
            ' selects "(cualquiera)" at index 0.
            cboPrecedente.SelectedValue = Convert.ToInt32(grid.CurrentRow.Cells("estatus_precedente_id").Value)
        Catch
            cboPrecedente.SelectedIndex = 0
        End Try
        ' Los estados de sistema no permiten cambiar su codigo.
        Dim esSistema As Boolean = (grid.CurrentRow.Cells("es_sistema").Value.ToString() = "Si")
        Dim esFinal As Boolean = (grid.CurrentRow.Cells("es_final").Value.ToString() = "Si")
        ' Only the code is locked. Delete is still enabled, and the label below only explains the
        ' restriction.
        txtCodigo.ReadOnly = esSistema
        lblSistema.Text = If(esSistema,
            "Estado de sistema: el motor lo referencia por su codigo, asi que el codigo no se puede cambiar ni el estado eliminar. El nombre, el orden y el precedente si." &
            If(esFinal, "  Ademas es FINAL: se llega a el por Aplicar/Cancelar, no por el selector.", ""),
            "")
    End Sub

    Private Sub Limpiar()
        txtId.Clear()
        txtCodigo.Clear()
        txtNombre.Clear()
        ' 50 is the default position for a new state.
        txtOrden.Text = "50"
        chkActivo.Checked = True
        txtCodigo.ReadOnly = False
        lblSistema.Text = ""
        ' Guarded because the combo is still empty if this runs before its first load.
        If cboPrecedente.Items.Count > 0 Then cboPrecedente.SelectedIndex = 0
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim orden As Integer
        ' If the text does not parse, orden stays 0. For example, "abc" is sent as orden 0.
        Integer.TryParse(txtOrden.Text, orden)
        Dim precedente As Integer? = Nothing
        If cboPrecedente.SelectedValue IsNot Nothing AndAlso
           Not TypeOf cboPrecedente.SelectedValue Is DataRowView Then
            Dim v As Integer = Convert.ToInt32(cboPrecedente.SelectedValue)
            If v > 0 Then precedente = v
        End If
        Try
            ' An empty id is sent as 0, which is the state Limpiar leaves for a new record. Any
            ' failure from the API, including one from CInt, ends up in the warning below.
            ClienteApi.GuardarEstatusOrdenTaller(If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text)),
                txtCodigo.Text, txtNombre.Text, orden, precedente, chkActivo.Checked)
            ' A reload also clears the editor and the grid's current selection.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede guardar el estado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        ' Nothing has been loaded into the editor, so there is nothing to delete.
        If String.IsNullOrWhiteSpace(txtId.Text) Then Exit Sub
        If MessageBox.Show(Me, "¿Eliminar el estado '" & txtNombre.Text & "'?" & vbCrLf & vbCrLf &
            "Si alguna orden ya lo uso, se desactiva en vez de borrarse.", Text,
            MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            ClienteApi.EliminarEstatusOrdenTaller(CInt(txtId.Text))
            ' Reloads so the grid reflects whatever the API did, whether it removed the row or
            ' deactivated it.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede eliminar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class

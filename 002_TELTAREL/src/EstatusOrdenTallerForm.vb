''' <summary>
''' Catalogo de estados del ciclo de vida de las ordenes de taller.
''' Precedente en blanco = se puede entrar desde cualquier estado abierto;
''' al estado "final" se llega por Aplicar/Cancelar, no por el selector.
''' Estados de sistema con codigo fijo (Finalizado): solo se edita la
''' presentacion → no se puede borrar ni cambiar su codigo.
''' </summary>
Public Class EstatusOrdenTallerForm
    Inherits Form

    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Hidden field holding the id of the selected row; empty means a new record, so Guardar sends
    ''' 0 and Eliminar does nothing.
    ''' </summary>
    Private ReadOnly txtId As New TextBox() With {.Visible = False}
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly txtOrden As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly cboPrecedente As New ComboBox()
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Stays empty except when the selected row is a system state; GridSeleccion fills it and
    ''' Limpiar clears it.
    ''' </summary>
    Private ReadOnly lblSistema As New Label() With {.AutoSize = True, .ForeColor = Color.DarkRed}

    ''' <summary>
    ''' Construir must run before Cargar, because Cargar binds data to the grid and the precedent
    ''' combo that Construir sets up.
    ''' </summary>
    Public Sub New()
        Text = "Estados de orden de taller"
        Width = 1200
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 560)
        Construir()
        Cargar()
        CatalogoPanel.Aplicar(Me, grid, New String() {})
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox() With {.Text = "Estado", .Left = 14, .Top = 10, .Width = 1160, .Height = 150, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        Controls.Add(grupo)

        UiHelpers.AgregarCampo(grupo, "Codigo", 14, 28, txtCodigo, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(grupo, "Nombre", 320, 28, txtNombre, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(grupo, "Orden", 720, 28, txtOrden, 60, 24, 60, Nothing)
        UiHelpers.AgregarCampo(grupo, "Precedente", 14, 66, cboPrecedente, 225, 24, 90, Nothing)
        cboPrecedente.DropDownStyle = ComboBoxStyle.DropDownList

        chkActivo.SetBounds(340, 70, 100, 22)
        grupo.Controls.Add(chkActivo)
        grupo.Controls.Add(New Label() With {.Text = "Precedente en blanco = se puede entrar desde cualquier estado abierto.", .Left = 460, .Top = 70, .AutoSize = True, .ForeColor = SystemColors.GrayText})
        lblSistema.SetBounds(14, 104, 1100, 20)
        grupo.Controls.Add(lblSistema)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 850, .Top = 24, .Width = 130, .Height = 30}
        AddHandler btnNuevo.Click, Sub() Limpiar()
        grupo.Controls.Add(btnNuevo)

        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 850, .Top = 60, .Width = 130, .Height = 30}
        AddHandler btnGuardar.Click, AddressOf Guardar
        grupo.Controls.Add(btnGuardar)

        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 990, .Top = 60, .Width = 130, .Height = 30}
        AddHandler btnEliminar.Click, AddressOf Eliminar
        grupo.Controls.Add(btnEliminar)

        grid.SetBounds(14, 172, 1160, 460)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        Controls.Add(grid)
    End Sub

    Private Sub Cargar()
        ' The rows are expected to carry es_sistema, es_final and activo as the text "Si" or
        ' another value; the combo filter and GridSeleccion compare against "Si" rather than a
        ' Boolean.
        Dim tabla = ClienteApi.ObtenerEstatusOrdenTaller(False)

        grid.DataSource = tabla
        ' The Contains checks keep a missing column from throwing; Configurar follows the same
        ' rule and silently skips headers for absent columns.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("estatus_precedente_id") Then grid.Columns("estatus_precedente_id").Visible = False
        Configurar("codigo", "Codigo", 220)
        Configurar("nombre", "Nombre", 260)
        Configurar("orden", "Orden", 70)
        Configurar("precedente", "Viene de", 220)
        Configurar("es_sistema", "De sistema", 90)
        Configurar("es_final", "Final", 70)
        Configurar("activo", "Activo", 70)

        ' El combo de precedente lista solo estados que no sean el "final" (el
        ' final ya es el punto de llegada natural, no tiene sentido precederlo).
        Dim dtCombo As New DataTable()
        ' The combo gets its own table so it can start with an id-0 row meaning "no precedent";
        ' Guardar turns that 0 into Nothing.
        dtCombo.Columns.Add("id", GetType(Integer))
        dtCombo.Columns.Add("descripcion", GetType(String))
        dtCombo.Rows.Add(0, "(cualquiera)")
        For Each r As DataRow In tabla.Rows
            ' Any value other than "Si" counts as not final, so a row with es_final = "No" appears
            ' in the combo and a final row does not.
            If r("es_final").ToString() <> "Si" Then
                dtCombo.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString())
            End If
        Next
        ' DataSource is set before ValueMember, so for a moment SelectedValue can be a DataRowView
        ' rather than an id; Guardar filters out that case.
        cboPrecedente.DataSource = dtCombo
        cboPrecedente.DisplayMember = "descripcion"
        cboPrecedente.ValueMember = "id"
        ' Binding the grid raises SelectionChanged and fills the editor from the first row; this
        ' call clears it again, so after every load, save or delete the form is back in new-record
        ' mode.
        Limpiar()
    End Sub

    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Guards against a grid with no rows or no current row.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString()
        txtCodigo.Text = grid.CurrentRow.Cells("codigo").Value.ToString()
        txtNombre.Text = grid.CurrentRow.Cells("nombre").Value.ToString()
        txtOrden.Text = grid.CurrentRow.Cells("orden").Value.ToString()
        chkActivo.Checked = grid.CurrentRow.Cells("activo").Value.ToString() = "Si"
        ' A row with no precedent has DBNull here; Convert.ToInt32 throws on it, and the catch
        ' falls back to the "(cualquiera)" entry at index 0.
        Try
            cboPrecedente.SelectedValue = Convert.ToInt32(grid.CurrentRow.Cells("estatus_precedente_id").Value)
        Catch
            cboPrecedente.SelectedIndex = 0
        End Try

        Dim sistema = grid.CurrentRow.Cells("es_sistema").Value.ToString() = "Si"
        Dim final = grid.CurrentRow.Cells("es_final").Value.ToString() = "Si"
        ' El codigo es la referencia que usa el motor del backend: si es de
        ' sistema no se puede maquillar (Finalizado se busca por codigo).
        txtCodigo.ReadOnly = sistema
        ' The FINAL note is added only for system states; a final state that is not a system state
        ' gets no message.
        lblSistema.Text = If(sistema,
            "Estado de sistema: el motor lo referencia por su codigo, asi que el codigo no se puede cambiar ni el estado eliminar. El nombre, el orden y el precedente si." & If(final, "  Ademas es FINAL: se llega a el por Aplicar/Cancelar, no por el selector.", ""),
            "")
    End Sub

    Private Sub Limpiar()
        txtId.Clear()
        txtCodigo.Clear()
        txtNombre.Clear()
        ' A new state starts with order 50 and active checked.
        txtOrden.Text = "50"
        chkActivo.Checked = True
        txtCodigo.ReadOnly = False
        lblSistema.Text = ""
        ' The count check avoids an out-of-range index if the combo has no data yet; once loaded,
        ' it always has at least the "(cualquiera)" row.
        If cboPrecedente.Items.Count > 0 Then cboPrecedente.SelectedIndex = 0
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim orden As Integer
        ' If the text does not parse, the TryParse result is ignored and orden stays 0; for
        ' example, "abc" is sent as order 0.
        Integer.TryParse(txtOrden.Text, orden)

        Dim precedenteId As Integer? = Nothing
        ' Only a real id is used; a DataRowView or the id 0 leaves precedenteId as Nothing, which
        ' means a blank precedent.
        If cboPrecedente.SelectedValue IsNot Nothing AndAlso Not TypeOf cboPrecedente.SelectedValue Is DataRowView Then
            Dim pid = Convert.ToInt32(cboPrecedente.SelectedValue)
            If pid > 0 Then precedenteId = pid
        End If

        Try
            ' Empty txtId sends id 0 for a new state; otherwise the hidden id of the selected row
            ' is sent.
            ClienteApi.GuardarEstatusOrdenTaller(If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text)),
                                         txtCodigo.Text, txtNombre.Text, orden, precedenteId, chkActivo.Checked)
            ' Cargar runs only on success; if the call throws, the message is shown and the typed
            ' values stay in the editor.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede guardar el estado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        ' With no row selected, there is nothing to delete.
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        ' Button2 (No) is the default, so pressing Enter cancels the deletion.
        If MessageBox.Show(Me, "¿Eliminar el estado '" & txtNombre.Text & "'?" & vbCrLf & vbCrLf &
                           "Si alguna orden ya lo uso, se desactiva en vez de borrarse.",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Try
            ' Errors from the call are shown as a warning, and the grid is not reloaded.
            ClienteApi.EliminarEstatusOrdenTaller(CInt(txtId.Text))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede eliminar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class

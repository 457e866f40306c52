' Keeps the catalog of surtidores: it lists them in a read-only grid on the left and edits one at
' a time in the "Datos del surtidor" box on the right. Cargar downloads the list from ClienteApi
' into the field lista and binds a DataTable built from it to the grid. Selecting a row copies
' that surtidor into the edit fields and into the field editando. Guardar and CambiarBaja send
' changes through ClienteApi and then call Cargar again, so the grid and lista are always replaced
' together.
Imports System.Collections.Generic

' Catalogo de surtidores.
Public Class SurtidoresForm
    Inherits Form

    ''' <summary>
    ''' Its column keys (codigo, nombre, sucursal, todas, estatus) are declared in the constructor
    ''' and must match the DataTable columns that Cargar builds.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()

    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly chkTodasSucursales As New CheckBox() With {.Text = "Se ve desde todas las sucursales"}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 100, .Height = 30}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 110, .Height = 30}
    Private ReadOnly btnBaja As New Button() With {.Text = "Dar de baja", .Width = 120, .Height = 30}

    ''' <summary>
    ''' Id of the surtidor shown in the edit box. It is 0 after Limpiar and is sent as the DTO Id by
    ''' Guardar.
    ''' </summary>
    Private editando As Integer = 0
    ''' <summary>
    ''' Last downloaded catalog. Seleccionado looks rows up here by the grid's hidden id, so it must
    ''' come from the same Cargar call that filled the grid.
    ''' </summary>
    Private lista As New List(Of SurtidorDTO)()

    Public Sub New()
        Text = "Surtidores"
        Width = 1180
        Height = 680
        MinimumSize = New Size(900, 560)
        StartPosition = FormStartPosition.CenterScreen

        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("codigo", "Clave", 110),
            SelectorColumnasGrid.ColumnaVisible("nombre", "Nombre", 300),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 200),
            SelectorColumnasGrid.ColumnaVisible("todas", "Se ve en todas", 130),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 110))

        ' The controls must exist before Cargar binds data and before the summary and theme
        ' helpers use the grid.
        Construir()
        PanelModulo.MostrarResumen(grid, "estatus", "")
        Cargar()
        TemaVisual.AplicarTema(Me)
        ' Passes Cargar to CambiosEnVivo.SoloF5 so that helper can reload the catalog later.
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
    End Sub

    Private Sub Construir()
        ' The search box re-counts the grid summary each time the filter changes.
        PanelModulo.AgregarBusqueda(Me, 20, 18, grid, Sub() PanelModulo.RefrescarResumen(grid), 300, "Buscar")

        Dim caja As New GroupBox() With {.Text = "Datos del surtidor", .Left = 700, .Top = 8, .Width = 440, .Height = 190, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Controls.Add(caja)
        UiHelpers.AgregarCampo(caja, "Nombre", 15, 28, txtNombre, 280, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(caja, "Clave", 15, 60, txtCodigo, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        TextoGuia.Poner(txtCodigo, "(la pone el sistema)")
        UiHelpers.AgregarCampo(caja, "Sucursal", 15, 92, cboSucursal, 280, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        ' With DropDownList, SelectedValue can only be an id from the sucursal list, or Nothing
        ' when no item is selected.
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        chkTodasSucursales.SetBounds(103, 122, 260, 22)
        chkActivo.SetBounds(103, 146, 120, 22)
        caja.Controls.AddRange(New Control() {chkTodasSucursales, chkActivo})

        btnNuevo.Location = New Point(700, 206)
        btnGuardar.Location = New Point(806, 206)
        btnBaja.Location = New Point(922, 206)
        Dim ancla = AnchorStyles.Top Or AnchorStyles.Right
        btnNuevo.Anchor = ancla
        btnGuardar.Anchor = ancla
        btnBaja.Anchor = ancla
        Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnBaja})
        AddHandler btnNuevo.Click, Sub(s, e) Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnBaja.Click, AddressOf CambiarBaja

        grid.SetBounds(20, 52, 660, 540)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, Sub(s, e) MostrarSeleccionado()
    End Sub

    Private Sub Cargar()
        Try
            ' The branch list is bound only once. If the request throws, DataSource stays Nothing
            ' and the next Cargar tries again, while the error is ignored so the surtidor list
            ' still loads.
            If cboSucursal.DataSource Is Nothing Then
                cboSucursal.DisplayMember = "nombre"
                cboSucursal.ValueMember = "id"
                cboSucursal.DataSource = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            End If
        Catch
        End Try
        Try
            lista = ClienteApi.ObtenerCatalogoSurtidores()
        Catch ex As Exception
            ' On failure the grid is rebuilt from an empty list, so no stale rows stay that
            ' Seleccionado could match.
            lista = New List(Of SurtidorDTO)()
            MessageBox.Show("No se pudo leer el catalogo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("codigo", GetType(String))
        tabla.Columns.Add("nombre", GetType(String))
        tabla.Columns.Add("sucursal", GetType(String))
        tabla.Columns.Add("todas", GetType(String))
        tabla.Columns.Add("estatus", GetType(String))
        For Each s In lista
            ' In VB, a Nothing SucursalNombre also equals "" here, so surtidores without a branch
            ' show "(sin asignar)".
            tabla.Rows.Add(s.Id, s.Codigo, s.Nombre,
                If(s.SucursalNombre = "", "(sin asignar)", s.SucursalNombre),
                If(s.AccesoTodasSucursales, "Si", "No"),
                If(s.Activo, "ACTIVO", "BAJA"))
        Next
        grid.DataSource = tabla
        ' The id column is kept in the table but hidden, because Seleccionado reads it from the
        ' current row.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        PanelModulo.RefrescarResumen(grid)
    End Sub

    ''' <summary>
    ''' Maps the grid's current row back to its DTO through the hidden id. It returns Nothing when
    ''' there is no row, no id column, an empty id cell, or no match in lista.
    ''' </summary>
    Private Function Seleccionado() As SurtidorDTO
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 Then Return Nothing
        If Not grid.Columns.Contains("id") Then Return Nothing
        Dim v = grid.CurrentRow.Cells("id").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim idSel = Convert.ToInt32(v)
        Return lista.FirstOrDefault(Function(x) x.Id = idSel)
    End Function

    Private Sub MostrarSeleccionado()
        Dim s = Seleccionado()
        If s Is Nothing Then Return
        editando = s.Id
        txtNombre.Text = s.Nombre
        txtCodigo.Text = s.Codigo
        ' Setting SelectedIndex to -1 clears the combo for surtidores without a branch, so the
        ' previous selection does not stay.
        If s.SucursalId.HasValue Then cboSucursal.SelectedValue = s.SucursalId.Value Else cboSucursal.SelectedIndex = -1
        chkTodasSucursales.Checked = s.AccesoTodasSucursales
        chkActivo.Checked = s.Activo
        btnBaja.Text = If(s.Activo, "Dar de baja", "Reactivar")
    End Sub

    Private Sub Limpiar()
        editando = 0
        txtNombre.Clear()
        txtCodigo.Clear()
        chkTodasSucursales.Checked = True
        chkActivo.Checked = True
        btnBaja.Text = "Dar de baja"
        txtNombre.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The trimmed name must have at least 3 characters; "ab " trims to 2 and is rejected.
        If txtNombre.Text.Trim().Length < 3 Then
            MessageBox.Show("Escribe el nombre del surtidor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtNombre.Focus()
            Return
        End If
        ' Only a positive integer id is sent: a selected value 7 gives 7, while no selection or 0
        ' sends Nothing.
        Dim sucId As Integer? = Nothing
        If cboSucursal.SelectedValue IsNot Nothing Then
            Dim n As Integer
            If Integer.TryParse(Convert.ToString(cboSucursal.SelectedValue), n) AndAlso n > 0 Then sucId = n
        End If
        Try
            ClienteApi.GuardarSurtidor(New SurtidorDTO() With {
                .Id = editando,
                .Codigo = txtCodigo.Text.Trim(),
                .Nombre = txtNombre.Text.Trim(),
                .SucursalId = sucId,
                .AccesoTodasSucursales = chkTodasSucursales.Checked,
                .Activo = chkActivo.Checked
            }, Nothing)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' The form is cleared before reloading, so the next edit starts with editando at 0.
        Limpiar()
        Cargar()
    End Sub

    Private Sub CambiarBaja(sender As Object, e As EventArgs)
        Dim s = Seleccionado()
        If s Is Nothing Then
            MessageBox.Show("Elige un surtidor de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim accion = If(s.Activo, "dar de baja", "reactivar")
        ' The confirmation defaults to No (Button2), so pressing Enter does not change the status.
        If MessageBox.Show("Vas a " & accion & " a:" & vbNewLine & vbNewLine _
                           & "    " & s.Codigo & " - " & s.Nombre & vbNewLine & vbNewLine _
                           & "Continuar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Try
                ' Sends the opposite of the current Activo flag, so one button serves both to
                ' deactivate and to reactivate.
                ClienteApi.CambiarActivoSurtidor(s.Id, Not s.Activo)
            Catch ex As Exception
                MessageBox.Show("No se pudo cambiar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            Cargar()
        End If
    End Sub

End Class

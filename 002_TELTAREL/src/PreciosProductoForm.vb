''' <summary>
''' Consulta de precios de un producto: se teclea o escanea el codigo (o parte de la descripcion) y
''' se ven sus listas con los rangos y precios que cobra la caja en la sucursal.
''' </summary>
Public Class PreciosProductoForm
    Inherits Form

    Private ReadOnly txtBuscar As New TextBox
    ''' <summary>
    ''' Only one row can be selected, so the current row always identifies the single product whose
    ''' prices MostrarSeleccionado loads.
    ''' </summary>
    Private ReadOnly gridArticulos As New DataGridView With {.Left = 16, .Top = 48, .Width = 600, .Height = 150, .ReadOnly = True,
        .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly lblArticulo As New Label With {.Left = 16, .Top = 206, .Width = 600, .Height = 22, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
    Private ReadOnly gridPrecios As New DataGridView With {.Left = 16, .Top = 232, .Width = 600, .Height = 180, .ReadOnly = True,
        .AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}

    Public Sub New()
        Text = "Precios de producto"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(632, 426)
        UiHelpers.AgregarCampo(Me, "Codigo o descripcion", 16, 16, txtBuscar, 300)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Top = 12, .Width = 100, .Height = 28}
        btnBuscar.Left = txtBuscar.Right + 8
        ' Enter in the search box runs the same search as the button.
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          ' SuppressKeyPress keeps the Enter key from reaching the
                                          ' text box after the search is launched.
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
                                      End Sub
        ' Each change of the selected product reloads its price lines.
        AddHandler gridArticulos.SelectionChanged, Sub() MostrarSeleccionado()
        gridPrecios.Columns.Add("lista", "Lista")
        gridPrecios.Columns.Add("rango", "Cantidad")
        gridPrecios.Columns.Add("precio", "Precio")
        gridPrecios.Columns("precio").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Controls.AddRange({btnBuscar, gridArticulos, lblArticulo, gridPrecios})
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Buscar()
        If txtBuscar.Text.Trim() = "" Then
            MessageBox.Show("Escribe el codigo o parte de la descripcion del producto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' The trimmed text is used for both the empty check and the query, so leading or
            ' trailing spaces never change the results.
            gridArticulos.DataSource = ClienteApi.BuscarArticulos(txtBuscar.Text.Trim(), Nothing, False, False)
            For Each c As DataGridViewColumn In gridArticulos.Columns
                ' Every column except codigo and descripcion is hidden, but the id column stays in
                ' the row because MostrarSeleccionado reads it from there.
                c.Visible = c.Name = "codigo" OrElse c.Name = "descripcion"
            Next
            ' With no results there is no row to select, so the label and the price grid are reset
            ' here instead.
            If gridArticulos.Rows.Count = 0 Then
                lblArticulo.Text = "No se encontro ningun producto."
                gridPrecios.Rows.Clear()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarSeleccionado()
        ' Nothing happens when no row is current or when the bound result has no id column, such
        ' as before the first search.
        If gridArticulos.CurrentRow Is Nothing OrElse Not gridArticulos.Columns.Contains("id") Then Return
        Dim id = CInt(gridArticulos.CurrentRow.Cells("id").Value)
        ' The grid is cleared before the server calls, so a failure never leaves the previous
        ' product's prices on screen.
        gridPrecios.Rows.Clear()
        Try
            Dim sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            ' When the user has no open cash session, sesionCaja is Nothing and Nothing is passed
            ' as the session id.
            Dim dto = ClienteApi.ObtenerPreciosCaja(id, Sesion.SucursalPrincipalID, sesionCaja?.Id)
            lblArticulo.Text = dto.Codigo & " - " & dto.Descripcion
            For Each l In dto.Lineas
                ' A line with Desde 0 or less and Hasta 99999 or more shows "Cualquiera". Desde 3
                ' with Hasta 99999 shows "3 a en adelante", and Desde 1 with Hasta 2.5 shows "1 a
                ' 2.5", because "0.###" drops trailing zeros.
                gridPrecios.Rows.Add(l.Lista, If(l.Desde <= 0D AndAlso l.Hasta >= 99999D, "Cualquiera", $"{l.Desde:0.###} a {If(l.Hasta >= 99999D, "en adelante", l.Hasta.ToString("0.###"))}"), FormatoPos.MonedaConSigno(l.Precio))
            Next
        Catch ex As Exception
            ' The error goes to the label rather than a message box, and the price grid stays
            ' empty.
            lblArticulo.Text = "No se pudieron leer los precios: " & ex.Message
        End Try
    End Sub

End Class

''' <summary>
''' Existencias en el grupo: se busca un articulo y se ven sus existencias, apartados y disponible en cada almacen
''' de las sucursales propias y de las empresas hermanas (GET /api/inventario/existencias-grupo/{id}).
''' articuloId/codigo: el articulo que se consulta al abrir (0 y "" = ninguno).
''' </summary>
Public Class ExistenciasGrupoForm
    Inherits Form

    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar"}
    Private ReadOnly gridArticulos As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly gridExistencias As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly lblArticulo As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}

    ''' <summary>Abre la consulta como dialogo desde la caja o el escritorio de almacen, con letra grande.</summary>
    Public Shared Sub AbrirDesdeCaja(duenio As IWin32Window, articuloId As Integer, codigo As String)
        Using f As New ExistenciasGrupoForm(articuloId, codigo)
            f.Font = New Font("Segoe UI", 11)
            f.ShowDialog(duenio)
        End Using
    End Sub

    Public Sub New(articuloId As Integer, codigo As String)
        Text = "Existencias en el grupo"
        Width = 1000
        Height = 620
        StartPosition = FormStartPosition.CenterParent
        UiHelpers.AgregarCampo(Me, "Articulo", 16, 20, txtBuscar, 300)
        btnBuscar.SetBounds(txtBuscar.Right + 10, 14, 100, 30)
        gridArticulos.SetBounds(16, 56, 950, 190)
        gridArticulos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblArticulo.SetBounds(16, 254, 950, 26)
        gridExistencias.SetBounds(16, 284, 950, 280)
        gridExistencias.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.AddRange({btnBuscar, gridArticulos, lblArticulo, gridExistencias})
        AddHandler btnBuscar.Click, Sub() Buscar()
        ' SuppressKeyPress keeps the Enter key from reaching the text box after it starts the
        ' search.
        AddHandler txtBuscar.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
        AddHandler gridArticulos.SelectionChanged, Sub() MostrarExistencias()
        TemaVisual.AplicarTema(Me)
        ' A Nothing codigo becomes "", so the check below sees an empty search box.
        txtBuscar.Text = If(codigo, "")
        ' A known id is queried directly, using codigo as the title. Otherwise a given code is
        ' searched once the form is shown. With neither, the form waits for the user.
        If articuloId > 0 Then
            AddHandler Shown, Sub() Consultar(articuloId, codigo)
        ElseIf txtBuscar.Text <> "" Then
            AddHandler Shown, Sub() Buscar()
        End If
    End Sub

    Private Sub Buscar()
        If txtBuscar.Text.Trim() = "" Then
            MessageBox.Show("Escribe el codigo o parte de la descripcion del articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtBuscar.Focus() : Return
        End If
        Try
            gridArticulos.DataSource = ClienteApi.BuscarArticulos(txtBuscar.Text.Trim(), Nothing, False, False)
            For Each c As DataGridViewColumn In gridArticulos.Columns
                ' Only codigo and descripcion are shown. The id column stays in the data because
                ' MostrarExistencias reads it.
                c.Visible = c.Name = "codigo" OrElse c.Name = "descripcion"
            Next
            ' With no matches, the lower grid and the label are cleared so they do not keep
            ' showing the previous article.
            If gridArticulos.Rows.Count = 0 Then
                gridExistencias.DataSource = Nothing
                lblArticulo.Text = "Ningun articulo activo coincide."
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarExistencias()
        ' The Contains check skips selection events raised before the grid has bound columns, such
        ' as those fired while DataSource is being replaced.
        If gridArticulos.CurrentRow Is Nothing OrElse Not gridArticulos.Columns.Contains("id") Then Return
        Dim c = gridArticulos.CurrentRow.Cells
        ' The title is built as "codigo - descripcion" from the chosen row.
        Consultar(Convert.ToInt32(c("id").Value), Convert.ToString(c("codigo").Value) & " - " & Convert.ToString(c("descripcion").Value))
    End Sub

    Private Sub Consultar(articuloId As Integer, titulo As String)
        Try
            Dim dt = ClienteApi.ObtenerExistenciasGrupo(articuloId)
            gridExistencias.DataSource = dt
            If gridExistencias.Columns.Contains("propia") Then gridExistencias.Columns("propia").Visible = False
            ' DBNull values are skipped, and a missing column gives 0. For example, almacenes with
            ' 2.5, 0 and DBNull give 2.5, which "0.####" prints as "2.5" next to "en 3
            ' almacen(es)".
            Dim disponible = dt.Rows.Cast(Of DataRow)().Where(Function(r) dt.Columns.Contains("disponible") AndAlso Not IsDBNull(r("disponible"))).
                Sum(Function(r) Convert.ToDecimal(r("disponible")))
            lblArticulo.Text = titulo & ": " & disponible.ToString("0.####") & " disponible en " & dt.Rows.Count & " almacen(es)."
        Catch ex As Exception
            ' On failure the grid is emptied so old figures are not read as belonging to this
            ' article.
            gridExistencias.DataSource = Nothing
            lblArticulo.Text = "No se pudieron leer las existencias: " & ex.Message
        End Try
    End Sub
End Class

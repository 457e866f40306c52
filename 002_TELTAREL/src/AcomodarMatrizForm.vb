''' <summary>
''' Acomodar la matriz de productos de la venta tactil: se elige la linea y se suben o bajan sus
''' productos (el orden en que salen los botones); Automatico la regresa al orden de lo mas vendido.
''' Rutas /api/articulos/matriz-pos.
''' </summary>
Public Class AcomodarMatrizForm
    Inherits Form

    ''' <summary>
    ''' Choosing a line here reloads the grid through the SelectedIndexChanged handler. The list
    ''' holds the article lines from the generic catalog, with "id" as the value and "descripcion"
    ''' as the text.
    ''' </summary>
    Private ReadOnly cboLinea As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The grid is read-only and allows one full-row selection, so each Subir or Bajar click acts
    ''' on exactly one product, the current row.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.Left = 16, .Top = 52, .Width = 560, .Height = 420, .ReadOnly = True,
        .AllowUserToAddRows = False, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .MultiSelect = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New()
        Text = "Acomodar matriz de productos"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(730, 490)
        UiHelpers.AgregarCampo(Me, "Linea", 16, 16, cboLinea, 300)
        Dim btnSubir As New Button With {.Text = "Subir", .Left = 592, .Top = 52, .Width = 120, .Height = 40, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim btnBajar As New Button With {.Text = "Bajar", .Left = 592, .Top = 100, .Width = 120, .Height = 40, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Dim btnAutomatico As New Button With {.Text = "Automatico", .Left = 592, .Top = 170, .Width = 120, .Height = 40, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnSubir.Click, Sub() Mover(-1)
        AddHandler btnBajar.Click, Sub() Mover(1)
        AddHandler btnAutomatico.Click, Sub() Automatico()
        ' Changing the line reloads its products and passes 0 as the article to keep selected.
        AddHandler cboLinea.SelectedIndexChanged, Sub() Cargar(0)
        Controls.AddRange({grid, btnSubir, btnBajar, btnAutomatico})
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("orden_pos", "Lugar", 60), SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 100),
            SelectorColumnasGrid.ColumnaVisible("descripcion", "Descripcion", 260), SelectorColumnasGrid.ColumnaVisible("precio_venta1", "Precio", 90))
        ' DisplayMember and ValueMember are set before DataSource, so the binding uses them from
        ' the start. The SelectedIndexChanged handler is already attached, so binding the lines
        ' can trigger the first Cargar.
        Try
            cboLinea.DisplayMember = "descripcion"
            cboLinea.ValueMember = "id"
            cboLinea.DataSource = ClienteApi.ObtenerCatalogoGenerico("cat_lineas_articulo", True)
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las lineas: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        TemaVisual.AplicarTema(Me)
    End Sub

    Private ReadOnly Property LineaId As Integer
        Get
            ' LineaId is 0 while nothing is selected or SelectedValue is not an Integer. Cargar
            ' and Automatico treat 0 as "no line" and return without calling the server.
            Return If(TypeOf cboLinea.SelectedValue Is Integer, CInt(cboLinea.SelectedValue), 0)
        End Get
    End Property

    ''' <summary>Los productos de la linea en su orden; deja elegido el articulo dado.</summary>
    Private Sub Cargar(articuloId As Integer)
        If LineaId = 0 Then Return
        Try
            grid.DataSource = ClienteApi.ObtenerMatrizDeLinea(LineaId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' These columns are hidden but stay in each row, because Mover and the reselect loop below
        ' read the "id" cell.
        For Each c As DataGridViewColumn In grid.Columns
            If {"id", "nombre_corto", "imagen_hash"}.Contains(c.Name) Then c.Visible = False
        Next
        If grid.Columns.Contains("precio_venta1") Then grid.Columns("precio_venta1").DefaultCellStyle.Format = "N2"
        For Each r As DataGridViewRow In grid.Rows
            ' The moved article is reselected by its id. A hidden cell cannot be the current cell,
            ' so the visible "codigo" cell is used instead. This keeps the same product chosen, so
            ' repeated Subir clicks keep moving it.
            If CInt(r.Cells("id").Value) = articuloId Then grid.CurrentCell = r.Cells("codigo") : Exit For
        Next
    End Sub

    ''' <summary>
    ''' The offset is -1 for Subir and +1 for Bajar. For example, Subir on the product in place 3
    ''' sends -1 for its id, and the server does the actual reordering.
    ''' </summary>
    Private Sub Mover(desplazamiento As Integer)
        If grid.CurrentRow Is Nothing Then
            MessageBox.Show("Elige el producto que quieres mover.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim id = CInt(grid.CurrentRow.Cells("id").Value)
        Try
            ' The server moves the product first, and only then does the grid reload with that id,
            ' so the new order is shown with the product still selected.
            ClienteApi.MoverProductoEnMatriz(id, desplazamiento)
            Cargar(id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Automatico()
        If LineaId = 0 Then Return
        If MessageBox.Show("La linea volvera al orden automatico (lo mas vendido primero). ¿Continuar?", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ' After the reset, the grid reloads with 0, so no particular product stays selected.
            ClienteApi.VolverMatrizAAutomatico(LineaId)
            Cargar(0)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class

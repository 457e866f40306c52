' Edits one article's minimum, reorder point and maximum stock for each warehouse of a chosen
' branch. The constructor lays out the controls, fills the branch combo from the branches catalog
' and loads the grid once. After that, every branch change reloads the grid from
' ClienteApi.ObtenerLimitesInventario. Guardar turns every grid row back into a
' LineaLimiteInventarioInfo, sends the whole list, writes a log entry and closes the form.
Imports System.Windows.Forms

Public Class ArticuloLimitesInventarioForm

    Private ReadOnly articuloId As Integer
    Private ReadOnly articuloCodigo As String
    Private ReadOnly articuloDescripcion As String

    Public Sub New(articuloId As Integer, codigo As String, descripcion As String)
        Me.articuloId = articuloId
        articuloCodigo = codigo
        articuloDescripcion = descripcion
        Me.Text = "Limite de inventarios"
        Me.Width = 700
        Me.Height = 470
        Construir()
        ' Branches must be bound before Cargar runs, because Cargar reads the combo's
        ' SelectedValue to choose which limits to fetch.
        CargarSucursales()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Producto", .Left = 25, .Top = 25, .Width = 80})
        Me.Controls.Add(New Label With {.Text = articuloCodigo & " - " & articuloDescripcion, .Left = 115, .Top = 25, .Width = 420})

        Me.Controls.Add(New Label With {.Text = "Sucursal", .Left = 25, .Top = 58, .Width = 80})
        cboSucursal.SetBounds(115, 55, 300, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboSucursal)
        ' Switching branch discards any unsaved edits in the grid, since the table is simply
        ' fetched again.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        Dim boton As New Button With {.Text = "Guardar", .Left = 530, .Top = 52, .Width = 110}
        Me.Controls.Add(boton)
        AddHandler boton.Click, AddressOf Guardar

        grid.SetBounds(25, 95, 615, 300)
        grid.AllowUserToAddRows = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
    End Sub

    Private Sub CargarSucursales()
        Dim tabla = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        cboSucursal.DataSource = tabla
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Cargar()
        ' While the combo is being bound and ValueMember is not yet set, SelectedValue is the
        ' DataRowView itself rather than an id, so loading is skipped; the explicit Cargar call in
        ' the constructor covers the first load.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return
        Dim tabla = ClienteApi.ObtenerLimitesInventario(articuloId, CInt(cboSucursal.SelectedValue))
        grid.DataSource = tabla
        If grid.Columns.Contains("almacen_id") Then grid.Columns("almacen_id").Visible = False
        If grid.Columns.Contains("almacen") Then grid.Columns("almacen").ReadOnly = True
        grid.Columns("almacen").HeaderText = "Almacen"
        grid.Columns("minimo").HeaderText = "Minimo"
        grid.Columns("punto_reorden").HeaderText = "Punto de reorden"
        grid.Columns("maximo").HeaderText = "Maximo"
        ' The three editable quantity columns are right-aligned like numbers.
        For Each col In {"minimo", "punto_reorden", "maximo"}
            grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim lineas As New List(Of LineaLimiteInventarioInfo)
        For Each row As DataGridViewRow In grid.Rows
            If Not row.IsNewRow Then
                ' An empty or DBNull cell is saved as 0; any other text is parsed with the current
                ' culture, and text that is not a number makes Decimal.Parse throw before anything
                ' is sent.
                lineas.Add(New LineaLimiteInventarioInfo With {
                    .AlmacenId = CInt(row.Cells("almacen_id").Value),
                    .Minimo = Decimal.Parse(If(row.Cells("minimo").Value Is Nothing OrElse IsDBNull(row.Cells("minimo").Value), "0", row.Cells("minimo").Value.ToString())),
                    .PuntoReorden = Decimal.Parse(If(row.Cells("punto_reorden").Value Is Nothing OrElse IsDBNull(row.Cells("punto_reorden").Value), "0", row.Cells("punto_reorden").Value.ToString())),
                    .Maximo = Decimal.Parse(If(row.Cells("maximo").Value Is Nothing OrElse IsDBNull(row.Cells("maximo").Value), "0", row.Cells("maximo").Value.ToString()))
                })
            End If
        Next
        ' Only the article id goes with the lines; each line carries its own almacen_id, so the
        ' branch selection is not passed here.
        ClienteApi.GuardarLimitesInventario(articuloId, lineas)
        ClienteApi.RegistrarBitacora("GUARDAR", "existencias_articulo_limites", articuloId, articuloCodigo)
        Me.Close()
    End Sub

End Class

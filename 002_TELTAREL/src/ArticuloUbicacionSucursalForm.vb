''' <summary>
''' Lets the user set a location for one product in each warehouse of a chosen branch. The
''' constructor builds the controls, fills the branch list from the generic catalog and loads the
''' grid for the first branch. Changing the branch reloads the grid through the API. Guardar sends
''' the grid's rows in one call, writes a log entry with the product id and code, and closes the
''' form. Cargar expects the grid to bring the almacen_id and ubicacion columns.
''' </summary>
Public Class ArticuloUbicacionSucursalForm
    Inherits Form

    Private ReadOnly articuloId As Integer
    Private ReadOnly articuloCodigo As String
    Private ReadOnly articuloDescripcion As String
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly grid As New DataGridView()

    Public Sub New(articuloId As Integer, codigo As String, descripcion As String)
        Me.articuloId = articuloId
        articuloCodigo = codigo
        articuloDescripcion = descripcion
        Me.Text = "Ubicacion por almacen"
        Me.Width = 700
        Me.Height = 470
        Construir()
        ' Branches must load before Cargar runs, because Cargar needs a selected branch id from
        ' the combo.
        CargarSucursales()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Producto", .Left = 25, .Top = 25, .Width = 80})
        Me.Controls.Add(New Label() With {.Text = articuloCodigo & " - " & articuloDescripcion, .Left = 115, .Top = 25, .Width = 420})
        Me.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 25, .Top = 58, .Width = 80})
        cboSucursal.SetBounds(115, 55, 300, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboSucursal)
        ' The handler is attached before CargarSucursales binds the data, so it also fires while
        ' the combo is being filled. That is why Cargar filters out incomplete selections.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 530, .Top = 52, .Width = 110}
        Me.Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Guardar

        grid.SetBounds(25, 95, 615, 300)
        grid.AllowUserToAddRows = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
    End Sub

    Private Sub CargarSucursales()
        Dim dt As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        cboSucursal.DataSource = dt
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Cargar()
        ' While DataSource is being set and ValueMember is not yet "id", SelectedValue can be the
        ' whole DataRowView, so loading waits until it is a real id.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return
        Dim dt As DataTable = ClienteApi.ObtenerUbicacionesPorSucursal(articuloId, CInt(cboSucursal.SelectedValue))
        grid.DataSource = dt
        If grid.Columns.Contains("almacen_id") Then grid.Columns("almacen_id").Visible = False
        If grid.Columns.Contains("almacen") Then grid.Columns("almacen").ReadOnly = True
        grid.Columns("almacen").HeaderText = "Almacen"
        grid.Columns("ubicacion").HeaderText = "Ubicacion"
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim lineas As New List(Of LineaUbicacionInfo)
        For Each fila As DataGridViewRow In grid.Rows
            If fila.IsNewRow Then Continue For
            ' A location left empty, or Nothing, is sent as an empty string. Every grid row is
            ' sent, whether or not the user edited it.
            lineas.Add(New LineaUbicacionInfo() With {
                .AlmacenId = CInt(fila.Cells("almacen_id").Value),
                .Ubicacion = If(fila.Cells("ubicacion").Value Is Nothing, "", fila.Cells("ubicacion").Value.ToString())})
        Next
        ClienteApi.GuardarUbicaciones(articuloId, lineas)
        ClienteApi.RegistrarBitacora("GUARDAR", "existencias_articulo_ubicacion", articuloId, articuloCodigo)
        Me.Close()
    End Sub
End Class

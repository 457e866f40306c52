''' <summary>
''' Pedir traspaso: el almacen que pide (de la sucursal elegida) captura los articulos y cantidades que necesita
''' y la solicitud queda abierta para que otro almacen la surta (POST /api/traspasos/solicitud).
''' multisucursal: rama MS (entre sucursales); si no, EA (entre almacenes). Un articulo dado llega ya en la captura.
''' </summary>
Public Class SolicitudTraspasoForm
    Inherits Form

    ''' <summary>
    ''' When true, the request goes with branch code "MS"; otherwise it goes with "EA". The flag
    ''' also picks the window title.
    ''' </summary>
    Private ReadOnly multisucursal As Boolean
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtArticulo As New TextBox
    Private ReadOnly txtCantidad As New TextBox With {.Text = "1"}
    Private ReadOnly btnAgregar As New Button With {.Text = "Agregar"}
    ''' <summary>
    ''' The grid is editable, so the user can correct a quantity in place. Solicitar commits any
    ''' pending cell edit and skips rows whose quantity is empty or not above zero.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly btnSolicitar As New Button With {.Text = "Solicitar"}
    Private ReadOnly lblResultado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Backing table for the grid, with columns ArticuloId, Codigo, Descripcion and Cantidad.
    ''' Agregar keeps at most one row per article.
    ''' </summary>
    Private ReadOnly renglones As New DataTable()

    Public Sub New(multisucursal As Boolean, articuloId As Integer?, codigo As String, descripcion As String)
        Me.multisucursal = multisucursal
        Text = If(multisucursal, "Pedir traspaso a otra sucursal", "Pedir traspaso entre almacenes")
        Width = 860
        Height = 580
        StartPosition = FormStartPosition.CenterParent
        ' The columns must exist before the incoming article is added at the end of the
        ' constructor and before the grid binds to the table.
        renglones.Columns.Add("ArticuloId", GetType(Integer))
        renglones.Columns.Add("Codigo", GetType(String))
        renglones.Columns.Add("Descripcion", GetType(String))
        renglones.Columns.Add("Cantidad", GetType(Decimal))
        UiHelpers.AgregarCampo(Me, "Sucursal que pide", 16, 20, cboSucursal, 240)
        UiHelpers.AgregarCampo(Me, "Almacen que pide", cboSucursal.Right + 16, 20, cboAlmacen, 240)
        UiHelpers.AgregarCampo(Me, "Articulo (codigo)", 16, 56, txtArticulo, 200)
        UiHelpers.AgregarCampo(Me, "Cantidad", txtArticulo.Right + 12, 56, txtCantidad, 80)
        btnAgregar.SetBounds(txtCantidad.Right + 10, 50, 100, 30)
        grid.SetBounds(16, 92, 810, 330)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.DataSource = renglones
        Controls.AddRange({btnAgregar, grid})
        UiHelpers.AgregarCampo(Me, "Observaciones", 16, 440, txtObservaciones, 560)
        btnSolicitar.SetBounds(16, 476, 160, 36)
        lblResultado.SetBounds(190, 476, 630, 40)
        For Each c As Control In {txtObservaciones, btnSolicitar, lblResultado}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(c)
        Next
        ' ArticuloId is needed to build the request lines but is not shown to the user. Hiding it
        ' on every binding completion keeps it hidden whatever columns the grid generates.
        AddHandler grid.DataBindingComplete, Sub() If grid.Columns.Contains("ArticuloId") Then grid.Columns("ArticuloId").Visible = False
        ' This handler is registered before LlenarSucursales, so filling the branch combo fires it
        ' and the warehouses of the first branch load at once.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() LlenarAlmacenes(cboSucursal, cboAlmacen)
        AddHandler btnAgregar.Click, Sub() Agregar()
        ' Enter adds the article. SuppressKeyPress keeps the key from reaching the text box.
        AddHandler txtArticulo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Agregar()
        AddHandler btnSolicitar.Click, Sub() Solicitar()
        LlenarSucursales(cboSucursal)
        ' An article passed in starts the capture with quantity 1. Its code and description are
        ' shown as given, without a lookup.
        If articuloId.HasValue Then renglones.Rows.Add(articuloId.Value, codigo, descripcion, 1D)
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Las sucursales del catalogo que el usuario puede ver.</summary>
    Friend Shared Sub LlenarSucursales(cbo As ComboBox)
        ' The text and value columns are named before DataSource is set, so the binding shows
        ' "nombre" and ValorCombo reads "id".
        cbo.DisplayMember = "nombre"
        cbo.ValueMember = "id"
        cbo.DataSource = Sesion.FiltrarSucursalesPermitidas(ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True), "id")
    End Sub

    ''' <summary>Los almacenes permitidos de la sucursal elegida.</summary>
    Friend Shared Sub LlenarAlmacenes(cboSuc As ComboBox, cboAlm As ComboBox)
        ' With no branch value, the warehouse combo keeps whatever list it already had.
        Dim sucursalId = modMaquilaUi.ValorCombo(cboSuc)
        If Not sucursalId.HasValue Then Return
        cboAlm.DisplayMember = "etiqueta"
        cboAlm.ValueMember = "id"
        cboAlm.DataSource = Sesion.FiltrarAlmacenesPermitidos(ClienteApi.ObtenerAlmacenesDeSucursalParaCombo(sucursalId.Value), "id")
    End Sub

    ''' <summary>Agrega el articulo cuyo codigo esta capturado con la cantidad pedida.</summary>
    Private Sub Agregar()
        Dim cantidad As Decimal
        ' Rejects text that is not a number, and zero or negative amounts such as "0" or "-2".
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), cantidad) OrElse cantidad <= 0D Then
            MessageBox.Show("Captura una cantidad mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCantidad.Focus() : Return
        End If
        Dim codigo = txtArticulo.Text.Trim()
        ' An empty code skips the server lookup and falls into the not-found message.
        Dim id = If(codigo = "", Nothing, ClienteApi.BuscarArticuloExacto(codigo))
        If Not id.HasValue Then
            MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtArticulo.Focus() : Return
        End If
        Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(id.Value)
        ' If the article is already in the table, the quantities add up. For example, capturing
        ' the same code with 2 and then with 3 gives one row with 5.
        Dim existente = renglones.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CInt(r("ArticuloId")) = id.Value)
        If existente IsNot Nothing Then
            existente("Cantidad") = CDec(existente("Cantidad")) + cantidad
        Else
            ' When the extra info is missing, the typed code is shown and the description stays
            ' blank.
            renglones.Rows.Add(id.Value, If(info?.Codigo, codigo), If(info?.Descripcion, ""), cantidad)
        End If
        ' Resets for the next capture: the quantity goes back to 1 and focus returns to the code
        ' box.
        txtArticulo.Clear() : txtCantidad.Text = "1" : txtArticulo.Focus()
    End Sub

    Private Sub Solicitar()
        ' Commits a quantity the user is still editing in the grid, so the lines below read it.
        grid.EndEdit()
        Dim almacenId = modMaquilaUi.ValorCombo(cboAlmacen), sucursalId = modMaquilaUi.ValorCombo(cboSucursal)
        If Not almacenId.HasValue OrElse Not sucursalId.HasValue Then
            MessageBox.Show("Elige la sucursal y el almacen que piden.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' Only rows with a positive quantity become request lines. A row edited to 0 or left empty
        ' is dropped without warning.
        Dim lineas = renglones.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r("Cantidad")) AndAlso CDec(r("Cantidad")) > 0D).
            Select(Function(r) New LineaSolicitudTraspasoDTO With {.ArticuloId = CInt(r("ArticuloId")), .Cantidad = CDec(r("Cantidad"))}).ToList()
        If lineas.Count = 0 Then
            MessageBox.Show("Agrega al menos un articulo con cantidad mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtArticulo.Focus() : Return
        End If
        Try
            ' The server returns the document id. The chosen branch and warehouse go as the
            ' requesting side, with the observations trimmed.
            Dim id = ClienteApi.CrearSolicitudTraspaso(almacenId.Value, sucursalId.Value, lineas, txtObservaciones.Text.Trim(), If(multisucursal, "MS", "EA"))
            lblResultado.Text = "Solicitud registrada (documento " & id & ", " & lineas.Count & " renglon(es)); queda pendiente de surtir."
            ' The captured lines and notes are cleared only on success. Branch and warehouse stay
            ' chosen for another request, and on an error everything stays for a retry.
            renglones.Rows.Clear()
            txtObservaciones.Clear()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

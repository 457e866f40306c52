' Records a surtido against a pending transfer request. The user picks a branch and the warehouse
' that supplies, then chooses a request with BuscarDocumentoCadenaForm. Its pending lines fill an
' editable grid backed by a DataTable. Guardar checks each quantity against its pending amount,
' sends the lines through ClienteApi.RegistrarSurtidoTraspaso, tries to print the resulting
' document, and resets the grid and request state. The constructor flag decides whether the search
' is limited to the selected branch and which surtido type code is sent.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms

Public Class SurtirTraspasoForm
    Inherits Form

    ''' <summary>
    ''' Chosen by the caller. It controls the title, the branch filter used in the request search,
    ''' and the type code sent when saving.
    ''' </summary>
    Private ReadOnly permitirOtraSucursal As Boolean

    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly cboAlmacen As New ComboBox()
    Private ReadOnly lblSolicitud As New Label() With {.Text = "(ninguna)", .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly grid As New DataGridView()

    ''' <summary>
    ''' Set only by BuscarSolicitud and cleared after a successful save. Guardar refuses to run
    ''' while it has no value.
    ''' </summary>
    Private solicitudSeleccionadaId As Long?

    ''' <summary>
    ''' Construir runs before CargarSucursales because binding the branch list raises
    ''' SelectedIndexChanged, which loads warehouses into the combo that must already exist.
    ''' </summary>
    Public Sub New(permitirOtraSucursal As Boolean)
        Me.permitirOtraSucursal = permitirOtraSucursal
        Text = If(permitirOtraSucursal, "Surtir traspaso (otra sucursal)", "Surtir traspaso")
        Width = 820
        Height = 580
        Construir()
        CargarSucursales()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim y = 20

        Me.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 20, .Top = y, .Width = 70})
        cboSucursal.SetBounds(100, y - 3, 220, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        ' Each branch change reloads the warehouse combo with that branch's warehouses.
        AddHandler cboSucursal.SelectedIndexChanged, AddressOf CargarAlmacenes
        Me.Controls.Add(cboSucursal)

        Me.Controls.Add(New Label() With {.Text = "Almacen que surte", .Left = 340, .Top = y, .Width = 110})
        cboAlmacen.SetBounds(460, y - 3, 220, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboAlmacen)

        y = 54
        Dim btnBuscar As New Button() With {.Text = "Buscar solicitud pendiente...", .Left = 20, .Top = y, .Width = 220}
        AddHandler btnBuscar.Click, AddressOf BuscarSolicitud
        Me.Controls.Add(btnBuscar)
        Me.Controls.Add(New Label() With {.Text = "Solicitud:", .Left = 260, .Top = y + 4, .Width = 70})
        lblSolicitud.SetBounds(330, y + 4, 350, 24)
        Me.Controls.Add(lblSolicitud)

        y = 90
        Me.Controls.Add(New Label() With {.Text = "Observaciones", .Left = 20, .Top = y, .Width = 100})
        txtObservaciones.SetBounds(130, y - 3, 630, 24)
        Me.Controls.Add(txtObservaciones)

        y = 130
        grid.SetBounds(20, y, 760, 340)
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)

        ' Binds an empty typed table, so the grid's columns exist before any request is chosen.
        InicializarGrid()

        Dim btnGuardar As New Button() With {.Text = "Guardar surtido", .Left = 20, .Top = 485, .Width = 180, .Height = 34}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Me.Controls.Add(btnGuardar)
    End Sub

    ''' <summary>
    ''' Guardar later rebuilds the grid by calling this again; the new empty table replaces the old
    ''' one, along with its columns.
    ''' </summary>
    Private Sub InicializarGrid()
        Dim tabla As New DataTable()
        tabla.Columns.Add("ArticuloId", GetType(Integer))
        tabla.Columns.Add("Codigo", GetType(String))
        tabla.Columns.Add("Descripcion", GetType(String))
        tabla.Columns.Add("Pendiente", GetType(Decimal))
        tabla.Columns.Add("Cantidad", GetType(Decimal))
        tabla.Columns.Add("Unidad", GetType(String))
        tabla.Columns.Add("UnidadId", GetType(Integer))
        tabla.Columns.Add("DetalleReferenciaId", GetType(Long))
        grid.DataSource = tabla

        ' The id columns stay hidden in the table because Guardar reads them to build each line.
        For Each oculta In New String() {"ArticuloId", "UnidadId", "DetalleReferenciaId"}
            If grid.Columns.Contains(oculta) Then grid.Columns(oculta).Visible = False
        Next
        ConfigurarColumna("Codigo", "Codigo", 90, True)
        ConfigurarColumna("Descripcion", "Descripcion", 240, True)
        ConfigurarColumna("Pendiente", "Pendiente en solicitud", 130, True)
        ' Only the quantity column is editable; every other column is read-only.
        ConfigurarColumna("Cantidad", "A surtir", 90, False)
        ConfigurarColumna("Unidad", "Unidad", 90, True)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer, soloLectura As Boolean)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
            grid.Columns(nombre).ReadOnly = soloLectura
        End If
    End Sub

    Private Sub CargarSucursales()
        Dim tabla = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
        cboSucursal.DataSource = tabla
    End Sub

    Private Sub CargarAlmacenes()
        ' It returns early while SelectedValue is Nothing or still a DataRowView, as it can be
        ' during binding, so CInt only receives an id.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return
        Dim tabla = ClienteApi.ObtenerAlmacenesDeSucursalParaCombo(CInt(cboSucursal.SelectedValue))
        ' The list is narrowed by Sesion.FiltrarAlmacenesPermitidos using the "id" column before
        ' it is bound.
        tabla = Sesion.FiltrarAlmacenesPermitidos(tabla, "id")
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = tabla
    End Sub

    Private Sub BuscarSolicitud(sender As Object, e As EventArgs)
        If cboSucursal.SelectedValue Is Nothing OrElse cboAlmacen.SelectedValue Is Nothing Then
            MessageBox.Show("Selecciona primero la sucursal y el almacen que va a surtir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Without permission for other branches, the search is limited to the selected branch;
        ' with it, Nothing is passed and no branch filter is applied.
        Dim sucFiltro As Integer? = If(Not permitirOtraSucursal, CInt(cboSucursal.SelectedValue), CType(Nothing, Integer?))
        Using buscador As New BuscarDocumentoCadenaForm("TRASPASO_CICLO", 1, "", Nothing, True, True, False, sucFiltro)
            If buscador.ShowDialog(Me) <> DialogResult.OK Then Return
            solicitudSeleccionadaId = buscador.SelectedDocumentoId
            lblSolicitud.Text = "#" & buscador.SelectedDocumentoId.ToString()
            Dim tabla = TryCast(grid.DataSource, DataTable)
            ' The grid is emptied before the lines are fetched. So if a request has no pending
            ' lines, the id stays selected but the grid is empty, and Guardar stops at its
            ' empty-table check.
            tabla.Rows.Clear()
            Dim renglones = ClienteApi.ObtenerLineasPendientesSurtido(buscador.SelectedDocumentoId)
            If renglones.Rows.Count = 0 Then
                MessageBox.Show("Esa solicitud ya no tiene renglones pendientes de surtir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            For Each fila As DataRow In renglones.Rows
                Dim unidadId As Integer? = If(fila.IsNull("unidad_id"), CType(Nothing, Integer?), Convert.ToInt32(fila("unidad_id")))
                Dim unidadCodigo As String = fila("unidad_codigo").ToString()
                Dim pendiente = Convert.ToDecimal(fila("pendiente"))
                ' The quantity starts equal to the pending amount, so saving without edits
                ' supplies each line in full.
                tabla.Rows.Add(Convert.ToInt32(fila("articulo_id")),
                               fila("codigo_articulo").ToString(),
                               fila("descripcion_articulo").ToString(),
                               pendiente,
                               pendiente,
                               unidadCodigo,
                               If(unidadId.HasValue, CObj(unidadId.Value), DBNull.Value),
                               Convert.ToInt64(fila("id")))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Converts Nothing, DBNull and unparseable text to 0; for example, a cell holding "abc" yields
    ''' 0, and Guardar then skips that line.
    ''' </summary>
    Private Shared Function ConvertirDecimal(valor As Object) As Decimal
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim valorDecimal As Decimal
        Decimal.TryParse(valor.ToString(), valorDecimal)
        Return valorDecimal
    End Function

    Private Sub Guardar(sender As Object, e As EventArgs)
        If cboSucursal.SelectedValue Is Nothing OrElse cboAlmacen.SelectedValue Is Nothing Then
            MessageBox.Show("Selecciona sucursal y almacen que surte.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not solicitudSeleccionadaId.HasValue Then
            MessageBox.Show("Busca y elige la solicitud a surtir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Commits the cell being edited, so a quantity typed but not yet confirmed is counted.
        grid.EndEdit()
        Dim tabla = TryCast(grid.DataSource, DataTable)
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            MessageBox.Show("No hay renglones para surtir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim lineas As New List(Of LineaSurtidoTraspasoDTO)()
        For Each fila As DataRow In tabla.Rows
            Dim cantidad = ConvertirDecimal(fila("Cantidad"))
            ' Lines with zero or negative quantities are left out instead of being rejected.
            If cantidad <= 0D Then Continue For
            Dim pendiente = ConvertirDecimal(fila("Pendiente"))
            ' One line over its pending amount stops the whole save. For example, pending 5 with
            ' quantity 6 shows a warning and nothing is sent, even if the other lines are valid.
            If cantidad > pendiente Then
                MessageBox.Show("'" & fila("Descripcion").ToString() & "': no se puede surtir mas de lo pendiente (" & pendiente.ToString("N3") & ").", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            lineas.Add(New LineaSurtidoTraspasoDTO() With {
                .ArticuloId = CInt(fila("ArticuloId")),
                .Cantidad = cantidad,
                .UnidadId = If(fila.IsNull("UnidadId"), CType(Nothing, Integer?), CInt(fila("UnidadId"))),
                .DetalleReferenciaId = Convert.ToInt64(fila("DetalleReferenciaId"))
            })
        Next
        ' This applies when every quantity was zero or less.
        If lineas.Count = 0 Then
            MessageBox.Show("Captura al menos una cantidad mayor a cero para surtir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim numero As Long
        Try
            ' The type code comes only from the constructor flag.
            Dim tipoSurtido = If(permitirOtraSucursal, "MS", "EA")
            numero = ClienteApi.RegistrarSurtidoTraspaso(CInt(cboAlmacen.SelectedValue), CInt(cboSucursal.SelectedValue), Sesion.UsuarioActualID, solicitudSeleccionadaId.Value, lineas, txtObservaciones.Text.Trim(), tipoSurtido)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' IntentarAccion returns text. Non-empty text is added to the confirmation and switches
        ' its icon to a warning, while the surtido itself stays registered.
        Dim resultadoTicket = TicketPos.IntentarAccion(Sub() TicketTraspasosPos.ImprimirDocumentoTraspaso(numero))
        MessageBox.Show("Surtido registrado (documento " & numero & ")." & resultadoTicket, Me.Text, MessageBoxButtons.OK, If(resultadoTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
        ' Resets the grid, notes and request, so the same request must be searched again before
        ' another surtido.
        InicializarGrid()
        txtObservaciones.Clear()
        lblSolicitud.Text = "(ninguna)"
        solicitudSeleccionadaId = Nothing
    End Sub

End Class

''' <summary>
''' Devolver traspaso: el almacen que recibio escoge una de sus recepciones de traspaso de los ultimos dias y
''' captura lo que regresa de cada renglon; sale de su inventario (POST /api/traspasos/devolucion).
''' multisucursal: rama MS; si no, EA.
''' </summary>
Public Class DevolucionTraspasoForm
    Inherits Form

    ''' <summary>
    ''' Picks the title and the branch code sent to the server: "MS" when true, "EA" otherwise.
    ''' </summary>
    Private ReadOnly multisucursal As Boolean
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboRecepcion As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar recepciones"}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly btnDevolver As New Button With {.Text = "Devolver"}
    Private ReadOnly lblResultado As New Label With {.AutoSize = False}

    Public Sub New(multisucursal As Boolean)
        Me.multisucursal = multisucursal
        Text = If(multisucursal, "Devolver traspaso a otra sucursal", "Devolver traspaso entre almacenes")
        Width = 900
        Height = 600
        StartPosition = FormStartPosition.CenterParent
        UiHelpers.AgregarCampo(Me, "Sucursal que devuelve", 16, 20, cboSucursal, 240)
        ' Placed from cboSucursal.Right, so it follows the sucursal field's width.
        UiHelpers.AgregarCampo(Me, "Almacen que devuelve", cboSucursal.Right + 16, 20, cboAlmacen, 240)
        UiHelpers.AgregarCampo(Me, "Recepcion", 16, 56, cboRecepcion, 480)
        btnBuscar.SetBounds(cboRecepcion.Right + 10, 50, 160, 30)
        grid.SetBounds(16, 92, 850, 340)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.AddRange({btnBuscar, grid})
        UiHelpers.AgregarCampo(Me, "Motivo", 16, 450, txtObservaciones, 560)
        btnDevolver.SetBounds(16, 486, 160, 36)
        lblResultado.SetBounds(190, 486, 670, 40)
        For Each c As Control In {txtObservaciones, btnDevolver, lblResultado}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(c)
        Next
        ' Each change of sucursal refills the almacenes of that sucursal.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() SolicitudTraspasoForm.LlenarAlmacenes(cboSucursal, cboAlmacen)
        AddHandler btnBuscar.Click, Sub() Buscar()
        ' SelectionChangeCommitted fires only on a user choice, not when Buscar assigns
        ' DataSource. That is why Buscar calls CargarRecepcion itself.
        AddHandler cboRecepcion.SelectionChangeCommitted, Sub() CargarRecepcion()
        AddHandler btnDevolver.Click, Sub() Devolver()
        ' The sucursal handler is attached before filling, so any selection made while filling
        ' also loads almacenes.
        SolicitudTraspasoForm.LlenarSucursales(cboSucursal)
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Las recepciones de traspaso vigentes del almacen elegido en los ultimos 30 dias.</summary>
    Private Sub Buscar()
        Dim almacenId = modMaquilaUi.ValorCombo(cboAlmacen)
        If Not almacenId.HasValue Then
            MessageBox.Show("Elige el almacen que devuelve.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            Dim recepciones As New DataTable()
            recepciones.Columns.Add("id", GetType(Integer))
            recepciones.Columns.Add("descripcion", GetType(String))
            For Each r As DataRow In ClienteApi.ObtenerDocumentosInventario(almacenId, Date.Today.AddDays(-30), Date.Today).Rows
                ' Only uncancelled documents whose type text is exactly "Recepcion de traspaso"
                ' are kept. The search covers 30 days back from today.
                If Convert.ToString(r("tipo")) = "Recepcion de traspaso" AndAlso Convert.ToString(r("estatus")) <> "CANCELADO" Then
                    ' The label follows the pattern "Folio <folio> del dd/MM/yyyy HH:mm". The id
                    ' stays in the hidden value column.
                    recepciones.Rows.Add(Convert.ToInt32(r("id")), "Folio " & r("folio").ToString() & " del " & Convert.ToDateTime(r("fecha")).ToString("dd/MM/yyyy HH:mm"))
                End If
            Next
            ' DisplayMember and ValueMember are set before DataSource, so the binding uses them
            ' from the start.
            cboRecepcion.DisplayMember = "descripcion"
            cboRecepcion.ValueMember = "id"
            cboRecepcion.DataSource = recepciones
            If recepciones.Rows.Count = 0 Then
                ' With no recepciones the grid is emptied. Devolver then finds no table and asks
                ' the user to choose one.
                grid.DataSource = Nothing
                lblResultado.Text = "Este almacen no tiene recepciones de traspaso en los ultimos 30 dias."
            Else
                CargarRecepcion()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Los renglones de la recepcion que aun se pueden devolver; lo que se devuelve empieza en cero.</summary>
    Private Sub CargarRecepcion()
        Dim id = modMaquilaUi.ValorCombo(cboRecepcion)
        If Not id.HasValue Then Return
        Dim t As New DataTable()
        ' Name and type pairs for the table. The three id columns are hidden later but carry what
        ' each returned line needs.
        For Each c In {("DetalleReferenciaId", GetType(Long)), ("ArticuloId", GetType(Integer)), ("UnidadId", GetType(Integer)),
                       ("Codigo", GetType(String)), ("Descripcion", GetType(String)), ("Unidad", GetType(String)),
                       ("Recibido", GetType(Decimal)), ("Devolver", GetType(Decimal))}
            t.Columns.Add(c.Item1, c.Item2)
        Next
        ' The recepcion's pending lines are loaded. Their "pendiente" becomes Recibido, which is
        ' the ceiling Devolver checks, and Devolver starts at 0.
        For Each r As DataRow In ClienteApi.ObtenerLineasPendientesSurtido(id.Value).Rows
            ' A line without a unit keeps DBNull, which Devolver turns into a null UnidadId.
            t.Rows.Add(Convert.ToInt64(r("id")), Convert.ToInt32(r("articulo_id")), If(IsDBNull(r("unidad_id")), DBNull.Value, r("unidad_id")),
                       r("codigo_articulo"), r("descripcion_articulo"), r("unidad_codigo"), r("pendiente"), 0D)
        Next
        grid.DataSource = t
        For Each c In {"DetalleReferenciaId", "ArticuloId", "UnidadId"}
            grid.Columns(c).Visible = False
        Next
        For Each c As DataGridViewColumn In grid.Columns
            ' Only the Devolver column can be edited; every other column is read-only.
            c.ReadOnly = c.Name <> "Devolver"
        Next
        lblResultado.Text = "Captura en Devolver lo que regresa de cada renglon."
    End Sub

    Private Sub Devolver()
        ' Commits the cell still being edited. Without this, the last typed quantity would not be
        ' in the DataTable.
        grid.EndEdit()
        Dim almacenId = modMaquilaUi.ValorCombo(cboAlmacen), sucursalId = modMaquilaUi.ValorCombo(cboSucursal)
        Dim recepcionId = modMaquilaUi.ValorCombo(cboRecepcion)
        Dim t = TryCast(grid.DataSource, DataTable)
        If Not almacenId.HasValue OrElse Not sucursalId.HasValue OrElse Not recepcionId.HasValue OrElse t Is Nothing Then
            MessageBox.Show("Elige el almacen y la recepcion de la que devuelves.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim lineas As New List(Of LineaDevolucionTraspasoDTO)
        For Each r As DataRow In t.Rows
            ' A cleared cell comes back as DBNull and counts as zero.
            Dim cantidad = If(IsDBNull(r("Devolver")), 0D, CDec(r("Devolver")))
            ' One line over its ceiling cancels the whole return before anything is sent. For
            ' example, Recibido 5 and Devolver 6 gives this warning.
            If cantidad > CDec(r("Recibido")) Then
                MessageBox.Show("'" & r("Descripcion").ToString() & "': no se puede devolver mas de lo recibido (" & CDec(r("Recibido")) & ").", Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Zero and negative quantities are skipped without a message.
            If cantidad <= 0D Then Continue For
            lineas.Add(New LineaDevolucionTraspasoDTO With {.ArticuloId = CInt(r("ArticuloId")), .Cantidad = cantidad,
                .UnidadId = If(IsDBNull(r("UnidadId")), CType(Nothing, Integer?), CInt(r("UnidadId"))), .DetalleReferenciaId = CLng(r("DetalleReferenciaId"))})
        Next
        If lineas.Count = 0 Then
            MessageBox.Show("Captura al menos una cantidad a devolver mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            ' Returns the new document id. The branch code comes from the multisucursal flag.
            Dim id = ClienteApi.RegistrarDevolucionTraspaso(almacenId.Value, sucursalId.Value, recepcionId.Value, lineas, txtObservaciones.Text.Trim(),
                                                            If(multisucursal, "MS", "EA"))
            txtObservaciones.Clear()
            ' Reloading shows the reduced pending quantities and resets every Devolver cell to
            ' zero.
            CargarRecepcion()
            lblResultado.Text = "Devolucion registrada (documento " & id & ", " & lineas.Count & " renglon(es))."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

''' <summary>
''' Lets the user pick a position from the "nom_puestos" catalogue and choose which document types
''' that position must deliver. Choosing a position runs Cargar, which fetches the requirement rows
''' from ClienteApi, binds them to the grid, reshapes the columns through AjustarColumnas and counts
''' the documents the position must deliver. Clicking the checkbox column sends a single toggle to
''' the API and then reloads everything. Rows flagged para_todos are shown checked, read-only and
''' grey. The cargando flag makes clicks raised during a reload be ignored.
''' </summary>
Public Class RhRequisitosPuestoForm

    ''' <summary>
    ''' True only while Cargar runs, so that CasillaClic ignores grid clicks raised while the grid
    ''' is being rebound.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New()
        Text = "Requisitos de documentos por puesto"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1100, 640)
        StartPosition = FormStartPosition.CenterScreen

        Dim gbPuesto As New GroupBox() With {
            .Text = "Puesto",
            .Left = 15,
            .Top = 12,
            .Width = 1450,
            .Height = 110,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(gbPuesto)
        UiHelpers.AgregarCampo(gbPuesto, "Puesto", 15, 32, cboPuesto, 380, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The handler is wired before CargarPuestos binds the combo, so the first position
        ' selected by that binding already loads its requirements.
        AddHandler cboPuesto.SelectedIndexChanged, Sub(s, ev) Cargar()
        lblAyuda.SetBounds(16, 64, 1400, 34)
        lblAyuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAyuda.Text = "Marca lo que ESTE puesto debe entregar ademas de lo obligatorio para todos." & Environment.NewLine &
                        "Los marcados como (para todos) ya aplican siempre y no se editan aqui: se cambian en el catalogo de tipos de documento."
        gbPuesto.Controls.Add(lblAyuda)

        Dim gbDocs As New GroupBox() With {
            .Text = "Documentos",
            .Left = 15,
            .Top = 132,
            .Width = 1450,
            .Height = 680,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(gbDocs)
        lblConteo.SetBounds(16, 24, 560, 20)
        gbDocs.Controls.Add(lblConteo)
        grid.SetBounds(16, 50, 1418, 610)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.CellContentClick, AddressOf CasillaClic
        ' The "marca" column is not bound to the table, so its check values are rewritten by
        ' MarcarFilas after every binding pass. Until AjustarColumnas adds that column,
        ' MarcarFilas simply returns.
        AddHandler grid.DataBindingComplete, Sub(s, ev) MarcarFilas()
        gbDocs.Controls.Add(grid)

        CargarPuestos()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarPuestos()
        Try
            Dim puestos As DataTable = ClienteApi.ObtenerCatalogoGenerico("nom_puestos", True)
            cboPuesto.DisplayMember = "descripcion"
            cboPuesto.ValueMember = "id"
            cboPuesto.DataSource = puestos
            ' With no positions the combo has no selected value, so Cargar returns early and the
            ' grid stays empty; this label explains why.
            If puestos.Rows.Count = 0 Then
                lblConteo.Text = "No hay puestos dados de alta. Captura los puestos en Nomina antes de configurar requisitos."
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los puestos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Cargar()
        If cboPuesto.SelectedValue Is Nothing Then Return
        cargando = True
        Try
            Dim tabla As DataTable = ClienteApi.RhRequisitosDePuesto(CInt(cboPuesto.SelectedValue))
            grid.DataSource = tabla
            AjustarColumnas()
            Dim marcados As Integer = 0
            For Each fila As DataRow In tabla.Rows
                ' Counts rows that are either global or specific to this position. For example,
                ' three rows with one para_todos, one requerido and one with neither give "debe
                ' entregar 2". A DBNull flag makes Convert.ToBoolean throw, and the Catch reports
                ' it.
                If Convert.ToBoolean(fila("para_todos")) OrElse Convert.ToBoolean(fila("requerido")) Then marcados += 1
            Next
            lblConteo.Text = "Mostrando: " & tabla.Rows.Count & " tipos activos  |  este puesto debe entregar " & marcados
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub AjustarColumnas()
        For Each columna As DataGridViewColumn In grid.Columns
            ' Every column is first hidden and locked, and then MostrarColumna reveals only three
            ' of them. A name missing from the table is skipped without error.
            columna.Visible = False
            columna.ReadOnly = True
        Next
        MostrarColumna("clave", "Clave", 120)
        MostrarColumna("nombre", "Documento", 0)
        MostrarColumna("requerido_texto", "Lo pide este puesto", 180)

        ' Columna editable (casilla) donde se marca o desmarca el requisito.
        If grid.Columns.Contains("marca") Then grid.Columns.Remove("marca")
        Dim casilla As New DataGridViewCheckBoxColumn() With {
            .Name = "marca",
            .HeaderText = "Marcar",
            .Width = 90
        }
        grid.Columns.Add(casilla)

        ' Called directly because DataBindingComplete may already have fired before the checkbox
        ' column existed.
        MarcarFilas()
    End Sub

    Private Sub MarcarFilas()
        If Not grid.Columns.Contains("marca") Then Return
        For Each fila As DataGridViewRow In grid.Rows
            If fila.DataBoundItem Is Nothing Then Continue For
            Dim fv = CType(fila.DataBoundItem, DataRowView)
            Dim paraTodos As Boolean = Convert.ToBoolean(fv("para_todos"))
            ' The box is checked when the document is global or required here. A row with
            ' para_todos False and requerido True shows checked and stays editable.
            fila.Cells("marca").Value = paraTodos OrElse Convert.ToBoolean(fv("requerido"))
            ' Los obligatorios para todos se cambian en el catalogo, no aqui.
            If paraTodos Then
                fila.Cells("marca").ReadOnly = True
                fila.DefaultCellStyle.ForeColor = Color.DimGray
            End If
        Next
    End Sub

    Private Sub MostrarColumna(nombre As String, titulo As String, ancho As Integer)
        If Not grid.Columns.Contains(nombre) Then Return
        grid.Columns(nombre).Visible = True
        grid.Columns(nombre).HeaderText = titulo
        ' A width of 0 leaves the column in the grid's Fill mode, so "nombre" takes the remaining
        ' width.
        If ancho > 0 Then
            grid.Columns(nombre).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub CasillaClic(remitente As Object, e As DataGridViewCellEventArgs)
        ' Ignores clicks during a reload and clicks on the header row (index -1).
        If cargando OrElse e.RowIndex < 0 Then Return
        If grid.Columns(e.ColumnIndex).Name <> "marca" Then Return
        Dim fila As DataGridViewRow = grid.Rows(e.RowIndex)
        If fila.DataBoundItem Is Nothing Then Return
        Dim fv = CType(fila.DataBoundItem, DataRowView)
        If Convert.ToBoolean(fv("para_todos")) Then
            MessageBox.Show("Ese documento ya es obligatorio para todos los puestos." & Environment.NewLine & Environment.NewLine &
                            "Si no deberia serlo, quitale la marca de obligatorio en el catalogo de tipos de documento.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The cell's Value still holds the state written by MarcarFilas, so negating it gives the
        ' requested state. A null value counts as unchecked, so the click sends True.
        Dim nuevoEstado As Boolean = Not Convert.ToBoolean(If(fila.Cells("marca").Value, CObj(False)))
        Try
            ClienteApi.RhFijarRequisitoPuesto(CInt(cboPuesto.SelectedValue), Convert.ToInt32(fv("documento_tipo_id")), nuevoEstado)
            ' Reloading shows the state stored by the server, including requerido_texto and the
            ' counter, instead of the local toggle.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

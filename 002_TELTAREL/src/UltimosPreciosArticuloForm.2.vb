' Shows the latest sale per customer for one article, as returned by the API, with the number of
' rows limited by numTope. The selected article is kept in articuloId, which the constructor or
' FijarArticulo sets after the search dialog. Consultar runs the query only when that value is
' positive. After binding, AjustarColumnas hides documento_id and renames the known columns. That
' hidden id is what lets a double-click open the source document, and Imprimir prints whatever the
' grid currently holds.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Ultimos precios cobrados de UN articulo, POR CLIENTE.
''' Una venta por cliente: el precio cobrado, el de lista y el importe, con el folio.
''' Doble clic abre ese documento.
''' </summary>
Public Class UltimosPreciosArticuloForm

    ''' <summary>
    ''' Consultar reads this field, not txtArticulo.Text. The field changes only through the
    ''' constructor and FijarArticulo.
    ''' </summary>
    Private articuloId As Integer = 0

    Public Sub New()
        ' The parameterless form opens empty, because with 0 the constructor skips the initial
        ' query.
        Me.New(0)
    End Sub

    Public Sub New(articuloId As Integer)
        Me.articuloId = articuloId
        Text = "Ultimos precios por cliente"
        Width = 1400
        Height = 820
        MinimumSize = New Size(1000, 560)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        ConteoGrid.FijarSustantivo(grid, "clientes")
        ' The limit is set here so the counter has a value before any query, and set again in
        ' Consultar with the value that query actually used.
        ConteoGrid.FijarTope(grid, CInt(numTope.Value))
        If articuloId > 0 Then
            txtArticulo.Text = articuloId.ToString()
            Consultar()
        End If
    End Sub

    Private Sub Construir()
        Dim filtros As New GroupBox() With {.Text = "Filtros"}
        ' Widths come from the client size at build time. The anchors then let the box and the
        ' grid stretch with the form.
        filtros.SetBounds(16, 12, ClientSize.Width - 32, 72)
        filtros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(filtros)
        UiHelpers.AgregarCampo(filtros, "Articulo", 16, 28, txtArticulo, 330, 24, 70, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtArticulo, "Buscar articulo (F9)",
            Function() New BuscarArticuloForm(txtArticulo.Text, Nothing, False, False, False), AddressOf FijarArticulo, Nothing)
        UiHelpers.AgregarCampo(filtros, "Ultimos", 450, 28, numTope, 80, 24, 70, Nothing)
        ' The button sits 140 px from the box's right edge and is anchored right, so it follows
        ' that edge when the box widens.
        Dim btnConsultar As New Button() With {
            .Text = "Consultar",
            .Width = 120,
            .Height = 28,
            .Location = New Point(filtros.Width - 140, 24),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        AddHandler btnConsultar.Click, Sub() Consultar()
        filtros.Controls.Add(btnConsultar)

        ' Leaves 56 px under the grid for the bottom row. For example, a client height of 780
        ' gives a grid from 92 to 724 and buttons at 736.
        grid.SetBounds(16, 92, ClientSize.Width - 32, ClientSize.Height - 92 - 56)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.CellDoubleClick, AddressOf AbrirDocumento
        Controls.Add(grid)

        Dim yBotones As Integer = ClientSize.Height - 44
        Dim btnImprimir As New Button() With {.Text = "Imprimir", .Width = 120, .Height = 30, .Location = New Point(16, yBotones), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnImprimir.Click, Sub() Imprimir()
        Controls.Add(btnImprimir)

        Dim pista As New Label() With {
            .Text = "Doble clic en un renglon para abrir el documento de donde salio ese precio.",
            .ForeColor = Color.DimGray,
            .AutoSize = False
        }
        pista.SetBounds(150, yBotones + 6, 560, 20)
        pista.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(pista)
    End Sub

    Private Sub FijarArticulo(id As Integer)
        articuloId = id
        txtArticulo.Text = id.ToString()
        Consultar()
    End Sub

    Private Sub Consultar()
        If articuloId <= 0 Then
            MessageBox.Show("Elige primero un articulo (F9 o la lupa).", "Ultimos precios",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            ' Both the article and the limit go to the API. If the call throws, the previous rows
            ' stay bound and the Finally block still restores the cursor.
            grid.DataSource = ClienteApi.ObtenerUltimosPreciosPorCliente(articuloId, CInt(numTope.Value))
            AjustarColumnas()
            ConteoGrid.FijarTope(grid, CInt(numTope.Value))
            ConteoGrid.Refrescar(grid)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Ultimos precios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub AjustarColumnas()
        ' documento_id stays in the data for AbrirDocumento but is hidden from view. Renombrar
        ' skips any column the result lacks without raising an error.
        If grid.Columns.Contains("documento_id") Then grid.Columns("documento_id").Visible = False
        Renombrar("cliente", "Cliente", 330)
        Renombrar("fecha", "Ultima venta", 110)
        Renombrar("folio", "Folio", 110)
        Renombrar("tipo", "Documento", 200)
        Renombrar("cantidad", "Cantidad", 100)
        Renombrar("unidad", "Unidad", 80)
        Renombrar("precio_unitario", "Precio cobrado", 130)
        Renombrar("precio_lista", "Precio de lista", 130)
        Renombrar("importe", "Importe", 120)
    End Sub

    Private Sub Renombrar(columna As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(columna) Then
            grid.Columns(columna).HeaderText = encabezado
            grid.Columns(columna).Width = ancho
        End If
    End Sub

    Private Sub AbrirDocumento(remitente As Object, e As DataGridViewCellEventArgs)
        ' A negative row index means the header was double-clicked.
        If e.RowIndex < 0 Then Return
        ' TryCast yields Nothing unless the grid is bound to rows backed by a DataRowView, and in
        ' that case nothing opens.
        Dim fila As DataRowView = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        If fila Is Nothing OrElse Not fila.Row.Table.Columns.Contains("documento_id") Then Return
        Using frm As New DocumentoVentaConsultaForm(Convert.ToInt64(fila("documento_id")))
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Imprimir()
        ' With AllowUserToAddRows off there is no placeholder row, so a zero count means no query
        ' has run or the last one returned nothing.
        If grid.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ImprimirGrid(grid, "Ultimos precios por cliente", "Articulo: " & txtArticulo.Text, Nothing, Nothing)
    End Sub
End Class

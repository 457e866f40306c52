' Edits the set of suppliers linked to one article and sends the whole set back through ClienteApi
' in a single call. The constructor loads the supplier catalogue first, because the combo column
' binds to it, then builds the controls, then fills the grid from the saved links. Checkbox edits
' are committed as soon as a cell goes dirty, so the single-principal rule runs on each click.
' Guardar turns every filled row into a DTO, checks the costs, saves, and closes with OK only when
' saving does not throw.
Imports System.Globalization

''' <summary>
''' Proveedores de un articulo: UN solo proveedor principal (sale en el
''' catalogo y en compras) y el resto de proveedores alternos que tambien
''' lo surten. El costo va con impuestos (neto) y queda como "Costo pactado".
''' </summary>
Public Class ArticuloProveedoresForm : Inherits Form

    Private ReadOnly articuloId As Integer
    Private ReadOnly articuloCodigo As String
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Catalogue table whose "id" and "nombre" columns feed the supplier combo; it must be filled
    ''' before Construir runs.
    ''' </summary>
    Private ReadOnly proveedores As DataTable

    Public Sub New(articuloId As Integer, codigo As String, descripcion As String)
        Me.articuloId = articuloId
        articuloCodigo = codigo
        Text = "Proveedores del articulo"
        Width = 900
        Height = 470
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(760, 380)
        proveedores = ClienteApi.ObtenerCatalogoGenerico("cat_proveedores", True)
        Construir(codigo & " - " & descripcion)
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir(titulo As String)
        Dim lbTitulo As New Label() With {
            .Text = titulo,
            .Left = 15,
            .Top = 15,
            .Width = 640,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(lbTitulo)

        Dim btnGuardar As New Button() With {
            .Text = "Guardar",
            .Left = 765, .Top = 10, .Width = 110, .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        Controls.Add(btnGuardar)
        AddHandler btnGuardar.Click, AddressOf Guardar

        Controls.Add(New Label() With {
            .Text = "Un solo principal (el que sale en el catalogo y en compras); los demas tambien surten este articulo. Costo con impuestos (neto).",
            .Left = 15, .Top = 42, .Width = 860,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        })

        grid.SetBounds(15, 70, 860, 345)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = True
        grid.AllowUserToDeleteRows = True
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Each cell of this column holds the supplier id (ValueMember) and shows the supplier's
        ' nombre.
        grid.Columns.Add(New DataGridViewComboBoxColumn() With {
            .Name = "proveedor", .HeaderText = "Proveedor", .FillWeight = 38,
            .DisplayStyle = DataGridViewComboBoxDisplayStyle.ComboBox,
            .DataSource = proveedores, .ValueMember = "id", .DisplayMember = "nombre",
            .DataPropertyName = ""})
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "principal", .HeaderText = "Principal", .FillWeight = 10})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "clave", .HeaderText = "Su clave", .FillWeight = 14})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "costo", .HeaderText = "Costo pactado", .FillWeight = 14})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "notas", .HeaderText = "Notas", .FillWeight = 24})
        grid.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "activo", .HeaderText = "Activo", .FillWeight = 8})
        Controls.Add(grid)

        ' Committing on dirty makes a checkbox click raise CellValueChanged at once, not only when
        ' the user leaves the cell.
        AddHandler grid.CurrentCellDirtyStateChanged,
            Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        ' Solo un principal a la vez.
        AddHandler grid.CellValueChanged,
            Sub(s, e)
                ' Row -1 is the header. Checking a box clears it on every other saved row;
                ' unchecking changes nothing else, so zero principals is allowed.
                If e.RowIndex >= 0 AndAlso grid.Columns(e.ColumnIndex).Name = "principal" Then
                    If Convert.ToBoolean(If(grid.Rows(e.RowIndex).Cells("principal").Value, False)) Then
                        For Each r As DataGridViewRow In grid.Rows
                            If r.Index <> e.RowIndex AndAlso Not r.IsNewRow Then r.Cells("principal").Value = False
                        Next
                    End If
                End If
            End Sub
        ' Suppresses the default error dialog for cell values the grid rejects, such as a supplier
        ' id missing from the catalogue.
        AddHandler grid.DataError, Sub(s, e) e.ThrowException = False
    End Sub

    Private Sub Cargar()
        grid.Rows.Clear()
        For Each x In ClienteApi.ObtenerProveedoresDeArticulo(articuloId)
            ' Values go in column order. The "0.######" format keeps up to six decimals and drops
            ' trailing zeros, so 12.5000 shows as 12.5 in the current culture. A missing cost
            ' shows as an empty cell.
            grid.Rows.Add(x.ProveedorId, x.EsPrincipal, x.ClaveProveedor,
                          If(x.CostoPactado.HasValue, x.CostoPactado.Value.ToString("0.######", CultureInfo.CurrentCulture), ""),
                          x.Notas, x.Activo)
        Next
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Commits a cell that is still being typed in, so its value is read below.
        grid.EndEdit()
        Dim lista As New List(Of ArticuloProveedorDTO)
        For Each r As DataGridViewRow In grid.Rows
            ' Rows with no supplier chosen are skipped without warning.
            If r.IsNewRow OrElse r.Cells("proveedor").Value Is Nothing Then Continue For
            Dim costo As Decimal? = Nothing
            Dim texto = Convert.ToString(r.Cells("costo").Value)
            If Not String.IsNullOrWhiteSpace(texto) Then
                Dim v As Decimal
                ' Parses with the current culture, like the display format in Cargar, so loaded
                ' costs read back unchanged. One bad cost cancels the whole save before anything
                ' is sent.
                If Not Decimal.TryParse(texto, v) Then
                    MessageBox.Show($"El costo pactado '{texto}' no es un numero.", Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                costo = v
            End If
            ' An empty principal cell counts as false, but an empty activo cell counts as true.
            ' New rows whose Activo box was never touched are therefore saved as active.
            lista.Add(New ArticuloProveedorDTO() With {
                .ProveedorId = Convert.ToInt32(r.Cells("proveedor").Value),
                .EsPrincipal = Convert.ToBoolean(If(r.Cells("principal").Value, False)),
                .ClaveProveedor = Convert.ToString(r.Cells("clave").Value),
                .CostoPactado = costo,
                .Notas = Convert.ToString(r.Cells("notas").Value),
                .Activo = Convert.ToBoolean(If(r.Cells("activo").Value, True))
            })
        Next
        Try
            ' If this throws, the message is shown and the dialog stays open with the edits
            ' intact.
            ClienteApi.GuardarProveedoresDeArticulo(articuloId, lista)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Reached only after a save that did not throw.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class

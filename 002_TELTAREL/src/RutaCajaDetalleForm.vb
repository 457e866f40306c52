''' <summary>
''' Builds a read-only window listing the cash movements of one route box, fetched once by its id,
''' with a two-line summary label, a user filter, a text search and a grid bound to the same table.
''' The summary's cash figure and counts are computed once from the full table, and the filter
''' lambda rewrites only the label's second line, reusing the stored first line. Grid rows are
''' recolored once at build and again after every data-binding pass. ConteoGrid and TemaVisual are
''' called last, once all controls exist.
''' </summary>
Public Class RutaCajaDetalleForm
    Inherits Form

    Public Sub New(cajaId As Integer, titulo As String)
        Text = "Lo que lleva " & titulo
        Width = 1300
        Height = 700
        MinimumSize = New Size(900, 480)
        StartPosition = FormStartPosition.CenterParent
        ShowInTaskbar = False

        Dim dtMov As DataTable = ClienteApi.ObtenerRutaCajaMovimientos(cajaId)

        ' === Resumen del cajon: el saldo real y cuantos renglones entran o no al cajon.
        ' Va en dos lineas y el filtro de abajo lo conserva al actualizar el conteo. ===
        Dim efectivoEnCajon As Decimal = 0D
        Dim registrosEnCajon As Integer = 0
        Dim registrosInformativos As Integer = 0
        For Each rw As DataRow In dtMov.Rows
            If Convert.ToBoolean(rw("entra_al_cajon")) Then
                registrosEnCajon += 1
                If Not IsDBNull(rw("acumulado")) Then
                    ' The cash figure is not a sum: it takes the acumulado of the last drawer row
                    ' with a non-null value, so it depends on the table's row order. For example,
                    ' drawer rows with 100 and then 150, followed by a gray row, give 150.
                    efectivoEnCajon = Convert.ToDecimal(rw("acumulado"))
                End If
            Else
                registrosInformativos += 1
            End If
        Next

        Dim lblResumen As New Label With {
            .Left = 12, .Top = 10, .Width = 800, .Height = 44,
            .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Dim resumenCajon As String
        ' An empty table shows a message instead of a zero balance.
        If dtMov.Rows.Count = 0 Then
            resumenCajon = "El turno no tiene movimientos (o la caja esta cerrada)."
        Else
            resumenCajon = "En el cajon hay " & FormatoPos.MonedaConSigno(efectivoEnCajon) &
               "  (" & registrosEnCajon & " renglon(es))" &
               If(registrosInformativos > 0, "  ·  " & registrosInformativos & " cobro(s) en gris no entran al cajon (transferencia, tarjeta o credito)", "")
        End If
        ' The second line starts as the full row count; aplicarFiltro rebuilds it from
        ' resumenCajon on every change.
        lblResumen.Text = resumenCajon & vbCrLf & "Mostrando: " & dtMov.Rows.Count
        Controls.Add(lblResumen)

        ' === Filtros ===
        Dim cbUsuario As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Dim txtBuscar As New TextBox
        UiHelpers.AgregarCampo(Me, "Usuario", 830, 10, cbUsuario, 210, 24, 62, Nothing)
        UiHelpers.AgregarCampo(Me, "Buscar", 830, 40, txtBuscar, 210, 24, 62, Nothing)
        cbUsuario.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        txtBuscar.Anchor = AnchorStyles.Top Or AnchorStyles.Right

        cbUsuario.Items.Add("(todos los usuarios)")
        If dtMov.Columns.Contains("usuario") Then
            ' Names are trimmed, blanks dropped, duplicates removed and sorted, after the fixed
            ' "all users" entry at index 0.
            For Each nombre As String In From f As DataRow In dtMov.Rows Select usr = Convert.ToString(f("usuario")).Trim() Where usr <> "" Distinct Order By usr
                cbUsuario.Items.Add(nombre)
            Next
        End If
        ' The handler is attached further down, so this selection does not run the filter.
        cbUsuario.SelectedIndex = 0

        Dim grid As New DataGridView With {
            .Left = 12, .Top = 76, .Width = 1260, .Height = 572,
            .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        Controls.Add(grid)
        TemaVisual.EstilarGrid(grid)
        ' The grid shows dtMov's DefaultView, so setting its RowFilter later changes which rows
        ' appear.
        grid.DataSource = dtMov

        Dim titulos As New Dictionary(Of String, String) From {{"fecha", "Fecha y hora"}, {"movimiento", "Que"}, {"folio", "Folio"}, {"detalle", "Detalle"}, {"usuario", "Usuario"}, {"estatus", "Estatus"}, {"importe", "Importe"}, {"efecto", "Efecto en el cajon"}, {"acumulado", "Acumulado"}}
        For Each col As DataGridViewColumn In grid.Columns
            ' Columns not in titulos are hidden, including entra_al_cajon, which pintarGrid still
            ' reads from the bound row.
            If titulos.ContainsKey(col.Name) Then col.HeaderText = titulos(col.Name) Else col.Visible = False
        Next
        If grid.Columns.Contains("fecha") Then grid.Columns("fecha").DefaultCellStyle.Format = FormatoPos.FormatoFechaHora

        ' Non-drawer rows turn gray entirely; among drawer rows, only the efecto cell is colored
        ' when the value is negative.
        Dim pintarGrid = Sub()
                             For Each row As DataGridViewRow In grid.Rows
                                 Dim rv = TryCast(row.DataBoundItem, DataRowView)
                                 If rv Is Nothing Then Continue For
                                 If Not Convert.ToBoolean(rv.Row("entra_al_cajon")) Then
                                     row.DefaultCellStyle.ForeColor = Color.Gray
                                 ElseIf Convert.ToDecimal(rv.Row("efecto")) < 0 Then
                                     row.Cells("efecto").Style.ForeColor = Color.Firebrick
                                 End If
                             Next
                         End Sub
        pintarGrid()
        ' A filter change rebinds the rows, so the colors are reapplied after each binding pass.
        AddHandler grid.DataBindingComplete, Sub() pintarGrid()

        Dim aplicarFiltro = Sub()
                                Dim filtros As New List(Of String)
                                ' Index 0 means all users, so it adds no condition; quotes are
                                ' doubled for the filter expression.
                                If cbUsuario.SelectedIndex > 0 Then filtros.Add("usuario = '" & cbUsuario.SelectedItem.ToString().Replace("'", "''") & "'")
                                ' Escapes the text for a DataView LIKE: quotes are doubled, and [,
                                ' % and * are wrapped in brackets, so "50%" becomes "50[%]" and
                                ' matches a literal percent. [ is replaced first so the brackets
                                ' added afterwards are not escaped again.
                                Dim texto As String = txtBuscar.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                                ' Each column is converted to text so non-string values such as
                                ' folio can be matched; a hit in any of the four columns keeps the
                                ' row.
                                If texto <> "" Then filtros.Add("(CONVERT(movimiento,'System.String') LIKE '%" & texto & "%' OR CONVERT(folio,'System.String') LIKE '%" & texto & "%' OR CONVERT(detalle,'System.String') LIKE '%" & texto & "%' OR CONVERT(usuario,'System.String') LIKE '%" & texto & "%')")
                                ' With no conditions the join yields an empty string, which clears
                                ' the filter.
                                dtMov.DefaultView.RowFilter = String.Join(" AND ", filtros)
                                ' For example, 3 visible rows out of 20 read "Mostrando: 3 de 20";
                                ' when all rows are visible, only the count is shown.
                                lblResumen.Text = resumenCajon & vbCrLf & "Mostrando: " & dtMov.DefaultView.Count &
                                    If(dtMov.DefaultView.Count <> dtMov.Rows.Count, " de " & dtMov.Rows.Count, "")
                            End Sub
        AddHandler cbUsuario.SelectedIndexChanged, Sub() aplicarFiltro()
        AddHandler txtBuscar.TextChanged, Sub() aplicarFiltro()
        ConteoGrid.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
    End Sub
End Class

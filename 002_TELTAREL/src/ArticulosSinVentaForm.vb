''' <summary>
''' Lists the products with no sales in a history window and shows a summary built by a separate API
''' call. Rows that still have stock are painted amber. A button deactivates only the rows without
''' stock and then reloads both the list and the summary. Cargar runs once at startup and is also
''' passed to CambiosEnVivo.Vincular. The print button sends the grid and the summary text to
''' ImprimirGrid.
''' </summary>
Public Class ArticulosSinVentaForm
    Inherits Form

    Private ReadOnly grid As DataGridView
    Private ReadOnly lblResumen As Label
    Private ReadOnly btnDesactivar As Button
    Private ReadOnly btnImprimir As Button
    Private datos As DataTable

    Public Sub New()
        grid = New DataGridView()
        lblResumen = New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 10.0F)}
        btnDesactivar = New Button() With {.Width = 360, .Height = 36}
        btnImprimir = New Button() With {.Text = "Imprimir...", .Width = 130, .Height = 36}

        Me.Text = "Artículos sin venta"
        Me.Width = 1500
        Me.Height = 880
        Me.MinimumSize = New Size(1100, 640)
        Me.StartPosition = FormStartPosition.CenterScreen

        Construir()
        TemaVisual.AplicarTema(Me)
        Cargar()
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub Construir()
        ' Marco "Lo que no se ha vendido" con su lista y su resumen.
        Dim marco As New GroupBox() With {
            .Text = "Lo que no se ha vendido",
            .Left = 15, .Top = 15, .Width = 1455, .Height = 735,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        }
        lblResumen.SetBounds(12, 24, 1430, 44)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        marco.Controls.Add(lblResumen)

        grid.SetBounds(12, 74, 1430, 648)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.CellFormatting, AddressOf PintarRemanente
        marco.Controls.Add(grid)
        Me.Controls.Add(marco)

        btnDesactivar.Location = New Point(15, 765)
        btnDesactivar.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        AddHandler btnDesactivar.Click, AddressOf Desactivar
        Me.Controls.Add(btnDesactivar)

        btnImprimir.Location = New Point(390, 765)
        btnImprimir.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        AddHandler btnImprimir.Click, Sub()
                                          ImprimirGrid(grid, "Artículos sin venta", lblResumen.Text, Nothing, Nothing)
                                      End Sub
        Me.Controls.Add(btnImprimir)
    End Sub

    Private Sub Cargar()
        Dim resumen As SinVentaResumenDTO
        Try
            ' Both queries sit inside one Try. If either fails, the method returns before
            ' rebinding, so the grid, label and button keep their previous state.
            datos = ClienteApi.ObtenerArticulosSinVenta()
            resumen = ClienteApi.ObtenerResumenSinVenta()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo consultar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        grid.DataSource = datos
        ' Las columnas de apoyo no se enseñan; "con_remanente" sí viaja oculta
        ' para poder pintar la fila.
        For Each oculta In {"id", "con_remanente"}
            If grid.Columns.Contains(oculta) Then grid.Columns(oculta).Visible = False
        Next
        Encabezado("codigo", "Código", 70)
        Encabezado("descripcion", "Descripción", 260)
        Encabezado("linea", "Línea", 140)
        Encabezado("existencia", "Existencia", 80)
        Encabezado("valor", "Valor del remanente", 100)
        Encabezado("ultima_venta", "Última venta", 90)

        ' The total and the day count come from the summary, not from the row count. For example,
        ' a Total of 120 and a DiasHistoria of 90 give "120 artículo(s) sin venta en los últimos
        ' 90 días."
        lblResumen.Text = String.Format("{0:N0} artículo(s) sin venta en los últimos {1} días.   ",
            resumen.Total, resumen.DiasHistoria) &
            String.Format("{0:N0} sin existencia: se pueden desactivar.   ", resumen.SinExistencia) &
            String.Format("{0:N0} con remanente por {1} (en ámbar): hay que decidir qué hacer con esa mercancía antes.",
                resumen.ConRemanente, FormatoPos.Moneda(resumen.ValorRemanente))
        btnDesactivar.Text = String.Format("Desactivar los {0:N0} sin existencia", resumen.SinExistencia)
        ' With nothing to deactivate, the button stays visible but disabled, and its text shows 0.
        btnDesactivar.Enabled = resumen.SinExistencia > 0
    End Sub

    ''' <summary>
    ''' Missing columns are skipped. In Fill mode the weights share out the width proportionally:
    ''' the six weights sum to 740, so descripcion gets about 260/740 of the grid width.
    ''' </summary>
    Private Sub Encabezado(nombre As String, texto As String, peso As Integer)
        If Not grid.Columns.Contains(nombre) Then Return
        grid.Columns(nombre).HeaderText = texto
        grid.Columns(nombre).FillWeight = peso
    End Sub

    ''' <summary>
    ''' Runs for every cell, so colouring each cell of a flagged row paints the whole row. The
    ''' header (row -1) is skipped, and Nothing or DBNull counts as having no stock.
    ''' </summary>
    Private Sub PintarRemanente(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse Not grid.Columns.Contains("con_remanente") Then Return
        Dim valor = grid.Rows(e.RowIndex).Cells("con_remanente").Value
        If valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso CBool(valor) Then
            ' Si todavía queda mercancía, la fila no se puede desactivar sin
            ' decidir antes: se marca para que se vea a primera vista.
            e.CellStyle.BackColor = Color.FromArgb(255, 248, 225)
            e.CellStyle.ForeColor = Color.FromArgb(146, 64, 14)
        End If
    End Sub

    Private Sub Desactivar(sender As Object, e As EventArgs)
        If datos Is Nothing Then Return
        ' Solo entran los que no tienen mercancía: el resto pide decidir.
        Dim ids = datos.Rows.Cast(Of DataRow)().Where(
            Function(f) f.IsNull("con_remanente") OrElse Not CBool(f("con_remanente"))).Select(
            Function(f) Convert.ToInt32(f("id"))).ToList()
        If ids.Count = 0 Then Return
        ' The default button is No, so pressing Enter cancels.
        If MessageBox.Show(Me, $"¿Desactivar los {ids.Count} artículos que no se han vendido y no tienen existencia?" & vbCrLf & vbCrLf &
                "Dejan de salir en la caja, en Compras y en las búsquedas. Se pueden volver a activar en Catálogos > Artículos.",
                Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim desactivados As Integer
        Try
            desactivados = ClienteApi.DesactivarSinVenta(ids)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' The server may deactivate fewer than were sent. For example, with 10 sent and 8
        ' deactivated, the message adds "(2 ya no calificaban...)".
        Dim aviso = If(desactivados < ids.Count,
            $" ({ids.Count - desactivados} ya no calificaban: se vendieron o les entró mercancía mientras tanto)",
            "")
        MessageBox.Show(Me, $"{desactivados} artículo(s) desactivados{aviso}.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Reloading refreshes the rows, the summary and the button count after the change.
        Cargar()
    End Sub

End Class

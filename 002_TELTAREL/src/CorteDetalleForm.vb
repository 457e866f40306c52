' Shows a cash cut's detail as one read-only grid tab per table the server returns, and prints the
' cut's letter-size sheet. The constructor builds the whole window before reading /detalle, so a
' failed read shows its message and still leaves a form with working buttons. ImprimirHojaCorte is
' shared and needs no form instance. It reads /hoja and flattens every non-empty section into one
' list of styled rows. The PrintPage handler walks that list with a cursor that carries over from
' page to page. Print errors propagate to the caller; the form's button catches and shows them.
Imports System.Drawing.Printing

''' <summary>
''' El detalle de un corte de caja (cabecera, ventas, movimientos, cuentas, autorizaciones y mermas
''' del turno), y la hoja carta del corte que se imprime al cerrar o desde las consultas de cortes.
''' </summary>
Public Class CorteDetalleForm
    Inherits Form

    ''' <summary>
    ''' The cut's id, used in the title, the detail request and the print button.
    ''' </summary>
    Private ReadOnly cajaSesionId As Long

    Public Sub New(cajaSesionId As Long)
        Me.cajaSesionId = cajaSesionId
        Text = "Corte de caja #" & cajaSesionId
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(1000, 650)
        KeyPreview = True
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        Dim pie As New Panel With {.Dock = DockStyle.Bottom, .Height = 44}
        Dim btnHoja As New Button With {.Text = "Imprimir hoja", .Width = 140, .Height = 30, .Left = 10, .Top = 7}
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 110, .Height = 30, .Top = 7, .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        btnCerrar.Left = pie.Width - btnCerrar.Width - 10
        AddHandler btnHoja.Click, Sub()
                                      Try
                                          ' False opens the print preview. Errors from the server
                                          ' or the printer are shown here instead of escaping the
                                          ' click handler.
                                          ImprimirHojaCorte(cajaSesionId, False)
                                      Catch ex As Exception
                                          MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                      End Try
                                  End Sub
        pie.Controls.AddRange({btnHoja, btnCerrar})
        CancelButton = btnCerrar
        Controls.Add(tabs)
        Controls.Add(pie)
        TemaVisual.AplicarTema(Me)

        Dim detalle As CorteDetalleDTO
        Try
            ' Read after the window is built, so a failure still leaves a form that can be closed.
            detalle = ClienteApi.ObtenerJson(Of CorteDetalleDTO)($"/api/caja/cortes/{cajaSesionId}/detalle")
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el corte: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' A Nothing response leaves the window without tabs and shows no message.
        If detalle Is Nothing Then Return
        Pestana(tabs, "Corte", detalle.Cabecera)
        Pestana(tabs, "Ventas", detalle.Ventas)
        Pestana(tabs, "Movimientos", detalle.Movimientos)
        Pestana(tabs, "Cuentas", detalle.Cuentas)
        Pestana(tabs, "Autorizaciones", detalle.Autorizaciones)
        Pestana(tabs, "Mermas", detalle.Mermas)
    End Sub

    ''' <summary>
    ''' Each table gets its own grid, sized to its cell contents, in a new tab.
    ''' </summary>
    Private Shared Sub Pestana(tabs As TabControl, titulo As String, datos As DataTableJsonDTO)
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        TemaVisual.EstilarGrid(grid)
        grid.DataSource = DataTableJson.DeJson(datos)
        UiHelpers.NuevaPestana(tabs, titulo).Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' La hoja carta del corte: sus secciones (ventas por forma de pago, tarjeta, credito, cobros,
    ''' ingresos, pagos, gastos, efectivo) una tras otra. directo = a la impresora sin vista previa
    ''' (al cerrar la caja); si no, con vista previa.
    ''' </summary>
    Public Shared Sub ImprimirHojaCorte(cajaSesionId As Long, directo As Boolean)
        Dim hoja = ClienteApi.ObtenerJson(Of CorteHojaDTO)($"/api/caja/cortes/{cajaSesionId}/hoja")
        ' Throws instead of printing an empty sheet, so callers must catch it.
        If hoja Is Nothing Then Throw New InvalidOperationException("El servidor no devolvio la hoja del corte.")
        Dim secciones As New List(Of KeyValuePair(Of String, DataTable)) From {
            New KeyValuePair(Of String, DataTable)("Corte", DataTableJson.DeJson(hoja.Cabecera)),
            New KeyValuePair(Of String, DataTable)("Ventas por forma de pago", DataTableJson.DeJson(hoja.VentasPorForma)),
            New KeyValuePair(Of String, DataTable)("Ventas con tarjeta", DataTableJson.DeJson(hoja.VentasTarjeta)),
            New KeyValuePair(Of String, DataTable)("Ventas a credito", DataTableJson.DeJson(hoja.VentasCredito)),
            New KeyValuePair(Of String, DataTable)("Otras ventas", DataTableJson.DeJson(hoja.VentasOtras)),
            New KeyValuePair(Of String, DataTable)("Cobros", DataTableJson.DeJson(hoja.Cobros)),
            New KeyValuePair(Of String, DataTable)("Ingresos", DataTableJson.DeJson(hoja.Ingresos)),
            New KeyValuePair(Of String, DataTable)("Pagos a proveedores", DataTableJson.DeJson(hoja.PagosProveedor)),
            New KeyValuePair(Of String, DataTable)("Gastos", DataTableJson.DeJson(hoja.Gastos)),
            New KeyValuePair(Of String, DataTable)("Pagos", DataTableJson.DeJson(hoja.Pagos)),
            New KeyValuePair(Of String, DataTable)("Efectivo", DataTableJson.DeJson(hoja.Efectivo))}
        ' Renglones ya armados: titulos de seccion, encabezados y filas; cada hoja sigue donde quedo la anterior.
        Dim renglones As New List(Of (Texto As String(), Estilo As Integer))
        For Each s In secciones
            ' A missing or empty section is left out entirely, including its title and header.
            If s.Value Is Nothing OrElse s.Value.Rows.Count = 0 Then Continue For
            ' Style codes: 1 is a section title (bold, one cell, 4 extra units of space above), 2
            ' is the column headers (bold, split into cells), and 0 is a data row (regular font).
            renglones.Add(({s.Key}, 1))
            renglones.Add((s.Value.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName).ToArray(), 2))
            For Each r As DataRow In s.Value.Rows
                ' Decimal and Double values get two decimals and group separators; any other value
                ' goes through Convert.ToString, so a null cell prints empty.
                renglones.Add((r.ItemArray.Select(Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDec(v).ToString("N2"), Convert.ToString(v))).ToArray(), 0))
            Next
        Next
        ' siguiente is the index of the next row to print and pagina the page counter. Both live
        ' outside the handlers so each page continues where the previous one stopped.
        Dim siguiente = 0, pagina = 0
        Using doc As New PrintDocument With {.DocumentName = "Corte de caja #" & cajaSesionId},
              fTitulo As New Font("Arial", 9, FontStyle.Bold), fCelda As New Font("Arial", 8)
            ImpresionHojas.PrepararCarta(doc)
            ' Both are reset at each print run. Printing from the preview runs the document again,
            ' and without the reset that run would start past the end.
            AddHandler doc.BeginPrint, Sub()
                                           siguiente = 0
                                           pagina = 0
                                       End Sub
            AddHandler doc.PrintPage,
                Sub(s As Object, ev As PrintPageEventArgs)
                    pagina += 1
                    Dim area = ev.MarginBounds
                    ' The value returned after the header is drawn is used as the starting y for
                    ' the rows.
                    Dim y = modEncabezadoImpreso.Dibujar(ev.Graphics, area, "Corte de caja #" & cajaSesionId, "", pagina, 0)
                    ' Every kind of row advances by the cell font's height plus 3 units.
                    Dim alto = fCelda.GetHeight(ev.Graphics) + 3
                    ' A row is drawn only while its full height fits above the bottom margin.
                    ' Otherwise it waits for the next page.
                    While siguiente < renglones.Count AndAlso y + alto <= area.Bottom
                        Dim r = renglones(siguiente)
                        If r.Estilo = 1 Then
                            y += 4
                            ev.Graphics.DrawString(r.Texto(0), fTitulo, Brushes.Black, area.Left, y)
                        Else
                            ' The width is split evenly among the row's cells, for example 150
                            ' each for a 750-wide area and 5 cells, drawn 4 narrower to leave a
                            ' gap. Math.Max avoids dividing by zero for a row with no cells.
                            Dim ancho = CSng(area.Width) / Math.Max(1, r.Texto.Length)
                            For i = 0 To r.Texto.Length - 1
                                ev.Graphics.DrawString(r.Texto(i), If(r.Estilo = 2, fTitulo, fCelda), Brushes.Black,
                                                       New RectangleF(area.Left + i * ancho, y, ancho - 4, alto))
                            Next
                        End If
                        y += alto
                        siguiente += 1
                    End While
                    ' More pages follow while rows remain. If the list is empty, a single page
                    ' with only the header is printed.
                    ev.HasMorePages = siguiente < renglones.Count
                End Sub
            If directo Then
                ' Prints straight away with the document's printer settings and shows no dialog.
                doc.Print()
            Else
                Using vista As New PrintPreviewDialog With {.Document = doc, .Width = 900, .Height = 700}
                    vista.ShowDialog()
                End Using
            End If
        End Using
    End Sub

End Class

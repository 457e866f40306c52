' Builds a portrait letter-size print document that lists, for each employee, their bonus and
' deduction lines with right-aligned amounts and a closing subtotal line. Imprimir rejects an
' empty list and shows the document in a maximized preview; CrearDocumento only builds the
' document, so it can be used on its own. The BeginPrint, QueryPageSettings and PrintPage handlers
' share two captured counters, the block index and the page number, so each PrintPage call picks
' up where the previous page stopped. An employee block is kept whole: if it does not fit, it
' moves to the next page.
Option Strict On
Option Explicit On
Imports System.Drawing.Printing

''' <summary>
''' Impresión de carta que agrupa conceptos por empleado: cada empleado con su cuerpo de bonos,
''' deducciones y subtotales de cierre.
''' </summary>
Public Module modImpresionPorEmpleado

    Public Class ConceptoImpreso
        Public Property Concepto As String = ""
        Public Property EsBono As Boolean = True
        Public Property Importe As Decimal = 0D
        Public Property Variable As Boolean = False
        Public Property Nota As String = ""

        ''' <summary>
        ''' A variable concept whose amount is still zero prints the placeholder text instead of an
        ''' amount. Any nonzero amount is formatted as currency, even when the concept is variable.
        ''' </summary>
        Public ReadOnly Property Texto As String
            Get
                If Variable AndAlso Importe = 0D Then Return "según captura"
                Return FormatoPos.MonedaConSigno(Importe)
            End Get
        End Property
    End Class

    Public Class BloqueEmpleado
        Public Property Encabezado As String = ""
        Public Property Detalle As String = ""
        Public ReadOnly Property Conceptos As New List(Of ConceptoImpreso)

        ''' <summary>
        ''' Adds the Importe of the bonus concepts as given, and an empty list gives 0. Deducciones
        ''' adds the remaining concepts the same way. Deductions are therefore stored as positive
        ''' amounts and subtracted only when the net is shown.
        ''' </summary>
        Public ReadOnly Property Bonos As Decimal
            Get
                Return Conceptos.Where(Function(c) c.EsBono).Sum(Function(c) c.Importe)
            End Get
        End Property

        Public ReadOnly Property Deducciones As Decimal
            Get
                Return Conceptos.Where(Function(c) Not c.EsBono).Sum(Function(c) c.Importe)
            End Get
        End Property
    End Class

    ''' <summary>Abre la vista previa del reporte por empleado con los bloques dados.</summary>
    Public Sub Imprimir(bloques As List(Of BloqueEmpleado), titulo As String, subtitulo As String,
                        propietario As IWin32Window)
        ' A Nothing or empty list only shows a message, and no document is built.
        If bloques Is Nothing OrElse bloques.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir con los filtros de arriba.", titulo,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim doc As PrintDocument = CrearDocumento(bloques, titulo, subtitulo)

        ' PrintPage runs while the preview renders inside ShowDialog, so drawing errors are caught
        ' here and shown as a message.
        Try
            Using vista As New PrintPreviewDialog()
                vista.Document = doc
                vista.WindowState = FormWindowState.Maximized
                vista.ShowDialog(propietario)
            End Using
        Catch ex As Exception
            MessageBox.Show("Error al generar la vista previa: " & ex.Message, "Imprimir",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Function CrearDocumento(bloques As List(Of BloqueEmpleado), titulo As String, subtitulo As String) As PrintDocument
        ' These lambda-captured counters persist between PrintPage calls. BeginPrint resets them,
        ' so printing from the preview again starts at block 0 and page 1.
        Dim indiceBloque As Integer = 0
        Dim numeroPagina As Integer = 0
        Dim doc As New PrintDocument() With {.DocumentName = titulo}
        ImpresionHojas.PrepararCarta(doc)

        AddHandler doc.BeginPrint, Sub(s As Object, ev As PrintEventArgs)
                                       indiceBloque = 0
                                       numeroPagina = 0
                                   End Sub
        ' Runs before every page and forces portrait orientation and 40-hundredths-of-an-inch
        ' margins on each one. This overrides whatever PrepararCarta or the print dialog set.
        AddHandler doc.QueryPageSettings, Sub(s As Object, ev As QueryPageSettingsEventArgs)
                                              ev.PageSettings.Landscape = False
                                              ev.PageSettings.Margins = New Margins(40, 40, 40, 40)
                                          End Sub
        AddHandler doc.PrintPage, Sub(s As Object, ev As PrintPageEventArgs)
                                      numeroPagina += 1

                                      ' The header returns the y where the body begins.
                                      ' yInicioPagina keeps that value to tell whether any block
                                      ' has been drawn on this page yet.
                                      Dim y As Single = modEncabezadoImpreso.Dibujar(ev.Graphics, ev.MarginBounds, titulo, subtitulo, numeroPagina, 0)
                                      Dim yInicioPagina As Single = y
                                      Dim izquierda As Single
                                      Dim derecha As Single

                                      Using fEncabezado As New Font("Arial", 9.5F, FontStyle.Bold),
                                            fConcepto As New Font("Arial", 7.5F),
                                            fFila As New Font("Arial", 8.5F),
                                            fSubtotal As New Font("Arial", 8.5F, FontStyle.Bold),
                                            formatoDerecha As New StringFormat() With {.Alignment = StringAlignment.Far}

                                          izquierda = ev.MarginBounds.Left
                                          derecha = ev.MarginBounds.Right
                                          Dim altoFila As Single = fFila.GetHeight(ev.Graphics) + 3

                                          While indiceBloque < bloques.Count
                                              Dim bloque As BloqueEmpleado = bloques(indiceBloque)
                                              ' Estimates the block height as two rows for the
                                              ' heading and separator, one row per concept, and
                                              ' 1.6 rows plus 10 for the subtotal. Example: with
                                              ' altoFila 16 and 3 concepts, 16*5 + 25.6 + 10 =
                                              ' 115.6.
                                              Dim alto As Single = altoFila * (2 + bloque.Conceptos.Count) + altoFila * 1.6F + 10

                                              ' If the block overflows and something is already on
                                              ' the page, the handler requests another page
                                              ' without advancing indiceBloque, so the same block
                                              ' starts the next page. A block that is first on its
                                              ' page is drawn even if it overflows; otherwise it
                                              ' could never be placed.
                                              If y + alto > ev.MarginBounds.Bottom AndAlso y > yInicioPagina Then
                                                  ev.HasMorePages = True
                                                  Return
                                              End If

                                              ev.Graphics.DrawString(bloque.Encabezado, fEncabezado, Brushes.Black, izquierda, y)
                                              If bloque.Detalle <> "" Then
                                                  ev.Graphics.DrawString(bloque.Detalle, fConcepto, Brushes.DimGray,
                                                                         New RectangleF(izquierda, y + 1, derecha - izquierda, altoFila), formatoDerecha)
                                              End If
                                              y += altoFila
                                              ev.Graphics.DrawLine(Pens.Gainsboro, izquierda, y, derecha, y)
                                              y += 3

                                              For Each concepto As ConceptoImpreso In bloque.Conceptos
                                                  ' The sign prefix comes from EsBono, and a non-empty
                                                  ' note is appended in parentheses.
                                                  Dim texto As String = If(concepto.EsBono, "   + ", "   − ") & concepto.Concepto
                                                  If concepto.Nota <> "" Then texto &= "   (" & concepto.Nota & ")"
                                                  ev.Graphics.DrawString(texto, fFila, Brushes.Black, izquierda + 8, y)

                                                  ' Pending variable amounts print in gray, bonuses in
                                                  ' black and deductions in maroon.
                                                  ev.Graphics.DrawString(concepto.Texto, fFila,
                                                                         If(concepto.Variable AndAlso concepto.Importe = 0D, Brushes.Gray,
                                                                            If(concepto.EsBono, Brushes.Black, Brushes.Maroon)),
                                                                         New RectangleF(izquierda, y, derecha - izquierda, altoFila), formatoDerecha)
                                                  y += altoFila
                                              Next

                                              Dim linea As String = "Bonos " & FormatoPos.MonedaConSigno(bloque.Bonos)
                                              ' Deductions and net appear only when deductions are
                                              ' greater than zero. Example: Bonos 500 and
                                              ' Deducciones 120 print Neto 380.
                                              If bloque.Deducciones > 0D Then
                                                  linea &= "    Deducciones " & FormatoPos.MonedaConSigno(bloque.Deducciones) &
                                                           "    Neto " & FormatoPos.MonedaConSigno(bloque.Bonos - bloque.Deducciones)
                                              End If
                                              ev.Graphics.DrawString(linea, fSubtotal, Brushes.Black, New RectangleF(izquierda, y + 2, derecha - izquierda, altoFila), formatoDerecha)
                                              ' Advances past the subtotal by the same 1.6 rows
                                              ' plus 10 that the height estimate reserved for it.
                                              y += altoFila * 1.6F + 10
                                              indiceBloque += 1
                                          End While

                                          ' Printed only after the last block, so it appears on
                                          ' the final page. It counts every block in the report,
                                          ' not only the blocks on that page.
                                          ev.Graphics.DrawString("Empleados en este reporte: " & bloques.Count,
                                                                 fConcepto, Brushes.Gray, izquierda, y + 6)
                                          ev.HasMorePages = False
                                      End Using
                                  End Sub

        Return doc
    End Function

End Module

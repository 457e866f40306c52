''' <summary>
''' Aviso de venta abajo del costo en las pantallas de venta: los colores con que se pinta el
''' renglon, su linea de explicacion, el letrero al pie del grid y el texto que se manda a pedir la
''' autorizacion VENTA_BAJO_COSTO. La regla vive en el servidor (VentaBajoCostoPos).
''' </summary>
Public NotInheritable Class AvisoBajoCosto

    Public Shared ReadOnly ColorFondo As Color = Color.FromArgb(255, 222, 222)
    Public Shared ReadOnly ColorTexto As Color = Color.FromArgb(170, 20, 20)

    ''' <summary>Pone el letrero del aviso al pie del grid (le quita su alto al grid) y lo devuelve oculto.</summary>
    Public Shared Function ColocarBajo(grid As DataGridView) As Label
        Const Alto As Integer = 24
        Dim lbl As New Label With {.AutoSize = False, .AutoEllipsis = True, .Visible = False, .UseMnemonic = False,
                                   .ForeColor = ColorTexto, .BackColor = ColorFondo, .Font = New Font("Segoe UI", 9, FontStyle.Bold),
                                   .TextAlign = ContentAlignment.MiddleLeft}
        grid.Height -= Alto
        lbl.SetBounds(grid.Left, grid.Bottom, grid.Width, Alto)
        lbl.Anchor = (grid.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) Or AnchorStyles.Bottom
        If grid.Parent IsNot Nothing Then
            grid.Parent.Controls.Add(lbl)
            lbl.BringToFront()
        End If
        Return lbl
    End Function

    ''' <summary>"Descripcion: precio $X abajo del costo $Y" del renglon.</summary>
    Public Shared Function Linea(descripcion As String, r As ResultadoBajoCostoDTO) As String
        Dim piso = Math.Max(r.CostoPromedioConImpuesto, r.CostoUltimoConImpuesto)
        Return descripcion & ": precio " & FormatoPos.Moneda(r.PrecioConImpuesto) & " abajo del costo " & FormatoPos.Moneda(piso) &
               If(String.IsNullOrWhiteSpace(r.Motivo), "", " (" & r.Motivo & ")")
    End Function

    Public Shared Sub PintarFila(fila As DataGridViewRow, linea As String)
        fila.DefaultCellStyle.BackColor = ColorFondo
        fila.DefaultCellStyle.ForeColor = ColorTexto
        For Each celda As DataGridViewCell In fila.Cells
            celda.ToolTipText = linea
        Next
    End Sub

    Public Shared Sub Mostrar(lbl As Label, lineas As List(Of String))
        If lbl Is Nothing Then Return
        lbl.Visible = lineas IsNot Nothing AndAlso lineas.Count > 0
        If Not lbl.Visible Then Return
        lbl.Text = "Abajo del costo (" & lineas.Count & "): " & String.Join("  |  ", lineas)
    End Sub

    ''' <summary>Texto para la solicitud de autorizacion: un renglon por partida abajo del costo.</summary>
    Public Shared Function Contexto(renglones As List(Of (String, ResultadoBajoCostoDTO))) As String
        Return "Venta abajo del costo:" & Environment.NewLine &
               String.Join(Environment.NewLine, renglones.Select(Function(r) "- " & Linea(r.Item1, r.Item2)))
    End Function

End Class

' Edits the printed legends for one cash register's ticket copies. The constructor loads the saved
' legends into a grid; if none are saved it offers one default row. Saving commits the open cell,
' skips blank rows, numbers the rest from 1 in grid order, sends the whole list to ClienteApi for
' this register and closes with DialogResult.OK.
Partial Public Class CopiasTicketCajaForm

    Private ReadOnly cajaId As Integer

    Public Sub New(cajaId As Integer, cajaDescripcion As String)
        Me.cajaId = cajaId
        Me.Text = "Leyendas de ticket - " & cajaDescripcion
        Me.Width = 520
        Me.Height = 430
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Estas son las leyendas que esta caja sabe poner al final de cada copia (ej. ORIGINAL CLIENTE, COPIA SURTIR), en orden: hasta 5. NO dicen cuantos tickets salen: eso es 'Tickets por default' en la caja, y el cajero puede pedir 3, 4 o 5 al cobrar. La copia 1 lleva la primera leyenda, la 2 la segunda, y asi.", .Left = 20, .Top = 15, .Width = 465, .Height = 60})
        grid.SetBounds(20, 85, 465, 245)
        grid.AllowUserToAddRows = True
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "leyenda", .HeaderText = "Leyenda de la copia (ej. ORIGINAL CLIENTE)"})
        Me.Controls.Add(grid)

        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 260, .Top = 345, .Width = 105}
        Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 380, .Top = 345, .Width = 105}
        Me.Controls.AddRange(New Control() {btnGuardar, btnCancelar})
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnCancelar.Click, Sub() Me.Close()
        Me.AcceptButton = btnGuardar
        Me.CancelButton = btnCancelar
    End Sub

    Private Sub Cargar()
        Dim copias = ClienteApi.ObtenerCopiasTicket(cajaId)
        ' With nothing stored, the grid starts with a suggested legend instead of empty.
        If copias.Count = 0 Then
            grid.Rows.Add("Original Cliente")
            Return
        End If
        For Each c In copias
            grid.Rows.Add(c.Leyenda)
        Next
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Commits a cell that is still being edited, so its text is read below.
        grid.EndEdit()
        Dim datos As New List(Of CopiaTicketDTO)()
        Dim orden = 1
        For Each fila As DataGridViewRow In grid.Rows
            If fila.IsNewRow Then Continue For
            Dim leyenda = (CStr(If(fila.Cells("leyenda").Value, ""))).Trim()
            ' A blank row takes no number, so the order stays unbroken: rows "A", "", "B" are
            ' saved as 1 "A" and 2 "B".
            If leyenda = "" Then Continue For
            datos.Add(New CopiaTicketDTO() With {.Orden = orden, .Leyenda = leyenda})
            orden += 1
        Next
        ' The whole list is sent in one call, including an empty list when every row is blank.
        ' Exceptions from this call are not caught here.
        ClienteApi.GuardarCopiasTicket(cajaId, datos)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class

''' <summary>
''' Aviso antes de guardar una compra: los articulos cuyo costo nuevo se aleja del anterior, con su
''' variacion y el precio de lista con que se venden, para revisar antes de que el costo cambie.
''' Guardar de todos modos cierra con OK; Regresar deja corregir la captura.
''' </summary>
Public Class VariacionesCostoForm
    Inherits Form

    Public Sub New(variaciones As List(Of VariacionCostoDTO))
        Text = "Variaciones de costo"
        Width = 900
        Height = 420
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Dim lbl As New Label With {.AutoSize = False, .Left = 16, .Top = 12, .Width = 850, .Height = 40,
            .Text = "El costo de estos articulos cambia respecto a la ultima compra. Revisa que no sea un error de captura (unidad o precio)."}
        Dim grid As New DataGridView With {.Left = 16, .Top = 56, .Width = 850, .Height = 250, .ReadOnly = True, .AllowUserToAddRows = False,
            .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
        Dim t As New DataTable
        t.Columns.Add("Codigo", GetType(String))
        t.Columns.Add("Descripcion", GetType(String))
        t.Columns.Add("Costo anterior", GetType(Decimal))
        t.Columns.Add("Costo nuevo", GetType(Decimal))
        t.Columns.Add("Variacion %", GetType(Decimal))
        t.Columns.Add("Precio de lista", GetType(Decimal))
        For Each v In variaciones
            t.Rows.Add(v.Codigo, v.Descripcion, v.CostoAnterior, v.CostoNuevo, Math.Round(v.VariacionPct, 1), v.PrecioLista)
        Next
        grid.DataSource = t
        Dim btnGuardar As New Button With {.Text = "Guardar de todos modos", .Left = 616, .Top = 318, .Width = 250, .Height = 40, .DialogResult = DialogResult.OK}
        Dim btnRegresar As New Button With {.Text = "Regresar a corregir", .Left = 406, .Top = 318, .Width = 200, .Height = 40, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lbl, grid, btnGuardar, btnRegresar})
        AcceptButton = btnGuardar
        CancelButton = btnRegresar
        TemaVisual.AplicarTema(Me)
    End Sub

End Class

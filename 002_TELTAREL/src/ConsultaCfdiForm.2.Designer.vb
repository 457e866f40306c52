Partial Class ConsultaCfdiForm
    Inherits Form

    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}

    ' El papel en el que sale la factura; se le pone el formato sugerido de la
    ' factura timbrada que se elige.

End Class

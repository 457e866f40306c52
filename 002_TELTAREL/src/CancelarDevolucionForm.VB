Public Class CancelarDevolucionForm

    'La pantalla que abre este formulario se encarga de consultar y de
    'cancelar; este formulario solo muestra la lista y pide el motivo.
    Private ReadOnly cargar As Func(Of DataTable)
    Private ReadOnly cancelar As Func(Of Long, String, Long)

    Public Property HuboCambios As Boolean

    Public Sub New(titulo As String, cargar As Func(Of DataTable), cancelar As Func(Of Long, String, Long))
        Me.cargar = cargar
        Me.cancelar = cancelar
        Text = titulo
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(860, 380)
        MinimumSize = New Size(700, 340)

        lblAviso.SetBounds(14, 12, 820, 34)
        lblAviso.Text = "Se revierte la mercancia y el dinero de la devolucion elegida. Una devolucion ya cancelada no vuelve a aparecer aqui."
        lblAviso.ForeColor = Color.DimGray
        Controls.Add(lblAviso)

        grid.SetBounds(14, 52, 832, 262)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.MultiSelect = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        btnCancelar.SetBounds(14, 326, 260, 34)
        btnCancelar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(btnCancelar)
        AddHandler btnCancelar.Click, AddressOf CancelarClick

        TemaVisual.AplicarTema(Me)
        Recargar()
    End Sub

    Private Sub Recargar()
        Dim tabla = cargar()
        grid.DataSource = tabla
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("serie") Then grid.Columns("serie").Visible = False
        If grid.Columns.Contains("folio") Then grid.Columns("folio").Visible = False
        If grid.Columns.Contains("folio_texto") Then grid.Columns("folio_texto").HeaderText = "Folio"
        If grid.Columns.Contains("fecha") Then grid.Columns("fecha").HeaderText = "Fecha"
        If grid.Columns.Contains("importe") Then grid.Columns("importe").HeaderText = "Importe"
        If grid.Columns.Contains("estatus") Then grid.Columns("estatus").HeaderText = "Estatus"
        If grid.Columns.Contains("observaciones") Then grid.Columns("observaciones").HeaderText = "Observaciones"
        btnCancelar.Enabled = tabla IsNot Nothing AndAlso tabla.Rows.Count > 0
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            lblAviso.Text = "Este documento no tiene devoluciones registradas."
        End If
    End Sub

    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        Dim rowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If rowView Is Nothing Then Exit Sub

        Dim id = Convert.ToInt64(rowView.Row("id"))
        Dim folioTexto = Convert.ToString(rowView.Row("folio_texto"))
        Dim importe = Convert.ToDecimal(rowView.Row("importe"))
        If Convert.ToString(rowView.Row("estatus")) = "CANCELADO" Then
            MessageBox.Show("Esa devolucion ya estaba cancelada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If MessageBox.Show("¿Cancelar la devolucion folio " & folioTexto & " por " & FormatoPos.Moneda(importe) & "?" & Environment.NewLine & Environment.NewLine &
                           "La mercancia vuelve a salir del almacen y el dinero se revierte.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Exit Sub
        End If

        Dim motivo = InputBox("¿Por que se cancela la devolucion " & folioTexto & "? (obligatorio, queda en la bitacora)", "Cancelar devolucion")
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Debes indicar un motivo para cancelar la devolucion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            Dim documentoReversa = cancelar(id, motivo)
            HuboCambios = True
            MessageBox.Show("Devolucion cancelada (documento de reversa " & documentoReversa & ").", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Recargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

Partial Class WhatsAppConversacionesForm
    Inherits Form

    ' Arriba: la lista. Debajo: la plática, el comprobante y la contestación.
    Private ReadOnly gridConv As New DataGridView()
    Private ReadOnly cboCanal As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkPendientes As New CheckBox() With {.Text = "Solo las que esperan respuesta", .Checked = True, .AutoSize = True}
    Private ReadOnly lblCliente As New Label() With {.AutoSize = False, .Height = 46, .Font = New System.Drawing.Font("Segoe UI", 10.5F, System.Drawing.FontStyle.Bold)}
    Private ReadOnly txtPlatica As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = System.Drawing.Color.White, .Font = New System.Drawing.Font("Consolas", 9.5F)}
    Private ReadOnly imgComprobante As New PictureBox() With {.SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle, .BackColor = System.Drawing.Color.White}
    Private ReadOnly lblLectura As New Label() With {.AutoSize = False, .ForeColor = System.Drawing.Color.DimGray}
    Private ReadOnly txtRespuesta As New TextBox() With {.Multiline = True, .Height = 56}
    Private ReadOnly btnMandar As New Button() With {.Text = "Contestar", .Width = 130}
    Private ReadOnly btnAtendida As New Button() With {.Text = "Marcar atendida", .Width = 150}
    Private ReadOnly btnAsignar As New Button() With {.Text = "Asignar a un cliente", .Width = 170}
    Private ReadOnly lblVentana As New Label() With {.AutoSize = False, .Height = 20}
End Class

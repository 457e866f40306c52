Partial Class CartaPorteFichaForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly lblTitulo As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
    Private ReadOnly lblUuid As New Label() With {.AutoSize = True, .ForeColor = Color.DarkGreen, .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)}
    ' Un faltante que no deja timbrar va en rojo; los avisos que no bloquean van en ámbar.
    Private ReadOnly lblFaltantes As New Label() With {.AutoSize = True, .ForeColor = Color.FromArgb(179, 38, 30), .MaximumSize = New Size(1300, 0)}
    Private ReadOnly lblAvisos As New Label() With {.AutoSize = True, .ForeColor = Color.FromArgb(138, 90, 0), .MaximumSize = New Size(1300, 0)}
    Private ReadOnly panelCabecera As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .Padding = New Padding(10, 6, 10, 0)}
    Private ReadOnly panelDatos As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 4, .Padding = New Padding(10, 2, 10, 4)}
    Private ReadOnly tabs As New TabControl() With {.Dock = DockStyle.Fill}
    Private ReadOnly barra As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .AutoSize = True, .Padding = New Padding(8), .WrapContents = True}
    Private cboArticulo As ComboBox
    Private ReadOnly gUbic As DataGridView = GridEditable()
    Private ReadOnly gMerc As DataGridView = GridEditable()
    Private ReadOnly gRem As DataGridView = GridEditable()

End Class

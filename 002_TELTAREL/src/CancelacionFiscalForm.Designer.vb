Partial Class CancelacionFiscalForm
    Inherits Form

    Private ReadOnly raiz As New FlowLayoutPanel() With {
        .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown,
        .WrapContents = False, .AutoScroll = True, .Padding = New Padding(14)}
    Private ReadOnly pnlSustituto As New FlowLayoutPanel() With {
        .FlowDirection = FlowDirection.TopDown, .WrapContents = False,
        .AutoSize = True, .Visible = False}
    Private ReadOnly txtUuid As New TextBox() With {.Width = 380, .Name = "txtUuidSustituto",
        .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly lblRevision As New Label() With {.AutoSize = True, .MaximumSize = New Size(820, 0)}
    Private ReadOnly btnCancelar01 As New Button() With {.AutoSize = True, .Enabled = False,
        .Padding = New Padding(10, 4, 10, 4)}
    Private ReadOnly lstCandidatos As New ListView() With {.View = View.Details,
        .FullRowSelect = True, .MultiSelect = False, .HideSelection = False, .Width = 780,
        .Height = 150, .Name = "lstSustitutos"}
    Private ReadOnly lblSinCandidatos As New Label() With {.AutoSize = True,
        .MaximumSize = New Size(820, 0), .ForeColor = SystemColors.GrayText,
        .Visible = False, .Text = "No hay en el sistema un CFDI vigente del mismo receptor " &
            "que pueda sustituirla. Timbra primero el nuevo (con relación 04 a esta) o " &
            "cancela con 02."}
End Class

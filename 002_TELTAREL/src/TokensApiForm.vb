''' <summary>
''' Sistema > Llaves de automatizacion (API): las llaves con su nombre, creacion, ultimo uso y
''' revocacion; generar una (se muestra una sola vez, para copiarla) y revocar la elegida.
''' </summary>
Public Class TokensApiForm
    Inherits Form

    ''' <summary>
    ''' The grid is added before barra and pie. WinForms docks the last-added controls first, so the
    ''' two bars claim the top and bottom edges and the grid fills what is left.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .RowHeadersVisible = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtEtiqueta As New TextBox With {.Width = 260}
    ''' <summary>
    ''' Read-only so the new key can be selected and copied but not edited.
    ''' </summary>
    Private ReadOnly txtLlave As New TextBox With {.Width = 420, .ReadOnly = True}

    Public Sub New()
        Text = "Llaves de automatizacion (API)"
        Width = 900
        Height = 520
        StartPosition = FormStartPosition.CenterParent
        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 40, .Padding = New Padding(8, 6, 8, 0)}
        Dim btnGenerar As New Button With {.Text = "Generar llave", .Width = 120}
        Dim btnRevocar As New Button With {.Text = "Revocar la elegida", .Width = 150}
        AddHandler btnGenerar.Click, Sub() Generar()
        AddHandler btnRevocar.Click, Sub() Revocar()
        barra.Controls.AddRange(New Control() {New Label With {.Text = "Para quien o para que:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)},
                                               txtEtiqueta, btnGenerar, btnRevocar})
        Dim pie As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .Padding = New Padding(8, 6, 8, 0)}
        pie.Controls.AddRange(New Control() {New Label With {.Text = "Llave nueva (solo se ve ahora):", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, txtLlave})
        Controls.Add(grid)
        Controls.Add(barra)
        Controls.Add(pie)
        TemaVisual.AplicarTema(Me)
        ' Loading waits for Shown, so the window is already visible when the request runs and any
        ' error box appears over it.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Try
            grid.DataSource = ClienteApi.ObtenerTokensApi()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Generar()
        Try
            ' The key's token text is placed only in this box. Reloading the list does not bring
            ' it back.
            txtLlave.Text = ClienteApi.GenerarTokenApi(txtEtiqueta.Text.Trim()).Token
            ' The label box is cleared and the list reloaded so the new key appears in the grid,
            ' while txtLlave keeps the token.
            txtEtiqueta.Clear()
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Revocar()
        ' The cast only succeeds when the bound rows are ApiTokenVistaDTO objects. With no row, or
        ' a key that already has RevocadoEn, nothing happens.
        Dim llave = TryCast(grid.CurrentRow?.DataBoundItem, ApiTokenVistaDTO)
        If llave Is Nothing OrElse llave.RevocadoEn.HasValue Then Return
        ' Any answer other than Yes leaves the key untouched.
        If MessageBox.Show(Me, "Revocar la llave '" & llave.Etiqueta & "'? Lo que la use deja de entrar.", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            ClienteApi.RevocarTokenApi(llave.Id)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

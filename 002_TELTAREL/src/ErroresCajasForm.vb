''' <summary>
''' Auditoria > Errores de las cajas: los "Error inesperado" que reportaron las terminales en los
''' ultimos dias, agrupados por equipo, version, pantalla y mensaje (veces, primera y ultima, usuarios,
''' detalle); "Marcar revisados" apaga el aviso hasta que llegue uno nuevo.
''' </summary>
Public Class ErroresCajasForm
    Inherits Form

    Private ReadOnly grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False}
    Private ReadOnly txtDetalle As New TextBox With {.Dock = DockStyle.Bottom, .Height = 150, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}
    ''' <summary>
    ''' nudDias holds the number of days sent to ObtenerErroresCajas. It ranges from 1 to 365 and
    ''' starts at 7, and Cargar reads it with CInt.
    ''' </summary>
    Private ReadOnly nudDias As New NumericUpDown With {.Minimum = 1, .Maximum = 365, .Value = 7, .Width = 70}
    Private ReadOnly lblResumen As New Label With {.AutoSize = True, .Padding = New Padding(12, 6, 0, 0)}

    Public Sub New()
        Text = "Errores de las cajas"
        Width = 1000
        Height = 640
        StartPosition = FormStartPosition.CenterParent
        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 40, .Padding = New Padding(8, 6, 8, 0)}
        Dim btnActualizar As New Button With {.Text = "Actualizar", .Width = 100}
        Dim btnAtender As New Button With {.Text = "Marcar revisados", .Width = 150}
        AddHandler btnActualizar.Click, Sub() Cargar()
        AddHandler btnAtender.Click, Sub() Atender()
        barra.Controls.AddRange(New Control() {New Label With {.Text = "Dias:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)}, nudDias, btnActualizar, btnAtender, lblResumen})
        ' The detail box reads the bound item as an ErrorClienteGrupoDTO. When there is no current
        ' row, or the item is of another type, TryCast yields Nothing and the box is cleared to
        ' "".
        AddHandler grid.SelectionChanged, Sub() txtDetalle.Text = If(TryCast(grid.CurrentRow?.DataBoundItem, ErroresClientePos.ErrorClienteGrupoDTO)?.Detalle, "")
        ' The grid is added first and the bar last. WinForms docks the later-added bar and detail
        ' box first, so the Fill grid takes only the space left between them.
        Controls.Add(grid)
        Controls.Add(txtDetalle)
        Controls.Add(barra)
        TemaVisual.AplicarTema(Me)
        ' Loading waits for Shown, so the form is already on screen and any error box can be owned
        ' by it.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Try
            Dim r = ClienteApi.ObtenerErroresCajas(CInt(nudDias.Value))
            grid.DataSource = r.Grupos
            ' The Detalle text appears in txtDetalle, so its column is hidden. Contains guards the
            ' lookup because the columns are generated from whatever the returned list exposes.
            If grid.Columns.Contains("Detalle") Then grid.Columns("Detalle").Visible = False
            lblResumen.Text = r.Grupos.Count & " error(es); sin revisar: " & r.SinRevisar
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Atender()
        Try
            ' Cargar runs right after marking, so the grid and the SinRevisar count reflect the
            ' server state after the change.
            lblResumen.Text = ClienteApi.AtenderErroresCajas().Mensaje
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

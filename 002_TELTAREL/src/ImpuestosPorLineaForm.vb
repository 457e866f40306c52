''' <summary>
''' Impuestos por linea: cuantos articulos de cada linea no tienen IVA, tienen IEPS o mezclan tasas
''' (GET /api/articulos/impuestos-por-linea). Se marcan lineas y se les asigna un IVA, a todos sus
''' articulos o solo a los que no tienen (POST /api/articulos/asignar-iva-por-linea).
''' </summary>
Public Class ImpuestosPorLineaForm
    Inherits Form

    ''' <summary>
    ''' The grid as a whole is not read-only because Cargar makes every column except the mark
    ''' column read-only.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly cboIva As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkSoloSinIva As New CheckBox With {.Text = "Solo a los articulos sin IVA", .Checked = True, .AutoSize = True}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New()
        Text = "Impuestos por linea"
        Width = 980
        Height = 640
        StartPosition = FormStartPosition.CenterScreen
        ' ClientSize already reflects the Width and Height set above, so the grid fills the form
        ' and leaves 100 px at the bottom for the IVA controls.
        grid.SetBounds(16, 16, ClientSize.Width - 32, ClientSize.Height - 16 - 100)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim y = ClientSize.Height - 90
        Dim lblIva As New Label With {.Text = "IVA", .Left = 16, .Top = y + 4, .AutoSize = True}
        cboIva.SetBounds(56, y, 260, 24)
        chkSoloSinIva.Location = New Point(330, y + 2)
        Dim btnAsignar As New Button With {.Text = "Asignar a las lineas marcadas", .Left = 560, .Top = y - 3, .Width = 240, .Height = 30}
        lblEstado.SetBounds(16, y + 34, ClientSize.Width - 32, 44)
        For Each c As Control In {lblIva, cboIva, chkSoloSinIva, btnAsignar, lblEstado}
            ' Anchoring to the bottom-left keeps these controls under the grid when the form is
            ' resized.
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        Controls.AddRange({grid, lblIva, cboIva, chkSoloSinIva, btnAsignar, lblEstado})
        AddHandler btnAsignar.Click, AddressOf Asignar
        ' Commits a checkbox click immediately, so the mark reaches the bound row without the user
        ' having to leave the cell.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        TemaVisual.AplicarTema(Me)
        ' Loading waits for Shown so the window appears before the server calls. A failure loading
        ' IVA is reported, but the lines still load.
        AddHandler Shown, Sub()
                              Try
                                  ' The display and value members are set before DataSource, so
                                  ' the combo binds using them.
                                  cboIva.DisplayMember = "etiqueta"
                                  cboIva.ValueMember = "id"
                                  cboIva.DataSource = ClienteApi.ObtenerImpuestosIva()
                              Catch ex As Exception
                                  Avisar(ex.Message, True)
                              End Try
                              Cargar()
                          End Sub
    End Sub

    Private Sub Cargar()
        Try
            Dim t = ClienteApi.ObtenerImpuestosPorLinea()
            ' The mark column is added to each freshly loaded table. It is filled with False
            ' because a DBNull value would make CBool fail in Asignar.
            Dim marcar = t.Columns.Add("marcar", GetType(Boolean))
            marcar.SetOrdinal(0)
            For Each r As DataRow In t.Rows
                r("marcar") = False
            Next
            grid.DataSource = t
            For Each c As DataGridViewColumn In grid.Columns
                c.ReadOnly = c.Name <> "marcar"
            Next
            ' The line id is hidden but still read in Asignar as the id of each marked line.
            If grid.Columns.Contains("linea_id") Then grid.Columns("linea_id").Visible = False
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Asignar(sender As Object, e As EventArgs)
        ' Flushes any pending cell edit before the marks are read.
        grid.EndEdit()
        Dim ids = grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) CBool(r.Cells("marcar").Value)).
            Select(Function(r) Convert.ToInt32(r.Cells("linea_id").Value)).ToList()
        If ids.Count = 0 Then
            Avisar("Marca las lineas a las que se asigna el IVA.", True)
            Return
        End If
        If cboIva.SelectedValue Is Nothing Then
            Avisar("Elige el IVA que se asigna.", True)
            Return
        End If
        Try
            ' When chkSoloSinIva is checked, only articles without IVA are changed. n is the count
            ' returned by the server.
            Dim n = ClienteApi.AsignarIvaPorLinea(ids, Convert.ToInt32(cboIva.SelectedValue), chkSoloSinIva.Checked)
            ' Reloading clears every mark and shows the new counts per line before the result
            ' message is written.
            Cargar()
            Avisar(n & " articulo(s) con el IVA " & cboIva.Text & ".", False)
        Catch ex As Exception
            Avisar("No se pudo asignar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

End Class

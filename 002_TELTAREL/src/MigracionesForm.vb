''' <summary>
''' Migraciones de la base de datos: cada version con su modulo, descripcion, si ya se aplico (y
''' cuando) o el error con que fallo, y arriba la version de la base y cuantas faltan
''' (/api/migraciones/estados y /api/migraciones/compatibilidad). Se aplica la elegida o todas las
''' pendientes en orden con /api/migraciones/aplicar; la primera que falla detiene las demas.
''' </summary>
Public Class MigracionesForm
    Inherits Form

    Private ReadOnly lblVersion As New Label With {.AutoSize = False}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Rows are added in this list's order, so AplicarElegida can use the selected row's index to
    ''' find its migration.
    ''' </summary>
    Private migraciones As New List(Of EstadoMigracionDTO)

    Public Sub New()
        Text = "Migraciones de la base de datos"
        Width = 1000
        Height = 640
        StartPosition = FormStartPosition.CenterParent

        lblVersion.SetBounds(20, 14, 950, 40)
        ' Each tuple is column name, header text and width.
        For Each c In {("Version", "Version", 120), ("Modulo", "Modulo", 120), ("Descripcion", "Descripcion", 380), ("Aplicada", "Aplicada", 140), ("Error", "Error", 180)}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        grid.SetBounds(20, 60, 950, 440)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim btnAplicar As New Button With {.Text = "Aplicar la elegida", .Left = 20, .Top = 512, .Width = 170, .Height = 34}
        Dim btnTodas As New Button With {.Text = "Aplicar las pendientes", .Left = 200, .Top = 512, .Width = 190, .Height = 34}
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 850, .Top = 512, .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel}
        lblEstado.SetBounds(400, 508, 440, 80)
        For Each c As Control In {btnAplicar, btnTodas, btnCerrar, lblEstado}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        Controls.AddRange({lblVersion, grid, btnAplicar, btnTodas, btnCerrar, lblEstado})
        ' Esc closes the window through the Cancel button.
        CancelButton = btnCerrar
        AddHandler btnAplicar.Click, AddressOf AplicarElegida
        AddHandler btnTodas.Click, AddressOf AplicarPendientes

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        Try
            ' Kept in a separate Try from the list, so a failed version check does not stop the
            ' migrations from loading.
            Dim compat = ClienteApi.VerificarCompatibilidadBD()
            lblVersion.Text = $"Version de la base: {compat.VersionBD}   Pendientes: {compat.Pendientes}" &
                If(String.IsNullOrEmpty(compat.Mensaje), "", Environment.NewLine & compat.Mensaje)
        Catch ex As Exception
            lblVersion.Text = ex.Message
        End Try
        Try
            ' A null answer becomes an empty list; rows are cleared first so repeated reloads do
            ' not pile up.
            migraciones = If(ClienteApi.ObtenerEstadosMigraciones(), New List(Of EstadoMigracionDTO)())
            grid.Rows.Clear()
            For Each m In migraciones
                Dim n = grid.Rows.Add(m.Version, m.Modulo, m.Descripcion,
                                      If(m.Aplicada, If(m.FechaAplicada.HasValue, m.FechaAplicada.Value.ToString("g"), "Si"), "Pendiente"), m.MensajeError)
                ' Pending rows are orange; pending rows with an error message from an earlier
                ' attempt are red.
                If Not m.Aplicada Then grid.Rows(n).DefaultCellStyle.ForeColor = If(String.IsNullOrEmpty(m.MensajeError), Color.DarkOrange, Color.Firebrick)
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub AplicarElegida(sender As Object, e As EventArgs)
        If grid.SelectedRows.Count = 0 Then
            Avisar("Elige la migracion que quieres aplicar.", False)
            Return
        End If
        Dim m = migraciones(grid.SelectedRows(0).Index)
        ' An applied migration is refused here rather than sent to the server again.
        If m.Aplicada Then
            Avisar($"La migracion {m.Version} ya esta aplicada.", False)
            Return
        End If
        Aplicar({m})
    End Sub

    Private Sub AplicarPendientes(sender As Object, e As EventArgs)
        ' Pending ones go in the order the server listed them; this list is not sorted again.
        Dim pendientes = migraciones.Where(Function(m) Not m.Aplicada).ToList()
        If pendientes.Count = 0 Then
            Avisar("No hay migraciones pendientes.", True)
            Return
        End If
        Aplicar(pendientes)
    End Sub

    ''' <summary>
    ''' Each migration is sent in turn. A null result, a non-successful result or an exception stops
    ''' the loop, reloads the grid and reports the failure.
    ''' </summary>
    Private Sub Aplicar(lista As IEnumerable(Of EstadoMigracionDTO))
        Dim aplicadas = 0
        Cursor = Cursors.WaitCursor
        Try
            For Each m In lista
                Dim r = ClienteApi.AplicarMigracion(m.Version)
                If r Is Nothing OrElse Not r.Exitosa Then
                    ' Reloading before the message shows which migrations did get applied.
                    ' Example: with three pending and the second failing, the first now reads as
                    ' applied.
                    Cargar()
                    ' When r is Nothing, the message simply has no error text.
                    Avisar($"La migracion {m.Version} fallo: {r?.MensajeError}", False)
                    Return
                End If
                aplicadas += 1
            Next
            Cargar()
            Avisar($"{aplicadas} migracion(es) aplicada(s).", True)
        Catch ex As Exception
            Cargar()
            Avisar(ex.Message, False)
        Finally
            ' The wait cursor is restored on every path, including the early Return after a
            ' failure.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class

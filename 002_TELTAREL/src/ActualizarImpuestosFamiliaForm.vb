''' <summary>
''' Proceso de impuestos por familia: la vista previa del IVA e IEPS que tiene configurado cada
''' familia (linea) y cuantos articulos cambiarian; Aplicar pone a cada articulo los impuestos de su
''' familia (todos o solo los que no tienen) y Reactivar devuelve a la venta los que se habian
''' desactivado por impuestos invalidos y ya quedaron corregidos.
''' </summary>
Public Class ActualizarImpuestosFamiliaForm
    Inherits Form

    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    ''' <summary>
    ''' The box starts checked, so Aplicar by default only touches articles that have no tax.
    ''' </summary>
    Private ReadOnly chkSoloSinImpuesto As New CheckBox With {.Text = "Solo los articulos sin impuesto", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' The button text and its enabled state are set in Cargar from the server's count.
    ''' </summary>
    Private ReadOnly btnReactivar As New Button With {.Width = 260, .Height = 32}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New()
        Text = "Actualizar impuestos por familia"
        Width = 1000
        Height = 640
        StartPosition = FormStartPosition.CenterScreen
        ' The grid leaves 100 px at the bottom for the row of controls, which starts at
        ' ClientSize.Height - 90.
        grid.SetBounds(16, 16, ClientSize.Width - 32, ClientSize.Height - 16 - 100)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim y = ClientSize.Height - 90
        chkSoloSinImpuesto.Location = New Point(16, y + 4)
        Dim btnAplicar As New Button With {.Text = "Aplicar impuestos de la familia", .Left = 300, .Top = y, .Width = 260, .Height = 32}
        btnReactivar.Location = New Point(570, y)
        lblEstado.SetBounds(16, y + 38, ClientSize.Width - 32, 44)
        For Each c As Control In {chkSoloSinImpuesto, btnAplicar, btnReactivar, lblEstado}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        Controls.AddRange({grid, chkSoloSinImpuesto, btnAplicar, btnReactivar, lblEstado})
        AddHandler btnAplicar.Click, AddressOf Aplicar
        AddHandler btnReactivar.Click, AddressOf Reactivar
        TemaVisual.AplicarTema(Me)
        ' Loading waits for Shown, so the window is visible before the server calls. Any failure
        ' appears in the status label instead of stopping the constructor.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Try
            grid.DataSource = ClienteApi.ObtenerImpuestosPorFamilia()
            If grid.Columns.Contains("linea_id") Then grid.Columns("linea_id").Visible = False
            ' The button shows the count and is enabled only when it is above zero. For example, a
            ' count of 0 shows "Reactivar corregidos (0)" with the button disabled.
            Dim reactivables = ClienteApi.ContarArticulosReactivables()
            btnReactivar.Text = "Reactivar corregidos (" & reactivables & ")"
            btnReactivar.Enabled = reactivables > 0
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Aplicar(sender As Object, e As EventArgs)
        ' This check uses the preview currently in the grid. An empty grid, including one left
        ' empty by a failed load, blocks the call.
        If grid.Rows.Count = 0 Then
            Avisar("No hay familias con impuestos configurados.", True)
            Return
        End If
        Try
            Dim r = ClienteApi.AplicarImpuestosPorFamilia(chkSoloSinImpuesto.Checked)
            ' The preview and the reactivation count are reloaded before the result message is
            ' written, so the screen matches the server after the change.
            Cargar()
            Avisar($"Listo: IVA en {r.Iva} articulo(s), IEPS en {r.Ieps}; desactivados {r.Desactivados}, reactivados {r.Reactivados}.", False)
        Catch ex As Exception
            Avisar("No se pudo aplicar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Reactivar(sender As Object, e As EventArgs)
        Try
            ' The server returns how many articles it reactivated. The grid and the button count
            ' are then refreshed.
            Dim n = ClienteApi.ReactivarArticulosImpuestosCorregidos()
            Cargar()
            Avisar(n & " articulo(s) reactivado(s).", False)
        Catch ex As Exception
            Avisar("No se pudo reactivar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

End Class

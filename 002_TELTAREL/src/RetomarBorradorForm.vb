''' <summary>
''' Ventana sencilla (§clientes): lista los borradores de un tipo de documento y deja
''' retomarlos a la cajita tal cual se quedaron.
''' </summary>
Public Class RetomarBorradorForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' The document type code is used both to fill the list and to look the chosen draft up again
    ''' in Retomar, so both calls see the same kind of draft.
    ''' </summary>
    Private ReadOnly tipo As String

    ''' <summary>El borrador que se eligio para retomar. Lo lee la ventana que abrio la lista.</summary>
    Public Property Seleccionado As BorradoresDocumentoPos.BorradorDTO

    ''' <summary>
    ''' The list loads inside the constructor. If the read fails, its message appears before the
    ''' window is shown and the grid stays empty.
    ''' </summary>
    Public Sub New(tipoDocumentoCodigo As String, nombreTipo As String)
        tipo = tipoDocumentoCodigo
        Text = "Capturas sin terminar — " & nombreTipo
        Width = 900 : Height = 460
        MinimumSize = New Size(700, 340)
        StartPosition = FormStartPosition.CenterParent

        ' Las columnas se declaran con su nombre, su encabezado y su ancho.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("actualizado", "Ultimo cambio", 130),
            SelectorColumnasGrid.ColumnaVisible("titulo", "Proveedor / Cliente", 240),
            SelectorColumnasGrid.ColumnaVisible("renglones", "Renglones", 80),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 110),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Lo dejo", 150))
        grid.SetBounds(14, 14, 856, 336)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' With automatic sizing turned off, the widths declared above stay as given.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ' Double-clicking the header row reports RowIndex -1. That case is ignored, so only a data
        ' row can trigger Retomar.
        AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Retomar()
        Controls.Add(grid)

        Dim btnRetomar As New Button With {.Text = "Retomar", .Left = 14, .Top = 360, .Width = 140, .Height = 34,
                                           .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnRetomar.Click, AddressOf Retomar
        Controls.Add(btnRetomar)

        Dim btnDescartar As New Button With {.Text = "Descartar", .Left = 162, .Top = 360, .Width = 120, .Height = 34,
                                             .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnDescartar.Click, AddressOf Descartar
        Controls.Add(btnDescartar)

        ' Letrero para que se entienda que no se pierde nada y que se ve lo de todos.
        Dim lblAviso As New Label With {.Text = "Se guardan solas mientras capturas. Se ven las de todos, por eso dice quién la dejó.",
                                        .Left = 300, .Top = 368, .Width = 570, .ForeColor = Drawing.Color.DimGray,
                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(lblAviso)

        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' The table is rebuilt from scratch on every call, which is how Descartar refreshes the list
    ''' after deleting. Its column names match those declared for the grid, plus a hidden id. If the
    ''' read throws partway, whatever rows were already added are still bound.
    ''' </summary>
    Private Sub Cargar()
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Long))
        dt.Columns.Add("actualizado", GetType(DateTime))
        dt.Columns.Add("titulo", GetType(String))
        dt.Columns.Add("renglones", GetType(Integer))
        dt.Columns.Add("total", GetType(Decimal))
        dt.Columns.Add("usuario", GetType(String))
        Try
            For Each b In ClienteApi.ListarBorradores(tipo)
                ' A draft with no title yet appears as "(sin capturar)". VB string equality treats
                ' Nothing as equal to "", so a Nothing title also gets the placeholder.
                dt.Rows.Add(b.Id, b.ActualizadoEn, If(b.Titulo = "", "(sin capturar)", b.Titulo),
                            b.RenglonesCuenta, b.Total, b.UsuarioNombre)
            Next
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudieron leer las capturas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        grid.DataSource = dt
        ' The id column stays in the table so the selected row can be traced back to its draft,
        ' but it is hidden. The Contains check guards the lookup because the columns come from
        ' data binding.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
    End Sub

    ''' <summary>
    ''' Returns 0 as the "nothing selected" value when there is no current row or the row is not
    ''' bound to a DataRowView. Both callers stop when the id is 0 or less.
    ''' </summary>
    Private Function IdSeleccionado() As Long
        If grid.CurrentRow Is Nothing Then Return 0L
        Dim drv = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing Then Return 0L
        Return Convert.ToInt64(drv("id"))
    End Function

    ''' <summary>
    ''' The list for this type is fetched again and the chosen id is matched in it, so the object
    ''' handed back reflects the server at that moment, not the grid row. If the draft is gone by
    ''' then, FirstOrDefault gives Nothing and the dialog stays open.
    ''' </summary>
    Private Sub Retomar()
        Dim id = IdSeleccionado()
        If id <= 0 Then Return
        ' El borrador completo (con sus renglones) se baja en el momento de abrirlo.
        Try
            Seleccionado = ClienteApi.ListarBorradores(tipo).FirstOrDefault(Function(b) b.Id = id)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo retomar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If Seleccionado Is Nothing Then Return
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' The confirmation defaults to No (Button2), so pressing Enter does not discard. After a
    ''' successful discard the list reloads. If the call fails, the old list is left as it was.
    ''' </summary>
    Private Sub Descartar()
        Dim id = IdSeleccionado()
        If id <= 0 Then Return
        If MessageBox.Show(Me, "¿Descartas esta captura? No se va a poder recuperar.", "Descartar",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.DescartarBorrador(id)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo descartar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class

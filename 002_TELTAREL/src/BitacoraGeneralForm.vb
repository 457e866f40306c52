' Shows the general system log for a date range, filtered by free text and by user, module, action
' and screen combos. CargarCombos asks the server which values exist in the range, refills the
' four combos and keeps each selection when it still exists, then runs one search. Buscar sends
' every filter to the server and rebinds the grid. The cargandoCombos flag stops Buscar while the
' combos are rebuilt, because each refill fires the SelectedIndexChanged handlers wired to Buscar.
Imports System.Windows.Forms

Public Class BitacoraGeneralForm
    Inherits Form

    ''' <summary>
    ''' True only while CargarCombos rebuilds the combos. The Finally block clears it even when
    ''' loading fails.
    ''' </summary>
    Private cargandoCombos As Boolean

    Public Sub New()
        Text = "Bitacora general del sistema"
        Width = 1330
        Height = 660
        Construir()
        CargarCombos()
        Buscar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {.Text = "Del", .Left = 20, .Top = 20, .Width = 30})
        dtpDesde.SetBounds(55, 17, 150, 26)
        dtpDesde.Format = DateTimePickerFormat.Short
        ' The default range runs from the first day of the current month to today.
        dtpDesde.Value = New DateTime(Date.Today.Year, Date.Today.Month, 1)
        Controls.Add(dtpDesde)

        Controls.Add(New Label With {.Text = "Al", .Left = 220, .Top = 20, .Width = 25})
        dtpHasta.SetBounds(250, 17, 150, 26)
        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Controls.Add(New Label With {.Text = "Accion/entidad/usuario/detalle", .Left = 420, .Top = 20, .Width = 180})
        txtBuscar.SetBounds(605, 17, 220, 26)
        Controls.Add(txtBuscar)
        ' Enter in the text box searches without pressing the button.
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then Buscar(s, EventArgs.Empty)
                                      End Sub
        Dim btn As New Button With {.Text = "Buscar", .Left = 840, .Top = 15, .Width = 100}
        Controls.Add(btn)
        AddHandler btn.Click, AddressOf Buscar

        Controls.Add(New Label With {.Text = "Usuario", .Left = 20, .Top = 58, .Width = 55})
        cboUsuario.SetBounds(80, 55, 180, 26)
        cboUsuario.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboUsuario)
        Controls.Add(New Label With {.Text = "Modulo", .Left = 280, .Top = 58, .Width = 55})
        cboModulo.SetBounds(340, 55, 180, 26)
        cboModulo.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboModulo)
        Controls.Add(New Label With {.Text = "Accion", .Left = 540, .Top = 58, .Width = 55})
        cboAccion.SetBounds(600, 55, 225, 26)
        cboAccion.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboAccion)
        Controls.Add(New Label With {.Text = "Pantalla", .Left = 845, .Top = 58, .Width = 60})
        cboFormulario.SetBounds(910, 55, 220, 26)
        cboFormulario.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboFormulario)
        For Each combo In {cboUsuario, cboModulo, cboAccion, cboFormulario}
            AddHandler combo.SelectedIndexChanged, AddressOf Buscar
        Next
        ' A date change reloads the filter values for the new range, and CargarCombos then runs
        ' the search itself.
        AddHandler dtpDesde.ValueChanged, Sub() CargarCombos()
        AddHandler dtpHasta.ValueChanged, Sub() CargarCombos()

        grid.SetBounds(20, 92, 1275, 470)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub CargarCombos()
        cargandoCombos = True
        Try
            Dim t = ClienteApi.ObtenerValoresFiltroBitacora(dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' Each pair links a combo to the "tipo" value that marks its rows in the table the
            ' server returns.
            For Each c In {(cboUsuario, "usuario"), (cboAccion, "accion"), (cboModulo, "modulo"),
                           (cboFormulario, "formulario")}
                Dim actual = TryCast(c.Item1.SelectedItem, String)
                c.Item1.Items.Clear()
                c.Item1.Items.Add("(todos)")
                ' DataTable.Select keeps only this combo's rows and sorts them by value.
                For Each r In t.Select("tipo = '" & c.Item2 & "'", "valor")
                    c.Item1.Items.Add(r("valor").ToString())
                Next
                c.Item1.SelectedItem = If(actual IsNot Nothing AndAlso c.Item1.Items.Contains(actual), actual, "(todos)")
            Next
        Catch ex As Exception
            ' After a failure the combos may keep their old items, but the flag is still reset and
            ' a search still runs.
            MessageBox.Show(Me, ex.Message, "No se pudieron cargar los filtros",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargandoCombos = False
        End Try
        Buscar(Nothing, EventArgs.Empty)
    End Sub

    ' "(todos)" significa no filtrar por ese valor.
    Private Shared Function ValorCombo(cbo As ComboBox) As String
        Dim v = TryCast(cbo.SelectedItem, String)
        Return If(v Is Nothing OrElse v = "(todos)", Nothing, v)
    End Function

    ''' <summary>
    ''' Rebinding replaces the columns, so headers and widths are set again after every search. The
    ''' date pickers are sent without their time part.
    ''' </summary>
    Private Sub Buscar(sender As Object, e As EventArgs)
        If cargandoCombos Then Return
        Dim filas = ClienteApi.ObtenerBitacora(dtpDesde.Value.Date, dtpHasta.Value.Date, txtBuscar.Text.Trim(), ValorCombo(cboUsuario), ValorCombo(cboAccion), ValorCombo(cboModulo), ValorCombo(cboFormulario))
        grid.DataSource = filas
        ConfigurarColumna("fecha", "Fecha/hora", 130)
        ConfigurarColumna("usuario", "Usuario", 110)
        ConfigurarColumna("formulario", "Pantalla", 170)
        ConfigurarColumna("accion", "Accion", 170)
        ConfigurarColumna("modulo", "Modulo", 130)
        ConfigurarColumna("entidad", "Entidad", 140)
        ConfigurarColumna("entidad_id", "Entidad ID", 90)
        ConfigurarColumna("detalle", "Detalle", 380)
    End Sub

    ''' <summary>
    ''' Names the server did not return are skipped, so a missing column does not stop the search.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class

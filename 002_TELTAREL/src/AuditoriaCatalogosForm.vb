''' <summary>
''' Auditoria de catalogos: cada cambio a una tabla vigilada (campo, valor anterior y nuevo, quien y
''' desde donde; tambien los hechos fuera de la aplicacion) entre dos fechas, filtrado por tabla,
''' usuario, campo o texto (/api/auditoria/catalogos). Doble clic en un cambio trae la historia
''' completa de ese registro (/api/auditoria/catalogos/historial).
''' </summary>
Public Class AuditoriaCatalogosForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly cboTabla As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboUsuario As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboCampo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly chkFuera As New CheckBox With {.Text = "Solo fuera de la aplicacion", .AutoSize = True}
    Private ReadOnly lblInicio As New Label With {.AutoSize = False}
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly gridHistorial As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New()
        Text = "Auditoria de catalogos"
        Width = 1300
        Height = 780
        StartPosition = FormStartPosition.CenterScreen

        ' The search defaults to the last seven days.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(Me, "Desde", 20, 18, dtpDesde, 110, 24, 50)
        UiHelpers.AgregarCampo(Me, "Hasta", 200, 18, dtpHasta, 110, 24, 50)
        UiHelpers.AgregarCampo(Me, "Tabla", 380, 18, cboTabla, 200, 24, 50)
        UiHelpers.AgregarCampo(Me, "Usuario", 650, 18, cboUsuario, 140, 24, 60)
        UiHelpers.AgregarCampo(Me, "Campo", 870, 18, cboCampo, 150, 24, 55)
        UiHelpers.AgregarCampo(Me, "Texto", 20, 52, txtFiltro, 300, 24, 50)
        chkFuera.SetBounds(400, 50, 220, 24)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 640, .Top = 46, .Width = 110, .Height = 30}
        lblInicio.SetBounds(770, 52, 500, 24)
        grid.SetBounds(20, 86, 1250, 400)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gridHistorial.SetBounds(20, 496, 1250, 190)
        gridHistorial.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblEstado.SetBounds(20, 694, 1250, 40)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({chkFuera, btnBuscar, lblInicio, grid, gridHistorial, lblEstado})
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler dtpDesde.ValueChanged, Sub() CargarFiltros()
        AddHandler dtpHasta.ValueChanged, Sub() CargarFiltros()
        ' The tabla and origen columns are hidden but still bound; VerHistorial reads tabla from
        ' the row.
        AddHandler grid.DataBindingComplete, Sub() modNominaUi.OcultarColumnasGrid(grid, {"tabla", "origen"})
        AddHandler grid.CellDoubleClick, AddressOf VerHistorial

        Try
            Dim estado = ClienteApi.ObtenerEstadoAuditoriaCatalogos()
            ' If the call returns Nothing, the ?. operator yields Nothing and the "not enabled"
            ' text is shown.
            lblInicio.Text = If(estado?.Desde.HasValue, $"Se vigilan {estado.TablasVigiladas} tablas desde {estado.Desde.Value:d}.",
                                "La auditoria de catalogos no esta encendida en esta base.")
        Catch ex As Exception
            lblInicio.Text = ex.Message
        End Try
        CargarFiltros()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarFiltros()
        For Each cbo In {cboTabla, cboUsuario, cboCampo}
            cbo.Items.Clear()
            cbo.Items.Add(New Valor("", "(todos)"))
            cbo.SelectedIndex = 0
        Next
        Try
            ' Each row carries tipo, valor and etiqueta; tipo picks the combo, and rows with any
            ' other tipo are ignored.
            For Each r As DataRow In ClienteApi.ObtenerValoresFiltroAuditoriaCatalogos(dtpDesde.Value.Date, dtpHasta.Value.Date).Rows
                Dim v As New Valor(Convert.ToString(r("valor")), Convert.ToString(r("etiqueta")))
                Select Case Convert.ToString(r("tipo"))
                    Case "tabla" : cboTabla.Items.Add(v)
                    Case "usuario" : cboUsuario.Items.Add(v)
                    Case "campo" : cboCampo.Items.Add(v)
                End Select
            Next
        Catch ex As Exception
            Avisar(ex.Message)
        End Try
    End Sub

    Private Shared Function Elegido(cbo As ComboBox) As String
        ' Returns the chosen key, or "" when nothing or a non-Valor item is selected.
        Return If(TryCast(cbo.SelectedItem, Valor)?.Clave, "")
    End Function

    Private Sub Buscar()
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Avisar("La fecha final no puede ser anterior a la inicial.")
            Return
        End If
        Try
            Dim t = ClienteApi.ObtenerAuditoriaCatalogos(dtpDesde.Value.Date, dtpHasta.Value.Date, Elegido(cboTabla), Elegido(cboUsuario),
                                                        Elegido(cboCampo), txtFiltro.Text.Trim(), chkFuera.Checked)
            grid.DataSource = t
            gridHistorial.DataSource = Nothing
            ' The text color is reset because Avisar leaves the label red.
            lblEstado.ForeColor = SystemColors.ControlText
            lblEstado.Text = $"{t.Rows.Count} cambio(s). Doble clic en uno para ver la historia del registro."
        Catch ex As Exception
            Avisar(ex.Message)
        End Try
    End Sub

    Private Sub VerHistorial(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Return
        ' The bound DataRowView gives access to hidden columns such as tabla, which the grid cells
        ' do not show.
        Dim r = CType(grid.Rows(e.RowIndex).DataBoundItem, DataRowView).Row
        Try
            ' The record's full history is fetched with no date limit from this form.
            gridHistorial.DataSource = ClienteApi.ObtenerHistorialCatalogo(Convert.ToString(r("tabla")), Convert.ToString(r("registro_id")))
        Catch ex As Exception
            Avisar(ex.Message)
        End Try
    End Sub

    Private Sub Avisar(texto As String)
        lblEstado.ForeColor = Color.Firebrick
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Combo item whose ToString supplies the visible label while Clave holds the value sent to the
    ''' server.
    ''' </summary>
    Private NotInheritable Class Valor
        Public ReadOnly Clave As String
        Private ReadOnly etiqueta As String
        Public Sub New(clave As String, etiqueta As String)
            Me.Clave = clave
            Me.etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return etiqueta
        End Function
    End Class
End Class

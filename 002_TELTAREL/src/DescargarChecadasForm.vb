''' <summary>
''' Descarga de checadas: pide al servidor que lea los checadores (uno o todos) desde una fecha de
''' corte (/api/checadores/sincronizar) y muestra por reloj lo que leyo, guardo y repitio. Abajo,
''' la bitacora de las descargas del periodo (/api/checadores/bitacora-descargas).
''' </summary>
Public Class DescargarChecadasForm
    Inherits Form

    Private ReadOnly cboReloj As New ComboBox With {.Name = "cboReloj"}
    Private ReadOnly chkDesde As New CheckBox With {.Text = "Desde", .AutoSize = True}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridResultado As New DataGridView With {.Name = "gridResultado"}
    Private ReadOnly gridBitacora As New DataGridView With {.Name = "gridBitacora"}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}

    Public Sub New()
        Text = "Descargar checadas"
        Width = 1000
        Height = 640
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Checador", 12, 18, cboReloj, 250)
        chkDesde.Location = New Point(380, 16)
        dtpDesde.SetBounds(450, 14, 120, 24)
        ' The default cutoff is one week back. It is disabled until "Desde" is checked.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpDesde.Enabled = False
        Dim btnDescargar As New Button With {.Text = "Descargar", .Name = "bDescargar", .Left = 590, .Top = 10, .Width = 130, .Height = 32}
        Dim btnBitacora As New Button With {.Text = "Bitacora", .Name = "bBitacora", .Left = 730, .Top = 10, .Width = 110, .Height = 32}
        lblEstado.SetBounds(12, 50, 960, 40)
        modNominaUi.PrepararGrid(gridResultado)
        gridResultado.SetBounds(12, 95, 960, 230)
        gridResultado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(gridBitacora)
        gridBitacora.SetBounds(12, 335, 960, 250)
        Controls.AddRange({chkDesde, dtpDesde, btnDescargar, btnBitacora, lblEstado, gridResultado, gridBitacora})
        AddHandler chkDesde.CheckedChanged, Sub() dtpDesde.Enabled = chkDesde.Checked
        AddHandler btnDescargar.Click, Sub() Descargar()
        AddHandler btnBitacora.Click, Sub() CargarBitacora()

        Try
            modNominaUi.PoblarComboDe(cboReloj, ClienteApi.ChecadoresRelojes(False), "id", "nombre", "(Todos)")
            Dim estado = ClienteApi.ChecadoresEstadoSincronizacion()
            ' A null state is taken as available. Only an explicit Disponible = False shows the
            ' warning.
            If estado IsNot Nothing AndAlso Not estado.Disponible Then Avisar("El agente de checadores no esta disponible: " & estado.Mensaje, True)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        ' The log is loaded even if the combo failed, because it has its own Try.
        CargarBitacora()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Sub Descargar()
        If cboReloj.Items.Count <= 1 Then
            Avisar("No hay checadores activos que descargar.", True)
            Return
        End If
        Try
            ' The Finally below puts the cursor back even when the call throws.
            Cursor = Cursors.WaitCursor
            Dim r = ClienteApi.ChecadoresSincronizar(modNominaUi.IdSeleccionado(cboReloj),
                                                     If(chkDesde.Checked, dtpDesde.Value.Date, CType(Nothing, Date?)))
            Dim dt As New DataTable
            ' The columns are untyped. Nuevas shows Insertados and Repetidas shows Duplicados.
            For Each c In {"Checador", "Conecto", "Leidas", "Nuevas", "Repetidas", "Errores", "Mensaje"}
                dt.Columns.Add(c)
            Next
            For Each x In r.Relojes
                dt.Rows.Add(x.Reloj, If(x.Conecto, "Si", "No"), x.Leidas, x.Insertados, x.Duplicados, x.Errores, x.Mensaje)
            Next
            gridResultado.DataSource = dt
            ' Example: three clocks with 10, 0 and 5 inserted and one not Ok give "3 checador(es):
            ' 15 checadas nuevas, 1 sin descargar." shown in red.
            Dim nuevas = r.Relojes.Sum(Function(x) x.Insertados)
            Dim fallaron = r.Relojes.Where(Function(x) Not x.Ok).Count()
            Avisar($"{r.Relojes.Count} checador(es): {nuevas} checadas nuevas" & If(fallaron > 0, $", {fallaron} sin descargar.", "."), fallaron > 0)
            ' The log is refreshed so the download just made appears.
            CargarBitacora()
        Catch ex As Exception
            Avisar("No se pudo descargar: " & ex.Message, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub CargarBitacora()
        Try
            ' The log always covers the last 30 days up to today. It ignores the Desde picker.
            gridBitacora.DataSource = ClienteApi.ChecadoresBitacoraDescargas(Date.Today.AddDays(-30), Date.Today)
            ' Keeps the internal id columns out of the grid's column chooser.
            SelectorColumnasGrid.NuncaOfrecer(gridBitacora, {"id", "reloj_id"})
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub
End Class

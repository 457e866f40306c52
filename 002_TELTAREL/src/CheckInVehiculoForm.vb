' Form for vehicle check-ins: the user picks a vehicle and a driver, types the current mileage and
' starts a check-in through ClienteApi. The user then fills in a result and observations for each
' inspection point and finally closes the check-in. The upper grid lists the check-ins of the last
' month, and selecting one loads its points into the lower grid. Only a check-in whose status is
' ABIERTO leaves that grid editable and the save and close buttons enabled. Each action that
' changes server data ends with Buscar, which rebinds the list and clears the detail, and after
' starting or saving also calls SeleccionarCheckin so the same check-in is loaded again.
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Check-in de un vehiculo: se inicia con vehiculo, chofer y kilometraje y
''' se van capturando los puntos de revision: bien / mal / na con observaciones.
''' </summary>
Public Class CheckInVehiculoForm

    ''' <summary>
    ''' Controls are built, the combos filled and the list loaded before the theme is applied, so
    ''' the theme reaches every control already on the form; Buscar is also handed to
    ''' CambiosEnVivo.SoloF5 as its callback.
    ''' </summary>
    Public Sub New()
        Text = "Check-in de vehiculo"
        Width = 1040
        Height = 700

        Construir()
        CargarVehiculos()
        CargarChoferes()
        Buscar()

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf Buscar)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Vehiculo", 20, 20, cboVehiculo, 220, 24, 80)
        cboVehiculo.DropDownStyle = ComboBoxStyle.DropDownList
        ' The quick-add button is placed from the combo's final position, so this call must follow
        ' AgregarCampo; CargarVehiculos is passed as the reload action.
        AgregarBotonAltaRapida(cboVehiculo, Function() New VehiculosForm, "Agregar vehiculo nuevo", AddressOf CargarVehiculos, "logVehiculos")

        UiHelpers.AgregarCampo(Me, "Chofer", 400, 20, cboChofer, 180, 24, 65)
        cboChofer.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarBotonAltaRapida(cboChofer, Function() New ChoferesForm, "Agregar chofer nuevo", AddressOf CargarChoferes, "logChoferes")

        UiHelpers.AgregarCampo(Me, "Kilometraje", 710, 20, txtKilometraje, 100, 24, 90)
        txtKilometraje.TextAlign = HorizontalAlignment.Right

        Dim btnIniciar As New Button With {.Text = "Iniciar check-in", .Left = 20, .Top = 58, .Width = 200, .Height = 30}
        AddHandler btnIniciar.Click, AddressOf IniciarCheckinClick
        Controls.Add(btnIniciar)

        ' Historial de check-ins.
        Controls.Add(New Label With {.Text = "Check-ins recientes", .Left = 20, .Top = 105, .Width = 300, .Font = New Font(Font.FontFamily, 10, FontStyle.Bold)})
        gridCheckins.SetBounds(20, 130, 990, 150)
        gridCheckins.ReadOnly = True
        gridCheckins.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCheckins.AllowUserToAddRows = False
        gridCheckins.RowHeadersVisible = False
        gridCheckins.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Selecting a row here drives the detail grid and the state of both buttons through
        ' CheckinSeleccionado.
        AddHandler gridCheckins.SelectionChanged, AddressOf CheckinSeleccionado
        Controls.Add(gridCheckins)

        ' Detalle del check-in: los puntos por capturar.
        Controls.Add(New Label With {.Text = "Detalle (captura cada punto)", .Left = 20, .Top = 290, .Width = 400, .Font = New Font(Font.FontFamily, 10, FontStyle.Bold)})
        InicializarGridDetalle()
        gridDetalle.SetBounds(20, 315, 990, 250)
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridDetalle)

        btnGuardarCapturas.Left = 20
        btnGuardarCapturas.Top = 575
        btnCerrarCheckin.Left = 210
        btnCerrarCheckin.Top = 575
        AddHandler btnGuardarCapturas.Click, AddressOf GuardarCapturasClick
        AddHandler btnCerrarCheckin.Click, AddressOf CerrarCheckinClick
        Controls.AddRange(New Control() {btnGuardarCapturas, btnCerrarCheckin})

        ' Both buttons start disabled; only CheckinSeleccionado enables them, and only for an open
        ' check-in.
        btnGuardarCapturas.Enabled = False
        btnCerrarCheckin.Enabled = False
    End Sub

    ''' <summary>
    ''' Puts a 26-pixel-wide button 4 pixels to the right of the combo with the same top and height,
    ''' and leaves its behavior, permission key and reload action to
    ''' modAltaRapidaCombo.VincularAltaRapida.
    ''' </summary>
    Private Sub AgregarBotonAltaRapida(combo As ComboBox,
                                       crearFormulario As Func(Of Form),
                                       textoAyuda As String,
                                       recargar As Action,
                                       permiso As String)
        Dim boton = modAltaRapidaCombo.CrearBotonAltaRapida(textoAyuda)
        boton.Location = New Point(combo.Right + 4, combo.Top)
        boton.Size = New Size(26, combo.Height)
        Controls.Add(boton)

        modAltaRapidaCombo.VincularAltaRapida(boton, combo, permiso, crearFormulario, recargar)
    End Sub

    Private Sub InicializarGridDetalle()
        ' With automatic columns off, only the five columns below appear, each bound by
        ' DataPropertyName to a column of the table from ObtenerDetalleCheckin; any other columns
        ' in that table are not shown.
        gridDetalle.AutoGenerateColumns = False
        gridDetalle.Columns.Clear()
        gridDetalle.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "id", .DataPropertyName = "id", .Visible = False})
        gridDetalle.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "concepto", .DataPropertyName = "concepto", .HeaderText = "Punto de revision", .Width = 320, .ReadOnly = True})

        Dim colResultado As New DataGridViewComboBoxColumn With {.Name = "resultado", .DataPropertyName = "resultado", .HeaderText = "Resultado", .Width = 120}
        ' The empty first item lets a point stay without a result; GuardarCapturasClick skips such
        ' rows.
        colResultado.Items.AddRange(New Object() {"", "BIEN", "MAL", "NA"})
        gridDetalle.Columns.Add(colResultado)

        gridDetalle.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "observaciones", .DataPropertyName = "observaciones", .HeaderText = "Observaciones", .Width = 380})
        ' Point name and status are read-only on the column itself, so they stay locked even when
        ' the whole grid is made editable for an open check-in.
        gridDetalle.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "estatus", .DataPropertyName = "estatus", .HeaderText = "Estatus", .Width = 100, .ReadOnly = True})
    End Sub

    Private Sub CargarVehiculos()
        CargarCombo(cboVehiculo,
            Function()
                ' Catalog rows are copied into a two-column id/descripcion table, the shape
                ' CargarCombo binds to.
                Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("log_vehiculos", True)
                Dim tabla As New DataTable
                tabla.Columns.Add("id", GetType(Integer))
                tabla.Columns.Add("descripcion", GetType(String))
                For Each fila As DataRow In catalogo.Rows
                    ' A vehicle with a null numero_economico is shown as its plate followed by " -
                    ' ".
                    Dim numeroEconomico = If(IsDBNull(fila("numero_economico")), "", fila("numero_economico").ToString())
                    tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("placa").ToString() & " - " & numeroEconomico)
                Next
                Return tabla
            End Function)
    End Sub

    Private Sub CargarChoferes()
        CargarCombo(cboChofer,
            Function()
                Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("log_choferes", True)
                Dim tabla As New DataTable
                tabla.Columns.Add("id", GetType(Integer))
                tabla.Columns.Add("descripcion", GetType(String))
                For Each fila As DataRow In catalogo.Rows
                    tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
                Next
                Return tabla
            End Function)
    End Sub

    ''' <summary>
    ''' Reloads a combo while keeping its choice: the selected id is remembered, the new table bound
    ''' and the id set again. SelectedValue is a DataRowView when a source is bound before
    ''' ValueMember is set, so that case counts as no selection.
    ''' </summary>
    Private Sub CargarCombo(cbo As ComboBox, obtenerTabla As Func(Of DataTable))
        Dim valorSeleccionado = If(cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView, Nothing, cbo.SelectedValue)

        cbo.DataSource = obtenerTabla()
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"

        If valorSeleccionado IsNot Nothing Then cbo.SelectedValue = valorSeleccionado
    End Sub

    Private Sub IniciarCheckinClick(sender As Object, e As EventArgs)
        ' Same check as in CargarCombo: a value that is not an id means nothing usable is
        ' selected.
        If cboVehiculo.SelectedValue Is Nothing OrElse TypeOf cboVehiculo.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona un vehiculo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If cboChofer.SelectedValue Is Nothing OrElse TypeOf cboChofer.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona un chofer.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim kilometraje As Decimal
        ' The mileage must parse as a decimal in the current culture and be above zero, so "0",
        ' "-5" or an empty box are rejected before any call.
        If Not Decimal.TryParse(txtKilometraje.Text, kilometraje) OrElse kilometraje <= 0 Then
            MessageBox.Show("Captura el kilometraje actual.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Try
            ' The check-in is created for the session's main branch and current user; the returned
            ' id is used to reselect it once the list is rebuilt.
            Dim checkinId = ClienteApi.IniciarCheckin(CInt(cboVehiculo.SelectedValue),
                                                      CInt(cboChofer.SelectedValue),
                                                      Sesion.SucursalPrincipalID,
                                                      kilometraje,
                                                      "",
                                                      Sesion.UsuarioActualID)
            Buscar()
            SeleccionarCheckin(checkinId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Buscar()
        ' Lists check-ins from one month before today through today, with Nothing as the first
        ' argument, so older check-ins drop off the grid.
        Dim tabla = ClienteApi.ObtenerCheckins(Nothing, Date.Today.AddMonths(-1), Date.Today)

        gridCheckins.DataSource = tabla
        ' Columns are generated from the returned table; id stays bound but hidden because
        ' SeleccionarCheckin and the handlers read it, and ConfigurarColumna skips any column the
        ' table lacks.
        If gridCheckins.Columns.Contains("id") Then gridCheckins.Columns("id").Visible = False
        ConfigurarColumna(gridCheckins, "fecha_inicio", "Fecha", 130)
        ConfigurarColumna(gridCheckins, "placa", "Placa", 90)
        ConfigurarColumna(gridCheckins, "chofer", "Chofer", 160)
        ConfigurarColumna(gridCheckins, "kilometraje", "Kilometraje", 100)
        ConfigurarColumna(gridCheckins, "estatus", "Estatus", 90)
        ConfigurarColumna(gridCheckins, "puntos", "Puntos", 70)
        ConfigurarColumna(gridCheckins, "puntos_mal", "Con falla", 80)

        ' Whatever selection handling ran during rebinding, the detail ends empty and both buttons
        ' disabled; callers wanting a check-in shown again must call SeleccionarCheckin
        ' afterwards.
        gridDetalle.DataSource = Nothing
        btnGuardarCapturas.Enabled = False
        btnCerrarCheckin.Enabled = False
    End Sub

    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Finds the row whose hidden id matches and makes it current, so CheckinSeleccionado loads its
    ''' points; if no row matches, for example a check-in outside the month window, nothing is
    ''' selected and the detail stays empty.
    ''' </summary>
    Private Sub SeleccionarCheckin(checkinId As Integer)
        For Each fila As DataGridViewRow In gridCheckins.Rows
            If Convert.ToInt32(fila.Cells("id").Value) = checkinId Then
                fila.Selected = True
                gridCheckins.CurrentCell = fila.Cells(0)
                Exit Sub
            End If
        Next
    End Sub

    Private Sub CheckinSeleccionado(sender As Object, e As EventArgs)
        If gridCheckins.CurrentRow Is Nothing OrElse gridCheckins.CurrentRow.IsNewRow Then
            gridDetalle.DataSource = Nothing
            btnGuardarCapturas.Enabled = False
            btnCerrarCheckin.Enabled = False
            Exit Sub
        End If

        Dim checkinId = Convert.ToInt32(gridCheckins.CurrentRow.Cells("id").Value)
        gridDetalle.DataSource = ClienteApi.ObtenerDetalleCheckin(checkinId)

        ' Only the exact text ABIERTO counts as open; a null status yields Nothing, which does not
        ' equal it, so such a check-in opens read-only.
        Dim abierto = gridCheckins.CurrentRow.Cells("estatus").Value?.ToString() = "ABIERTO"
        btnGuardarCapturas.Enabled = abierto
        btnCerrarCheckin.Enabled = abierto
        gridDetalle.ReadOnly = Not abierto
    End Sub

    Private Sub GuardarCapturasClick(sender As Object, e As EventArgs)
        If gridCheckins.CurrentRow Is Nothing Then Exit Sub
        ' EndEdit commits the cell still being edited, so a result picked but not yet left reaches
        ' the bound table before it is read.
        gridDetalle.EndEdit()

        Dim tabla = TryCast(gridDetalle.DataSource, DataTable)
        If tabla Is Nothing Then Exit Sub

        Try
            ' Each point with a result is sent in its own call; blank rows are skipped, so setting
            ' a result back to empty sends nothing. If a call fails midway, points already sent
            ' stay saved, the error is shown and the grid is not refreshed.
            For Each fila As DataRow In tabla.Rows
                Dim resultado = If(IsDBNull(fila("resultado")), "", fila("resultado").ToString())
                If String.IsNullOrWhiteSpace(resultado) Then Continue For
                Dim observaciones = If(IsDBNull(fila("observaciones")), "", fila("observaciones").ToString())
                ClienteApi.CapturarPuntoCheckin(Convert.ToInt32(fila("id")), resultado, observaciones, Sesion.UsuarioActualID)
            Next
            MessageBox.Show("Capturas guardadas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            ' The id is read before Buscar because rebinding replaces the rows and CurrentRow.
            Dim checkinId = Convert.ToInt32(gridCheckins.CurrentRow.Cells("id").Value)
            Buscar()
            SeleccionarCheckin(checkinId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CerrarCheckinClick(sender As Object, e As EventArgs)
        If gridCheckins.CurrentRow Is Nothing Then Exit Sub
        If MessageBox.Show("¿Cerrar este check-in? Los puntos sin capturar quedaran anulados.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Try
            ClienteApi.CerrarCheckin(Convert.ToInt32(gridCheckins.CurrentRow.Cells("id").Value), Sesion.UsuarioActualID)
            MessageBox.Show("Check-in cerrado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' No check-in is reselected here, so the detail stays empty until the user picks a
            ' row.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class

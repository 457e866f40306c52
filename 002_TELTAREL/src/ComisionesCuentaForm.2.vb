''' <summary>
''' Comisiones del banco que cobra una cuenta liquidadora, por tipo de tarjeta.
''' Las filas marcadas con "no" en Capturada se ven con la tasa de la casa y al
''' guardarse quedan como propias de la cuenta; las transferencias no aparecen.
''' Sin permiso para editar comisiones la ventana queda en solo lectura.
''' </summary>
Public Class ComisionesCuentaForm
    Inherits Form

    Private ReadOnly repositorioId As Integer
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblAyuda As New Label()
    Private ReadOnly puedeEditar As Boolean

    Public Sub New(repositorioId As Integer, nombreCuenta As String)
        Me.repositorioId = repositorioId

        ' Any exception while checking the permission leaves the window read-only instead of
        ' stopping it from opening. puedeEditar is fixed from here on and decides the title
        ' suffix, the help text, whether the Save button exists and grid.ReadOnly.
        Try
            puedeEditar = ClienteApi.PuedeEditarComisionesTerminal()
        Catch
            puedeEditar = False
        End Try

        Text = "Comisiones - " & nombreCuenta & If(puedeEditar, "", "   (solo lectura)")
        Width = 860
        Height = 480
        MinimumSize = New Size(760, 420)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        ' Cargar must run after Construir because it binds the grid that Construir placed. It has
        ' no Try, so a failure loading the commissions propagates out of the constructor.
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        lblAyuda.SetBounds(20, 15, 800, 58)
        lblAyuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAyuda.Text =
            "Lo que cobra el banco de esta cuenta por cada tipo de tarjeta. Es la tasa que se descuenta " &
            "cuando una caja deposita aqui, sin capturar nada mas en la caja. Las transferencias no " &
            "aparecen: no generan comision. Los renglones marcados con 'no' en Capturada todavia usan " &
            "la tasa de la casa (" & New Decimal(299, 0, 0, False, 2).ToString("N2") & "%): al guardarlos " &
            "quedan como propios de esta cuenta." &
            If(puedeEditar, "", " SOLO LECTURA: la comision la determina el banco y solo el encargado del " &
            "sistema la modifica.")
        Controls.Add(lblAyuda)

        grid.SetBounds(20, 82, 800, 300)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Width = 120, .Height = 28}
        btnCerrar.Location = New Point(710, 398)
        btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(btnCerrar)
        AddHandler btnCerrar.Click, Sub() Close()
        ' CancelButton lets Esc close the window the same way as the Close button.
        CancelButton = btnCerrar

        ' Read-only users never get a Save button, so Guardar cannot be reached without
        ' permission.
        If puedeEditar Then
            Dim btnGuardar As New Button() With {.Text = "Guardar", .Width = 120, .Height = 28}
            btnGuardar.Location = New Point(580, 398)
            btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            Controls.Add(btnGuardar)
            AddHandler btnGuardar.Click, AddressOf Guardar
            AcceptButton = btnGuardar
        End If
    End Sub

    Private Sub Cargar()
        grid.DataSource = ClienteApi.ObtenerComisionesDeCuenta(repositorioId)
        ' The whole grid is locked or unlocked first. The descriptive columns are then locked one
        ' by one, so an editor can change only the remaining numeric values.
        grid.ReadOnly = Not puedeEditar

        ' Each Contains check lets a result set that lacks a column still load. forma_pago_id is
        ' hidden but stays in the DataTable because Guardar reads it.
        If grid.Columns.Contains("forma_pago_id") Then grid.Columns("forma_pago_id").Visible = False
        If grid.Columns.Contains("forma_pago") Then
            grid.Columns("forma_pago").HeaderText = "Tipo de tarjeta"
            grid.Columns("forma_pago").ReadOnly = True
        End If
        If grid.Columns.Contains("capturada") Then
            grid.Columns("capturada").HeaderText = "Capturada"
            grid.Columns("capturada").ReadOnly = True
        End If

        ' Each tuple pairs a column name with its header. All three numeric columns get right
        ' alignment and the shared grid number format.
        Dim columnas = {
            ("comision_porcentaje", "Comision %"),
            ("comision_fija", "Cuota fija"),
            ("comision_iva_tasa", "IVA de la comision %")
        }
        For Each col In columnas
            If grid.Columns.Contains(col.Item1) Then
                grid.Columns(col.Item1).HeaderText = col.Item2
                grid.Columns(col.Item1).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                grid.Columns(col.Item1).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            End If
        Next
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' EndEdit commits the cell still being edited, so its value is in the DataTable before the
        ' rows are read.
        grid.EndEdit()
        Dim dt = TryCast(grid.DataSource, DataTable)
        ' Only a DataTable source can be saved. Any other source makes the click do nothing.
        If dt Is Nothing Then Exit Sub

        Try
            ' Every row is sent, edited or not, with one call per row. Saving is therefore what
            ' turns rows still on the house rate into rates owned by the account. An empty cell
            ' gives DBNull, which Convert.ToDecimal rejects with an exception.
            For Each row As DataRow In dt.Rows
                ClienteApi.GuardarComisionDeCuenta(
                    repositorioId,
                    Convert.ToInt32(row("forma_pago_id")),
                    Convert.ToDecimal(row("comision_porcentaje")),
                    Convert.ToDecimal(row("comision_fija")),
                    Convert.ToDecimal(row("comision_iva_tasa")))
            Next
            ' Reloading shows the Capturada state as it is after saving. The log entry is written
            ' only after every row saved.
            Cargar()
            ClienteApi.RegistrarBitacora("GUARDAR", "tes_repositorio_comisiones", repositorioId.ToString(),
                "Comisiones de la cuenta")
            MessageBox.Show("Comisiones guardadas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ' A failure partway through the loop lands here. Rows sent before it stay saved, and
            ' the log entry is skipped.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class

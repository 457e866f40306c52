''' <summary>
''' Comisiones bancarias de UNA cuenta, por tipo de tarjeta. Todos pueden consultarlas; solo
''' quien tiene permiso puede guardarlas.
''' </summary>
Public Class ComisionesCuentaForm
    Inherits Form

    ''' <summary>
    ''' Account id handed to the load query, to each per-row save call and to the log entry, so
    ''' every read and write in this window refers to the same account.
    ''' </summary>
    Private ReadOnly repositorioId As Integer
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblAyuda As New Label
#Disable Warning IDE0052
    ''' <summary>
    ''' Set once in the constructor and read everywhere else: it picks the title suffix, the extra
    ''' help sentence, whether a save button exists at all, and the grid-wide read-only flag.
    ''' </summary>
    Private ReadOnly puedeEditar As Boolean
#Enable Warning IDE0052

    Sub New(repositorioId As Integer, nombreCuenta As String)

        Me.repositorioId = repositorioId
        ' Guardar requiere permiso; el resto puede entrar a consultar.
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

        ' Construir reads puedeEditar to decide whether to add the save button, so the permission
        ' must already be known at this point.
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)

    End Sub

    Private Sub Construir()

        lblAyuda.SetBounds(20, 15, 800, 58)
        lblAyuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAyuda.Text =
            "Lo que cobra el banco de esta cuenta por cada tipo de tarjeta. Es la tasa que " &
            "se descuenta cuando una caja deposita aqui, sin capturar nada mas en la caja. " &
            "Las transferencias no aparecen: no generan comision. Los renglones marcados con " &
            "'no' en Capturada todavia usan la tasa de la casa (" &
            BancosTerminalesPos.ComisionPorcentajeDefault.ToString("N2") &
            "%): al guardarlos quedan como propios de esta cuenta." &
            If(puedeEditar, "", " SOLO LECTURA: la comision la determina el banco y solo el " &
            "encargado del sistema la modifica.")
        Controls.Add(lblAyuda)

        grid.SetBounds(20, 82, 800, 300)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        Dim btnCerrar As New Button With {.Text = "Cerrar", .Width = 120, .Height = 28}
        btnCerrar.Location = New Point(710, 398)
        btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(btnCerrar)
        AddHandler btnCerrar.Click, Sub() Close()
        CancelButton = btnCerrar

        ' Without permission the save button is never created, so Guardar cannot be reached and
        ' Enter has no accept button.
        If puedeEditar Then
            Dim btnGuardar As New Button With {.Text = "Guardar", .Width = 120, .Height = 28}
            btnGuardar.Location = New Point(580, 398)
            btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            Controls.Add(btnGuardar)
            AddHandler btnGuardar.Click, AddressOf Guardar
            AcceptButton = btnGuardar
        End If

    End Sub

    Private Sub Cargar()
        ' Rebinds the grid to a fresh table from the server, which also discards any edits not yet
        ' saved; Guardar relies on this to show what was stored.
        grid.DataSource = ClienteApi.ObtenerComisionesDeCuenta(repositorioId)
        grid.ReadOnly = Not puedeEditar
        ' Each column is adjusted only if the query returned it, so a missing column is skipped
        ' rather than raising an error.
        If grid.Columns.Contains("forma_pago_id") Then grid.Columns("forma_pago_id").Visible = False
        If grid.Columns.Contains("forma_pago") Then
            grid.Columns("forma_pago").HeaderText = "Tipo de tarjeta"
            ' Tipo de tarjeta and Capturada stay locked even for editors, which leaves the three
            ' rate columns below as the only editable ones.
            grid.Columns("forma_pago").ReadOnly = True
        End If
        If grid.Columns.Contains("capturada") Then
            grid.Columns("capturada").HeaderText = "Capturada"
            grid.Columns("capturada").ReadOnly = True
        End If
        For Each columna As (nombre As String, encabezado As String) In
            {("comision_porcentaje", "Comision %"), ("comision_fija", "Cuota fija"),
             ("comision_iva_tasa", "IVA de la comision %")}
            If grid.Columns.Contains(columna.nombre) Then
                grid.Columns(columna.nombre).HeaderText = columna.encabezado
                grid.Columns(columna.nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                grid.Columns(columna.nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            End If
        Next
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Commits the cell still being edited so its value is in the DataTable before the rows are
        ' read.
        grid.EndEdit()
        Dim tabla = TryCast(grid.DataSource, DataTable)
        If tabla Is Nothing Then Exit Sub
        Try
            ' Every row is sent, edited or not, one call per row; if a call or an empty cell's
            ' conversion throws, the loop stops there, earlier rows stay saved, and the catch
            ' shows the message.
            For Each fila As DataRow In tabla.Rows
                ClienteApi.GuardarComisionDeCuenta(repositorioId,
                    Convert.ToInt32(fila("forma_pago_id")),
                    Convert.ToDecimal(fila("comision_porcentaje")),
                    Convert.ToDecimal(fila("comision_fija")),
                    Convert.ToDecimal(fila("comision_iva_tasa")))
            Next
            ' The reload after saving shows the stored values, including Capturada, which the help
            ' text says changes once a row is saved.
            Cargar()
            ' A single log entry per save, keyed by the account id rather than by row.
            ClienteApi.RegistrarBitacora("GUARDAR", "tes_repositorio_comisiones", repositorioId.ToString,
                "Comisiones de la cuenta")
            MessageBox.Show("Comisiones guardadas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class

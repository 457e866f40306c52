' ============================================================================
' Turnos de caja abiertos: supervision.
'
' Un turno abierto, por definicion, tiene el dinero en la gaveta y al cajero
' tras el. Se abren en cualquier PC (sobre todo en las de caja) y puede que
' nunca se cierren. El supervisor quiere verlos todos juntos para meter mano
' cuando toca: alguien que se olvido, una caja parada, o un incidente en el
' que AHORA hay un turno y antes no.
' ============================================================================
Public Class TurnosAbiertosForm

    ''' <summary>
    ''' Open shifts from the most recent successful load. Seleccionado maps the grid's hidden id
    ''' back to an entry here, so the grid and this list must come from the same load.
    ''' </summary>
    Private turnos As New List(Of TurnoAbiertoDTO)()

    Public Sub New()
        Text = "Turnos de caja abiertos"
        Width = 1500
        Height = 700
        MinimumSize = New Size(1100, 520)
        StartPosition = FormStartPosition.CenterScreen

        'El selector de columnas del propio grid. Los campos tecnicos van como
        'opcionales: no estorban, pero estan a un clic.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 160),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 140),
            SelectorColumnasGrid.ColumnaVisible("cajero", "Cajero", 170),
            SelectorColumnasGrid.ColumnaVisible("desde", "Abierto desde", 130),
            SelectorColumnasGrid.ColumnaVisible("horas", "Horas", 70),
            SelectorColumnasGrid.ColumnaVisible("equipo", "Equipo donde se abrio", 180),
            SelectorColumnasGrid.ColumnaVisible("candado", "Candado", 120),
            SelectorColumnasGrid.ColumnaVisible("movimientos", "Movs.", 70),
            SelectorColumnasGrid.ColumnaVisible("fondo", "Fondo", 110),
            SelectorColumnasGrid.ColumnaVisible("efectivo_esperado", "Efectivo esperado", 140),
            SelectorColumnasGrid.ColumnaOpcional("terminal", "Identificador de terminal", 220))

        ' Order matters: Construir adds the grid and buttons before the summary is attached, and
        ' Cargar fills the grid before the theme is applied. Cargar is also handed to
        ' CambiosEnVivo, so the same reload runs on live changes as well as on the refresh button.
        Construir()
        PanelModulo.MostrarResumen(grid, "candado", "efectivo_esperado")
        Cargar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub Construir()
        PanelModulo.AgregarBusqueda(Me, 20, 20, grid, AddressOf Filtrar, 320, "Buscar")

        ' Anchored to the right and top, so the group box stays in the top-right corner as the
        ' form is resized.
        Dim grupo As New GroupBox With {.Text = "Sobre el turno seleccionado", .Left = 1080, .Top = 8, .Width = 380, .Height = 58, .Anchor = AnchorStyles.Right Or AnchorStyles.Top}
        btnCerrar.Location = New Point(14, 18)
        btnRefrescar.Location = New Point(196, 18)
        grupo.Controls.AddRange(New Control() {btnCerrar, btnRefrescar})
        Controls.Add(grupo)

        AddHandler btnCerrar.Click, AddressOf CerrarSeleccionado
        AddHandler btnRefrescar.Click, Sub(s, e) Cargar()
        ' Without the permission, the close button is hidden. Its Click handler is still attached.
        btnCerrar.Visible = Sesion.TienePermiso("posCerrarTurnoSupervision")

        grid.SetBounds(20, 96, 1440, 500)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        Controls.Add(grid)

        lblNadie.Location = New Point(24, 64)
        lblNadie.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(lblNadie)
    End Sub

    Private Sub Cargar()
        Try
            ' If the request fails, the method returns early. The grid, the list and the
            ' empty-state label keep their previous contents.
            turnos = ClienteApi.ObtenerTurnosAbiertos()
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los turnos abiertos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("sucursal", GetType(String))
        tabla.Columns.Add("caja", GetType(String))
        tabla.Columns.Add("cajero", GetType(String))
        tabla.Columns.Add("desde", GetType(Date))
        tabla.Columns.Add("horas", GetType(Decimal))
        tabla.Columns.Add("equipo", GetType(String))
        tabla.Columns.Add("candado", GetType(String))
        tabla.Columns.Add("movimientos", GetType(Integer))
        tabla.Columns.Add("fondo", GetType(Decimal))
        tabla.Columns.Add("efectivo_esperado", GetType(Decimal))
        tabla.Columns.Add("terminal", GetType(String))

        ' In VB, comparing with "" is also true for Nothing, so a blank or missing till or machine
        ' shows as a placeholder.
        For Each t In turnos
            tabla.Rows.Add(t.Id, t.SucursalNombre,
                           If(t.CajaDescripcion = "", "(sin caja)", t.CajaDescripcion),
                           t.CajeroNombre, t.FechaApertura, t.Horas,
                           If(t.Maquina = "", "(sin equipo)", t.Maquina),
                           EtiquetaCandado(t), t.Movimientos, t.FondoInicial,
                           t.EfectivoEsperado, t.TerminalId)
        Next

        ' A new DataTable replaces the grid's source on every load. The id column stays in the
        ' table but is hidden, because Seleccionado reads it to find the selected shift.
        grid.DataSource = tabla
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        PanelModulo.RefrescarResumen(grid)

        ' When shifts are listed, the label is blanked, so the message only shows on an empty
        ' result.
        lblNadie.Text = If(turnos.Count = 0, "No hay ningun turno de caja abierto.", "")
    End Sub

    ''' <summary>
    ''' Checks run in priority order. A remote site wins over everything else, then this machine,
    ''' then the lock mode. For example, an empty SitioRemoto, EsEsteEquipo False and ModoEquipo
    ''' "AUTORIZACION" give "Con autorizacion". Any other mode, including none, gives "Libre".
    ''' </summary>
    Private Shared Function EtiquetaCandado(x As TurnoAbiertoDTO) As String
        'El supervisor aqui ve el candado sin ponerse la pulsera: si es de otro
        'sitio, se lo dice; si no, le explica a que modo esta sujeto.
        If Not String.IsNullOrEmpty(x.SitioRemoto) Then Return "Se cierra en " & x.SitioRemoto
        If x.EsEsteEquipo Then Return "Este equipo"
        Select Case x.ModoEquipo
            Case "SOLO_EQUIPO" : Return "Solo su equipo"
            Case "AUTORIZACION" : Return "Con autorizacion"
            Case Else : Return "Libre"
        End Select
    End Function

    ''' <summary>
    ''' Callback given to the search box in Construir. It only recomputes the summary over the grid.
    ''' </summary>
    Private Sub Filtrar()
        PanelModulo.RefrescarResumen(grid)
    End Sub

    Private Function Seleccionado() As TurnoAbiertoDTO
        ' Returns Nothing when there is no current row, the id column is missing, the id cell is
        ' empty, or the id is not in the list.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 Then Return Nothing
        If Not grid.Columns.Contains("id") Then Return Nothing
        Dim v = grid.CurrentRow.Cells("id").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Dim id = Convert.ToInt64(v)
        Return turnos.FirstOrDefault(Function(x) x.Id = id)
    End Function

    Private Sub CerrarSeleccionado(sender As Object, e As EventArgs)
        Dim t = Seleccionado()
        If t Is Nothing Then
            MessageBox.Show("Elige el turno que quieres cerrar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Shifts from another site are refused before any confirmation, so CajaCierreForm is never
        ' opened for them.
        If Not String.IsNullOrEmpty(t.SitioRemoto) Then
            MessageBox.Show("Este turno es de " & t.SitioRemoto & ": se abrio en su servidor y solo ahi se cierra. " &
                            "Aqui se ve la copia que sube de " & t.SitioRemoto & ". Cierralo desde la caja de " &
                            t.SitioRemoto & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Decides which warning is shown. Its negation is passed to CajaCierreForm as the second
        ' argument.
        Dim eEquipo = t.EsEsteEquipo
        Dim res = MessageBox.Show(
            "Vas a cerrar el turno de:" & vbCrLf & vbCrLf &
            "    Caja:     " & If(t.CajaDescripcion = "", "(sin caja)", t.CajaDescripcion) & vbCrLf &
            "    Cajero:   " & t.CajeroNombre & vbCrLf &
            "    Abierto:  " & t.FechaApertura.ToString(FormatoPos.FormatoFechaHora) & "  (" & CStr(t.Horas) & " h)" & vbCrLf &
            "    Esperado: " & FormatoPos.Moneda(t.EfectivoEsperado) & vbCrLf & vbCrLf &
            If(eEquipo,
               "Es un turno de este equipo: se cierra normal.",
               "Se abrio en " & If(t.Maquina = "", "(sin equipo)", t.Maquina) & " y lo vas a cerrar DESDE AQUI." & vbCrLf &
               "Asegurate de tener el efectivo contado enfrente: el corte queda a tu nombre" & vbCrLf &
               "y se anota que se cerro desde este equipo.") & vbCrLf & vbCrLf &
            "Continuar?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If res <> DialogResult.Yes Then Return

        ' The close form takes a CajaSesionDTO, so the shift's identifying and opening fields are
        ' copied over from the listed shift.
        Dim sesionCaja As New CajaSesionDTO With {
            .Id = t.Id, .SucursalId = t.SucursalId, .CajaId = t.CajaId,
            .UsuarioAperturaId = t.UsuarioAperturaId, .FechaApertura = t.FechaApertura,
            .FondoInicial = t.FondoInicial, .SucursalNombre = t.SucursalNombre,
            .CajaDescripcion = t.CajaDescripcion, .Maquina = t.Maquina}

        ' Modal over this form. Using disposes the close form once it is dismissed.
        Using frm As New CajaCierreForm(sesionCaja, Not eEquipo)
            frm.ShowDialog(Me)
        End Using
        ' Reloads whether or not the close went through, so a closed shift drops off the list and
        ' the summary is recomputed.
        Cargar()
    End Sub
End Class

' Lists the cash-register shifts the API reports as open right now and lets a user with the
' required permission close the selected one from this station. The constructor declares the grid
' columns, lays out the controls and loads the data. Cargar rebuilds a DataTable from the turnos
' list on every load and keeps a hidden id column. Seleccionado uses that id to find the current
' row's DTO in turnos. CerrarSeleccionado copies that DTO into a session object, opens the closing
' dialog and then reloads. The list and the grid must come from the same load for that lookup to
' match.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Turnos de caja que estan abiertos ahora mismo, de todas las sucursales, y un boton
''' para cerrar cualquiera desde esta estacion.
''' </summary>
Public Class TurnosAbiertosForm

    ''' <summary>
    ''' Holds the last list loaded from the API. Seleccionado searches it by id, so it must stay in
    ''' step with the rows the grid shows.
    ''' </summary>
    Private turnos As New List(Of TurnoAbiertoDTO)()

    Public Sub New()
        Text = "Turnos de caja abiertos"
        Width = 1500
        Height = 700
        MinimumSize = New Size(1100, 520)
        StartPosition = FormStartPosition.CenterScreen

        ' These column keys match the DataTable column names built in Cargar. The id column is not
        ' declared here and is hidden after binding.
        SelectorColumnasGrid.Declarar(grid, {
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
            SelectorColumnasGrid.ColumnaOpcional("terminal", "Identificador de terminal", 220)
        })

        Construir()
        PanelModulo.MostrarResumen(grid, "candado", "efectivo_esperado")
        Cargar()
        TemaVisual.AplicarTema(Me)
        ' Cargar is also passed as the reload callback, so later refreshes go through the same
        ' rebuild as the first load.
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub Construir()
        PanelModulo.AgregarBusqueda(Me, 20, 20, grid, AddressOf Filtrar, 320, "Buscar")

        Dim accion As New GroupBox() With {
            .Text = "Sobre el turno seleccionado",
            .Left = 1080,
            .Top = 8,
            .Width = 380,
            .Height = 58,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
        btnCerrar.Location = New Point(14, 18)
        btnRefrescar.Location = New Point(196, 18)
        accion.Controls.AddRange(New Control() {btnCerrar, btnRefrescar})
        Controls.Add(accion)

        AddHandler btnCerrar.Click, AddressOf CerrarSeleccionado
        AddHandler btnRefrescar.Click, Sub() Cargar()
        ' Only the close button depends on the permission. Refresh stays available to anyone who
        ' can open the form.
        btnCerrar.Visible = Sesion.TienePermiso("posCerrarTurnoSupervision")

        grid.SetBounds(20, 96, 1440, 500)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        Controls.Add(grid)

        lblNadie.Location = New Point(24, 64)
        lblNadie.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(lblNadie)
    End Sub

#Region "Datos"

    Private Sub Cargar()
        Try
            ' If this call throws, the assignment never happens and the method returns before
            ' touching the grid, so turnos and the displayed rows both keep the previous load.
            turnos = ClienteApi.ObtenerTurnosAbiertos()
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los turnos abiertos: " & ex.Message,
                Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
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

        ' Values are passed by position and must stay in the same order as the Columns.Add calls
        ' above. Empty caja or machine text becomes a placeholder: a shift with CajaDescripcion ""
        ' shows "(sin caja)".
        For Each x In turnos
            tabla.Rows.Add(
                x.Id,
                x.SucursalNombre,
                If(x.CajaDescripcion = String.Empty, "(sin caja)", x.CajaDescripcion),
                x.CajeroNombre,
                x.FechaApertura,
                x.Horas,
                If(x.Maquina = String.Empty, "(sin equipo)", x.Maquina),
                EtiquetaCandado(x),
                x.Movimientos,
                x.FondoInicial,
                x.EfectivoEsperado,
                x.TerminalId)
        Next

        grid.DataSource = tabla
        ' The id stays in the bound table so Seleccionado can read it from the current row, but
        ' the user never sees it.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        PanelModulo.RefrescarResumen(grid)
        ' When at least one shift is open, the empty text hides the message.
        lblNadie.Text = If(turnos.Count = 0, "No hay ningun turno de caja abierto.", "")
    End Sub

    ''' <summary>
    ''' The current-machine check wins over the mode, so a shift opened here with ModoEquipo
    ''' "SOLO_EQUIPO" shows "Este equipo". Any mode other than the two known strings, including an
    ''' empty one, shows "Libre".
    ''' </summary>
    Private Shared Function EtiquetaCandado(x As TurnoAbiertoDTO) As String
        If x.EsEsteEquipo Then Return "Este equipo"
        Select Case x.ModoEquipo
            Case "SOLO_EQUIPO" : Return "Solo su equipo"
            Case "AUTORIZACION" : Return "Con autorizacion"
            Case Else : Return "Libre"
        End Select
    End Function

    Private Sub Filtrar()
        PanelModulo.RefrescarResumen(grid)
    End Sub

    Private Function Seleccionado() As TurnoAbiertoDTO
        ' Returns Nothing when no row is current, the id column is missing or its cell is empty,
        ' so callers need only one Nothing check.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index < 0 Then Return Nothing
        If Not grid.Columns.Contains("id") Then Return Nothing
        Dim valor = grid.CurrentRow.Cells("id").Value
        If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
        Dim id As Long = Convert.ToInt64(valor)
        ' Looking up the DTO instead of reading cells gives access to fields the grid never shows,
        ' such as SucursalId, CajaId and UsuarioAperturaId.
        Return turnos.FirstOrDefault(Function(x) x.Id = id)
    End Function

#End Region

    ''' <summary>
    ''' Cierra el turno seleccionado desde esta estacion, con el dialogo de cierre de caja.
    ''' Si el turno no se abrio en este equipo, el cierre va marcado como remoto.
    ''' </summary>
    Private Sub CerrarSeleccionado(sender As Object, e As EventArgs)
        Dim x = Seleccionado()
        If x Is Nothing Then
            MessageBox.Show("Elige el turno que quieres cerrar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' propio drives both the wording of the confirmation and the remote flag passed to the
        ' closing dialog.
        Dim propio As Boolean = x.EsEsteEquipo
        ' Button2 (No) is the default, so pressing Enter cancels. Any answer other than Yes
        ' returns without closing.
        If MessageBox.Show(
            "Vas a cerrar el turno de:" & ControlChars.NewLine & ControlChars.NewLine &
            "    Caja:     " & If(x.CajaDescripcion = String.Empty, "(sin caja)", x.CajaDescripcion) & ControlChars.NewLine &
            "    Cajero:   " & x.CajeroNombre & ControlChars.NewLine &
            "    Abierto:  " & x.FechaApertura.ToString(FormatoPos.FormatoFechaHora) & "  (" & x.Horas & " h)" & ControlChars.NewLine &
            "    Esperado: " & FormatoPos.Moneda(x.EfectivoEsperado) & ControlChars.NewLine &
            ControlChars.NewLine &
            If(propio,
                "Es un turno de este equipo: se cierra normal.",
                "Se abrio en " & If(x.Maquina = String.Empty, "(sin equipo)", x.Maquina) & " y lo vas a cerrar DESDE AQUI." & ControlChars.NewLine &
                "Asegurate de tener el efectivo contado enfrente: el corte queda a tu nombre" & ControlChars.NewLine & "y se anota que se cerro desde este equipo.") &
            ControlChars.NewLine & ControlChars.NewLine & "Continuar?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        ' Only the fields copied here reach the closing dialog. The DTO's hours, movement count
        ' and expected cash are not passed on.
        Dim sesion As New CajaSesionDTO() With {
            .Id = x.Id,
            .SucursalId = x.SucursalId,
            .CajaId = x.CajaId,
            .UsuarioAperturaId = x.UsuarioAperturaId,
            .FechaApertura = x.FechaApertura,
            .FondoInicial = x.FondoInicial,
            .SucursalNombre = x.SucursalNombre,
            .CajaDescripcion = x.CajaDescripcion,
            .Maquina = x.Maquina
        }
        ' Segundo argumento: el cierre es remoto (el turno no se abrio en este equipo).
        Using frm As New CajaCierreForm(sesion, Not propio)
            frm.ShowDialog(Me)
        End Using
        ' Reloads whatever the dialog's outcome, so a closed shift drops out of the list and a
        ' cancelled one stays.
        Cargar()
    End Sub
End Class

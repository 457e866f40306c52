''' <summary>
''' Adelantos de sueldo: el dinero sale al empleado antes de su nomina y queda
''' pendiente de descontarse en ella.
''' </summary>
Partial Public Class AdelantosEmpleadosForm
    Inherits Form

    ''' <summary>
    ''' Id of the employee picked for a new advance. A value of 0 means none is picked, and Otorgar
    ''' refuses to grant while it is 0 or less. SeleccionarEmpleado sets it, and sets it back to 0
    ''' when the lookup returns nothing.
    ''' </summary>
    Private empleadoSeleccionadoId As Integer = 0
    ''' <summary>
    ''' Branch sent as SucursalId when the advance is created. An employee with no branch gives 0
    ''' through GetValueOrDefault.
    ''' </summary>
    Private sucursalDelEmpleado As Integer = 0
    ''' <summary>
    ''' Discount capacity, and its origin below, are passed to
    ''' NominaCapacidadDescuentoPos.AvisoAdelanto in Otorgar to build the over-pay warning. Both are
    ''' cleared whenever the employee changes.
    ''' </summary>
    Private capacidadDelEmpleado As Decimal = 0
    Private capacidadOrigen As String = ""

    Public Sub New()
        Text = "Adelantos de sueldo"
        Width = 1460
        Height = 860
        MinimumSize = New Size(1200, 740)
        StartPosition = FormStartPosition.CenterScreen

        ' Controls must exist before the branch combo is filled and before Cargar reads the
        ' selected branch and binds the grid. The theme goes last so it reaches every control
        ' added by then.
        Construir()
        modNominaUi.PoblarComboSucursales(cboSucursal, True)
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        '-- Captura de un adelanto ---------------------------------------------
        Dim grupo As New GroupBox() With {
            .Text = "Nuevo adelanto",
            .Left = 15, .Top = 10, .Width = 1425, .Height = 105,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(grupo)

        ' The employee field hands the chosen id to SeleccionarEmpleado, which fills the name
        ' label and the capacity fields that Otorgar later uses.
        modNominaUi.AgregarCampoEmpleado(Me, grupo, "Empleado", 15, 30, txtEmpleado, lblEmpleado, AddressOf SeleccionarEmpleado, cboSucursal)
        UiHelpers.AgregarCampo(grupo, "Fecha", 530, 30, dtpFecha, 115, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(grupo, "Cantidad", 740, 30, txtCantidad, 110, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(grupo, "Observaciones", 15, 68, txtObservaciones, 600, 24, 100)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 1000, .Top = 28, .Width = 120}
        Dim btnGuardar As New Button() With {.Text = "Guardar adelanto", .Left = 1130, .Top = 28, .Width = 150}
        grupo.Controls.AddRange(New Control() {btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, AddressOf NuevoAdelanto
        AddHandler btnGuardar.Click, AddressOf Otorgar

        '-- Filtros y lista ---------------------------------------------------
        Me.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 15, .Top = 128, .Width = 60})
        cboSucursal.SetBounds(80, 125, 220, 24)
        Me.Controls.Add(cboSucursal)
        Dim btnAltaSucursales As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar sucursal nueva")
        btnAltaSucursales.Location = New Point(cboSucursal.Right + 4, cboSucursal.Top)
        btnAltaSucursales.Size = New Size(26, cboSucursal.Height)
        modAltaRapidaCombo.AgregarJuntoA(btnAltaSucursales, cboSucursal)
        ' The quick-add button opens a SucursalesForm, and RecargarSucursales is the callback that
        ' refills the branch combo afterwards.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaSucursales, cboSucursal, "crudSucursales", Function() New SucursalesForm(), AddressOf RecargarSucursales)
        ' Changing the branch, or the status filter below, reloads the whole list from the server
        ' at once.
        AddHandler cboSucursal.SelectedIndexChanged,
            Sub()
                Cargar()
            End Sub

        Me.Controls.Add(New Label() With {.Text = "Ver", .Left = 345, .Top = 128, .Width = 30})
        cboEstado.SetBounds(375, 125, 150, 24)
        cboEstado.Items.AddRange(New Object() {"PENDIENTES", "APLICADOS", "CANCELADOS", "TODOS"})
        cboEstado.SelectedIndex = 0
        Me.Controls.Add(cboEstado)
        AddHandler cboEstado.SelectedIndexChanged,
            Sub()
                Cargar()
            End Sub

        ' Adds date filters bound to the grid's "fecha" column, placed right after the status
        ' combo.
        FiltrosColumna.AgregarFechas(Me, grid, 545, 125, "fecha")

        Dim barra As New FlowLayoutPanel() With {
            .Left = 15, .Top = 154, .Width = 1425, .Height = 40,
            .WrapContents = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        ' The flow panel lays these buttons out left to right in this order. NuevoMando gives each
        ' one a 6-pixel right margin.
        Dim btnRefrescar As Button = NuevoMando("Refrescar", 90, Sub() Cargar())
        ' These four buttons are kept in fields because ActualizarMandos enables or disables them
        ' for the selected row. The refresh button needs no such handling.
        btnCancelar = NuevoMando("Cancelar adelanto", 140, AddressOf CancelarAdelanto)
        btnReabrir = NuevoMando("Reabrir", 90, AddressOf Reabrir)
        btnAnularDiferimiento = NuevoMando("Anular diferimiento", 145, AddressOf RevertirProrroga)
        btnEstadoCuenta = NuevoMando("Estado de cuenta", 125, AddressOf EstadoDeCuenta)
        barra.Controls.AddRange(New Control() {btnRefrescar, btnCancelar, btnReabrir, btnAnularDiferimiento, btnEstadoCuenta})
        Me.Controls.Add(barra)

        grid.SetBounds(15, 198, 1425, 362)
        modNominaUi.PrepararGrid(grid)
        Me.Controls.Add(grid)
        ConteoGrid.FijarSustantivo(grid, "adelantos")
        ' Two handlers run on each selection change: one reloads the movements of the selected
        ' advance, and the other refreshes which action buttons are enabled.
        AddHandler grid.SelectionChanged, AddressOf CargarMovimientos
        AddHandler grid.SelectionChanged,
            Sub()
                ActualizarMandos()
            End Sub

        ' Anchored to the bottom so the movements panel stays below the list when the window is
        ' resized.
        Dim grupoMov As New GroupBox() With {
            .Text = "Movimientos del adelanto",
            .Left = 15, .Top = 568, .Width = 1425, .Height = 230,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(grupoMov)
        gridMovimientos.SetBounds(15, 25, 1395, 190)
        modNominaUi.PrepararGrid(gridMovimientos)
        grupoMov.Controls.Add(gridMovimientos)
    End Sub

    Private Sub SeleccionarEmpleado(id As Integer)
        empleadoSeleccionadoId = id
        ' Capacity is reset before the lookup, so an empty lookup cannot leave the previous
        ' employee's figures behind.
        capacidadDelEmpleado = 0
        capacidadOrigen = ""
        Dim e = ClienteApi.NominaEmpleado(id)
        ' When no employee is found, the id returns to 0, so Otorgar asks for an employee instead
        ' of granting to a stale one.
        If e Is Nothing Then
            empleadoSeleccionadoId = 0
            sucursalDelEmpleado = 0
            lblEmpleado.Text = ""
            Exit Sub
        End If
        txtEmpleado.Text = e.NumeroEmpleado
        lblEmpleado.Text = (e.Nombre & " " & e.Apellido).Trim()
        sucursalDelEmpleado = e.SucursalId.GetValueOrDefault()
        capacidadDelEmpleado = e.CapacidadDescuento
        capacidadOrigen = e.CapacidadOrigen
    End Sub

    Private Function NuevoMando(texto As String, ancho As Integer, alClic As EventHandler) As Button
        ' The fixed 32-pixel height keeps buttons of different widths aligned in the flow panel.
        Dim b As New Button() With {.Text = texto, .Width = ancho, .Height = 32, .Margin = New Padding(0, 0, 6, 0)}
        AddHandler b.Click, alClic
        Return b
    End Function

    Private Sub RecargarSucursales()
        modNominaUi.PoblarComboSucursales(cboSucursal, True)
    End Sub

    Private Sub NuevoAdelanto(sender As Object, e As EventArgs)
        ' Clears the employee and capacity so the next grant must pick an employee again. The date
        ' goes back to today. Fields set by the next SeleccionarEmpleado call are refilled there.
        empleadoSeleccionadoId = 0
        capacidadDelEmpleado = 0
        capacidadOrigen = ""
        txtEmpleado.Clear()
        lblEmpleado.Text = ""
        txtCantidad.Clear()
        txtObservaciones.Clear()
        dtpFecha.Value = Date.Today
        txtEmpleado.Focus()
    End Sub

    Private Function EstadoElegido() As String
        Select Case cboEstado.Text
            Case "PENDIENTES" : Return "ACTIVO"
            Case "APLICADOS" : Return "APLICADO"
            Case "CANCELADOS" : Return "CANCELADO"
            Case Else : Return "TODOS"
        End Select
    End Function

    '-- Decisiones derivadas por fila -------------------------------------------

    Private Shared Function Marcado(valor As Object) As Boolean
        ' Reads a flag column tolerantly. DBNull or Nothing count as false, and anything else goes
        ' through Convert.ToBoolean, so 1 or True give true and 0 gives false.
        Return Not Convert.IsDBNull(valor) AndAlso valor IsNot Nothing AndAlso Convert.ToBoolean(valor)
    End Function

    Private Sub ActualizarMandos()
        Dim fila As DataRowView = FilaSeleccionada()
        Dim hay As Boolean = (fila IsNot Nothing)
        ' An advance already discounted in payroll counts as settled even while its status still
        ' reads ACTIVO.
        Dim liquidado As Boolean = hay AndAlso Marcado(fila("aplicado"))

        ' Cancelar y Reabrir son excluyentes segun el estado en curso de la fila.
        Dim cancelable As Boolean = hay AndAlso fila("estado").ToString() = "ACTIVO" AndAlso Not liquidado
        btnCancelar.Enabled = cancelable
        ' With a row selected, Reabrir is the exact complement of Cancelar. A CANCELADO row, an
        ' APLICADO row, or an ACTIVO row already discounted enables Reabrir and disables Cancelar.
        ' With no row, both are off.
        btnReabrir.Enabled = hay AndAlso Not cancelable

        ' Revertir la prorroga solo aplica a un adelanto activo y ya diferido.
        btnAnularDiferimiento.Enabled = cancelable AndAlso Marcado(fila("postergado"))

        ' The account statement only needs a selected row, whatever its status.
        btnEstadoCuenta.Enabled = hay
    End Sub

    Private Sub Cargar()
        Try
            Dim sucursalId As Integer = IdSeleccionado(cboSucursal)
            ' Las columnas llegan crudas; se agregan textos legibles de lo descontado,
            ' lo postergado y la nomina en que se desconto.
            Dim t = ClienteApi.NominaAdelantos(0, sucursalId, EstadoElegido())
            ' The text columns are added after the fetch and filled row by row. EstadoDeCuenta
            ' later reads them back from the selected row, so they must keep these names.
            t.Columns.Add("descontado_texto", GetType(String))
            t.Columns.Add("postergado_texto", GetType(String))
            t.Columns.Add("nomina", GetType(String))
            For Each r As DataRow In t.Rows
                Dim aplicado = Marcado(r("aplicado"))
                r("descontado_texto") = If(aplicado, "Si", "No")
                r("postergado_texto") = If(Marcado(r("postergado")), "Si", "No")
                ' A payroll range appears only on discounted rows that have both dates. Such a row
                ' shows "start - end" formatted with FormatoPos.FormatoFecha. Undiscounted rows,
                ' or rows missing either date, get an empty string.
                r("nomina") = If(aplicado AndAlso Not Convert.IsDBNull(r("fecha_nomina_inicio")) AndAlso Not Convert.IsDBNull(r("fecha_nomina_fin")),
                    Convert.ToDateTime(r("fecha_nomina_inicio")).ToString(FormatoPos.FormatoFecha) & " - " & Convert.ToDateTime(r("fecha_nomina_fin")).ToString(FormatoPos.FormatoFecha),
                    "")
            Next
            grid.DataSource = t
            ' El conteo refleja el filtro de la caja; la cifra de "todos" sirve de techo
            ' para distinguir "de 12" de "de 87".
            Dim totalGlobal As Integer = If(EstadoElegido() = "TODOS",
                t.Rows.Count,
                ClienteApi.NominaAdelantos(0, sucursalId, "TODOS").Rows.Count)
            ConteoGrid.FijarTotal(grid, totalGlobal)
            ' The raw id, date and flag columns are hidden, since the text columns added above
            ' show the same facts in readable form.
            modNominaUi.OcultarColumnasGrid(grid, {"id", "empleado_id", "sucursal_id",
                "aplicado", "postergado", "fecha_nomina_inicio", "fecha_nomina_fin", "aplicado_at"})
            modNominaUi.FormatearColumnasMoneda(grid, {"cantidad"})
            modNominaUi.TitularColumnas(grid, New Dictionary(Of String, String) From {
                {"empleado", "Empleado"}, {"numero_empleado", "Numero"},
                {"sucursal", "Sucursal"}, {"fecha", "Fecha"}, {"cantidad", "Cantidad"},
                {"estado", "Estado"}, {"descontado_texto", "Descontado"},
                {"postergado_texto", "Postergado"}, {"nomina", "Nomina"},
                {"observaciones", "Observaciones"}})
            ' La rejilla es angosta; llevar las observaciones al extremo derecho deja ver,
            ' a un lado, los datos basicos con los que se reconoce el adelanto.
            If grid.Columns.Contains("observaciones") Then
                grid.Columns("observaciones").DisplayIndex = grid.Columns.Count - 1
            End If
            ' Buttons are refreshed after rebinding because the current row may have changed or
            ' disappeared with the new data.
            ActualizarMandos()
        Catch ex As Exception
            ' Any failure in fetching or formatting is shown as a warning and not rethrown.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function FilaSeleccionada() As DataRowView
        ' The grid is bound to a DataTable, so each bound item is a DataRowView. An empty grid, or
        ' a row with no bound item, yields Nothing, and every caller then simply returns.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return Nothing
        Return CType(grid.CurrentRow.DataBoundItem, DataRowView)
    End Function

    Private Sub CargarMovimientos(sender As Object, e As EventArgs)
        Dim fila As DataRowView = FilaSeleccionada()
        ' With no selection, the movements grid keeps its previous content.
        If fila Is Nothing Then Return
        Try
            ' Movements are fetched again by the advance id on every selection change, then
            ' formatted the same way as in EstadoDeCuenta.
            gridMovimientos.DataSource = ClienteApi.NominaMovimientosAdelanto(Convert.ToInt32(fila("id")))
            modNominaUi.OcultarColumnasGrid(gridMovimientos, {"id"})
            modNominaUi.FormatearColumnasMoneda(gridMovimientos, {"importe"})
            modNominaUi.TitularColumnas(gridMovimientos, New Dictionary(Of String, String) From {
                {"fecha_movimiento", "Fecha"}, {"tipo", "Tipo"}, {"importe", "Importe"},
                {"referencia", "Referencia"}, {"observaciones", "Observaciones"},
                {"created_at", "Capturado"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Order of checks: employee, amount, then the pay warning, then eligibility, and only then the create
    ''' call. A failed eligibility lookup is reported but does not stop the grant.
    ''' </summary>
    Private Sub Otorgar(sender As Object, e As EventArgs)
        If empleadoSeleccionadoId <= 0 Then
            MessageBox.Show("Elige el empleado (F9 en el campo).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' ADecimal yields 0 for text that does not parse, so "abc" or an empty box fails this
        ' check just like "0".
        If ADecimal(txtCantidad.Text) <= 0 Then
            MessageBox.Show("Escribe una cantidad mayor a cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' Recordatorio con la capacidad de descuento del empleado: no se bloquea, la
        ' decision sigue siendo del encargado.
        Dim aviso As String = NominaCapacidadDescuentoPos.AvisoAdelanto(capacidadDelEmpleado, capacidadOrigen, ADecimal(txtCantidad.Text))
        ' Declining the confirmation stops the grant. The same aviso text is logged after creation
        ' whenever it is not empty.
        If Not modNominaUi.ConfirmarAviso(aviso, "El adelanto no le cabe en su sueldo") Then Exit Sub
        Dim excepcionElegibilidad As String = ""
        Try
            Dim elegibilidad As ElegibilidadPrestamoDTO = ClienteApi.NominaElegibilidad(empleadoSeleccionadoId)
            ' Only a check that was evaluated and failed prompts the user. An unevaluated result
            ' passes silently. The override needs both a confirmation and a non-empty reason, and
            ' an empty reason aborts.
            If elegibilidad.Evaluada AndAlso Not elegibilidad.Cumple Then
                If Not modNominaUi.ConfirmarAccion(Me, "Elegibilidad del adelanto", lblEmpleado.Text & " no cumple la regla de elegibilidad." & Environment.NewLine & Environment.NewLine & elegibilidad.Motivo & Environment.NewLine & Environment.NewLine & "Otorgar el adelanto de todos modos?") Then Exit Sub
                excepcionElegibilidad = modNominaUi.PedirTexto(Me, "Excepcion de elegibilidad", "Escribe el motivo por el que se otorga de todos modos:")
                If excepcionElegibilidad = "" Then Exit Sub
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo comprobar la elegibilidad: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Try
            ' The amount is parsed again from the text box, so the value sent matches the one
            ' validated above as long as the text has not changed.
            Dim id As Integer = ClienteApi.NominaCrearAdelanto(New AdelantoEmpleadoDTO() With {
                .EmpleadoId = empleadoSeleccionadoId,
                .SucursalId = sucursalDelEmpleado,
                .Fecha = dtpFecha.Value.Date,
                .Cantidad = ADecimal(txtCantidad.Text),
                .Observaciones = txtObservaciones.Text.Trim()})
            ' The id returned by the create call keys every audit entry written next.
            ClienteApi.RegistrarBitacora("ALTA", "nom_adelantos", id.ToString(), lblEmpleado.Text)
            If excepcionElegibilidad <> "" Then
                ' The eligibility exception is recorded only after the advance exists, and only
                ' when the override path was taken.
                ClienteApi.NominaRegistrarExcepcionElegibilidad(empleadoSeleccionadoId, "nom_adelantos", excepcionElegibilidad)
            End If
            ' Line breaks in the warning are replaced with spaces so the log entry stays on one
            ' line.
            If aviso <> "" Then
                ' Se deja constancia de que el adelanto quedo por encima del sueldo.
                ClienteApi.RegistrarBitacora("ADELANTO_MAYOR_AL_SUELDO", "nom_adelantos", id.ToString(), lblEmpleado.Text & " -- " & aviso.Replace(Environment.NewLine, " "))
            End If
            ' Employee and date stay filled, so another advance for the same person only needs a
            ' new amount. If a log call above throws, the catch reports it and these fields are
            ' not cleared, although the advance was already created.
            txtCantidad.Clear()
            txtObservaciones.Clear()
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CancelarAdelanto(sender As Object, e As EventArgs)
        Dim fila As DataRowView = FilaSeleccionada()
        If fila Is Nothing Then Return
        Dim motivo As String = modNominaUi.PedirTexto(Me, "Cancelar adelanto",
            "Vas a cancelar el adelanto de " & FormatoPos.Moneda(Convert.ToDecimal(fila("cantidad"))) & " de " & fila("empleado").ToString() & "." & Environment.NewLine &
            "Escribe el motivo:")
        ' An empty reason aborts before any server call is made.
        If motivo = "" Then Exit Sub
        Try
            ClienteApi.NominaCancelarAdelanto(Convert.ToInt32(fila("id")), motivo)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub RevertirProrroga(sender As Object, e As EventArgs)
        Dim fila As DataRowView = FilaSeleccionada()
        ' The method itself checks only that a row is selected. The enabled state of its button is
        ' what limits it to active, postponed rows.
        If fila Is Nothing Then Return
        If Not modNominaUi.ConfirmarAccion(Me, Text,
            "Vas a deshacer la prorroga del adelanto de " & fila("empleado").ToString() & "." & Environment.NewLine &
            "Vuelve al periodo que le tocaba por su fecha y podra volver a prorrogarse. Continuar?") Then Exit Sub
        Try
            ClienteApi.NominaRevertirProrrogaAdelanto(Convert.ToInt32(fila("id")))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Reabrir(sender As Object, e As EventArgs)
        Dim fila As DataRowView = FilaSeleccionada()
        If fila Is Nothing Then Return
        ' Reabrir deja el adelanto otra vez pendiente de cobro.
        If Not modNominaUi.ConfirmarAccion(Me, Text,
            "Reabrir el adelanto de " & FormatoPos.Moneda(Convert.ToDecimal(fila("cantidad"))) & " de " & fila("empleado").ToString() & " y dejarlo pendiente de cobro?") Then Exit Sub
        ' Reopening needs both the confirmation and a non-empty reason. Refusing either one leaves
        ' the advance untouched.
        Dim motivo As String = modNominaUi.PedirTexto(Me, "Reabrir adelanto", "Escribe el motivo de la reapertura:")
        If motivo = "" Then Exit Sub
        Try
            ClienteApi.NominaReabrirAdelanto(Convert.ToInt32(fila("id")), motivo)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub EstadoDeCuenta(sender As Object, e As EventArgs)
        ' El estado de cuenta muestra los datos del adelanto y sus movimientos; aqui
        ' solo se consulta.
        Dim fila As DataRowView = FilaSeleccionada()
        If fila Is Nothing Then Return
        Try
            ' Movements are fetched before the dialog is built, so a failed fetch shows the
            ' warning and no dialog opens.
            Dim movimientos As DataTable = ClienteApi.NominaMovimientosAdelanto(Convert.ToInt32(fila("id")))
            ' Using disposes the dialog and its controls once ShowDialog returns.
            Using f As New Form()
                f.Text = "Estado de cuenta del adelanto"
                f.Width = 900
                f.Height = 520
                f.StartPosition = FormStartPosition.CenterParent
                f.MinimumSize = New Size(700, 400)
                ' The header reads the text columns that Cargar added: descontado_texto,
                ' postergado_texto and nomina. An empty nomina shows "(todavia sin descontar)".
                Dim cabecera As New Label() With {
                    .Left = 15, .Top = 12, .Width = 850, .Height = 90,
                    .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
                    .Text = "Empleado: " & fila("empleado").ToString() & " (" & fila("numero_empleado").ToString() & ")" & Environment.NewLine &
                        "Fecha: " & Convert.ToDateTime(fila("fecha")).ToString(FormatoPos.FormatoFecha) & "    Cantidad: $" & FormatoPos.Moneda(Convert.ToDecimal(fila("cantidad"))) & Environment.NewLine &
                        "Estado: " & fila("estado").ToString() & "    Descontado: " & fila("descontado_texto").ToString() & "    Postergado: " & fila("postergado_texto").ToString() & Environment.NewLine &
                        "Nomina: " & If(fila("nomina").ToString() = "", "(todavia sin descontar)", fila("nomina").ToString())}
                Dim historia As New DataGridView()
                historia.SetBounds(15, 108, 855, 360)
                historia.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                modNominaUi.PrepararGrid(historia)
                historia.DataSource = movimientos
                modNominaUi.OcultarColumnasGrid(historia, {"id"})
                modNominaUi.FormatearColumnasMoneda(historia, {"importe"})
                modNominaUi.TitularColumnas(historia, New Dictionary(Of String, String) From {
                    {"fecha_movimiento", "Fecha"}, {"tipo", "Tipo"}, {"importe", "Importe"},
                    {"referencia", "Referencia"}, {"observaciones", "Observaciones"},
                    {"created_at", "Capturado"}})
                f.Controls.AddRange(New Control() {cabecera, historia})
                TemaVisual.AplicarTema(f)
                f.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function ADecimal(texto As String) As Decimal
        Dim v As Decimal
        ' TryParse uses the current culture and leaves v at 0 when the text does not parse, so
        ' invalid input reads as zero.
        Decimal.TryParse(texto, v)
        Return v
    End Function

End Class

''' <summary>
''' Buscador modal de prenominas (T-12): filtra por sucursal y periodo de
''' fechas, elige una por doble clic y expone el folio (<c>id</c>) en
''' <see cref="SelectedId"/>. Lo usa el modulo Empleados para asignar la
''' prenomina de partida de un trabajador sin teclear el folio a ciegas.
''' Deja <see cref="Descripcion"/> lista para mostrarla en el campo.
''' </summary>
Public Class BuscarPrenominaForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly grid As New DataGridView
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    ''' <summary>
    ''' Stays 0 until Aceptar runs, so a cancelled dialog reports SelectedId 0.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Filled by Aceptar with the Describir text for the chosen row, so the caller can show it
    ''' without another query.
    ''' </summary>
    Public Property Descripcion As String = ""

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return idSeleccionado
        End Get
    End Property

    Public Sub New()
        Me.Text = "Buscar prenómina"
        Me.Width = 1100
        Me.Height = 620
        Me.MinimumSize = New Size(900, 480)
        Me.StartPosition = FormStartPosition.CenterParent

        ' Construir fills the branch combo and sets the default dates before Cargar runs the first
        ' query with them.
        Construir()
        Cargar()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Sucursal", 20, 17, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Filled before the SelectedIndexChanged handler is attached below, so populating the
        ' combo does not trigger a query. The constructor's explicit Cargar does the first load.
        modNominaUi.PoblarComboSucursales(cboSucursal, True)

        UiHelpers.AgregarCampo(Me, "Desde", 360, 17, dtpDesde, 115, 24, 50, Nothing)
        UiHelpers.AgregarCampo(Me, "Hasta", 540, 17, dtpHasta, 115, 24, 50, Nothing)
        ' Rango por defecto amplio: de seis meses atras a un mes adelante.
        dtpDesde.Value = Date.Today.AddMonths(-6)
        ' Changing either date does not reload by itself. Only the Buscar button and a branch
        ' change call Cargar.
        dtpHasta.Value = Date.Today.AddDays(31)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 720, .Top = 15, .Width = 100}
        Me.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() Cargar()
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        Me.Controls.Add(New Label With {
            .Text = "Doble clic o Enter para elegir · Esc para salir",
            .Left = 840, .Top = 20, .AutoSize = True, .ForeColor = SystemColors.GrayText,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right})

        grid.SetBounds(20, 55, 1040, 500)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(grid)
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' RowIndex is -1 for the header row, so
                                             ' double-clicking a column header does not accept.
                                             If e.RowIndex >= 0 Then Aceptar()
                                         End Sub
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Enter accepts only while the grid or one of its children has focus; elsewhere it falls
        ' through to normal handling. Esc closes with Cancel from anywhere on the form. Returning
        ' True marks the key as handled.
        If keyData = Keys.Enter AndAlso grid.ContainsFocus Then
            Aceptar()
            Return True
        End If
        If keyData = Keys.Escape Then
            DialogResult = DialogResult.Cancel
            Close()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub Cargar()
        Try
            ' If the query throws, this assignment never happens and the grid keeps its previous
            ' rows; the error text is shown as a warning instead.
            grid.DataSource = ClienteApi.NominaPrenominas(modNominaUi.IdSeleccionado(cboSucursal),
                                                          dtpDesde.Value.Date, dtpHasta.Value.Date)
            modNominaUi.OcultarColumnasGrid(grid, "periodo_id", "sucursal_id")
            modNominaUi.FormatearColumnasMoneda(grid, "total_sueldo_base", "total_bonos",
                                                "total_deducciones", "total_neto")
            modNominaUi.TitularColumnas(grid, New Dictionary(Of String, String) From {
                {"id", "Folio"}, {"periodo", "Periodo"}, {"sucursal", "Sucursal"},
                {"fecha_inicio", "Del"}, {"fecha_fin", "Al"}, {"estado", "Estado"},
                {"empleados", "Empleados"}, {"total_sueldo_base", "Sueldo base"},
                {"total_bonos", "Bonos"}, {"total_deducciones", "Deducciones"},
                {"total_neto", "Neto"}, {"usuario", "Guardó"},
                {"cerrado_at", "Cerrada el"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Aceptar()
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        ' The bound data is a DataTable, so each row's bound item is a DataRowView. Its Row
        ' exposes every column, including the hidden ones that Describir reads.
        Dim fila As DataRow = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        idSeleccionado = Convert.ToInt32(fila("id"))
        Descripcion = Describir(fila)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>Deja un folio legible desde una fila del grid de prenóminas.</summary>
    Public Shared Function Describir(fila As DataRow) As String
        ' Builds "Folio id", then adds " · periodo" only if it is non-empty and the date range
        ' only if both dates are present, then always " · sucursal · estado". Example: id 15,
        ' empty periodo, null fecha_fin, sucursal "Centro" and estado "cerrada" give "Folio 15 ·
        ' Centro · cerrada".
        Dim texto As String = "Folio " & Convert.ToString(fila("id"))
        Dim periodo As String = Convert.ToString(fila("periodo"))
        If periodo <> "" Then texto &= " · " & periodo
        If Not IsDBNull(fila("fecha_inicio")) AndAlso Not IsDBNull(fila("fecha_fin")) Then
            texto &= " · " & Convert.ToDateTime(fila("fecha_inicio")).ToString(FormatoPos.FormatoFecha) &
                     " al " & Convert.ToDateTime(fila("fecha_fin")).ToString(FormatoPos.FormatoFecha)
        End If
        Return texto & " · " & Convert.ToString(fila("sucursal")) & " · " & Convert.ToString(fila("estado"))
    End Function

    ''' <summary>Reconstruye la descripción de un folio ya elegido antes, para
    ''' mostrarlo al abrir el formulario padre sin pedirlo de nuevo (T-12).</summary>
    Public Shared Function DescribirPorId(prenominaId As Integer) As String
        ' Zero or negative means no folio is assigned, so an empty description is returned without
        ' querying.
        If prenominaId <= 0 Then Return ""
        Try
            ' Passes 0 as the branch argument and a window from two years back to one year ahead,
            ' then scans the rows for the id. A folio outside that window is not found here.
            Dim tabla As DataTable = ClienteApi.NominaPrenominas(0,
                DateTime.Today.AddYears(-2), DateTime.Today.AddYears(1))
            For Each fila As DataRow In tabla.Rows
                If Convert.ToInt32(fila("id")) = prenominaId Then Return Describir(fila)
            Next
        Catch
        End Try
        ' Reached when the id is not in the returned rows or the query failed, since the empty
        ' Catch absorbs any error. The caller still gets "Folio n", e.g. "Folio 42".
        Return "Folio " & prenominaId.ToString()
    End Function
End Class

''' <summary>Busqueda de prenominas (historial). Doble clic o Enter devuelve el id y la descripcion para escribirlos en la ficha.</summary>
Public Class BuscarPrenominaForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly grid As New DataGridView
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    ''' <summary>
    ''' Holds the chosen folio and stays 0 until Aceptar runs, so SelectedId reads 0 when the dialog
    ''' is closed with Esc or without a choice. DescribirPorId likewise treats 0 or less as no
    ''' folio.
    ''' </summary>
    Private folioElegido As Integer = 0

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return folioElegido
        End Get
    End Property

    ''' <summary>Descripcion legible de la prenomina elegida, para mostrarla junto al folio.</summary>
    Public Property Descripcion As String = ""

    ''' <summary>Arma el texto visible de una prenomina a partir de su fila del listado (sucursal, periodo, fechas y estado). Centralizado aqui para reutilizarlo al mostrar un folio suelto sin repetir formatos.</summary>
    Public Shared Function Describir(fila As DataRow) As String
        ' Parts are joined with " · ". For example, id 12 with both dates gives "Folio 12 ·
        ' <periodo> · <inicio> al <fin> · <sucursal> · <estado>". Any part whose condition fails
        ' is left out, and its separator goes with it.
        Dim texto As String = "Folio " & Convert.ToString(fila("id"))
        Dim periodo As String = Convert.ToString(fila("periodo"))
        ' Convert.ToString turns DBNull into an empty string, so a null periodo is skipped here
        ' just like a blank one.
        If periodo <> "" Then texto &= " · " & periodo
        ' Both dates must be present because Convert.ToDateTime throws on DBNull. If either one is
        ' missing, the whole date range is left out.
        If Not IsDBNull(fila("fecha_inicio")) AndAlso Not IsDBNull(fila("fecha_fin")) Then
            texto &= " · " & Convert.ToDateTime(fila("fecha_inicio")).ToString(FormatoPos.FormatoFecha) _
                     & " al " & Convert.ToDateTime(fila("fecha_fin")).ToString(FormatoPos.FormatoFecha)
        End If
        ' Sucursal and estado are always appended, even when they are empty.
        texto &= " · " & Convert.ToString(fila("sucursal")) & " · " & Convert.ToString(fila("estado"))
        Return texto
    End Function

    ''' <summary>Resuelve la descripcion legible de un folio de prenomina conocido solo por su id. Consulta el listado historico y localiza la fila; si no puede, regresa solo el folio para no dejar el dato sin contexto.</summary>
    Public Shared Function DescribirPorId(prenominaId As Integer) As String
        ' A non-positive id returns an empty string at once, without calling the API.
        If prenominaId <= 0 Then Return ""
        Try
            ' Lists every prenomina with sucursal argument 0, from two years ago to one year
            ' ahead. A folio the API leaves out of that range is never matched and ends up as the
            ' bare "Folio n".
            Dim dt = ClienteApi.NominaPrenominas(0, Date.Today.AddYears(-2), Date.Today.AddYears(1))
            For Each fila As DataRow In dt.Rows
                ' This is a linear scan over the result, and the first row with the same id wins.
                If Convert.ToInt32(fila("id")) = prenominaId Then Return Describir(fila)
            Next
        Catch
            ' sin descripcion legible, se regresa el folio suelto
        End Try
        ' Reached both when no row matches and when the query or a conversion throws.
        Return "Folio " & prenominaId.ToString()
    End Function

    Public Sub New()
        Text = "Buscar prenómina"
        Width = 1100
        Height = 620
        MinimumSize = New Size(900, 480)
        StartPosition = FormStartPosition.CenterParent

        ' Construir must run before Cargar, because Cargar reads the branch combo and the date
        ' pickers. The theme is applied last so it reaches every control already added.
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        AgregarCampo(Me, "Sucursal", 20, 17, cboSucursal, 220, 24, 70, Nothing)
        ' The combo is filled before its SelectedIndexChanged handler is attached, so filling it
        ' does not trigger a load. The explicit Cargar in New does the first load.
        PoblarComboSucursales(cboSucursal, True)

        AgregarCampo(Me, "Desde", 360, 17, dtpDesde, 115, 24, 50, Nothing)
        AgregarCampo(Me, "Hasta", 540, 17, dtpHasta, 115, 24, 50, Nothing)
        ' The default range runs from six months back to 31 days ahead. Changing a date does not
        ' reload the grid; only the Buscar button or a branch change does.
        dtpDesde.Value = Date.Today.AddMonths(-6)
        dtpHasta.Value = Date.Today.AddDays(31)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 720, .Top = 15, .Width = 100}
        Me.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() Cargar()
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        Me.Controls.Add(New Label With {
            .Text = "Doble clic o Enter para elegir · Esc para salir",
            .Left = 840, .Top = 20, .AutoSize = True,
            .ForeColor = SystemColors.GrayText, .Anchor = AnchorStyles.Top Or AnchorStyles.Right})

        grid.SetBounds(20, 55, 1040, 500)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        PrepararGrid(grid)
        Me.Controls.Add(grid)

        ' Requiring RowIndex >= 0 ignores double-clicks on the column headers.
        AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Aceptar()
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Enter accepts only while the grid or one of its cells has focus; elsewhere it goes on to
        ' the base handling. Esc cancels from any control. Returning True marks the key as
        ' handled.
        If keyData = Keys.Enter AndAlso grid.ContainsFocus Then
            Aceptar() : Return True
        ElseIf keyData = Keys.Escape Then
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub Cargar()
        Try
            ' Taking .Date drops the time of day, so the range covers whole days. If this call
            ' throws, the grid keeps its previous rows.
            grid.DataSource = ClienteApi.NominaPrenominas(IdSeleccionado(cboSucursal), dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' Hiding, money format and titles are applied after every bind, so each new result
            ' looks the same.
            OcultarColumnasGrid(grid, "periodo_id", "sucursal_id")
            FormatearColumnasMoneda(grid, "total_sueldo_base", "total_bonos", "total_deducciones", "total_neto")
            TitularColumnas(grid, New Dictionary(Of String, String) From {
                {"id", "Folio"}, {"periodo", "Periodo"}, {"sucursal", "Sucursal"}, {"fecha_inicio", "Del"},
                {"fecha_fin", "Al"}, {"estado", "Estado"}, {"empleados", "Empleados"},
                {"total_sueldo_base", "Sueldo base"}, {"total_bonos", "Bonos"}, {"total_deducciones", "Deducciones"},
                {"total_neto", "Neto"}, {"usuario", "Guardó"}, {"cerrado_at", "Cerrada el"}})
        Catch ex As Exception
            ' Errors are only shown as a warning, and the form stays open.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Aceptar()
        ' With no current row, or a row not bound to data, the dialog simply stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        ' The cast to DataRowView relies on the DataSource being the DataTable returned by
        ' NominaPrenominas.
        Dim fila As DataRow = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        folioElegido = Convert.ToInt32(fila("id"))
        ' Uses the same Describir as DescribirPorId, so the text here matches what a folio looked
        ' up by id shows.
        Descripcion = Describir(fila)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class

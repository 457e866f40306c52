''' <summary>
''' Conciliacion bancaria de un banco: los movimientos del sistema agrupados por dia y tipo
''' (/api/conciliacion/grupos) contra las lineas del estado de cuenta del banco (capturadas o leidas de
''' un CSV fecha,importe,referencia). Emparejar solo propone las parejas; Conciliar las marca
''' (/api/conciliacion/conciliar). En el historial una conciliacion se deshace.
''' </summary>
Public Class ConciliacionBancariaForm
    Inherits Form

    Private ReadOnly cboBanco As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridGrupos As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly gridLineas As New DataGridView With {.AllowUserToAddRows = True, .RowHeadersVisible = False}
    Private ReadOnly gridResultado As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly gridHistorial As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly lblEstado As New Label

    Public Sub New()
        Text = "Conciliacion bancaria"
        Width = 1150
        Height = 680
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Banco", 20, 14, cboBanco, 260, 24, 50)
        ' Starts the range on the first day of the current month: on day 17, AddDays(1 - 17) moves
        ' back 16 days. dtpHasta keeps its default value.
        dtpDesde.Value = Date.Today.AddDays(1 - Date.Today.Day)
        UiHelpers.AgregarCampo(Me, "Del", 350, 14, dtpDesde, 110, 24, 35)
        UiHelpers.AgregarCampo(Me, "al", 505, 14, dtpHasta, 110, 24, 25)
        Dim btnVer As New Button With {.Text = "Ver", .Left = 650, .Top = 12, .Width = 80, .Height = 28}
        Dim pestanas As New TabControl With {.Left = 20, .Top = 50, .Width = 1100, .Height = 540,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim porConciliar = UiHelpers.NuevaPestana(pestanas, "Por conciliar")
        Dim historial = UiHelpers.NuevaPestana(pestanas, "Historial")
        porConciliar.Controls.Add(New Label With {.Text = "Movimientos del sistema", .Left = 8, .Top = 6, .Width = 300})
        gridGrupos.SetBounds(8, 28, 530, 250)
        porConciliar.Controls.Add(New Label With {.Text = "Estado de cuenta del banco (fecha, importe, referencia)", .Left = 550, .Top = 6, .Width = 400})
        gridLineas.SetBounds(550, 28, 530, 250)
        Dim btnCsv As New Button With {.Text = "Leer CSV…", .Left = 550, .Top = 284, .Width = 110, .Height = 28}
        Dim btnEmparejar As New Button With {.Text = "Emparejar", .Left = 670, .Top = 284, .Width = 110, .Height = 28}
        Dim btnConciliar As New Button With {.Text = "Conciliar", .Left = 790, .Top = 284, .Width = 110, .Height = 28}
        gridResultado.SetBounds(8, 318, 1072, 185)
        porConciliar.Controls.AddRange({gridGrupos, gridLineas, btnCsv, btnEmparejar, btnConciliar, gridResultado})
        gridHistorial.SetBounds(8, 8, 1072, 455)
        Dim btnDeshacer As New Button With {.Text = "Deshacer la elegida", .Left = 8, .Top = 470, .Width = 160, .Height = 28}
        historial.Controls.AddRange({gridHistorial, btnDeshacer})
        lblEstado.SetBounds(20, 596, 1100, 40)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.AddRange({btnVer, pestanas, lblEstado})
        gridLineas.Columns.Add("fecha", "Fecha (dd/mm/aaaa)")
        gridLineas.Columns.Add("importe", "Importe")
        gridLineas.Columns.Add("referencia", "Referencia")
        gridLineas.Columns(2).Width = 200
        AddHandler btnVer.Click, Sub() Cargar()
        ' Changing the bank reloads at once. OnLoad selecting index 0 therefore triggers the first
        ' load.
        AddHandler cboBanco.SelectedIndexChanged, Sub() Cargar()
        AddHandler btnCsv.Click, Sub() LeerCsv()
        AddHandler btnEmparejar.Click, Sub() Emparejar(False)
        AddHandler btnConciliar.Click, Sub() Emparejar(True)
        AddHandler btnDeshacer.Click, Sub() Deshacer()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Banks are loaded in OnLoad rather than in the constructor. Selecting index 0 here fires
    ''' SelectedIndexChanged, which calls Cargar.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Try
            For Each r As DataRow In ClienteApi.ObtenerLibrosQueVeo().Rows
                ' A ledger counts as a bank when its tipo contains BANCO in any letter case.
                If Convert.ToString(r("tipo")).ToUpperInvariant().Contains("BANCO") Then
                    cboBanco.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
                End If
            Next
            If cboBanco.Items.Count > 0 Then cboBanco.SelectedIndex = 0 Else Avisar("No hay bancos a la vista.", False)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' 0 when nothing is selected. Cargar, Emparejar and the bank-dependent calls return early in
    ''' that case.
    ''' </summary>
    Private ReadOnly Property BancoId As Integer
        Get
            Dim b = TryCast(cboBanco.SelectedItem, ElementoCombo)
            Return If(b Is Nothing, 0, b.Id)
        End Get
    End Property

    Private Sub Cargar()
        If BancoId = 0 Then Return
        Try
            gridGrupos.DataSource = ClienteApi.ObtenerGruposConciliacion(BancoId, dtpDesde.Value, dtpHasta.Value)
            ' Every decimal column gets two decimals with thousand separators. This runs again on
            ' each load because new columns are generated.
            For Each c As DataGridViewColumn In gridGrupos.Columns : If c.ValueType Is GetType(Decimal) Then c.DefaultCellStyle.Format = "N2"
            Next
            gridHistorial.DataSource = ClienteApi.ObtenerHistorialConciliacion(BancoId, dtpDesde.Value, dtpHasta.Value)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub LeerCsv()
        Using dlg As New OpenFileDialog With {.Filter = "CSV (*.csv;*.txt)|*.csv;*.txt|Todos|*.*"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Reading a file replaces any lines already captured.
            gridLineas.Rows.Clear()
            For Each linea In IO.File.ReadAllLines(dlg.FileName)
                ' Fields are split on commas. Lines with fewer than two fields are skipped, and
                ' the referencia is optional. A header line that has a comma is added as a row and
                ' is then rejected by Lineas when it fails to parse.
                Dim c = linea.Split(","c)
                If c.Length >= 2 Then gridLineas.Rows.Add(c(0).Trim(), c(1).Trim(), If(c.Length > 2, c(2).Trim(), ""))
            Next
        End Using
    End Sub

    ''' <summary>Las lineas capturadas; Nothing (con el aviso) si alguna no trae fecha o importe validos.</summary>
    Private Function Lineas() As List(Of LineaEstadoCuentaDTO)
        Dim l As New List(Of LineaEstadoCuentaDTO)
        For Each r As DataGridViewRow In gridLineas.Rows
            If r.IsNewRow Then Continue For
            Dim fecha As Date, importe As Decimal
            ' Accepts only dd/MM/yyyy or yyyy-MM-dd. The importe is parsed with the current
            ' culture. The first bad row rejects the whole list, and the message gives its 1-based
            ' row number.
            If Not Date.TryParseExact(Convert.ToString(r.Cells(0).Value), {"dd/MM/yyyy", "yyyy-MM-dd"}, Nothing, Globalization.DateTimeStyles.None, fecha) OrElse
               Not Decimal.TryParse(Convert.ToString(r.Cells(1).Value), importe) Then
                Avisar("El renglon " & (r.Index + 1) & " del estado de cuenta no trae fecha (dd/mm/aaaa) e importe validos.", False)
                Return Nothing
            End If
            l.Add(New LineaEstadoCuentaDTO With {.Fecha = fecha, .Importe = importe, .Referencia = Convert.ToString(r.Cells(2).Value)})
        Next
        Return l
    End Function

    Private Sub Emparejar(conciliar As Boolean)
        ' Banks, then line validity, then an empty list are checked in turn. Nothing from Lineas
        ' has already shown its own message, so it returns without another one.
        If BancoId = 0 Then Avisar("Elige el banco.", False) : Return
        Dim l = Lineas()
        If l Is Nothing Then Return
        If l.Count = 0 Then Avisar("Captura o lee las lineas del estado de cuenta del banco.", False) : Return
        Try
            ' The same call serves both buttons. With conciliar False it only returns the proposed
            ' pairs; with True it also marks them.
            Dim r = ClienteApi.EmparejarConciliacion(BancoId, dtpDesde.Value, dtpHasta.Value, l, conciliar)
            ' Flattens each pair into an anonymous row, showing the system group and the bank line
            ' side by side with their difference and day offset.
            gridResultado.DataSource = r.Emparejados.Select(Function(p) New With {.Fecha = p.Grupo.Fecha.ToString("dd/MM/yyyy"), p.Grupo.Tipo,
                p.Grupo.Descripcion, .Sistema = p.Grupo.Importe, .Banco = p.Linea.Importe, p.Linea.Referencia, p.Diferencia, p.DiasDesfase}).ToList()
            Avisar($"{r.Emparejados.Count} parejas por {FormatoPos.MonedaConSigno(r.ImporteEmparejado)}; sin pareja: {r.GruposSinPareja.Count} del sistema y {r.LineasSinPareja.Count} del banco." &
                   If(conciliar, $" Conciliados {r.MovimientosConciliados} movimientos.", ""), True)
            ' Only a real conciliation changes the data, so only then are the groups and history
            ' reloaded.
            If conciliar Then Cargar()
        Catch ex As Exception
            Avisar("No se pudo: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Deshacer()
        ' Before any load, the history grid has no columns, so the id check stops the call instead
        ' of letting the cell lookup fail.
        If gridHistorial.CurrentRow Is Nothing OrElse Not gridHistorial.Columns.Contains("id") Then Avisar("Elige una conciliacion del historial.", False) : Return
        Try
            ClienteApi.DeshacerConciliacion(Convert.ToInt32(gridHistorial.CurrentRow.Cells("id").Value))
            Avisar("Conciliacion deshecha.", True)
            Cargar()
        Catch ex As Exception
            Avisar("No se pudo deshacer: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' bien = True paints the message green and False paints it red. ConceptosNominaForm's Avisar
    ''' takes the opposite flag.
    ''' </summary>
    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Combo item pairing a bank id with its name. ToString supplies the text the ComboBox shows.
    ''' </summary>
    Private NotInheritable Class ElementoCombo
        Public ReadOnly Id As Integer
        Public ReadOnly Etiqueta As String
        Public Sub New(id As Integer, etiqueta As String)
            Me.Id = id
            Me.Etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class
End Class

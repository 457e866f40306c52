' Edits a branch's turn plan: its rows, service posts, wireless buttons and TV ads, each shown in
' its own grid bound to a BindingList. Recargar reads everything for the selected branch from
' ClienteApi while the cargando flag is set, so the change events raised by filling the lists send
' nothing back. Leaving a row, or toggling its Activo box, routes to a Guardar method that uses
' Fila to find the bound object by row index and sends it to the server. A first save of a new
' item schedules a reload. A failed save shows a message and reloads, which discards unsaved edits
' in every tab.
Imports System.ComponentModel

''' <summary>
''' Catalogo del plan de turnos de una sucursal: las filas (prefijo, nombre,
''' tipo, prioridad), los puestos, los botones del cliente inalambrico y los
''' anuncios de la TV. Una grilla editable por pestana; lo que el operador
''' cambia se guarda al salir de cada renglon.
''' </summary>
Public Class TurnosConfigForm
    Inherits Form

    ''' <summary>
    ''' Lists the visible branches; its selected Key becomes SucursalId, and changing the selection
    ''' reloads every tab.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Esta sucursal usa turnos", .AutoSize = True}
    Private ReadOnly chkTicket As New CheckBox With {.Text = "Imprimir el ticket del turno", .AutoSize = True}

    Private ReadOnly gridFilas As New DataGridView()
    Private ReadOnly gridPuestos As New DataGridView()
    Private ReadOnly gridBotones As New DataGridView()
    Private ReadOnly gridAnuncios As New DataGridView()

    ''' <summary>
    ''' Each grid is bound straight to one of these lists, so grid row i is list item i; Fila and
    ''' QuitarAnuncio depend on that match.
    ''' </summary>
    Private ReadOnly filas As New BindingList(Of TurnoServicioDTO)
    Private ReadOnly puestos As New BindingList(Of TurnoPuestoDTO)
    ''' <summary>
    ''' Buttons are held as BotonFila instead of a DTO so that a missing row or post id is 0, which
    ''' the combo columns show as the "-" option.
    ''' </summary>
    Private ReadOnly botones As New BindingList(Of BotonFila)
    Private ReadOnly anuncios As New BindingList(Of TurnoPublicidadDTO)
    Private ReadOnly lblEstado As New Label With {.AutoSize = True, .Dock = DockStyle.Bottom, .ForeColor = SystemColors.GrayText}
    ''' <summary>
    ''' True only while Recargar fills lists and checkboxes; GuardarCasillas and Fila check it so
    ''' those programmatic changes are not written back to the server.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Text = "Turnos de atencion: configurar"
        Width = 1100
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(760, 520)
        Construir()

        ' If no branch is visible, the combo still gets one entry: the session's main branch,
        ' labelled with its id.
        Dim sucAct = FiltroSucursal.Visibles()
        If sucAct.Count = 0 Then sucAct = New List(Of KeyValuePair(Of Integer, String)) From {
            New KeyValuePair(Of Integer, String)(Sesion.SucursalPrincipalID, "Sucursal " & Sesion.SucursalPrincipalID)}
        cboSucursal.DisplayMember = "Value"
        cboSucursal.ValueMember = "Key"
        cboSucursal.DataSource = sucAct

        TemaVisual.AplicarTema(Me)
        ' This explicit load does not depend on whether binding the combo already raised
        ' SelectedIndexChanged.
        Recargar()
    End Sub

    Private ReadOnly Property SucursalId As Integer
        Get
            ' Returns 0 when nothing is selected or the value is not yet an Integer; Recargar and
            ' GuardarCasillas treat 0 as "no branch" and do nothing.
            Return If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue IsNot Integer, 0, CInt(cboSucursal.SelectedValue))
        End Get
    End Property

    Private Sub Construir()
        ' The Fill-docked tabs are added before the Top bar and Bottom status label, so those
        ' claim their edges first and the tabs take what remains; each page follows the same order
        ' with its grid and footer.
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        Controls.Add(tabs)
        Dim pFilas = UiHelpers.NuevaPestana(tabs, "Filas")
        Dim pPuestos = UiHelpers.NuevaPestana(tabs, "Puestos")
        Dim pBotones = UiHelpers.NuevaPestana(tabs, "Botones inalambricos")
        Dim pAnuncios = UiHelpers.NuevaPestana(tabs, "Anuncios de la TV")

        ' --- Filas ---
        Estilar(gridFilas, filas)
        gridFilas.Columns.Add(Texto("Prefijo", "Letra", 70))
        gridFilas.Columns.Add(Texto("Nombre", "Nombre", 220))
        gridFilas.Columns.Add(Combo("Tipo", "Tipo", "NORMAL", "RAPIDO", "PRIORITARIO"))
        gridFilas.Columns.Add(Texto("Prioridad", "Prioridad", 80))
        gridFilas.Columns.Add(Marca("Activo", "Activo"))
        pFilas.Controls.Add(gridFilas)
        ' RowValidated is where edits are saved, once the user leaves the row.
        AddHandler gridFilas.RowValidated, Sub(s, e) GuardarFila(e.RowIndex)
        ' An Activo toggle saves on its own, without waiting for the user to leave the row; other
        ' columns wait for RowValidated.
        AddHandler gridFilas.CellValueChanged, Sub(s, e)
                                                   If e.ColumnIndex >= 0 AndAlso gridFilas.Columns(e.ColumnIndex).DataPropertyName = "Activo" Then
                                                       GuardarFila(e.RowIndex)
                                                   End If
                                               End Sub
        Pie(pFilas, "Letra = el prefijo del turno (N-001). Escribe en el renglon vacio para agregar una fila; se guarda al salir del renglon.")

        ' --- Puestos ---
        Estilar(gridPuestos, puestos)
        gridPuestos.Columns.Add(Texto("Nombre", "Puesto", 240))
        gridPuestos.Columns.Add(Texto("Servicios", "Atiende las filas (letras separadas por coma; vacio = todas)", 360))
        gridPuestos.Columns.Add(Marca("Activo", "Activo"))
        pPuestos.Controls.Add(gridPuestos)
        AddHandler gridPuestos.RowValidated, Sub(s, e) GuardarPuesto(e.RowIndex)
        AddHandler gridPuestos.CellValueChanged, Sub(s, e)
                                                     If e.ColumnIndex >= 0 AndAlso gridPuestos.Columns(e.ColumnIndex).DataPropertyName = "Activo" Then
                                                         GuardarPuesto(e.RowIndex)
                                                     End If
                                                 End Sub
        Pie(pPuestos, "Un puesto es una ventanilla o mostrador. Escribe en el renglon vacio para agregar uno.")

        ' --- Botones inalambricos ---
        Estilar(gridBotones, botones)
        gridBotones.Columns.Add(Texto("Codigo", "Codigo del boton", 180))
        gridBotones.Columns.Add(Texto("Nombre", "Nombre", 180))
        ' Stores the codes SACAR or LLAMAR in Accion while showing readable labels; GuardarBoton
        ' compares against these same codes.
        Dim colAcc As New DataGridViewComboBoxColumn With {
            .DataPropertyName = "Accion", .HeaderText = "Accion", .DisplayMember = "Value",
            .ValueMember = "Key", .FlatStyle = FlatStyle.Flat,
            .DataSource = New List(Of KeyValuePair(Of String, String)) From {
                New KeyValuePair(Of String, String)("SACAR", "Sacar turno"),
                New KeyValuePair(Of String, String)("LLAMAR", "Llamar al siguiente")}}
        gridBotones.Columns.Add(colAcc)
        ' colServ and colPuesto get no options here; Recargar finds them by Name and fills them
        ' with the branch's current rows and posts.
        gridBotones.Columns.Add(New DataGridViewComboBoxColumn With {
            .Name = "colServ", .DataPropertyName = "ServicioId", .HeaderText = "Fila",
            .DisplayMember = "Value", .ValueMember = "Key", .FlatStyle = FlatStyle.Flat})
        gridBotones.Columns.Add(New DataGridViewComboBoxColumn With {
            .Name = "colPuesto", .DataPropertyName = "PuestoId", .HeaderText = "Puesto",
            .DisplayMember = "Value", .ValueMember = "Key", .FlatStyle = FlatStyle.Flat})
        gridBotones.Columns.Add(Marca("Activo", "Activo"))
        pBotones.Controls.Add(gridBotones)
        AddHandler gridBotones.RowValidated, Sub(s, e) GuardarBoton(e.RowIndex)
        AddHandler gridBotones.CellValueChanged, Sub(s, e)
                                                     If e.ColumnIndex >= 0 AndAlso gridBotones.Columns(e.ColumnIndex).DataPropertyName = "Activo" Then
                                                         GuardarBoton(e.RowIndex)
                                                     End If
                                                 End Sub
        ' A bound id that is not among a combo's options would otherwise raise a grid data error;
        ' here it is ignored and the cell is left as is.
        AddHandler gridBotones.DataError, Sub(s, e) e.ThrowException = False
        Pie(pBotones, "Un boton que SACA turno dice de que fila; uno que LLAMA dice de que puesto. El codigo es el que manda el boton al servidor.")

        ' --- Anuncios de la TV ---
        Estilar(gridAnuncios, anuncios)
        ' Ads cannot be typed in; they are created only by uploading a file through
        ' AgregarAnuncio.
        gridAnuncios.AllowUserToAddRows = False
        gridAnuncios.Columns.Add(Texto("Titulo", "Titulo", 220))
        ' Tipo and Archivo are read-only because they come from the uploaded file, not from the
        ' operator.
        gridAnuncios.Columns.Add(Solo("Tipo", "Tipo", 80))
        gridAnuncios.Columns.Add(Texto("Segundos", "Segundos (imagen)", 120))
        gridAnuncios.Columns.Add(Texto("Orden", "Orden", 70))
        gridAnuncios.Columns.Add(Marca("Activo", "Activo"))
        gridAnuncios.Columns.Add(Solo("Archivo", "Archivo", 240))
        pAnuncios.Controls.Add(gridAnuncios)
        AddHandler gridAnuncios.RowValidated, Sub(s, e) GuardarAnuncio(e.RowIndex)
        AddHandler gridAnuncios.CellValueChanged, Sub(s, e)
                                                      If e.ColumnIndex >= 0 AndAlso gridAnuncios.Columns(e.ColumnIndex).DataPropertyName = "Activo" Then
                                                          GuardarAnuncio(e.RowIndex)
                                                      End If
                                                  End Sub
        Dim pieAnun As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 44, .Padding = New Padding(4)}
        Dim btnSubir As New Button With {.Text = "Agregar anuncio...", .Width = 170, .Height = 32}
        Dim btnQuitar As New Button With {.Text = "Quitar el seleccionado", .Width = 190, .Height = 32}
        AddHandler btnSubir.Click, AddressOf AgregarAnuncio
        AddHandler btnQuitar.Click, AddressOf QuitarAnuncio
        pieAnun.Controls.Add(btnSubir)
        pieAnun.Controls.Add(btnQuitar)
        pAnuncios.Controls.Add(pieAnun)
        Pie(pAnuncios, "Imagenes (.jpg .png .gif .webp) o videos (.mp4 .webm) de hasta 60 MB. La imagen dura los segundos que digas; el video, lo que dure.")

        ' Casillas de la sucursal y estado
        Dim barSuc As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 46, .Padding = New Padding(8, 8, 8, 0), .WrapContents = False}
        barSuc.Controls.Add(New Label With {.Text = "Sucursal", .AutoSize = True, .Margin = New Padding(0, 6, 6, 0)})
        cboSucursal.Width = 260
        barSuc.Controls.Add(cboSucursal)
        chkActivo.Margin = New Padding(20, 4, 0, 0)
        chkTicket.Margin = New Padding(20, 4, 0, 0)
        barSuc.Controls.Add(chkActivo)
        barSuc.Controls.Add(chkTicket)
        Controls.Add(barSuc)
        Controls.Add(lblEstado)

        ' Changing branch reloads all tabs, while either branch checkbox saves at once through
        ' GuardarCasillas.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Recargar()
        AddHandler chkActivo.CheckedChanged, Sub() GuardarCasillas()
        AddHandler chkTicket.CheckedChanged, Sub() GuardarCasillas()
    End Sub

    ''' <summary>
    ''' Every grid shares this setup: user-added rows give the empty row used to create items, and
    ''' deleting rows is disabled, so ads are removed only through QuitarAnuncio.
    ''' </summary>
    Private Sub Estilar(g As DataGridView, fuente As Object)
        g.Dock = DockStyle.Fill
        g.AutoGenerateColumns = False
        g.AllowUserToAddRows = True
        g.AllowUserToDeleteRows = False
        g.RowHeadersVisible = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.MultiSelect = False
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        g.DataSource = fuente
    End Sub

    Private Function Texto(prop As String, encabezado As String, ancho As Integer) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn With {.DataPropertyName = prop, .HeaderText = encabezado, .FillWeight = ancho}
    End Function

    Private Function Solo(prop As String, encabezado As String, ancho As Integer) As DataGridViewTextBoxColumn
        Return New DataGridViewTextBoxColumn With {.DataPropertyName = prop, .HeaderText = encabezado, .FillWeight = ancho, .ReadOnly = True}
    End Function

    ''' <summary>
    ''' The given strings become the fixed choices, so a row's bound value must equal one of them to
    ''' show.
    ''' </summary>
    Private Function Combo(prop As String, encabezado As String, ParamArray valores As String()) As DataGridViewComboBoxColumn
        Dim c As New DataGridViewComboBoxColumn With {.DataPropertyName = prop, .HeaderText = encabezado, .FlatStyle = FlatStyle.Flat, .FillWeight = 110}
        c.Items.AddRange(CType(valores, Object()))
        Return c
    End Function

    Private Function Marca(prop As String, encabezado As String) As DataGridViewCheckBoxColumn
        Return New DataGridViewCheckBoxColumn With {.DataPropertyName = prop, .HeaderText = encabezado, .FillWeight = 60}
    End Function

    Private Sub Pie(pagina As TabPage, texto As String)
        pagina.Controls.Add(New Label With {.Text = texto, .Dock = DockStyle.Bottom, .Height = 40,
                                            .ForeColor = SystemColors.GrayText, .Padding = New Padding(4)})
    End Sub

#Region "Carga"

    Private Sub Aviso(texto As String)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' After a failed write, reloading makes the grids show what the server really holds, at the
    ''' cost of any unsaved edits.
    ''' </summary>
    Private Sub Falla(ex As Exception)
        MessageBox.Show(Me, ex.Message, "No se pudo guardar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Recargar()
    End Sub

    ''' <summary>
    ''' Rows and posts must be loaded before the button combos' option lists are built, and those
    ''' lists before the buttons, so each button's ServicioId and PuestoId can find a matching
    ''' option.
    ''' </summary>
    Private Sub Recargar()
        If SucursalId = 0 Then Exit Sub
        cargando = True
        Try
            Dim plan = ClienteApi.TurnosEstadoSucursal(SucursalId)
            chkActivo.Checked = plan.Activo
            chkTicket.Checked = plan.ImprimeTicket

            filas.Clear()
            For Each f In ClienteApi.TurnosServicios(SucursalId)
                filas.Add(f)
            Next
            puestos.Clear()
            For Each p In ClienteApi.TurnosPuestos(SucursalId)
                puestos.Add(p)
            Next

            ' Las columnas de referencia (fila y puesto) se llenan con los
            ' recien traidos; sin esto el combo saldria vacio.
            Dim opcFila As New List(Of KeyValuePair(Of Integer, String)) From {
                New KeyValuePair(Of Integer, String)(0, "-")}
            For Each f In filas
                opcFila.Add(New KeyValuePair(Of Integer, String)(f.Id, f.Prefijo & " " & f.Nombre))
            Next
            Dim opcPuesto As New List(Of KeyValuePair(Of Integer, String)) From {
                New KeyValuePair(Of Integer, String)(0, "-")}
            For Each p In puestos
                opcPuesto.Add(New KeyValuePair(Of Integer, String)(p.Id, p.Nombre))
            Next
            ' New option lists replace the old ones on every reload, so a row or post saved for
            ' the first time appears in the button combos only after that reload.
            DirectCast(gridBotones.Columns("colServ"), DataGridViewComboBoxColumn).DataSource = opcFila
            DirectCast(gridBotones.Columns("colPuesto"), DataGridViewComboBoxColumn).DataSource = opcPuesto

            botones.Clear()
            For Each b In ClienteApi.TurnosBotones(SucursalId)
                ' Nullable ids from the server become 0 so they bind to the "-" option.
                botones.Add(New BotonFila With {
                    .Id = b.Id, .Codigo = b.Codigo, .Nombre = b.Nombre, .Accion = b.Accion,
                    .ServicioId = If(b.ServicioId, 0), .PuestoId = If(b.PuestoId, 0), .Activo = b.Activo})
            Next

            anuncios.Clear()
            For Each a In ClienteApi.TurnosPublicidad(SucursalId)
                anuncios.Add(a)
            Next
            Aviso("")
        Catch ex As Exception
            ' Read errors go to the status label, not a dialog, and the lists may stay partly
            ' filled.
            Aviso("No se pudo leer la configuracion: " & ex.Message)
        Finally
            ' Reset in Finally so a failed load does not leave saving blocked.
            cargando = False
        End Try
    End Sub

#End Region

#Region "Guardado"

    Private Sub GuardarCasillas()
        If cargando OrElse SucursalId = 0 Then Exit Sub
        Try
            ClienteApi.TurnosConfigurar(SucursalId, chkActivo.Checked, chkTicket.Checked)
            Aviso("Guardado.")
        Catch ex As Exception
            Falla(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the default of T (Nothing for these classes) while loading, for a bad index, for the
    ''' placeholder add row, or when the index is past the list. With 3 items the grid has 4 rows,
    ''' and i = 3 is the new row, so the result is Nothing.
    ''' </summary>
    Private Function Fila(Of T)(g As DataGridView, i As Integer, lista As BindingList(Of T)) As T
        If cargando OrElse i < 0 OrElse i >= g.Rows.Count OrElse g.Rows(i).IsNewRow OrElse i >= lista.Count Then
            Return Nothing
        End If
        Return lista(i)
    End Function

    Private Sub GuardarFila(i As Integer)
        Dim f = Fila(gridFilas, i, filas)
        ' An incomplete row is skipped without a message; it is saved on a later row exit once
        ' both prefix and name are filled.
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.Prefijo) OrElse String.IsNullOrWhiteSpace(f.Nombre) Then Exit Sub
        Try
            f.SucursalId = SucursalId
            ' Id 0 marks an item never saved; the server's returned id is stored, so later saves
            ' update the same record.
            Dim eraNueva = f.Id = 0
            f.Id = ClienteApi.TurnosGuardarServicio(f)
            Aviso("Guardado.")
            ' BeginInvoke runs the reload after the grid event finishes, so the bound list is not
            ' cleared while the grid is still handling this row. The reload also adds the new row
            ' to the button combos.
            If eraNueva Then BeginInvoke(New MethodInvoker(AddressOf Recargar))
        Catch ex As Exception
            Falla(ex)
        End Try
    End Sub

    Private Sub GuardarPuesto(i As Integer)
        Dim p = Fila(gridPuestos, i, puestos)
        If p Is Nothing OrElse String.IsNullOrWhiteSpace(p.Nombre) Then Exit Sub
        Try
            p.SucursalId = SucursalId
            ' Null becomes empty and spaces are trimmed; per the column header, an empty list
            ' means the post serves every row.
            p.Servicios = If(p.Servicios, "").Trim()
            Dim eraNuevo = p.Id = 0
            p.Id = ClienteApi.TurnosGuardarPuesto(p)
            Aviso("Guardado.")
            If eraNuevo Then BeginInvoke(New MethodInvoker(AddressOf Recargar))
        Catch ex As Exception
            Falla(ex)
        End Try
    End Sub

    Private Sub GuardarBoton(i As Integer)
        Dim b = Fila(gridBotones, i, botones)
        If b Is Nothing OrElse String.IsNullOrWhiteSpace(b.Codigo) Then Exit Sub
        ' A button that takes a turn needs a row, and a button that calls needs a post; until that
        ' is set, the problem is shown in the status bar and the row is not saved.
        If b.Accion = "SACAR" AndAlso b.ServicioId = 0 Then
            Aviso("Falta decir de que fila saca turno este boton.") : Exit Sub
        End If
        If b.Accion = "LLAMAR" AndAlso b.PuestoId = 0 Then
            Aviso("Falta decir de que puesto llama este boton.") : Exit Sub
        End If
        Try
            Dim dto As New TurnoBotonDTO With {.Id = b.Id, .SucursalId = SucursalId, .Codigo = b.Codigo.Trim()}
            ' A blank name falls back to the button's code.
            dto.Nombre = If(String.IsNullOrWhiteSpace(b.Nombre), b.Codigo, b.Nombre)
            dto.Accion = b.Accion
            ' 0 ("-") goes back to the server as Nothing, and only positive ids are sent.
            dto.ServicioId = If(b.ServicioId > 0, CType(b.ServicioId, Integer?), Nothing)
            dto.PuestoId = If(b.PuestoId > 0, CType(b.PuestoId, Integer?), Nothing)
            dto.Activo = b.Activo
            Dim eraNuevo = b.Id = 0
            b.Id = ClienteApi.TurnosGuardarBoton(dto)
            Aviso("Guardado.")
            If eraNuevo Then BeginInvoke(New MethodInvoker(AddressOf Recargar))
        Catch ex As Exception
            Falla(ex)
        End Try
    End Sub

    Private Sub GuardarAnuncio(i As Integer)
        Dim a = Fila(gridAnuncios, i, anuncios)
        ' Ads are not checked for content; each row exit or Activo toggle resends the whole
        ' object.
        If a Is Nothing Then Exit Sub
        Try
            ClienteApi.TurnosGuardarPublicidad(a)
            Aviso("Guardado.")
        Catch ex As Exception
            Falla(ex)
        End Try
    End Sub

#End Region

#Region "Anuncios"

    Private Sub AgregarAnuncio(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Imagen o video del anuncio"
            dlg.Filter = "Imagenes y videos|*.jpg;*.jpeg;*.png;*.gif;*.webp;*.mp4;*.webm"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                Cursor = Cursors.WaitCursor
                ' The ad is titled with the file name without its extension; the server upload
                ' does the actual work.
                ClienteApi.TurnosSubirPublicidad(SucursalId, dlg.FileName, IO.Path.GetFileNameWithoutExtension(dlg.FileName), 10)
                ' Reloading shows the new ad with the fields the server filled, such as type and
                ' file.
                Recargar()
                Aviso("Anuncio agregado.")
            Catch ex As Exception
                ' Unlike Falla, a failed upload does not reload, because nothing on the form
                ' changed.
                MessageBox.Show(Me, ex.Message, "No se pudo subir el anuncio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
            End Try
        End Using
    End Sub

    Private Sub QuitarAnuncio(sender As Object, e As EventArgs)
        ' Needs a current row that points at a real list item; otherwise nothing happens.
        If gridAnuncios.CurrentRow Is Nothing OrElse gridAnuncios.CurrentRow.Index >= anuncios.Count Then Exit Sub
        Dim a = anuncios(gridAnuncios.CurrentRow.Index)
        ' The default button is No, so pressing Enter does not delete the ad and its file.
        If MessageBox.Show(Me, "¿Quitar el anuncio '" & a.Titulo & "'?" & vbCrLf & vbCrLf &
                           "Se borra tambien su archivo.", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        Try
            ClienteApi.TurnosQuitarPublicidad(a.Id)
            Recargar()
        Catch ex As Exception
            Falla(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Editable copy of a button for the grid, with ids as plain Integers where 0 means none. A row
    ''' created through the add row starts as an active SACAR button with empty code and name.
    ''' </summary>
    Private Class BotonFila
        Public Sub New()
            Codigo = ""
            Nombre = ""
            Accion = "SACAR"
            Activo = True
        End Sub

        Public Property Id As Integer
        Public Property Codigo As String
        Public Property Nombre As String
        Public Property Accion As String
        Public Property ServicioId As Integer
        Public Property PuestoId As Integer
        Public Property Activo As Boolean
    End Class

End Class

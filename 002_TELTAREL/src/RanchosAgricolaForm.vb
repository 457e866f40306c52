''' <summary>Catálogo de ranchos y sus sectores agrícolas.</summary>
Public Class RanchosAgricolaForm
    Inherits Form

    ''' <summary>
    ''' Rancho currently in the editor. Id 0 marks a new, unsaved one. Cargar uses its Id to
    ''' reselect the row after a reload, SugerirCodigo uses it to skip saved ranchos, and Guardar
    ''' uses it for the Id it sends.
    ''' </summary>
    Private actual As CultivoAgricolaPos.RanchoAgricolaDTO
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtNombre As New TextBox()
    Private ReadOnly txtCodigo As New TextBox() With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 10}
    Private ReadOnly numSuperficie As New NumericUpDown() With {.Maximum = 100000, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly numSectores As New NumericUpDown() With {.Maximum = 200, .DecimalPlaces = 0}
    Private ReadOnly txtEncargado As New TextBox()
    Private ReadOnly txtComentarios As New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .AutoSize = True}
    Private ReadOnly gridSectores As New DataGridView()
    Private ReadOnly lblInfo As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    ''' <summary>
    ''' True while the grid is being rebound, so the SelectionChanged events fired by replacing the
    ''' DataSource do not each trigger a server fetch in GridSeleccion.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Text = "Ranchos"
        Width = 1300 : Height = 820
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 600)
        ' Controls must exist before Cargar binds the grid. Limpiar runs last so the editor starts
        ' as a blank new rancho.
        Construir()
        Cargar()
        Limpiar()
        AddHandler grid.DataBindingComplete, Sub()
                                                 ' Runs after every rebinding, so the id column stays
                                                 ' hidden each time the list is reloaded.
                                                 If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
                                             End Sub
        CatalogoPanel.Aplicar(Me, grid, New String() {}).Sumar("superficie", "disponible")
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Fields sit in two columns at x 25 and 470, and y moves down by paso per row. The
        ' Comentarios row is 56 high, so that step is 70 instead of 38.
        Const margen As Integer = 25, dosColumnas As Integer = 470
        Dim y As Integer = 20, paso As Integer = 38
        AgregarCampo(Me, "Nombre", margen, y, txtNombre, 280, 24, 110, Nothing)
        AgregarCampo(Me, "Código", dosColumnas, y, txtCodigo, 80, 24, 120, Nothing)
        y += paso
        AgregarCampo(Me, "Superficie (ha)", margen, y, numSuperficie, 120, 24, 110, Nothing)
        AgregarCampo(Me, "Sectores", dosColumnas, y, numSectores, 80, 24, 120, Nothing)
        y += paso
        AgregarCampo(Me, "Encargado", margen, y, txtEncargado, 280, 24, 110, Nothing)
        chkActivo.Left = dosColumnas + 125
        chkActivo.Top = y + 3
        Controls.Add(chkActivo)
        y += paso
        AgregarCampo(Me, "Comentarios", margen, y, txtComentarios, 700, 56, 110, Nothing)
        y += 70
        ' Leaving the name field asks the server for a code, but only under the conditions checked
        ' in SugerirCodigo.
        AddHandler txtNombre.Leave, Sub() SugerirCodigo()

        Dim etiSectores As New Label() With {.Text = "Sectores (se generan solos y reparten la superficie; " &
                                                      "quitar uno con códigos de cultivo no se permite)",
                                              .AutoSize = True, .Left = margen, .Top = y,
                                              .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)}
        Controls.Add(etiSectores)
        y += 24
        gridSectores.SetBounds(margen, y, 700, 170)
        gridSectores.ReadOnly = True
        gridSectores.AllowUserToAddRows = False
        gridSectores.RowHeadersVisible = False
        gridSectores.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(gridSectores)
        lblInfo.Left = margen + 710 : lblInfo.Top = y
        Controls.Add(lblInfo)
        y += 182

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Width = 120, .Left = margen, .Top = y}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Width = 120, .Left = margen + 130, .Top = y}
        Controls.AddRange({btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()

        grid.SetBounds(25, y + 50, 1230, 300)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

#Region "Uso interno"

    Private Sub Cargar()
        ' Replacing the DataSource loses the current row, so the selected rancho's id is kept here
        ' and matched again after loading.
        Dim idSeleccionado = If(actual IsNot Nothing, actual.Id, 0)
        cargando = True
        Try
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/ranchos")
            Encabezado("codigo", "Código", 70)
            Encabezado("nombre", "Nombre", 240)
            Encabezado("superficie", "Superficie (ha)", 110)
            Encabezado("sectores", "Sectores", 80)
            Encabezado("disponible", "Disponible (ha)", 110)
            Encabezado("encargado", "Encargado", 200)
            Encabezado("activo", "Activo", 80)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Finally
            cargando = False
        End Try
        ' This runs after cargando is false, so setting CurrentCell fires GridSeleccion and
        ' refreshes the editor from the server. It relies on the list having id and nombre
        ' columns.
        If idSeleccionado > 0 Then
            For Each fila As DataGridViewRow In grid.Rows
                If CInt(fila.Cells("id").Value) = idSeleccionado Then
                    grid.CurrentCell = fila.Cells("nombre")
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Missing columns are skipped, so a list without one of these fields still loads.
    ''' </summary>
    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            ' The grid holds only summary columns. The full rancho, including its sector list,
            ' comes from a separate request by id. On failure the warning is shown and the editor
            ' keeps the previous rancho.
            Mostrar(ClienteApi.ApiGet(Of CultivoAgricolaPos.RanchoAgricolaDTO)("/api/agricola/ranchos/" & CInt(grid.CurrentRow.Cells("id").Value)))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(r As CultivoAgricolaPos.RanchoAgricolaDTO)
        actual = r
        txtNombre.Text = r.Nombre
        txtCodigo.Text = r.Codigo
        ' Values are clamped to the control's range. For example, 150000 ha displays as 100000,
        ' and a negative value displays as 0. Guardar compensates for the upper clamp.
        numSuperficie.Value = Math.Min(numSuperficie.Maximum, Math.Max(0D, r.Superficie))
        numSectores.Value = Math.Min(numSectores.Maximum, Math.Max(0, r.Sectores))
        txtEncargado.Text = r.Encargado
        txtComentarios.Text = r.Comentarios
        chkActivo.Checked = r.Activo
        ' A new table is built on every display. The Códigos de cultivo column shows each sector's
        ' Vueltas count.
        Dim sectores As New DataTable()
        sectores.Columns.Add("Sector")
        sectores.Columns.Add("Código")
        sectores.Columns.Add("Superficie (ha)", GetType(Decimal))
        sectores.Columns.Add("Disponible (ha)", GetType(Decimal))
        sectores.Columns.Add("Códigos de cultivo", GetType(Integer))
        For Each s In r.ListaSectores
            sectores.Rows.Add(s.Nombre, s.Codigo, s.Superficie, s.Disponible, s.Vueltas)
        Next
        gridSectores.DataSource = sectores
        ' A saved rancho (Id > 0) shows its available hectares out of its total. An unsaved one
        ' shows "Rancho nuevo".
        lblInfo.Text = If(r.Id > 0, "Disponible: " & FormatoPos.Cantidad(r.Disponible) & " ha de " & FormatoPos.Cantidad(r.Superficie), "Rancho nuevo")
    End Sub

    Private Sub Limpiar()
        ' The empty DTO has Id 0, which puts the editor in new-rancho mode, and it starts with
        ' Activo checked.
        Mostrar(New CultivoAgricolaPos.RanchoAgricolaDTO() With {.Activo = True})
        txtNombre.Focus()
    End Sub

    Private Sub SugerirCodigo()
        ' Suggestions are made only for a new rancho whose code is still blank and whose name is
        ' filled in. Any error is ignored and leaves the code empty for the user to type.
        If actual IsNot Nothing AndAlso actual.Id > 0 Then Return
        If txtCodigo.Text.Trim() <> "" OrElse txtNombre.Text.Trim() = "" Then Return
        Try
            ' The trimmed name is escaped so spaces and symbols survive in the query string.
            Dim r = ClienteApi.ApiGet(Of Dictionary(Of String, String))("/api/agricola/ranchos/sugerir?nombre=" &
                                                                        Uri.EscapeDataString(txtNombre.Text.Trim()))
            If r IsNot Nothing AndAlso r.ContainsKey("codigo") Then txtCodigo.Text = r("codigo")
        Catch
        End Try
    End Sub

    Private Sub Guardar()
        ' New and existing ranchos both go to the same POST, told apart by Id. For Superficie and
        ' Sectores, if the stored value exceeds the control maximum and the control still shows
        ' that maximum, the stored value is sent. For example, 150000 ha stays 150000 instead of
        ' shrinking to 100000. Any value the user changes below the maximum wins. Encargado and
        ' Comentarios are sent untrimmed.
        Dim r As New CultivoAgricolaPos.RanchoAgricolaDTO() With {
            .Id = If(actual Is Nothing, 0, actual.Id),
            .Nombre = txtNombre.Text.Trim(),
            .Codigo = txtCodigo.Text.Trim(),
            .Superficie = If(actual IsNot Nothing AndAlso actual.Superficie > numSuperficie.Maximum AndAlso numSuperficie.Value = numSuperficie.Maximum, actual.Superficie, numSuperficie.Value),
            .Sectores = If(actual IsNot Nothing AndAlso actual.Sectores > numSectores.Maximum AndAlso numSectores.Value = numSectores.Maximum, actual.Sectores, CInt(numSectores.Value)),
            .Encargado = txtEncargado.Text,
            .Comentarios = txtComentarios.Text,
            .Activo = chkActivo.Checked}
        Try
            ' The server's reply becomes actual, so a new rancho gets its Id and generated
            ' sectors. Cargar then reloads the list and reselects that rancho by this Id.
            Mostrar(ClienteApi.ApiPost(Of CultivoAgricolaPos.RanchoAgricolaDTO)("/api/agricola/ranchos", r))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#End Region

End Class

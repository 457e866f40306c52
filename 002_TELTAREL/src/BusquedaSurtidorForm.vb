' Full-window picker for surtidores that loads the list of one sucursal once, in the constructor,
' and filters that in-memory list on every text change. Pintar rebuilds a DataTable from the
' matching items and rebinds the grid each time. A tap, Enter or the keyboard's Enter picks the
' current row, fills SelectedSurtidorId and SelectedNombre and closes with OK, while the ✕ button
' or Esc closes without OK. If loading fails, an error is shown and the grid stays empty.
Imports System.Windows.Forms

''' <summary>
''' Búsqueda de surtidor a pantalla completa. Todo va adentro del form, con
''' teclado tactil para escribir en el touch y resultados que se filtran mientras
''' se escribe; cierra al elegir. filtroInicial preescribe el texto. La lista se
''' carga solo al abrir (CambiosEnVivo no aplica).
''' </summary>
Public Class BusquedaSurtidorForm
    Inherits Form

    Private ReadOnly txtBusqueda As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly teclado As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly sucursalId As Integer
    ''' <summary>
    ''' Full list returned by the service; it is replaced only by Cargar, and Pintar filters it
    ''' without changing it.
    ''' </summary>
    Private todos As New List(Of SurtidorDTO)

    Public Property SelectedSurtidorId As Integer
    Public Property SelectedNombre As String = ""

    Public Sub New(sucursalId As Integer, Optional filtroInicial As String = "")
        Me.sucursalId = sucursalId
        Text = "Buscar surtidor"
        Width = 720
        Height = 740
        StartPosition = FormStartPosition.CenterParent
        Construir()
        ' Setting Text raises TextChanged, so Pintar runs once with the list still empty; Cargar
        ' then repaints with the loaded data, already filtered by this initial text. Nothing
        ' becomes "".
        txtBusqueda.Text = If(filtroInicial, "")
        Cargar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar", .Left = 20, .Top = 18, .Width = 70,
            .Font = New Drawing.Font(Font, Drawing.FontStyle.Bold)})
        txtBusqueda.SetBounds(95, 15, 340, 30)
        txtBusqueda.Font = New Drawing.Font("Segoe UI", 12)
        Controls.Add(txtBusqueda)
        AddHandler txtBusqueda.TextChanged, Sub() Pintar()
        AddHandler txtBusqueda.KeyDown, Sub(s, e)
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                Seleccionar()
            End If
        End Sub

        grid.SetBounds(20, 58, 660, 300)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.RowTemplate.Height = 38
        grid.DefaultCellStyle.Font = New Drawing.Font("Segoe UI", 12)
        Controls.Add(grid)
        ' A single tap on any data row selects and closes immediately, with no separate confirm
        ' step.
        AddHandler grid.CellClick, Sub(s, e)
            If e.RowIndex >= 0 Then Seleccionar()
        End Sub
        AddHandler grid.KeyDown, Sub(s, e)
            If e.KeyCode = Keys.Enter Then Seleccionar()
        End Sub

        teclado.TextoAsociado = txtBusqueda
        teclado.SetBounds(20, 372, teclado.Width, teclado.Height)
        AddHandler teclado.EnterPresionado, AddressOf Seleccionar
        Controls.Add(teclado)

        Dim btn As New Button() With {.Text = "✕", .Width = 44, .Height = 44, .Left = 636, .Top = 12, .TabStop = False}
        Controls.Add(btn)
        btn.BringToFront()
        AddHandler btn.Click, Sub() Close()
        ' As CancelButton, Esc also triggers it, and the dialog ends with Cancel instead of OK, so
        ' the caller must not read the Selected* properties.
        CancelButton = btn

        ' Sizes the window to fit the keyboard with margins, overriding the Width and Height set
        ' in the constructor.
        ClientSize = New Drawing.Size(teclado.Right + 20, teclado.Bottom + 16)
    End Sub

    Private Sub Cargar()
        Try
            todos = ClienteApi.ObtenerSurtidores(sucursalId)
        Catch ex As Exception
            todos = New List(Of SurtidorDTO)
            MessageBox.Show("No se pudieron leer los surtidores: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        Dim t As String = txtBusqueda.Text.Trim()
        ' Case-insensitive substring match against name and code joined by a space; for example,
        ' "ana" matches the name "Juana", and text can span both fields, as "Pérez 07" does for
        ' the name "Pérez" with code "07...". Empty text shows the whole list.
        Dim sel = If(t = "", todos, todos.Where(Function(x) (x.Nombre & " " & x.Codigo).IndexOf(t, StringComparison.OrdinalIgnoreCase) >= 0).ToList())
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("codigo", GetType(String))
        dt.Columns.Add("nombre", GetType(String))
        dt.Columns.Add("sucursal", GetType(String))
        For Each x In sel
            ' The sucursal column shows "Todas" for all-branch access, "(sin asignar)" when the
            ' branch name is empty, and the branch name otherwise.
            dt.Rows.Add(x.Id, x.Codigo, x.Nombre,
                If(x.AccesoTodasSucursales, "Todas",
                If(x.SucursalNombre = "", "(sin asignar)", x.SucursalNombre)))
        Next
        grid.DataSource = dt
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("codigo") Then grid.Columns("codigo").HeaderText = "Clave"
        If grid.Columns.Contains("nombre") Then grid.Columns("nombre").HeaderText = "Nombre"
        If grid.Columns.Contains("sucursal") Then grid.Columns("sucursal").HeaderText = "Sucursal"
    End Sub

    Private Sub Seleccionar()
        ' With no current row, no "id" column, or an empty id, nothing happens and the form stays
        ' open.
        If grid.CurrentRow IsNot Nothing AndAlso grid.CurrentRow.Index >= 0 AndAlso
            grid.Columns.Contains("id") Then
            Dim v = grid.CurrentRow.Cells("id").Value
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                SelectedSurtidorId = Convert.ToInt32(v)
                SelectedNombre = Convert.ToString(grid.CurrentRow.Cells("nombre").Value)
                DialogResult = DialogResult.OK
                Close()
            End If
        End If
    End Sub
End Class

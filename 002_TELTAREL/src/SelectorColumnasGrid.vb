''' <summary>
''' Las columnas de una rejilla que el usuario puede ver u ocultar. Cada pantalla declara sus
''' columnas (titulo, ancho y si se ven de entrada); clic derecho en los encabezados abre la
''' lista para elegir. Lo que elige cada usuario se guarda en el servidor por rejilla
''' (/api/usuario/columnas): ocultas, mostradas, orden y anchos.
''' </summary>
Public Module SelectorColumnasGrid

    Public Class ColumnaRejilla
        Public Property Nombre As String = ""
        Public Property Titulo As String = ""
        Public Property Ancho As Integer
        ''' <summary>Se ve de entrada; si no, es opcional y el usuario la muestra.</summary>
        Public Property Visible As Boolean = True

        Public Sub New()
        End Sub

        Public Sub New(nombre As String, titulo As String, ancho As Integer, visible As Boolean)
            Me.Nombre = nombre
            Me.Titulo = titulo
            Me.Ancho = ancho
            Me.Visible = visible
        End Sub
    End Class

    Private Class Declaracion
        Public Columnas As New List(Of ColumnaRejilla)
        Public NuncaOfrecer As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Aplicando As Boolean
        Public AnchosCambiados As Boolean
    End Class

    Private ReadOnly _declaradas As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, Declaracion)
    ''' <summary>Las preferencias del usuario de la sesion, por clave de rejilla.</summary>
    Private _preferencias As Dictionary(Of String, ColumnasUsuarioDTO)
    Private _preferenciasDe As Integer = -1

    Public Function ColumnaVisible(nombre As String, titulo As String, ancho As Integer) As ColumnaRejilla
        Return New ColumnaRejilla(nombre, titulo, ancho, True)
    End Function

    Public Function ColumnaOpcional(nombre As String, titulo As String, ancho As Integer) As ColumnaRejilla
        Return New ColumnaRejilla(nombre, titulo, ancho, False)
    End Function

    ''' <summary>
    ''' Declara las columnas de la rejilla. Se aplican ahora y cada vez que la rejilla se vuelve a
    ''' llenar; una columna declarada que aun no existe se aplica cuando llegue.
    ''' </summary>
    Public Sub Declarar(grid As DataGridView, ParamArray columnas As ColumnaRejilla())
        Dim d As Declaracion = Nothing
        If Not _declaradas.TryGetValue(grid, d) Then
            d = New Declaracion()
            _declaradas.Add(grid, d)
            AddHandler grid.DataBindingComplete, Sub() Aplicar(grid)
            AddHandler grid.ColumnHeaderMouseClick, AddressOf ClicEncabezado
            AddHandler grid.ColumnWidthChanged, Sub() If Not d.Aplicando Then d.AnchosCambiados = True
            AddHandler grid.ColumnDisplayIndexChanged, Sub() If Not d.Aplicando Then d.AnchosCambiados = True
            ' Al cerrar la pantalla (la rejilla aun esta en ella) se guardan anchos y orden.
            AddHandler grid.HandleDestroyed, Sub() If d.AnchosCambiados AndAlso Not grid.RecreatingHandle Then Guardar(grid, d)
        End If
        d.Columnas = (If(columnas, New ColumnaRejilla() {})).Where(Function(c) c IsNot Nothing).ToList()
        Aplicar(grid)
    End Sub

    ''' <summary>Columnas internas de la tabla que nunca aparecen en la lista para elegir.</summary>
    Public Sub NuncaOfrecer(grid As DataGridView, nombres As IEnumerable(Of String))
        Dim d As Declaracion = Nothing
        If Not _declaradas.TryGetValue(grid, d) Then
            Declarar(grid)
            _declaradas.TryGetValue(grid, d)
        End If
        For Each n In If(nombres, Enumerable.Empty(Of String)())
            d.NuncaOfrecer.Add(n)
            If grid.Columns.Contains(n) Then grid.Columns(n).Visible = False
        Next
    End Sub

    ''' <summary>Una sola columna interna (algunas pantallas la nombran sola).</summary>
    Public Sub NuncaOfrecer(grid As DataGridView, nombre As String)
        NuncaOfrecer(grid, {nombre})
    End Sub

    ''' <summary>La clave de la rejilla: la pantalla y el nombre (o el lugar) de la rejilla en ella.</summary>
    Private Function Clave(grid As DataGridView) As String
        Dim f = grid.FindForm()
        If f Is Nothing Then Return ""
        Dim nombre = grid.Name
        If String.IsNullOrEmpty(nombre) Then
            Dim todas As New List(Of DataGridView)
            Juntar(f, todas)
            nombre = "grid" & todas.IndexOf(grid)
        End If
        Return f.GetType().Name & "/" & nombre
    End Function

    Private Sub Juntar(c As Control, lista As List(Of DataGridView))
        For Each h As Control In c.Controls
            If TypeOf h Is DataGridView Then lista.Add(DirectCast(h, DataGridView))
            Juntar(h, lista)
        Next
    End Sub

    Private Function Preferencia(clave As String) As ColumnasUsuarioDTO
        If clave = "" Then Return Nothing
        If _preferencias Is Nothing OrElse _preferenciasDe <> Sesion.UsuarioActualID Then
            _preferencias = New Dictionary(Of String, ColumnasUsuarioDTO)(StringComparer.OrdinalIgnoreCase)
            _preferenciasDe = Sesion.UsuarioActualID
            Try
                For Each p In ClienteApi.ObtenerColumnasUsuario()
                    _preferencias(p.Clave) = p
                Next
            Catch
                ' Sin servidor se ven las columnas como las declaro la pantalla.
            End Try
        End If
        Dim r As ColumnasUsuarioDTO = Nothing
        _preferencias.TryGetValue(clave, r)
        Return r
    End Function

    Private Sub Aplicar(grid As DataGridView)
        Dim d As Declaracion = Nothing
        If Not _declaradas.TryGetValue(grid, d) OrElse d.Aplicando Then Return
        d.Aplicando = True
        Try
            Dim p = Preferencia(Clave(grid))
            For Each c In d.Columnas
                If Not grid.Columns.Contains(c.Nombre) Then Continue For
                Dim col = grid.Columns(c.Nombre)
                col.HeaderText = c.Titulo
                If c.Ancho > 0 Then col.Width = c.Ancho
                Dim visible = c.Visible
                If p IsNot Nothing Then
                    If p.Ocultas.Contains(c.Nombre, StringComparer.OrdinalIgnoreCase) Then visible = False
                    If p.Mostradas.Contains(c.Nombre, StringComparer.OrdinalIgnoreCase) Then visible = True
                    Dim ancho = p.Anchos.FirstOrDefault(Function(a) a.StartsWith(c.Nombre & ":", StringComparison.OrdinalIgnoreCase))
                    Dim n As Integer
                    If ancho IsNot Nothing AndAlso Integer.TryParse(ancho.Substring(c.Nombre.Length + 1), n) AndAlso n > 0 Then col.Width = n
                End If
                col.Visible = visible AndAlso Not d.NuncaOfrecer.Contains(c.Nombre)
            Next
            For Each n In d.NuncaOfrecer
                If grid.Columns.Contains(n) Then grid.Columns(n).Visible = False
            Next
            If p IsNot Nothing Then
                Dim i = 0
                For Each nombre In p.Orden
                    If grid.Columns.Contains(nombre) AndAlso i < grid.Columns.Count Then
                        grid.Columns(nombre).DisplayIndex = i
                        i += 1
                    End If
                Next
            End If
        Finally
            d.Aplicando = False
        End Try
    End Sub

    Private Sub ClicEncabezado(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        Dim grid = DirectCast(sender, DataGridView)
        Dim d As Declaracion = Nothing
        If Not _declaradas.TryGetValue(grid, d) Then Return
        Dim menu As New ContextMenuStrip()
        For Each c In d.Columnas
            If d.NuncaOfrecer.Contains(c.Nombre) OrElse Not grid.Columns.Contains(c.Nombre) Then Continue For
            Dim col = grid.Columns(c.Nombre)
            Dim item As New ToolStripMenuItem(c.Titulo) With {.Checked = col.Visible, .CheckOnClick = True}
            AddHandler item.CheckedChanged, Sub()
                                                col.Visible = item.Checked
                                                Guardar(grid, d)
                                            End Sub
            menu.Items.Add(item)
        Next
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Columnas como vienen", Nothing, Sub()
                                                           Restablecer(grid, d)
                                                       End Sub)
        menu.Show(grid, grid.PointToClient(Cursor.Position))
    End Sub

    Private Sub Restablecer(grid As DataGridView, d As Declaracion)
        Dim clave = SelectorColumnasGrid.Clave(grid)
        Dim vacia As New ColumnasUsuarioDTO With {.Clave = clave}
        If _preferencias IsNot Nothing AndAlso clave <> "" Then _preferencias(clave) = vacia
        Aplicar(grid)
        Try
            ClienteApi.GuardarColumnasUsuario(vacia)
        Catch
        End Try
    End Sub

    ''' <summary>Guarda lo que el usuario dejo: que se ve, que no, el orden y los anchos.</summary>
    Private Sub Guardar(grid As DataGridView, d As Declaracion)
        Dim clave = SelectorColumnasGrid.Clave(grid)
        If clave = "" Then Return
        Dim dto As New ColumnasUsuarioDTO With {.Clave = clave}
        For Each c In d.Columnas
            If Not grid.Columns.Contains(c.Nombre) Then Continue For
            Dim col = grid.Columns(c.Nombre)
            If c.Visible AndAlso Not col.Visible Then dto.Ocultas.Add(c.Nombre)
            If Not c.Visible AndAlso col.Visible Then dto.Mostradas.Add(c.Nombre)
            dto.Anchos.Add(c.Nombre & ":" & col.Width)
        Next
        dto.Orden = grid.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(c) c.DisplayIndex).Select(Function(c) c.Name).ToList()
        If _preferencias IsNot Nothing Then _preferencias(clave) = dto
        d.AnchosCambiados = False
        Try
            ClienteApi.GuardarColumnasUsuario(dto)
        Catch
            ' Sin servidor la eleccion vale mientras dure la sesion.
        End Try
    End Sub

End Module

''' <summary>
''' El catalogo de las opciones del menu principal: cada opcion se registra con su llave de
''' permiso (y sufijo, "permiso#sufijo", donde varias comparten permiso), su texto y el lugar
''' donde cuelga. De aqui leen la barra de accesos, los escritorios y el elegidor de accesos.
''' Tambien guarda que modulos licenciados pide cada permiso y cada grupo del menu.
''' </summary>
Public Module MenuCatalogo

    Private ReadOnly _entradas As New Dictionary(Of String, EntradaMenu)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>El menu (o submenu) donde cuelga cada opcion.</summary>
    Private ReadOnly _menus As New Dictionary(Of String, ToolStripMenuItem)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _alias As New Dictionary(Of String, (Texto As String, Destino As String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _licenciaPermiso As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _licenciaMenu As New Dictionary(Of ToolStripMenuItem, String())
    Private ReadOnly _padres As New Dictionary(Of ToolStripMenuItem, ToolStripMenuItem)
    Private ReadOnly _ordenBarra As New List(Of String)

    ''' <summary>Vacia el catalogo: cada construccion del menu principal lo llena de nuevo.</summary>
    Public Sub Reiniciar()
        _entradas.Clear()
        _menus.Clear()
        _alias.Clear()
        _licenciaPermiso.Clear()
        _licenciaMenu.Clear()
        _padres.Clear()
        _ordenBarra.Clear()
    End Sub

    Private Function Llave(permiso As String, sufijo As String) As String
        Return If(String.IsNullOrEmpty(sufijo), permiso, permiso & "#" & sufijo)
    End Function

    ''' <summary>El permiso solo existe si esta licenciado alguno de estos modulos.</summary>
    Public Sub RegistrarLicenciaPermiso(permiso As String, modulos As String())
        _licenciaPermiso(permiso) = If(modulos, New String() {})
    End Sub

    ''' <summary>El grupo del menu solo se muestra si esta licenciado alguno de estos modulos.</summary>
    Public Sub RegistrarLicencia(menu As ToolStripMenuItem, modulos As IEnumerable(Of String))
        _licenciaMenu(menu) = If(modulos, Enumerable.Empty(Of String)()).ToArray()
    End Sub

    ''' <summary>
    ''' Sin regla, o con alguno de sus modulos licenciado. La regla de "permiso#sufijo" manda
    ''' sobre la del permiso solo.
    ''' </summary>
    Public Function PermisoLicenciado(permiso As String, sufijo As String) As Boolean
        Dim modulos As String() = Nothing
        If Not _licenciaPermiso.TryGetValue(Llave(permiso, sufijo), modulos) AndAlso
           Not _licenciaPermiso.TryGetValue(If(permiso, ""), modulos) Then Return True
        Return modulos.Length = 0 OrElse modulos.Any(Function(m) Sesion.ModuloLicenciado(m))
    End Function

    ''' <summary>Sin regla de licencia, o con alguno de sus modulos licenciado.</summary>
    Public Function MenuLicenciado(menu As ToolStripMenuItem) As Boolean
        Dim modulos As String() = Nothing
        If Not _licenciaMenu.TryGetValue(menu, modulos) OrElse modulos.Length = 0 Then Return True
        Return modulos.Any(Function(m) Sesion.ModuloLicenciado(m))
    End Function

    ''' <summary>Una opcion del menu: su llave, su texto y el item que la abre.</summary>
    Public Sub Registrar(menu As ToolStripMenuItem, texto As String, permiso As String, sufijo As String, destino As ToolStripMenuItem)
        Dim clave = Llave(permiso, sufijo)
        ' La primera vez que aparece una llave es la que cuenta para la barra y los escritorios.
        If _entradas.ContainsKey(clave) Then Return
        _entradas(clave) = New EntradaMenu With {.Permiso = clave, .Texto = texto, .Destino = destino}
        _menus(clave) = menu
    End Sub

    ''' <summary>Registra una opcion que no cuelga como item comun (su submenu lo arma otro).</summary>
    Public Sub RegistrarItem(menu As ToolStripMenuItem, texto As String, permiso As String)
        Registrar(menu, texto, permiso, "", Nothing)
    End Sub

    ''' <summary>El submenu cuelga de este padre (para la ubicacion de sus opciones).</summary>
    Public Sub RegistrarSubmenu(padre As ToolStripMenuItem, submenu As ToolStripMenuItem)
        _padres(submenu) = padre
    End Sub

    ''' <summary>Un acceso rapido ("acc:...") con su texto, que abre la opcion de otra llave.</summary>
    Public Sub RegistrarAlias(clave As String, texto As String, destino As String)
        _alias(clave) = (texto, destino)
    End Sub

    ''' <summary>El orden de los grupos en la barra de menus.</summary>
    Public Sub RegistrarOrdenBarra(familias As IEnumerable(Of ToolStripItem))
        _ordenBarra.Clear()
        For Each f In familias
            _ordenBarra.Add(f.Text)
        Next
    End Sub

    ''' <summary>El lugar del grupo en la barra; los que no estan van al final.</summary>
    Public Function OrdenMenu(menuSuperior As String) As Integer
        Dim i = _ordenBarra.FindIndex(Function(s) String.Equals(s, menuSuperior, StringComparison.OrdinalIgnoreCase))
        Return If(i < 0, Integer.MaxValue, i)
    End Function

    ''' <summary>La opcion de la llave (o de la llave a la que apunta el alias), o Nothing.</summary>
    Public Function Buscar(clave As String) As EntradaMenu
        Dim a As (Texto As String, Destino As String) = Nothing
        If _alias.TryGetValue(If(clave, ""), a) Then
            Dim destino = Buscar(a.Destino)
            If destino Is Nothing Then Return Nothing
            Return New EntradaMenu With {.Permiso = clave, .Texto = a.Texto, .Destino = destino.Destino}
        End If
        Dim e As EntradaMenu = Nothing
        _entradas.TryGetValue(If(clave, ""), e)
        Return e
    End Function

    ''' <summary>Las opciones que este usuario puede abrir (colgadas en el menu).</summary>
    Public Function Disponibles() As List(Of EntradaMenu)
        Return _entradas.Values.Where(Function(e) e.Destino IsNot Nothing).ToList()
    End Function

    ''' <summary>Donde cuelga la opcion: el grupo de la barra, el submenu y la ruta completa.</summary>
    Public Function Ubicacion(clave As String) As UbicacionMenu
        Dim e = Buscar(clave)
        If e Is Nothing Then Return Nothing
        Dim a As (Texto As String, Destino As String) = Nothing
        Dim propia = If(_alias.TryGetValue(If(clave, ""), a), a.Destino, clave)
        Dim menu As ToolStripMenuItem = Nothing
        If Not _menus.TryGetValue(propia, menu) OrElse menu Is Nothing Then Return New UbicacionMenu With {.Texto = e.Texto, .Ruta = e.Texto}
        ' Del menu hacia arriba: los padres registrados, o el item que lo contiene.
        Dim cadena As New List(Of String)
        Dim actual = menu
        While actual IsNot Nothing
            cadena.Insert(0, actual.Text)
            Dim padre As ToolStripMenuItem = Nothing
            If Not _padres.TryGetValue(actual, padre) Then padre = TryCast(actual.OwnerItem, ToolStripMenuItem)
            actual = padre
        End While
        Return New UbicacionMenu With {
            .MenuSuperior = cadena(0),
            .Submenu = If(cadena.Count > 1, cadena(cadena.Count - 1), ""),
            .Texto = e.Texto,
            .Ruta = String.Join(" > ", cadena) & " > " & e.Texto}
    End Function

End Module

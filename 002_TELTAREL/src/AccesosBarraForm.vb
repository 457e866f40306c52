''' <summary>Acomoda la barra de accesos de cada escritorio. El usuario escoge un escritorio; mueve, quita o agrega
''' los accesos (las pantallas se muestran por modulo) y sube o baja el escritorio en el selector. Cada cambio se
''' guarda al instante en el servidor.</summary>
Public Class AccesosBarraForm
    Inherits Form

    Private ReadOnly lstEscritorios As New ListBox()
    ''' <summary>
    ''' Holds ItemAcceso entries. Their order is what MoverAcceso saves as Orden, and their Permiso
    ''' values are what LlenarDisponibles leaves out of the tree.
    ''' </summary>
    Private ReadOnly lstBarra As New ListBox()
    ''' <summary>
    ''' Top nodes are menu groups with no Tag. Only leaf nodes carry a permission in Tag, which is
    ''' how ActualizarBotones and AgregarSeleccionado tell a screen apart from a group.
    ''' </summary>
    Private ReadOnly arbolDisponibles As New TreeView()
    Private ReadOnly btnIzquierda As New Button() With {.Text = "◀  Izquierda", .Enabled = False}
    Private ReadOnly btnDerecha As New Button() With {.Text = "Derecha  ▶", .Enabled = False}
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar de la barra", .Enabled = False}
    Private ReadOnly btnAgregar As New Button() With {.Text = "◀  Agregar a la barra", .Enabled = False}
    Private ReadOnly btnSubirEsc As New Button() With {.Text = "▲", .Enabled = False}
    Private ReadOnly btnBajarEsc As New Button() With {.Text = "▼", .Enabled = False}
    Private ReadOnly lblAyuda As New Label()
    ''' <summary>
    ''' Filled by Cargar from the server, or left as an empty list when that read fails. Every
    ''' change looks up its entry here through Preferencia.
    ''' </summary>
    Private preferencias As List(Of AccesosUsuarioDTO)

    Public Sub New()
        Text = "Accesos de la barra"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(1140, 580)
        MinimumSize = New Size(1000, 540)
        ' Construir must run before Cargar, because Cargar fills the lists and tree that Construir
        ' creates.
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        lblAyuda.SetBounds(16, 12, 1100, 34)
        lblAyuda.Text = "Elige un escritorio y a media pantalla veras su barra tal como se ve arriba. Selecciona un acceso para moverlo a la izquierda o a la derecha, o quitarlo. A la derecha estan las pantallas que puedes agregar, agrupadas por modulo. Lo que cambies se guarda solo."
        lblAyuda.ForeColor = Color.DimGray
        lblAyuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblAyuda)

        '  escritorios
        Dim gbEsc As New GroupBox() With {.Text = "Escritorios", .Left = 16, .Top = 52, .Width = 280, .Height = 440, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom}
        Controls.Add(gbEsc)
        lstEscritorios.SetBounds(12, 26, 256, 356)
        lstEscritorios.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        gbEsc.Controls.Add(lstEscritorios)
        ' Any change of desk, including the ones LlenarEscritorios causes by setting
        ' SelectedIndex, refills the bar and the tree.
        AddHandler lstEscritorios.SelectedIndexChanged, Sub() CambioDeEscritorio()
        btnSubirEsc.SetBounds(12, 392, 40, 30)
        btnSubirEsc.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        gbEsc.Controls.Add(btnSubirEsc)
        AddHandler btnSubirEsc.Click, Sub() MoverEscritorio(haciaAbajo:=False)
        btnBajarEsc.SetBounds(58, 392, 40, 30)
        btnBajarEsc.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        gbEsc.Controls.Add(btnBajarEsc)
        AddHandler btnBajarEsc.Click, Sub() MoverEscritorio(haciaAbajo:=True)
        Dim lblEsc As New Label() With {.Text = "Su lugar en el selector", .Left = 104, .Top = 398, .Width = 170, .ForeColor = Color.DimGray, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        gbEsc.Controls.Add(lblEsc)

        ' ── barra del escritorio
        Dim gbBarra As New GroupBox() With {.Text = "La barra de ese escritorio", .Left = 308, .Top = 52, .Width = 390, .Height = 440, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom}
        Controls.Add(gbBarra)
        lstBarra.SetBounds(12, 26, 366, 314)
        lstBarra.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        gbBarra.Controls.Add(lstBarra)
        ' Selecting an access only changes which move and remove buttons are enabled.
        AddHandler lstBarra.SelectedIndexChanged, Sub() ActualizarBotones()
        btnIzquierda.SetBounds(12, 350, 120, 30)
        btnIzquierda.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        gbBarra.Controls.Add(btnIzquierda)
        AddHandler btnIzquierda.Click, Sub() MoverAcceso(haciaLaDerecha:=False)
        btnDerecha.SetBounds(140, 350, 120, 30)
        btnDerecha.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        gbBarra.Controls.Add(btnDerecha)
        AddHandler btnDerecha.Click, Sub() MoverAcceso(haciaLaDerecha:=True)
        btnQuitar.SetBounds(12, 390, 160, 30)
        btnQuitar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        gbBarra.Controls.Add(btnQuitar)
        AddHandler btnQuitar.Click, Sub() QuitarSeleccionado()

        ' ── Pantallas que puedes agregar (todo el sistema, por modulo)
        Dim gbDisp As New GroupBox() With {.Text = "Pantallas que puedes agregar", .Left = 710, .Top = 52, .Width = 410, .Height = 440, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.Add(gbDisp)
        arbolDisponibles.SetBounds(12, 26, 386, 314)
        arbolDisponibles.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ' Keeps the chosen screen highlighted while focus moves to the add button.
        arbolDisponibles.HideSelection = False
        gbDisp.Controls.Add(arbolDisponibles)
        AddHandler arbolDisponibles.AfterSelect, Sub() ActualizarBotones()
        btnAgregar.SetBounds(12, 350, 180, 30)
        btnAgregar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        gbDisp.Controls.Add(btnAgregar)
        AddHandler btnAgregar.Click, Sub() AgregarSeleccionado()

        ' ── acciones del pie
        Dim btnRestaurar As New Button() With {.Text = "Restaurar como venia", .Width = 190, .Height = 32, .Left = 16, .Top = 506, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        Controls.Add(btnRestaurar)
        AddHandler btnRestaurar.Click, Sub() Restaurar()
        ' Left is worked out from the starting width, 1140 - 136 = 1004. The right anchor then
        ' keeps the button at the corner on resize. DialogResult.OK lets the button close the form
        ' when it is shown as a dialog.
        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Width = 120, .Height = 32, .Left = ClientSize.Width - 136, .Top = 506, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.OK}
        Controls.Add(btnCerrar)
        AcceptButton = btnCerrar
    End Sub

    '  Carga
    Private Sub Cargar()
        Try
            preferencias = ClienteApi.ObtenerAccesosUsuario()
        Catch ex As Exception
            '  Sin conexion mostramos lo de fabrica
            preferencias = New List(Of AccesosUsuarioDTO)()
            MessageBox.Show("No se pudo leer como tienes acomodada la barra: " & ex.Message & Environment.NewLine & "Se muestra como viene de fabrica.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        LlenarEscritorios()
    End Sub

    '  La lista de escritorios en el orden guardado; se conserva el que estaba elegido.
    Private Sub LlenarEscritorios()
        ' Read before Clear, because clearing the items drops the selection.
        Dim elegido As String = EscritorioElegido()
        lstEscritorios.Items.Clear()
        ' The empty code stands for the whole system. Preferencia, Listar and EscritorioElegido
        ' all use "" for this entry.
        lstEscritorios.Items.Add(New ItemEscritorio() With {.Codigo = "", .Nombre = "Todo el sistema"})
        ' The order of the desks comes from the Orden of the special "__escritorios__" preference.
        For Each esc As EscritoriosDeTrabajo.Escritorio In AccesosBarra.Escritorios(Preferencia("__escritorios__").Orden)
            lstEscritorios.Items.Add(New ItemEscritorio() With {.Codigo = esc.Codigo, .Nombre = esc.Nombre})
        Next
        ' Index 0 is the fallback when the previous code is not found. Setting SelectedIndex
        ' raises SelectedIndexChanged, which refills the bar for that desk.
        lstEscritorios.SelectedIndex = 0
        For i As Integer = 0 To lstEscritorios.Items.Count - 1
            If String.Equals(CType(lstEscritorios.Items(i), ItemEscritorio).Codigo, elegido, StringComparison.OrdinalIgnoreCase) Then
                lstEscritorios.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    ' La preferencia de un escritorio dentro de lo que se leyo del servidor.
    Private Function Preferencia(escritorio As String) As AccesosUsuarioDTO
        Return AccesosBarra.Preferencia(preferencias, escritorio)
    End Function

    '  El escritorio seleccionado en la lista; en blanco cuando es "Todo el sistema".
    Private Function EscritorioElegido() As String
        Dim item = TryCast(lstEscritorios.SelectedItem, ItemEscritorio)
        ' Also returns "" when nothing is selected, so that case is treated like the whole system.
        Return If(item IsNot Nothing, item.Codigo, "")
    End Function

    Private Sub CambioDeEscritorio()
        ' The order matters: LlenarDisponibles builds its exclusion list from the items
        ' LlenarBarra just put in lstBarra.
        LlenarBarra()
        LlenarDisponibles()
        ActualizarBotones()
    End Sub

    '  Los accesos de la barra del escritorio elegido, conservando la seleccion.
    Private Sub LlenarBarra()
        ' Kept so the same access, matched by permission and ignoring case, can be selected again
        ' after the refill. If it is no longer on the bar, nothing ends up selected.
        Dim preselec = TryCast(lstBarra.SelectedItem, ItemAcceso)
        lstBarra.Items.Clear()
        ' Each tuple from Listar is (permission, visible text) for the chosen desk and its
        ' preference.
        For Each ac In AccesosBarra.Listar(EscritorioElegido(), Preferencia(EscritorioElegido()))
            lstBarra.Items.Add(New ItemAcceso() With {.Permiso = ac.Item1, .Texto = ac.Item2})
        Next
        If preselec IsNot Nothing Then
            For i As Integer = 0 To lstBarra.Items.Count - 1
                If String.Equals(CType(lstBarra.Items(i), ItemAcceso).Permiso, preselec.Permiso, StringComparison.OrdinalIgnoreCase) Then
                    lstBarra.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
    End Sub

    '  Lo que se puede agregar son las pantallas del programa que no esten ahora en la barra del escritorio; se acomodan igual que en el menu.
    Private Sub LlenarDisponibles()
        ' BeginUpdate and EndUpdate stop the tree repainting while it is rebuilt.
        arbolDisponibles.BeginUpdate()
        arbolDisponibles.Nodes.Clear()
        Dim enBarra As List(Of String) = lstBarra.Items.Cast(Of ItemAcceso)().Select(Function(x) x.Permiso).ToList()
        ' Drops screens already on the bar. It then attaches each screen's menu location and
        ' groups by top menu, using "Otros" when the location is missing or its top menu is blank.
        ' Groups are ordered by MenuCatalogo.OrdenMenu, then by name.
        Dim disponibles = MenuCatalogo.Disponibles().Where(Function(e) Not enBarra.Any(Function(p) String.Equals(p, e.Permiso, StringComparison.OrdinalIgnoreCase))) _
            .Select(Function(e) New With {.Entrada = e, .Ubi = MenuCatalogo.Ubicacion(e.Permiso)}) _
            .GroupBy(Function(x) If(x.Ubi IsNot Nothing AndAlso If(x.Ubi.MenuSuperior, "") <> "", x.Ubi.MenuSuperior, "Otros")) _
            .OrderBy(Function(g) MenuCatalogo.OrdenMenu(g.Key)).ThenBy(Function(g) g.Key, StringComparer.CurrentCultureIgnoreCase)
        For Each g In disponibles
            Dim nodo As New TreeNode(g.Key)
            ' Screens inside a group are sorted by their visible text. Tag keeps the permission
            ' that AgregarSeleccionado reads.
            For Each e In g.OrderBy(Function(x) x.Entrada.Texto, StringComparer.CurrentCultureIgnoreCase)
                nodo.Nodes.Add(New TreeNode(e.Entrada.Texto) With {.Tag = e.Entrada.Permiso})
            Next
            If nodo.Nodes.Count > 0 Then arbolDisponibles.Nodes.Add(nodo)
        Next
        arbolDisponibles.EndUpdate()
    End Sub

    Private Sub ActualizarBotones()
        Dim n As Integer = lstBarra.SelectedIndex
        ' With four accesses: n = 0 enables only Derecha, n = 3 enables only Izquierda, and n = -1
        ' (nothing selected) enables none.
        btnIzquierda.Enabled = n > 0
        btnDerecha.Enabled = n >= 0 AndAlso n < lstBarra.Items.Count - 1
        btnQuitar.Enabled = n >= 0
        Dim nodo As TreeNode = arbolDisponibles.SelectedNode
        ' Group nodes have no Tag, so picking one leaves Agregar disabled.
        btnAgregar.Enabled = nodo IsNot Nothing AndAlso nodo.Tag IsNot Nothing
        Dim nEsc As Integer = lstEscritorios.SelectedIndex
        '  el indice 0 es "Todo el sistema", que se queda clavado
        btnSubirEsc.Enabled = nEsc > 1
        ' With three desks (four items), index 1 can only go down, index 3 can only go up, and
        ' index 0 can do neither.
        btnBajarEsc.Enabled = nEsc > 0 AndAlso nEsc < lstEscritorios.Items.Count - 1
    End Sub

    ' Acomodos: se guardan al instante
    Private Sub Guardar(pref As AccesosUsuarioDTO)
        Try
            ' A failed save only shows a warning. Callers carry on and refill the lists either
            ' way.
            ClienteApi.GuardarAccesosUsuario(pref)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar el acomodo de la barra: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Mueve el acceso seleccionado un lugar a la izquierda o a la derecha en la barra del escritorio seleccionado.
    Private Sub MoverAcceso(haciaLaDerecha As Boolean)
        Dim n As Integer = lstBarra.SelectedIndex
        If n < 0 Then Return
        ' Example: bar A, B, C with B selected (n = 1), moved right. destino is 2. Removing B
        ' gives A, C; inserting it at 2 gives A, C, B.
        Dim destino As Integer = If(haciaLaDerecha, n + 1, n - 1)
        If destino < 0 OrElse destino >= lstBarra.Items.Count Then Return
        ' The whole visible bar is saved as Orden, not just the moved entry.
        Dim orden = lstBarra.Items.Cast(Of ItemAcceso)().Select(Function(x) x.Permiso).ToList()
        Dim item = orden(n)
        orden.RemoveAt(n)
        orden.Insert(destino, item)
        Dim pref As AccesosUsuarioDTO = Preferencia(EscritorioElegido())
        pref.Orden = orden
        Guardar(pref)
        LlenarBarra()
        ' Selects destino again after the refill, so repeated clicks keep moving the same access.
        lstBarra.SelectedIndex = destino
        ActualizarBotones()
    End Sub

    ' Quitar un acceso: se saca de los agregados y se anota como quitado.
    Private Sub QuitarSeleccionado()
        Dim item = TryCast(lstBarra.SelectedItem, ItemAcceso)
        If item Is Nothing Then Return
        Dim pref As AccesosUsuarioDTO = Preferencia(EscritorioElegido())
        ' Takes the permission out of Agregados and adds it once to Quitados, ignoring case, so
        ' afterwards it appears only in Quitados.
        pref.Agregados.RemoveAll(Function(a) String.Equals(a, item.Permiso, StringComparison.OrdinalIgnoreCase))
        If Not pref.Quitados.Any(Function(q) String.Equals(q, item.Permiso, StringComparison.OrdinalIgnoreCase)) Then
            pref.Quitados.Add(item.Permiso)
        End If
        Guardar(pref)
        ' A full refresh, so the tree is rebuilt against the new bar contents.
        CambioDeEscritorio()
    End Sub

    Private Sub AgregarSeleccionado()
        Dim nodo As TreeNode = arbolDisponibles.SelectedNode
        If nodo Is Nothing OrElse nodo.Tag Is Nothing Then Return
        Dim permiso As String = Convert.ToString(nodo.Tag)
        Dim pref As AccesosUsuarioDTO = Preferencia(EscritorioElegido())
        ' The mirror of QuitarSeleccionado: the permission ends up only in Agregados, with no
        ' duplicates.
        pref.Quitados.RemoveAll(Function(q) String.Equals(q, permiso, StringComparison.OrdinalIgnoreCase))
        If Not pref.Agregados.Any(Function(a) String.Equals(a, permiso, StringComparison.OrdinalIgnoreCase)) Then
            pref.Agregados.Add(permiso)
        End If
        Guardar(pref)
        CambioDeEscritorio()
    End Sub

    '  Sube o baja el escritorio seleccionado en el selector (el lugar de todo el sistema no se toca).
    Private Sub MoverEscritorio(haciaAbajo As Boolean)
        Dim n As Integer = lstEscritorios.SelectedIndex
        If n <= 0 Then Return
        Dim destino As Integer = If(haciaAbajo, n + 1, n - 1)
        '  el "Todo el sistema" de arriba no se mueve ni le quita el lugar
        If destino <= 0 OrElse destino >= lstEscritorios.Items.Count Then Return
        Dim orden = lstEscritorios.Items.Cast(Of ItemEscritorio)().Skip(1).Select(Function(x) x.Codigo).ToList()
        Dim codigo As String = orden(n - 1)
        orden.RemoveAt(n - 1)
        orden.Insert(destino - 1, codigo)
        Dim pref As AccesosUsuarioDTO = Preferencia("__escritorios__")
        pref.Orden = orden
        Guardar(pref)
        ' Rebuilds the list from the "__escritorios__" preference, then selects the moved desk.
        LlenarEscritorios()
        lstEscritorios.SelectedIndex = destino
        ActualizarBotones()
    End Sub

    Private Sub Restaurar()
        Dim esc = TryCast(lstEscritorios.SelectedItem, ItemEscritorio)
        Dim nombre As String = If(esc Is Nothing, "Todo el sistema", esc.Nombre)
        ' The default button is No, so pressing Enter does not reset anything.
        If MessageBox.Show("¿Dejar la barra de '" & nombre & "' como viene de fabrica?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim pref As AccesosUsuarioDTO = Preferencia(EscritorioElegido())
        pref.Quitados.Clear()
        pref.Agregados.Clear()
        pref.Orden.Clear()
        Guardar(pref)
        CambioDeEscritorio()
    End Sub

    ''' <summary>
    ''' However the form closes, the owner's bar is refreshed, but only when the owner is a
    ''' PrincipalForm.
    ''' </summary>
    Private Sub AlCerrar(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Dim padre = TryCast(Owner, PrincipalForm)
        If padre IsNot Nothing Then padre.RefrescarBarraAccesos()
    End Sub

    ' Lo que se ve al elegir un escritorio: nombre y codigo. El codigo es lo que se guarda, el nombre es lo que lee el usuario.
    Private Class ItemEscritorio
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Overrides Function ToString() As String
            Return Nombre
        End Function
    End Class

    ''' <summary>
    ''' Permiso is the key used for matching, excluding and saving. Texto is only shown in the list,
    ''' through ToString.
    ''' </summary>
    Private Class ItemAcceso
        Public Property Permiso As String = ""
        Public Property Texto As String = ""
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class
End Class

''' <summary>
''' Como se arma el menu principal: cada opcion (Item) se registra en MenuCatalogo y cuelga de su
''' grupo solo si el usuario tiene el permiso y el permiso esta licenciado; los grupos y
''' submenus vacios no se muestran.
''' </summary>
Partial Public Class PrincipalForm

    ''' <summary>
    ''' Una opcion del menu: el texto, la llave de permiso, lo que abre y el sufijo que la
    ''' distingue cuando varias opciones comparten permiso ("permiso#sufijo").
    ''' </summary>
    Private Function Item(menu As ToolStripMenuItem, texto As String, permiso As String, accion As EventHandler, sufijo As String) As ToolStripMenuItem
        Dim opcion As New ToolStripMenuItem(texto)
        AddHandler opcion.Click, accion
        Dim permitido = Sesion.TienePermiso(permiso) AndAlso MenuCatalogo.PermisoLicenciado(permiso, sufijo)
        MenuCatalogo.Registrar(menu, texto, permiso, sufijo, If(permitido, opcion, Nothing))
        If permitido Then menu.DropDownItems.Add(opcion)
        Return opcion
    End Function

    Private Sub Separador(menu As ToolStripMenuItem)
        menu.DropDownItems.Add(New ToolStripSeparator())
    End Sub

    ''' <summary>Cuelga el submenu de su padre si le quedo alguna opcion.</summary>
    Private Sub AgregarSubmenu(padre As ToolStripMenuItem, submenu As ToolStripMenuItem)
        MenuCatalogo.RegistrarSubmenu(padre, submenu)
        LimpiarSeparadoresSobrantes(submenu.DropDownItems)
        If TieneItemsReales(submenu) Then padre.DropDownItems.Add(submenu)
    End Sub

    ''' <summary>
    ''' El menu esta licenciado y tiene al menos una opcion que abre algo (un submenu cuenta solo
    ''' si a su vez la tiene).
    ''' </summary>
    Private Function TieneItemsReales(menu As ToolStripMenuItem) As Boolean
        If Not MenuCatalogo.MenuLicenciado(menu) Then Return False
        For Each i In menu.DropDownItems.OfType(Of ToolStripMenuItem)()
            If Not i.HasDropDownItems OrElse TieneItemsReales(i) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Quita los separadores del principio, del final y los repetidos.</summary>
    Private Shared Sub LimpiarSeparadoresSobrantes(items As ToolStripItemCollection)
        For i = items.Count - 1 To 0 Step -1
            If Not TypeOf items(i) Is ToolStripSeparator Then Continue For
            If i = 0 OrElse i = items.Count - 1 OrElse TypeOf items(i - 1) Is ToolStripSeparator Then items.RemoveAt(i)
        Next
        If items.Count > 0 AndAlso TypeOf items(0) Is ToolStripSeparator Then items.RemoveAt(0)
    End Sub

    ''' <summary>
    ''' Los reportes definidos en el servidor cuelgan del submenu de reportes de su grupo (el
    ''' grupo sin mayusculas, espacios ni acentos); los de un grupo sin lugar van a "otros".
    ''' </summary>
    Private Sub ColgarReportesDefinidos(porGrupo As Dictionary(Of String, (ToolStripMenuItem, ToolStripMenuItem)),
                                        otros As (ToolStripMenuItem, ToolStripMenuItem))
        Dim reportes As List(Of ReportesPos.ReporteDTO)
        Try
            reportes = ClienteApi.ObtenerReportesDisponibles()
        Catch
            ' Sin servidor el menu se arma sin los reportes definidos.
            Return
        End Try
        For Each r In If(reportes, New List(Of ReportesPos.ReporteDTO))
            If Not _reportesYaEnMenu.Add(r.Codigo) Then Continue For
            Dim destino = otros
            Dim grupo = LlaveDeGrupo(r.Grupo)
            If porGrupo.ContainsKey(grupo) Then destino = porGrupo(grupo)
            Dim reporte = r
            Dim opcion As New ToolStripMenuItem(r.Nombre) With {.ToolTipText = r.Descripcion}
            AddHandler opcion.Click, Sub() SesionUI.AbrirFormularioConPermiso(reporte.Permiso, New VisorReporteForm(reporte), Me)
            Dim submenu = destino.Item2
            submenu.DropDownItems.Add(opcion)
            MenuCatalogo.Registrar(submenu, r.Nombre, "rep:" & r.Codigo, "", opcion)
            ' El submenu de reportes se cuelga de su grupo la primera vez que recibe uno.
            If submenu.OwnerItem Is Nothing AndAlso Not destino.Item1.DropDownItems.Contains(submenu) Then
                MenuCatalogo.RegistrarSubmenu(destino.Item1, submenu)
                destino.Item1.DropDownItems.Add(submenu)
            End If
        Next
    End Sub

    ''' <summary>"Punto de venta" da "puntodeventa"; "CxC-CxP", "cxccxp".</summary>
    Private Shared Function LlaveDeGrupo(grupo As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c In If(grupo, "").Normalize(System.Text.NormalizationForm.FormD)
            If Char.IsLetterOrDigit(c) Then sb.Append(Char.ToLowerInvariant(c))
        Next
        Return sb.ToString()
    End Function

End Class

''' <summary>
''' La barra de accesos de la ventana principal, por escritorio: de fabrica son las opciones de las
''' secciones del escritorio (en "Todo el sistema", la pantalla principal de cada escritorio
''' licenciado); el usuario quita, agrega y ordena, y eso se guarda por escritorio
''' (AccesosUsuarioDTO; el orden de los escritorios va en "__escritorios__").
''' </summary>
Public Module AccesosBarra

    ''' <summary>Los escritorios licenciados, en el orden que eligio el usuario.</summary>
    Public Function Escritorios(orden As List(Of String)) As List(Of EscritoriosDeTrabajo.Escritorio)
        Dim o = If(orden, New List(Of String))
        Return EscritoriosDeTrabajo.Todos().Where(Function(e) EscritoriosDeTrabajo.Licenciado(e)).
            OrderBy(Function(e As EscritoriosDeTrabajo.Escritorio) As Integer
                        Dim i = o.FindIndex(Function(c) String.Equals(c, e.Codigo, StringComparison.OrdinalIgnoreCase))
                        Return If(i < 0, Integer.MaxValue, i)
                    End Function).ToList()
    End Function

    ''' <summary>Lo que el usuario acomodo en ese escritorio; si no hay, uno vacio que ya queda en la lista.</summary>
    Public Function Preferencia(preferencias As List(Of AccesosUsuarioDTO), escritorio As String) As AccesosUsuarioDTO
        Dim p = preferencias.FirstOrDefault(Function(x) String.Equals(x.Escritorio, If(escritorio, ""), StringComparison.OrdinalIgnoreCase))
        If p Is Nothing Then
            p = New AccesosUsuarioDTO With {.Escritorio = If(escritorio, "")}
            preferencias.Add(p)
        End If
        Return p
    End Function

    ''' <summary>Las llaves de fabrica de la barra del escritorio.</summary>
    Private Function DeFabrica(escritorio As String) As List(Of String)
        If String.IsNullOrEmpty(escritorio) Then
            Return Escritorios(Nothing).Select(Function(e) e.Principal).Where(Function(p) p <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        End If
        Dim esc = EscritoriosDeTrabajo.Por(escritorio)
        Return If(esc Is Nothing, New List(Of String), esc.TodosLosPermisos().Distinct(StringComparer.OrdinalIgnoreCase).ToList())
    End Function

    ''' <summary>
    ''' Los accesos (llave, texto) de la barra del escritorio: los de fabrica menos los quitados,
    ''' mas los agregados, en el orden guardado; solo los que este usuario puede abrir.
    ''' </summary>
    Public Function Listar(escritorio As String, preferencia As AccesosUsuarioDTO) As List(Of (String, String))
        Dim llaves = DeFabrica(escritorio)
        If preferencia IsNot Nothing Then
            llaves.RemoveAll(Function(k) preferencia.Quitados.Contains(k, StringComparer.OrdinalIgnoreCase))
            For Each a In preferencia.Agregados
                If Not llaves.Contains(a, StringComparer.OrdinalIgnoreCase) Then llaves.Add(a)
            Next
            Dim orden = preferencia.Orden
            llaves = llaves.OrderBy(Function(k As String) As Integer
                                        Dim i = orden.FindIndex(Function(o) String.Equals(o, k, StringComparison.OrdinalIgnoreCase))
                                        Return If(i < 0, Integer.MaxValue, i)
                                    End Function).ToList()
        End If
        Dim lista As New List(Of (String, String))
        For Each k In llaves
            Dim e = MenuCatalogo.Buscar(k)
            If e IsNot Nothing AndAlso e.Destino IsNot Nothing Then lista.Add((k, e.Texto))
        Next
        Return lista
    End Function

End Module

Imports System.Text
Imports Npgsql

''' <summary>
''' Gobernanza por categoria de licencia. Mientras mas licencias se adquieren, mas
''' categorias se desbloquean. Las categorias NO licenciadas se vuelven invisibles.
''' A los usuarios y perfiles se les oculta si conceden una categoria no licenciada,
''' salvo los administradores. La relacion categoria→modulo sale de
''' sis_formularios.categoria; el codigo de licencia sale de sis_modulos.codigo.
''' </summary>
Public Module ModulosPorCategoria

    ''' <summary>
    ''' These values are compared with IN in the SQL filters, so they must match
    ''' sis_formularios.categoria exactly. Only the lookup in Mapa ignores case.
    ''' </summary>
    Public Const CatPuntoDeVenta As String = "Punto de venta"
    Public Const CatVentas As String = "Ventas"
    Public Const CatCompras As String = "Compras"
    Public Const CatCxcCxp As String = "CxC-CxP"
    Public Const CatInventarios As String = "Inventarios"
    Public Const CatTraspasos As String = "Traspasos"
    Public Const CatTesoreria As String = "Tesoreria"
    Public Const CatProduccion As String = "Produccion"
    Public Const CatMaquila As String = "Maquila"
    Public Const CatLogistica As String = "Logistica"
    Public Const CatNomina As String = "Nomina"
    Public Const CatCheckadores As String = "Checadores"
    Public Const CatRecursosHumanos As String = "Recursos Humanos"
    Public Const CatFiscal As String = "Fiscal"
    Public Const CatWhatsApp As String = "WhatsApp"
    Public Const CatCamaras As String = "Camaras"

    ''' <summary>
    ''' Referencia maestra: para cada categoria, los codigos de licencia (sis_modulos.codigo)
    ''' que la desbloquean (basta uno activo). Una categoria se considera "clasificada" si
    ''' aparece aqui; el resto (ControlAuxiliar, Administracion, ...) no tiene bloqueo.
    ''' </summary>
    Private ReadOnly Mapa As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {CatPuntoDeVenta, New String() {"VENTAS"}},
        {CatVentas, New String() {"VENTAS_DOC"}},
        {CatCompras, New String() {"CXC", "CXP"}},
        {CatCxcCxp, New String() {"CXC", "CXP"}},
        {CatInventarios, New String() {"INV_BASICO"}},
        {CatTraspasos, New String() {"TRASPASOS"}},
        {CatTesoreria, New String() {"TESORERIA"}},
        {CatProduccion, New String() {"PRODUCCION"}},
        {CatMaquila, New String() {"MAQUILA"}},
        {CatLogistica, New String() {"LOGISTICA"}},
        {CatNomina, New String() {"NOMINA"}},
        {CatCheckadores, New String() {"CHECADORES"}},
        {CatRecursosHumanos, New String() {"RECURSOS_HUMANOS"}},
        {CatFiscal, New String() {"FACT_ELECTRONICA"}},
        {CatWhatsApp, New String() {"WHATSAPP"}},
        {CatCamaras, New String() {"CAMARAS"}}
    }

    ''' <summary>Codigos de licencia que desbloquean la categoria, o Nothing si la categoria no esta clasificada.</summary>
    Public Function ModulosDe(categoria As String) As String()
        Dim codigos As String() = Nothing
        ' A null category is treated as empty. Surrounding spaces are trimmed, and Mapa ignores
        ' case.
        If Mapa.TryGetValue((If(categoria, "")).Trim(), codigos) Then Return codigos
        Return Nothing
    End Function

    ''' <summary>
    ''' Una categoria no clasificada (o mal escrita) es consultable. Una clasificada esta
    ''' disponible si alguno de sus modulos esta licenciado.
    ''' </summary>
    Public Function CategoriaDisponible(categoria As String) As Boolean
        Dim modulos = ModulosDe(categoria)
        ' Categories that are not classified are never blocked.
        If modulos Is Nothing Then Return True
        For Each codigo As String In modulos
            If Sesion.ModuloLicenciado(codigo) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Nombres de TODAS las categorias clasificadas (para mapear formularios en licencias).</summary>
    Public Function CategoriasClasificadas() As List(Of String)
        Return Mapa.Keys.ToList()
    End Function

    ''' <summary>Categorias clasificadas y licenciadas.</summary>
    Public Function CategoriasDisponibles() As List(Of String)
        ' This list and CategoriasNoDisponibles split Mapa.Keys between them. Each call asks
        ' Sesion again for every code.
        Return Mapa.Keys.Where(Function(c) CategoriaDisponible(c)).ToList()
    End Function

    ''' <summary>Categorias clasificadas pero NO licenciadas.</summary>
    Public Function CategoriasNoDisponibles() As List(Of String)
        Return Mapa.Keys.Where(Function(c) Not CategoriaDisponible(c)).ToList()
    End Function

    Private Function EnComillas(valores As IEnumerable(Of String)) As String
        ' Doubles single quotes so each value is a valid SQL literal. An empty input produces an
        ' empty string, which would give "IN ()", a syntax error.
        Return String.Join(",", valores.Select(Function(v) "'" & v.Replace("'", "''") & "'"))
    End Function

    ''' <summary>SELECT de las categorias que concede el usuario (perfil + individuales).</summary>
    Private Function CategoriasConcedidas(aliasUsuario As String) As String
        ' The alias is concatenated as is. It must name a row of the outer query that has id and
        ' perfil_id columns. A grant counts only when puede_abrir is true. UNION ALL keeps
        ' duplicates, which is harmless because the result is only used with EXISTS.
        Return "SELECT f.categoria FROM sis_perfil_permisos pp " &
               "INNER JOIN sis_formularios f ON f.id = pp.formulario_id " &
               "WHERE pp.perfil_id = " & aliasUsuario & ".perfil_id AND pp.puede_abrir " &
               "UNION ALL " &
               "SELECT f.categoria FROM sis_permisos ps " &
               "INNER JOIN sis_formularios f ON f.id = ps.formulario_id " &
               "WHERE ps.usuario_id = " & aliasUsuario & ".id AND ps.puede_abrir"
    End Function

    ''' <summary>SELECT de las categorias que concede el perfil mismo (sin sus individuales).</summary>
    Private Function CategoriasDelPerfil(aliasPerfil As String) As String
        Return "SELECT f.categoria FROM sis_perfil_permisos pp " &
               "INNER JOIN sis_formularios f ON f.id = pp.formulario_id " &
               "WHERE pp.perfil_id = " & aliasPerfil & ".id AND pp.puede_abrir"
    End Function

    ''' <summary>
    ''' Fragmento SQL (vacio si no hay nada que bloquear, para no complicar la consulta)
    ''' que oculta en gestion de usuarios a quienes tengan categorias NO licenciadas,
    ''' salvo los administradores. A un superadmin nada lo oculta.
    ''' </summary>
    Public Function FiltroUsuariosPorLicencia(aliasUsuario As String) As String
        If Sesion.EsSuperAdmin Then Return ""
        ' With nothing blocked, the empty fragment leaves the caller's query unchanged.
        If CategoriasNoDisponibles().Count = 0 Then Return ""

        Dim todasClasificadas As String = EnComillas(Mapa.Keys)
        Dim disponibles As List(Of String) = CategoriasDisponibles()
        Dim concedidas As String = CategoriasConcedidas(aliasUsuario)

        Dim sb As New StringBuilder()
        ' The fragment starts with AND, so the caller must append it after an existing condition.
        ' A user stays visible with no profile, with an admin profile, with at least one licensed
        ' category, or with no classified category at all. Example: if Ventas is licensed and
        ' Nomina is not, a user granted only Nomina is hidden, while one granted Nomina and Ventas
        ' stays visible.
        sb.Append(" AND (").Append(aliasUsuario).Append(".perfil_id IS NULL")
        sb.Append(" OR EXISTS (SELECT 1 FROM sis_perfiles pf WHERE pf.id = ").Append(aliasUsuario).Append(".perfil_id AND pf.es_administrador)")
        ' Skipped when the list is empty, to avoid "IN ()". The IN over all classified categories
        ' below always has values, because Mapa is never empty.
        If disponibles.Count > 0 Then
            sb.Append(" OR EXISTS (SELECT 1 FROM (").Append(concedidas).Append(") c WHERE c.categoria IN (").Append(EnComillas(disponibles)).Append("))")
        End If
        ' sin categorias clasificadas concedidas
        sb.Append(" OR NOT EXISTS (SELECT 1 FROM (").Append(concedidas).Append(") c WHERE c.categoria IN (").Append(todasClasificadas).Append(")))")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Fragmento SQL (vacio si no hay nada que bloquear) que oculta en la consulta de
    ''' perfiles a los no-administrador que conceden alguna categoria no licenciada.
    ''' Asume columna es_administrador en el alias del perfil.
    ''' </summary>
    Public Function FiltroPerfilesPorLicencia(aliasPerfil As String) As String
        If Sesion.EsSuperAdmin Then Return ""
        If CategoriasNoDisponibles().Count = 0 Then Return ""

        Dim todasClasificadas As String = EnComillas(Mapa.Keys)
        Dim disponibles As List(Of String) = CategoriasDisponibles()
        Dim concedidas As String = CategoriasDelPerfil(aliasPerfil)

        Dim sb As New StringBuilder()
        ' The alias must have an es_administrador column.
        sb.Append(" AND (").Append(aliasPerfil).Append(".es_administrador")
        If disponibles.Count > 0 Then
            sb.Append(" OR EXISTS (SELECT 1 FROM (").Append(concedidas).Append(") c WHERE c.categoria IN (").Append(EnComillas(disponibles)).Append("))")
        End If
        sb.Append(" OR NOT EXISTS (SELECT 1 FROM (").Append(concedidas).Append(") c WHERE c.categoria IN (").Append(todasClasificadas).Append(")))")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Filtro SQL para los formularios CATALOGO: solo la tabla sis_perfiles se filtra
    ''' por licencia; las demas no llevan filtro.
    ''' </summary>
    Public Function FiltroCatalogo(tabla As String) As String
        If String.Equals(tabla, "sis_perfiles", StringComparison.OrdinalIgnoreCase) Then
            ' The table name is passed as the alias, so the catalog query must refer to
            ' sis_perfiles without another alias.
            Return FiltroPerfilesPorLicencia("sis_perfiles")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Cantidad de usuarios que no se estan mostrando por licencia: total de usuarios
    ''' (activos o no) cuyo perfil concede algo bloqueado y no son administradores.
    ''' </summary>
    Public Function ContarUsuariosOcultos() As Integer
        Dim filtro As String = FiltroUsuariosPorLicencia("u")
        ' This also returns 0 for a superadmin, because the filter is empty then.
        If filtro = "" Then Return 0
        Using con As NpgsqlConnection = Conexion.ObtenerConexion
            con.Open()
            ' Prefixing TRUE makes the fragment's leading AND valid, and NOT counts exactly the
            ' rows the filter would hide. The count includes inactive users.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sis_usuarios u WHERE NOT (TRUE" & filtro & ")", con)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

End Module

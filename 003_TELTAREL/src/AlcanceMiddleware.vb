Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL
''' <summary>
''' Regla de oro multisucursal: barrera de borde.
'''
''' Hay entradas que no pasan por la capa de acceso, sobre todo las
''' operaciones CON PAREJA, donde el listado filtra por una clave y la
''' escritura usa otra (un traspaso filtra por el almacen ORIGEN y escribe en
''' el destino; un cobro o pago liquida documentos ajenos). Ahi un puerto
''' abierto permite cruzar el limite de cada empleado.
'''
''' Este middleware es un PORTERO de borde, complemento de la capa de acceso y
''' que no la reemplaza: lee lo que manda el cliente (query string, rutas y el
''' cuerpo JSON) y, si alguna clave apunta a una sucursal, almacen, caja,
''' turno, documento, empleado, cliente o proveedor fuera del alcance,
''' responde 403 ANTES de ejecutar nada. Las reglas son las mismas que usa la
''' capa de acceso (PuedeVerSucursal / PuedeVerAlmacen). Excepciones: admin y
''' root pasan; las claves de la contraparte de una pareja conocida no se
''' revisan; y la clave de la sucursal principal se omite.
''' </summary>
Public Class AlcanceMiddleware
    Private ReadOnly _siguiente As RequestDelegate
    Private Const MaxCuerpo As Integer = 2 * 1024 * 1024   ' lee pagos chicos; nunca bloquea uploads grandes
    ' No se revisan: sesion, sync, salud, telemetria de error del cliente,
    ' panel, administracion de usuarios e importaciones.
    Private Shared ReadOnly Excluidas As String() = {
        "/api/sesion/", "/api/sync/", "/api/sistema/salud", "/api/sistema/error-cliente",
        "/api/panel/", "/api/usuarios-admin/", "/api/importaciones/"}

    ' Parejas conocidas: prefijo de ruta -> clave del cuerpo cuyo valor NO debe
    ' aportar al alcance (la otra parte de la operacion, escribible por diseno).
    Private Shared ReadOnly Contrapartes As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"/api/inventario/traspaso-almacen", {"almacendestinoid"}},
        {"/api/cxc/cobro", {"documentoid"}},
        {"/api/cxp/pago", {"documentoid"}},
        {"/api/cobranza/anticipo/aplicar", {"documentoid"}}
    }

    ' Claves que sin ser "sucursal"/"almacen" apuntan indirectamente a una
    ' sucursal a traves de un documento.
    Private Shared ReadOnly ClavesDocumento As New HashSet(Of String) From {
        "documentoid", "documentoventaid", "documentooriginalid", "documentodevolucionid",
        "documentoreferenciaid", "documentocobroid", "documentoaplicacionid"}

    Public Sub New(siguiente As RequestDelegate)
        _siguiente = siguiente
    End Sub

    Public Async Function InvokeAsync(context As HttpContext) As Task
        Dim ruta = If(context.Request.Path.Value, "")

        ' These requests go straight to the next handler: non-API paths, excluded prefixes, no
        ' current user id, and profile or super administrators.
        Dim alcanceNaturalmenteAcotado =
            (Not ruta.StartsWith("/api/", StringComparison.OrdinalIgnoreCase)) OrElse
            Excluidas.Any(Function(p) ruta.StartsWith(p, StringComparison.OrdinalIgnoreCase)) OrElse
            Sesion.UsuarioActualID = 0 OrElse Sesion.EsAdministradorPerfil OrElse Sesion.EsSuperAdmin
        If alcanceNaturalmenteAcotado Then
            Await _siguiente(context)
            Return
        End If

        ' 1) Recolectar todos los pares clave=valor de la peticion.
        Dim valores As New List(Of (Clave As String, Valor As String))
        For Each q In context.Request.Query
            valores.Add((q.Key, q.Value.ToString()))
        Next
        For Each r In context.Request.RouteValues
            If r.Value IsNot Nothing Then valores.Add((r.Key, r.Value.ToString()))
        Next

        Dim metodo = context.Request.Method
        If (HttpMethods.IsPost(metodo) OrElse HttpMethods.IsPut(metodo)) AndAlso
           (context.Request.ContentType IsNot Nothing) AndAlso
           context.Request.ContentType.IndexOf("json", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
           (Not context.Request.ContentLength.HasValue OrElse context.Request.ContentLength.Value <= MaxCuerpo) Then
            ' Buffering lets the body be read here and then read again by the controller.
            context.Request.EnableBuffering()
            Dim crudo As String
            ' The last argument, leaveOpen, keeps the request body open when the reader is
            ' disposed.
            Using lector As New System.IO.StreamReader(context.Request.Body, System.Text.Encoding.UTF8, False, 8192, True)
                crudo = Await lector.ReadToEndAsync()
            End Using
            ' Rewinding is required. Without it the controller would receive an empty body.
            context.Request.Body.Position = 0
            If Not String.IsNullOrWhiteSpace(crudo) Then
                Try
                    Using doc = System.Text.Json.JsonDocument.Parse(crudo)
                        Recorrer(doc.RootElement, valores, 0)
                    End Using
                Catch
                    ' Cuerpo no parseable: que el controlador responda.
                End Try
            End If
        End If

        ' 2) Revisar las claves contra el alcance del usuario.
        Dim contrapartesRuta As String() = Nothing
        ' The trailing slash is trimmed and the dictionary ignores case, so "/api/CXC/cobro/"
        ' still finds its counterpart keys.
        Contrapartes.TryGetValue(ruta.TrimEnd("/"c), contrapartesRuta)
        Dim motivo = Revisar(valores, If(contrapartesRuta, Array.Empty(Of String)()))
        ' The first key that fails stops the scan. Its message is returned with a 403, and the
        ' controller never runs.
        If motivo <> "" Then
            context.Response.StatusCode = 403
            context.Response.ContentType = "application/json; charset=utf-8"
            Await context.Response.WriteAsync(
                System.Text.Json.JsonSerializer.Serialize(New CuerpoError(Of String)(motivo)))
            Return
        End If
        Await _siguiente(context)
    End Function

    ''' <summary>Extrae de forma aplanada todas las propiedades escalares, sin
    ''' importar la profundidad (pagos con lineas anidadas incluidos).</summary>
    Private Shared Sub Recorrer(e As System.Text.Json.JsonElement, valores As List(Of (Clave As String, Valor As String)), nivel As Integer)
        ' Values nested more than four levels below the root are not collected.
        If nivel > 4 Then Return
        Select Case e.ValueKind
            Case System.Text.Json.JsonValueKind.Object
                For Each p In e.EnumerateObject()
                    If p.Value.ValueKind = System.Text.Json.JsonValueKind.Number OrElse
                       p.Value.ValueKind = System.Text.Json.JsonValueKind.String Then
                        ' Only numbers and strings are collected. Repeated names at different
                        ' levels each add an entry, and each entry is checked.
                        valores.Add((p.Name, p.Value.ToString()))
                    Else
                        Recorrer(p.Value, valores, nivel + 1)
                    End If
                Next
            Case System.Text.Json.JsonValueKind.Array
                For Each item In e.EnumerateArray()
                    Recorrer(item, valores, nivel + 1)
                Next
        End Select
    End Sub

    ''' <summary>Compara cada clave contra el alcance; devuelve el motivo del
    ''' primer incumplimiento o "" si todo esta adentro o no aplica.</summary>
    Private Shared Function Revisar(valores As List(Of (Clave As String, Valor As String)), contrapartes As String()) As String
        ' Alcance natural de la operacion: el almacen de la caja del turno
        ' abierto por el usuario.
        Dim sucursalTurno As Integer? = Nothing
        For Each v In valores
            ' Keys are compared after removing underscores and lower-casing, so "caja_sesion_id"
            ' and "CajaSesionId" both become "cajasesionid". If several such keys appear, the last
            ' one that resolves sets the turn.
            If v.Clave.Replace("_", "").ToLowerInvariant() = "cajasesionid" Then
                Dim sid As Long
                If Long.TryParse(If(v.Valor, "").Trim(), sid) AndAlso sid > 0 Then
                    ' The turn only counts when it is open and the current user opened it. Its
                    ' warehouse is then accepted at the warehouse check even if the user is not
                    ' assigned to it.
                    sucursalTurno = SucursalDe("SELECT c.almacen_id FROM ven_caja_sesiones s JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@id AND s.estatus='ABIERTA' AND s.usuario_apertura_id=" & Sesion.UsuarioActualID, sid)
                End If
            End If
        Next

        For Each item In valores
            Dim c = item.Clave.Replace("_", "").ToLowerInvariant()
            ' Counterpart keys are stored in the same normalized form, lower case without
            ' underscores, so they match here.
            If contrapartes.Contains(c) Then Continue For
            Dim idTexto = If(item.Valor, "").Trim()
            Dim idTmp As Long
            ' Values that are not numbers, and ids of zero or less, are not checked.
            If Not Long.TryParse(idTexto, idTmp) OrElse idTmp <= 0 Then Continue For

            If EsClaveSucursal(c) Then
                If Not Sesion.PuedeVerSucursal(CInt(idTmp)) Then
                    Return "No tienes asignada la sucursal " & NombreSucursal(CInt(idTmp)) & "."
                End If
            ElseIf EsClaveAlmacen(c) Then
                ' The warehouse of the user's own open turn passes before the normal assignment
                ' rule is applied.
                If (sucursalTurno.HasValue AndAlso sucursalTurno.Value = CInt(idTmp)) OrElse Sesion.PuedeVerAlmacen(CInt(idTmp)) Then Continue For
                Return "No tienes asignado el almacen " & NombreAlmacen(CInt(idTmp)) & "."
            ElseIf c = "cajaid" Then
                Dim suc = SucursalDe("SELECT sucursal_id FROM cat_cajas WHERE id=@id", idTmp)
                ' No value here means no row, a null column or a failed query, and the key is then
                ' allowed.
                If suc.HasValue AndAlso Not Sesion.PuedeVerSucursal(suc.Value) Then
                    Return "Esa caja es de la sucursal " & NombreSucursal(suc.Value) & ", que no tienes asignada."
                End If
            ElseIf c = "cajasesionid" Then
                Dim suc = SucursalDe("SELECT sucursal_id FROM ven_caja_sesiones WHERE id=@id", idTmp)
                If suc.HasValue AndAlso Not Sesion.PuedeVerSucursal(suc.Value) Then
                    Return "Ese turno es de la sucursal " & NombreSucursal(suc.Value) & ", que no tienes asignada."
                End If
            ElseIf ClavesDocumento.Contains(c) Then
                ' Only documents with a null traspaso_rama are looked up. Any other id finds no
                ' row, and the key passes.
                Dim suc = SucursalDe("SELECT sucursal_id FROM ven_documentos WHERE id=@id AND traspaso_rama IS NULL", idTmp)
                If suc.HasValue AndAlso Not Sesion.PuedeVerSucursal(suc.Value) Then
                    Return "Ese documento es de la sucursal " & NombreSucursal(suc.Value) & ", que no tienes asignada."
                End If
            ElseIf c = "empleadoid" Then
                Dim suc = SucursalDe("SELECT sucursal_id FROM nom_empleados WHERE id=@id", idTmp)
                If suc.HasValue AndAlso Not Sesion.PuedeVerSucursal(suc.Value) Then
                    Return "Ese empleado es de la sucursal " & NombreSucursal(suc.Value) & ", que no tienes asignada."
                End If
            ElseIf c = "clienteid" Then
                If Not ClientesPos.PuedeVerCliente(CInt(idTmp)) Then
                    Return "Ese cliente es de una sucursal que no tienes asignada."
                End If
            ElseIf c = "proveedorid" Then
                If Not ClientesPos.PuedeVerProveedor(CInt(idTmp)) Then
                    Return "Ese proveedor es de una sucursal que no tienes asignada."
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' "filtro_sucursal_id" and "sucursalorigenid" both count as branch keys. Only
    ''' "sucursalprincipalid" is excluded.
    ''' </summary>
    Private Shared Function EsClaveSucursal(c As String) As Boolean
        Return c.EndsWith("id") AndAlso (c.StartsWith("sucursal") OrElse c.StartsWith("filtrosucursal")) AndAlso
               c <> "sucursalprincipalid"
    End Function
    ''' <summary>
    ''' "almacenexistenteid" is excluded. Every other key that starts with almacen or filtroalmacen
    ''' and ends in id is checked.
    ''' </summary>
    Private Shared Function EsClaveAlmacen(c As String) As Boolean
        Return c.EndsWith("id") AndAlso (c.StartsWith("almacen") OrElse c.StartsWith("filtroalmacen")) AndAlso
               c <> "almacenexistenteid"
    End Function

    Private Shared Function SucursalDe(sql As String, id As Long) As Integer?
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim sucursal = cmd.ExecuteScalar()
                    ' Both a missing row and a NULL column give Nothing.
                    If sucursal Is Nothing OrElse IsDBNull(sucursal) Then Return Nothing
                    Return Convert.ToInt32(sucursal)
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function NombreSucursal(id As Integer) As String
        Return Nombre("SELECT nombre::text FROM sis_sucursales WHERE id=@id", id)
    End Function
    Private Shared Function NombreAlmacen(id As Integer) As String
        Return Nombre("SELECT nombre::text FROM cat_almacenes WHERE id=@id", id)
    End Function
    Private Shared Function Nombre(sql As String, id As Integer) As String
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@id", id)
                    Dim encontrado = cmd.ExecuteScalar()
                    ' A name that is found is wrapped in double quotes. Otherwise the bare id is
                    ' shown, for example 7.
                    If encontrado IsNot Nothing AndAlso Not IsDBNull(encontrado) Then Return """" & encontrado.ToString() & """"
                End Using
            End Using
        Catch
        End Try
        Return id.ToString()
    End Function
End Class
End Namespace

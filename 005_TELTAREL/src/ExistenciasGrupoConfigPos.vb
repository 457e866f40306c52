Imports Npgsql

''' <summary>
''' Configuracion del reporte de existencias del grupo: el alcance (AMBOS, SUCURSALES
''' o HERMANAS) y que lugares (empresa-sucursal) se muestran u ocultan.
'''
''' Se guarda en dos tablas que se crean solas: inv_existencias_grupo_config (una sola
''' fila con el alcance) e inv_existencias_grupo_lugares (empresa, sucursal, visible).
''' Los lugares guardados se prenden o se apagan, pero nunca se quitan.
''' </summary>
Public Module ExistenciasGrupoConfigPos

    Public Const AlcanceAmbos As String = "AMBOS"
    Public Const AlcanceSucursales As String = "SUCURSALES"
    Public Const AlcanceHermanas As String = "HERMANAS"

    ''' <summary>
    ''' Crea las tablas si no estan.
    ''' </summary>
    Public Sub AsegurarTablas(cn As NpgsqlConnection)
        ' CHECK (id = 1) plus the default keeps the config table to a single row. IF NOT EXISTS
        ' makes this safe to run on every call.
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS inv_existencias_grupo_config (
               id integer PRIMARY KEY DEFAULT 1 CHECK (id = 1),
               alcance varchar(12) NOT NULL DEFAULT 'AMBOS' CHECK (alcance IN ('AMBOS','SUCURSALES','HERMANAS')),
               updated_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP);
             CREATE TABLE IF NOT EXISTS inv_existencias_grupo_lugares (
               empresa varchar(200) NOT NULL,
               sucursal varchar(200) NOT NULL,
               visible boolean NOT NULL DEFAULT TRUE,
               updated_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
               PRIMARY KEY (empresa, sucursal));", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function LeerAlcance(cn As NpgsqlConnection) As String
        Using cmd As New NpgsqlCommand("SELECT alcance FROM inv_existencias_grupo_config WHERE id=1", cn)
            Dim v = cmd.ExecuteScalar()
            ' A missing row or a null value reads as AMBOS, so before the first save the report
            ' shows both layers.
            Return If(v Is Nothing OrElse IsDBNull(v), AlcanceAmbos, CStr(v))
        End Using
    End Function

    ''' <summary>
    ''' Lugares guardados: empresa|sucursal -> visible. Los que no estan guardados
    ''' no aparecen aqui.
    ''' </summary>
    Private Function LeerLugares(cn As NpgsqlConnection) As Dictionary(Of String, Boolean)
        ' Keys are case-insensitive, like the dictionary in Obtener. Rows that differ only in case
        ' merge into one entry, and whichever is read last wins.
        Dim dic As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New NpgsqlCommand("SELECT empresa, sucursal, visible FROM inv_existencias_grupo_lugares", cn)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    dic(Llave(rd.GetString(0), rd.GetString(1))) = rd.GetBoolean(2)
                End While
            End Using
        End Using
        Return dic
    End Function

    Private Function Llave(empresa As String, sucursal As String) As String
        ' Nothing becomes "" and both parts are trimmed. For example, (" Centro ", "Norte") gives
        ' "Centro|Norte".
        Return (If(empresa, "").Trim()) & "|" & (If(sucursal, "").Trim())
    End Function

    ''' <summary>
    ''' Que capa es la fila: SUCURSAL o HERMANA. La fila de la sucursal propia
    ''' (sin nota) no tiene capa: no se filtra.
    ''' </summary>
    Private Function TipoDe(r As DataRow, miSucursal As String) As String
        ' Every own row is SUCURSAL except the own branch with an empty nota. Any row that is not
        ' propia is HERMANA.
        If CBool(r("propia")) Then
            Return If(String.Equals(CStr(r("sucursal")), miSucursal, StringComparison.OrdinalIgnoreCase) AndAlso CStr(r("nota")) = "",
                      Nothing, "SUCURSAL")
        End If
        Return "HERMANA"
    End Function

    ''' <summary>
    ''' Aplica la configuracion al reporte armado: retira las sucursales o las hermanas
    ''' que el alcance deja fuera, y de las demas retira los lugares guardados como
    ''' no visibles.
    ''' </summary>
    Public Sub Aplicar(cn As NpgsqlConnection, dt As DataTable)
        Dim alcance = LeerAlcance(cn)
        Dim lugares = LeerLugares(cn)
        Dim miSucursal = SucursalPropia(dt)
        ' The rows are copied to a list first, so removing from dt.Rows does not break the loop.
        For Each r As DataRow In dt.Rows.Cast(Of DataRow)().ToList()
            Dim tipo = TipoDe(r, miSucursal)
            ' The own branch row and the status rows (empty sucursal) are always kept, whatever
            ' the scope or the saved visibility.
            If tipo Is Nothing OrElse CStr(r("sucursal")) = "" Then Continue For
            If tipo = "SUCURSAL" AndAlso alcance = AlcanceHermanas Then
                dt.Rows.Remove(r)
            ElseIf tipo = "HERMANA" AndAlso alcance = AlcanceSucursales Then
                dt.Rows.Remove(r)
            Else
                Dim visible As Boolean
                ' Rows with an empty sucursal are always kept. A place that was never saved stays
                ' visible.
                If CStr(r("sucursal")) <> "" AndAlso
                        lugares.TryGetValue(Llave(CStr(r("empresa")), CStr(r("sucursal"))), visible) AndAlso
                        Not visible Then dt.Rows.Remove(r)
            End If
        Next
    End Sub

    Private Function SucursalPropia(dt As DataTable) As String
        Try
            ' Si hay sucursal principal en la sesion, su nombre en la BD propia es la
            ' sucursal propia.
            If Sesion.SucursalPrincipalID > 0 Then
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    Using cmd As New NpgsqlCommand("SELECT nombre FROM sis_sucursales WHERE id=@s", cn)
                        cmd.Parameters.AddWithValue("@s", Sesion.SucursalPrincipalID)
                        Dim v = cmd.ExecuteScalar()
                        If Not v Is Nothing AndAlso Not IsDBNull(v) Then Return CStr(v)
                    End Using
                End Using
            End If
        Catch
            ' si no se puede abrir, se toma la marca del reporte
        End Try
        ' This is the fallback when the session gives no name: the first own row with an empty
        ' nota. If there is none, "" is returned, and then only own rows with an empty sucursal
        ' can lose their layer.
        Dim yo = dt.Rows.Cast(Of DataRow)().FirstOrDefault(Function(x) CBool(x("propia")) AndAlso CStr(x("nota")) = "")
        Return If(yo Is Nothing, "", CStr(yo("sucursal")))
    End Function

    ''' <summary>
    ''' Armar el panel: los lugares que salen en el reporte de un articulo de muestra
    ''' y los guardados, con el tipo de cada uno y si son visibles.
    ''' </summary>
    Public Function Obtener() As ExistenciasGrupoConfigDTO
        Dim r As New ExistenciasGrupoConfigDTO
        Dim lugaresGuardados As Dictionary(Of String, Boolean)
        ' This connection closes before the report runs. ArticuloDeMuestra and SucursalPropia each
        ' open their own.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarTablas(cn)
            r.Alcance = LeerAlcance(cn)
            lugaresGuardados = LeerLugares(cn)
        End Using

        ' Same comparer as LeerLugares, so saved keys merge with the keys from the report.
        Dim porLlave As New Dictionary(Of String, LugarExistenciasDTO)(StringComparer.OrdinalIgnoreCase)

        ' El reporte sin filtro sirve solo para armar la lista de lugares.
        Try
            Dim dt = ExistenciasGrupoPos.ConsultarSinFiltro(ArticuloDeMuestra())
            Dim miSucursal = SucursalPropia(dt)
            For Each row As DataRow In dt.Rows
                ' Rows with an empty sucursal are status rows. Only a "Sin conexion" note becomes
                ' the Aviso.
                If CStr(row("sucursal")) = "" Then
                    ' fila de estado, no es un lugar
                    If CStr(row("nota")).StartsWith("Sin conexion") Then
                        r.Aviso = CStr(row("nota")) & " Los lugares de la matriz se muestran cuando vuelva la conexion."
                    End If
                    Continue For
                End If
                Dim tipo = TipoDe(row, miSucursal)
                If tipo Is Nothing Then Continue For
                Dim k = Llave(CStr(row("empresa")), CStr(row("sucursal")))
                ' If a place appears more than once, the first row sets its names and Tipo.
                If Not porLlave.ContainsKey(k) Then
                    porLlave(k) = New LugarExistenciasDTO With {
                        .Empresa = CStr(row("empresa")), .Sucursal = CStr(row("sucursal")),
                        .Tipo = tipo}
                End If
            Next
        Catch ex As Exception
            ' Any failure, including having no active article, leaves only the saved places in the
            ' list.
            r.Aviso = "No se pudo armar la lista de lugares: " & ex.Message
        End Try

        ' Los lugares guardados, aunque no hayan salido en el reporte.
        For Each g In lugaresGuardados
            ' The key comes from Llave, so both parts are already trimmed.
            Dim p = g.Key.Split("|"c)
            If Not porLlave.ContainsKey(g.Key) Then
                ' Tipo "?" marks a saved place that did not appear in the sample report.
                porLlave(g.Key) = New LugarExistenciasDTO With {
                    .Empresa = p(0), .Sucursal = p(1), .Tipo = "?"}
            End If
            ' Visible and Declarado are set only for saved places.
            porLlave(g.Key).Visible = g.Value
            porLlave(g.Key).Declarado = True
        Next

        ' Primero las sucursales, luego los demas.
        r.Lugares = porLlave.Values.
            OrderBy(Function(l) l.Tipo <> "SUCURSAL").
            ThenBy(Function(l) l.Empresa).
            ThenBy(Function(l) l.Sucursal).ToList()
        Return r
    End Function

    ''' <summary>
    ''' Un articulo activo cualquiera, para el reporte con el cual se arma la lista de lugares.
    ''' </summary>
    Private Function ArticuloDeMuestra() As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' This picks the lowest active id and throws if there is none. Obtener catches that.
            Using cmd As New NpgsqlCommand("SELECT id FROM cat_articulos WHERE activo ORDER BY id LIMIT 1", cn)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Throw New InvalidOperationException("no hay articulos activos")
                Return Convert.ToInt32(v)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Guardar la configuracion: el alcance y cada lugar prendido o apagado.
    ''' Todo junto, o no se toca nada.
    ''' </summary>
    Public Sub Guardar(req As GuardarExistenciasGrupoConfigDTO)
        If req Is Nothing Then Throw New ArgumentException("Falta la configuracion.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' This runs before the transaction begins, so the tables remain even if the save
            ' fails.
            AsegurarTablas(cn)
            Using tx = cn.BeginTransaction()
                If Not String.IsNullOrEmpty(req.Alcance) Then
                    ' " hermanas " becomes "HERMANAS" before the check. The accepted values match
                    ' the table's CHECK.
                    Dim alcance = req.Alcance.Trim().ToUpperInvariant()
                    If alcance <> AlcanceAmbos AndAlso alcance <> AlcanceSucursales AndAlso alcance <> AlcanceHermanas Then
                        Throw New ArgumentException("El alcance es AMBOS, SUCURSALES o HERMANAS.")
                    End If
                    Using cmd As New NpgsqlCommand("INSERT INTO inv_existencias_grupo_config (id, alcance) VALUES (1, @a)
                         ON CONFLICT (id) DO UPDATE SET alcance = EXCLUDED.alcance, updated_at = CURRENT_TIMESTAMP", cn, tx)
                        cmd.Parameters.AddWithValue("@a", alcance)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                For Each l In If(req.Lugares, New List(Of LugarExistenciasDTO))
                    If String.IsNullOrWhiteSpace(l.Empresa) OrElse String.IsNullOrWhiteSpace(l.Sucursal) Then Continue For
                    ' The upsert only changes visible. Places left out of the request keep their
                    ' saved value and are never deleted.
                    Using cmd As New NpgsqlCommand("INSERT INTO inv_existencias_grupo_lugares (empresa, sucursal, visible) VALUES (@e, @s, @v)
                         ON CONFLICT (empresa, sucursal) DO UPDATE SET visible = EXCLUDED.visible, updated_at = CURRENT_TIMESTAMP", cn, tx)
                        ' Trimmed the same way as in Llave, so stored names match later lookups.
                        cmd.Parameters.AddWithValue("@e", l.Empresa.Trim())
                        cmd.Parameters.AddWithValue("@s", l.Sucursal.Trim())
                        cmd.Parameters.AddWithValue("@v", l.Visible)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' If an exception happens before this line, leaving the Using without Commit rolls
                ' back the scope and all places together.
                tx.Commit()
            End Using
        End Using
    End Sub

End Module

Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Module VersionPos

    Public ReadOnly Historial() As String = {"3.760 (2026-12-08)"}

    Public ReadOnly Property VersionMostrada As String
        Get
            Return "v" & VersionApp
        End Get
    End Property

    ''' <summary>
    ''' Version minima obligatoria vigente: la mas reciente marcada [OBLIGATORIA]
    ''' en el historial. Devuelve "" si ninguna linea tiene esa marca.
    ''' </summary>
    Public Function UltimaObligatoria() As String
        Dim sRes As String = ""
        For Each linea As String In Historial
            ' Null entries count as empty. A line matches only with a version of two or more
            ' dotted numeric parts, then a parenthesised note, then [OBLIGATORIA]. "3.750 (x)
            ' [OBLIGATORIA]" yields "3.750"; a bare "3" never matches.
            Dim m As Match = Regex.Match(If(linea, ""),
                "^\s*([0-9]+(?:\.[0-9]+)+)\s*\([^)]*\)\s*\[OBLIGATORIA\]")
            If m.Success Then
                ' The first match is taken as is. Later ones replace it only if EsMasNueva says
                ' they are newer, so the order of Historial does not matter.
                If sRes = "" OrElse ActualizacionPos.EsMasNueva(m.Groups(1).Value, sRes) Then
                    sRes = m.Groups(1).Value
                End If
            End If
        Next
        Return sRes
    End Function

    ' =============================================
    ' Compat BD <-> codigo: chequeo al inicio del sistema.
    ' La version con la que se inicio el sistema esta en la tabla de config
    ' sis_empresa_configuracion.version_sistema. Los cambios de estructura
    ' que el codigo espera se obtienen de MigracionesPos; si hay pendientes
    ' se arma un aviso con la lista.
    ' =============================================

    ''' <summary>
    ''' Compara el estado de migraciones de la BD contra el codigo.
    ''' Devuelve: Num = cantidad de cambios que el codigo espera y la BD no tiene aplicados
    ''' (0 si esta al dia o no se pudo verificar); VersionBD = version de la config de la BD;
    ''' Mensaje = aviso listo para mostrar solo cuando Num > 0.
    ''' </summary>
    Public Function VerificarCompatibilidadBD() As (Num As Integer, VersionBD As String, Mensaje As String)
        ' Read before the migration check, so VersionBD comes back even when that check fails.
        Dim vBD As String = ObtenerVersionSistemaBD()
        Dim iPend As List(Of MigracionDef)
        ' Any failure while listing pending migrations reports 0, the same result as being up to
        ' date, with no message.
        Try
            iPend = MigracionesPos.ObtenerPendientes()
        Catch
            Return (0, vBD, Nothing)
        End Try
        If iPend.Count = 0 Then Return (0, vBD, Nothing)

        Dim sLista As String = String.Join(Environment.NewLine,
            iPend.Select(Function(m) " - " & m.Version & " (" & m.Modulo & "): " & m.Descripcion))
        Dim sMsg As String = "Esta version de TELTAREL (" & VersionApp & ") espera " & CStr(iPend.Count) & " cambio(s) de estructura que" & Environment.NewLine &
            "esta base de datos todavia no tiene aplicados:" & Environment.NewLine & Environment.NewLine &
            sLista & Environment.NewLine & Environment.NewLine &
            "Es probable que algunas pantallas no funcionen correctamente hasta aplicarlos." & Environment.NewLine &
            "Entra como administrador y ve a Sistema -> BDConfig -> ""Migraciones pendientes..."" ." & Environment.NewLine &
            "Version de la BD: " & vBD
        Return (iPend.Count, vBD, sMsg)
    End Function

    ''' <summary>Version con la que el sistema se inicializo en esta base de datos
    ''' (tabla de config sis_empresa_configuracion.version_sistema).
    ''' Si la tabla no existe o no se puede leer, devuelve un texto de aviso.</summary>
    Public Function ObtenerVersionSistemaBD() As String
        Try
            Using oCn As NpgsqlConnection = Conexion.ObtenerConexion()
                oCn.Open()
                ' Checked first, so a database without the config table gives "(sin inicializar)"
                ' instead of "(desconocida)".
                If Not Bitacora.ExisteTabla(oCn, Conexion.BaseDatos, "sis_empresa_configuracion") Then
                    Return "(sin inicializar)"
                End If
                Using oCmd As New NpgsqlCommand("SELECT version_sistema FROM sis_empresa_configuracion WHERE id=1", oCn)
                    Dim oVal As Object = oCmd.ExecuteScalar()
                    ' A missing id=1 row gives Nothing and a NULL column gives DBNull. Both become
                    ' "(desconocida)".
                    Return If(oVal Is Nothing OrElse IsDBNull(oVal), "(desconocida)", oVal.ToString())
                End Using
            End Using
        Catch
            Return "(desconocida)"
        End Try
    End Function

    ''' <summary>
    ''' Registra en la BD la version del codigo con la que se inicio el sistema.
    ''' </summary>
    Public Sub SellarVersionBD()
        Try
            Using oCn As NpgsqlConnection = Conexion.ObtenerConexion()
                oCn.Open()
                If Not Bitacora.ExisteTabla(oCn, Conexion.BaseDatos, "sis_empresa_configuracion") Then
                    ' Without the table the stamp is skipped silently.
                    Return
                End If
                ' Only updates an existing id=1 row; if that row is absent, nothing is written.
                Using oCmd As New NpgsqlCommand("UPDATE sis_empresa_configuracion SET version_sistema=@v WHERE id=1", oCn)
                    oCmd.Parameters.AddWithValue("@v", VersionApp)
                    oCmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
            ' no impide el arranque del sistema
        End Try
    End Sub

End Module

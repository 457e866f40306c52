Imports Npgsql

Partial Public Module SincronizacionPos

    ' ============================================================
    ' SINCRONIZADOR DE SUCURSALES - COMPLEMENTO DEL MOTOR
    ' Archivo: SincronizacionPos.vb
    '
    ' Este archivo NO repite el motor masivo (ya existe en el otro archivo).
    ' Aqui van el estado del sistema para la pantalla, el registro de
    ' cuarentenas y los tipos auxiliares del motor.
    '
    ' Depende de cosas ya existentes del otro archivo y del proyecto:
    '   ObtenerMarca, TieneColumna, Activa, SitioLocal, SitioCentral.
    ' ============================================================


    ' ====================== ESTADO PARA LA PANTALLA ======================

    Public Function ObtenerEstado() As EstadoSyncDTO
        Dim est As New EstadoSyncDTO
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Dim mot As String = ""
            est.Activa = Activa(conn, mot)
            est.Motivo = mot

            Dim sit = SitioLocal(conn)
            ' Without a local site, only Activa and Motivo are filled.
            If sit Is Nothing Then Return est
            est.SitioCodigo = sit.Codigo
            est.SitioNombre = sit.Nombre
            est.BloqueId = sit.BloqueId
            est.EsCentral = sit.EsCentral
            est.UltimaConexion = sit.UltimaConexion
            est.UltimaSubida = sit.UltimaSubida
            est.UltimaBajada = sit.UltimaBajada
            est.UltimoError = sit.UltimoError
            est.VerificadoEn = sit.VerificadoEn
            est.Verificacion = sit.Verificacion
            est.VerificacionOk = sit.VerificacionOk

            ' A central site uploads to no one, so no pending counts are computed.
            If sit.EsCentral Then Return est

            ' A que central le habla este sitio
            Dim central = SitioCentral(conn)
            If central Is Nothing Then
                ' Replaces the reason returned by Activa.
                est.Motivo = "No esta declarado a que central le habla este sitio."
                Return est
            End If
            est.UrlCentral = central.UrlCentral

            ' Pendientes por tabla: rango del bloque, posteriores a la marca
            Dim d = TamanoBloque * sit.BloqueId
            Dim h = d + TamanoBloque
            For Each tb In TablasHechos
                ' Only ids above this mark still wait to upload.
                Dim marca = ObtenerMarca(conn, central.Id, tb, "SUBE")
                Dim maxId As Long = 0 : Dim cnt As Integer = 0
                ' GREATEST keeps the lower bound inside the block when the upload mark is below
                ' it. With mark 0 and d = 300,000,000, counting starts at 300,000,000. COALESCE
                ' turns an empty range into 0.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(id),0), COUNT(*) FROM " & tb & " WHERE id >= @d AND id < @h AND id > GREATEST(@m, @d - 1)", conn)
                    cmd.Parameters.AddWithValue("@d", d)
                    cmd.Parameters.AddWithValue("@h", h)
                    cmd.Parameters.AddWithValue("@m", marca)
                    Using r = cmd.ExecuteReader()
                        If r.Read() Then
                            maxId = Convert.ToInt64(r.GetValue(0))
                            cnt = CInt(r.GetInt64(1))
                        End If
                    End Using
                End Using
                If cnt > 0 Then
                    est.Detalle.Add(New PendienteSyncDTO With {.Tabla = tb, .Pendientes = cnt, .UltimoIdEnviado = marca, .UltimoIdLocal = maxId})
                    est.PendientesDeSubir += cnt
                End If
                ' Ediciones: filas del bloque ya subidas antes pero editadas
                If TieneColumna(conn, tb, "sync_version") Then
                    ' The version mark is stored under the table name plus MarcaVersion, apart
                    ' from the id mark.
                    Dim marcaVer = ObtenerMarca(conn, central.Id, tb & MarcaVersion, "SUBE")
                    ' Counts rows at or below the upload mark, so already sent, whose sync_version
                    ' passed the separate version mark.
                    Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & tb & " WHERE id >= @d AND id <= @m AND sync_version > @v", conn)
                        cmd.Parameters.AddWithValue("@d", d)
                        cmd.Parameters.AddWithValue("@m", marca)
                        cmd.Parameters.AddWithValue("@v", marcaVer)
                        Dim e = CInt(Convert.ToInt64(cmd.ExecuteScalar()))
                        If e > 0 Then
                            ' Edits have no local id high mark, so UltimoIdLocal stays 0.
                            est.Detalle.Add(New PendienteSyncDTO With {.Tabla = tb & " (modificadas)", .Pendientes = e, .UltimoIdEnviado = marcaVer, .UltimoIdLocal = 0})
                            est.PendientesDeSubir += e
                        End If
                    End Using
                End If
            Next
            ' Borrados pendientes
            Try
                Dim mb = ObtenerMarca(conn, central.Id, "sync_borrados", "SUBE")
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM sync_borrados WHERE id > @m", conn)
                    cmd.Parameters.AddWithValue("@m", mb)
                    Dim cb = CInt(Convert.ToInt64(cmd.ExecuteScalar()))
                    If cb > 0 Then
                        est.Detalle.Add(New PendienteSyncDTO With {.Tabla = "borrados", .Pendientes = cb, .UltimoIdEnviado = mb})
                        est.PendientesDeSubir += cb
                    End If
                End Using
            Catch
            End Try
        End Using
        Return est
    End Function

    ' ====================== CUARENTENAS ======================

    Public Class CuarentenaSyncDTO
        Public Property Id As Long
        Public Property SitioCodigo As String = ""
        Public Property SitioNombre As String = ""
        Public Property Operacion As String = ""
        Public Property TotalFilas As Integer
        Public Property Motivo As String = ""
        Public Property Intentos As Integer
        Public Property PrimerIntento As DateTime
        Public Property UltimoIntento As DateTime
        Public Property Resuelto As Boolean
        Public Property FilasAplicadas As Integer
    End Class

    ' ====================== TIPOS AUXILIARES ======================

    Friend Enum ColumnasLectura As Integer
        Todas = 0
        SinBinarios = 1
        SoloBinarios = 2
    End Enum

    Private Structure FkSalida
        Public ColumnaOrigen As String
        Public TablaDestino As String
        Public ColumnaDestino As String
    End Structure

    Public Enum ModoAplicacion As Integer
        Hechos = 0
        Catalogo = 1
        ' AplicarTabla names the facts mode Transaccion: rows keyed by uid.
        Transaccion = Hechos
        ' A pushed TRASPASO and any other push; both land by primary key.
        Narrativas = 2
        Espejo = 3
    End Enum

End Module

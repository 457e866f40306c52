Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json.Nodes
Imports Npgsql
Imports Serilog

''' <summary>
''' Cliente del buzón-relevo. El backend de la nube recibe las alertas e inbound;
''' este cliente no recibe conexiones, solo saca. Cada ciclo jala los eventos
''' pendientes y los entrega al procesamiento local.
'''
''' Configuración por empresa en wha_config (relevo_url y relevo_clave); si no están
''' llenos el cliente no corre (Jalar no hace nada). Una falla se registra y
''' no tumba el ciclo. Los eventos se acusan por su id.
''' </summary>
Public Module WhatsAppRelevoPos

    ''' <summary>
    ''' One HttpClient serves all companies and calls. The 30-second timeout applies to each Send,
    ''' both the pull and the acknowledgement.
    ''' </summary>
    Private ReadOnly Cliente As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}

    ''' <summary>Configuración del relevo de una empresa.</summary>
    Public Class ConfigRelevo
        Public Property Url As String = ""
        Public Property Clave As String = ""
        Public ReadOnly Property Configurado As Boolean
            Get
                ' Both values must be non-empty. LeerConfig trims them first, so whitespace alone
                ' counts as not configured.
                Return Url <> "" AndAlso Clave <> ""
            End Get
        End Property
    End Class

    ''' <summary>Empresas que tienen el relevo configurado (a las que se les jalan eventos).</summary>
    Public Function EmpresasConRelevo() As List(Of Integer)
        Dim lista As New List(Of Integer)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(
                    "SELECT empresa_id FROM wha_config WHERE habilitado=true " &
                    "AND COALESCE(relevo_url,'') <> '' AND COALESCE(relevo_clave,'') <> ''", cn)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : lista.Add(dr.GetInt32(0)) : End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Log.Debug(ex, "WhatsApp: no se pudo listar las empresas con relevo")
        End Try
        ' On a database error the list is empty or holds only the ids read before the failure.
        Return lista
    End Function

    ''' <summary>Lee la configuración del relevo de una empresa.</summary>
    Public Function LeerConfig(cn As NpgsqlConnection, empresaId As Integer) As ConfigRelevo
        ' With no row or on error the config stays empty, and Configurado is False.
        Dim cfg As New ConfigRelevo()
        Try
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(relevo_url,''), COALESCE(relevo_clave,'') " &
                "FROM wha_config WHERE empresa_id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        cfg.Url = dr.GetString(0).Trim()
                        cfg.Clave = dr.GetString(1).Trim()
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log.Warning(ex, "WhatsApp: no se pudo leer la configuracion del relevo")
        End Try
        Return cfg
    End Function

    ''' <summary>
    ''' Jala los eventos pendientes del relevo de una empresa y los entrega al motor
    ''' local vía el callback procesar(empresaId, cuerpo, firma). Acusa todos los que
    ''' intentó, también los que fallaron al procesarse, para no repetirlos. Devuelve
    ''' cuántos se procesaron sin error. No lanza excepciones.
    ''' </summary>
    Public Function Jalar(empresaId As Integer, procesar As Action(Of Integer, String, String)) As Integer
        Dim cfg As ConfigRelevo
        Try
            ' The config is read on its own connection, which is closed before any HTTP call. No
            ' database connection is held while waiting on the network.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                cfg = LeerConfig(cn, empresaId)
            End Using
        Catch ex As Exception
            Log.Warning(ex, "WhatsApp: no se pudo abrir la base para leer el relevo")
            Return 0
        End Try
        If Not cfg.Configurado Then Return 0

        Dim json As String
        Try
            Using req As New HttpRequestMessage(HttpMethod.Get, Unir(cfg.Url, "/api/whatsapp/relevo/cola"))
                req.Headers.Add("X-Buzon-Clave", cfg.Clave)
                Using resp = Net48Compat.Send(Cliente, req)
                    ' Any non-success status returns 0 and acknowledges nothing. Only 401 is
                    ' logged at error level.
                    If Not resp.IsSuccessStatusCode Then
                        If resp.StatusCode = HttpStatusCode.Unauthorized Then
                            Log.Error("WhatsApp: el relevo rechazo la clave de la empresa {Empresa}. Revisa la configuracion.", empresaId)
                        End If
                        Return 0
                    End If
                    json = resp.Content.ReadAsStringAsync().Result
                End Using
            End Using
        Catch ex As Exception
            Log.Debug(ex, "WhatsApp: no se pudo alcanzar el relevo")
            Return 0
        End Try

        Dim raiz As JsonObject
        Try
            ' A body that is not valid JSON, or whose root is not an object, ends with 0 and no
            ' acknowledgement.
            raiz = TryCast(JsonNode.Parse(json), JsonObject)
        Catch
            Return 0
        End Try
        Dim eventos = TryCast(raiz?("eventos"), JsonArray)
        If eventos Is Nothing OrElse eventos.Count = 0 Then Return 0

        Dim acuse As New List(Of Long)
        Dim cont As Integer = 0
        For Each nodo In eventos
            Dim ev = TryCast(nodo, JsonObject)
            If ev Is Nothing Then Continue For
            Dim id As Long = 0
            Long.TryParse(If(ev("id")?.ToString(), "0"), id) : Dim cuerpo = If(ev("cuerpo")?.ToString(), ""), firma = If(ev("firma")?.ToString(), "")
            ' Entries without a positive id or with an empty body are skipped and not
            ' acknowledged.
            If id <= 0 OrElse cuerpo = "" Then Continue For
            Try
                procesar(empresaId, cuerpo, firma)
                cont += 1 : acuse.Add(id)
            Catch ex As Exception
                Log.Error(ex, "WhatsApp: fallo procesando el evento {Id} del relevo", id)
                acuse.Add(id) ' aplicado, aunque el envío falló abajo; no repetir.
            End Try
        Next
        ' A single acknowledgement call covers the whole batch after every event was tried. If
        ' that call fails, it is only logged.
        Acusar(cfg, acuse)
        ' The result counts only events processed without an exception, while the acknowledgement
        ' also includes the failed ones.
        Return cont
    End Function

    ''' <summary>Marca como entregados en el relevo los eventos procesados.</summary>
    Private Sub Acusar(cfg As ConfigRelevo, ids As List(Of Long))
        If ids Is Nothing OrElse ids.Count = 0 Then Return
        Try
            Dim body As New JsonObject
            Dim arr As New JsonArray
            For Each id In ids : arr.Add(id) : Next
            body("ids") = arr
            Using req As New HttpRequestMessage(HttpMethod.Post, Unir(cfg.Url, "/api/whatsapp/relevo/acuse"))
                req.Headers.Add("X-Buzon-Clave", cfg.Clave)
                ' For ids 12 and 15 the body is {"ids":[12,15]}.
                req.Content = New StringContent(body.ToJsonString(), Encoding.UTF8, "application/json")
                Using resp = Net48Compat.Send(Cliente, req)
                    If Not resp.IsSuccessStatusCode Then
                        Log.Warning("WhatsApp: el relevo no acepto el acuse ({Codigo})", CInt(resp.StatusCode))
                    End If
                End Using
            End Using
        Catch ex As Exception
            Log.Debug(ex, "WhatsApp: no se pudo acusar el relevo")
        End Try
    End Sub

    Private Function Unir(baseUrl As String, ruta As String) As String
        ' Trailing slashes on the base are dropped so the path joins with a single slash. A base
        ' ending in "/" or "//" still gives base + "/api/...".
        Return baseUrl.TrimEnd("/"c) & ruta
    End Function

End Module

' Works out the company's operating license state and caches it for 60 seconds, and declares the
' request and result objects used for license import and module handling. EstadoDelSistema returns
' the cached state while it is fresh; otherwise Calcular opens a connection, reads the ceiling
' from LicenciaPos.ObtenerTecho and the days since expiry from DiasVencida, and picks ACTIVO,
' GRACIA, VENCIDA or SIN_LICENCIA. Any error during that calculation yields ACTIVO. OlvidarEstado
' empties the cache so the next read recalculates.
Imports Npgsql
Imports Serilog

''' <summary>
''' Estado executivo de licencia de la empresa. Envuelve el techo de LicenciaPos
''' (ObtenerTecho: sin licencia valida o empresa caducada = todo bloqueado) y
''' agrega el periodo de gracia de 7 dias ANTES del bloqueo por vencimiento:
''' una licencia recien vencida no apaga el modulo de inmediato.
''' </summary>
Public Module LicenciaEstadoPos

    Public Const Activo As String = "ACTIVO"
    Public Const SinLicencia As String = "SIN_LICENCIA"
    Public Const Vencida As String = "VENCIDA"
    Public Const Gracia As String = "GRACIA"

    Public Class EstadoSistemaLicencia
        Public Property Estado As String = Activo
        Public Property Dias As Integer
        Public Property Motivo As String = ""
        ''' <summary>
        ''' Only ACTIVO and GRACIA let the system operate; VENCIDA and SIN_LICENCIA do not.
        ''' </summary>
        Public ReadOnly Property Opera As Boolean
            Get
                Return Estado = Activo OrElse Estado = Gracia
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Shared by every caller and guarded by _candado; _cacheHasta is a UTC expiry.
    ''' </summary>
    Private _cache As EstadoSistemaLicencia
    Private ReadOnly _candado As New Object()
    Private _cacheHasta As Date = Date.MinValue

    Public Function EstadoDelSistema() As EstadoSistemaLicencia
        SyncLock _candado
            If _cache IsNot Nothing AndAlso Date.UtcNow < _cacheHasta Then Return _cache
        End SyncLock

        ' The calculation runs outside the lock, so callers are not held during the query; several
        ' callers arriving after expiry may each calculate, and the last one stored wins.
        Dim est = Calcular()
        SyncLock _candado
            _cache = est
            ' The ACTIVO fallback from a failed calculation is cached for the same 60 seconds.
            _cacheHasta = Date.UtcNow.AddSeconds(60)
        End SyncLock
        Return est
    End Function

    Private Function Calcular() As EstadoSistemaLicencia
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Dim techo = LicenciaPos.ObtenerTecho(cn)
                ' When the first item of the ceiling is true, the state is ACTIVO without looking
                ' at expiry.
                If techo.Item1 Then Return New EstadoSistemaLicencia()

                ' Positive means days since expiry; zero, negative or Nothing counts as not
                ' expired.
                Dim diasVencida As Integer? = LicenciaEstadoPos.DiasVencida(cn)
                Dim estaVencida = diasVencida.HasValue AndAlso diasVencida.Value > 0

                If techo.Item2.Count > 0 Then
                    If estaVencida Then
                        ' Expired 3 days leaves 4 of grace; expired 10 days clamps to 0 but is
                        ' still reported as GRACIA.
                        Dim restantes = Math.Max(7 - diasVencida.Value, 0)
                        Return New EstadoSistemaLicencia() With {
                            .Estado = Gracia, .Dias = restantes,
                            .Motivo = $"La licencia vencio hace {diasVencida.Value} dia(s); quedan {restantes} de gracia."}
                    End If
                    ' Dias is zero or negative here: an end date 5 days ahead gives -5, and no
                    ' date gives 0.
                    Return New EstadoSistemaLicencia() With {.Estado = Activo, .Dias = diasVencida.GetValueOrDefault()}
                End If

                ' No ceiling entries, so an expired license is not given grace.
                If estaVencida Then
                    Return New EstadoSistemaLicencia() With {
                        .Estado = Vencida, .Dias = diasVencida.Value,
                        .Motivo = $"La licencia vencio hace {diasVencida.Value} dia(s)."}
                End If

                Return New EstadoSistemaLicencia() With {
                    .Estado = SinLicencia,
                    .Motivo = "No hay una licencia vigente en este servidor."}
            End Using
        Catch ex As Exception
            Log.Debug(ex, "Licencia: no se pudo calcular el estado, se deja ACTIVO")
            Return New EstadoSistemaLicencia()
        End Try
    End Function

    ''' <summary>Dias que lleva vencida la licencia; Nothing si esta vigente o no hay fecha.</summary>
    Private Function DiasVencida(cn As NpgsqlConnection) As Integer?
        Try
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_licencias") Then
                ' Base licenses without duration or start date get -99999, so MIN picks the one
                ' ending latest: one expired 2 days (2) and one ending in 10 days (-10) give -10,
                ' not expired. No base rows gives NULL and falls to the configuration row.
                Using cmd As New NpgsqlCommand("SELECT MIN(CASE WHEN duracion_dias > 0 AND fecha_inicio IS NOT NULL THEN CURRENT_DATE - (fecha_inicio + duracion_dias) ELSE -99999 END) FROM sis_licencias WHERE es_base", cn)
                    Dim r = cmd.ExecuteScalar()
                    If r IsNot Nothing AndAlso Not IsDBNull(r) Then
                        Dim min = Convert.ToInt32(r)
                        ' When every base row has the -99999 marker, the result is Nothing and the
                        ' configuration row is not consulted.
                        Return If(min > -99999, CType(min, Integer?), Nothing)
                    End If
                End Using
            End If
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_empresa_configuracion", "duracion_dias_licencia") Then
                ' The CASE yields NULL without a duration or start date, which becomes Nothing
                ' below.
                Using cmd As New NpgsqlCommand("SELECT CASE WHEN COALESCE(duracion_dias_licencia,0) > 0 AND fecha_inicio_licencia IS NOT NULL THEN CURRENT_DATE - (fecha_inicio_licencia + duracion_dias_licencia) END FROM sis_empresa_configuracion WHERE id=1", cn)
                    Dim r2 = cmd.ExecuteScalar()
                    If r2 IsNot Nothing AndAlso Not IsDBNull(r2) Then Return Convert.ToInt32(r2)
                End Using
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>BLOQUEO si el techo se aplica sin gracia; AVISO (default) solo advierte.</summary>
    Public Function ModoCandado() As String
        Try
            ' Any stored value other than BLOQUEO, ignoring case, reads as AVISO.
            Return If(String.Equals(AjustesServidorPos.Leer("licencia.candado", "AVISO"), "BLOQUEO", StringComparison.OrdinalIgnoreCase), "BLOQUEO", "AVISO")
        Catch
            Return "AVISO"
        End Try
    End Function

    ''' <summary>
    ''' Forces the next EstadoDelSistema call to recalculate instead of waiting up to 60 seconds.
    ''' </summary>
    Public Sub OlvidarEstado()
        SyncLock _candado
            _cache = Nothing
            _cacheHasta = Date.MinValue
        End SyncLock
    End Sub

End Module

Public Class ImportacionLicenciaDTO
    Public Property Exito As Boolean
    Public Property Mensaje As String = ""
    Public Property Empresa As String = ""
    Public Property Edicion As String = ""
    Public Property Estado As String = ""
    Public Property FormatoLicencia As Integer
    Public Property ModulosIncluidos As New List(Of String)
    Public Property ModulosEncendidos As New List(Of String)
End Class

Public Class ModuloEstadoDTO
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property DependeDe As String = ""
    Public Property Paquete As String = ""
    Public Property Contratacion As String = ""
    Public Property Licenciado As Boolean
    Public Property Encendido As Boolean
    Public Property DiasPrueba As Integer?
    Public Property PruebaUsada As Boolean
    ''' <summary>
    ''' True only when the module is both licensed and switched on.
    ''' </summary>
    ReadOnly Property Disponible As Boolean
        Get
            Return Licenciado AndAlso Encendido
        End Get
    End Property
End Class

Public Class InterruptorModuloRequestDTO
    Public Property Codigo As String = ""
    Public Property Encendido As Boolean
End Class

Public Class OtorgarDemoRequestDTO
    Public Property Modulos As New List(Of String)
    ''' <summary>
    ''' Requests that omit the number of days get 30.
    ''' </summary>
    Public Property Dias As Integer = 30
End Class

Public Class ResultadoSimpleDTO
    Public Property Exito As Boolean
    Public Property Mensaje As String = ""
End Class

Public Class SolicitudLicenciaDTO
    Public Property Texto As String = ""
End Class

Public Class ImportarLicenciaRequestDTO
    Public Property Contenido As String = ""
End Class

' Keeps a local SQLite file for each server-and-company pair so the client can work with no
' server: a mirror of text bodies keyed by route, a key-value table, a queue table and a user
' table. Abrir must succeed first, since it picks the file and creates the tables. Every later
' call goes through Conectar, which throws until then and again after Cerrar. Writes and
' Transaccion hold the shared lock, but the read helpers do not. The public readers swallow errors
' and return Nothing or 0, so a broken store reads like an empty one.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Data.Sqlite

Namespace Offline

#Region "Almacén local sin servidor"

Public NotInheritable Class OfflineStore

    Private Shared ReadOnly _candado As New Object()
    Private Shared _ruta As String = Nothing

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Ruta As String
        Get
            Return _ruta
        End Get
    End Property

    Public Shared ReadOnly Property Abierto As Boolean
        Get
            Return _ruta IsNot Nothing
        End Get
    End Property

    Public Shared Function Abrir(urlServidor As String, empresa As String, Optional carpeta As String = Nothing) As Boolean
        SyncLock _candado
            Try
                ' The file name comes from the first 12 hex characters of a SHA-256 of the
                ' lower-cased "url|company" text. The same pair always reopens the same file, and
                ' differences in letter case map to that same file.
                Dim huella = Net48Compat.ToHexString(Net48Compat.SHA256HashData(Encoding.UTF8.GetBytes((urlServidor & "|" & empresa).ToLowerInvariant()))).Substring(0, 12).ToLowerInvariant()
                ' A caller-supplied folder replaces the per-machine "offline" folder.
                Dim directorio = If(carpeta, CarpetaMaquina.Asegurar("offline"))
                If Not Directory.Exists(directorio) Then Directory.CreateDirectory(directorio)
                Dim archivo = Path.Combine(directorio, "caja-" & huella & ".db")
                ' Reopening the file that is already open returns early and skips Crear.
                If _ruta = archivo Then Return True
                _ruta = archivo
                Crear()
                Return True
            Catch
                ' Any failure, in the folder, the hash or Crear, leaves the store closed, so
                ' Abierto reads False.
                _ruta = Nothing
                Return False
            End Try
        End SyncLock
    End Function

    Public Shared Sub Cerrar()
        SyncLock _candado
            _ruta = Nothing
        End SyncLock
        ' Runs after the lock is released, so pooled connections are dropped even while other
        ' calls wait.
        SqliteConnection.ClearAllPools()
    End Sub

    Private Shared Function Conectar() As SqliteConnection
        If _ruta Is Nothing Then Throw New InvalidOperationException("El almacen sin servidor no esta abierto.")
        ' Each call opens a new connection that the caller must dispose.
        Dim cn As New SqliteConnection("Data Source=" & _ruta & ";Mode=ReadWriteCreate;Cache=Shared")
        cn.Open()
        Using cmd = cn.CreateCommand()
            ' With busy_timeout, a connection that meets a lock waits up to 5000 ms instead of
            ' failing at once.
            cmd.CommandText = "PRAGMA journal_mode=WAL; PRAGMA synchronous=FULL; PRAGMA busy_timeout=5000;"
            cmd.ExecuteNonQuery()
        End Using
        Return cn
    End Function

    Private Shared Sub Crear()
        Using cn = Conectar()
            ' With IF NOT EXISTS, running this on an existing file leaves its data alone. The
            ' UNIQUE on cola.intento rejects a second row with the same intento value.
            Ejecutar(cn,
                "CREATE TABLE IF NOT EXISTS espejo (ruta TEXT PRIMARY KEY, cuerpo TEXT NOT NULL, ts TEXT NOT NULL);" &
                "CREATE TABLE IF NOT EXISTS kv (clave TEXT PRIMARY KEY, valor TEXT NOT NULL);" &
                "CREATE TABLE IF NOT EXISTS cola (seq INTEGER PRIMARY KEY AUTOINCREMENT, tipo TEXT NOT NULL DEFAULT '', ruta TEXT NOT NULL DEFAULT '', intento TEXT NOT NULL UNIQUE, " &
                "  cuerpo TEXT NOT NULL, turno_local TEXT, creado TEXT NOT NULL DEFAULT '', estado TEXT NOT NULL DEFAULT 'PENDIENTE', resultado TEXT, nota TEXT," &
                "  intentos INTEGER NOT NULL DEFAULT 0, siguiente TEXT);" &
                "CREATE INDEX IF NOT EXISTS ix_cola_estado ON cola(estado, seq);" &
                "CREATE TABLE IF NOT EXISTS usuarios (usuario TEXT PRIMARY KEY, verificador TEXT NOT NULL, contexto TEXT NOT NULL, actualizado TEXT NOT NULL);")
        End Using
    End Sub

    Friend Shared Sub Ejecutar(cn As SqliteConnection, sql As String, ParamArray parametros As (String, Object)())
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            For Each p In parametros
                ' Passes a Nothing value to SQL as NULL.
                cmd.Parameters.AddWithValue(p.Item1, If(p.Item2, DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Shared Function Escalar(Of T)(sql As String, ParamArray parametros As (String, Object)()) As T
        Using cn = Conectar()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                Dim valor As Object
                For Each p In parametros
                    cmd.Parameters.AddWithValue(p.Item1, If(p.Item2, DBNull.Value))
                Next
                valor = cmd.ExecuteScalar()
                ' A NULL or missing result becomes Nothing, which is 0 when T is Integer.
                If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
                ' ChangeType narrows SQLite's Int64 results, for example COUNT(*) into Integer.
                Return CType(Convert.ChangeType(valor, GetType(T)), T)
            End Using
        End Using
    End Function

    Friend Shared Function Filas(sql As String, ParamArray parametros As (String, Object)()) As List(Of Object())
        Dim resultado As New List(Of Object())
        Using cn = Conectar()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                For Each p In parametros
                    cmd.Parameters.AddWithValue(p.Item1, If(p.Item2, DBNull.Value))
                Next
                Using lector = cmd.ExecuteReader()
                    While lector.Read()
                        Dim valores(lector.FieldCount - 1) As Object
                        lector.GetValues(valores)
                        For i = 0 To valores.Length - 1
                            ' Callers get Nothing instead of DBNull for NULL columns.
                            If IsDBNull(valores(i)) Then valores(i) = Nothing
                        Next
                        resultado.Add(valores)
                    End While
                End Using
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' If accion throws, the transaction is disposed without Commit, so it rolls back and the
    ''' exception reaches the caller. The function never returns False.
    ''' </summary>
    Friend Shared Function Transaccion(accion As Action(Of SqliteConnection)) As Boolean
        SyncLock _candado
            Using cn = Conectar()
                Using tx = cn.BeginTransaction()
                    accion(cn)
                    tx.Commit()
                End Using
            End Using
        End SyncLock
        Return True
    End Function

    Public Shared Sub GuardarEspejo(ruta As String, cuerpo As String)
        If Abierto Then
            Try
                SyncLock _candado
                    Using cn = Conectar()
                        ' Upsert by route: a second save for the same route replaces the body and
                        ' refreshes ts.
                        Ejecutar(cn, "INSERT INTO espejo(ruta,cuerpo,ts) VALUES(@r,@c,@t) ON CONFLICT(ruta) DO UPDATE SET cuerpo=@c, ts=@t",
                                 ("@r", ruta), ("@c", cuerpo), ("@t", Ahora()))
                    End Using
                End SyncLock
            Catch
            End Try
        End If
    End Sub

    Public Shared Function LeerEspejo(ruta As String) As String
        If Not Abierto Then Return Nothing
        Try
            Return Escalar(Of String)("SELECT cuerpo FROM espejo WHERE ruta=@r", ("@r", ruta))
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function LeerEspejoComo(patron As String) As String
        If Not Abierto Then Return Nothing
        Try
            ' The caller supplies the LIKE wildcards. The ISO text in ts sorts like time, so the
            ' newest match wins.
            Return Escalar(Of String)("SELECT cuerpo FROM espejo WHERE ruta LIKE @r ORDER BY ts DESC LIMIT 1", ("@r", patron))
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function ContarEspejo() As Integer
        If Not Abierto Then Return 0
        Try
            Return Escalar(Of Integer)("SELECT COUNT(*) FROM espejo")
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Unlike GuardarEspejo, errors here reach the caller. A closed store ignores the call.
    ''' </summary>
    Public Shared Sub GuardarValor(clave As String, valor As String)
        If Abierto Then
            SyncLock _candado
                Using cn = Conectar()
                    Ejecutar(cn, "INSERT INTO kv(clave,valor) VALUES(@k,@v) ON CONFLICT(clave) DO UPDATE SET valor=@v",
                             ("@k", clave), ("@v", valor))
                End Using
            End SyncLock
        End If
    End Sub

    Public Shared Function LeerValor(clave As String) As String
        If Not Abierto Then Return Nothing
        Try
            Return Escalar(Of String)("SELECT valor FROM kv WHERE clave=@k", ("@k", clave))
        Catch
            Return Nothing
        End Try
    End Function

    Public Shared Function Ahora() As String
        ' This fixed-width UTC format orders correctly by plain text comparison, which the ts
        ' ordering in LeerEspejoComo relies on.
        Return DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture)
    End Function

End Class

#End Region


End Namespace

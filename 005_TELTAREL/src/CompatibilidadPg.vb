Imports System.Text.RegularExpressions

''' <summary>
''' Puente de compatibilidad con PostgreSQL para el acceso a datos: lectura de
''' columnas por nombre, id del registro recien insertado y acciones acotadas
''' dentro de una transaccion.
''' </summary>
Public Module CompatibilidadPg

    ''' <summary>
    ''' PostgreSQL SQLSTATE for unique_violation; 23503 is foreign_key_violation.
    ''' </summary>
    Public Const ErrorLlaveDuplicada As String = "23505"
    Public Const ErrorFilaReferenciada As String = "23503"

    ' ------------------------------------------------------------------------
    ' Lectura de columnas por NOMBRE: GetOrdinal resuelve el nombre a su
    ' posicion en el resultado.
    ' ------------------------------------------------------------------------

    Public Function [GetString](ByVal dr As Npgsql.NpgsqlDataReader, ByVal columna As String) As String
        ' An unknown column name throws instead of returning a default, and these typed getters
        ' also fail on NULL.
        Return dr.GetString(dr.GetOrdinal(columna))
    End Function

    Public Function [GetInt32](ByVal dr As Npgsql.NpgsqlDataReader, ByVal columna As String) As Integer
        Return dr.GetInt32(dr.GetOrdinal(columna))
    End Function

    Public Function [GetInt64](ByVal dr As Npgsql.NpgsqlDataReader, ByVal columna As String) As Long
        Return dr.GetInt64(dr.GetOrdinal(columna))
    End Function

    Public Function [GetDecimal](ByVal dr As Npgsql.NpgsqlDataReader, ByVal columna As String) As Decimal
        Return dr.GetDecimal(dr.GetOrdinal(columna))
    End Function

    Public Function [GetDateTime](ByVal dr As Npgsql.NpgsqlDataReader, ByVal columna As String) As Date
        Return dr.GetDateTime(dr.GetOrdinal(columna))
    End Function

    Public Function [GetBoolean](ByVal dr As Npgsql.NpgsqlDataReader, ByVal columna As String) As Boolean
        Return dr.GetBoolean(dr.GetOrdinal(columna))
    End Function

    ' ------------------------------------------------------------------------
    ' Identidad del registro recien insertado: currval de la secuencia de la
    ' columna id de la tabla del INSERT, leida en la misma sesion.
    ' ------------------------------------------------------------------------

    Private ReadOnly _tablaDeInsert As New Regex(
        "INSERT\s+INTO\s+(?<tabla>(?:""[^""]+""|\w+)(?:\.(?:""[^""]+""|\w+))?)", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' Devuelve el id recien generado por el INSERT del <paramref name="cmd"/>:
    ''' la secuencia de su tabla leida en la misma sesion justo despues del
    ''' INSERT.
    ''' </summary>
    Public Function [LastInsertedId](ByVal cmd As Npgsql.NpgsqlCommand) As Long
        Dim m = _tablaDeInsert.Match(If(cmd.CommandText, ""))
        If Not m.Success Then
            Throw New InvalidOperationException(
                "LastInsertedId se pidio sobre un comando que no es un INSERT: " & Left(If(cmd.CommandText, ""), 120))
        End If

        Dim tabla = m.Groups("tabla").Value

        ' currval is per session, so it must run on the command's own connection and transaction,
        ' after that INSERT has executed.
        Using q As New Npgsql.NpgsqlCommand("SELECT currval(pg_get_serial_sequence(@tabla, 'id'))", cmd.Connection)
            q.Transaction = cmd.Transaction
            q.Parameters.AddWithValue("@tabla", tabla)

            Dim valor = q.ExecuteScalar()
            ' NULL comes back when the table has no serial or identity column named id.
            If valor Is Nothing OrElse IsDBNull(valor) Then
                Throw New InvalidOperationException(
                    "No se pudo obtener el id generado para la tabla '" & tabla &
                    "': revisa que su llave primaria se llame 'id' y sea de identidad.")
            End If

            Return Convert.ToInt64(valor)
        End Using
    End Function

    ' ------------------------------------------------------------------------
    ' Accion acotada con SAVEPOINT: si falla, se deshace solo lo suyo y la
    ' transaccion sigue viva. Sin transaccion: ejecuta tal cual.
    ' ------------------------------------------------------------------------

    Public Function IntentarSinRomperTransaccion(ByVal tx As Npgsql.NpgsqlTransaction,
                                                 ByVal etiqueta As String, ByVal accion As Action) As Boolean
        ' Without a transaction, any exception is swallowed and reported as False, and partial
        ' work is not undone.
        If tx Is Nothing Then
            Try
                accion.Invoke()
                Return True
            Catch
                Return False
            End Try
        End If

        ' A random suffix keeps repeated or nested calls with the same label from sharing a
        ' savepoint. For example, "alta cliente" becomes "sp_altacliente_" plus 8 hex characters.
        Dim punto As String = "sp_" & Regex.Replace(If(etiqueta, "x"), "[^A-Za-z0-9_]", "") &
                              "_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        tx.Save(punto)

        Try
            accion.Invoke()
            tx.Release(punto)
            Return True
        Catch
            ' Rolling back to the savepoint clears the failed state so the outer transaction stays
            ' usable. The exception is not rethrown.
            tx.Rollback(punto)
            Return False
        End Try
    End Function

End Module

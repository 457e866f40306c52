Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Npgsql
Imports NpgsqlTypes

''' <summary>Consulta de los cambios de precios registrados en sis_precios_cambios,
''' para saber que articulos cambiaron de precio desde una generacion o una fecha.</summary>
Public Module PreciosCambiosPos

    Private Const TablaCambios As String = "sis_precios_cambios"
    Private Const RecursoPrecios As String = "precios"

    ''' <summary>Generacion actual de cambios de precios.</summary>
    Public Function GeneracionActual(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Long
        Return GeneracionesCambios.LeerDeBase(cn, tx, RecursoPrecios)
    End Function

    ''' <summary>Articulos entre los ids dados cuyo precio cambio en una generacion
    ''' posterior a genDesde. No incluye los que no cambiaron.</summary>
    Public Function ArticulosCambiadosDesde(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                            genDesde As Long, articuloIds As IEnumerable(Of Integer),
                                            clienteId As Integer?) As List(Of Integer)
        ' The condition is a fixed literal. Only the generation number goes in as a parameter.
        Return Cambiados(cn, tx, "gen > @desde", genDesde, articuloIds, clienteId)
    End Function

    ''' <summary>Lo mismo pero por FECHA: articulos cuyo precio cambio despues de la
    ''' fecha dada.</summary>
    Public Function ArticulosCambiadosDesdeFecha(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                 desde As DateTime, articuloIds As IEnumerable(Of Integer),
                                                 clienteId As Integer?) As List(Of Integer)
        Return Cambiados(cn, tx, "fecha > @desde", desde, articuloIds, clienteId)
    End Function

    Private Function Cambiados(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                               condicion As String, desde As Object,
                               articuloIds As IEnumerable(Of Integer),
                               clienteId As Integer?) As List(Of Integer)
        ' A null sequence is treated as empty. Distinct means a repeated article comes back only
        ' once.
        Dim ids() As Integer = If(articuloIds, Enumerable.Empty(Of Integer)()).Distinct().ToArray()
        Dim r As New List(Of Integer)
        If ids.Length = 0 Then Return r
        ' If the change table does not exist, nothing counts as changed, instead of the query
        ' failing.
        Using cmdTabla As New NpgsqlCommand("SELECT to_regclass('" & TablaCambios & "') IS NOT NULL", cn)
            If tx IsNot Nothing Then cmdTabla.Transaction = tx
            If Not Convert.ToBoolean(cmdTabla.ExecuteScalar()) Then Return r
        End Using
        'Cambio global (sin articulo ni cliente, o del cliente dado): cuentan como
        'cambiados todos los articulos, sin detalle por articulo
        Dim sqlG As String = "SELECT EXISTS (SELECT 1 FROM " & TablaCambios &
            " WHERE " & condicion &
            " AND ((articulo_id IS NULL AND cliente_id IS NULL)" &
            If(clienteId.HasValue, " OR cliente_id = @cli", "") & "))"
        Using cmd As New NpgsqlCommand(sqlG, cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@desde", desde)
            If clienteId.HasValue Then cmd.Parameters.AddWithValue("@cli", clienteId.Value)
            ' A global or client-wide change marks every requested id as changed, and the
            ' per-article query is skipped.
            If Convert.ToBoolean(cmd.ExecuteScalar()) Then
                r.AddRange(ids)
                Return r
            End If
        End Using
        'Cambios puntuales: los articulo_id del documento que tuvieron cambio
        Using cmd As New NpgsqlCommand(
                "SELECT DISTINCT articulo_id FROM " & TablaCambios &
                " WHERE " & condicion & " AND articulo_id = ANY(@ids)", cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@desde", desde)
            ' An explicit integer array type, so ANY(@ids) compares integers with the integer
            ' articulo_id.
            cmd.Parameters.Add(New NpgsqlParameter("@ids", NpgsqlDbType.Array Or NpgsqlDbType.Integer) With {.Value = ids})
            Using dr As NpgsqlDataReader = cmd.ExecuteReader
                While dr.Read
                    r.Add(dr.GetInt32(0))
                End While
            End Using
        End Using
        ' Order is not guaranteed. Callers should use Contains rather than rely on position.
        Return r
    End Function

End Module

Option Strict On
Option Explicit On

Imports Npgsql

''' <summary>Herramientas de impuestos del SAT.
''' El precio de venta siempre es el NETO: el sistema lo guarda sin impuestos
''' (sin IVA ni IEPS) y desglosa los impuestos solo. Por eso SOLO existen los
''' impuestos del SAT: un impuesto &quot;con tasa negativa&quot; se reemplaza por el
''' impuesto del SAT con la MISMA tasa pero en positivo (-&gt; +).</summary>
Public Module PrecioNetoPos
    ''' <summary>Expresion SQL que resuelve el impuesto del SAT con la misma tasa que
    ''' la alias.tasa (negativa en origen) pero en positivo, del mismo tipo y empresa.
    ''' Devuelve NULL si el SAT no trae ese impuesto en positivo.</summary>
    Private Function SqlEquivalenteSat(ByVal aliasImpuesto As String) As String
        ' The alias is pasted into the SQL text, so it must be a table alias from the calling
        ' query. ORDER BY e.id LIMIT 1 makes the choice repeatable: when several active taxes
        ' match, the lowest id wins.
        Dim a As String = aliasImpuesto
        Return "(SELECT e.id FROM cat_impuestos e " &
               "WHERE e.empresa_id = " & a & ".empresa_id " &
               "AND e.tipo = " & a & ".tipo " &
               "AND e.tasa = -" & a & ".tasa " &
               "AND e.activo = true ORDER BY e.id LIMIT 1)"
    End Function
    ''' <summary>Bloqueo duro: lanza una excepcion con instrucciones de migracion si
    ''' alguno de los impuestos (ids) que se van a asignar tiene tasa negativa.
    ''' Se usa al dar de alta o modificar una familia, un articulo o un cliente.</summary>
    Public Sub ExigirImpuestosSat(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction,
                                  ByVal impuestoIds As IEnumerable(Of Integer?),
                                  Optional ByVal que As String = "El articulo")
        ' Null ids and ids of zero or less count as "no tax". Distinct makes each tax get reported
        ' only once.
        Dim ids = impuestoIds.
            Where(Function(x) x.HasValue AndAlso x.Value > 0).
            Select(Function(x) x.Value).Distinct().ToList()
        ' With no real ids, no query runs and nothing is thrown.
        If ids.Count = 0 Then Exit Sub
        Dim problemas As New List(Of String)
        ' The third column is NULL when there is no positive equivalent, and that selects the
        ' generic instruction below.
        Using cmd As New NpgsqlCommand("SELECT i.nombre, i.codigo, (SELECT e.nombre FROM cat_impuestos e WHERE e.id = " & SqlEquivalenteSat("i") & ") " &
                                       "FROM cat_impuestos i WHERE i.id = ANY(@ids) AND i.tasa < 0 ORDER BY i.id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@ids", ids.ToArray())
            Using dr As NpgsqlDataReader = cmd.ExecuteReader
                While dr.Read
                    problemas.Add("- " & dr.GetString(0) & " (" & dr.GetString(1) & "): usa en su lugar " &
                                  If(dr.IsDBNull(2),
                                     "el impuesto del SAT con la misma tasa en positivo (dalo de alta en Catalogos > Impuestos)",
                                     """" & dr.GetString(2) & """") & ".")
                End While
            End Using
        End Using
        ' All offending taxes are collected first, so one exception lists every one of them.
        ' Rolling back tx is left to the caller.
        If problemas.Count > 0 Then
            Throw New InvalidOperationException(que & " no puede llevar un impuesto con tasa negativa:" & vbCrLf & vbCrLf &
                String.Join(vbCrLf, problemas) & vbCrLf & vbCrLf &
                "Solo existen los impuestos del SAT. El precio se sigue capturando NETO (lo que paga el cliente): " &
                "el sistema lo guarda sin impuestos y los desglosa solo.")
        End If
    End Sub
    ''' <summary>Pasa las casillas de impuesto de las FAMILIAS (cat_lineas_articulo:
    ''' impuesto_id e impuesto2_id) que todavia tengan un impuesto con tasa negativa
    ''' al impuesto del SAT con la misma tasa en positivo. Idempotente: una vez pasadas
    ''' ya no tienen tasa negativa y el UPDATE ya no las toca. filtroEmpresa se agrega
    ''' tal cual al WHERE (&quot;&quot; para todas las empresas).</summary>
    Public Function PasarFamiliasASat(ByVal cn As NpgsqlConnection, ByVal filtroEmpresa As String) As Integer
        Dim total As Integer = 0
        ' Each column is updated on its own, because either tax slot of a family can hold a
        ' negative rate.
        For Each columna As String In New String() {"impuesto_id", "impuesto2_id"}
            ' filtroEmpresa goes in right after the last condition, so it must be empty or start
            ' with " AND". The IS NOT NULL check leaves a slot untouched when there is no
            ' equivalent, instead of setting it to NULL.
            Using cmd As New NpgsqlCommand("
UPDATE cat_lineas_articulo l
SET " & columna & " = " & SqlEquivalenteSat("i") & "
FROM cat_impuestos i
WHERE i.id = l." & columna & " AND i.tasa < 0
  AND " & SqlEquivalenteSat("i") & " IS NOT NULL" & filtroEmpresa, cn)
                ' A family fixed in both columns counts twice in total.
                total += cmd.ExecuteNonQuery()
            End Using
        Next
        ' Nothing is logged when no row changed, so repeated runs leave no log entries.
        If total > 0 Then
            Bitacora.RegistrarBitacora("CORREGIR", "cat_lineas_articulo", "impuestos-sat",
                CStr(total) & " casilla(s) de familia con tasa negativa pasadas a su impuesto del SAT (docs/91)")
        End If
        Return total
    End Function
End Module

Imports System.Collections.Generic
Imports Npgsql
Imports NpgsqlTypes
Imports TELTAREL.Bitacora

''' <summary> Configuracion de la elegibilidad para prestamos y adelantos del
'''   Post Nomina: la ventana de periodos que el empleado debio GANAR los bonos
'''   antes de poder pedir uno. Su valor vive en sis_empresa_configuracion; 0 =
'''   sin restriccion. Jamas bloquea el flujo manual.
'''   Los conceptos exigidos se identifican por su NOMBRE (Puntualidad, Asistencia). </summary>
Public Module NominaElegibilidadPos

    ''' <summary>Conceptos que deben haberse ganado para poder prestar/adelantar.</summary>
    Private ReadOnly ConceptosExigidos() As String = {"Puntualidad", "Asistencia"}

    ''' <summary>Dias de la ventana; 0 = sin restriccion. No truena nada si la tabla
    '''   o la columna no existen.</summary>
    Public Function DiasConfigurados() As Integer
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' Only the row with id 1 is read. If there is no such row, ExecuteScalar gives
                ' Nothing and the result is 0.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(dias_elegibilidad_prestamo,0) FROM sis_empresa_configuracion WHERE id=1", cn)
                    Dim r = cmd.ExecuteScalar()
                    If r Is Nothing OrElse Convert.IsDBNull(r) Then Return 0
                    ' A negative stored value is treated as 0, meaning no restriction.
                    Return Math.Max(0, Convert.ToInt32(r))
                End Using
            End Using
        Catch
            ' Any error, including a missing table or column, means no restriction.
            Return 0
        End Try
    End Function

    Public Sub GuardarDias(dias As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sis_empresa_configuracion SET dias_elegibilidad_prestamo=@d WHERE id=1", cn)
                ' The stored value is clamped to 0..3650; -5 stores 0 and 5000 stores 3650. Errors
                ' here are not caught and reach the caller.
                cmd.Parameters.AddWithValue("@d", Math.Max(0, Math.Min(3650, dias)))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("CONFIG_ELEGIBILIDAD_PRESTAMO", "sis_empresa_configuracion",
                                   1, "Dias de elegibilidad para prestamos y adelantos: " & Math.Max(0, Math.Min(3650, dias)) & ".")
    End Sub

    ''' <summary>Evalua si el empleado califica: en CADA semana cerrada reciente
    '''   dentro de la ventana gano Puntualidad y Asistencia. Si no hay ninguna
    '''   semana cerrada dentro de la ventana no cumple (no hay como comprobarlo)
    '''   salvo que la evaluacion se desactive (0 dias). Solo informa.</summary>
    Public Function Evaluar(empleadoId As Integer) As ElegibilidadPrestamoDTO
        Dim res As New ElegibilidadPrestamoDTO With {.Cumple = True, .Evaluada = False, .Motivo = ""}
        Dim dias As Integer = DiasConfigurados()
        res.DiasVentana = dias
        ' With the window off or a bad id, nothing is queried and the result allows the request
        ' with Evaluada False.
        If dias <= 0 OrElse empleadoId <= 0 Then Return res

        'Semanas (prenominas) CERRADAS que caen dentro de la ventana reciente
        'donde el empleado tiene conceptos exigidos. Para cada semana se
        'revisa si gano Puntualidad y Asistencia: importe > 0. Criterio "semanas
        'ganadas": cada semana en la que tuvo algo que cobrar debio cumplir los
        'bonos para poder cobrar.
        Dim sqlSemanas As String =
            "SELECT n.id, to_char(n.fecha_inicio,'DD/MM/YYYY') AS del, to_char(n.fecha_fin,'DD/MM/YYYY') AS al, " &
            "  SUM(CASE WHEN d.importe > 0 THEN 1 ELSE 0 END) AS ganados, COUNT(*) AS exigidos " &
            "FROM nom_prenominas n " &
            "INNER JOIN nom_prenomina_detalle_conceptos d ON d.prenomina_id = n.id AND d.empleado_id = @emp " &
            "INNER JOIN nom_conceptos c ON c.id = d.concepto_id " &
            "WHERE n.estado = 'CERRADA' AND n.fecha_fin >= CURRENT_DATE - @dias " &
            "  AND c.nombre IN ('" & String.Join("','", ConceptosExigidos) & "') " &
            "  AND NOT (d.importe = 0 AND d.observacion LIKE 'Dado de baja%' " &
            "           AND NOT EXISTS (SELECT 1 FROM nom_prenomina_capturas pc " &
            "                           WHERE pc.empleado_id = d.empleado_id AND pc.concepto_id = d.concepto_id " &
            "                             AND pc.fecha_inicio = n.fecha_inicio AND pc.fecha_fin = n.fecha_fin " &
            "                             AND pc.activo AND pc.cancelado)) " &
            "GROUP BY n.id, n.fecha_inicio, n.fecha_fin ORDER BY n.fecha_fin"
        ' The query gives one row per closed payroll in the window that has required-concept lines
        ' for the employee. A zero line whose observation starts with "Dado de baja" is left out
        ' unless an active, cancelled capture matches its employee, concept and dates.
        Dim semanasRevisadas As Integer = 0
        Dim semanasMalas As New List(Of String)()
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(sqlSemanas, cn)
                    cmd.Parameters.AddWithValue("@emp", empleadoId)
                    ' In PostgreSQL, CURRENT_DATE - integer is the date that many days back. A
                    ' payroll ending on that day still counts.
                    cmd.Parameters.AddWithValue("@dias", dias)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            semanasRevisadas += 1
                            Dim ganados = Convert.ToInt32(rd("ganados"))
                            Dim exigidos = Convert.ToInt32(rd("exigidos"))
                            ' exigidos counts lines, not distinct concepts. Any line with an
                            ' amount of zero or less marks the whole week as not earned.
                            If ganados < exigidos Then semanasMalas.Add(rd("del").ToString() & " - " & rd("al").ToString())
                        End While
                    End Using
                End Using
            End Using
            res.Evaluada = True
            res.SemanasRevisadas = semanasRevisadas
            ' An empty window fails instead of passing, because there is nothing to prove the
            ' bonuses were earned.
            If semanasRevisadas = 0 Then
                'Sin semana cerrada dentro de la ventana no hay como comprobarlo.
                res.Cumple = False
                res.Motivo = "No tiene ninguna nomina cerrada en los ultimos " & dias & " dias, asi que todavia no hay con que comprobar que viene ganando sus bonos."
            ElseIf semanasMalas.Count > 0 Then
                res.Cumple = False
                res.Motivo = "No gano " & String.Join(" y ", ConceptosExigidos) & " en " & semanasMalas.Count &
                             If(semanasMalas.Count = 1, " nomina", " nominas") & " de las " & semanasRevisadas &
                             " cerradas en los ultimos " & dias & " dias:" & Environment.NewLine &
                             "   - " & String.Join(Environment.NewLine & "   - ", semanasMalas)
            End If
        Catch ex As Exception
            'No bloquear si falla la consulta: se permite y se advierte el motivo.
            res.Evaluada = False : res.Cumple = True
            ' Motivo carries the exception text so the user sees why the check was skipped.
            res.Motivo = "No se pudo comprobar la elegibilidad: " & ex.Message
        End Try
        Return res
    End Function

End Module
''' <summary>Resultado de la evaluacion de elegibilidad. Solo informa.</summary>
Public Class ElegibilidadPrestamoDTO
    ''' <summary>
    ''' True also when nothing was evaluated; read it together with Evaluada.
    ''' </summary>
    Public Property Cumple As Boolean
    ''' <summary>True si se pudo evaluar (hay ventana e historial).</summary>
    Public Property Evaluada As Boolean
    Public Property DiasVentana As Integer
    ''' <summary>Cuantas semanas cerradas dentro de la ventana tuvieron actividad.</summary>
    Public Property SemanasRevisadas As Integer
    ''' <summary>Texto para mostrarle al usuario si no cumple.</summary>
    Public Property Motivo As String
End Class

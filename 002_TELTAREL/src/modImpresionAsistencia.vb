''' <summary>
''' Impresion de la asistencia de los reportes de nomina: los dias de un empleado (o de todos los
''' de la sucursal, uno tras otro) con sus puntuales, retardos y faltas, por la misma hoja que
''' imprime cualquier rejilla (modImpresionGrid).
''' </summary>
Public Module modImpresionAsistencia

    ''' <summary>
    ''' A column missing from an employee's Dias table prints blank instead of failing. These widths
    ''' add up to 660, which is under the 750 at which ImprimirGrid switches to landscape.
    ''' </summary>
    Private ReadOnly Columnas As (Nombre As String, Titulo As String, Ancho As Integer)() =
        {("Dia", "Dia", 190), ("Entrada", "Entrada", 60), ("Checo", "Checo", 70), ("Retardo", "Retardo", 60),
         ("Salida", "Salida", 60), ("Salio", "Salio", 70), ("Observacion", "Observacion", 150)}

    Public Sub ImprimirEmpleado(asistencia As AsistenciaDeEmpleado, sucursal As String, desde As Date, hasta As Date, dueno As Form)
        Imprimir({asistencia}, $"Asistencia de {asistencia.Numero} {asistencia.Nombre}", sucursal, desde, hasta, False)
    End Sub

    Public Sub ImprimirTodos(asistencias As List(Of AsistenciaDeEmpleado), sucursal As String, desde As Date, hasta As Date, dueno As Form)
        Imprimir(asistencias, "Asistencia de la sucursal", sucursal, desde, hasta, True)
    End Sub

    ''' <summary>
    ''' Builds a grid that is never shown, filled with strings, so the sheet layout of ImprimirGrid
    ''' can be reused; the grid is disposed once the preview closes.
    ''' </summary>
    Private Sub Imprimir(asistencias As IEnumerable(Of AsistenciaDeEmpleado), titulo As String, sucursal As String,
                         desde As Date, hasta As Date, conEmpleado As Boolean)
        Using grid As New DataGridView With {.AllowUserToAddRows = False}
            ' With the 190-wide Empleado column the widths reach 850, so the whole-branch report
            ' prints landscape.
            If conEmpleado Then grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Empleado", .HeaderText = "Empleado", .Width = 190})
            For Each c In Columnas
                grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Nombre, .HeaderText = c.Titulo, .Width = c.Ancho})
            Next
            Dim totales As New List(Of Dictionary(Of String, Object))
            For Each a In asistencias
                ' Such entries are skipped entirely, including their totals row.
                If a Is Nothing OrElse a.Dias Is Nothing Then Continue For
                For Each r As DataRow In a.Dias.Rows
                    Dim valores = Columnas.Select(Function(c) CObj(If(a.Dias.Columns.Contains(c.Nombre), Convert.ToString(r(c.Nombre)), ""))).ToList()
                    ' Index 0 lines up with the Empleado column, which was added before the
                    ' others.
                    If conEmpleado Then valores.Insert(0, $"{a.Numero} {a.Nombre}")
                    grid.Rows.Add(valores.ToArray())
                Next
                ' Each employee gets one totals row. ImprimirGrid puts etiqueta in the first
                ' column and matches the Observacion key to that column by name, ignoring case.
                totales.Add(New Dictionary(Of String, Object) From {
                    {"etiqueta", If(conEmpleado, $"{a.Numero} {a.Nombre}", "Totales")},
                    {"Observacion", $"Puntuales {a.Puntuales}, retardos {a.Retardos}, faltas {a.Faltas}"}})
            Next
            ' The subtitle shows both dates as day/month/year, and no signature lines are
            ' requested.
            modImpresionGrid.ImprimirGrid(grid, titulo, $"{sucursal}   del {desde:dd/MM/yyyy} al {hasta:dd/MM/yyyy}", Nothing, totales)
        End Using
    End Sub

End Module

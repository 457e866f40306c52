''' <summary>Las migraciones de la base que faltan en el servidor: se listan, se confirman y se aplican en orden.</summary>
Public Module MigracionesUi

    ''' <summary>
    ''' Stand-alone version of the same flow, driven only by message boxes: read, confirm with the
    ''' list, apply in order.
    ''' </summary>
    Public Sub EjecutarConAviso()
        Dim pendientes As List(Of EstadoMigracionDTO)
        Try
            ' Sorted by Version so migrations go in that order no matter how the server lists
            ' them.
            pendientes = ClienteApi.ObtenerEstadosMigraciones().Where(Function(m) Not m.Aplicada).OrderBy(Function(m) m.Version).ToList()
        Catch ex As Exception
            ' If the state cannot be read, the user is warned and nothing is applied.
            MessageBox.Show("No se pudo leer el estado de las migraciones: " & ex.Message, "Migraciones", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If pendientes.Count = 0 Then
            MessageBox.Show("La base de datos no tiene migraciones pendientes.", "Migraciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim lista = String.Join(Environment.NewLine, pendientes.Select(Function(m) m.Version & "  " & m.Descripcion))
        ' Anything but Yes leaves the database untouched.
        If MessageBox.Show("Faltan " & pendientes.Count & " migracion(es):" & Environment.NewLine & Environment.NewLine & lista &
                           Environment.NewLine & Environment.NewLine & "¿Aplicarlas ahora?", "Migraciones",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim aplicadas = 0
        For Each m In pendientes
            Dim r As ResultadoMigracionDTO
            Try
                r = ClienteApi.AplicarMigracion(m.Version)
            Catch ex As Exception
                ' An exception becomes a failed result, so one stop path handles both kinds of
                ' failure.
                r = New ResultadoMigracionDTO With {.Exitosa = False, .MensajeError = ex.Message}
            End Try
            ' Se detiene en la primera que falla: las siguientes pueden depender de ella.
            If r Is Nothing OrElse Not r.Exitosa Then
                ' The count tells how far it got. Example: four pending and the third fails
                ' reports "Se aplicaron 2".
                MessageBox.Show("Se aplicaron " & aplicadas & ". La migracion " & m.Version & " fallo: " & If(r?.MensajeError, ""),
                                "Migraciones", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            aplicadas += 1
        Next
        MessageBox.Show("Se aplicaron las " & aplicadas & " migraciones.", "Migraciones", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Module

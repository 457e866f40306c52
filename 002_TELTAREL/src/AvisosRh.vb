''' <summary>
''' Los avisos de Recursos Humanos al entrar: cuantas autorizaciones (permisos, vacaciones) esperan
''' respuesta en la sucursal, y cuales siguen sin resolver aunque su fecha ya empezo.
''' </summary>
Public Module AvisosRh

    ''' <summary>
    ''' Runs only with the rhAutorizaciones permission and counts the pending authorizations of the
    ''' main branch. If the call fails, it returns without a message. A count of zero shows nothing,
    ''' and a count of exactly 1 uses the singular text.
    ''' </summary>
    Public Sub RevisarAutorizaciones()
        If Not Sesion.TienePermiso("rhAutorizaciones") Then Return
        Dim pendientes As Integer
        Try
            pendientes = ClienteApi.RhAutorizacionesPendientes(Sesion.SucursalPrincipalID)
        Catch
            Return
        End Try
        If pendientes > 0 Then
            MessageBox.Show(If(pendientes = 1, "Hay 1 autorizacion de Recursos Humanos esperando respuesta.",
                                               "Hay " & pendientes & " autorizaciones de Recursos Humanos esperando respuesta.") &
                            Environment.NewLine & "Se atienden en Recursos Humanos > Autorizaciones.",
                            "Recursos Humanos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Asks for the PENDIENTE authorizations of the main branch and keeps only those whose "desde"
    ''' date is before today. Dates are compared without their time, so one that starts today is not
    ''' counted. Rows with a null "desde" are skipped, and a null table or one without that column
    ''' ends quietly.
    ''' </summary>
    Public Sub RecordarAutorizacionesVencidas()
        If Not Sesion.TienePermiso("rhAutorizaciones") Then Return
        Dim tabla As DataTable
        Try
            tabla = ClienteApi.RhAutorizaciones("PENDIENTE", Sesion.SucursalPrincipalID)
        Catch
            Return
        End Try
        If tabla Is Nothing OrElse Not tabla.Columns.Contains("desde") Then Return
        Dim vencidas = tabla.Rows.Cast(Of DataRow)().
            Where(Function(r) Not IsDBNull(r("desde")) AndAlso Convert.ToDateTime(r("desde")).Date < Date.Today).ToList()
        If vencidas.Count = 0 Then Return
        ' Only the first 10 are listed, but the message gives the full count: 13 overdue show "13"
        ' above 10 lines. Missing "empleado" or "incidencia" columns leave that part of the line
        ' blank.
        Dim lista = String.Join(Environment.NewLine, vencidas.Take(10).Select(Function(r)
            Return Convert.ToDateTime(r("desde")).ToString("dd/MM/yyyy") & "  " &
                   If(tabla.Columns.Contains("empleado"), Convert.ToString(r("empleado")), "") & "  " &
                   If(tabla.Columns.Contains("incidencia"), Convert.ToString(r("incidencia")), "")
        End Function))
        MessageBox.Show("Siguen sin resolver " & vencidas.Count & " autorizacion(es) cuya fecha ya empezo:" &
                        Environment.NewLine & Environment.NewLine & lista, "Recursos Humanos",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

End Module

' Runs the form's three-step import from the time-clock database into the chosen company: it loads
' the saved connection when the company changes, tests and saves a connection, analyzes, and then
' simulates or imports. Each action copies _api into a local before awaiting and runs its HTTP
' call on a worker through Task.Run. Each action is wrapped in Ocupado(True)/Ocupado(False), so
' buttons and closing stay blocked while it runs. State moves forward through shared fields: _api
' enables analysis, _analisis enables simulation, and _simulacionBuena enables the real import.
' Errors are caught and shown through PintarConexion with the innermost exception message.
Partial Public Class ImportarChecadorForm

    ' ==================================================================
    '  Empresa elegida en el combo.
    ' ==================================================================
    Private Class Empresa
        Public Property Esquema As String
        Public Property Nombre As String
        Public Overrides Function ToString() As String
            ' The combo shows this text, so the placeholder entry with an empty schema shows only
            ' its name.
            If Esquema = "" Then Return Nombre
            Return Nombre & "   (" & Esquema & ")"
        End Function
    End Class

    ''' <summary>
    ''' Runs on the first Shown and on each user change of the combo. _api is cleared first so no
    ''' step can run against the previous company while the new one loads; if anything fails it
    ''' stays Nothing and only the error is shown.
    ''' </summary>
    Private Async Function CambiarEmpresa() As Task
        Dim seleccionada = TryCast(cboEmpresa.SelectedItem, Empresa)
        If seleccionada Is Nothing Then Return

        _api = Nothing
        Reiniciar()
        Ocupado(True, "Leyendo " & seleccionada.Nombre & "...")

        Try
            ' La id sale de tes_empresas.
            Dim leido = Await Task.Run(Function() As (PanelApi, ConexionChecadorDTO)
                                           ' A zero id is treated as no row, which stops before
                                           ' any API client is built.
                                           Dim id = Implementacion.EmpresaIdDelEsquema(_conexion, _conexion.BaseDatos, seleccionada.Esquema)
                                           If id = 0 Then Throw New InvalidOperationException("La empresa elegida no tiene renglon en tes_empresas.")
                                           ' The client is bound to the local HTTP port, the
                                           ' schema and that id, and the saved connection is
                                           ' fetched with it in the same background call.
                                           Dim api = New PanelApi(ServicioRp.PuertoHttp(), seleccionada.Esquema, id)
                                           Return (api, api.Obtener(Of ConexionChecadorDTO)("/api/importaciones/checador/conexion"))
                                       End Function)
            _api = leido.Item1
            Dim guardada = leido.Item2

            ' Se precarga la conexión guardada.
            txtServidor.Text = If(guardada?.Server, "")
            ' With no saved connection the fields are blanked and the port shows 3306.
            txtPuerto.Text = If(guardada Is Nothing, "3306", guardada.Puerto.ToString())
            txtUsuario.Text = If(guardada?.Usuario, "")
            ClaveGuardada.Mostrar(txtPassword, If(guardada?.Password, ""))
            txtBase.Text = If(guardada?.BaseDatos, "")

            ' Shown neutral (Nothing) because only a lookup happened, not a connection test; a
            ' blank saved server counts as none.
            PintarConexion(Nothing, $"Destino: {seleccionada.Nombre}, base {_conexion.BaseDatos}. Conexion guardada al checador: " &
                If(String.IsNullOrWhiteSpace(guardada?.Server), "ninguna todavia.",
                    $"{guardada.BaseDatos} en {guardada.Server}:{guardada.Puerto}."))

        Catch ex As Exception
            PintarConexion(False, ex.GetBaseException().Message)
        Finally
            Ocupado(False)
        End Try
    End Function

    ' ==================================================================
    '  Acción 1: conectar. Si no es exitosa, no guarda.
    ' ==================================================================
    Private Async Sub Conectar(sender As Object, e As EventArgs)
        If _api Is Nothing Then Return
        Dim conexion = Capturada()
        If conexion.Server = "" OrElse conexion.BaseDatos = "" Then
            PintarConexion(False, "Captura al menos el servidor y la base de datos del checador.")
            Return
        End If

        ' The local copy keeps the background lambdas on this client even if the field is replaced
        ' while awaiting.
        Dim api = _api
        ' Any previous analysis or simulation is dropped, because it may belong to a different
        ' connection.
        Reiniciar()
        Ocupado(True, $"Conectando con {conexion.BaseDatos} en {conexion.Server}...")
        Try
            Dim resultado = Await Task.Run(Function() api.Postear(Of ResultadoConexionChecadorDTO)(
                "/api/importaciones/checador/probar-conexion", conexion))
            If resultado.Exitoso Then
                ' The save request is sent only after a successful test, so a failed test leaves
                ' the stored connection as it was.
                Await Task.Run(Sub() api.Postear(Of Object)("/api/importaciones/checador/conexion/guardar", conexion))
                PintarConexion(True, resultado.Mensaje & "  Guardada.")
            Else
                PintarConexion(False, resultado.Mensaje & "  No se guardo.")
            End If
        Catch ex As Exception
            PintarConexion(False, ex.GetBaseException().Message)
        Finally
            Ocupado(False)
        End Try
    End Sub

    ' ==================================================================
    '  Acción 2: analizar, con la conexión capturada ya guardada.
    ' ==================================================================
    Private Async Sub Analizar(sender As Object, e As EventArgs)
        If _api Is Nothing Then Return
        Dim api = _api
        Dim confirmada = Capturada()
        Reiniciar()
        Ocupado(True, "Analizando la base de checador (los conteos son exactos: en una base con anos de historia tarda)...")
        Try
            ' Por si cambiaron los cuadros después de conectar: se guarda y se
            ' analiza con exactamente lo que quedó guardado.
            Await Task.Run(Sub() api.Postear(Of Object)("/api/importaciones/checador/conexion/guardar", confirmada))
            ' _analisis stays Nothing on any failure, which keeps simulation disabled.
            _analisis = Await Task.Run(Function() api.Obtener(Of AnalisisChecadorDTO)(
                "/api/importaciones/checador/analizar"))
            PintarConexion(Nothing, $"Analizado contra {confirmada.BaseDatos} en {confirmada.Server}.")
        Catch ex As Exception
            PintarConexion(False, "No fue posible analizar: " & ex.GetBaseException().Message)
            _analisis = Nothing
        Finally
            Ocupado(False)
        End Try
        ' Runs after Ocupado(False) so its PintarBotones sees the form idle; it also handles a
        ' Nothing analysis by showing an error summary.
        MostrarAnalisis()
    End Sub

    ' ==================================================================
    '  Acción 3: importar / simular. Mismo endpoint, distinto flag.
    ' ==================================================================
    Private Async Sub Copiar(simular As Boolean)
        If _api Is Nothing Then Return
        ' elegida can be Nothing, in which case the prompt shows an empty company name.
        Dim elegida = TryCast(cboEmpresa.SelectedItem, Empresa)
        If Not simular Then
            ' La importación de verdad no deshace nada si sale mal: se avisa
            ' antes de meterse, que no le agarre por sorpresa al usuario.
            Dim respuesta = MessageBox.Show(
                $"Vas a importar la base de checador '{txtBase.Text.Trim()}' ({txtServidor.Text.Trim()}) a {elegida?.Nombre}, base {_conexion.BaseDatos}." &
                Environment.NewLine & Environment.NewLine &
                "Se escriben empleados, checadas, nomina y timbres, en UNA transaccion: si algo falla no queda nada a medias, pero si termina bien NO hay boton para deshacerlo." &
                Environment.NewLine & Environment.NewLine &
                "La simulacion ya salio bien. ¿Importar de verdad?",
                Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
            ' No is the default button, so Enter cancels, and any answer other than Yes returns
            ' before the form goes busy.
            If respuesta <> DialogResult.Yes Then Return
        End If

        Dim api = _api
        ' Stays Nothing when the call throws, and the check after Finally then skips rendering.
        Dim resultado As ResultadoImportacionChecadorDTO = Nothing
        Ocupado(True, If(simular, "Simulando la importacion completa (termina en ROLLBACK, no escribe nada)...", "Importando de verdad..."))
        Try
            resultado = Await Task.Run(Function() api.Postear(Of ResultadoImportacionChecadorDTO)(
                "/api/importaciones/checador/importar", New OpcionesImportacionChecadorDTO() With {.Simular = simular}))
        Catch ex As Exception
            PintarConexion(False, "No fue posible " & If(simular, "simular", "importar") & ": " & ex.GetBaseException().Message)
        Finally
            Ocupado(False)
        End Try
        If resultado Is Nothing Then Return
        MostrarResultado(resultado)
        ' Only a successful simulation enables the real import; a real import or a failed
        ' simulation turns it off, so each import needs a fresh successful simulation.
        _simulacionBuena = simular AndAlso resultado.Exitoso
        ' Discarding the analysis after a successful import disables simulation until the user
        ' analyzes again.
        If Not simular AndAlso resultado.Exitoso Then _analisis = Nothing
        PintarBotones()
    End Sub

End Class

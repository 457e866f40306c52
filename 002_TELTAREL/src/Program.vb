Module Program

    Sub Main(args As String())
        ' This makes legacy Windows code pages available through Encoding.GetEncoding on .NET 8.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        Sesion.UnaSesionPorProceso = True
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Recorridos de QA: no abren la app y cierran con su código de salida.
        If args IsNot Nothing AndAlso args.Any(Function(a) a.StartsWith("--qa-", StringComparison.OrdinalIgnoreCase)) Then
            ' QA runs end here, before the global exception handler is installed.
            Environment.ExitCode = QaRecorrido.Ejecutar(args)
            QaRecorrido.DesecharVentanas()
            Return
        End If
        ' Manejo global de excepciones no capturadas (a nivel de UI).
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, AddressOf ManejarExcepcionDeInterfaz
        Application.Run(New LoginForm())
    End Sub

    Private Sub ManejarExcepcionDeInterfaz(remitente As Object, e As System.Threading.ThreadExceptionEventArgs)
        ' Sesión caducada: no es un error de código. Avisamos y reiniciamos
        ' la app en vez de mostrar el mensaje de "error inesperado".
        If TypeOf e.Exception Is SesionExpiradaException Then
            MessageBox.Show(e.Exception.Message, "Sesion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Application.Restart()
            Return
        End If
        ' Reportar al servidor y mostrar al usuario.
        ClienteApi.ReportarErrorCliente(If(Form.ActiveForm IsNot Nothing, Form.ActiveForm.GetType().Name & " - " & Form.ActiveForm.Text, ""), e.Exception.ToString())
        MessageBox.Show(e.Exception.ToString(), "Error inesperado", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

End Module

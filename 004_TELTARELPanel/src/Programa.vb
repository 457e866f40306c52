''' <summary>
''' Dispatches on the first command-line argument. Four switches run a non-visual import or copy
''' routine, and its integer result becomes the process exit code, so no Windows Forms setup
''' happens. Any other start sets up visual styles. With "--abrir" and a mode word it opens that one
''' form, and otherwise it opens the main panel.
''' </summary>
Public Module Programa
    <STAThread()> Public Sub Main(ByVal args As String())
        If args.Length > 0 AndAlso String.Equals(args(0), "--importar-teltarel", StringComparison.OrdinalIgnoreCase) Then
            ' Skip(1) drops the switch itself, so the routine receives only the arguments that
            ' follow it.
            Environment.ExitCode = ImportarTeltarel.CorrerLinea(args.Skip(1).ToArray())
            Return
        End If
        If args.Length > 0 AndAlso String.Equals(args(0), "--fotos-aba", StringComparison.OrdinalIgnoreCase) Then
            Environment.ExitCode = ImportacionAba.Linea(args.Skip(1).ToArray())
            Return
        End If
        If args.Length > 0 AndAlso String.Equals(args(0), "--existencias-aba", StringComparison.OrdinalIgnoreCase) Then
            Environment.ExitCode = ImportacionAba.LineaExistencias(args.Skip(1).ToArray())
            Return
        End If

        If args.Length > 0 AndAlso String.Equals(args(0), "--copia", StringComparison.OrdinalIgnoreCase) Then
            Environment.ExitCode = CopiasDeploy.Linea(args.Skip(1).ToArray())
            Return
        End If
#If Not NETFRAMEWORK Then
        ' This setting is only compiled for targets other than .NET Framework. It must run before
        ' any window is created.
        Application.SetHighDpiMode(System.Windows.Forms.HighDpiMode.PerMonitorV2)
#End If
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' This needs at least the switch and a mode word, and the word is compared
        ' case-insensitively. A mode word that matches no case opens no window, and the program
        ' just returns.
        If args.Length > 1 AndAlso String.Equals(args(0), "--abrir", StringComparison.OrdinalIgnoreCase) Then
            Select Case args(1).ToLowerInvariant()
                Case "traer"
                    Application.Run(New CopiaDeployForm(CopiaDeployForm.ModoCopia.Traer))
                Case "otro-teltarel"
                    Application.Run(New ImportarTeltarelForm())
                Case "importar"
                    Application.Run(New CopiaDeployForm(CopiaDeployForm.ModoCopia.Importar))
                Case "exportar"
                    Application.Run(New CopiaDeployForm(CopiaDeployForm.ModoCopia.Exportar))
                Case "lectura"
                    Application.Run(New UsuarioLecturaForm())
            End Select
            Return
        End If
        ' This is the default when no recognised switch is given, including a bare "--abrir" with
        ' no mode word.
        Application.Run(New PanelForm())
    End Sub
End Module

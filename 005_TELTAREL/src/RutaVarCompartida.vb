''' <summary>
''' Supplies two paths to TELTAREL .var files: one fixed constant, and one rebuilt on each read
''' under the machine-wide application data folder.
''' </summary>
Public NotInheritable Class RutaVarCompartida

    Public Const Archivo As String = "C:\ruta\TELTAREL.var"

    ''' <summary>
    ''' The private constructor prevents instances, so callers use the shared members only.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property ArchivoTerminal As String
        Get
            ' On a typical Windows setup this yields C:\ProgramData\TELTAREL\servidor.var.
            Return IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "TELTAREL", "servidor.var")
        End Get
    End Property

End Class

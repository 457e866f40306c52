''' <summary>
''' Supplies two file paths: a fixed constant, and one computed under the machine-wide application
''' data folder.
''' </summary>
Public NotInheritable Class RutaVarCompartida
	Public Const Archivo As String = "C:\ruta\TELTAREL.var"
	Private Sub New()
	End Sub

	Public Shared ReadOnly Property ArchivoTerminal As String
		Get
			' The path is rebuilt on every read, and nothing here creates the folder or file.
			Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TELTAREL", "servidor.var")
		End Get
	End Property
End Class

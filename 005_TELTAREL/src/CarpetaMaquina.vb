' CarpetaMaquina: define la carpeta de datos de la maquina (fuera del codigo). En Windows
' %ProgramData%\TELTAREL\<nombre>; en Linux /var/lib/teltarel/<nombre>.

Public NotInheritable Class CarpetaMaquina

	''' <summary>
	''' The private constructor prevents instances; only the shared members are used.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>Carpeta raiz de datos de la maquina.</summary>
	Public Shared ReadOnly Property Raiz As String
		Get
			' TELTAREL_DATOS apunta la raiz a otra carpeta (una corrida sin root la deja en una
			' carpeta suya).
			Dim propia As String = Environment.GetEnvironmentVariable("TELTAREL_DATOS")
			If Not String.IsNullOrWhiteSpace(propia) Then Return propia
			' Windows: a nivel de maquina (%ProgramData%) para que los usuarios del equipo vean lo
			' mismo. Otros: FHS.
			If Net48Compat.IsWindows() Then
				Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "TELTAREL")
			End If
			' This is a fixed path outside the user profile; writing there may need elevated
			' permissions.
			Return "/var/lib/teltarel"
		End Get
	End Property

	''' <summary>Ruta de una subcarpeta de datos.</summary>
	Public Shared Function Carpeta(nombre As String) As String
		Return IO.Path.Combine(Raiz, nombre)
	End Function

	''' <summary>Ruta de un archivo de datos (directamente en la raiz de datos).</summary>
	Public Shared Function Archivo(nombre As String) As String
		' This builds the same path as Carpeta.
		Return IO.Path.Combine(Raiz, nombre)
	End Function

	''' <summary>Ruta de la carpeta; la crea si no existe (errores ignorados).</summary>
	Public Shared Function Asegurar(nombre As String) As String
		Dim Ruta As String = Carpeta(nombre)
		Try
			' Exceptions are swallowed, so the returned path may not exist. CreateDirectory
			' also creates missing parent folders.
			If Not IO.Directory.Exists(Ruta) Then IO.Directory.CreateDirectory(Ruta)
		Catch
		End Try
		Return Ruta
	End Function

End Class

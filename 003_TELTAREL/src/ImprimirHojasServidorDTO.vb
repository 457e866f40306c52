' Request body holding a print title, defaulting empty, plus page strings.
Imports System.Collections.Generic

Namespace TELTAREL
Public Class ImprimirHojasServidorDTO
    Public Property Titulo As String = ""
    Public Property Paginas As List(Of String)
End Class
End Namespace

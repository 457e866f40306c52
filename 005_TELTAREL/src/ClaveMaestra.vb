' Checks a supplied text against a fixed master value with a constant-time comparison, treating
' Nothing as an empty string.
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class ClaveMaestra
    Private Const Valor As String = "REEMPLAZAR-CON-CLAVE-MAESTRA"
    Private Sub New()
    End Sub

    Public Shared Function Coincide(texto As String) As Boolean
        Return Net48Compat.FixedTimeEquals(Encoding.UTF8.GetBytes(If(texto, "")), Encoding.UTF8.GetBytes(Valor))
    End Function
End Class

' Manual entry request: optional Fecha and UsuarioId, Tipo starting as "DIARIO", empty Concepto,
' and a LineaPolizaDTO list.
Imports System.Collections.Generic
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Class PolizaManualRequestDTO
    Public Property Fecha As Date?
    Public Property Tipo As String = "DIARIO"
    Public Property Concepto As String = ""
    Public Property UsuarioId As Integer?
    Public Property Lineas As List(Of LineaPolizaDTO)
End Class

End Namespace

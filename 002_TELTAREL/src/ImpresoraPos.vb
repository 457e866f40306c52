' Lists the installed Windows printers and keeps the ticket printer name in client configuration
' under "ImpresoraTickets". ListarImpresorasDisponibles returns an empty array instead of throwing
' and leaves the reason in ErrorDeListado.
Imports System.Collections.Generic
Imports System.Drawing.Printing
Imports System.Linq

Public Module ImpresoraPos
    Public ReadOnly Property RutaConfiguracionImpresora As String
        Get
            Return ConfigCliente.Ruta
        End Get
    End Property
    Public Property ErrorDeListado As String = ""

    Public Function ListarImpresorasDisponibles() As String()
        Dim resultado As New List(Of String)
        Try
            For Each impresora As String In PrinterSettings.InstalledPrinters
                resultado.Add(impresora)
            Next
            ' Reset on success so a message from an earlier failed listing does not linger.
            ErrorDeListado = ""
        Catch ex As Exception
            ErrorDeListado = "Windows no lista las impresoras: " & ex.Message.Trim()
        End Try
        Return resultado.ToArray()
    End Function

    Public Function CargarImpresoraGuardada() As String
        ' Returns the configured value as it is, without turning Nothing into "", so callers guard
        ' it themselves.
        Return ConfigCliente.Leer("ImpresoraTickets")
    End Function

    Public Sub GuardarImpresora(nombre As String)
        ConfigCliente.Guardar("ImpresoraTickets", If(nombre, "").Trim())
    End Sub
End Module

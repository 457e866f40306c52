' Subclass of CobroTerceroForm whose constructors always pass False first, defaulting to client 0
' and no marked ids.
Option Explicit On
Option Strict On
Option Infer Off
Public Class CobranzaForm
    Inherits CobroTerceroForm

    Public Sub New()
        MyBase.New(False, 0, Nothing)
    End Sub

    Public Sub New(clienteId As Integer, Optional marcar As IEnumerable(Of Long) = Nothing)
        MyBase.New(False, clienteId, marcar)
    End Sub

End Class

''' <summary>
''' Opens CobroTerceroForm with its first argument fixed to False, optionally for a given client and
''' ids to mark.
''' </summary>
Public Class CobranzaForm
    Inherits CobroTerceroForm

    Public Sub New()
        MyBase.New(False, 0, Nothing)
    End Sub

    Public Sub New(clienteId As Integer, Optional marcar As IEnumerable(Of Long) = Nothing)
        MyBase.New(False, clienteId, marcar)
    End Sub
End Class

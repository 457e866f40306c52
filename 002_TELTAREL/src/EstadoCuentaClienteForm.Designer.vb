Public Class EstadoCuentaClienteForm
    Inherits EstadoCuentaTerceroForm

    Public Sub New(Optional clienteId As Integer? = Nothing)
        MyBase.New(False, clienteId)
    End Sub
End Class

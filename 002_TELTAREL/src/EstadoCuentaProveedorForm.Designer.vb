Public Class EstadoCuentaProveedorForm
    Inherits EstadoCuentaTerceroForm

    Public Sub New(Optional proveedorId As Integer? = Nothing)
        MyBase.New(True, proveedorId)
    End Sub
End Class

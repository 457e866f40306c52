''' <summary>
''' Declares three exception types. The first two only pass a message and an inner exception through
''' to Exception, while SesionExpiradaException sets its own fixed message and has no inner
''' exception.
''' </summary>
Public Class VentaResultadoDesconocidoException
    Inherits Exception
    Public Sub New(mensaje As String, interna As Exception)
        MyBase.New(mensaje, interna)
    End Sub
End Class

Public Class OperacionSinConfirmarException
    Inherits Exception
    Public Sub New(mensaje As String, interna As Exception)
        MyBase.New(mensaje, interna)
    End Sub
End Class

Public Class SesionExpiradaException
    Inherits Exception
    Public Sub New()
        MyBase.New("Tu sesion expiro o el servidor se reinicio. Vuelve a iniciar sesion.")
    End Sub
End Class

Partial Public Class BitacoraReplicaForm
    Inherits Form

End Class

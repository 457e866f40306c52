Partial Public Class BitacoraGeneralForm
    Inherits Form

End Class

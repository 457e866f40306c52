Partial Public Class DireccionesForm
    Inherits Form

    Private ReadOnly lista As New ListBox

End Class

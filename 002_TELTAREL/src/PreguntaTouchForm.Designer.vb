Partial Class PreguntaTouchForm
    Inherits Form

End Class

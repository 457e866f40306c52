Partial Class EstatusOrdenTallerForm
    Inherits Form

End Class

Partial Class AltaProveedorTactilForm
    Inherits Form

End Class

Partial Class KardexForm
    Inherits Form

End Class

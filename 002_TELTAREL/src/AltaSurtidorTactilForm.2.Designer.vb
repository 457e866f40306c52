Partial Class AltaSurtidorTactilForm
    Inherits System.Windows.Forms.Form

End Class

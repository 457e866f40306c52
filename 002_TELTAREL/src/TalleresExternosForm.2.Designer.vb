Partial Public Class TalleresExternosForm
    Inherits Form

End Class

Partial Class RepositoriosFinancierosForm
    Inherits Form

End Class

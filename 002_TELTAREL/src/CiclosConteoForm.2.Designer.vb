Partial Class CiclosConteoForm

End Class

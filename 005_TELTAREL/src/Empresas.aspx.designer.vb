Partial Public Class Empresas

End Class

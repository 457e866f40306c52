Partial Public Class GeneradorDeEnlacesEntreEmpresas

End Class

Partial Class BuscarTipoDocumentoForm
End Class

Partial Class BuscarSucursalForm
End Class

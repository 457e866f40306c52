Partial Class BuscarRefaccionForm
End Class

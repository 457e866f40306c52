Partial Public Class DetalleTableroForm
  Inherits Form

  Private ReadOnly grid As New DataGridView

End Class

Partial Class BasesDatosForm
  Inherits System.Windows.Forms.Form

  Private ReadOnly grid As New DataGridView()
  Private ReadOnly lblEstado As New Label()
  Private ReadOnly btnUsar As New Button()
End Class

Partial Class CertificadoTabletaForm
  Inherits System.Windows.Forms.Form

  Private ReadOnly lista As New ListBox()
  Private ReadOnly imagenQr As New PictureBox()
  Private ReadOnly lblUrl As New Label()
  Private ReadOnly lblHuella As New Label()
End Class

Imports QRCoder

''' <summary>
''' Ayuda de una sola pantalla para instalar el certificado en una tableta, a partir del
''' ATS7 (B0e). La tableta solo confia en el POS por https:// si confia en la raiz de la
''' AC con la que esta firmado el certificado; mientras no lo instala, el navegador avisa
''' de sitio no seguro y el cajero se queda sin la caja.
''' </summary>
Public Class CertificadoTabletaForm

  ''' <summary>
  ''' The port is read once, when the form is built. The QR and the fingerprint both use this value.
  ''' </summary>
  Private ReadOnly puertoHttp As Integer = ServicioRp.PuertoHttp()

  ''' <summary>
  ''' Stream behind the QR currently shown; it is released together with its image.
  ''' </summary>
  Private flujoQr As IO.MemoryStream

  Public Sub New()
    Text = "Instalar el certificado en una tableta"
    Width = 760
    Height = 560
    StartPosition = FormStartPosition.CenterParent
    MinimumSize = New Size(700, 520)

    Dim aviso As New Label() With {
      .Text = "1. Elige la direccion por la que la tableta llega a este servidor (la marcada como red local es la buena)." & vbCrLf &
              "2. Escanea el QR con la tableta y sigue los pasos de abajo. Se hace UNA vez por tableta.",
      .Left = 16, .Top = 12, .Width = 712, .Height = 40,
      .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
    Controls.Add(aviso)

    lista.SetBounds(16, 58, 400, 110)
    lista.Font = New Font("Consolas", 10.0F)
    lista.IntegralHeight = False
    AddHandler lista.SelectedIndexChanged, AddressOf Pintar
    Controls.Add(lista)
    For Each d In ServicioRp.DireccionesLocales()
      lista.Items.Add(d)
    Next
    Dim ordenada = lista.Items.Cast(Of ServicioRp.DireccionLocal)().ToList()
    Dim posLan = ordenada.FindIndex(Function(d) d.EsLan)
    ' The first LAN address is preferred, then the first one in the list, and -1 when there are
    ' none. Setting it fires Pintar, which draws the first QR.
    lista.SelectedIndex = If(posLan >= 0, posLan, If(lista.Items.Count > 0, 0, -1))

    imagenQr.SetBounds(440, 58, 288, 288)
    imagenQr.SizeMode = PictureBoxSizeMode.Zoom
    imagenQr.BackColor = Color.White
    imagenQr.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    Controls.Add(imagenQr)

    lblUrl.SetBounds(16, 176, 410, 40)
    lblUrl.Font = New Font("Consolas", 9.0F)
    Controls.Add(lblUrl)

    lblHuella.SetBounds(16, 222, 410, 124)
    lblHuella.Font = New Font("Consolas", 8.0F)
    lblHuella.Text = "Huella SHA-256 de la raiz (compara con la de la tableta):" & vbCrLf & "leyendo..."
    Controls.Add(lblHuella)

    Dim ayuda As New Label() With {
      .Text = "iPad / iPhone:" & vbCrLf &
              "  a) Escanea el QR con la camara y acepta descargar el perfil." & vbCrLf &
              "  b) Ajustes > General > VPN y administracion de dispositivos > toca el perfil > Instalar." & vbCrLf &
              "  c) Ajustes > General > Informacion > Ajustes de confianza de certificados > activa TELTAREL Raiz." & vbCrLf &
              "Android:" & vbCrLf &
              "  a) Escanea el QR y descarga el archivo .cer." & vbCrLf &
              "  b) Ajustes > Seguridad > Cifrado y credenciales > Instalar un certificado > Certificado de CA." & vbCrLf &
              "Despues abre  https://<direccion>:" & ServicioRp.PuertoHttpsMovil & "/pos/  en la tableta: ya no debe avisar de sitio no seguro.",
      .Left = 16, .Top = 356, .Width = 712, .Height = 150,
      .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Controls.Add(ayuda)

    ' The fingerprint is read on Shown, so the window appears before the network wait.
    AddHandler Shown, AddressOf LeerHuella
  End Sub

  Private Function UrlRaiz() As String
    Dim d = TryCast(lista.SelectedItem, ServicioRp.DireccionLocal)
    If d Is Nothing Then Return ""
    ' Plain http, because the tablet cannot trust https until this root is installed.
    Return "http://" & d.Ip & ":" & puertoHttp & "/api/certificado/raiz"
  End Function

  Private Sub Pintar(sender As Object, e As EventArgs)
    Dim url = UrlRaiz()
    lblUrl.Text = If(url = "", "No hay direcciones de red en esta maquina.", url)
    If url = "" Then
      CambiarImagen(Nothing, Nothing)
      Exit Sub
    End If
    Using gen As New QRCodeGenerator()
      ' Level M can rebuild about 15% of a damaged code. Each module is drawn 8 pixels wide.
      Using datos = gen.CreateQrCode(url, QRCodeGenerator.ECCLevel.M)
        Dim png = New PngByteQRCode(datos).GetGraphic(8)
        ' The stream stays open, because GDI+ needs it for as long as the Image lives.
        Dim flujo As New IO.MemoryStream(png)
        CambiarImagen(Image.FromStream(flujo), flujo)
      End Using
    End Using
  End Sub

  Private Sub CambiarImagen(nueva As Image, flujo As IO.MemoryStream)
    Dim vieja = imagenQr.Image
    Dim viejoFlujo = flujoQr
    imagenQr.Image = nueva
    flujoQr = flujo
    If vieja IsNot Nothing Then vieja.Dispose()
    If viejoFlujo IsNot Nothing Then viejoFlujo.Dispose()
  End Sub

  Private Async Sub LeerHuella(sender As Object, e As EventArgs)
    Try
      Dim bytes As Byte()
      Using http As New Net.Http.HttpClient()
        http.Timeout = TimeSpan.FromSeconds(6)
        ' Se habla con el servicio por el bucle local: confia en el por definicion, asi que la
        ' huella que enseña es la de la raiz de la que se fia, la buena.
        bytes = Await http.GetByteArrayAsync("http://127.0.0.1:" & puertoHttp & "/api/certificado/raiz")
      End Using
      Dim hash = Net48Compat.SHA256HashData(bytes)
      Dim hex = String.Join(":", hash.Select(Function(b) b.ToString("X2")))
      ' 32 bytes make 95 characters, "XX" joined by ":". The colon after the 16th byte is at index
      ' 47, so mitad is 48 and each line shows 16 bytes.
      Dim mitad = hex.IndexOf(":"c, 47) + 1
      lblHuella.Text = "Huella SHA-256 de la raiz (compara con la de la tableta):" & vbCrLf &
                       hex.Substring(0, mitad - 1) & vbCrLf & hex.Substring(mitad)
    Catch ex As Exception
      ' The QR still works without the service; only the fingerprint is missing.
      lblHuella.Text = "No se pudo leer la raiz del servicio local: " & ex.Message & vbCrLf &
                       "Arranca el servicio TELTAREL y vuelve a abrir esta pantalla."
    End Try
  End Sub
End Class

Public Class SucursalDTO
    Public Property Id As Integer

    Public Property EmpresaId As Integer

    Public Property Nombre As String

    Public Property Codigo As String

    Public Property Direccion As String

    ' Coordenadas geográficas de la sucursal (para ubicarla en el mapa).
    Public Property Latitud As String

    Public Property Longitud As String

    Public Property Regimen_Fiscal_tabla As String
    Public Property Regimen_Fiscal_clave As String

    Public Property Telefono As String
    Public Property Telefono_dos As String
    Public Property Telefono_tres As String

    Public Property Horario As String

    Public Property Logotipo As String

    ' Metadatos del logotipo servido por Cloudinary (url http y secure_url https, la
    ' que se muestra), junto con el id público para su eliminación.
    Public Property LogotipoUrl As String
    Public Property LogotipoSecureUrl As String
    Public Property LogotipoPublicId As String

    ' Hexágono (cuadrante) SAT que identifica al CSD de esta sucursal dentro del grupo de
    ' certificados de su empresa.
    Public Property HexagonoSat As Integer

    Public Property Activo As Boolean

    Public Property esServidor As Boolean

End Class

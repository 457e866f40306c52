Imports System.Text.Json.Serialization

''' <summary>
''' Archivo de inicializacion de un sitio POS: configura el sitio (empresa,
''' sucursales, identidad, URL del central) y puede traer el paquete
''' completo de sincronizacion. El token va dentro del archivo, por lo que
''' debe tratarse con el cuidado de cualquier credencial.
''' </summary>
Public Class InicializacionSitioDTO
    ''' <summary>Version del formato del archivo.</summary>
    Public Property Formato As Integer = 1
    ''' <summary>
    ''' Keys missing from the file keep their initial values: Formato stays 1 and the text fields
    ''' stay empty rather than Nothing.
    ''' </summary>
    Public Property Generado As DateTime
    Public Property GeneradoPor As String = ""

    ' identidad y vinculo con el central
    Public Property UrlCentral As String = ""
    Public Property SitioCodigo As String = ""
    Public Property SitioNombre As String = ""
    Public Property BloqueId As Integer
    Public Property Token As String = ""

    ' empresa y sucursales
    Public Property EmpresaId As Integer
    Public Property EmpresaNombre As String = ""
    ''' <summary>
    ''' This starts as an empty list, so a file without Sucursales still yields a list.
    ''' </summary>
    Public Property Sucursales As New List(Of Integer)

    ''' <summary>
    ''' This has no initial value, so it reads as 0 when the file does not include it.
    ''' </summary>
    Public Property IntervaloSegundos As Integer

    ''' <summary>Paquete completo de sincronizacion.</summary>
    Public Property Paquete As PaqueteSyncDTO
End Class

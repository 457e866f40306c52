Namespace TELTAREL
''' <summary>
''' Estado global que consume el front. Centraliza licencia,
''' sesion, lista de casillas, version y estado de disponibilidad de la BD.
''' </summary>
Public Class ContextoWebDTO
    ''' <summary>
    ''' Defaults describe an active licence, so a context built before anything is checked does not
    ''' lock the front end.
    ''' </summary>
    Public Property Licencia As String = "ACTIVO"
    Public Property LicenciaMotivo As String = ""
    Public Property LicenciaDias As Integer
    Public Property LicenciaCandado As String = "AVISO"
    Public Property Empresa As String = ""
    ''' <summary>
    ''' Initialised so consumers never get a null dictionary on a new instance.
    ''' </summary>
    Public Property Casillas As New Dictionary(Of String, Boolean)
    Public Property Sucursal As String = ""
    Public Property SucursalId As Integer
    Public Property Usuario As String = ""
    Public Property Version As String = ""
    Public Property BdAlcanzable As Boolean = True
    Public Property Decimales As Integer = 2
    ''' <summary>
    ''' A .NET custom date format pattern.
    ''' </summary>
    Public Property FormatoFecha As String = "dd/MM/yyyy"
    Public Property EsAdministrador As Boolean
    Public Property PantallaInicio As String = "PRINCIPAL"
    Public Property PuedeVender As Boolean
    Public Property Categorias As New List(Of String)
    Public Property Avisos As New List(Of String)
End Class
End Namespace

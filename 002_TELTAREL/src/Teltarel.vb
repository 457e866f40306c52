' ==========================================================================
' CONTRATOS - CAPA API REST
' Agrupados en un solo archivo para evitar cientos de archivos .vb
' ==========================================================================

#Region "DTOs de Operaciones Comerciales"

''' <summary>
''' Request data for closing a cash session. All properties are plain auto-properties with no
''' defaults, so Denominaciones, the Ficha strings and Contingencia stay Nothing unless the caller
''' or JSON deserializer fills them.
''' </summary>
Friend Class CerrarCajaRequestDTO
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property EfectivoContado As Decimal
    Public Property Observaciones As String
    Public Property Denominaciones As List(Of DenominacionConteoDTO)
    Public Property FichaCajaAjena As String
    Public Property FichaDiferencia As String
    Public Property DesdeSupervision As Boolean
    Public Property FichaCierre As String
    Public Property Contingencia As ContingenciaTurnoDTO
End Class

''' <summary>
''' Cash count for an open session. It has the same fields as the closing request, minus the
''' supervision, closing-ficha and contingency data.
''' </summary>
Friend Class ArqueoCajaRequestDTO
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property EfectivoContado As Decimal
    Public Property Observaciones As String
    Public Property Denominaciones As List(Of DenominacionConteoDTO)
    Public Property Ficha As String
End Class

''' <summary>
''' Counts a treasury repository by RepositorioId rather than a cash session, recording SaldoContado
''' instead of EfectivoContado.
''' </summary>
Friend Class ArqueoTesoreriaRequestDTO
    Public Property RepositorioId As Integer
    Public Property UsuarioId As Integer
    Public Property SaldoContado As Decimal
    Public Property Observaciones As String
    Public Property Denominaciones As List(Of DenominacionConteoDTO)
    Public Property Ficha As String
End Class

Friend Class AjusteArqueoRequestDTO
    Public Property ArqueoId As Long
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Nullable so that Nothing (no counter-account given) stays distinct from an explicit account
    ''' id of 0.
    ''' </summary>
    Public Property CuentaContableContraparteId As Integer?
    Public Property Ficha As String
End Class

'DTO para CancelarVenta

Friend Class CancelarVentaRequestDTO
    Public Property DocumentoId As Long
    Public Property UsuarioId As Integer
    Public Property Motivo As String
    ''' <summary>
    ''' Long? lets a cancellation arrive without any cash session.
    ''' </summary>
    Public Property CajaSesionId As Long?
End Class

Friend Class MensajeDTO
    Public Property Mensaje As String
End Class
#End Region


''' <summary>
''' Every string property starts as "" instead of Nothing, so reading an unset field yields empty
''' text rather than a null reference.
''' </summary>
Public Class FormatoImpresoDetalleClienteDTO
    Public Property Codigo As String = ""
    Public Property Familia As String = ""
    Public Property FamiliaNombre As String = ""
    Public Property Nombre As String = ""
    Public Property Origen As String = ""
    Public Property TieneFabrica As Boolean
    Public Property VersionFabrica As Integer
    Public Property FabricaMasNueva As Boolean
    Public Property GuardadoPor As String = ""
    Public Property GuardadoEl As String = ""
    Public Property Definicion As String = ""
End Class


Public Class EmpresaInstalacionDTO
    Public Property Esquema As String
    Public Property Codigo As String
    Public Property Nombre As String

    ''' <summary>
    ''' Returns Nombre unless it is Nothing, empty or only whitespace, then falls back to Esquema.
    ''' For example, Nombre "  " with Esquema "abc" shows "abc", while a blank Esquema can still
    ''' produce Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not String.IsNullOrWhiteSpace(Nombre) Then Return Nombre
        Return Esquema
    End Function
End Class


Friend Class LoginResponseDTO
    Public Property Token As String
    Public Property Contexto As ContextoSesion
End Class

' =============================
' DTOs DE SISTEMA Y AUTENTICACIÓN
' =============================

Friend Class SaludRespuestaDTO
    Public Property Estado As String
    Public Property Version As String        ' Mapea la versión del Backend en JSON
    ''' <summary>
    ''' Kept as raw text; nothing here parses or compares it against Version.
    ''' </summary>
    Public Property ObligatoriaDesde As String
    Public Property BdAlcanzable As Boolean
    Public Property BaseDatos As String
    Public Property Empresa As String
    Public Property Sucursal As String
    Public Property IdentidadDeclarada As Boolean
End Class

Public Class AboutInfoDTO
    Public Property Nombre As String              ' ej: nombre del producto
    Public Property VersionLicencia As String     ' ej: “v1.0.0”
    Public Property EstadoLicencia As String      ' ej: “Financiero” / “Expirada…”
End Class

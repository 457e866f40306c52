''' <summary>
''' Public shapes for physical inventory work: starting and filling a pre-inventory, generating
''' counts from it, classifying articles, defining and running counting cycles, and adding,
''' capturing or closing count labels. Pre-inventory, physical inventory and label identifiers are
''' Long, while article, warehouse, branch and user identifiers are Integer, and none of the types
''' holds logic.
''' </summary>
Public Class IniciarPreinventarioRequestDTO
    Public Property AlmacenId As Integer
    Public Property SucursalId As Integer
    Public Property Observaciones As String
End Class

Public Class RenglonPreinventarioRequestDTO
    Public Property PreinventarioId As Long
    Public Property Codigo As String
    Public Property Cantidad As Decimal
    Public Property Ubicacion As String
    ''' <summary>
    ''' Because ContadorId is nullable, a row can be sent without naming who counted it.
    ''' </summary>
    Public Property ContadorId As Integer?
End Class

Public Class IdRequestDTO
    Public Property Id As Long
End Class

Public Class GuardarPresentacionRequestDTO
    Public Property ArticuloId As Integer
    Public Property PresentacionCodigo As String
    ''' <summary>
    ''' Factor is nullable, so Nothing means no factor was supplied, which is different from an
    ''' explicit zero.
    ''' </summary>
    Public Property Factor As Decimal?
End Class

Public Class GenerarConteoDesdePreinventarioRequestDTO
    Public Property PreinventarioId As Long
    Public Property SoloDiferencias As Boolean
    Public Property Politica As String
    Public Property BloqueaMovimientos As Boolean
End Class

Public Class ClasificarArticulosRequestDTO
    Public Property ArticuloIds As List(Of Integer)
    Public Property Clasificacion As String
    Public Property UsuarioId As Integer
End Class

Public Class CicloConteoRequestDTO
    Public Property Id As Integer
    Public Property AlmacenId As Integer
    Public Property LineaId As Integer?
    Public Property Clasificacion As String
    Public Property FrecuenciaMeses As Integer
    Public Property DiaDelMes As Integer
    Public Property Activo As Boolean
End Class

Public Class EjecutarCicloRequestDTO
    Public Property CicloId As Integer
    Public Property SucursalId As Integer
    Public Property UsuarioId As Integer
End Class

Public Class AgregarMarbeteManualRequestDTO
    Public Property InventarioFisicoId As Long
    Public Property ArticuloId As Integer
End Class

Public Class CapturarMarbeteRequestDTO
    Public Property MarbeteId As Long
    Public Property CantidadContada As Decimal
    Public Property UsuarioId As Integer
End Class

Public Class CerrarInventarioFisicoRequestDTO
    Public Property InventarioFisicoId As Long
    Public Property UsuarioId As Integer
End Class

Public Class IdsResponseDTO
    ''' <summary>
    ''' Ids stays Nothing until a list is assigned, so an unset response carries no list, not an
    ''' empty one.
    ''' </summary>
    Public Property Ids As List(Of Long)
End Class

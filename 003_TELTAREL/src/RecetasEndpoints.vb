' Declares the request and response shapes for recipes, work centers, material explosion and
' production orders. They hold only data properties, so their meaning depends on the handlers and
' routines that fill and read them.
Imports System.Collections.Generic

Namespace TELTAREL
Public Class GuardarRecetaRequestDTO
    Public Property ArticuloId As Integer
    Public Property CantidadRendimiento As Decimal
    Public Property UnidadId As Integer
    Public Property Lineas As List(Of LineaRecetaDTO)
    Public Property CentrosTrabajo As List(Of CentroTrabajoRecetaDTO)
    Public Property Notas As String
    ''' <summary>
    ''' The user id travels in the request body instead of being taken from the session.
    ''' </summary>
    Public Property UsuarioId As Integer
End Class

''' <summary>
''' A reply holding just one integer id.
''' </summary>
Public Class IdResponseDTO
    Public Property Id As Integer
End Class

Public Class GuardarCentroTrabajoRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Tipo As String
    Public Property CostoHora As Decimal
    Public Property Descripcion As String
    Public Property Activo As Boolean
End Class

Public Class ExplotarMaterialesRequestDTO
    Public Property ArticuloId As Integer
    Public Property CantidadPlaneada As Decimal
    Public Property AlmacenMateriaPrimaId As Integer
End Class

Public Class CrearOrdenRequestDTO
    Public Property ArticuloId As Integer
    Public Property CantidadPlaneada As Decimal
    Public Property SucursalId As Integer
    Public Property AlmacenMateriaPrimaId As Integer
    Public Property AlmacenProductoTerminadoId As Integer
    ''' <summary>
    ''' Like the recipe request, this carries the user id in the body.
    ''' </summary>
    Public Property UsuarioId As Integer
    Public Property Observaciones As String
End Class
End Namespace

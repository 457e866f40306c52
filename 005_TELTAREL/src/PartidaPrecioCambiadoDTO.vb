Imports System

Public Class PartidaPrecioCambiadoDTO
    'Articulo del documento cuya tarifa se movio desde su fecha hasta hoy.
    'PrecioHoy es lo que vale HOY para la lista del cliente del documento.
    Public Property ArticuloId As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property PrecioDocumento As Decimal
    ''' <summary>
    ''' Left at zero when SinPrecioHoy is True, so check that flag before comparing this with
    ''' PrecioDocumento.
    ''' </summary>
    Public Property PrecioHoy As Decimal
    'True si no se pudo resolver el precio hoy: la partida no se deja pasar en
    'silencio y pide decision igual.
    Public Property SinPrecioHoy As Boolean
End Class

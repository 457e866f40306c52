''' <summary>
''' Holds a template's settings as plain properties: layout (width, bold, italic, scale), body text,
''' version and module placement. Only Fuente and TamanoLetra carry defaults, "Consolas" at 9; every
''' other property starts at its type's default.
''' </summary>
Public Class PlantillaTicketClienteDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Nombre As String
    Public Property Descripcion As String
    Public Property Ancho As Integer
    Public Property Negrita As Boolean
    Public Property EscalaLetra As Decimal
    Public Property Cuerpo As String
    Public Property Version As Integer
    Public Property Activo As Boolean
    Public Property ModificadaAqui As Boolean
    Public Property ActualizacionDisponible As Integer
    Public Property Modulo As String
    Public Property OrdenModulo As Integer
    Public Property Fuente As String = "Consolas"
    Public Property TamanoLetra As Decimal = 9
    Public Property Cursiva As Boolean
End Class

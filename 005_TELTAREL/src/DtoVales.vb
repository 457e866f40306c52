''' <summary>
''' Plain data-holding classes with auto-properties and no logic; each string property starts as an
''' empty string rather than Nothing, and each nullable member stays Nothing until assigned.
''' </summary>
Public Class FaltanteCajaDTO
    Public Property CajaSesionId As Long
    ''' <summary>
    ''' Stays Nothing when no closing date is assigned, unlike the non-nullable Fecha in
    ''' ValePrestamoDTO.
    ''' </summary>
    Public Property FechaCierre As Date?
    Public Property Caja As String = ""
    Public Property Sucursal As String = ""
    Public Property Cajero As String = ""
    Public Property Faltante As Decimal
    ''' <summary>
    ''' These nullable ids can be Nothing even while their paired name strings hold their empty
    ''' default.
    ''' </summary>
    Public Property PrestamoId As Integer?
    Public Property EmpleadoId As Integer?
    Public Property Empleado As String = ""
    Public Property ConceptoId As Integer?
    Public Property Concepto As String = ""
    Public Property Cargado As Decimal
    Public Property Descontado As Decimal
    ''' <summary>
    ''' Saldo is stored on its own, not computed from Cargado minus Descontado, so nothing here
    ''' keeps the three consistent.
    ''' </summary>
    Public Property Saldo As Decimal
    Public Property Periodos As Integer
    Public Property Estado As String = ""
    Public Property Motivo As String = ""
End Class

Public Class ValePrestamoDTO
    Public Property Id As Integer
    Public Property EmpleadoId As Integer
    Public Property Empleado As String = ""
    Public Property Monto As Decimal
    Public Property Descuentos As Integer
    ''' <summary>
    ''' PorPeriodo is not derived from Monto and Descuentos in this class; whoever fills it sets it.
    ''' </summary>
    Public Property PorPeriodo As Decimal
    Public Property Fecha As Date
    Public Property Capturo As String = ""
    Public Property Observaciones As String = ""
End Class

Public Class ConceptoDescuentoDTO
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property TipoAplicacion As String = ""
End Class

Public Class AsignarFaltanteRequestDTO
    Public Property CajaSesionId As Long
    Public Property EmpleadoId As Integer
    ''' <summary>
    ''' ConceptoId and Periodos are nullable, so a request may leave them unset.
    ''' </summary>
    Public Property ConceptoId As Integer?
    Public Property Periodos As Integer?
    Public Property Motivo As String = ""
End Class

Public Class EmpleadoCajaDTO
    Public Property Id As Integer
    Public Property Numero As String = ""
    Public Property Nombre As String = ""
    Public Property Sucursal As String = ""
End Class

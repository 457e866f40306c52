Imports Npgsql
Imports NpgsqlTypes
Imports TELTAREL.GestionEmpresa

''' <summary>Una linea fiscal de la nomina retenida: percepcion, deduccion o
'''   otro pago, ya desglosada en sus importes gravado y exento.
'''   HorasExtra/DiasHorasExtra/TipoHorasSat solo aplican a las percepciones de
'''   horas extra; Nothing en cualquier otra linea.
'''   SubsidioCausadoInformativo es el subsidio al empleo que legalmente
'''   "causa" la percepcion recibida, SOLO para mostrarlo en la vista previa
'''   de la nomina retenida; NUNCA entra a ningun total. Nothing en otras
'''   percepciones o en deducciones/otros pagos.</summary>
Public Class LineaFiscalNominaDTO
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property Importe As Decimal
    Public Property ImporteGravado As Decimal
    Public Property ImporteExento As Decimal
    ''' <summary>
    ''' These nullable fields stay Nothing where they do not apply, so "not applicable" is kept
    ''' apart from a real zero.
    ''' </summary>
    Public Property HorasExtra As Decimal?
    Public Property DiasHorasExtra As Integer?
    Public Property TipoHorasSat As String
    Public Property SubsidioCausadoInformativo As Decimal?
End Class

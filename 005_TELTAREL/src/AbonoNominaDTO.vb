''' <summary>
''' Carries an amount tied to a repository name, with its date, user and a cancelled flag.
''' </summary>
Public Class AbonoNominaDTO
    Property Id As Integer
    Property Repositorio As String = ""
    Property Importe As Decimal
    Property Cancelado As Boolean
    Property Fecha As Date
    Property Usuario As String = ""
End Class

''' <summary>
''' Plain data carrier for a concept's description, type, value and prenomina editability.
''' </summary>
Public Class ConceptoUnicoDisponibleDTO

    Public Property Id As Integer
    Public Property Descripcion As String

    Public Property Tipo As String
    Public Property Valor As Decimal

    Public Property EditablePrenomina As Boolean

End Class

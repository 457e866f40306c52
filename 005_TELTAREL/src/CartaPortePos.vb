' Declares the two Clase values and the compact JSON serializer options the class shares.
Partial Public NotInheritable Class CartaPortePos

    Public Const ClaseTraslado As String = "TRASLADO"
    Public Const ClaseFlete As String = "FLETE"

    Private Shared ReadOnly OpcionesJson As New System.Text.Json.JsonSerializerOptions With {.WriteIndented = False}

End Class

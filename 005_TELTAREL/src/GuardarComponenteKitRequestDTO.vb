''' <summary>
''' Solicitud de alta/edicion de un componente de un kit (ficha de articulo).
''' </summary>
Public Class GuardarComponenteKitRequestDTO

    ''' <summary>
    ''' Kit article that the component below is saved under.
    ''' </summary>
    Public Property KitArticuloId As Integer
    Public Property Componente As ComponenteKitInfo

End Class

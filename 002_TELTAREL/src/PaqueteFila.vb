''' <summary>
''' Wraps one mutable packet string in a property whose setter stores any value unchecked, Nothing
''' included, after construction.
''' </summary>
Friend Class PaqueteFila
    Inherits System.Object

    Public Property Paquete() As String
        Get
            Return _Paquete
        End Get
        Set(ByVal Value As String)
            _Paquete = Value
        End Set
    End Property
    Private _Paquete As String
    Public Sub New()
        MyBase.New()
        ' Starts as an empty string, never Nothing.
        Paquete = ""
    End Sub
End Class

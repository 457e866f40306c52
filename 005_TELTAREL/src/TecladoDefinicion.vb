''' <summary>
''' Definicion del teclado: filas de numeros, filas de letras y las teclas
''' especiales de borrar y punto.
''' </summary>
Public NotInheritable Class TecladoDefinicion

    ''' <summary>
    ''' Label of the delete-one key. FilasNumeros writes the same arrow literally as its last key,
    ''' so changing one means changing the other.
    ''' </summary>
    Public Const TeclaBorrarUno As String = "←"
    Public Const TeclaPunto As String = "."

    Public Const TextoBorrarTodo As String = "Borrar todo"

    ''' <summary>
    ''' Phone-pad layout with 7-8-9 on top; each inner array is one row, read left to right.
    ''' </summary>
    Public Shared ReadOnly FilasNumeros As String()() = {
        New String() {"7", "8", "9"},
        New String() {"4", "5", "6"},
        New String() {"1", "2", "3"},
        New String() {".", "0", "←"}
    }

    ''' <summary>
    ''' Rows hold 11, 10, 10 and 10 keys, so code that walks them must not assume equal lengths.
    ''' </summary>
    Public Shared ReadOnly FilasLetras As String()() = {
        New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "'"},
        New String() {"Q", "W", "E", "R", "T", "Y", "U", "I", "O", "P"},
        New String() {"A", "S", "D", "F", "G", "H", "J", "K", "L", "Ñ"},
        New String() {"Z", "X", "C", "V", "B", "N", "M", ",", ".", "@"}
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The row arrays are passed by reference, so editing them through the DTO changes the shared
    ''' rows.
    ''' </summary>
    Public Shared Function ComoDTO() As TecladoDTO
        Return New TecladoDTO() With {
            .Numeros = FilasNumeros,
            .Letras = FilasLetras,
            .BorrarUno = TeclaBorrarUno,
            .Punto = TeclaPunto,
            .BorrarTodo = TextoBorrarTodo
        }
    End Function

    Public Class TecladoDTO
        Public Property Numeros As String()()
        Public Property Letras As String()()
        Public Property BorrarUno As String
        Public Property Punto As String
        Public Property BorrarTodo As String
    End Class
End Class

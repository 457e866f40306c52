''' <summary>
''' Contrato de la MATRIZ POS (6x6 con botones del sistema): paginar y posicionar las
''' celdas lo hace el Core, para que todos los clientes calculen lo mismo.
''' </summary>
Public NotInheritable Class MatrizDefinicion
    ''' <summary>Tamano fijo de la matriz POS: 6 columnas x 6 filas.</summary>
    Public Const Columnas As Integer = 6
    Public Const Filas As Integer = 6

    Public Const CeldaProducto As String = "P"
    Public Const CeldaAtras As String = "ATRAS"
    Public Const CeldaSiguiente As String = "SIGUIENTE"
    Public Const CeldaVacia As String = "VACIA"

    ''' <summary>
    ''' Holds only constants and shared members, so it has no instances.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Class Celda
        Public Property Tipo As String
        ''' <summary>Indice ABSOLUTO del producto en la lista original.</summary>
        Public Property Indice As Integer = -1
    End Class

    Public Class MatrizDTO
        Public Property Columnas As Integer
        Public Property Filas As Integer
        Public Property Paginas As List(Of List(Of Celda))
    End Class

    ''' <summary>
    ''' Reparte <paramref name="total"/> productos en paginas de 6x6. Hasta 36 productos van
    ''' en una sola pagina. Si no: pag 1 = 35 productos + SIGUIENTE en la ultima celda;
    ''' paginas siguientes = 30 productos + ATRAS + 4 productos + SIGUIENTE. Donde no quedan
    ''' productos va VACIA (incluyendo la celda de SIGUIENTE en la ultima pagina).
    ''' </summary>
    Public Shared Function Paginar(total As Integer) As List(Of List(Of Celda))
        Dim paginas As New List(Of List(Of Celda))

        ' Up to 36 products fit one page without buttons. The page has exactly total cells, not
        ' 36, and total 0 gives one empty page.
        If total <= 36 Then
            Dim pg As New List(Of Celda)
            For i As Integer = 0 To total - 1
                pg.Add(Producto(i))
            Next
            paginas.Add(pg)
            Return paginas
        End If

        Dim fija As Integer = 30 ' primeras 5 filas
        Dim inicio As Integer = 0

        Do While inicio < total
            Dim esPrimera As Boolean = paginas.Count = 0
            ' Cells left for products in the last row: 5 on the first page (only SIGUIENTE), 4
            ' after that (ATRAS first, SIGUIENTE last). Every page has 36 cells.
            Dim mov As Integer = If(esPrimera, 5, 4)
            Dim extraCapacidad = fija + mov
            ' Strictly greater: a remainder that fits exactly gets no SIGUIENTE. Example: 37
            ' products give page 1 with 35 plus SIGUIENTE. Page 2 holds the 2 remaining products,
            ' then VACIA cells, with ATRAS at cell 30 and VACIA in the last cell.
            Dim tieneMas = (total - inicio) > extraCapacidad
            Dim extraAMostrar = If(tieneMas, extraCapacidad, total - inicio)

            Dim pg As New List(Of Celda)
            For i As Integer = 0 To fija - 1
                pg.Add(If(i < extraAMostrar, Producto(inicio + i), Vacia()))
            Next
            If Not esPrimera Then pg.Add(New Celda With {.Tipo = CeldaAtras})
            For i As Integer = 0 To mov - 1
                Dim pos = fija + i
                pg.Add(If(pos < extraAMostrar, Producto(inicio + pos), Vacia()))
            Next
            pg.Add(If(tieneMas, New Celda With {.Tipo = CeldaSiguiente}, Vacia()))

            paginas.Add(pg)
            inicio += extraAMostrar
        Loop

        Return paginas
    End Function

    ''' <summary>DTO del contrato.</summary>
    Public Shared Function ComoDTO(total As Integer) As MatrizDTO
        ' A negative total is treated as 0.
        Return New MatrizDTO With {.Columnas = Columnas, .Filas = Filas, .Paginas = Paginar(Math.Max(0, total))}
    End Function

    Private Shared Function Producto(indice As Integer) As Celda
        Return New Celda With {.Tipo = CeldaProducto, .Indice = indice}
    End Function

    Private Shared Function Vacia() As Celda
        Return New Celda With {.Tipo = CeldaVacia}
    End Function
End Class

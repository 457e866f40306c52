Option Explicit On
Option Infer Off
Imports System.Text.Json

Public Module DataTableJson
    ''' <summary>
    ''' Convierte un DataTable a un DTO serializable a JSON
    ''' </summary>
    Public Function AJson(dt As DataTable) As DataTableJsonDTO
        Dim dto As New DataTableJsonDTO()

        ' 1. Capturar esquema
        For Each col As DataColumn In dt.Columns
            ' Column order here fixes the position of each value in every row.
            dto.Columnas.Add(New ColumnaJsonDTO With {
                .Nombre = col.ColumnName,
                .Tipo = col.DataType.FullName
            })
        Next

        ' 2. Capturar filas con valores
        For Each row As DataRow In dt.Rows
            Dim valoresFila As New List(Of Object)

            For Each col As DataColumn In dt.Columns
                ' DBNull becomes Nothing so it is written as JSON null; DeJson turns it back into
                ' DBNull.
                Dim valor As Object = row(col)

                ' Manejo especial de DBNull
                valoresFila.Add(If(IsDBNull(valor), Nothing, valor))
            Next

            dto.Filas.Add(valoresFila)
        Next

        Return dto
    End Function

    ''' <summary>
    ''' Reconstruye un DataTable desde DTO
    ''' </summary>
    Public Function DeJson(dto As DataTableJsonDTO) As DataTable
        Dim dt As New DataTable()

        ' 1. Reconstruir esquema
        For Each colDto As ColumnaJsonDTO In dto.Columnas
            ' Buscar el tipo por su nombre
            Dim tipo As Type = Type.GetType(colDto.Tipo)

            ' Si no se encuentra, usar String
            If tipo Is Nothing Then tipo = GetType(String)

            ' A repeated column name makes this throw.
            dt.Columns.Add(colDto.Nombre, tipo)
        Next

        ' 2. Reconstruir filas con conversión explícita
        For Each filaDto As List(Of Object) In dto.Filas
            Dim fila As DataRow = dt.NewRow()

            For i As Integer = 0 To dto.Columnas.Count - 1
                ' Values match columns by position, so each row needs at least as many items as
                ' there are columns; extra items are ignored.
                fila(i) = ConvertirValor(filaDto(i), dt.Columns(i).DataType)
            Next

            dt.Rows.Add(fila)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Convierte un valor objeto a un tipo específico
    ''' </summary>
    Private Function ConvertirValor(valor As Object, tipoDestino As Type) As Object
        ' Manejo de nulos
        If valor Is Nothing Then Return DBNull.Value

        ' Si no es un JsonElement, retornamos tal cual
        If Not (TypeOf valor Is JsonElement) Then
            ' Values that are not JsonElement go into the row without conversion.
            Return valor
        End If

        Dim elemento As JsonElement = CType(valor, JsonElement)

        ' Checked first because every Get method below throws on a JSON null.
        If elemento.ValueKind = JsonValueKind.Null Then Return DBNull.Value

        ' Conversión según tipo destino
        If tipoDestino Is GetType(Integer) Then Return elemento.GetInt32()
        ' These throw when the number does not fit the type, for example GetByte on 300.
        If tipoDestino Is GetType(Long) Then Return elemento.GetInt64()
        If tipoDestino Is GetType(Short) Then Return elemento.GetInt16()
        If tipoDestino Is GetType(Decimal) Then Return elemento.GetDecimal()
        If tipoDestino Is GetType(Double) Then Return elemento.GetDouble()
        If tipoDestino Is GetType(Single) Then Return elemento.GetSingle()
        If tipoDestino Is GetType(Boolean) Then Return elemento.GetBoolean()
        ' Expects an ISO 8601 string.
        If tipoDestino Is GetType(DateTime) Then Return elemento.GetDateTime()
        If tipoDestino Is GetType(Guid) Then Return elemento.GetGuid()
        If tipoDestino Is GetType(Byte) Then Return elemento.GetByte()
        If tipoDestino Is GetType(SByte) Then Return elemento.GetSByte()
        ' Byte arrays travel as Base64 strings.
        If tipoDestino Is GetType(Byte()) Then Return elemento.GetBytesFromBase64()

        ' Por defecto, retornar como string
        If elemento.ValueKind = JsonValueKind.String Then Return elemento.GetString()
        Return elemento.GetRawText()
    End Function
End Module

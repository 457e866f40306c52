Imports Npgsql
Imports NpgsqlTypes

' Redondeo del total en el punto de venta, segun el paso de redondeo configurado por sucursal.
'
'   Los documentos a los que aplica son:
'       VS0201 factura de consumidor final
'       VS0202 factura de contado
'
'   El redondeo se calcula sobre el total; la diferencia de redondeo se devuelve aparte.
Public Module RedondeoTicketPos

    ' Redondea al multiplo del paso mas cercano (los puntos medios se alejan de cero).

    Public Class ConfiguracionDTO
        Public Property Activo As Boolean
        ' Paso de redondeo: 100, 50, 1 (= pesos enteros)...
        Public Property Paso As Decimal = 1D
    End Class

    Public Structure Resultado
        ' Total ya redondeado.
        Public Property Total As Decimal
        ' Diferencia de redondeo (redondeado - original). Cero si no aplico.
        Public Property Diferencia As Decimal
    End Structure

    ' Lee la configuracion de redondeo de la sucursal. Necesita la conexion abierta y, si la hay,
    ' la transaccion.
    Public Function Configuracion(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal sucursalId As Integer) As ConfiguracionDTO
        Dim c As New ConfiguracionDTO
        ' A missing branch id returns the defaults: rounding off, step 1.
        If sucursalId <= 0 Then Return c
        Using cmd As New NpgsqlCommand("SELECT COALESCE(redondear_total, FALSE), COALESCE(redondeo_paso, 1)
             FROM sis_sucursales WHERE id = @s", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using dr = cmd.ExecuteReader()
                ' With no row, the defaults stay. COALESCE turns null columns into off and step 1.
                If dr.Read Then
                    c.Activo = dr.GetBoolean(0)
                    c.Paso = dr.GetDecimal(1)
                End If
            End Using
        End Using
        Return c
    End Function

    ' Redondea un total segun el paso. Devuelve total y diferencia.
    Public Function Aplicar(ByVal total As Decimal, ByVal c As ConfiguracionDTO) As Resultado
        Dim r As New Resultado With {.Total = total, .Diferencia = 0D}
        ' Zero and negative totals come back unchanged with a zero difference.
        If total <= 0D Then Return r
        Dim paso As Decimal = PasoEfectivo(c)
        ' Cantidad de pasos (redondeada al entero mas cercano), multiplicada por el paso.
        Dim redondeado As Decimal = Math.Round(total / paso, 0, MidpointRounding.AwayFromZero) * paso
        r.Total = redondeado
        r.Diferencia = redondeado - total
        Return r
    End Function

    ' Paso efectivo: si el redondeo no esta activo o el paso es invalido, vuelve a centavos (0.01).
    Public Function PasoEfectivo(ByVal c As ConfiguracionDTO) As Decimal
        ' With rounding off, no config, or a step of zero or less, totals still round to cents, so
        ' a total with more than two decimals gets a nonzero difference.
        If c IsNot Nothing AndAlso c.Activo AndAlso c.Paso > 0D Then Return c.Paso
        Return 0.01D
    End Function

    ' El redondeo del total solo corresponde a la factura de consumidor final y a la de contado.
    Public Function AplicaATipo(ByVal tipoDocumentoCodigo As String) As Boolean
        ' The comparison ignores case. Nothing matches neither code and gives False.
        Return String.Equals(tipoDocumentoCodigo, "VS0201", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(tipoDocumentoCodigo, "VS0202", StringComparison.OrdinalIgnoreCase)
    End Function

    ' Redondea el total de cada renglon y deja guardada la diferencia en Redondeo. No se redondea
    ' el renglon que tiene importe explicito.
    Public Sub AplicarARenglones(ByVal c As ConfiguracionDTO, ByVal detalles As IEnumerable(Of DetalleVentaCalculado))
        If detalles Is Nothing Then Return
        For Each d In detalles
            ' Renglon con importe explicito: queda como esta.
            If d.Linea IsNot Nothing AndAlso d.Linea.DescuentoImporteExplicito.HasValue Then Continue For
            Dim r = Aplicar(d.TotalLinea, c)
            d.Redondeo = r.Diferencia   ' diferencia de redondeo del renglon
            d.TotalLinea = r.Total      ' total REDONDEADO
        Next
    End Sub

    ' Variante autocontenida para las pantallas (abre su propia conexion).
    Public Function ConfiguracionDeSucursal(ByVal sucursalId As Integer) As ConfiguracionDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            ' The Using block closes the connection once Configuracion returns.
            Return Configuracion(cn, Nothing, sucursalId)
        End Using
    End Function

    ' --- Configuracion de redondeo POR SUCURSAL. ---
    '   · redondear_total SI/NO -> tilde
    '   · redondeo_paso         -> el $ de redondeo (100, 50, 1... = pesos enteros)

    Public Class ConfiguracionSucursalDTO
        Public Property SucursalId As Integer
        Public Property Sucursal As String = ""
        Public Property Activo As Boolean
        Public Property Paso As Decimal = 1D
    End Class

    ' Todas las sucursales activas de la empresa, con su configuracion de redondeo.
    Public Function Listar() As List(Of ConfiguracionSucursalDTO)
        Dim out As New List(Of ConfiguracionSucursalDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT s.id, s.nombre, COALESCE(s.redondear_total, FALSE), COALESCE(s.redondeo_paso, 1)
                   FROM sis_sucursales s WHERE s.activo = TRUE" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", True) & " ORDER BY s.nombre", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read
                        ' These ordinal reads must follow the column order of the SELECT.
                        out.Add(New ConfiguracionSucursalDTO With {.SucursalId = dr.GetInt32(0), .Sucursal = dr.GetString(1), .Activo = dr.GetBoolean(2), .Paso = dr.GetDecimal(3)})
                    End While
                End Using
            End Using
        End Using
        Return out
    End Function

    ' Guarda el redondeo de una sucursal: tilde + paso ($ de redondeo).
    Public Sub Guardar(ByVal sucursalId As Integer, ByVal activo As Boolean, ByVal paso As Decimal)
        If sucursalId <= 0 Then Throw New ArgumentException("Falta la sucursal.")
        ' A step of zero or less is refused only when rounding is being turned on.
        If activo AndAlso paso <= 0D Then Throw New ArgumentException("El paso del redondeo tiene que ser mayor que cero (1.00 = pesos enteros).")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sis_sucursales SET redondear_total = @a, redondeo_paso = @p
                  WHERE id = @s" & Sesion.FragmentoFiltroEmpresa("empresa_id", True), cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@a", activo)
                ' With rounding off, a step of zero or less is stored as 1. With rounding on, the
                ' check above has already refused it.
                cmd.Parameters.AddWithValue("@p", If(paso > 0D, paso, 1D))
                ' The affected row count is not checked, so an id that matches no row changes
                ' nothing and raises no error.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module

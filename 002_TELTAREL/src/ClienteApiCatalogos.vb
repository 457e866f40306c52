''' <summary>Los catalogos genericos del servidor: leer una tabla, guardar un catalogo simple y dar de baja.</summary>
Partial Public Module ClienteApi

    ''' <summary>Los renglones de una tabla de catalogo (solo los activos, si se pide).</summary>
    Public Function ObtenerCatalogoGenerico(tabla As String, soloActivos As Boolean) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/catalogos/tabla/{Uri.EscapeDataString(If(tabla, ""))}?soloActivos={soloActivos}"))
    End Function

    ''' <summary>Alta (id 0) o cambio de un renglon de un catalogo simple; devuelve su id.</summary>
    Public Function GuardarCatalogoSimple(tabla As String, id As Integer, campos As Dictionary(Of String, String), activo As Boolean) As Integer
        Dim r = PostearJson(Of GuardarCatalogoSimpleRequestDTO, GuardarCatalogoSimpleResponseDTO)("/api/catalogos/simple/guardar",
            New GuardarCatalogoSimpleRequestDTO With {.Tabla = tabla, .Id = id, .Campos = campos, .Activo = activo})
        Return If(r IsNot Nothing, r.Id, 0)
    End Function

    ''' <summary>Elimina el renglon; si otros lo usan, lo da de baja. True si se elimino.</summary>
    Public Function EliminarOBaja(tabla As String, id As Integer, filtroEmpresa As String) As Boolean
        Dim r = PostearJson(Of EliminarOBajaRequestDTO, BooleanResponseDTO)("/api/catalogos/eliminar-o-baja",
            New EliminarOBajaRequestDTO With {.Tabla = tabla, .Id = id, .FiltroEmpresa = If(filtroEmpresa, "")})
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    Public Sub DesactivarLote(tabla As String, ids As List(Of Integer), filtroEmpresa As String)
        PostearJson(Of DesactivarLoteRequestDTO, Object)("/api/catalogos/desactivar-lote",
            New DesactivarLoteRequestDTO With {.Tabla = tabla, .Ids = ids, .FiltroEmpresa = If(filtroEmpresa, "")})
    End Sub

End Module

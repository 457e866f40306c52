using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    public static class ClientesEndpoints
    {
        /// <summary>Permisos del CU Catalogo-Clientes: el de Clientes y el de Catálogo Clientes.</summary>
        private static readonly string[] PermisosCatalogoCliente = { "posClientes", "posCatalogoClientes" };

        /// <summary>Permisos del alta inline de cliente desde cualquier CU de ventas/cobros.</summary>
        private static readonly string[] PermisosAltaCliente =
        {
            "posClientes", "posCatalogoClientes", "posVenta", "posVentaContado", "posVentaCredito",
            "posDocCotizacion", "posDocPedido", "posDocRemision", "fisFacturaDirecta",
            "fisFacturaReferenciada", "cxcCobranza", "cxcCargo", "cxcAnticipo",
            "cxcBonificacion", "cxcEstadoCuenta"
        };

        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/clientes/{clienteId}/detalle",
                (int clienteId) => PermisosApi.Denegado(PermisosAltaCliente) ?? Results.Ok(DataTableJson.AJson(ClientesPos.ObtenerClienteDetalle(clienteId))));

            app.MapPost("/api/clientes/validar-rfc-duplicado",
                (ValidarRfcClienteRequestDTO req) => PermisosApi.Denegado(PermisosAltaCliente) ?? Results.Ok(ClientesPos.ValidarRfcDuplicado(req.Rfc, req.IdExcluir, req.EmpresaId)));

            app.MapPost("/api/clientes/guardar",
                (ClienteGuardarDTO dto) =>
                {
                    // A new customer needs one of the inline-creation permissions, an edit one of the catalog ones.
                    var permisos = dto == null || dto.Id <= 0 ? PermisosAltaCliente : PermisosCatalogoCliente;
                    if (PermisosApi.Denegado(permisos) is { } denegado) return denegado;
                    // El alta exige empresa; si no viene se toma la empresa activa.
                    if (permisos == PermisosAltaCliente && dto != null && dto.EmpresaId <= 0)
                        dto.EmpresaId = Math.Max(1, Sesion.EmpresaActivaId);
                    // Without posClienteListaPrecio the sent list is dropped: a new customer gets none, an edit keeps its own.
                    if (dto != null && !Sesion.TienePermiso("posClienteListaPrecio"))
                        dto.ListaPrecioId = permisos == PermisosAltaCliente ? null : ClientesPos.ListaPrecioActual(dto.Id);
                    var r = ClientesPos.GuardarCliente(dto);
                    return Results.Ok(new GuardarClienteResponseDTO { Id = r.Item1, Duplicado = r.Item2 });
                });

            app.MapGet("/api/clientes/para-venta",
                () => PermisosApi.Denegado(PermisosAltaCliente) ?? Results.Ok(DataTableJson.AJson(ClientesPos.ObtenerClientesParaVenta())));
        }
    }
}

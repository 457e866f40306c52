using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL
{
    public static class ClientesEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/clientes/{clienteId}/detalle",
                (int clienteId) => Results.Ok(DataTableJson.AJson(ClientesPos.ObtenerClienteDetalle(clienteId))));

            app.MapPost("/api/clientes/validar-rfc-duplicado",
                (ValidarRfcClienteRequestDTO req) => Results.Ok(ClientesPos.ValidarRfcDuplicado(req.Rfc, req.IdExcluir, req.EmpresaId)));

            app.MapPost("/api/clientes/guardar",
                (ClienteGuardarDTO dto) =>
                {
                    var r = ClientesPos.GuardarCliente(dto);
                    return Results.Ok(new GuardarClienteResponseDTO { Id = r.Item1, Duplicado = r.Item2 });
                });

            app.MapGet("/api/clientes/para-venta",
                () => Results.Ok(DataTableJson.AJson(ClientesPos.ObtenerClientesParaVenta())));
        }
    }
}

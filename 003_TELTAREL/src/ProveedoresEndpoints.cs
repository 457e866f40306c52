using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Routing;

namespace TELTAREL
{
    /// <summary>DTOs de ProveedoresEndpoints.</summary>
    public class ValidarRfcProveedorRequestDTO
    {
        public string Rfc { get; set; }
        public int IdExcluir { get; set; } = 0;
        public int EmpresaId { get; set; } = 0;
    }

    public class GuardarProveedorResponseDTO
    {
        public int Id { get; set; }
        public bool Duplicado { get; set; }
    }

    /// <summary>Endpoints del catálogo de proveedores.</summary>
    public static class ProveedoresEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            // Detalle completo del proveedor.
            app.MapGet("/api/proveedores/{proveedorId}/detalle",
                (int proveedorId) => Results.Ok(DataTableJson.AJson(
                    ProveedoresPos.ObtenerProveedorDetalle(proveedorId))));

            // Proveedores por rol, listos para un combo.
            app.MapGet("/api/proveedores/por-rol/para-combo",
                (string? rol, int? empresaId) =>
                {
                    if (ProveedoresPos.ColumnaRolProveedor(rol) is null)
                        return Results.BadRequest(new ErrorResponseDTO
                        { Mensaje = "Rol de proveedor desconocido: " + (rol ?? "(vacio)") });
                    return Results.Ok(DataTableJson.AJson(
                        ProveedoresPos.ObtenerProveedoresPorRolParaCombo(rol, empresaId ?? 0)));
                });

            // Valida si el RFC ya existe en otro proveedor.
            app.MapPost("/api/proveedores/validar-rfc-duplicado",
                (ValidarRfcProveedorRequestDTO req) => Results.Ok(
                    ProveedoresPos.ValidarRfcDuplicado(req.Rfc, req.IdExcluir, req.EmpresaId)));

            // Edición: devuelve el Id guardado y si hubo duplicado de RFC.
            app.MapPost("/api/proveedores/guardar", (ProveedorGuardarDTO dto) =>
            {
                // A new supplier (Id 0) is also allowed to a till whose open turn has COMPRAS assigned.
                var denegado = dto?.Id == 0 ? PermisosApi.DenegadoSalvoTurno("COMPRAS", "posProveedores", "posCatalogoProveedores") : PermisosApi.Denegado("posProveedores", "posCatalogoProveedores");
                if (denegado != null) return denegado;
                (int id, bool duplicado) = ProveedoresPos.GuardarProveedor(dto);
                return Results.Ok(new GuardarProveedorResponseDTO { Id = id, Duplicado = duplicado });
            });
        }
    }
}

/*
 * Request bodies for creating a change request against a branch (entity, its id, original and new
 * value) and for rejecting one with a reason.
 */
namespace TELTAREL;

public class CrearSolicitudRequestDTO
{
    public int SucursalId { get; set; }
    public string TipoOperacionCodigo { get; set; }
    public string Motivo { get; set; }
    public string Entidad { get; set; }
    public string EntidadId { get; set; }
    public string ValorOriginal { get; set; }
    public string ValorNuevo { get; set; }
    public string Detalle { get; set; }
}

public class RechazarSolicitudRequestDTO
{
    public string MotivoRechazo { get; set; }
}

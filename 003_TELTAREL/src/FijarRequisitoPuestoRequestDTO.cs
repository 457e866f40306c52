namespace TELTAREL;

/// <summary>
/// Cuerpo para fijar un requisito al puesto (upsert).
/// </summary>
public class FijarRequisitoPuestoRequestDTO
{
    /// <summary>
    /// Together with DocumentoTipoId this pair identifies the requirement the upsert targets.
    /// </summary>
    public int PuestoId { get; set; }
    public int DocumentoTipoId { get; set; }
    public bool Requerido { get; set; }
}

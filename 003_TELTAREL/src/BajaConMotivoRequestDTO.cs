namespace TELTAREL;

/// <summary>
/// Cuerpo para dar de baja un empleado con motivo (baja controlada).
/// </summary>
public class BajaConMotivoRequestDTO
{
    /// <summary>
    /// Optional; a termination request binds even when no reason is sent.
    /// </summary>
    public string? Motivo { get; set; }
}

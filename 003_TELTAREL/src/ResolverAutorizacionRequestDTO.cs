namespace TELTAREL;

/// <summary>
/// Cuerpo para que el jefe autorice o rechace una autorización de tiempo.
/// </summary>
public class ResolverAutorizacionRequestDTO
{
    /// <summary>
    /// No initializer, so it binds null if the request omits it.
    /// </summary>
    public string Estado { get; set; }
    public string? Comentario { get; set; }
}

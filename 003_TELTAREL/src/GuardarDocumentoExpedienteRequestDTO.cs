namespace TELTAREL;

/// <summary>
/// Body para carga de documento al expediente.
/// </summary>
public class GuardarDocumentoExpedienteRequestDTO
{
    /// <summary>
    /// Declared non-nullable but has no initializer, so a body omitting it binds null.
    /// </summary>
    public RhEmpleadoDocumentoDTO Documento { get; set; }
    /// <summary>
    /// Nullable, so a document entry may be saved without any attached file.
    /// </summary>
    public RhArchivoDTO? Archivo { get; set; }
}

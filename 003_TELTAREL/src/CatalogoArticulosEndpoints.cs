/*
 * Two small shapes for the article catalog: a request carrying an optional short name, and a
 * response pairing an optional unit ID with a quantity in base units.
 */
using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Http;

namespace TELTAREL;

public class NombreCortoRequestDTO
{
    private string? _NombreCorto;

    public NombreCortoRequestDTO() { }

    public string? NombreCorto
    {
        get { return _NombreCorto; }
        set { _NombreCorto = value; }
    }
}

public class UnidadCodigoBarrasResponseDTO
{
    /// <summary>
    /// Nullable, so the response can carry no unit while CantidadUnidadBase still holds a value.
    /// </summary>
    private int? _UnidadId;
    private decimal _CantidadUnidadBase;

    public UnidadCodigoBarrasResponseDTO() { }

    public int? UnidadId
    {
        get { return _UnidadId; }
        set { _UnidadId = value; }
    }

    public decimal CantidadUnidadBase
    {
        get { return _CantidadUnidadBase; }
        set { _CantidadUnidadBase = value; }
    }
}

/*
 * Request body for the treasury count adjustment route: the count to adjust, the acting user, an
 * optional counterpart ledger account and Ficha, all stored as plain mutable properties.
 */
namespace TELTAREL;

public class AjusteArqueoRequestDTO
{
    private long _ArqueoId;
    private int _UsuarioId;
    /// <summary>
    /// Nullable, so the body may leave it out; the route passes it unchanged to
    /// RegistrarAjusteArqueoTesoreria.
    /// </summary>
    private int? _CuentaContableContraparteId;
    private string? _Ficha;

    public AjusteArqueoRequestDTO() { }

    public long ArqueoId
    {
        get { return _ArqueoId; }
        set { _ArqueoId = value; }
    }

    public int UsuarioId
    {
        get { return _UsuarioId; }
        set { _UsuarioId = value; }
    }

    public int? CuentaContableContraparteId
    {
        get { return _CuentaContableContraparteId; }
        set { _CuentaContableContraparteId = value; }
    }

    public string? Ficha
    {
        get { return _Ficha; }
        set { _Ficha = value; }
    }
}

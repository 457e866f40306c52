/*
 * Request body for a dated Importe tied to a PrenominaId, and a decimal Saldo response.
 */
namespace TELTAREL;

public class RetencionCreditoRequestDTO
{
    public DateTime Fecha { get; set; }
    public decimal Importe { get; set; }
    public string? Observaciones { get; set; }
    public int PrenominaId { get; set; }
}

public class SaldoResponseDTO
{
    public decimal Saldo { get; set; }
}

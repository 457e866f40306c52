using System;
using System.Text.Json;

namespace TELTAREL;

/// <summary>
/// DTO para aplicación de un cargo o abono a uno o varios documentos.
/// </summary>
public class AplicacionDTO
{
    public long DocumentoId { get; set; }
    public decimal Importe { get; set; }
}

// ──────────────────────────────────────────────
// Registrar Cargo Directo
// ──────────────────────────────────────────────
public class RegistrarCargoRequestDTO
{
    public int    EntidadId  { get; set; }
    public int    SucursalId { get; set; }
    public int    UsuarioId  { get; set; }
    public decimal Importe   { get; set; }
    public string Concepto   { get; set; }
    public DateTime? Fecha   { get; set; }
}

using System;
using System.Collections.Generic;
using TELTAREL;

namespace TELTAREL;

public class RegistrarVentaRequestDTO
{
    public string TipoDocumentoCodigo { get; set; }
    public int SucursalId { get; set; }
    public int AlmacenId { get; set; }
    public int? ClienteId { get; set; }
    public int UsuarioId { get; set; }
    public long? CajaSesionId { get; set; }
    public int MonedaId { get; set; }
    public List<LineaVentaDTO> Lineas { get; set; }
    public List<PagoDTO> Pagos { get; set; }
    public string Observaciones { get; set; }
    public long? DocumentoReferenciaId { get; set; }
    public DateTime? FechaVencimiento { get; set; }
    public bool EnviaDomicilio { get; set; }
    public string DireccionEntrega { get; set; }
    public DateTime? FechaEnvio { get; set; }
    public decimal PesoTotal { get; set; }
    public bool DejarPendientePago { get; set; }
    public string IntentoId { get; set; }
    public bool? CobrarDeContado { get; set; }
    public int? SurtidorId { get; set; }
    public string FichaBajoCosto { get; set; }
    public bool? Apartar { get; set; }
    public long? OrdenHermanaId { get; set; }
    public string FichaCambioPrecio { get; set; }
    public long? GenPrecios { get; set; }
    public long? TicketAbiertoId { get; set; }
    public string UsoCfdi { get; set; }
    public string NotaTicket { get; set; }
    public string FichaCredito { get; set; }
    public ContingenciaVentaDTO Contingencia { get; set; }
    public bool SinAfectarRepositorios { get; set; }
    public long? ModificarDocumentoId { get; set; }
    public long? CorrigeDocumentoId { get; set; }
}

public class RegistrarVentaResponseDTO
{
    public long DocumentoId { get; set; }
}

#if !SERVIDOR_VB // ErrorResponseDTO stands in 005 (ErrorResponseDTO.vb)
public class ErrorResponseDTO
{
    public string Mensaje { get; set; }
    public string Codigo { get; set; }
}
#endif
